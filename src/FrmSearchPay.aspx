<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FrmSearchPay.aspx.vb" Inherits="UI.ActProdPay.Web.FrmSearchPay" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8" />
<title>付款資料查詢</title>
<script type="text/javascript">
function fnVal(id) { return document.getElementById(id).value.replace(/^\s+|\s+$/g, ''); }
// Hands every filled field, as name=value&..., to the opener's TBFindSql (its act list turns them into
// conditions over alias M, each value a parameter), posts back the opener's BtnSearch and closes.
function fnOK() {
    var s = [], v, i, n1 = fnVal('TBMoney').replace(/,/g, ''), n2 = fnVal('TBacvMoney').replace(/,/g, '');
    var ids = ['DDLBgtDep', 'DDLWorkDep', 'DDLWorkUnit', 'DDLMonth', 'TBStaff', 'TBMemo', 'TBAcmWordNum', 'DDLFinalKind', 'DDLLevelKind',
               'DDLPayKind', 'DDLAccKind', 'DDLBgtSource', 'DDLPlan', 'DDLOul', 'TBAcvMemo'];
    if (isNaN(Number(n1)) || isNaN(Number(n2))) { alert('金額請輸入數字。'); return; }
    for (i = 0; i < ids.length; i++) if ((v = fnVal(ids[i]))) s.push(ids[i] + '=' + encodeURIComponent(v));
    if (n1) s.push('TBMoney=' + Number(n1));
    if (n2) s.push('TBacvMoney=' + Number(n2));
    s = s.join('&');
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
