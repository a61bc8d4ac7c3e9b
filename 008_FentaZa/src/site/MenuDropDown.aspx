<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.MenuDropDown" %>
<!DOCTYPE html>
<html>
<head><title>MenuDropDown</title></head>
<body></body>
</html>
