<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLControl" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>GLControl</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
