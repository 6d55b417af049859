<%@ Control Language="C#" AutoEventWireup="false" CodeBehind="UCPayName.ascx.vb" Inherits="AppCtrls.UCPayName" %>
