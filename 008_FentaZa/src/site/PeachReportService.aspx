<%@ Page Language="C#" AutoEventWireup="false" Inherits="FentaZa.PeachReportService" %>
