<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLDate" %>
<!DOCTYPE html>
<html>
<head><title>GLDate</title></head>
<body></body>
</html>
