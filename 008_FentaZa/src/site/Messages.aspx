<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.Messages" %>
<!DOCTYPE html>
<html>
<head><title>Messages</title></head>
<body></body>
</html>
