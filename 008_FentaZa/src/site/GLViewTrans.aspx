<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLViewTrans" %>
<!DOCTYPE html>
<html>
<head><title>GLViewTrans</title></head>
<body></body>
</html>
