<%@ Control Language="C#" AutoEventWireup="false" CodeBehind="UCActPay.ascx.vb" Inherits="AppCtrls.UCActPay" %>
<table>
<tr><td>付款次數</td><td><asp:DropDownList ID="DDLPayNo" runat="server" AutoPostBack="True" Width="60px" /></td>
<td>付款日期</td><td><asp:TextBox ID="TBAcpMarkDate" runat="server" Width="80px" /></td>
<td>付款金額</td><td><asp:Label ID="LBAcpMoney" runat="server" /></td></tr>
<tr><td>付款說明</td><td colspan="5"><asp:TextBox ID="TBAcpMemo" runat="server" Width="400px" /></td></tr>
</table>
