<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.GLJournals" %>
<!DOCTYPE html>
<html>
<head><title>GLJournals</title></head>
<body></body>
</html>
