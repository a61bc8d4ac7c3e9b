<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.HelpSupport" %>
<!DOCTYPE html>
<html>
<head><title>HelpSupport</title></head>
<body></body>
</html>
