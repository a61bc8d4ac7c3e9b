<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.MobileReports" %>
<!DOCTYPE html>
<html>
<head><title>MobileReports</title></head>
<body></body>
</html>
