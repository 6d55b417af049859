<%@ Control Language="C#" AutoEventWireup="false" CodeBehind="UCActPayProd.ascx.vb" Inherits="AppCtrls.UCActPayProd" %>
<table>
<tr><td>得標廠商</td><td><asp:Label ID="LBFac" runat="server" /></td><td>決標金額</td><td><asp:Label ID="LBMoney" runat="server" /></td>
<td>數量</td><td><asp:Label ID="LBQty" runat="server" /></td><td>核章</td><td><asp:Label ID="LBQuot" runat="server" /></td></tr>
</table>
