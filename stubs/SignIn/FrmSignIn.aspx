<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FrmSignIn.aspx.vb" Inherits="Stubs.FrmSignIn" %>
<%-- Stand-in for the suite's sign-in service: sets the Session keys the payment pages read and lists the menus. --%>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>登入 (stand-in)</title></head>
<body>
<form id="form1" runat="server">
<table>
<tr><td>使用者代號/姓名</td><td><asp:TextBox ID="TBUserNo" runat="server" Text="U01" /><asp:TextBox ID="TBUserName" runat="server" Text="王小明" /></td></tr>
<tr><td>單位代號/名稱</td><td><asp:TextBox ID="TBUnitNo" runat="server" Text="D01" /><asp:TextBox ID="TBUnitName" runat="server" Text="總務處" /></td></tr>
<tr><td>組別代號/名稱</td><td><asp:TextBox ID="TBTeamNo" runat="server" Text="T1" /><asp:TextBox ID="TBTeamName" runat="server" Text="第一組" /></td></tr>
<tr><td>職等/權限等級</td><td><asp:TextBox ID="TBRankNo" runat="server" /><asp:TextBox ID="TBLevel" runat="server" Text="9" /></td></tr>
<tr><td>年度(民國)/月份</td><td><asp:TextBox ID="TBYear" runat="server" /><asp:TextBox ID="TBMonth" runat="server" /></td></tr>
<tr><td>鎖帳日期</td><td><asp:TextBox ID="TBLackDate" runat="server" /> (空白 = 不鎖帳)</td></tr>
</table>
<asp:Button ID="BtnSignIn" runat="server" Text="登入" />
<asp:Literal ID="LTMenu" runat="server" />
</form>
</body>
</html>
