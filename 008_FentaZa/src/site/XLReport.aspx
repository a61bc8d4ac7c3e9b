<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.XLReport" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>Report</title></head>
<body>
  <form id="fraXLReport" runat="server">
    <div id="divLoading" runat="server"></div>
    <div id="divXLS" runat="server"></div>
    <div id="div1" runat="server"></div>
  </form>
</body>
</html>
