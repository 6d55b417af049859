<%@ Control Language="C#" AutoEventWireup="false" CodeBehind="UCPayDtlProd.ascx.vb" Inherits="AppCtrls.UCPayDtlProd" %>
<table border="1" cellspacing="0">
<tr><th>品名</th><th>廠商</th><th>數量</th><th>單價</th><th>金額</th></tr>
<asp:Repeater ID="RPProd" runat="server"><ItemTemplate><tr>
<td><asp:TextBox ID="TBName" runat="server" Width="160px" /></td>
<td><asp:TextBox ID="TBFac" runat="server" Width="120px" /></td>
<td><asp:TextBox ID="TBQty" runat="server" Width="50px" /></td>
<td><asp:TextBox ID="TBPrice" runat="server" Width="70px" /></td>
<td><asp:TextBox ID="TBMoney" runat="server" Width="80px" /></td>
</tr></ItemTemplate></asp:Repeater>
</table>
