<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLReports" %>
<!DOCTYPE html>
<html>
<head><title>GLReports</title></head>
<body></body>
</html>
