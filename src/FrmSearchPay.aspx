<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FrmSearchPay.aspx.vb" Inherits="UI.ActProdPay.Web.FrmSearchPay" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8" />
<title>付款資料查詢</title>
<script type="text/javascript">
function fnVal(id) { return document.getElementById(id).value.replace(/^\s+|\s+$/g, ''); }
function fnQ(v) { return v.replace(/'/g, "''"); }
function fnMonthDate(n) {   // first day of month n (1..13) of the act's year, as SQL both dialects take
    return "Cast(Cast(M.acmYear+" + (n == 13 ? 1912 : 1911) + " As varchar(4))+'" + ('0' + (n == 13 ? 1 : n)).slice(-2) + "01' As date)";
}
// Builds " And ..." over alias M of the opener's act list from every filled field, hands it to the
// opener's TBFindSql, posts back the opener's BtnSearch and closes.
function fnOK() {
    var s = '', w = '', v, a, n1 = fnVal('TBMoney').replace(/,/g, ''), n2 = fnVal('TBacvMoney').replace(/,/g, '');
    if (isNaN(Number(n1)) || isNaN(Number(n2))) { alert('金額請輸入數字。'); return; }
    if ((v = fnVal('DDLBgtDep'))) s += " And M.acmBgtDepNo='" + fnQ(v) + "'";
    if ((v = fnVal('DDLWorkDep'))) s += " And M.acmWorkDepNo='" + fnQ(v) + "'";
    if ((v = fnVal('DDLWorkUnit'))) s += " And M.acmBizNo='" + fnQ(v) + "'";
    if ((v = fnVal('DDLMonth'))) s += " And M.acmMarkDate Between " + fnMonthDate(Number(v)) + " And " + fnMonthDate(Number(v) + 1) + " And Not (M.acmMarkDate=" + fnMonthDate(Number(v) + 1) + ")";
    if ((v = fnVal('TBStaff'))) s += " And M.acmWorkUserNo Like N'%" + fnQ(v) + "%'";
    if ((v = fnVal('TBMemo'))) s += " And M.acmMemo Like N'%" + fnQ(v) + "%'";
    if (n1) s += " And M.acmMoney=" + Number(n1);
    if ((v = fnVal('TBAcmWordNum'))) s += " And M.acmWordNum Like N'%" + fnQ(v) + "%'";
    if ((v = fnVal('DDLFinalKind'))) s += " And IsNull(M.acmFinalFlag,'0')='" + fnQ(v) + "'";
    if ((v = fnVal('DDLLevelKind'))) s += " And IsNull(M.acmProdLevelKind,'0')='" + fnQ(v) + "'";
    if ((v = fnVal('DDLPayKind'))) s += " And Exists (Select * From actPay P Where P.acmYear=M.acmYear And P.acmNo=M.acmNo And P.acmNo1=IsNull(M1.acmNo1,0) And P.acpPayKind='" + fnQ(v) + "')";
    if ((v = fnVal('DDLAccKind'))) w += " And V.acvAccKind='" + fnQ(v) + "'";
    if ((v = fnVal('DDLBgtSource'))) w += " And V.acvBgtSource='" + fnQ(v) + "'";
    if ((v = fnVal('DDLPlan'))) w += " And V.acvPlanCode='" + fnQ(v) + "'";
    if ((v = fnVal('DDLOul'))) { a = v.split(':'); w += " And V.codCodeVer=" + Number(a[0]) + " And V.acvOutlayCode='" + fnQ(a[1] || '') + "'"; }
    if ((v = fnVal('TBAcvMemo'))) w += " And V.acvMemo Like N'%" + fnQ(v) + "%'";
    if (n2) w += " And V.acvMoney=" + Number(n2);
    if (w) s += " And Exists (Select * From actVisa V Where V.acmYear=M.acmYear And V.acmNo=M.acmNo And V.acmNo1=IsNull(M1.acmNo1,0)" + w + ")";
    if (window.opener && !window.opener.closed) {
        window.opener.document.getElementById('TBFindSql').value = s;
        window.opener.__doPostBack('BtnSearch', '');
    }
    window.close();
}
</script>
</head>
<body>
<form id="form1" runat="server">
<table>
<tr><td>預算單位</td><td><asp:DropDownList ID="DDLBgtDep" runat="server" AutoPostBack="True" /></td></tr>
<tr><td>承辦單位</td><td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td></tr>
<tr><td>業務別</td><td><asp:DropDownList ID="DDLWorkUnit" runat="server" /></td></tr>
<tr><td>月份</td><td><asp:DropDownList ID="DDLMonth" runat="server">
  <asp:ListItem Value="" Text="......" /><asp:ListItem Value="1" /><asp:ListItem Value="2" /><asp:ListItem Value="3" />
  <asp:ListItem Value="4" /><asp:ListItem Value="5" /><asp:ListItem Value="6" /><asp:ListItem Value="7" /><asp:ListItem Value="8" />
  <asp:ListItem Value="9" /><asp:ListItem Value="10" /><asp:ListItem Value="11" /><asp:ListItem Value="12" /></asp:DropDownList> 月</td></tr>
<tr><td>經資門</td><td><asp:DropDownList ID="DDLAccKind" runat="server" /></td></tr>
<tr><td>預算來源</td><td><asp:DropDownList ID="DDLBgtSource" runat="server" /></td></tr>
<tr><td>計畫</td><td><asp:DropDownList ID="DDLPlan" runat="server" AutoPostBack="True" /></td></tr>
<tr><td>用途別</td><td><asp:DropDownList ID="DDLOul" runat="server" /></td></tr>
<tr><td>付款類別</td><td><asp:DropDownList ID="DDLPayKind" runat="server">
  <asp:ListItem Value="" Text="......" /><asp:ListItem Value="0" Text="一般付款" /><asp:ListItem Value="1" Text="預付款" /></asp:DropDownList></td></tr>
<tr><td>承辦人</td><td><asp:TextBox ID="TBStaff" runat="server" /></td></tr>
<tr><td>摘要</td><td><asp:TextBox ID="TBMemo" runat="server" /></td></tr>
<tr><td>動支金額</td><td><asp:TextBox ID="TBMoney" runat="server" /></td></tr>
<tr><td>憑證摘要</td><td><asp:TextBox ID="TBAcvMemo" runat="server" /></td></tr>
<tr><td>憑證金額</td><td><asp:TextBox ID="TBacvMoney" runat="server" /></td></tr>
<tr><td>動支編號</td><td><asp:TextBox ID="TBAcmWordNum" runat="server" /></td></tr>
<tr><td>結案</td><td><asp:DropDownList ID="DDLFinalKind" runat="server">
  <asp:ListItem Value="" Text="......" /><asp:ListItem Value="0" Text="未結案" /><asp:ListItem Value="1" Text="已結案" /></asp:DropDownList></td></tr>
<tr><td>採購等級</td><td><asp:DropDownList ID="DDLLevelKind" runat="server">
  <asp:ListItem Value="" Text="......" /><asp:ListItem Value="0" Text="一般" /><asp:ListItem Value="1" Text="分級" /></asp:DropDownList></td></tr>
</table>
<input type="button" id="BtnOK" runat="server" value="確定" onclick="fnOK();" />
</form>
</body>
</html>
