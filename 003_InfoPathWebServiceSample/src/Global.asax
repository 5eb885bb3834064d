<%@ Application Inherits="InfoPathWebServiceSample.Global" %>
