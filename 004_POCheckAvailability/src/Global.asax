<%@ Application Inherits="POCheckAvailability.Global" %>
