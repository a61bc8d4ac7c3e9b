<%@ Page Language="VB" AutoEventWireup="false" Inherits="FentaZa.PeachReportService" %>
