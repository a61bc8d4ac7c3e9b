<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLReceipts" %>
<!DOCTYPE html>
<html>
<head><title>GLReceipts</title></head>
<body></body>
</html>
