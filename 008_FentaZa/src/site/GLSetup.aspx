<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLSetup" %>
<!DOCTYPE html>
<html>
<head><title>GLSetup</title></head>
<body></body>
</html>
