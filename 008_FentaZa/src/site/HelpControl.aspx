<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.HelpControl" %>
<!DOCTYPE html>
<html>
<head><title>HelpControl</title></head>
<body></body>
</html>
