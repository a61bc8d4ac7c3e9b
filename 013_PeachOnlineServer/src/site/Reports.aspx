<%@ Page Language="C#" AutoEventWireup="false" Inherits="DraleRex.Reports" %>
<html>
<head id="Head1" runat="server"><title>Reports</title></head>
<body><form id="frmReport" runat="server"></form></body>
</html>
