<%@ WebService Language="C#" Class="SyncServer.Online" %>
