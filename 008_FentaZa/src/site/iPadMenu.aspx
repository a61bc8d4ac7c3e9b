<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.iPadMenu" %>
<!DOCTYPE html>
<html>
<head><title>iPadMenu</title></head>
<body></body>
</html>
