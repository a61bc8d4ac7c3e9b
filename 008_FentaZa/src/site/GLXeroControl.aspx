<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLXeroControl" %>
<!DOCTYPE html>
<html>
<head><title>GLXeroControl</title></head>
<body></body>
</html>
