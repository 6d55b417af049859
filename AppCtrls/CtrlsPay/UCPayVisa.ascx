<%@ Control Language="C#" AutoEventWireup="false" CodeBehind="UCPayVisa.ascx.vb" Inherits="AppCtrls.UCPayVisa" %>
<table border="1" cellspacing="0">
<tr><th>預算單位</th><th>計畫 用途別</th><th>經資門</th><th>預算來源</th><th>金額</th><th>說明</th><th>預算來源數</th></tr>
<asp:Repeater ID="RPVisa" runat="server"><ItemTemplate><tr>
<td><asp:DropDownList ID="DDLDep" runat="server" AutoPostBack="True" /></td>
<td><asp:DropDownList ID="DDLOul" runat="server" /></td>
<td><asp:DropDownList ID="DDLAccKind" runat="server" /></td>
<td><asp:DropDownList ID="DDLBgtSource" runat="server" /></td>
<td><asp:TextBox ID="TBMoney" runat="server" Width="80px" /></td>
<td><asp:TextBox ID="TBMemo" runat="server" Width="160px" /></td>
<td><asp:Label ID="LBCnt" runat="server" /> <asp:Literal ID="LTLink" runat="server" /><asp:Label ID="LBAcvNo" runat="server" Visible="False" /></td>
</tr></ItemTemplate></asp:Repeater>
<tr><td colspan="4">合計</td><td><asp:Label ID="LBTotal" runat="server" /></td><td colspan="2"></td></tr>
</table>
