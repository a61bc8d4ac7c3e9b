<%@ Page Language="C#" AutoEventWireup="false" Inherits="PeachOnlineServer.PeachOnlineServer" %>
