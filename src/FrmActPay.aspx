<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FrmActPay.aspx.vb" Inherits="UI.ActProdPay.Web.FrmActPay" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8" />
<title>付款作業</title>
<script type="text/javascript">
function fnCancelEvent() {   // stops the default action (the submit) of the event being handled
    var e = window.event;
    if (e) { if (e.preventDefault) e.preventDefault(); e.returnValue = false; }
    return false;
}
function DisableAfterSubmit() { document.getElementById('BtnSave').disabled = true; }
function fnCallSearchDialog() {
    window.open('FrmSearchPay.aspx?mod=' + encodeURIComponent(document.getElementById('TBModFlag').value), 'SearchPay', 'width=560,height=640,resizable=yes,scrollbars=yes');
    return fnCancelEvent();
}
function fnCallReportMenu(args) {
    window.open('../UI.ActReports.Web/FrmRptWeb.aspx?rptflag=menu' + args, 'RptMenu', 'width=800,height=600,resizable=yes,scrollbars=yes');
}
function fnCallPayDtlDialog(args) {
    document.getElementById('TBPayDtlData').value = args;
    window.open('../UI.ActReports.Web/FrmRptWeb.aspx?rptflag=paydtl' + args, 'PayDtl', 'width=800,height=600,resizable=yes,scrollbars=yes');
}
</script>
<style type="text/css">.grid td, .grid th { padding: 2px 6px; } .sel { background: #ffe08a; }</style>
</head>
<body>
<form id="form1" runat="server">
<table id="TablePass" runat="server"><tr><td><asp:Label ID="LBPassDate" runat="server" Text="審核日期" /></td><td><asp:TextBox ID="TBAcpPassDate" runat="server" Columns="10" /></td>
<td>審核金額</td><td><asp:TextBox ID="TBAcpPassMoney" runat="server" Columns="10" /></td><td>審核說明</td><td><asp:TextBox ID="TBAcpPassMemo" runat="server" Columns="30" /></td></tr></table>
<div id="divdatamsg" runat="server" style="color:red"><asp:Label ID="LBDataMsg" runat="server" /></div>
<asp:CheckBox ID="CBAcpUnitPassFlag" runat="server" Text="單位審核" />
<asp:CheckBox ID="CBSecrearyFlag" runat="server" Text="秘書室核章" />
<asp:CheckBox ID="CBAccPassFlag" runat="server" Text="會計審核" />
<asp:CheckBox ID="CBAllowanceFlag" runat="server" Text="津貼" />
<asp:CheckBox ID="CBSeparateFlag" runat="server" Text="分批" />
<asp:CheckBox ID="CBEPayment" runat="server" Text="電子付款" />
<asp:CheckBox ID="CBDocFlag" runat="server" Text="附單據" />
<asp:CheckBox ID="CBAutoTempPay" runat="server" Text="自動預付" />
<table>
<tr><td>動支編號</td><td><asp:TextBox ID="TBAcmWordNum" runat="server" ReadOnly="True" /></td>
<td>動支日期</td><td><asp:TextBox ID="TBAcmMarkDate" runat="server" ReadOnly="True" Columns="10" /></td>
<td>動支金額</td><td><asp:TextBox ID="TBAcmMoney" runat="server" ReadOnly="True" Columns="12" /></td></tr>
</table>
<asp:PlaceHolder ID="PlaceHolder1" runat="server" />
<asp:PlaceHolder ID="PlaceHolder3" runat="server" />
<asp:PlaceHolder ID="PlaceHolder8" runat="server" />
<asp:PlaceHolder ID="PlaceHolder9" runat="server" />
<asp:PlaceHolder ID="PlaceHolder7" runat="server" />
<input type="button" id="BtnPayDtlData" runat="server" value="付款明細" />
<input type="hidden" id="TBPayDtlData" runat="server" />
<iframe style="<%= strShowByPassFlag %>" src="<%= strPassFrameSrc %>"></iframe>
<div>
<asp:Label ID="Label1" runat="server" Text="作業：" />
<asp:Button ID="BtnAdd" runat="server" Text="新增" />
<asp:Button ID="BtnEdit" runat="server" Text="修改" />
<asp:Button ID="BtnDelete" runat="server" Text="刪除" />
<asp:Button ID="BtnSave" runat="server" Text="存檔" />
<asp:Button ID="BtnCancel" runat="server" Text="取消" />
<asp:Button ID="BtnSearch" runat="server" Text="查詢" />
<input type="button" id="BtnPrint1" runat="server" value="報表選單" />
<asp:DropDownList ID="DDLReport" runat="server">
  <asp:ListItem Value="" Text="請選擇" /><asp:ListItem Value="PayList" Text="付款明細表" /><asp:ListItem Value="PayVisa" Text="黏貼憑證" />
</asp:DropDownList>
<asp:Button ID="BtnPrint" runat="server" Text="列印" />
</div>
<div>
動支編號(編號-子號)：<asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" />
<input type="hidden" id="TBFindSql" runat="server" />
<input type="hidden" id="TBOrderTxt" runat="server" />
<input type="hidden" id="TBModFlag" runat="server" />
月份：<asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="True">
  <asp:ListItem Value="0" Text="全部" /><asp:ListItem Value="1" /><asp:ListItem Value="2" /><asp:ListItem Value="3" /><asp:ListItem Value="4" />
  <asp:ListItem Value="5" /><asp:ListItem Value="6" /><asp:ListItem Value="7" /><asp:ListItem Value="8" /><asp:ListItem Value="9" />
  <asp:ListItem Value="10" /><asp:ListItem Value="11" /><asp:ListItem Value="12" />
</asp:DropDownList>
<span style="<%= strShowFlag %>">部門：<asp:DropDownList ID="DDLSortDep" runat="server" AutoPostBack="True" /></span>
審核：<asp:DropDownList ID="DDLSortPassFlag" runat="server" AutoPostBack="True">
  <asp:ListItem Value="0" Text="未審核" /><asp:ListItem Value="1" Text="已審核" /><asp:ListItem Value="" Text="全部" Selected="True" />
</asp:DropDownList>
共 <asp:Label ID="LBRecordCnt" runat="server" /> 筆
</div>
<asp:DataGrid ID="DataGrid1" runat="server" CssClass="grid" AutoGenerateColumns="False" AllowPaging="True" PageSize="5" AllowSorting="True">
  <PagerStyle Position="Top" Mode="NumericPages" />
  <SelectedItemStyle CssClass="sel" />
  <Columns>
    <asp:ButtonColumn ButtonType="LinkButton" CommandName="Select" Text="選" />
    <asp:TemplateColumn HeaderText="動支編號" SortExpression="acmWordNum"><ItemTemplate>
      <asp:Label ID="LBdgAcmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' />
      <asp:Label ID="LBdgAcmNo" runat="server" Visible="False" Text='<%# Eval("acmNo") %>' />
      <asp:Label ID="LBdgAcmNo1" runat="server" Visible="False" Text='<%# Eval("acmNo1") %>' />
      <asp:Label ID="LBdgAcmCateGrpFlag" runat="server" Visible="False" Text='<%# Eval("acmCateGrpFlag") %>' />
    </ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="acmBgtDepName" SortExpression="acmBgtDepName" HeaderText="預算單位" />
    <asp:BoundColumn DataField="acmMarkDate" SortExpression="acmMarkDate" HeaderText="動支日期" />
    <asp:BoundColumn DataField="acmMoney" SortExpression="acmMoney" HeaderText="動支金額" DataFormatString="{0:#,0}" />
    <asp:BoundColumn DataField="acpPaidMoney" SortExpression="acpPaidMoney" HeaderText="已付金額" DataFormatString="{0:#,0}" />
    <asp:BoundColumn DataField="acmWorkUserNo" SortExpression="acmWorkUserNo" HeaderText="承辦人" />
    <asp:BoundColumn DataField="acmUnitPassFlag" SortExpression="acmUnitPassFlag" HeaderText="單位審核" />
    <asp:BoundColumn DataField="acmMemo" SortExpression="acmMemo" HeaderText="摘要" />
    <asp:BoundColumn DataField="acm1Memo" SortExpression="acm1Memo" HeaderText="子號摘要" />
    <asp:BoundColumn DataField="acmFinalFlag" SortExpression="acmFinalFlag" Visible="False" />
    <asp:BoundColumn DataField="acmNo" SortExpression="acmNo" Visible="False" />
    <asp:BoundColumn DataField="acmCateGrpFlag" SortExpression="acmCateGrpFlag" Visible="False" />
    <asp:BoundColumn DataField="acmNo1" SortExpression="acmNo1" Visible="False" />
  </Columns>
</asp:DataGrid>
<ComponentArt:Calendar ID="UCDate" runat="server" />
</form>
</body>
</html>
