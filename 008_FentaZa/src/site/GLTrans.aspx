<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLTrans" %>
<!DOCTYPE html>
<html>
<head><title>GLTrans</title></head>
<body></body>
</html>
