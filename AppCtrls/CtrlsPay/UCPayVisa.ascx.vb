' Visa (budget) lines of the shown payment (table actVisa) with their total; editable in add/edit
' (the lines and two blank rows), saved and deleted with the payment. A saved line links to
' FrmAcvBgtSourCntEdit.aspx, whose fnGetInfo calls window.opener.fnSetBgtSourCnt(value).
Partial Public Class UCPayVisa
    Inherits System.Web.UI.UserControl

    Public Event SetBtnStatusByVisaMoneyLeft(ByVal bolAdd As Boolean, ByVal bolEdit As Boolean, ByVal bolDel As Boolean)
    ''' <summary>
    ''' SaveData seeds this ByRef value with strCtrlDefAcvPrePayFlag, and the handler may replace
    ''' it.
    ''' </summary>
    Public Event GetAutoPrePayFlag(ByRef strFlag As String)

    ' Set by the page on every request (SetAllCtrlVariable)
    Public Property SetWorkStatus As String
    Public Property SetDefYear As Integer
    Public Property SetDefMonth As Integer
    Public Property SetDefAcmNo As Double
    Public Property intCtrlAcmWordNum As String
    Public Property strCtrlModFlag As String
    Public Property SetDefAcmNo1 As Integer
    Public Property SetDefAcmNoPrv As Double
    ''' <summary>
    ''' This is a Double, but PayKeys takes an Integer, so it is converted (rounded) when the keys
    ''' are built.
    ''' </summary>
    Public Property SetDefPayNo As Double
    Public Property SetDefPayYear As Integer
    Public Property strCtrlUserLevel As String
    Public Property strCtrlDefAcvPrePayFlag As String

    ''' <summary>
    ''' BindLines sets this before DataBind, so ItemDataBound knows whether to enable each row's
    ''' inputs and whether to show the edit link.
    ''' </summary>
    Private bolEditMode As Boolean
    ''' <summary>
    ''' These lookup tables are filled in BindLines just before binding, and SetList reads them for
    ''' every row.
    ''' </summary>
    Private objDepTable, objAccTable, objSrcTable As DataTable
    ''' <summary>
    ''' Outlay lists are cached per department for this request, so rows sharing a department query
    ''' only once.
    ''' </summary>
    Private colOulTable As New Dictionary(Of String, DataTable)

    Public Function GetAllVisaMoney() As Double
        ' Each money box is summed with its commas removed, and a blank box counts as 0. Example:
        ' "1,200", "" and "300" give 1500.
        Return RPVisa.Items.Cast(Of RepeaterItem).Sum(Function(objItem) Num(Txt(objItem, "TBMoney")))
    End Function

    ' Budget department of the first filled line
    Public Function GetBgtDep() As String
        For Each objItem As RepeaterItem In RPVisa.Items
            ' The first row, in display order, whose money is not 0 decides. When no row has
            ' money, "" is returned.
            If Num(Txt(objItem, "TBMoney")) <> 0 Then Return CType(objItem.FindControl("DDLDep"), DropDownList).SelectedValue
        Next
        Return ""
    End Function

    Public Sub AddData()
        ' With bolLoad False the query uses pay number 0 instead of the set payment, so the lines
        ' offered are the two blank rows plus any stored under number 0.
        BindLines(True, False)
    End Sub

    Public Sub EditData()
        BindLines(True, True)
    End Sub

    Public Sub CancelData()
        ' Cancel rebinds the saved lines read-only, which throws away the typed rows.
        BindLines(False, True)
    End Sub

    Private Function Keys() As List(Of SqlParameter)
        Return PayKeys(SetDefYear, SetDefAcmNo, SetDefPayYear, SetDefPayNo)
    End Function

    Public Sub DeleteData(Optional ByVal p1 As Object = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
        Exec(objTrans, "Delete From actVisa Where acmYear=@y And acmNo=@n And acpPayYear=@py And acpPayNo=@pn", Keys())
    End Sub

    ' Deletes the payment's lines and inserts the filled rows (money <> 0); new rows get the act's next acvNo.
    Public Sub SaveData(Optional ByVal p1 As Object = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
        ' Appending "" makes a Nothing default an empty string, which Flag later turns into "0" if
        ' the handler leaves it empty.
        Dim strFlag As String = strCtrlDefAcvPrePayFlag & ""
        RaiseEvent GetAutoPrePayFlag(strFlag)
        ' The highest acvNo is taken across the whole act, before this payment's lines are
        ' deleted. New rows therefore get numbers above every existing line. Example: a maximum of
        ' 7 numbers two new rows 8 and 9.
        Dim intNext As Integer = Val(Exec(objTrans, "Select Max(acvNo) From actVisa Where acmYear=@y And acmNo=@n", {P("@y", SetDefYear), P("@n", CInt(SetDefAcmNo))}, True) & "") + 1
        ' Delete and re-insert make the saved lines match the rows exactly. Rows that already had
        ' a number keep it through LBAcvNo.
        DeleteData(, objTrans)
        For Each objItem As RepeaterItem In RPVisa.Items
            Dim dblMoney As Double = Num(Txt(objItem, "TBMoney"))
            ' Rows with 0 money, including untouched blank rows, are skipped. Clearing a line's
            ' money therefore removes that line on save.
            If dblMoney = 0 Then Continue For
            Dim intAcvNo As Integer = Val(Txt(objItem, "LBAcvNo"))
            ' In a single-line If, both statements after Then run only when the row has no number
            ' yet.
            If intAcvNo = 0 Then intAcvNo = intNext : intNext += 1
            ' Appending "::" ensures that three parts exist. "" gives three empty parts, and
            ' "3:P1:O2" gives "3", "P1" and "O2", with the extra empties ignored.
            Dim aryOul() As String = (CType(objItem.FindControl("DDLOul"), DropDownList).SelectedValue & "::").Split(":"c)
            Dim colPar As List(Of SqlParameter) = Keys()
            colPar.AddRange({P("@v", intAcvNo), P("@n1", SetDefAcmNo1), S("@dep", CType(objItem.FindControl("DDLDep"), DropDownList).SelectedValue),
                             S("@acc", CType(objItem.FindControl("DDLAccKind"), DropDownList).SelectedValue), S("@src", CType(objItem.FindControl("DDLBgtSource"), DropDownList).SelectedValue),
                             P("@ver", Val(aryOul(0))), S("@plan", aryOul(1)), S("@oul", aryOul(2)), P("@m", dblMoney, SqlDbType.Float), S("@memo", Txt(objItem, "TBMemo")),
                             P("@cnt", Val(Txt(objItem, "LBCnt"))), S("@pre", Flag(strFlag, "0"))})
            Exec(objTrans, "Insert Into actVisa (acmYear, acmNo, acvNo, acmNo1, acpPayYear, acpPayNo, acvBgtDepNo, acvAccKind, acvBgtSource, codCodeVer, acvPlanCode, acvOutlayCode, acvMoney, acvMemo, acvBgtSourCnt, acvPrePayFlag)" &
                 " Values (@y, @n, @v, @n1, @py, @pn, @dep, @acc, @src, @ver, @plan, @oul, @m, @memo, @cnt, @pre)", colPar)
        Next
    End Sub

    ' Binds the payment's lines (bolLoad) and, in add/edit, two blank rows for the act's budget department.
    Private Sub BindLines(ByVal bolEdit As Boolean, ByVal bolLoad As Boolean)
        bolEditMode = bolEdit
        ' Passing pay number 0 when bolLoad is False keeps the set payment's lines out of the
        ' table.
        Dim objTable As DataTable = GetTable("Select acvNo, acvBgtDepNo, codCodeVer, acvPlanCode, acvOutlayCode, acvAccKind, acvBgtSource, acvMoney, acvMemo, acvBgtSourCnt From actVisa" &
                                             " Where acmYear=@y And acmNo=@n And acpPayYear=@py And acpPayNo=@pn Order By acvNo", PayKeys(SetDefYear, SetDefAcmNo, SetDefPayYear, IIf(bolLoad, SetDefPayNo, 0)))
        If bolEdit Then
            ' The blank rows take the act's budget department from actMain. If the act has no row,
            ' their department is left blank.
            Dim objDep As DataTable = GetTable("Select acmBgtDepNo From actMain Where acmYear=@y And acmNo=@n", {P("@y", SetDefYear), P("@n", CInt(SetDefAcmNo))})
            For intIdx As Integer = 1 To 2
                Dim objRow As DataRow = objTable.NewRow
                If objDep.Rows.Count > 0 Then objRow("acvBgtDepNo") = objDep.Rows(0).Item(0)
                objTable.Rows.Add(objRow)
            Next
        End If
        ' Only departments with no end date, or one not before today, are offered.
        objDepTable = GetTable("Select depNo, depName From basDep Where depEndDate Is Null Or depEndDate >= @d Order By depNo", {P("@d", Today, SqlDbType.DateTime)})
        objAccTable = GetTable("Select accKindCode, accKindName From basAccKind Order By accKindCode")
        ' Budget sources are limited to the act's year.
        objSrcTable = GetTable("Select bgsCode, bgsName From basBgtSource Where bgsYear=@y Order By bgsCode", {P("@y", SetDefYear)})
        RPVisa.DataSource = objTable
        RPVisa.DataBind()
    End Sub

    Private Sub SetList(ByVal objDDL As DropDownList, ByVal objTable As DataTable, ByVal strSel As String)
        objDDL.Items.Clear()
        For Each objRow As DataRow In objTable.Rows
            objDDL.Items.Add(New ListItem(objRow(0) & " " & objRow(1), objRow(0) & ""))
        Next
        ' A saved code that is not among the offered ones (for example a department that has since
        ' ended) is added as its own item, so re-saving keeps it.
        If strSel <> "" AndAlso objDDL.Items.FindByValue(strSel) Is Nothing Then objDDL.Items.Add(strSel)
        ' For an empty or unknown value the index is -1, which clears the selection; a
        ' DropDownList then shows its first item.
        objDDL.SelectedIndex = objDDL.Items.IndexOf(objDDL.Items.FindByValue(strSel))
    End Sub

    ' Outlay list "ver:plan:outlay" of the row's department
    Private Sub FillOul(ByVal objItem As Control, ByVal strSel As String)
        ' This reads the department that SetList has just selected, so ItemDataBound must fill
        ' DDLDep before calling FillOul.
        Dim strDep As String = CType(objItem.FindControl("DDLDep"), DropDownList).SelectedValue
        If Not colOulTable.ContainsKey(strDep) Then colOulTable(strDep) = GetTable("Select codCodeVer, codPlanCode, oulOutlayCode, oulOutlayName From codDepPlanOutlay Where codYear=@y And depNo=@d Order By codPlanCode, oulOutlayCode", {P("@y", SetDefYear), S("@d", strDep)})
        Dim objDDL As DropDownList = objItem.FindControl("DDLOul")
        objDDL.Items.Clear()
        For Each objRow As DataRow In colOulTable(strDep).Rows
            ' The value joins version, plan and outlay with colons, in the form that SaveData
            ' splits back apart.
            objDDL.Items.Add(New ListItem(objRow(1) & " " & objRow(2) & " " & objRow(3), objRow(0) & ":" & objRow(1) & ":" & objRow(2)))
        Next
        objDDL.SelectedIndex = objDDL.Items.IndexOf(objDDL.Items.FindByValue(strSel))
    End Sub

    Private Sub RPVisa_ItemCreated(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles RPVisa.ItemCreated
        ' ItemCreated runs on every request, including items rebuilt from view state on postback,
        ' so a department change in any row reaches its handler. Items without DDLDep are skipped.
        Dim objDDL As DropDownList = e.Item.FindControl("DDLDep")
        If objDDL IsNot Nothing Then AddHandler objDDL.SelectedIndexChanged, AddressOf DDLDep_SelectedIndexChanged
    End Sub

    Private Sub DDLDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The naming container is the row, so only that row's outlay list is refilled, with no
        ' outlay selected.
        FillOul(CType(sender, Control).NamingContainer, "")
    End Sub

    Private Sub RPVisa_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles RPVisa.ItemDataBound
        Dim objRow As DataRowView = e.Item.DataItem
        ' Rows rebuilt from view state have no data item, so their posted values are left
        ' untouched.
        If objRow Is Nothing Then Exit Sub
        With e.Item
            SetList(.FindControl("DDLDep"), objDepTable, objRow("acvBgtDepNo") & "")
            FillOul(e.Item, objRow("codCodeVer") & ":" & objRow("acvPlanCode") & ":" & objRow("acvOutlayCode"))
            SetList(.FindControl("DDLAccKind"), objAccTable, objRow("acvAccKind") & "")
            SetList(.FindControl("DDLBgtSource"), objSrcTable, objRow("acvBgtSource") & "")
            CType(.FindControl("TBMoney"), TextBox).Text = NumText(objRow("acvMoney"))
            CType(.FindControl("TBMemo"), TextBox).Text = objRow("acvMemo") & ""
            CType(.FindControl("LBCnt"), Label).Text = objRow("acvBgtSourCnt") & ""
            CType(.FindControl("LBAcvNo"), Label).Text = objRow("acvNo") & ""
            ' The link appears only for saved lines and only outside editing. Clicking it records
            ' this row's LBCnt client ID, so that fnSetBgtSourCnt writes the returned value into
            ' that label.
            If objRow("acvNo") & "" <> "" AndAlso Not bolEditMode Then
                CType(.FindControl("LTLink"), Literal).Text = "<a href=""#"" onclick=""strBgtCntSpan='" & .FindControl("LBCnt").ClientID & "';window.open('../src/FrmAcvBgtSourCntEdit.aspx?acmYear=" & SetDefYear &
                    "&amp;acmNo=" & CInt(SetDefAcmNo) & "&amp;acvNo=" & objRow("acvNo") & "','BgtSourCnt','width=360,height=180');return false;"">編輯</a>"
            End If
            ' Only the row's direct child controls are checked, and only drop-down lists and text
            ' boxes are switched on or off.
            For Each objCtrl As Control In .Controls
                If TypeOf objCtrl Is DropDownList OrElse TypeOf objCtrl Is TextBox Then SetEnabled(objCtrl, bolEditMode)
            Next
        End With
    End Sub

    ' Outside add/edit the lines are read again for the payment set now; the total and fnSetBgtSourCnt are written.
    Private Sub UCPayVisa_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        ' In add and edit the rows come back from view state with the posted values, so they are
        ' not rebound here.
        If SetWorkStatus <> "add" AndAlso SetWorkStatus <> "edit" Then BindLines(False, True)
        LBTotal.Text = Format(GetAllVisaMoney(), "#,0")
        ' The script is registered under one type and key, so the page gets it once, however many
        ' times this runs.
        Page.ClientScript.RegisterClientScriptBlock(GetType(UCPayVisa), "fnSetBgtSourCnt", "var strBgtCntSpan='';function fnSetBgtSourCnt(v){var o=document.getElementById(strBgtCntSpan);if(o)o.innerHTML=v;}", True)
    End Sub

End Class
