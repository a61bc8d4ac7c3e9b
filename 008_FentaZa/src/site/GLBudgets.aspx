<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLBudgets" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>GLBudgets</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
