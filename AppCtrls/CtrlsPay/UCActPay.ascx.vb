' The selected act's payments (pay-number list) and the fields of the shown or new payment (table actPay).
' The shown payment lives in ViewState: PayNo, PayYear, PayAct (act it belongs to), MarkDate, PassDate, PassMoney, PayBat, PassMemo.
Partial Public Class UCActPay
    Inherits System.Web.UI.UserControl

    Public Event DDLPayNo_ChangeEven(ByVal bolFlag As Boolean)
    Public Event GetAllDataBeforeSave()
    ''' <summary>
    ''' This event is raised only from ShowPay, and only for a real payment (number above 0). Its
    ''' first two flags are always False there.
    ''' </summary>
    Public Event SetVisaTypeVal(ByVal bolDoc As Boolean, ByVal bolSeparate As Boolean, ByVal bolAllowance As Boolean, ByVal bolEtcPayment As Boolean, ByVal bolAutoPrePay As Boolean)
    Public Event SetAccPassVal(ByVal strFlag As String, ByVal strUser As String, ByVal strDate As String, ByVal strMemo As String, ByVal dblMoney As Double)
    ''' <summary>
    ''' PreRender raises this event with (True, False, False) when the act's remaining money is zero
    ''' or less.
    ''' </summary>
    Public Event SetBtnStatusByVisaMoneyLeft(ByVal bolAdd As Boolean, ByVal bolEdit As Boolean, ByVal bolDel As Boolean)
    ''' <summary>
    ''' The handler fills the memo through ByRef. AddData then HTML-decodes and trims it into the
    ''' memo box.
    ''' </summary>
    Public Event ShowAcpMemoOnMainPage(ByRef strMemo As String)
    Public Event SetAcmUnitPassVal(ByVal strFlag As String, ByVal strUser As String, ByVal strDate As String)
    Public Event GetAllVisaMoney_Even()

    ' Set by the page on every request (SetAllCtrlVariable)
    Public Property dblTotalVisaMoney As Double
    ''' <summary>
    ''' This value is compared exactly with "add" and "edit". Any other value is treated as
    ''' browsing: the list is on and the fields are read-only.
    ''' </summary>
    Public Property SetWorkStatus As String
    Public Property SetDefYear As Integer
    Public Property SetDefMonth As Integer
    ''' <summary>
    ''' This is a Double, but the queries pass it as Int through CInt, and ActKey formats it the
    ''' same way. An act number such as 35.0 is therefore used as 35.
    ''' </summary>
    Public Property SetDefAcmNo As Double
    Public Property SetDefAcmNo1 As Integer
    Public Property strCtrlModFlag As String
    Public Property strGetUnitFlagVal As String
    Public Property strGetAllowanceFlagVal As String
    Public Property strGetPassFlagVal As String
    Public Property strAutoUnitPass As String
    Public Property strAutoPrePayFlag As String
    Public Property strCtrlEnableMarkDate As String
    Public Property SetAcpPayNo As Integer
    Public Property SetPayKind As String
    Public Property SetAcpPayYear As Integer
    ''' <summary>
    ''' When set, LoadDDLPayNoData tries the payment number kept in ViewState even if it was stored
    ''' for a different act.
    ''' </summary>
    Public Property bolDDLPayNoFlag As Boolean

    ' Handed over by GetAllSaveData while saving
    Private strBgtDep, strTeamNo, strUserNo, strUserName, strDepNo, strPassFlag, strAllowance, strEtc As String

    ''' <summary>
    ''' SaveData reads these fields when it builds its parameters. Control instances are rebuilt for
    ''' each request, so this method must run in the same request, before or during
    ''' GetAllDataBeforeSave.
    ''' </summary>
    Public Sub GetAllSaveData(ByVal p1 As Object, ByVal parBgtDep As String, ByVal parTeamNo As String, ByVal parUserNo As String, ByVal parUserName As String, ByVal parDepNo As String, Optional ByVal p7 As Object = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parAllowance As String = Nothing, Optional ByVal parEtc As String = Nothing)
        strBgtDep = parBgtDep : strTeamNo = parTeamNo : strUserNo = parUserNo : strUserName = parUserName : strDepNo = parDepNo
        strPassFlag = parPassFlag : strAllowance = parAllowance : strEtc = parEtc
    End Sub

    Private Function VS(ByVal strKey As String) As String
        ' A missing key gives Nothing, and appending "" turns it into "". The Val-based getters
        ' below therefore read a missing value as 0.
        Return ViewState(strKey) & ""
    End Function

    Public Function GetAcpPayNo() As Integer
        ' Because of this, 0 means that no payment is shown: ShowPay, for example, blanks the
        ' money when it sees 0.
        Return Val(VS("PayNo"))
    End Function

    Public Function GetAcpPayYear() As Integer
        Return Val(VS("PayYear"))
    End Function

    Public Function GetAcpPassDate() As String
        Return VS("PassDate")
    End Function

    Public Function GetAcpPassMoney() As Double
        Return Val(VS("PassMoney"))
    End Function

    Public Function GetAcpPassBat() As Integer
        Return Val(VS("PayBat"))
    End Function

    Public Function GetAcpPassMemo() As String
        Return VS("PassMemo")
    End Function

    Public Function GetAcpMarkDate() As String
        ' The date is parsed and then reformatted in ROC form. When StrToDate gives Nothing,
        ' DateText returns "".
        Return DateText(ToolsFun.WebDateFun.StrToDate(MarkText()))
    End Function

    ' The mark date typed (when its box is open) or shown
    Private Function MarkText() As String
        ' Enabled is the state that the previous PreRender left, which is kept across postback. A
        ' box rendered disabled is not posted by the browser, so in that case the stored date is
        ' used instead of its text.
        Return If(TBAcpMarkDate.Enabled, TBAcpMarkDate.Text, VS("MarkDate"))
    End Function

    Private Function IsEditing() As Boolean
        Return SetWorkStatus = "add" OrElse SetWorkStatus = "edit"
    End Function

    Private Function ActKey() As String
        ' Example: year 112, act number 35.0 and sub-number 2 give "112-35-2". ShowPay and
        ' SaveData store this key as PayAct, which lets LoadDDLPayNoData tell whether the kept
        ' payment belongs to the act now set.
        Return SetDefYear & "-" & CInt(SetDefAcmNo) & "-" & SetDefAcmNo1
    End Function

    ' Reloads the pay-number list of the act set now and shows the kept, asked-for or last payment.
    Public Sub LoadDDLPayNoData()
        ' While adding or editing, the list and fields are left alone, so reloading from the
        ' database cannot overwrite what has been typed.
        If IsEditing() Then Exit Sub
        ' The query orders by acpPayNo, so the last list item is the highest payment number of
        ' this act, sub-number and pay year.
        Dim objTable As DataTable = GetTable("Select * From actPay Where acmYear=@y And acmNo=@n And acmNo1=@n1 And acpPayYear=@py Order By acpPayNo", {P("@y", SetDefYear), P("@n", CInt(SetDefAcmNo)), P("@n1", SetDefAcmNo1), P("@py", SetAcpPayYear)})
        DDLPayNo.Items.Clear()
        For Each objRow As DataRow In objTable.Rows
            DDLPayNo.Items.Add(objRow("acpPayNo") & "")
        Next
        Dim intIdx As Integer = -1
        ' The choice runs in order: the kept payment when it belongs to this act (or
        ' bolDDLPayNoFlag is set), then SetAcpPayNo, then the last item. Example: kept number 3
        ' for the same act, still in the list, is chosen. If 3 was deleted, the order falls
        ' through.
        If bolDDLPayNoFlag OrElse VS("PayAct") = ActKey() Then intIdx = FindPay(GetAcpPayNo())
        If intIdx < 0 AndAlso SetAcpPayNo > 0 Then intIdx = FindPay(SetAcpPayNo)
        ' For an empty list, Count - 1 is -1, so nothing is selected and ShowPay gets an empty
        ' row.
        If intIdx < 0 Then intIdx = DDLPayNo.Items.Count - 1
        DDLPayNo.SelectedIndex = intIdx
        ' An empty NewRow has every field DBNull. ShowPay then stores 0 or "" for each value and
        ' blanks the money.
        ShowPay(If(intIdx < 0, objTable.NewRow, objTable.Rows(intIdx)))
    End Sub

    Private Function FindPay(ByVal intPayNo As Integer) As Integer
        ' FindByValue returns Nothing when the number is not listed, and IndexOf(Nothing) then
        ' gives -1.
        Return DDLPayNo.Items.IndexOf(DDLPayNo.Items.FindByValue(intPayNo & ""))
    End Function

    ' Shows one payment (an empty row = none) and hands its flags and passes to the page.
    Private Sub ShowPay(ByVal objRow As DataRow)
        With objRow
            ViewState("PayNo") = Val(.Item("acpPayNo") & "")
            ViewState("PayYear") = Val(.Item("acpPayYear") & "")
            ' Storing the current act key here is what later lets LoadDDLPayNoData keep this
            ' payment across reloads of the same act.
            ViewState("PayAct") = ActKey()
            ' The mark date is kept in ROC form for the text box. The pass date is kept in western
            ' form (bolRoc False).
            ViewState("MarkDate") = DateText(.Item("acpMarkDate"))
            ViewState("PassDate") = DateText(.Item("acpPassDate"), False)
            ViewState("PassMoney") = Val(.Item("acpPassMoney") & "")
            ViewState("PayBat") = Val(.Item("acpPayBat") & "")
            ViewState("PassMemo") = .Item("acpPassMemo") & ""
            TBAcpMarkDate.Text = VS("MarkDate")
            ' The money is shown with thousands separators, for example 12345 becomes "12,345",
            ' and it is blank when no payment is shown.
            LBAcpMoney.Text = If(GetAcpPayNo() > 0, Format(Val(.Item("acpMoney") & ""), "#,0"), "")
            TBAcpMemo.Text = .Item("acpMemo") & ""
            If GetAcpPayNo() > 0 Then RaiseEvent SetVisaTypeVal(False, False, .Item("acpAllowanceFlag") & "" = "1", .Item("acpEtcPayment") & "" = "1", .Item("acpAutoPrePayFlag") & "" = "1")
            ' Flag turns a NULL or empty pass flag into "0". The pass date, memo and money are
            ' taken from the values just stored in ViewState.
            RaiseEvent SetAccPassVal(Flag(.Item("acpPassFlag") & "", "0"), .Item("acpPassUser") & "", VS("PassDate"), VS("PassMemo"), GetAcpPassMoney())
            RaiseEvent SetAcmUnitPassVal(Flag(.Item("acpUnitPassFlag") & "", "0"), .Item("acpUnitPassUser") & "", DateText(.Item("acpUnitPassDate")))
        End With
    End Sub

    Private Sub DDLPayNo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DDLPayNo.SelectedIndexChanged
        ' Only the number is stored here; the other fields stay as they were until
        ' LoadDDLPayNoData shows the chosen payment.
        ViewState("PayNo") = Val(DDLPayNo.SelectedValue)
        RaiseEvent DDLPayNo_ChangeEven(True)
    End Sub

    Public Sub AddData()
        ' Number 0 marks a payment that has not been saved. SaveData chooses insert or update from
        ' SetWorkStatus, not from this value.
        ViewState("PayNo") = 0
        ViewState("PayYear") = SetAcpPayYear
        For Each strKey As String In {"PassDate", "PassMoney", "PayBat", "PassMemo"}
            ViewState(strKey) = ""
        Next
        ' A new payment's mark date defaults to today in ROC form.
        ViewState("MarkDate") = DateText(Today)
        TBAcpMarkDate.Text = VS("MarkDate")
        LBAcpMoney.Text = ""
        Dim strMemo As String = ""
        RaiseEvent ShowAcpMemoOnMainPage(strMemo)
        TBAcpMemo.Text = HttpUtility.HtmlDecode(strMemo & "").Trim()
    End Sub

    Public Sub EditData()
        ' The shown payment stays; PreRender opens its fields for the status "edit".
    End Sub

    Public Sub CancelData()
        ' Back to the payment still chosen in the list; PreRender's LoadDDLPayNoData shows it again.
        ViewState("PayNo") = Val(DDLPayNo.SelectedValue)
    End Sub

    ' Inserts the new payment (next number of the act) or updates the shown one, inside the page's transaction.
    Public Sub SaveData(Optional ByVal p1 As Object = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
        ' The page's CheckAllInputData checks only its own (read-only) date box, so the open mark date box is refused here with its message.
        If Trim(MarkText()) <> "" AndAlso ToolsFun.WebDateFun.StrToDate(MarkText()) Is Nothing Then Throw New Exception("請示日期日期格式錯誤。")
        RaiseEvent GetAllDataBeforeSave()
        RaiseEvent GetAllVisaMoney_Even()
        Dim bolAdd As Boolean = SetWorkStatus = "add"
        Dim intPayNo As Integer = GetAcpPayNo()
        ' The next number is the highest acpPayNo of the act and pay year, plus 1, and acmNo1 is
        ' not part of the match. A NULL maximum (no payments yet) reads as "" and gives 1; a
        ' maximum of 4 gives 5.
        If bolAdd Then intPayNo = Val(Exec(objTrans, "Select Max(acpPayNo) From actPay Where acmYear=@y And acmNo=@n And acpPayYear=@py", {P("@y", SetDefYear), P("@n", CInt(SetDefAcmNo)), P("@py", SetAcpPayYear)}, True) & "") + 1
        ' Column and value lists must keep the same order and count, because the update pairs them
        ' by index.
        Dim strCols As String = "acmNo1,acpMarkDate,acpMoney,acpMemo,acpPayKind,acpBgtDepNo,acpTeamNo,acpUserNo,acpUserName,acpDepNo,acpAllowanceFlag,acpEtcPayment,acpAutoPrePayFlag,acpPassFlag"
        Dim strVals As String = "@n1,@md,@m,@memo,@kind,@dep,@team,@uno,@uname,@udep,@alw,@etc,@pre,@pass"
        ' The payment number used for the keys is the new number on add, or the shown number on
        ' edit.
        Dim colPar As List(Of SqlParameter) = PayKeys(SetDefYear, SetDefAcmNo, SetAcpPayYear, intPayNo)
        colPar.AddRange({P("@n1", SetDefAcmNo1), P("@md", ToolsFun.WebDateFun.StrToDate(MarkText()), SqlDbType.DateTime), P("@m", dblTotalVisaMoney, SqlDbType.Float),
                         S("@memo", TBAcpMemo.Text), S("@kind", Flag(SetPayKind, "0")), S("@dep", strBgtDep), S("@team", strTeamNo), S("@uno", strUserNo), S("@uname", strUserName), S("@udep", strDepNo),
                         S("@alw", Flag(strAllowance, strGetAllowanceFlagVal)), S("@etc", Flag(strEtc, "0")), S("@pre", Flag(strAutoPrePayFlag, "0")), S("@pass", Flag(strPassFlag, strGetPassFlagVal))})
        ' The unit-pass columns are written only when automatic unit pass is on or the mod flag is
        ' "5". Otherwise an update leaves them unchanged.
        If strAutoUnitPass = "1" OrElse strCtrlModFlag = "5" Then
            Dim bolUnit As Boolean = strGetUnitFlagVal = "1"
            strCols &= ",acpUnitPassFlag,acpUnitPassDate,acpUnitPassUser"
            strVals &= ",@unit,@ud,@uu"
            ' IIf evaluates both branches, but only the chosen value is used. An unpassed payment
            ' gets flag "0" and Nothing as both its date and its user.
            colPar.AddRange({S("@unit", IIf(bolUnit, "1", "0")), P("@ud", IIf(bolUnit, Today, Nothing), SqlDbType.DateTime), S("@uu", IIf(bolUnit, strUserName, Nothing))})
        End If
        If bolAdd Then
            ' acpReadyFlag is set to '0' only when the row is inserted; updates never touch it.
            Exec(objTrans, "Insert Into actPay (acmYear,acmNo,acpPayYear,acpPayNo,acpReadyFlag," & strCols & ") Values (@y,@n,@py,@pn,'0'," & strVals & ")", colPar)
        Else
            Dim aryVal() As String = strVals.Split(","c)
            ' The update pairs each column with its value, for example
            ' "acmNo1=@n1,acpMarkDate=@md,…". The four keys appear only in the Where clause.
            Exec(objTrans, "Update actPay Set " & String.Join(",", strCols.Split(","c).Select(Function(strCol As String, intIdx As Integer) strCol & "=" & aryVal(intIdx))) & " Where acmYear=@y And acmNo=@n And acpPayYear=@py And acpPayNo=@pn", colPar)
        End If
        ' Storing the new number and the act key after the write makes the page's later reads in
        ' this request, and the next reload of the list, keep this payment.
        ViewState("MarkDate") = GetAcpMarkDate()
        ViewState("PayNo") = intPayNo
        ViewState("PayYear") = SetAcpPayYear
        ViewState("PayAct") = ActKey()
    End Sub

    ' The page's DeleteActPayData has removed the row already; deleting again is harmless. The number stays
    ' (the page still reads it in this request) until PreRender reloads the list.
    Public Sub DeleteData(Optional ByVal p1 As Object = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
        ' The payment is identified by the pay year SetAcpPayYear and the number kept in
        ' ViewState.
        Exec(objTrans, "Delete From actPay Where acmYear=@y And acmNo=@n And acpPayYear=@py And acpPayNo=@pn", PayKeys(SetDefYear, SetDefAcmNo, SetAcpPayYear, GetAcpPayNo()))
    End Sub

    ' Opens the fields in add/edit; outside them disables the page's Add when the act's money is used up.
    Private Sub UCActPay_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        Dim bolEdit As Boolean = IsEditing()
        ' The list is locked while editing, so a different payment cannot be chosen halfway
        ' through. SetEnabled also writes the disabled attribute.
        SetEnabled(DDLPayNo, Not bolEdit)
        TBAcpMemo.Enabled = bolEdit
        ' The mark date box opens only in add or edit, and only when strCtrlEnableMarkDate is "1".
        TBAcpMarkDate.Enabled = bolEdit AndAlso strCtrlEnableMarkDate = "1"
        ' An act number of 0 means that no act is set, so the remaining money is not checked.
        If bolEdit OrElse SetDefAcmNo = 0 Then Exit Sub
        ' Remaining money is the sub-act money when an actMain1 row exists, and otherwise the
        ' act's money. From it is taken the sum of acpMoney of this sub-number's payments in every
        ' pay year. Example: 10000 - (6000 + 4000) = 0.
        Dim objTable As DataTable = GetTable("Select COALESCE(M1.acm1Money, M.acmMoney) - COALESCE((Select Sum(PD.acpMoney) From actPay PD Where PD.acmYear=M.acmYear And PD.acmNo=M.acmNo And PD.acmNo1=@n1), 0) From actMain M Left Join actMain1 M1 On M1.acmYear=M.acmYear And M1.acmNo=M.acmNo And M1.acmNo1=@n1 Where M.acmYear=@y And M.acmNo=@n", {P("@y", SetDefYear), P("@n", CInt(SetDefAcmNo)), P("@n1", SetDefAcmNo1)})
        ' When the act has no row, nothing is raised.
        If objTable.Rows.Count > 0 AndAlso Val(objTable.Rows(0).Item(0) & "") <= 0 Then RaiseEvent SetBtnStatusByVisaMoneyLeft(True, False, False)
    End Sub

End Class
