<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.PeachReportServer" %>
<%@ Register Assembly="ReportViewer" Namespace="Microsoft.Reporting.WebForms" TagPrefix="rsweb" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>Report</title></head>
<body<%= IsPostBack ? "" : " onload=\"document.forms[0].submit()\"" %>>
  <form id="frmPeachReportServer" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <div id="divLoading" runat="server"></div>
    <rsweb:ReportViewer ID="ReportViewer1" runat="server" />
    <div id="divXLS" runat="server"></div>
  </form>
</body>
</html>
