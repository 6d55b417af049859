<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FrmRptWeb.aspx.vb" Inherits="Stubs.FrmRptWeb" %>
<%-- Stand-in for the suite's reports program (UI.ActReports.Web): shows the report flag and the keys it was asked with. --%>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>報表 (stand-in)</title></head>
<body><asp:Literal ID="LTKeys" runat="server" /></body>
</html>
