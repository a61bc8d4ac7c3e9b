<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLPost" %>
<!DOCTYPE html>
<html>
<head><title>GLPost</title></head>
<body></body>
</html>
