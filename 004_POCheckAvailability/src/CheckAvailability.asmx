<%@ WebService Language="c#" Class="POCheckAvailability.CheckAvailability" %>
