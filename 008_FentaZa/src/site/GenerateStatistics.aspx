<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GenerateStatistics" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>GenerateStatistics</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
