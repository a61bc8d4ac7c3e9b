<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLRetrieveTrans" %>
<!DOCTYPE html>
<html>
<head><title>GLRetrieveTrans</title></head>
<body></body>
</html>
