<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLCodes" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>GLCodes</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
