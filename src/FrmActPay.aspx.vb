Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class FrmActPay
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Default year and month, read from the session on every load; the year also serves as the pay
    ''' year and the table-year suffix in every query this page builds.
    ''' </summary>
    Private intDefYear, intDefMonth As Integer
    ''' <summary>
    ''' Set by BindGrid1Data so that the actual DataGrid1.DataBind runs once, in PreRender, after
    ''' all event handlers have changed the data source or filters.
    ''' </summary>
    Private BindFlag As Boolean = False
    ''' <summary>
    ''' strModFlag comes from the menu's "mod" key; the values "2", "3" and "5" select which pass
    ''' checkbox the user may work, which grid filters apply and which buttons are enabled; any
    ''' other value gets the most restricted behaviour.
    ''' </summary>
    Public strDefKidNum, strDefBaseKidNum, strModFlag As String
    ''' <summary>
    ''' Holds the acmNo of a record just added; PreRender sees it non-zero, moves the grid to that
    ''' record and resets it to Nothing (0).
    ''' </summary>
    Private intAddAcmNo As Integer
    Private intAddAcmNo1 As Integer
    Private intAddAcmYear As Integer
    Private strDefUserNo, strDefUserName As String
    Private strDefDepNo, strDefDepName, strDefRankNo As String
    Private strDefTeamNo, strDefTeamName As String
    Private strLoginDepNo As String
    Private strLoginUserName As String
    ''' <summary>
    ''' Starts as "9" and is reset to "9" when the session level is blank; it is later compared
    ''' numerically (&lt;= 2, &gt; 2), so it must stay a numeric string.
    ''' </summary>
    Private strDefUserLevel As String = "9"
    Private strLoginUserNo As String
    Private strLoginDepName As String
    Private bolDDLPayNoFlag As Boolean
    ''' <summary>
    ''' Strongly typed references to the user controls loaded in InitComplete; objCtrl1 and objCtrl3
    ''' are always added, the others may be Nothing and every use of them is guarded.
    ''' </summary>
    Private objCtrl1 As AppCtrls.UCActPay
    Private objCtrl3 As AppCtrls.UCPayVisa
    Private objCtrl2 As Object
    Private objCtrl4 As AppCtrls.UCPayName
    Private objCtrl8 As AppCtrls.UCPayDtlProd
    Private objCtrl9 As AppCtrls.UCActPayProd
    ''' <summary>
    ''' Raw LoadControl results; each is cast into its typed objCtrl field, and setting one to
    ''' Nothing together with its typed field keeps that control out of later configuration and
    ''' saving.
    ''' </summary>
    Private objTmpCtrl1, objTmpCtrl3, objTmpCtrl2, objTmpCtrl4, objTmpCtrl8, objTmpCtrl9, objTmpCtrl7 As Object
    Private objCtrl7 As AppCtrlGrpItem.CtrlPayGrpItemData
    Private intHisListFlag As Integer
    ''' <summary>
    ''' Menu-driven switches with their defaults; each can be overridden by a matching key in the
    ''' menu's mnuMode string parsed in Page_Load.
    ''' </summary>
    Private strAutoUnitPass As String = "0"
    Private strLoadSortDepFlag As String = "0"
    Private strLoadAddMe As String = ""
    Private strAllowAdd As String = "1"
    Private strShowNotUnitPass As String = "0"
    ''' <summary>
    ''' Val turns a missing or non-numeric AppSettings entry into 0, so only a setting of 1 yields
    ''' "1", which turns on the accounting-system checks and deletions before edit, delete and pass.
    ''' </summary>
    Private strSentFlag As String = Val(Configuration.ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "").ToString
    ''' <summary>
    ''' Lock date from the session, defaulting to "1911/01/01" when absent; CheckLockDate compares
    ''' it with the record's mark date to lock edit and delete.
    ''' </summary>
    Private strLockDate As String
    Private intUserLevel As Integer
    ''' <summary>
    ''' Public style strings, so code outside the class can read them; strShowFlag is set to
    ''' "display:black" or "display:none" depending on the mode.
    ''' </summary>
    Public strShowByPassFlag As String = "display:none"
    Public strShowFlag As String = "display:none"
    Private strAcmWordNum As String
    ''' <summary>
    ''' Built in PreRenderComplete only when a header record is loaded, pointing at FrmPassData.aspx
    ''' with the year, acmNo and current pay number.
    ''' </summary>
    Public strPassFrameSrc As String
    ''' <summary>
    ''' Taken from the query strings acppayno and acmno1; Val makes a missing value 0, and 0
    ''' disables their use.
    ''' </summary>
    Private intDefAcpPayNo, intDefAcmNo1 As Integer
    Private strMenuID As String
    ''' <summary>
    ''' Empty unless set by the menu or found by menu alias/name in Page_Load; when still empty
    ''' after that lookup, objCtrl7 is dropped for the request.
    ''' </summary>
    Private strAtkCodeForTmpPay As String = ""
    Private strAutoPassByModify As String = "0"
    Private strEnableMarkDate As String
    Private strDefAcvPrePayFlag As String = ""
    Private strDefAcmActKind As String = ""

    ''' <summary>
    ''' Dynamic user controls must be recreated on every request before view state loads so their
    ''' state and events survive postbacks, which is why loading and handler wiring live here rather
    ''' than in Page_Load.
    ''' </summary>
    Private Sub FrmActPay_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
        objTmpCtrl1 = Me.LoadControl("..\AppCtrls\CtrlsPay\UCActPay.ascx")
        objTmpCtrl3 = Me.LoadControl("..\AppCtrls\CtrlsPay\UCPayVisa.ascx")
        objTmpCtrl8 = Me.LoadControl("..\AppCtrls\CtrlsProd\UCPayDtlProd.ascx")
        objTmpCtrl9 = Me.LoadControl("..\AppCtrls\CtrlsProd\UCActPayProd.ascx")
        ' A failure to load UCPayName is swallowed and leaves the control Nothing, so the page
        ' still works without it.
        Try
            objTmpCtrl4 = Me.LoadControl("..\AppCtrls\CtrlsPay\UCPayName.ascx")
        Catch ex As Exception
            objTmpCtrl4 = Nothing
        End Try
        objCtrl1 = CType(objTmpCtrl1, AppCtrls.UCActPay)
        objCtrl3 = CType(objTmpCtrl3, AppCtrls.UCPayVisa)
        PlaceHolder1.Controls.Add(objCtrl1)
        PlaceHolder3.Controls.Add(objCtrl3)
        Dim OtherHolder As PlaceHolder
        If objTmpCtrl4 IsNot Nothing Then
            objCtrl4 = CType(objTmpCtrl4, AppCtrls.UCPayName)
            ' PlaceHolder4 is optional in the markup; without it the loaded control is discarded
            ' so it is neither configured nor saved.
            OtherHolder = CType(Me.FindControl("PlaceHolder4"), PlaceHolder)
            If OtherHolder IsNot Nothing Then
                OtherHolder.Controls.Add(objCtrl4)
            Else
                objCtrl4 = Nothing
                objTmpCtrl4 = Nothing
            End If
        End If
        ' When PlaceHolder8 exists, the control is loaded again here and this instance replaces
        ' the one loaded above; any load or cast error leaves both references Nothing.
        OtherHolder = CType(Me.FindControl("PlaceHolder8"), PlaceHolder)
        If OtherHolder IsNot Nothing Then
            Try
                objTmpCtrl8 = Me.LoadControl("..\AppCtrls\CtrlsProd\UCPayDtlProd.ascx")
                objCtrl8 = CType(objTmpCtrl8, AppCtrls.UCPayDtlProd)
                If objCtrl8 IsNot Nothing Then OtherHolder.Controls.Add(objCtrl8)
            Catch ex As Exception
                objTmpCtrl8 = Nothing
                objCtrl8 = Nothing
            End Try
        End If
        ' The group-item control is loaded only when PlaceHolder7 exists; Page_Load may still drop
        ' it when no attach code can be found for the menu.
        OtherHolder = CType(Me.FindControl("PlaceHolder7"), PlaceHolder)
        If OtherHolder IsNot Nothing Then
            Try
                objTmpCtrl7 = Me.LoadControl("..\AppCtrlGrpItem\CtrlPayGrpItemData.ascx")
                objCtrl7 = CType(objTmpCtrl7, AppCtrlGrpItem.CtrlPayGrpItemData)
                If objCtrl7 IsNot Nothing Then OtherHolder.Controls.Add(objCtrl7)
            Catch ex As Exception
                objTmpCtrl7 = Nothing
                objCtrl7 = Nothing
            End Try
        End If
        ' The UCActPayProd instance placed in PlaceHolder9 also gets its three events wired, so it
        ' can pull product totals from objCtrl8 and read or set the CBSecrearyFlag state on this
        ' page.
        OtherHolder = CType(Me.FindControl("PlaceHolder9"), PlaceHolder)
        If OtherHolder IsNot Nothing Then
            Try
                objTmpCtrl9 = Me.LoadControl("..\AppCtrls\CtrlsProd\UCActPayProd.ascx")
                objCtrl9 = CType(objTmpCtrl9, AppCtrls.UCActPayProd)
                If objCtrl9 IsNot Nothing Then OtherHolder.Controls.Add(objCtrl9)
                If objCtrl9 IsNot Nothing Then AddHandler objCtrl9.GetAcmProdFac, AddressOf SetAllAcmProdFac
                If objCtrl9 IsNot Nothing Then AddHandler objCtrl9.GetCBStatus, AddressOf SetCBStatus
                If objCtrl9 IsNot Nothing Then AddHandler objCtrl9.SetQuotFlag, AddressOf SetQuotFlag
            Catch ex As Exception
                objTmpCtrl9 = Nothing
                objCtrl9 = Nothing
            End Try
        End If
        ' Each handler wired here for objCtrl1 and objCtrl3 is detached again at the end of
        ' PreRenderComplete.
        AddHandler objCtrl1.DDLPayNo_ChangeEven, AddressOf DDLPayNo_ChangeEven
        AddHandler objCtrl1.GetAllDataBeforeSave, AddressOf SetAllDataBeforeSaveEven
        AddHandler objCtrl1.SetVisaTypeVal, AddressOf SetVisaTypeVal
        AddHandler objCtrl1.SetAccPassVal, AddressOf SetAccPassVal
        AddHandler objCtrl1.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        AddHandler objCtrl1.ShowAcpMemoOnMainPage, AddressOf SetAcpMemo
        AddHandler objCtrl1.SetAcmUnitPassVal, AddressOf SetAcmUnitPassVal
        AddHandler objCtrl1.GetAllVisaMoney_Even, AddressOf GetAllVisaMoney
        AddHandler objCtrl3.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        AddHandler objCtrl3.GetAutoPrePayFlag, AddressOf SetAutoPrePayFlag
    End Sub

    ''' <summary>
    ''' Runs when objCtrl1 raises GetAllVisaMoney_Even, so objCtrl1 gets the current visa total held
    ''' by objCtrl3 without the two controls referencing each other.
    ''' </summary>
    Private Sub GetAllVisaMoney()
        objCtrl1.dblTotalVisaMoney = objCtrl3.GetAllVisaMoney
    End Sub

    ''' <summary>
    ''' Only ever disables; a False flag leaves the button's current state as it is, so buttons
    ''' turned off here stay off until another method enables them.
    ''' </summary>
    Private Sub SetBtnEnabledByVisaMoney(Optional ByVal parAddFlag As Boolean = False, Optional ByVal parEditFlag As Boolean = False, Optional ByVal parDelFlag As Boolean = False)
        If parAddFlag Then BtnAdd.Enabled = False
        If parEditFlag Then BtnEdit.Enabled = False
        If parDelFlag Then BtnDelete.Enabled = False
    End Sub

    ''' <summary>
    ''' The memo comes from cell 8 of the selected grid row; when no valid row is selected the
    ''' caller's ByRef value is left unchanged.
    ''' </summary>
    Private Sub SetAcpMemo(ByRef parMemo As String)
        If Me.DataGrid1.SelectedIndex > -1 AndAlso Me.DataGrid1.SelectedIndex < Me.DataGrid1.Items.Count Then parMemo = DataGrid1.Items(DataGrid1.SelectedIndex).Cells(8).Text
    End Sub

    ''' <summary>
    ''' Raised by objCtrl1 just before it saves, so it receives the page-level flags it cannot see
    ''' itself: each checkbox becomes "1" or "0", or Nothing when the checkbox is absent from the
    ''' page.
    ''' </summary>
    Private Sub SetAllDataBeforeSaveEven()
        Dim objCtrl As CheckBox
        Dim strAcmEtcPayment As String = Nothing
        objCtrl = CType(Me.FindControl("CBEPayment"), CheckBox)
        If objCtrl IsNot Nothing Then strAcmEtcPayment = IIf(Not objCtrl.Checked, "0", "1")
        objCtrl = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        Dim strAcmAllowanceFlag As String = Nothing
        If objCtrl IsNot Nothing Then strAcmAllowanceFlag = IIf(Not objCtrl.Checked, "0", "1")
        ' The budget department comes from objCtrl3 and the acc-pass flag from CBAccPassFlag; the
        ' seventh argument is left at its default.
        objCtrl1.GetAllSaveData(Nothing, objCtrl3.GetBgtDep, strDefTeamNo, strLoginUserNo, strLoginUserName, strLoginDepNo, , IIf(Me.CBAccPassFlag.Checked, "1", "0"), strAcmAllowanceFlag, strAcmEtcPayment)
    End Sub

    ''' <summary>
    ''' Page_Load validates the session and menu access, loads all session defaults, parses the
    ''' menu's mode string into the configuration fields and finally pushes that state into the
    ''' child controls.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim MenuData As Collections.SortedList

        ' Session check comes first, before any session value is read.
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), "1")
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")
        strDefUserLevel = Session("default_Level")
        If strDefUserLevel = "" Then strDefUserLevel = "9"
        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")
        ' A missing session value yields "" through the concatenation and is then replaced by the
        ' earliest default date.
        strLockDate = Session("LackDate") & ""
        If strLockDate = "" Then strLockDate = "1911/01/01"

        ' MenuID is mandatory; without it, or when the menu lookup returns no PK_MnuNo, a
        ' no-permission message is shown and the response ends.
        strMenuID = Request.QueryString("MenuID")
        If strMenuID <> Nothing Then
            MenuData = DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID, Nothing)
            If MenuData.Item("PK_MnuNo") & "" = "" Then
                ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                Dim TmpAry() As String, TmpMnuMode As String, IntIdx As Integer
                TmpMnuMode = MenuData.Item("mnuMode") & ""
                ' mnuMode holds "&"-separated key=value pairs with keys matched
                ' case-insensitively; for example "mod=2&HisListFlag=9&AllowAdd=0" sets strModFlag
                ' to "2", intHisListFlag to 9 and strAllowAdd to "0", and unknown keys are
                ' ignored.
                TmpAry = Split(TmpMnuMode, "&")
                For IntIdx = 0 To UBound(TmpAry)
                    If LCase(Split(TmpAry(IntIdx), "=")(0)) = "mod" Then
                        strModFlag = Split(TmpAry(IntIdx), "=")(1)
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("AcmKidNum") Then
                        strDefKidNum = Split(TmpAry(IntIdx), "=")(1)
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("BaseAcmKidNum") Then
                        strDefBaseKidNum = Split(TmpAry(IntIdx), "=")(1)
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("HisListFlag") Then
                        intHisListFlag = Split(TmpAry(IntIdx), "=")(1)
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("AutoUnitPass") Then
                        strAutoUnitPass = Split(TmpAry(IntIdx), "=")(1)
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("LoadSortDepFlag") Then
                        strLoadSortDepFlag = Split(TmpAry(IntIdx), "=")(1)
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("AllowAdd") Then
                        strAllowAdd = Split(TmpAry(IntIdx), "=")(1)
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("ShowNotUnitPass") Then
                        strShowNotUnitPass = Split(TmpAry(IntIdx), "=")(1)
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("AtkCodeForTmpPay") Then
                        strAtkCodeForTmpPay = Split(TmpAry(IntIdx), "=")(1)
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("AutoPassByModify") Then
                        ' AutoPassByModify and EnableMarkDate fall back to "0" when the key is
                        ' present with an empty value.
                        strAutoPassByModify = IIf(Split(TmpAry(IntIdx), "=")(1) & "" = "", "0", Split(TmpAry(IntIdx), "=")(1))
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("EnableMarkDate") Then
                        strEnableMarkDate = IIf(Split(TmpAry(IntIdx), "=")(1) & "" = "", "0", Split(TmpAry(IntIdx), "=")(1))
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("DefPrePayFlag") Then
                        strDefAcvPrePayFlag = Split(TmpAry(IntIdx), "=")(1) & ""
                    ElseIf LCase(Split(TmpAry(IntIdx), "=")(0)) = LCase("acmActKind") Then
                        strDefAcmActKind = Split(TmpAry(IntIdx), "=")(1) & ""
                    End If
                Next
            End If
        Else
            ToolsFun.WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If

        ' A non-empty acmkidnum query string overrides the kid number from the menu; acmwordnum,
        ' when given, switches LoadGrid1Data to show that single record family.
        If Request.QueryString("acmkidnum") & "" <> "" Then strDefKidNum = Request.QueryString("acmkidnum") & ""
        strAcmWordNum = Request.QueryString("acmwordnum") & ""
        intDefAcmNo1 = Val(Request.QueryString("acmno1") & "")
        intDefAcpPayNo = Val(Request.QueryString("acppayno") & "")

        ' The pass table is visible only in mode "2".
        If strModFlag = "2" Then
            TablePass.Visible = True
        Else
            TablePass.Visible = False
        End If

        ' First request only: the month dropdown is selected by position equal to the default
        ' month, and the delete button asks for confirmation twice on the client.
        If Not IsPostBack Then
            DDLSortMonth.SelectedIndex = intDefMonth
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            BtnSearch.Attributes.Add("onclick", "fnCallSearchDialog();")
            ' The save button runs the client-side DisableAfterSubmit and then issues its own
            ' postback reference, so the server click event still fires after the button is
            ' disabled.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & GetPostBackEventReference(Me.BtnSave) & ";")
            ' Modes "2" and "3" list every department valid today, with a leading placeholder
            ' item, and preselect the user's department; other modes list only the user's own
            ' department.
            If strModFlag = "2" OrElse strModFlag = "3" Then
                strShowFlag = "display:black"
                ToolsFun.WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , System.DateTime.Today), "......", )
                DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortDep.Items, strDefDepNo)
            Else
                strShowFlag = "display:none"
                ToolsFun.WebDDListFun.SetItems(DDLSortDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, strDefDepNo, , System.DateTime.Today), )
            End If
            ' Browse-mode buttons first, then the grid data source; the bind itself happens in
            ' PreRender.
            BtnSaveStatus()
            BindGrid1Data()
        End If

        ' With no attach code from the menu, it is looked up by the menu alias, or by the menu
        ' name when the alias is blank; if that also fails the group-item control is dropped.
        If strAtkCodeForTmpPay & "" = "" Then
            Dim strMenuAlias As String = ""
            strMenuAlias = MenuData.Item("mnuAlias") & ""
            If strMenuAlias = "" Then strMenuAlias = MenuData.Item("mnuName") & ""
            strAtkCodeForTmpPay = DB.AttItems.DAT.attGroupItem.GetAttItemForMenuVal(strMenuAlias & "")
            If strAtkCodeForTmpPay & "" = "" Then
                objCtrl7 = Nothing
                objTmpCtrl7 = Nothing
            End If
        End If

        ' Runs on every request so the child controls know the year, the record and the mode
        ' before their own events fire.
        SetAllCtrlVariable()
        TBModFlag.Value = strModFlag

        ' The final display style depends on mode "2" alone, so in mode "3" it ends as
        ' "display:none" even though it was set visible above.
        If strModFlag = "2" Then
            strShowFlag = "display:black"
        Else
            strShowFlag = "display:none"
        End If
    End Sub

    ''' <summary>
    ''' Handler for objCtrl1's SetVisaTypeVal; only the allowance, e-payment and auto pre-pay flags
    ''' are copied onto checkboxes, each only when that checkbox exists on the page.
    ''' </summary>
    Private Sub SetVisaTypeVal(ByVal parDocFlag As Boolean, ByVal parSeparateFlag As Boolean, ByVal parAllowanceFlag As Boolean, ByVal parAcpEtcPaymemnt As Boolean, ByVal parAcpAutoPrePayFlag As Boolean)
        Dim objCtrl As CheckBox

        objCtrl = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Checked = parAllowanceFlag
        objCtrl = CType(Me.FindControl("CBEPayment"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Checked = parAcpEtcPaymemnt
        objCtrl = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Checked = parAcpAutoPrePayFlag
    End Sub

    ''' <summary>
    ''' Shows the accounting pass state from objCtrl1: the tooltip holds "name｜date", the date is
    ''' converted by WDateToCDate, and money is formatted "#,0", so 12345.6 shows as "12,346".
    ''' </summary>
    Private Sub SetAccPassVal(ByVal parAccPassFlag As String, ByVal parPassUserName As String, ByVal parPassDate As String, ByVal parPassMemo As String, Optional ByVal parPassMoney As Double = 0)
        Me.CBAccPassFlag.Checked = IIf((parAccPassFlag & "") = "1", True, False)
        Me.CBAccPassFlag.ToolTip = parPassUserName & "｜" & parPassDate
        Dim objTmpCtrl As TextBox
        objTmpCtrl = CType(Me.FindControl("TBAcpPassDate"), TextBox)
        If objTmpCtrl IsNot Nothing Then objTmpCtrl.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parPassDate) & ""
        objTmpCtrl = CType(Me.FindControl("TBAcpPassMoney"), TextBox)
        If objTmpCtrl IsNot Nothing Then objTmpCtrl.Text = Format(parPassMoney, "#,0")
        objTmpCtrl = CType(Me.FindControl("TBAcpPassMemo"), TextBox)
        If objTmpCtrl IsNot Nothing Then objTmpCtrl.Text = parPassMemo & ""
    End Sub

    ''' <summary>
    ''' The tooltip uses the same "name｜date" layout; AccPassProcess later inspects this tooltip to
    ''' decide whether to write or clear the unit pass.
    ''' </summary>
    Private Sub SetAcmUnitPassVal(ByVal parAcmUnitPassFlag As String, ByVal parAcmUnitPassName As String, ByVal parAcmUnitPassDate As String)
        Me.CBAcpUnitPassFlag.Checked = IIf((parAcmUnitPassFlag & "") = "1", True, False)
        Me.CBAcpUnitPassFlag.ToolTip = parAcmUnitPassName & "｜" & parAcmUnitPassDate
    End Sub

    ''' <summary>
    ''' PreRender performs the deferred bind, then picks which record the header shows, depending on
    ''' the work status left by the event handlers, and finally reconfigures the child controls with
    ''' the reloaded pay-number dropdown.
    ''' </summary>
    Private Sub FrmActPay_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Dim objCtrl As Label
        Dim objItem As DataGridItem
        Dim intTmpAcmNo, intTmpAcmNo1 As Integer
        Dim strTmpAcmWordNum As String

        ' Binds here, after all handlers, so a data source set by several handlers in one request
        ' is bound only once.
        If BindFlag Then
            DataGrid1.DataBind()
            BindFlag = False
        End If
        ' A search request rebinds using the find text, clamps the selection, loads the selected
        ' row's header through GetCurrentData and marks the row with "V"; an empty result clears
        ' the header instead.
        If Me.ViewState("strWorkStatus") = "search" Then
            Me.BindGrid1Data(, , , , , , , TBFindSql.Value)
            Me.ViewState("strWorkStatus") = ""
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                Me.CheckGrid1IndexValide()
                objItem = DataGrid1.Items(DataGrid1.SelectedIndex)
                objCtrl = CType(objItem.FindControl("LBdgAcmNo"), Label)
                ' Label text is converted implicitly to Integer, so these labels must hold numeric
                ' text.
                If objCtrl IsNot Nothing Then intTmpAcmNo = objCtrl.Text
                objCtrl = CType(objItem.FindControl("LBdgAcmNo1"), Label)
                If objCtrl IsNot Nothing Then intTmpAcmNo1 = objCtrl.Text
                objCtrl = CType(objItem.FindControl("LBdgAcmWordNum"), Label)
                If objCtrl IsNot Nothing Then strTmpAcmWordNum = objCtrl.Text
                objItem = Nothing
                Me.GetCurrentData(intTmpAcmNo, intTmpAcmNo1, strTmpAcmWordNum)
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else
                Me.TxtClear()
            End If
        ElseIf Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then
            If DataGrid1.Items.Count > 0 Then
                Me.CheckGrid1IndexValide()
                ' Comparing with Nothing tests against 0, so any saved non-zero acmNo triggers the
                ' move.
                If intAddAcmNo <> Nothing Then
                    Me.MoveToCurrentData(intAddAcmNo, , , , intAddAcmNo1)
                    intAddAcmNo = Nothing
                Else
                    objItem = DataGrid1.Items(DataGrid1.SelectedIndex)
                    objCtrl = CType(objItem.FindControl("LBdgAcmNo"), Label)
                    If objCtrl IsNot Nothing Then intTmpAcmNo = objCtrl.Text
                    objCtrl = CType(objItem.FindControl("LBdgAcmNo1"), Label)
                    If objCtrl IsNot Nothing Then intTmpAcmNo1 = objCtrl.Text
                    objCtrl = CType(objItem.FindControl("LBdgAcmWordNum"), Label)
                    If objCtrl IsNot Nothing Then strTmpAcmWordNum = objCtrl.Text
                    objItem = Nothing
                    Me.GetCurrentData(intTmpAcmNo, intTmpAcmNo1, strTmpAcmWordNum)
                End If
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            Else
                Me.TxtClear()
            End If
            Me.ViewState("strWorkStatus") = ""
        Else
            If DataGrid1.Items.Count > 0 Then
                Me.CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
            End If
        End If
        ' Page status 2 also passes the pay-number dropdown flag into objCtrl1 and reloads its
        ' pay-number list, now that the header fields reflect the chosen record.
        Me.SetAllCtrlVariable(, 2)

        ' Button rules from CheckBtnFun apply only while browsing; BtnAddStatus has already set
        ' the buttons for add and edit.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" Then Me.CheckBtnFun()
    End Sub

    ''' <summary>
    ''' PreRenderComplete runs after PreRender, so its button rules here override CheckBtnFun; it
    ''' also builds the report and dialog client scripts, applies the lock date, and detaches
    ''' handlers and references.
    ''' </summary>
    Private Sub FrmActPay_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
        ' The pass frame URL is built only when the header carries an acmNo in the tooltip.
        If Me.TBAcmWordNum.ToolTip <> "" Then Me.strPassFrameSrc = "../UI.Comm.Web/FrmPassData.aspx?acmYear=" & intDefYear & "&acmno=" & Val(TBAcmWordNum.ToolTip) & "&acpPayYear=" & intDefYear & "&acppayno=" & objCtrl1.GetAcpPayNo

        ' While browsing, no current pay number (0) means nothing can be printed, edited or
        ' deleted.
        If ViewState("strWorkStatus") = "add" OrElse ViewState("strWorkStatus") = "edit" Then
        Else
            If objCtrl1.GetAcpPayNo = 0 Then
                Me.BtnPrint.Enabled = False
                Me.BtnPrint1.Disabled = True
                Me.BtnEdit.Enabled = False
                Me.BtnDelete.Enabled = False
            Else
                Me.BtnPrint.Enabled = True
                Me.BtnPrint1.Disabled = False
            End If
        End If
        ' An empty grid disables every action button, including add.
        If DataGrid1.Items.Count = 0 Then
            Me.BtnPrint.Enabled = False
            Me.BtnPrint1.Disabled = True
            Me.BtnAdd.Enabled = False
            Me.BtnEdit.Enabled = False
            Me.BtnDelete.Enabled = False
        End If
        If strAllowAdd = "0" Then
            Me.BtnAdd.Enabled = False
        End If

        If Me.ViewState("strWorkStatus") = "add" OrElse Me.ViewState("strWorkStatus") = "edit" Then
        Else
            ' In mode "2" a user level of 2 or less, except "0", may edit and delete even passed
            ' records; for example "1" enables both, "0" and "3" change nothing; other modes lock
            ' edit and delete once the acc-pass box is checked.
            If strModFlag = "2" Then
                If CDbl(strDefUserLevel) <= 2 And strDefUserLevel <> "0" Then
                    Me.BtnEdit.Enabled = True
                    Me.BtnDelete.Enabled = True
                End If
            ElseIf strModFlag = "5" Then
                If Me.CBAccPassFlag.Checked Then
                    Me.BtnEdit.Enabled = False
                    Me.BtnDelete.Enabled = False
                End If
            Else
                If Me.CBAccPassFlag.Checked Then
                    Me.BtnEdit.Enabled = False
                    Me.BtnDelete.Enabled = False
                End If
            End If
        End If
        If Me.ViewState("strWorkStatus") = "add" OrElse Me.ViewState("strWorkStatus") = "edit" Then
        Else
            ' Skipped during add and edit so an in-progress edit is not locked halfway.
            Me.ChkActDataInCash()
        End If

        Dim objCtrl As Label
        ' The acmNo1 of the selected row defaults to 0 and goes into the report arguments.
        Dim intAcmNo1 As Integer = 0
        If Me.DataGrid1.Items.Count > 0 Then
            objCtrl = CType(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).FindControl("LBdgAcmNo1"), Label)
            If objCtrl IsNot Nothing Then intAcmNo1 = objCtrl.Text
        End If
        ' The pay year falls back to the default year when objCtrl1 reports none; for example with
        ' no pay year and year 112 the argument reads "&acpPayYear=112".
        Dim strTmpRptArg As String = "&acmYear=" & intDefYear & "&acmNo=" & Val(Me.TBAcmWordNum.ToolTip) & "&acmwordnum=" & Me.TBAcmWordNum.Text & "&acmNo1=" & intAcmNo1 & "&acpPayYear=" & CStr(IIf(Val(Me.objCtrl1.GetAcpPayYear) = 0, intDefYear, Me.objCtrl1.GetAcpPayYear)) & "&acpPayNo=" & Me.objCtrl1.GetAcpPayNo & "&acmkidnum=" & strDefKidNum & "&page1qty=7&page2qty=43"
        Me.BtnPrint1.Attributes.Add("onclick", "fnCallReportMenu('" & strTmpRptArg & "');")
        Dim BtnPayDtlData As HtmlControls.HtmlInputButton = CType(Me.FindControl("BtnPayDtlData"), HtmlControls.HtmlInputButton)
        If BtnPayDtlData IsNot Nothing Then BtnPayDtlData.Attributes.Add("onclick", "fnCallPayDtlDialog('" & strTmpRptArg & "');")
        ' Applied last, so the lock-date check can still disable edit and delete after all the
        ' rules above.
        DB.Base.BIZ.BaseBiz.CheckLockDate(strDefUserLevel, TBAcmMarkDate.Text, strLockDate, BtnEdit, BtnDelete)

        ' Detaches every handler wired to objCtrl1 and objCtrl3 in InitComplete; the wiring there
        ' and this list must be changed together.
        RemoveHandler objCtrl1.DDLPayNo_ChangeEven, AddressOf DDLPayNo_ChangeEven
        RemoveHandler objCtrl1.GetAllDataBeforeSave, AddressOf SetAllDataBeforeSaveEven
        RemoveHandler objCtrl1.SetVisaTypeVal, AddressOf SetVisaTypeVal
        RemoveHandler objCtrl1.SetAccPassVal, AddressOf SetAccPassVal
        RemoveHandler objCtrl1.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler objCtrl1.ShowAcpMemoOnMainPage, AddressOf SetAcpMemo
        RemoveHandler objCtrl1.SetAcmUnitPassVal, AddressOf SetAcmUnitPassVal
        RemoveHandler objCtrl1.GetAllVisaMoney_Even, AddressOf GetAllVisaMoney
        RemoveHandler objCtrl3.SetBtnStatusByVisaMoneyLeft, AddressOf SetBtnEnabledByVisaMoney
        RemoveHandler objCtrl3.GetAutoPrePayFlag, AddressOf SetAutoPrePayFlag

        ' Only the page's fields are cleared here; the controls remain in the control tree for
        ' rendering.
        objTmpCtrl1 = Nothing
        objTmpCtrl3 = Nothing
        objCtrl1 = Nothing
        objCtrl3 = Nothing
        If objTmpCtrl2 IsNot Nothing Then objTmpCtrl2 = Nothing
        If objCtrl2 IsNot Nothing Then objCtrl2 = Nothing
        If objTmpCtrl4 IsNot Nothing Then objTmpCtrl4 = Nothing
        If objCtrl4 IsNot Nothing Then objCtrl4 = Nothing
        If objTmpCtrl7 IsNot Nothing Then objTmpCtrl7 = Nothing
        If objCtrl7 IsNot Nothing Then objCtrl7 = Nothing
    End Sub

    ''' <summary>
    ''' Answers objCtrl3's GetAutoPrePayFlag through the ByRef argument; when CBAutoTempPay is
    ''' absent the caller's value is left unchanged.
    ''' </summary>
    Private Sub SetAutoPrePayFlag(Optional ByRef parAcvPrePayFlag As String = Nothing)
        Dim objCtrl As CheckBox
        objCtrl = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If objCtrl IsNot Nothing Then
            If objCtrl.Checked Then
                parAcvPrePayFlag = "1"
            Else
                parAcvPrePayFlag = "0"
            End If
        End If
    End Sub

    ''' <summary>
    ''' A non-empty status from ChkActDataInCash means the record has moved past this stage; outside
    ''' modes "2" and "3", users above level 2 then lose edit, delete and both pass boxes, and the
    ''' status text is shown in every case.
    ''' </summary>
    Private Sub ChkActDataInCash()
        Dim strActDataStatus As String
        strActDataStatus = DB.ActComFun.DAT.ActDataStatus.ChkActDataInCash(intDefYear, Val(Me.TBAcmWordNum.ToolTip), intDefYear, objCtrl1.GetAcpPayNo, strDefUserLevel)
        If strModFlag <> "3" AndAlso strModFlag <> "2" Then
            ' The string level is compared numerically with 2, so level "9" with a status locks
            ' the record and level "1" does not.
            If strActDataStatus <> "" AndAlso strDefUserLevel > 2 Then
                Me.BtnEdit.Enabled = False
                Me.BtnDelete.Enabled = False
                Me.CBAccPassFlag.Enabled = False
                Me.CBAcpUnitPassFlag.Enabled = False
            End If
        End If
        Me.LBDataMsg.Text = strActDataStatus
    End Sub

    ''' <summary>
    ''' Stored only; PreRender passes it into objCtrl1 before reloading its pay-number list.
    ''' </summary>
    Private Sub DDLPayNo_ChangeEven(ByVal parFlag As Boolean)
        bolDDLPayNoFlag = parFlag
    End Sub

    ''' <summary>
    ''' SetAllCtrlVariable copies the shared context (year, month, acmNo, acmNo1, pay number, mode,
    ''' work status) into every loaded child control; parStatus "add" or "edit" then switches each
    ''' into that mode, and parPageStatus 2 reloads objCtrl1's pay numbers.
    ''' </summary>
    Private Sub SetAllCtrlVariable(Optional ByVal parStatus As String = Nothing, Optional ByVal parPageStatus As Integer = 1)
        Dim objCtrl As CheckBox
        Dim objTmpCtrl As Label
        Dim strAcmAllowanceFlag As String, intTmpAcmNo1 As Integer = 0

        objCtrl = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If objCtrl IsNot Nothing Then strAcmAllowanceFlag = IIf(objCtrl.Checked, "1", "0")
        ' acmNo1 comes from the selected grid row only when the index is inside the current page,
        ' otherwise 0.
        If Me.DataGrid1.SelectedIndex > -1 AndAlso Me.DataGrid1.SelectedIndex < Me.DataGrid1.Items.Count Then
            objTmpCtrl = CType(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).FindControl("LBdgAcmNo1"), Label)
            If objTmpCtrl IsNot Nothing Then intTmpAcmNo1 = objTmpCtrl.Text
        End If
        With objCtrl1
            ' The work status from view state is HTML-encoded before handing it to the child
            ' controls.
            .SetWorkStatus = InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.ViewState("strWorkStatus"))
            .SetDefYear = intDefYear
            .SetDefMonth = intDefMonth
            ' The header's acmNo is kept in the TBAcmWordNum tooltip; Val turns an empty tooltip
            ' into 0.
            .SetDefAcmNo = Val(Me.TBAcmWordNum.ToolTip)
            .strCtrlModFlag = strModFlag
            .strGetUnitFlagVal = IIf(Me.CBAcpUnitPassFlag.Checked, "1", "0")
            .strGetAllowanceFlagVal = strAcmAllowanceFlag
            .strGetPassFlagVal = IIf(Me.CBAccPassFlag.Checked, "1", "0")
            .strAutoUnitPass = strAutoUnitPass
            .SetDefAcmNo1 = intTmpAcmNo1
            objCtrl = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
            If objCtrl IsNot Nothing Then .strAutoPrePayFlag = IIf(objCtrl.Checked, "1", "0")
            .strCtrlEnableMarkDate = strEnableMarkDate
            ' A pay number from the query string is applied only when acmwordnum was also given
            ' and the number is positive.
            If strAcmWordNum <> Nothing Then
                If intDefAcpPayNo > 0 Then .SetAcpPayNo = intDefAcpPayNo
            End If
        End With
        objCtrl1.SetPayKind = "0"
        objCtrl1.SetAcpPayYear = intDefYear
        If parPageStatus = 2 Then
            objCtrl1.bolDDLPayNoFlag = bolDDLPayNoFlag
            objCtrl1.LoadDDLPayNoData()
        End If

        ' objCtrl1 must be configured before objCtrl3, because objCtrl3's pay number is read back
        ' from objCtrl1.
        With objCtrl3
            .SetWorkStatus = InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.ViewState("strWorkStatus"))
            .SetDefYear = intDefYear
            .SetDefMonth = intDefMonth
            .SetDefAcmNo = Val(Me.TBAcmWordNum.ToolTip)
            .intCtrlAcmWordNum = InformationSecurityDefense.Defense_XSS.XSSHtmlEncodeV1(Me.TBAcmWordNum.Text, 99)
            .strCtrlModFlag = strModFlag
            .SetDefAcmNo1 = intTmpAcmNo1
            .SetDefAcmNoPrv = Val(Me.TBAcmWordNum.ToolTip)
            .SetDefPayNo = Val(objCtrl1.GetAcpPayNo)
            .SetDefPayYear = intDefYear
            .strCtrlUserLevel = CInt(strDefUserLevel)
            .strCtrlDefAcvPrePayFlag = strDefAcvPrePayFlag
        End With
        ' objCtrl2 and objCtrl4 take acmNo1 from cell 13 of the selected row rather than from the
        ' LBdgAcmNo1 label, and get 0 when nothing valid is selected.
        If Not objCtrl2 Is Nothing Then
            With objCtrl2
                .strWorkStatus = InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.ViewState("strWorkStatus"))
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(Me.TBAcmWordNum.ToolTip)
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = Val(Me.objCtrl1.GetAcpPayNo)
                If Me.DataGrid1.SelectedIndex > -1 AndAlso Me.DataGrid1.SelectedIndex < Me.DataGrid1.Items.Count Then
                    .intCtrlAcmNo1 = InformationSecurityDefense.Defense_XSS.XSSHtmlEncodeV1(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(13).Text, 99)
                Else
                    .intCtrlAcmNo1 = 0
                End If
            End With
        End If

        If Not objCtrl4 Is Nothing Then
            With objCtrl4
                .strWorkStatus = InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.ViewState("strWorkStatus"))
                .strCtrlModFlag = strModFlag
                .intCtrlDefYear = intDefYear
                .intCtrlAcmNo = Val(Me.TBAcmWordNum.ToolTip)
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = Val(Me.objCtrl1.GetAcpPayNo)
                .intCtrlDefMonth = intDefMonth
                If Me.DataGrid1.SelectedIndex > -1 AndAlso Me.DataGrid1.SelectedIndex < Me.DataGrid1.Items.Count Then
                    .intCtrlAcmNo1 = InformationSecurityDefense.Defense_XSS.XSSHtmlEncodeV1(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(13).Text, 99)
                Else
                    .intCtrlAcmNo1 = 0
                End If
            End With
        End If

        ' The group-item control gets fixed 0 for acmNo1 and pay acmNo1, plus the menu ID and
        ' attach code used to find its items.
        If Not objCtrl7 Is Nothing Then
            With objCtrl7
                .strCtrlWorkStatus = Me.ViewState("strWorkStatus")
                .intCtrlAcmYear = intDefYear
                .intCtrlAcmNo = Val(Me.TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = 0
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = Val(Me.objCtrl1.GetAcpPayNo)
                .intCtrlAcpPayNo1 = 0
                .strCtrlMenuCode = strMenuID
                .strCtrlAtkCode = strAtkCodeForTmpPay
            End With
        End If

        If Not objCtrl8 Is Nothing Then
            With objCtrl8
                .SetWorkStatus = InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.ViewState("strWorkStatus"))
                .SetDefYear = intDefYear
                .SetDefMonth = intDefMonth
                .SetDefAcmNo = Val(Me.TBAcmWordNum.ToolTip)
                .SetDefAcmNo1 = intTmpAcmNo1
                .SetDefPayYear = intDefYear
                .SetDefPayNo = Val(objCtrl1.GetAcpPayNo)
            End With
        End If

        If Not objCtrl9 Is Nothing Then
            With objCtrl9
                .SetWorkStatus = InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.ViewState("strWorkStatus"))
                .intCtrlAcmNo = Val(Me.TBAcmWordNum.ToolTip)
                .intCtrlAcmNo1 = intTmpAcmNo1
                .intCtrlAcmNo2 = 0
                .intCtrlAcpPayYear = intDefYear
                .intCtrlAcpPayNo = Val(objCtrl1.GetAcpPayNo)
                .strCtrlModFlag = strModFlag
                .SetDefYear = intDefYear
            End With
        End If

        ' In add mode objCtrl3's pay number is forced to "0", so the visa control starts a new,
        ' empty pay instead of the displayed one.
        If parStatus = "add" Then
            objCtrl1.SetDefAcmNo = Val(Me.TBAcmWordNum.ToolTip)
            objCtrl1.AddData()

            objCtrl3.SetDefPayNo = "0"
            objCtrl3.AddData()

            If Not objCtrl2 Is Nothing Then objCtrl2.AddData()
            If Not objCtrl4 Is Nothing Then objCtrl4.AddData()
            If Not objCtrl7 Is Nothing Then objCtrl7.AddData()
            If Not objCtrl8 Is Nothing Then objCtrl8.AddData()
            If Not objCtrl9 Is Nothing Then objCtrl9.AddData()
        ElseIf parStatus = "edit" Then
            objCtrl1.EditData()
            objCtrl3.EditData()
            If Not objCtrl2 Is Nothing Then objCtrl2.EditData()
            If Not objCtrl4 Is Nothing Then objCtrl4.EditData()
            If Not objCtrl7 Is Nothing Then objCtrl7.EditData()
            If Not objCtrl8 Is Nothing Then objCtrl8.EditData()
            If Not objCtrl9 Is Nothing Then objCtrl9.EditData()
        End If
    End Sub

    ''' <summary>
    ''' Clamps the grid selection into the current page; with 5 items an index of 7 becomes 4 and -1
    ''' becomes 0; callers check the item count first, since an empty page would leave it at -1.
    ''' </summary>
    Private Sub CheckGrid1IndexValide()
        If Me.DataGrid1.SelectedIndex > Me.DataGrid1.Items.Count - 1 Then
            Me.DataGrid1.SelectedIndex = Me.DataGrid1.Items.Count - 1
        ElseIf Me.DataGrid1.SelectedIndex < 0 Then
            Me.DataGrid1.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' CheckBtnFun sets browse-time buttons in two passes: first by mode and pass state, then by
    ''' whether a pay number exists; the second pass wins, so with no pay number only Add stays
    ''' enabled.
    ''' </summary>
    Private Sub CheckBtnFun()
        If strModFlag & "" = "2" Then
            If CDbl(strDefUserLevel) <= 2 Then
                Me.BtnAdd.Enabled = True
                Me.BtnEdit.Enabled = True
                Me.BtnDelete.Enabled = True
            End If
        Else
            If Me.CBAccPassFlag.Checked AndAlso strModFlag & "" <> "2" Then
                Me.BtnEdit.Enabled = False
                Me.BtnDelete.Enabled = False
            Else
                Me.BtnEdit.Enabled = True
                Me.BtnDelete.Enabled = True
            End If
            If Me.DataGrid1.SelectedIndex >= 0 And Me.DataGrid1.SelectedIndex < Me.DataGrid1.Items.Count Then
                Me.BtnAdd.Enabled = True
                ' A positive value in cell 10 of the selected row blocks adding, even though a row
                ' is selected.
                If Val(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(10).Text) > 0 Then Me.BtnAdd.Enabled = False
                Me.BtnPrint.Enabled = True
            Else
                Me.BtnAdd.Enabled = False
                Me.BtnEdit.Enabled = False
                Me.BtnDelete.Enabled = False
                Me.BtnPrint.Enabled = False
            End If
        End If
        If Val(objCtrl1.GetAcpPayNo) = 0 Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = False
            Me.BtnAdd.Enabled = True
            Me.BtnEdit.Enabled = False
            Me.BtnDelete.Enabled = False
        Else
            ' With a pay number, mode "2" enables every action and the acc-pass box, mode "5"
            ' enables only the unit-pass box, and other modes enable neither pass box.
            If strModFlag & "" = "2" Then
                Me.BtnAdd.Enabled = True
                Me.BtnEdit.Enabled = True
                Me.BtnDelete.Enabled = True
                Me.CBAccPassFlag.Enabled = True
            ElseIf strModFlag & "" = "5" Then
                Me.CBAccPassFlag.Enabled = False
                Me.CBAcpUnitPassFlag.Enabled = True
            Else
                Me.CBAccPassFlag.Enabled = False
                Me.CBAcpUnitPassFlag.Enabled = False
            End If
        End If
    End Sub

    Private Sub LoadDDLData()
        If strModFlag = "2" OrElse strModFlag = "3" Then
        Else
        End If
    End Sub

    ''' <summary>
    ''' Loads the header row for one acmNo/acmNo1/word number through GetAllActMainDT and shows its
    ''' first row; when nothing matches, the header keeps its previous values.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmNo1 As Integer = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim objTable As System.Data.DataTable
        objTable = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, strDefKidNum, , parAcmNo, parAcmWordNum, "1",,,,,,,,, parAcmNo1,, parWhereTxt, parOrderTxt, 2, , , "1", "1")
        With objTable
            If .Rows.Count > 0 Then
                Me.ShowGridSelectData(.Rows(0))
            End If
            .Dispose()
        End With
    End Sub

    ''' <summary>
    ''' MoveToCurrentData reloads the grid table with the current department filter, finds the
    ''' wanted record in a descending-sorted DefaultView and turns that position into a page and a
    ''' row; binding a DataTable uses its DefaultView, so the sorted position equals the displayed
    ''' one.
    ''' </summary>
    Private Sub MoveToCurrentData(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parAcmNo1 As Integer = Nothing)
        Dim objTable As System.Data.DataTable, intRecNo As Integer = -1
        ' The string flag is compared numerically: 0 filters on the work unit, any other value on
        ' the budget unit.
        If strLoadSortDepFlag = 0 Then
            objTable = LoadGrid1Data(, , , , InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.DDLSortDep.SelectedValue))
        Else
            objTable = LoadGrid1Data(, , , , , InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.DDLSortDep.SelectedValue))
        End If

        With objTable
            If .Rows.Count > 0 Then
                ' Comparison with Nothing means "greater than 0", so the default -1 skips to the
                ' word-number search.
                If parAcmNo > Nothing Then
                    If parAcmNo1 > Nothing Then
                        '雙鍵
                        Dim Mykey(1) As String
                        Mykey(0) = parAcmNo
                        Mykey(1) = parAcmNo1
                        objTable.DefaultView.Sort = "acmNo Desc, acmNo1 Desc"
                        intRecNo = .DefaultView.Find(Mykey)
                    Else
                        objTable.DefaultView.Sort = "acmNo Desc"
                        intRecNo = .DefaultView.Find(parAcmNo)
                    End If
                ElseIf parAcmWordNum <> Nothing Then
                    Dim myKey() As String
                    ' A word number "123-2" splits into two keys matched against acmWordNum and
                    ' acmNo1; "123" alone matches acmWordNum only; more than one dash finds
                    ' nothing.
                    myKey = parAcmWordNum.Split("-")
                    Select Case UBound(myKey)
                        Case 0
                            objTable.DefaultView.Sort = "acmWordNum Desc "
                            intRecNo = .DefaultView.Find(myKey)
                        Case 1
                            objTable.DefaultView.Sort = "acmWordNum Desc, acmNo1 Desc "
                            intRecNo = .DefaultView.Find(myKey)
                    End Select
                End If
            End If
        End With

        ' Example: PageSize 10 and position 23 give row 3 on page index 2; when the record is not
        ' in the filtered table, the grid stays unchanged and a message explains it was filtered
        ' out.
        If intRecNo > -1 Then
            With Me.DataGrid1
                .DataSource = objTable
                .SelectedIndex = intRecNo Mod Me.DataGrid1.PageSize
                .CurrentPageIndex = intRecNo \ Me.DataGrid1.PageSize
                .DataBind()
            End With
        Else
            ToolsFun.WebMsgFun.Show("來源資料被過濾，無法移到該筆資料。")
        End If
    End Sub

    ''' <summary>
    ''' Fills the header from one data row; the acmNo goes into the TBAcmWordNum tooltip, which most
    ''' other methods read as the current record key, and each checkbox keeps its raw column value
    ''' in its tooltip.
    ''' </summary>
    Private Sub ShowGridSelectData(ByVal parRow As System.Data.DataRow)
        Me.TBAcmWordNum.Text = parRow.Item("acmWordNum") & ""
        Me.TBAcmWordNum.ToolTip = parRow.Item("acmNo") & ""
        Dim objTmpCtrl As TextBox
        objTmpCtrl = CType(Me.FindControl("acmWordNumSubNo"), TextBox)
        If objTmpCtrl IsNot Nothing Then objTmpCtrl.Text = parRow.Item("acmWordNumSubNo") & ""
        Me.TBAcmMarkDate.Text = DB.Base.BIZ.BaseBiz.WDateToCDate(parRow.Item("acmMarkDate") & "")
        Me.TBAcmMoney.Text = Format(Val(parRow.Item("acmMoney") & ""), "#,0")
        Dim objCtrl As CheckBox
        objCtrl = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If objCtrl IsNot Nothing Then
            objCtrl.Checked = IIf(parRow.Item("acmProdVisaKind") & "" = "1", True, False)
            objCtrl.ToolTip = parRow.Item("acmProdVisaKind") & ""
        End If
        objCtrl = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If objCtrl IsNot Nothing Then
            objCtrl.Checked = IIf(parRow.Item("acmProdKind") & "" = "1", True, False)
            objCtrl.ToolTip = parRow.Item("acmProdKind") & ""
        End If
        objCtrl = CType(Me.FindControl("CBEPayment"), CheckBox)
        If objCtrl IsNot Nothing Then
            objCtrl.Checked = IIf(parRow.Item("acmEtcPayment") & "" = "1", True, False)
            objCtrl.ToolTip = parRow.Item("acmEtcPayment") & ""
        End If
        objCtrl = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If objCtrl IsNot Nothing Then
            objCtrl.Checked = IIf(parRow.Item("acmProdLevelKind") & "" = "1", True, False)
            objCtrl.ToolTip = parRow.Item("acmProdLevelKind") & ""
        End If
        objCtrl = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If objCtrl IsNot Nothing Then
            objCtrl.Checked = IIf(parRow.Item("acmAutoPrePayFlag") & "" = "1", True, False)
            objCtrl.ToolTip = parRow.Item("acmAutoPrePayFlag") & ""
        End If
    End Sub

    ''' <summary>
    ''' BtnAddStatus puts the page into edit mode: action buttons off, save and cancel on, pass
    ''' checkboxes stop posting back, filters and sort links locked, and the current page and row
    ''' saved so grid clicks can be undone.
    ''' </summary>
    Private Sub BtnAddStatus()
        Me.BtnAdd.Enabled = False
        Me.BtnEdit.Enabled = False
        Me.BtnDelete.Enabled = False
        Me.BtnSave.Enabled = True
        Me.BtnCancel.Enabled = True
        Me.BtnSearch.Enabled = False
        Me.BtnPrint.Enabled = False
        Me.BtnPrint1.Disabled = True
        Dim objBtn As HtmlControls.HtmlInputButton = CType(Me.FindControl("BtnPayDtlData"), HtmlControls.HtmlInputButton)
        If objBtn IsNot Nothing Then objBtn.Disabled = True
        Me.CBAccPassFlag.AutoPostBack = False
        Me.CBSecrearyFlag.AutoPostBack = False
        Me.CBAcpUnitPassFlag.AutoPostBack = False
        ' Mode "2" may set the acc pass while editing and, when AutoPassByModify is "1", it starts
        ' checked.
        If strModFlag & "" = "2" Then
            Me.CBAccPassFlag.Enabled = True
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = False
            If strAutoPassByModify = "1" Then
                Me.CBAccPassFlag.Checked = True
            End If
        ElseIf strModFlag & "" = "3" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = True
            Me.CBAcpUnitPassFlag.Enabled = False
        ElseIf strModFlag & "" = "5" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = True
        Else
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = False
        End If

        Dim objCtrl As CheckBox
        objCtrl = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Enabled = True
        objCtrl = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = CType(Me.FindControl("CBEPayment"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Enabled = True
        objCtrl = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If objCtrl IsNot Nothing Then
            ' When the menu supplies a default pre-pay flag, the user cannot change the auto
            ' pre-pay box.
            If strDefAcvPrePayFlag <> "" Then
                objCtrl.Enabled = False
            Else
                objCtrl.Enabled = True
            End If
        End If

        DDLSortMonth.Enabled = False
        DDLSortDep.Enabled = False
        DDLSortPassFlag.Enabled = False
        If strModFlag & "" = "2" Then
            CBAccPassFlag.Enabled = True
        Else
            CBAccPassFlag.Enabled = False
        End If
        ' AutoUnitPass "1" pre-checks the unit pass box for every add or edit.
        If strAutoUnitPass & "" = "1" Then CBAcpUnitPassFlag.Checked = True
        TBSearchSql.Enabled = False
        ' Header sort links are disabled starting at column 2.
        Me.DisableGrid1Caption(False, 2)
        ' Saves page and row so DataGrid1_SelectedIndexChanged can restore the selection during
        ' add and edit.
        Me.GetCurrentIndex()
    End Sub

    ''' <summary>
    ''' BtnSaveStatus restores browse mode; the one pass checkbox that belongs to the mode gets
    ''' AutoPostBack, so toggling it posts back and runs its CheckedChanged handler at once.
    ''' </summary>
    Private Sub BtnSaveStatus()
        Me.BtnAdd.Enabled = True
        Me.BtnEdit.Enabled = True
        Me.BtnDelete.Enabled = True
        Me.BtnSave.Enabled = False
        Me.BtnCancel.Enabled = False
        Me.BtnSearch.Enabled = True
        Me.BtnPrint.Enabled = True
        Me.BtnPrint1.Disabled = False
        Dim objBtn As HtmlControls.HtmlInputButton = CType(Me.FindControl("BtnPayDtlData"), HtmlControls.HtmlInputButton)
        If objBtn IsNot Nothing Then objBtn.Disabled = False
        If strModFlag & "" = "2" Then
            Me.CBAccPassFlag.Enabled = True
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = False
            Me.CBAccPassFlag.AutoPostBack = True
        ElseIf strModFlag & "" = "3" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = True
            Me.CBAcpUnitPassFlag.Enabled = False
            Me.CBSecrearyFlag.AutoPostBack = True
        ElseIf strModFlag & "" = "5" Then
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = True
            Me.CBAcpUnitPassFlag.AutoPostBack = True
        Else
            Me.CBAccPassFlag.Enabled = False
            Me.CBSecrearyFlag.Enabled = False
            Me.CBAcpUnitPassFlag.Enabled = False
        End If
        Dim objCtrl As CheckBox
        objCtrl = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = CType(Me.FindControl("CBEPayment"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False
        objCtrl = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If objCtrl IsNot Nothing Then objCtrl.Enabled = False

        DDLSortMonth.Enabled = True
        DDLSortDep.Enabled = True
        DDLSortPassFlag.Enabled = True
        TBSearchSql.Enabled = True
    End Sub

    ''' <summary>
    ''' Clears the header fields and checkboxes when the grid has no row to show.
    ''' </summary>
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        Me.ClearMasterData()
        Dim objCtrl As TextBox
        objCtrl = CType(Me.FindControl("TBWordSubNum"), TextBox)
        If objCtrl IsNot Nothing Then objCtrl.Text = ""
        Dim objCtrl1 As CheckBox
        objCtrl1 = CType(Me.FindControl("CBEPayment"), CheckBox)
        If objCtrl1 IsNot Nothing Then
            With objCtrl1
                .Checked = False
                .ToolTip = ""
            End With
        End If

        objCtrl1 = CType(Me.FindControl("CBEPayment"), CheckBox)
        If objCtrl1 IsNot Nothing Then
            With objCtrl1
                .Checked = False
                .ToolTip = ""
            End With
        End If
    End Sub

    ''' <summary>
    ''' Resets the header, including the tooltip that holds the acmNo, so the other methods read 0
    ''' for the record key.
    ''' </summary>
    Private Sub ClearMasterData()
        Dim objCtrl As CheckBox
        Me.TBAcmWordNum.Text = ""
        Me.TBAcmWordNum.ToolTip = ""
        Me.TBAcmMoney.Text = ""
        Me.TBAcmMarkDate.Text = ""
        Dim objTxt As TextBox
        objTxt = CType(Me.FindControl("TBWordSubNum"), TextBox)
        If objTxt IsNot Nothing Then objTxt.Text = ""
        objCtrl = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If objCtrl IsNot Nothing Then
            With objCtrl
                .Checked = False
                .ToolTip = ""
            End With
        End If
        objCtrl = CType(Me.FindControl("CBSeparateFlag"), CheckBox)
        If objCtrl IsNot Nothing Then
            With objCtrl
                .Checked = False
                .ToolTip = ""
            End With
        End If
        objCtrl = CType(Me.FindControl("CBEPayment"), CheckBox)
        If objCtrl IsNot Nothing Then
            With objCtrl
                .Checked = False
                .ToolTip = ""
            End With
        End If
        objCtrl = CType(Me.FindControl("CBDocFlag"), CheckBox)
        If objCtrl IsNot Nothing Then
            With objCtrl
                .Checked = False
                .ToolTip = ""
            End With
        End If
        objCtrl = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If objCtrl IsNot Nothing Then
            With objCtrl
                .Checked = False
                .ToolTip = ""
            End With
        End If
    End Sub

    ''' <summary>
    ''' Status is set first because SetAllCtrlVariable reads it from view state and uses it to
    ''' switch every child control into add mode.
    ''' </summary>
    Private Sub BtnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        Me.ViewState("strWorkStatus") = "add"
        Dim objTmpCtrl1 As TextBox
        objTmpCtrl1 = CType(Me.FindControl("TBAcpPassDate"), TextBox)
        If objTmpCtrl1 IsNot Nothing Then objTmpCtrl1.Text = ""
        objTmpCtrl1 = CType(Me.FindControl("TBAcpPassMemo"), TextBox)
        If objTmpCtrl1 IsNot Nothing Then objTmpCtrl1.Text = ""
        Me.GetCurrentIndex()
        Me.DisableGrid1LinkBtn()
        Me.BtnAddStatus()
        CBAccPassFlag.ToolTip = ""
        CBSecrearyFlag.ToolTip = ""
        CBAcpUnitPassFlag.ToolTip = ""
        ' Default pass states for a new pay: the box that belongs to the mode starts checked, the
        ' others unchecked.
        If strModFlag & "" = "2" Then
            Me.CBAccPassFlag.Checked = True
            Me.CBSecrearyFlag.Checked = False
            Me.CBAcpUnitPassFlag.Checked = False
        ElseIf strModFlag & "" = "3" Then
            Me.CBAccPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = True
            Me.CBAcpUnitPassFlag.Checked = False
        ElseIf strModFlag & "" = "5" Then
            Me.CBAccPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = False
            Me.CBAcpUnitPassFlag.Checked = True
        Else
            Me.CBAccPassFlag.Checked = False
            Me.CBSecrearyFlag.Checked = False
            Me.CBAcpUnitPassFlag.Checked = False
        End If
        Dim objTmpCtrl As CheckBox
        objTmpCtrl = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        ' The allowance box is restored from the raw value kept in its tooltip by
        ' ShowGridSelectData, so a new pay inherits the header's allowance setting.
        If objTmpCtrl IsNot Nothing Then objTmpCtrl.Checked = IIf(objTmpCtrl.ToolTip = "1", True, False)
        objTmpCtrl = CType(Me.FindControl("CBAutoTempPay"), CheckBox)
        If objTmpCtrl IsNot Nothing Then
            If strDefAcvPrePayFlag = "1" Then
                objTmpCtrl.Checked = True
            Else
                objTmpCtrl.Checked = False
            End If
        End If
        Me.LoadDDLData()
        Me.SetAllCtrlVariable(Me.ViewState("strWorkStatus"))
        Me.LBDataMsg.Text = ""
    End Sub

    ''' <summary>
    ''' Editing needs a valid selected row; with the accounting link on, a record already taken
    ''' further by accounting is refused with the reasons from ChkAccSatatus.
    ''' </summary>
    Private Sub BtnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEdit.Click
        Me.DisableGrid1LinkBtn()
        If Me.DataGrid1.Items.Count > 0 Then
            If Me.DataGrid1.SelectedIndex < 0 Or Me.DataGrid1.SelectedIndex > Me.DataGrid1.Items.Count - 1 Then
                ToolsFun.WebMsgFun.Show("請點選一筆資料。")
            Else
                Dim strTmpMsg As String = "OK"
                If strSentFlag = "1" Then strTmpMsg = ChkAccSatatus()
                If strTmpMsg <> "OK" Then
                    ToolsFun.WebMsgFun.Show(strTmpMsg)
                    Exit Sub
                End If
                Me.ViewState("strWorkStatus") = "edit"
                Me.BtnAddStatus()
                Me.LoadDDLData()
                Me.SetAllCtrlVariable(Me.ViewState("strWorkStatus"))
            End If
        Else
            ToolsFun.WebMsgFun.Show("請點選一筆資料。")
        End If
    End Sub

    ''' <summary>
    ''' Cancel returns to browse mode and rebinds, then asks each child control to discard its
    ''' pending input.
    ''' </summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Me.ViewState("strWorkStatus") = "cancel"
        Me.DisableGrid1LinkBtn()
        Me.BindGrid1Data()
        Me.BtnSaveStatus()
        objCtrl1.CancelData()
        objCtrl3.CancelData()
        objCtrl8.CancelData()
        objCtrl9.CancelData()
        If Not objCtrl2 Is Nothing Then objCtrl2.CancelData()
        If Not objCtrl4 Is Nothing Then objCtrl4.CancelData()
        If Not objCtrl8 Is Nothing Then objCtrl8.CancelData()
    End Sub

    ''' <summary>
    ''' After a successful save the status becomes "save", which PreRender treats as browse: after
    ''' an add it jumps to the new acmNo, after an edit it reloads the selected row; strLoadAddMe
    ''' keeps the saved word number visible even when the filters would hide it.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim strMsg As String
        Me.DisableGrid1LinkBtn()
        strMsg = CheckAllInputData()
        If strMsg = "OK" Then
            If ViewState("strWorkStatus") = "edit" Then
                ' "N" means the transaction was rolled back and the error shown, so the page stays
                ' in edit mode.
                If UpdateEditData() = "N" Then Exit Sub
                strLoadAddMe = InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.TBAcmWordNum.Text)
                intAddAcmNo1 = 0
                Dim objCtrl As Label = CType(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).FindControl("LBdgAcmNo1"), Label)
                If objCtrl IsNot Nothing Then intAddAcmNo1 = Val(objCtrl.Text)
            ElseIf ViewState("strWorkStatus") = "add" Then
                If UpdateAddData() = "N" Then Exit Sub
                intAddAcmYear = intDefYear
                intAddAcmNo = CInt(Me.TBAcmWordNum.ToolTip)
                intAddAcmNo1 = 0
                Dim objCtrl As Label = CType(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).FindControl("LBdgAcmNo1"), Label)
                If objCtrl IsNot Nothing Then intAddAcmNo1 = Val(objCtrl.Text)
                ' The grid is reset to page 0 before rebinding; PreRender then moves to the new
                ' record through MoveToCurrentData.
                Me.ClearGrid1Index()
                strLoadAddMe = InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.TBAcmWordNum.Text)
            End If
            Me.ViewState("strWorkStatus") = "save"
            Me.BindGrid1Data()
            Me.BtnSaveStatus()
        Else
            ToolsFun.WebMsgFun.Show(strMsg)
        End If
    End Sub

    Private Sub BtnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnDelete.Click
        If Me.DataGrid1.Items.Count > 0 Then
            Dim strTmpMsg As String = "OK"
            If strSentFlag = "1" Then strTmpMsg = ChkAccSatatus()
            If strTmpMsg <> "OK" Then
                ToolsFun.WebMsgFun.Show(strTmpMsg)
                Exit Sub
            End If
            Me.ViewState("strWorkStatus") = "Delete"
            Me.UpdateDeleteData()
            ' Deleting the only row on a later page steps back one page, so page 3 holding one row
            ' goes to page 2.
            If Me.DataGrid1.CurrentPageIndex <> 0 And Me.DataGrid1.Items.Count = 1 Then
                Me.DataGrid1.CurrentPageIndex -= 1
            End If
            Me.BindGrid1Data()
            Me.ViewState("strWorkStatus") = ""
        Else
            ToolsFun.WebMsgFun.Show("無資料可刪除")
        End If
    End Sub

    ''' <summary>
    ''' With find text present, the department and month filters go to their first items and the
    ''' pass filter to its last, and the "search" status makes PreRender rebind with that find text.
    ''' </summary>
    Private Sub BtnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnSearch.Click
        If TBFindSql.Value <> "" Then
            DDLSortDep.SelectedIndex = 0
            DDLSortMonth.SelectedIndex = 0
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
        End If
        Me.ViewState("strWorkStatus") = "search"
        Me.ClearGrid1Index()
    End Sub

    ''' <summary>
    ''' Builds the report URL from the header, the selected row's cell 13 and objCtrl1's pay number,
    ''' and writes the window-opening script from OpenRptInWindows directly into the response.
    ''' </summary>
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click
        If DDLReport.SelectedValue <> "" Then
            Me.ViewState("strWorkStatus") = "print"
            Dim TmpStrAry As String
            Dim StrHref As String
            TmpStrAry = "&acmyear=" & intDefYear & "&acmNo=" & TBAcmWordNum.ToolTip & "&acmwordnum=" & InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(TBAcmWordNum.Text) & "&acmNo1=" & InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).Cells(13).Text) & "&acpPayYear=" & objCtrl1.GetAcpPayYear & "&acpPayNo=" & objCtrl1.GetAcpPayNo
            StrHref = DB.Base.BIZ.BaseBiz.OpenRptInWindows("../UI.ActReports.Web/FrmRptWeb.aspx?rptflag=" & InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(DDLReport.SelectedValue) & TmpStrAry)
            Response.Write(StrHref)
        Else
            ToolsFun.WebMsgFun.Show("請選擇列印報表檔案。")
        End If
    End Sub

    ''' <summary>
    ''' BindGrid1Data passes the department filter as work unit or budget unit according to
    ''' strLoadSortDepFlag, takes the end month from the dropdown when none is given, and only sets
    ''' the data source and count, leaving the bind to PreRender.
    ''' </summary>
    Private Sub BindGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing)
        Dim objTable As System.Data.DataTable
        If strLoadSortDepFlag = 0 Then
            objTable = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> Nothing, parEMonth, InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.DDLSortMonth.SelectedValue)), InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.DDLSortDep.SelectedValue),, parField, , InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.TBOrderTxt.Value))
        Else
            objTable = LoadGrid1Data(parAcmNo, parAcmWordNum, parSMonth, IIf(parEMonth <> Nothing, parEMonth, InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.DDLSortMonth.SelectedValue)),, InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(Me.DDLSortDep.SelectedValue), parField, , InformationSecurityDefense.Defense_XSS.XSSHtmlEncodeV1(Me.TBOrderTxt.Value, 99))
        End If

        Me.LBRecordCnt.Text = objTable.Rows.Count
        Me.DataGrid1.DataSource = objTable
        BindFlag = True
    End Sub

    ''' <summary>
    ''' LoadGrid1Data builds the extra WHERE fragment for GetAllActMainDT from the menu settings,
    ''' the user and the pass-state filter, then loads the table for the default year and kid
    ''' number.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parSMonth As Integer = Nothing, Optional ByVal parEMonth As Integer = Nothing, Optional ByVal parWorkUnitNo As String = Nothing, Optional ByVal parBgtUnitNo As String = Nothing, Optional ByVal parField As String = Nothing, Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing) As System.Data.DataTable
        Dim objTable As System.Data.DataTable
        Dim Mysql As String = ""

        ' When opened for one acmwordnum, the month and pass filters are cleared (pass set to its
        ' last item) and, in modes "2" and "3", the department filter too.
        If strAcmWordNum <> "" Then
            Me.DDLSortMonth.SelectedIndex = -1
            Me.DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
            parSMonth = Nothing
            parEMonth = Nothing
            If strModFlag = "2" OrElse strModFlag = "3" Then
                parWorkUnitNo = Nothing
                parBgtUnitNo = Nothing
                Me.DDLSortDep.SelectedIndex = -1
            Else
            End If
        End If

        ' HisListFlag 9 restricts rows to the user's own records, by user number or else by user
        ' name; HisListFlag 2 restricts them to the user's team.
        If intHisListFlag = 9 Then
            If strDefUserNo <> Nothing Then
                Mysql = Mysql & " And M.acmEmpNo='" & strDefUserNo & "'"
            Else
                Mysql = Mysql & " And M.acmWorkUserNo=N'" & strDefUserName & "'"
            End If
        End If
        ' The kid-number filter applies only when no specific word number was requested.
        If strAcmWordNum = "" Then Mysql = Mysql & " And IsNull(M.acmKidNum,'') ='" & Replace(strDefKidNum, "'", "''") & "' " & vbCrLf
        If intHisListFlag = 2 Then
            Mysql = Mysql & " And M.acmTeaCode='" & strDefTeamNo & "'"
        End If
        ' Mode "2" hides records without unit pass unless ShowNotUnitPass is set.
        If strModFlag = "2" Then
            If strShowNotUnitPass = "0" Then
                Mysql &= "  And IsNull(M.acmUnitPassFlag,'0')='1' "
            End If
        End If
        If strDefAcmActKind & "" <> "" Then Mysql &= " And IsNull(M.acmActKind, '0') ='" & strDefAcmActKind & "'"

        ' Filter "0" keeps records with at least one unpassed pay (Min = '0'), filter "1" those
        ' with at least one passed pay (Max = '1'); pays flagged '1' and '0' match both; modes
        ' "2"/"3" test acpPassFlag, others acpUnitPassFlag.
        Select Case Me.DDLSortPassFlag.SelectedValue
            Case "0"
                If strModFlag = "2" OrElse strModFlag = "3" Then
                    Mysql &= " And ((Select Min(IsNull(acpPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) And PD.acmNo1=IsNull(M1.acmNo1,0))='0')  "
                ElseIf strModFlag = "5" Then
                    Mysql &= " And ((Select Min(IsNull(acpUnitPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) And PD.acmNo1=IsNull(M1.acmNo1,0))='0')  "
                Else
                    Mysql &= " And ((Select Min(IsNull(acpUnitPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) And PD.acmNo1=IsNull(M1.acmNo1,0))='0')  "
                End If
            Case "1"
                If strModFlag = "2" OrElse strModFlag = "3" Then
                    Mysql &= " And IsNull((Select Max(IsNull(acpPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) And PD.acmNo1=IsNull(M1.acmNo1,0)),'0')='1'  "
                ElseIf strModFlag = "5" Then
                    Mysql &= " And IsNull((Select Max(IsNull(acpUnitPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) And PD.acmNo1=IsNull(M1.acmNo1,0)),'0')='1'  "
                Else
                    Mysql &= " And IsNull((Select Max(IsNull(acpUnitPassFlag,'0')) From actPay PD Where PD.acmYear=IsNull(M1.acmYear, M.acmYear) And PD.acmNo=IsNull(M1.acmNo, M.acmNo) And PD.acmNo1=IsNull(M1.acmNo1,0)),'0')='1'  "
                End If
        End Select

        parWhereTxt &= Mysql

        If strAcmWordNum <> "" Then
            ' The requested word number is matched against the top word number, else the source
            ' word number, else the record's own word number.
            parWhereTxt &= " And IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) ='" & Replace(strAcmWordNum, "'", "''") & "'" & vbCrLf
            If intDefAcmNo1 > 0 Then parWhereTxt &= " And IsNull(M1.acmNo1, 0) =" & intDefAcmNo1
        End If
        ' The just-saved word number is appended as an Or term so the record still appears after
        ' saving; it is skipped when it equals the requested word number.
        If strLoadAddMe <> "" Then
            If strLoadAddMe <> strAcmWordNum Then
                parWhereTxt &= " Or IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) ='" & Replace(strLoadAddMe, "'", "''") & "'" & vbCrLf
            End If
        End If

        objTable = DB.BaseSql.DAT.BaseAct.GetAllActMainDT(intDefYear, strDefKidNum, Me.TBFindSql.Value, parAcmNo, parAcmWordNum, "1", parSMonth, Me.DDLSortMonth.SelectedValue, , parWorkUnitNo, parBgtUnitNo, , , , , parField, parWhereTxt, parOrderTxt, 2, strDefBaseKidNum,, "1", "0")
        Return objTable
    End Function

    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        ' The pager row's single cell is stretched across 10 columns.
        If e.Item.ItemType = ListItemType.Pager Then CType(e.Item.Controls(0), TableCell).Attributes.Add("colspan", "10")
    End Sub

    Protected Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If (e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Or (e.Item.ItemType = ListItemType.SelectedItem) Then
            ' Cell 3 holds a date, converted for display by WDateToCDate after HTML encoding.
            e.Item.Cells(3).Text = DB.Base.BIZ.BaseBiz.WDateToCDate(InformationSecurityDefense.Defense_XSS.XSSHtmlEncode(e.Item.Cells(3).Text))
        End If
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' During add, edit or search a row click is undone by restoring the index saved by
        ' GetCurrentIndex.
        If Me.ViewState("strWorkStatus") = "add" Or Me.ViewState("strWorkStatus") = "edit" Or Me.ViewState("strWorkStatus") = "search" Then
            Me.DataGrid1.SelectedIndex = Me.ViewState("intRecNo")
        End If
    End Sub

    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' Paging is ignored during add, edit and search; otherwise the grid is rebound and the
        ' page clamped, so a request for page 5 when 3 pages exist shows page 2.
        If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
            Me.BindGrid1Data()
            Me.DataGrid1.DataBind()
            If Me.DataGrid1.PageCount - 1 >= e.NewPageIndex Then
                Me.DataGrid1.CurrentPageIndex = e.NewPageIndex
            Else
                Me.DataGrid1.CurrentPageIndex = Me.DataGrid1.PageCount - 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles the sort: TBOrderTxt holds the last "expression direction"; clicking the same column
    ''' whose stored text contains "ASC" gives DESC, anything else gives ASC, and the header shows ▲
    ''' or ▼ on that column only.
    ''' </summary>
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        Dim intCol As Integer
        Dim strSortString As String
        Dim strHeaderText As String
        If Me.TBOrderTxt.Value = "" Then
            strSortString = e.SortExpression & " ASC"
            strHeaderText = "▲"
        Else
            If Me.TBOrderTxt.Value.IndexOf(e.SortExpression) >= 0 Then
                If Me.TBOrderTxt.Value.IndexOf("ASC") > 0 Then
                    strSortString = e.SortExpression & " DESC"
                    strHeaderText = "▼"
                Else
                    strSortString = e.SortExpression & " ASC"
                    strHeaderText = "▲"
                End If
            Else
                strSortString = e.SortExpression & " ASC"
                strHeaderText = "▲"
            End If
        End If
        For intCol = 0 To Me.DataGrid1.Columns.Count - 1
            Me.DataGrid1.Columns(intCol).HeaderText = Replace(Me.DataGrid1.Columns(intCol).HeaderText, "▼", "")
            Me.DataGrid1.Columns(intCol).HeaderText = Replace(Me.DataGrid1.Columns(intCol).HeaderText, "▲", "")
            If Me.DataGrid1.Columns(intCol).SortExpression = e.SortExpression Then
                Me.DataGrid1.Columns(intCol).HeaderText &= strHeaderText
            End If
        Next
        Me.TBOrderTxt.Value = strSortString
        Me.BindGrid1Data()
    End Sub

    ''' <summary>
    ''' Saves page and row in view state; DataGrid1_SelectedIndexChanged reads the row back to
    ''' cancel row clicks during add, edit and search.
    ''' </summary>
    Private Sub GetCurrentIndex()
        ViewState("intPageNo") = Me.DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = Me.DataGrid1.SelectedIndex
    End Sub

    Private Sub ClearGrid1Index()
        Me.DataGrid1.CurrentPageIndex = 0
        Me.DataGrid1.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' The first control in cell 0 of each row must be a LinkButton; the select links are enabled
    ''' only while browsing.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn()
        Dim intRowIdx As Integer
        With Me.DataGrid1
            For intRowIdx = 0 To .Items.Count - 1
                If Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit" AndAlso Me.ViewState("strWorkStatus") <> "search" Then
                    CType(.Items(intRowIdx).Cells(0).Controls(0), LinkButton).Enabled = True
                Else
                    CType(.Items(intRowIdx).Cells(0).Controls(0), LinkButton).Enabled = False
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Disables the LinkButton in each cell of the second child row of the grid's table, starting
    ''' at parBColIndex; cells without one are skipped by the empty Catch.
    ''' </summary>
    Private Sub DisableGrid1Caption(ByVal parStatus As Boolean, Optional ByVal parBColIndex As Integer = 1)
        Dim intRowIdx As Integer
        With Me.DataGrid1
            With .Controls(0).Controls(1)
                For intRowIdx = parBColIndex To .Controls.Count - 1
                    Try
                        CType(.Controls(intRowIdx).Controls(0), LinkButton).Enabled = False
                    Catch ex As Exception
                    End Try
                Next
            End With
        End With
    End Sub

    ''' <summary>
    ''' ChkAccSatatus runs a SQL template from SQLFiles/ChkPVInAcc.txt after filling its
    ''' placeholders; a missing file means "OK", and each returned row adds a message chosen by its
    ''' MyFlag value.
    ''' </summary>
    Private Function ChkAccSatatus() As String
        Dim TmpStrExcuteSql As String
        Dim TmpStrTableYear As String
        Dim TmpStrFileName As String = Me.Server.MapPath("~") & "/SQLFiles/ChkPVInAcc.txt"

        If Not System.IO.File.Exists(TmpStrFileName) Then Return "OK"
        TmpStrExcuteSql = DB.Base.BIZ.BaseBiz.ReadFromTextFile(TmpStrFileName)

        ' The table year is "Y" plus the last three digits of "0" & year, so 98 gives "Y098" and
        ' 112 gives "Y112".
        TmpStrTableYear = "Y" & Right("0" & intDefYear, 3)
        TmpStrExcuteSql = TmpStrExcuteSql.Replace("{@parAcmYear}", intDefYear).Replace("{@parTableYear}", TmpStrTableYear).Replace("{@parAcmNo1}", 0)

        TmpStrExcuteSql = TmpStrExcuteSql.Replace("{@parAcmNo}", Me.TBAcmWordNum.ToolTip).Replace("{@parAcpPayNo}", objCtrl1.GetAcpPayNo).Replace("{@parAcmWordNum}", Me.TBAcmWordNum.Text.Replace("'", "''"))

        Dim objTable As System.Data.DataTable = ToolsFun.MsDbFun.GetDbTable(TmpStrExcuteSql)
        If objTable.Rows.Count > 0 Then
            Dim TmpStrMsg As String = ""
            For intRowIdx As Integer = 0 To objTable.Rows.Count - 1
                If TmpStrMsg <> "" Then TmpStrMsg &= vbCrLf
                ' MyFlag "1" and "2" give their specific messages and any other value a generic
                ' one; rows are joined with line breaks.
                Select Case objTable.Rows(intRowIdx).Item("MyFlag")
                    Case "1"
                        TmpStrMsg &= "資料已開傳票，無法編輯或刪除。"
                    Case "2"
                        TmpStrMsg &= "資料已到零用金系統，無法編輯或刪除。"
                    Case Else
                        TmpStrMsg &= "資料已到下個關卡，無法編輯或刪除。"
                End Select
            Next
            Return TmpStrMsg
        End If
        Return "OK"
    End Function

    ''' <summary>
    ''' Returns "OK" or the collected messages; the accounting check runs only when the allowance
    ''' box is unchecked and the accounting link is on.
    ''' </summary>
    Private Function CheckAllInputData()
        Dim strTmpMsg As String
        If Trim(TBAcmMarkDate.Text) <> "" Then
            If ToolsFun.WebDateFun.StrToDate(TBAcmMarkDate.Text) Is Nothing Then
                If strTmpMsg <> "" Then strTmpMsg &= vbCrLf
                strTmpMsg &= "請示日期日期格式錯誤。"
            End If
        End If
        Dim objTmpCtrl As CheckBox
        objTmpCtrl = CType(Me.FindControl("CBAllowanceFlag"), CheckBox)
        If objTmpCtrl IsNot Nothing Then
            If Not objTmpCtrl.Checked Then
                If strSentFlag = "1" Then
                    Dim strTmpMsg1 As String = ChkAccSatatus()
                    If strTmpMsg1 <> "OK" Then
                        If strTmpMsg <> "" Then strTmpMsg &= vbCrLf
                        strTmpMsg &= strTmpMsg1
                    End If
                End If
            End If
        End If
        If strTmpMsg = "" Then strTmpMsg = "OK"
        CheckAllInputData = strTmpMsg
    End Function

    ''' <summary>
    ''' UpdateDeleteData deletes the pay and its child data in one transaction, commits, then redoes
    ''' the pass processing and ready flag on separate connections; it returns "Y" or, after
    ''' rollback and a message, "N".
    ''' </summary>
    Private Function UpdateDeleteData() As String
        Dim ConnectionInformation As SqlConnection
        ConnectionInformation = ToolsFun.MsDbFun.NewConn()
        ConnectionInformation.Open()
        Dim Cmd As SqlCommand = ConnectionInformation.CreateCommand
        Cmd.CommandType = CommandType.Text
        Dim objTrans As SqlTransaction = ConnectionInformation.BeginTransaction
        Cmd.Connection = ConnectionInformation
        Cmd.Transaction = objTrans
        With Cmd
            Dim intTmpAcpPayNo1 As Integer, strTmpAcmCateGrpFlag As String
            Try
                ' With the accounting link on, the pay's accounting visa data is removed first,
                ' inside the same transaction.
                If strSentFlag = "1" Then DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, Me.TBAcmWordNum.ToolTip, , , intDefYear, CStr(Me.objCtrl1.GetAcpPayNo), , Cmd, ConnectionInformation, objTrans)
                DB.BaseSql.DAT.BasePayMDL.DeleteActPayData(intDefYear, Me.TBAcmWordNum.ToolTip, intDefYear, Me.objCtrl1.GetAcpPayNo, strLoginUserName, Cmd, objTrans, ConnectionInformation)
                .Parameters.Clear()
                objCtrl1.DeleteData(, objTrans)
                objCtrl3.DeleteData(, objTrans)
                If Not objCtrl2 Is Nothing Then objCtrl2.DeleteData(, objTrans)
                If Not objCtrl4 Is Nothing Then objCtrl4.DeleteData(, objTrans)
                If Not objCtrl7 Is Nothing Then objCtrl7.DeleteData(, objTrans)
                ' After the child deletes, the final flag of the header word number is recomputed
                ' in the same transaction.
                DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, (Me.TBAcmWordNum.Text), IIf(CBAccPassFlag.Checked, "1", "0"), objCtrl1.GetAcpPassDate, , "12", Cmd, ConnectionInformation, objTrans)
                Dim intAcmNo1 As Integer = 0
                Dim objTmpCtrl As Label
                objTmpCtrl = CType(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).FindControl("LBdgAcmNo1"), Label)
                If objTmpCtrl IsNot Nothing Then intAcmNo1 = Val(objTmpCtrl.Text)
                AppCtrlCustom.ActPayAttPaidFrom.DeleteData(intDefYear, Me.TBAcmWordNum.ToolTip, intAcmNo1, intDefYear, Me.objCtrl1.GetAcpPayNo, , Cmd, ConnectionInformation, objTrans)

                ' With AutoBidLeftToBudget = 1, when no pay remains for the record (Min is null,
                ' so 0) and the selected row's group flag is 1, the automatic bid-to-budget data
                ' is removed and budget overruns rechecked against the earlier snapshot.
                Dim strAutoBidLeftToBudget As String = Val(Configuration.ConfigurationSettings.AppSettings("AutoBidLeftToBudget") & "")
                If strAutoBidLeftToBudget = "1" Then
                    ' This query runs inside the transaction, so it sees the pay just deleted as
                    ' gone.
                    intTmpAcpPayNo1 = Val(ToolsFun.MsDbFun.GetDbVal(" Select Min(acpPayNo) From actPay Where acmYear=" & intDefYear & " And acmNo=" & Val(Me.TBAcmWordNum.ToolTip) & " And acpPayYear=" & intDefYear, , ConnectionInformation, objTrans) & "")
                    If intTmpAcpPayNo1 = 0 Then
                        objTmpCtrl = CType(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).FindControl("LBdgAcmCateGrpFlag"), Label)
                        If objTmpCtrl IsNot Nothing Then strTmpAcmCateGrpFlag = Val(objTmpCtrl.Text)
                        If strTmpAcmCateGrpFlag = "1" Then
                            Dim sortColAutoBidBgtData As Collections.SortedList, sortColTmpAutoBidBgtData As Collections.SortedList = Nothing
                            sortColAutoBidBgtData = DB.ActFun.DAT.AutoBidAdjToBgt.GetOldAutoBidToBgtData(intDefYear, Me.TBAcmWordNum.ToolTip, intAcmNo1, 0, sortColTmpAutoBidBgtData, ConnectionInformation, Cmd, objTrans)
                            DB.ActFun.DAT.AutoBidAdjToBgt.DeletegbgtBudget(intDefYear, Me.TBAcmWordNum.ToolTip, intAcmNo1, 0, ConnectionInformation, Cmd, objTrans)
                            DB.ActFun.DAT.AutoBidAdjToBgt.ChkOverBgtByBidToBgt(sortColAutoBidBgtData, intDefYear, ConnectionInformation, Cmd, objTrans)
                        End If
                    End If
                End If
                objTrans.Commit()
                ' Pass processing runs after commit, outside the delete transaction;
                ' AccPassProcess opens its own transaction and DepPassProcess its own connection.
                If strModFlag = "2" Then
                    Call AccPassProcess()
                ElseIf strModFlag = "5" Then
                    Call DepPassProcess()
                End If
                Call UpdateAcmReadyFlag()
                Return "Y"
            Catch objException As Exception
                ToolsFun.WebMsgFun.Show(objException.Message)
                objTrans.Rollback()
                Return "N"
            Finally
                .Dispose()
                ConnectionInformation.Close()
                ConnectionInformation.Dispose()
            End Try
        End With
    End Function

    ''' <summary>
    ''' UpdateEditData saves objCtrl1 and then every other child control in one transaction, updates
    ''' the final flag and commits, then runs the mode's pass processing and the ready-flag update;
    ''' it returns "Y", or "N" after rollback.
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim ConnectionInformation As SqlConnection
        ConnectionInformation = ToolsFun.MsDbFun.NewConn()
        ConnectionInformation.Open()
        Dim Cmd As SqlCommand = ConnectionInformation.CreateCommand
        Cmd.CommandType = CommandType.Text
        Dim objTrans As SqlTransaction = ConnectionInformation.BeginTransaction
        Cmd.Connection = ConnectionInformation
        Cmd.Transaction = objTrans
        Try
            Dim strTmpAcpMarkDate As String
            Dim intTmpStartM, intTmpStartD As Integer

            strTmpAcpMarkDate = objCtrl1.GetAcpMarkDate
            If strTmpAcpMarkDate <> "" Then
                If intDefYear = CDbl(strTmpAcpMarkDate.Split("/")(0)) Then
                    intTmpStartM = strTmpAcpMarkDate.Split("/")(1)
                    intTmpStartD = strTmpAcpMarkDate.Split("/")(2)
                ElseIf intDefYear > CDbl(strTmpAcpMarkDate.Split("/")(0)) Then
                    intTmpStartM = "1"
                    intTmpStartD = "1"
                ElseIf intDefYear < CDbl(strTmpAcpMarkDate.Split("/")(0)) Then
                    intTmpStartM = "12"
                    intTmpStartD = "31"
                End If
            End If
            With Cmd
                .Parameters.Clear()
                ' With the accounting link on, existing accounting visa data is deleted before the
                ' pay is saved again.
                If strSentFlag = "1" Then DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, Me.TBAcmWordNum.ToolTip, , , intDefYear, CStr(Me.objCtrl1.GetAcpPayNo), , Cmd, ConnectionInformation, objTrans)

                ' The context is pushed again before each save so objCtrl3 and the others receive
                ' the pay number objCtrl1 holds after its own save.
                Call SetAllCtrlVariable()
                objCtrl1.SaveData(, objTrans)

                Call SetAllCtrlVariable()
                objCtrl3.SaveData(, objTrans)
                If Not objCtrl2 Is Nothing Then objCtrl2.SaveData(, objTrans)
                If Not objCtrl4 Is Nothing Then objCtrl4.SaveData(, objTrans)
                If Not objCtrl7 Is Nothing Then objCtrl7.SaveData(, objTrans)
                If Not objCtrl8 Is Nothing Then objCtrl8.SaveData(, objTrans)
                If Not objCtrl9 Is Nothing Then objCtrl9.SaveData(, objTrans)
            End With
            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, (Me.TBAcmWordNum.Text), IIf(CBAccPassFlag.Checked, "1", "0"), objCtrl1.GetAcpPassDate, , "12", Cmd, ConnectionInformation, objTrans)
            objTrans.Commit()
            ' Clears the hidden pay-detail field once the save has committed.
            Me.TBPayDtlData.Value = ""
            If strModFlag = "2" Then
                Call AccPassProcess()
            ElseIf strModFlag = "5" Then
                Call DepPassProcess()
            End If
            Call UpdateAcmReadyFlag()
            Return "Y"
        Catch objException As Exception
            ToolsFun.WebMsgFun.Show(objException.Message)
            objTrans.Rollback()
            Return "N"
        Finally
            Cmd.Dispose()
            ConnectionInformation.Close()
            ConnectionInformation.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as UpdateEditData for a new pay, without deleting accounting data first; the
    ''' returned "Y" or "N" tells BtnSave_Click whether to leave edit mode.
    ''' </summary>
    Private Function UpdateAddData()
        Dim ConnectionInformation As SqlConnection
        ConnectionInformation = ToolsFun.MsDbFun.NewConn()
        ConnectionInformation.Open()
        Dim Cmd As SqlCommand = ConnectionInformation.CreateCommand
        Cmd.CommandType = CommandType.Text
        Dim objTrans As SqlTransaction = ConnectionInformation.BeginTransaction
        Cmd.Connection = ConnectionInformation
        Cmd.Transaction = objTrans
        Try
            Dim strTmpAcpMarkDate As String
            Dim intTmpStartM, intTmpStartD As Integer
            strTmpAcpMarkDate = objCtrl1.GetAcpMarkDate
            If strTmpAcpMarkDate <> "" Then
                If intDefYear = CDbl(strTmpAcpMarkDate.Split("/")(0)) Then
                    intTmpStartM = strTmpAcpMarkDate.Split("/")(1)
                    intTmpStartD = strTmpAcpMarkDate.Split("/")(2)
                ElseIf intDefYear > CDbl(strTmpAcpMarkDate.Split("/")(0)) Then
                    intTmpStartM = "1"
                    intTmpStartD = "1"
                ElseIf intDefYear < CDbl(strTmpAcpMarkDate.Split("/")(0)) Then
                    intTmpStartM = "12"
                    intTmpStartD = "31"
                End If
            End If
            Call SetAllCtrlVariable()
            objCtrl1.SaveData(, objTrans)

            Call SetAllCtrlVariable()
            objCtrl3.SaveData(, objTrans)
            If Not objCtrl2 Is Nothing Then objCtrl2.SaveData(, objTrans)
            If Not objCtrl4 Is Nothing Then objCtrl4.SaveData(, objTrans)
            If Not objCtrl7 Is Nothing Then objCtrl7.SaveData(, objTrans)
            If Not objCtrl8 Is Nothing Then objCtrl8.SaveData(, objTrans)
            If Not objCtrl9 Is Nothing Then objCtrl9.SaveData(, objTrans)

            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, (Me.TBAcmWordNum.Text), IIf(CBAccPassFlag.Checked, "1", "0"), objCtrl1.GetAcpPassDate, , "12", Cmd, ConnectionInformation, objTrans)
            objTrans.Commit()
            Me.TBPayDtlData.Value = ""
            If strModFlag = "2" Then
                Call AccPassProcess()
            ElseIf strModFlag = "5" Then
                Call DepPassProcess()
            End If
            Call UpdateAcmReadyFlag()
            Return "Y"
        Catch objException As Exception
            ToolsFun.WebMsgFun.Show(objException.Message)
            objTrans.Rollback()
            Return "N"
        Finally
            Cmd.Dispose()
            ConnectionInformation.Close()
            ConnectionInformation.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs only while browsing, when the box is enabled and the postback source in the form is
    ''' this checkbox, so a postback raised by another control does not re-run the pass.
    ''' </summary>
    Protected Sub CBAccPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAccPassFlag.CheckedChanged
        If (Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit") Then
            If CBAccPassFlag.Enabled AndAlso Request.Form(postEventSourceID) = CBAccPassFlag.UniqueID Then
                AccPassProcess()
                UpdateAcmReadyFlag()
            End If
        End If
    End Sub

    ''' <summary>
    ''' AccPassProcess writes the accounting pass of the current pay, its unit pass when none is
    ''' recorded, the final flag, visa auto-pass and optionally the bid-to-budget data; bolTransOpen
    ''' tells whether it owns the transaction, so it commits, rolls back and closes it, else
    ''' rethrows to the caller.
    ''' </summary>
    Private Sub AccPassProcess(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        Dim objTmpCtrl As TextBox
        Dim strTmpMsg As String
        Dim strTmpAcpPassDate As String
        Dim dblTmpAcpPassMoney As Double
        Dim intTmpAcpPayBat As Integer
        Dim strTmpAcpPassMemo As String
        Dim intTmpAcpPayNo As Integer
        Dim intTmpAcmNo1 As Integer
        Dim objTmpLB As Label
        Dim strAutoBidLeftToBudget As String
        Dim bolTransOpen As Boolean

        ' The stage check only warns; processing continues even when it reports a problem.
        strTmpMsg = DB.BaseSql.DAT.BaseFun.ChkStageData(intDefYear, Val(Me.TBAcmWordNum.ToolTip), 11)
        If strTmpMsg <> "OK" Then ToolsFun.WebMsgFun.Show(strTmpMsg)

        bolTransOpen = DB.BaseSql.DAT.BaseFun.ChecMSDbCon(parSqlCm, parSqlTrans, parCn)
        Try
            strTmpAcpPassDate = objCtrl1.GetAcpPassDate
            ' -1 marks "no pass money given", sent when the box is unchecked or the money field is
            ' blank.
            dblTmpAcpPassMoney = -1
            intTmpAcpPayBat = Nothing
            strTmpAcpPassMemo = ""
            If CBAccPassFlag.Checked Then
                objTmpCtrl = CType(Me.FindControl("TBAcpPassDate"), TextBox)
                If objTmpCtrl IsNot Nothing Then
                    strTmpAcpPassDate = objTmpCtrl.Text
                Else
                    ' Without the date textbox, objCtrl1's date is normalized through StrToDate; a
                    ' still-empty date becomes today.
                    If Trim(strTmpAcpPassDate) <> "" Then strTmpAcpPassDate = ToolsFun.WebDateFun.StrToDate(strTmpAcpPassDate) & ""
                End If
                If strTmpAcpPassDate = "" Then strTmpAcpPassDate = System.DateTime.Today.Date

                objTmpCtrl = CType(Me.FindControl("TBAcpPassMoney"), TextBox)
                If objTmpCtrl IsNot Nothing Then
                    If Trim(Replace(objTmpCtrl.Text, ",", "")) = "" Then
                        dblTmpAcpPassMoney = -1
                    Else
                        dblTmpAcpPassMoney = Val(Replace(objTmpCtrl.Text, ",", ""))
                    End If
                Else
                    dblTmpAcpPassMoney = objCtrl1.GetAcpPassMoney
                End If
                intTmpAcpPayBat = objCtrl1.GetAcpPassBat

                objTmpCtrl = CType(Me.FindControl("TBAcpPassMemo"), TextBox)
                If objTmpCtrl IsNot Nothing Then
                    strTmpAcpPassMemo = objTmpCtrl.Text
                Else
                    strTmpAcpPassMemo = objCtrl1.GetAcpPassMemo
                End If
                ' Passing the accounting check also ticks the unit pass box so the unit pass gets
                ' written below.
                If Me.CBAcpUnitPassFlag.Checked = False Then Me.CBAcpUnitPassFlag.Checked = True
            Else
                strTmpAcpPassDate = ""
                ' Unticking clears the unit pass only if its tooltip holds the "-(代)" suffix this
                ' method writes, so a unit pass recorded separately is kept.
                If Me.CBAcpUnitPassFlag.ToolTip.IndexOf("-(代)") > 0 Then
                    Me.CBAcpUnitPassFlag.ToolTip = ""
                    Me.CBAcpUnitPassFlag.Checked = False
                End If
            End If
            intTmpAcpPayNo = objCtrl1.GetAcpPayNo
            If strSentFlag = "1" Then DB.BaseSql.DAT.PayVisaToAccData.DeleteAccVisaData(intDefYear, Me.TBAcmWordNum.ToolTip, , , intDefYear, CStr(objCtrl1.GetAcpPayNo), , parSqlCm, parCn, parSqlTrans)
            intTmpAcmNo1 = 0
            objTmpLB = CType(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).FindControl("LBdgAcmNo1"), Label)
            If objTmpLB IsNot Nothing Then intTmpAcmNo1 = objTmpLB.Text
            DB.BaseSql.DAT.BasePayMDL.UpdateAccPassFlag("actPay", intDefYear, Val(Me.TBAcmWordNum.ToolTip), intDefYear, intTmpAcpPayNo, IIf(CBAccPassFlag.Checked, "1", "0"), strTmpAcpPassDate, dblTmpAcpPassMoney, intTmpAcpPayBat, strTmpAcpPassMemo, strLoginUserName, intTmpAcmNo1, , parCn, parSqlCm, parSqlTrans)
            ' The unit pass is written only when the tooltip, ignoring the separator, is empty,
            ' and the user name gets "-(代)" appended.
            If CBAcpUnitPassFlag.ToolTip.Replace("｜", "") = "" Then DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Val(Me.TBAcmWordNum.ToolTip), IIf(CBAcpUnitPassFlag.Checked, "1", "0"), strTmpAcpPassDate, strLoginUserName & "-(代)", , intTmpAcmNo1, , intDefYear, intTmpAcpPayNo, , , parCn, parSqlCm, parSqlTrans)
            DB.BaseSql.DAT.BasePayMDL.UpdateMyFinalFlag(intDefYear, (Me.TBAcmWordNum.Text), IIf(CBAccPassFlag.Checked, "1", "0"), strTmpAcpPassDate, , "12", parSqlCm, parCn, parSqlTrans)

            ' With the accounting link on, ChkAccExchNo runs only when passing, not when
            ' unpassing.
            If strSentFlag = "1" Then
                If CBAccPassFlag.Checked Then
                    DB.BaseSql.DAT.PayVisaToAccData.ChkAccExchNo(intDefYear, Val(Me.TBAcmWordNum.ToolTip), , , , , , intDefYear, intTmpAcpPayNo, , , "0", , parSqlCm, parCn, parSqlTrans)
                End If
            End If
            DB.ActComFun.DAT.CoreFun.AutoPassVisa(intDefYear, Me.TBAcmWordNum.Text, Val(Me.TBAcmWordNum.ToolTip), intTmpAcmNo1, 0, 0, strTmpAcpPassDate, parSqlCm, parCn, parSqlTrans)

            strAutoBidLeftToBudget = Val(Configuration.ConfigurationSettings.AppSettings("AutoBidLeftToBudget") & "")
            ' With AutoBidLeftToBudget = 1 the bid budget is rebuilt only for the record's first
            ' pay (lowest pay number) with group flag 1: old data is captured and deleted,
            ' recreated only when passed, and overruns checked against both snapshots.
            If strAutoBidLeftToBudget = "1" Then
                Dim intTmpAcpPayNo1 As Integer, strTmpAcmCateGrpFlag As String
                objTmpLB = CType(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).FindControl("LBdgAcmCateGrpFlag"), Label)
                If objTmpLB IsNot Nothing Then strTmpAcmCateGrpFlag = Val(objTmpLB.Text)
                intTmpAcpPayNo1 = Val(ToolsFun.MsDbFun.GetDbVal(" Select Min(acpPayNo) From actPay Where acmYear=" & intDefYear & " And acmNo=" & Val(Me.TBAcmWordNum.ToolTip) & " And acpPayYear=" & intDefYear, , parCn, parSqlTrans) & "")
                If intTmpAcpPayNo1 > 0 AndAlso intTmpAcpPayNo1 = objCtrl1.GetAcpPayNo Then
                    If strTmpAcmCateGrpFlag = "1" Then
                        Dim sortColAutoBidBgtData As Collections.SortedList, sortColTmpAutoBidBgtData As Collections.SortedList = Nothing
                        sortColAutoBidBgtData = DB.ActFun.DAT.AutoBidAdjToBgt.GetOldAutoBidToBgtData(intDefYear, Val(Me.TBAcmWordNum.ToolTip), intTmpAcmNo1, 0, sortColTmpAutoBidBgtData, parCn, parSqlCm, parSqlTrans)
                        DB.ActFun.DAT.AutoBidAdjToBgt.DeletegbgtBudget(intDefYear, Val(Me.TBAcmWordNum.ToolTip), intTmpAcmNo1, 0, parCn, parSqlCm, parSqlTrans)
                        If CBAccPassFlag.Checked Then DB.ActFun.DAT.AutoBidAdjToBgt.SetBidToBgtData(intDefYear, Val(Me.TBAcmWordNum.ToolTip), intTmpAcmNo1, 0, parCn, parSqlCm, parSqlTrans)
                        sortColAutoBidBgtData = DB.ActFun.DAT.AutoBidAdjToBgt.GetOldAutoBidToBgtData(intDefYear, Val(Me.TBAcmWordNum.ToolTip), intTmpAcmNo1, 0, sortColAutoBidBgtData, parCn, parSqlCm, parSqlTrans)
                        DB.ActFun.DAT.AutoBidAdjToBgt.ChkOverBgtByBidToBgt(sortColAutoBidBgtData, intDefYear, parCn, parSqlCm, parSqlTrans)
                    End If
                End If
            End If
            If bolTransOpen Then parSqlTrans.Commit()
        Catch ex As Exception
            If bolTransOpen Then
                parSqlTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If bolTransOpen Then
                parSqlTrans.Dispose()
                parSqlCm.Dispose()
                parCn.Close()
                parCn.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same guard as the accounting pass box: browse mode, enabled, and this checkbox as the
    ''' postback source.
    ''' </summary>
    Protected Sub CBAcpUnitPassFlag_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CBAcpUnitPassFlag.CheckedChanged
        If (Me.ViewState("strWorkStatus") <> "add" AndAlso Me.ViewState("strWorkStatus") <> "edit") Then
            If CBAcpUnitPassFlag.Enabled AndAlso Request.Form(postEventSourceID) = CBAcpUnitPassFlag.UniqueID Then
                DepPassProcess()
                UpdateAcmReadyFlag()
            End If
        End If
    End Sub

    ''' <summary>
    ''' DepPassProcess always opens and commits its own connection and transaction for the unit
    ''' pass; the par arguments are not used, and failures are shown and rolled back.
    ''' </summary>
    Private Sub DepPassProcess(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        Dim TmpSqlConn As SqlConnection = ToolsFun.MsDbFun.NewConn
        TmpSqlConn.Open()
        Dim Cmd As SqlCommand = TmpSqlConn.CreateCommand
        Cmd.CommandType = CommandType.Text
        Dim objTrans As SqlTransaction = TmpSqlConn.BeginTransaction
        Cmd.Connection = TmpSqlConn
        Cmd.Transaction = objTrans
        Try
            Dim strTmpAcpPassDate As String
            Dim intAcpPayNo As Integer
            Dim intAcpPayYear As Integer
            Dim strAcpPayBat As String
            Dim strAcpPassMemo As String
            intAcpPayNo = objCtrl1.GetAcpPayNo
            intAcpPayYear = objCtrl1.GetAcpPayYear
            strAcpPayBat = ""
            strAcpPassMemo = ""
            strTmpAcpPassDate = ""
            ' A checked box records today as the pass date; unchecking sends an empty date.
            If Me.CBAcpUnitPassFlag.Checked Then
                If strTmpAcpPassDate = "" Then
                    strTmpAcpPassDate = System.DateTime.Today.Date
                Else
                    strTmpAcpPassDate = ToolsFun.WebDateFun.StrToDate(strTmpAcpPassDate) & ""
                End If
            Else
                strTmpAcpPassDate = ""
            End If
            ' -1 is passed for the optional numeric keys of UpdateAcpUnitPassFlag; the pay is
            ' addressed by objCtrl1's pay year and number.
            DB.BaseSql.DAT.BasePayMDL.UpdateAcpUnitPassFlag("actPay", intDefYear, Me.TBAcmWordNum.ToolTip, IIf(CBAcpUnitPassFlag.Checked, "1", "0"), strTmpAcpPassDate, strLoginUserName, -1, -1, -1, intAcpPayYear, intAcpPayNo, -1, strAcpPayBat, TmpSqlConn, Cmd, objTrans)
            objTrans.Commit()
        Catch ex As Exception
            ToolsFun.WebMsgFun.Show(ex.Message)
            objTrans.Rollback()
        Finally
            Cmd.Dispose()
            ToolsFun.MsDbFun.CloseConn(TmpSqlConn)
        End Try
    End Sub

    ''' <summary>
    ''' Searching "123-2" looks up word number 123 with acmNo1 2; on success the returned unit,
    ''' month and pass state become the filters, the find text is cleared and the grid moves to that
    ''' record; the box is then reset to its prompt text.
    ''' </summary>
    Protected Sub TBSearchSql_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBSearchSql.TextChanged
        Dim strSearchNo As String, intSearchNo1 As Integer
        If TBSearchSql.Text <> "" Then
            Dim StrAry() As String
            StrAry = TBSearchSql.Text.Split("-")
            strSearchNo = StrAry(0)
            If UBound(StrAry) >= 1 Then intSearchNo1 = StrAry(1)
            Dim strTmpUnitNo As String = "", strWorkFlag As String = "", intSearchMonth As Integer = 0

            Dim strChkSearchRet As String
            strChkSearchRet = DB.ActComFun.DAT.CoreFun.ChkSearchAcmWordNumP(intDefYear, strSearchNo, intSearchNo1, strModFlag, strDefDepNo, strDefKidNum, , "M", strLoadSortDepFlag, strShowNotUnitPass, strTmpUnitNo, intSearchMonth, strWorkFlag)
            If strChkSearchRet = "OK" Then
                Me.TBFindSql.Value = ""
                Me.DDLSortDep.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(Me.DDLSortDep.Items, strTmpUnitNo & "")
                Me.DDLSortMonth.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortMonth.Items, intSearchMonth)
                Me.DDLSortPassFlag.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortPassFlag.Items, strWorkFlag)
                Call MoveToCurrentData(, TBSearchSql.Text, TBFindSql.Value)
            Else
                ToolsFun.WebMsgFun.Show(strChkSearchRet)
            End If
        End If
        TBSearchSql.Text = "尋找動支編號"
    End Sub

    ''' <summary>
    ''' Answers objCtrl9's GetCBStatus through ByRef arguments: unchecked gives "0" and blanks;
    ''' checked returns "1" with the name and date split from the "name｜date" tooltip, or the
    ''' current login and time when no tooltip exists.
    ''' </summary>
    Private Sub SetCBStatus(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String)
        Dim strTmpAry() As String
        If CBSecrearyFlag.Checked Then
            parQuot = IIf(CBSecrearyFlag.Checked, "1", "0")
            If CBSecrearyFlag.ToolTip = "" Then
                parUserName = strLoginUserName
                parDateTime = System.DateTime.Now()
            Else
                If CBSecrearyFlag.ToolTip.IndexOf("｜") > 0 Then
                    strTmpAry = CBSecrearyFlag.ToolTip.Split("｜")
                    parUserName = strTmpAry(0)
                    parDateTime = strTmpAry(1)
                Else
                    parUserName = CBSecrearyFlag.ToolTip
                    parDateTime = ""
                End If
            End If
        Else
            parQuot = "0"
            parUserName = ""
            parDateTime = ""
        End If
    End Sub

    ''' <summary>
    ''' Inverse of SetCBStatus for objCtrl9's SetQuotFlag: "1" checks the box and builds the tooltip
    ''' as "name｜date" when both parts exist, otherwise from whichever part is given; anything else
    ''' clears it.
    ''' </summary>
    Private Sub SetQuotFlag(ByRef parQuot As String, ByRef parUserName As String, ByRef parDateTime As String, ByRef parPassMemo As String, ByRef parPassMoney As Double)
        If parQuot = "1" Then
            CBSecrearyFlag.Checked = True
            CBSecrearyFlag.ToolTip = (parUserName & "")
            If CBSecrearyFlag.ToolTip <> "" And parDateTime <> "" Then
                CBSecrearyFlag.ToolTip &= "｜" & parDateTime
            Else
                CBSecrearyFlag.ToolTip &= parDateTime
            End If
        Else
            CBSecrearyFlag.Checked = False
            CBSecrearyFlag.ToolTip = ""
        End If
    End Sub

    ''' <summary>
    ''' Raised by objCtrl9 to get the product factors, amounts and maximum quantity from objCtrl8;
    ''' nothing happens unless both controls are loaded.
    ''' </summary>
    Private Sub SetAllAcmProdFac()
        If Not objCtrl9 Is Nothing AndAlso Not objCtrl8 Is Nothing Then
            objCtrl9.strAcmProdFac1 = objCtrl8.GetAcmProdFac1
            objCtrl9.strAcmProdFac2 = objCtrl8.GetAcmProdFac2
            objCtrl9.strAcmProdFac3 = objCtrl8.GetAcmProdFac3
            objCtrl9.strAcmProdFac = objCtrl8.GetAcmProdFac
            objCtrl9.dblAcmProdMoney = Val(objCtrl8.GetAcmProdMoney & "")
            objCtrl9.dblAcmProdMoney1 = Val(objCtrl8.GetAcmProdMoney1 & "")
            objCtrl9.dblAcmProdMoney2 = Val(objCtrl8.GetAcmProdMoney2 & "")
            objCtrl9.dblAcmProdMoney3 = Val(objCtrl8.GetAcmProdMoney3 & "")
            objCtrl9.dblAcmProdQty = objCtrl8.GetMaxProdQty
        End If
    End Sub

    ''' <summary>
    ''' Any filter change returns to the first page with no selection and rebinds from month 0 to
    ''' the chosen month, using the department as work unit or budget unit per strLoadSortDepFlag.
    ''' </summary>
    Private Sub LoadSortData()
        Me.ClearGrid1Index()
        If strLoadSortDepFlag = 0 Then
            Me.BindGrid1Data(, , 0, Me.DDLSortMonth.SelectedValue, Me.DDLSortDep.SelectedValue)
        Else
            Me.BindGrid1Data(, , 0, Me.DDLSortMonth.SelectedValue, , Me.DDLSortDep.SelectedValue)
        End If
    End Sub

    Protected Sub DDLSortDep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLSortDep.SelectedIndexChanged
        Me.LoadSortData()
    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        Me.LoadSortData()
    End Sub

    Protected Sub DDLSortPassFlag_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DDLSortPassFlag.SelectedIndexChanged
        Me.LoadSortData()
    End Sub

    ''' <summary>
    ''' Updates the ready flag of the current pay, using acmNo from the header tooltip and acmNo1
    ''' from the selected row's label, so a valid selected row is required.
    ''' </summary>
    Private Sub UpdateAcmReadyFlag()
        Dim intAcmNo1 As Integer = 0
        Dim objTmpCtrl As Label
        objTmpCtrl = CType(Me.DataGrid1.Items(Me.DataGrid1.SelectedIndex).FindControl("LBdgAcmNo1"), Label)
        If objTmpCtrl IsNot Nothing Then intAcmNo1 = objTmpCtrl.Text
        DB.BaseSql.DAT.BaseAct.UpdatePayReadyFlag("actPayStage", "actPay", intDefYear, Trim(Me.TBAcmWordNum.ToolTip), intAcmNo1, , intDefYear, Me.objCtrl1.GetAcpPayNo)
    End Sub

End Class
