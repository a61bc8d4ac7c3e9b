<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.ImportContacts" %>
<!DOCTYPE html>
<html>
<head><title>ImportContacts</title></head>
<body></body>
</html>
