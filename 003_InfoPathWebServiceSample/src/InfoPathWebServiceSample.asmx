<%@ WebService Language="c#" Class="InfoPathWebServiceSample.InfoPathWebServiceSample" %>
