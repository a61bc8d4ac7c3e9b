<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.HelpSignUp" %>
<!DOCTYPE html>
<html>
<head><title>HelpSignUp</title></head>
<body></body>
</html>
