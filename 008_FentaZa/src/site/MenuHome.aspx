<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.MenuHome" %>
<!DOCTYPE html>
<html>
<head><title>MenuHome</title></head>
<body></body>
</html>
