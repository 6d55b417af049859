<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="FrmAcvBgtSourCntEdit.aspx.vb" Inherits="UI.ActProdPay.Web.FrmAcvBgtSourCntEdit" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8" />
<title>預算來源次數</title>
<script type="text/javascript">
function fnGetInfo(value) {
    if (window.opener && window.opener.fnSetBgtSourCnt) window.opener.fnSetBgtSourCnt(value);
}
</script>
</head>
<body>
<form id="form1" runat="server">
預算來源次數：<asp:TextBox ID="ctl_AcvBgtSourCnt" runat="server" Columns="5" />
<asp:Button ID="btnSave" runat="server" Text="存檔" />
</form>
</body>
</html>
