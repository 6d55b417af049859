<%@ Control Language="C#" AutoEventWireup="false" CodeBehind="CtrlPayGrpItemData.ascx.vb" Inherits="AppCtrlGrpItem.CtrlPayGrpItemData" %>
<asp:CheckBoxList ID="CBLItems" runat="server" RepeatDirection="Horizontal" />
