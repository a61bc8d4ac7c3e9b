<%@ WebService Language="C#" Class="CatalogueServer.TeltenixASPwebservice" %>
