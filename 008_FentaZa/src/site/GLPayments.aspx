<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLPayments" %>
<!DOCTYPE html>
<html>
<head><title>GLPayments</title></head>
<body></body>
</html>
