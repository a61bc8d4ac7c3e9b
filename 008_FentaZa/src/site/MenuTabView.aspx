<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.MenuTabView" %>
<!DOCTYPE html>
<html>
<head><title>MenuTabView</title></head>
<body></body>
</html>
