<%@ WebService Language="C#" Class="WeldaRenServer.WeldaRenViaWS" %>
