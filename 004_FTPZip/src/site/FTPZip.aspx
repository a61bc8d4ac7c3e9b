<%@ Page Language="C#" AutoEventWireup="false" Inherits="FTPZip.FTPZip" %>
<!DOCTYPE html>
<html xmlns="http://www.w3.org/1999/xhtml">
<head id="Head1" runat="server">
    <title>Site update</title>
</head>
<body>
    <form id="frmFTPZip" runat="server">
        <asp:Button ID="btnStartUpdate" runat="server" Text="Start Update" />
        <br />
        <asp:Label ID="lblStatus" runat="server" Text="Status: " />
        <br />
        <asp:Label ID="lblError" runat="server" />
    </form>
</body>
</html>
