<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLBankRec" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>GLBankRec</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
