' Fills the filter drop-down lists of a search page and keeps three of them chained: budget
' department, plan and outlay item. On the first load every list is filled from BasicDataDT or
' BaseCodeDT for the session year, limited by a reference date. On a postback, changing DDLBgtDep
' refills DDLPlan, and changing DDLPlan refills DDLOul. Page_Load sets the year and department
' from session on every request. The handlers depend on that because page fields do not survive
' between requests. The mod query value decides whether the department list offers every
' department or only the session one.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Data.SqlClient

Imports MyDBTools
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBTools
Imports MyDBTools.DBBaseTool
Imports ToolsFun

Imports DB.ActFun.DAT
Imports DB.ActFun.BIZ

Imports DB.BasicData.DAT
Imports DB.LSBAct.BIZ
Imports DB.LSBAct.DAT

Partial Public Class FrmSearchPay
    Inherits System.Web.UI.Page

    Dim intDefYear As Integer                '預設年度
    Dim intDefMonth As Integer               '預設月份
    Dim strDefDepNo As String                '預設部門
    Dim strDefUserNo As String               '預設使用者代號
    Dim strDefUserName As String             '預設使用者人員
    Dim strDefDepName As String              '預設使用者部門
    Dim strDefRankNo As String               '使用者職等代號


    Dim BindFlag As Boolean = False

    Dim strAddYear As String
    Dim strAddNo As String

    Dim strLoginDepName As String            '登入單位名稱
    Dim strLoginUserName As String           '登入人員姓名
    Dim strLoginDepNo As String              '登入單位代號
    Dim strLoginUserNo As String             '登入人員代號

    Dim strModFlag As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim aryString() As String

        strModFlag = Request.QueryString("mod")

        strDefDepNo = Session("default_UnitNo")     '使用者部門
        ' The event handlers run after Page_Load on a postback and use the intDefYear set here.
        intDefYear = Session("Default_Year")        '預設年度

        Dim dtmDate As String
        ' The stored year plus 1911 is compared with the calendar year. If they match, the
        ' reference date is today. Otherwise it is the last day of December of that year. Either
        ' way it is written as year/month/day without leading zeros.
        If intDefYear + 1911 = Date.Today.Year Then
            dtmDate = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day
        Else
            dtmDate = (intDefYear + 1911) & "/12/31"
        End If

        If Not IsPostBack Then
            ' Modes "2" and "3" load every department together with a "......" entry. Any other
            ' mode, including a missing one, passes the session department number and no such
            ' entry.
            If strModFlag = "2" OrElse strModFlag = "3" Then
                WebDDListFun.SetItems(DDLBgtDep, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, dtmDate, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            Else
                WebDDListFun.SetItems(DDLBgtDep, BasicDataDT.GetDepDT(Nothing, strDefDepNo, Nothing, dtmDate, 0, False, Nothing, Nothing), Nothing, Nothing, False, True)
            End If

            WebDDListFun.SetItems(DDLWorkDep, BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, dtmDate, 0, False, Nothing, Nothing), "......", Nothing, False, True)
            WebDDListFun.SetItems(DDLAccKind, BasicDataDT.GetAccKindDT(Nothing, Nothing, Nothing, Nothing, Nothing), "......", Nothing, False, True)
            WebDDListFun.SetItems(DDLBgtSource, BasicDataDT.GetBgtSourceDT(Nothing, intDefYear, Nothing, Nothing, 1, Nothing, ":", Nothing, Nothing), "......", Nothing, False, True)
            WebDDListFun.SetItems(DDLWorkUnit, BasicDataDT.GetBizNameDT("", intDefYear, Nothing, Nothing, Nothing, ":", Nothing, Nothing), "......", Nothing, False, True)

            '--- 取當期計劃 ---
            WebDDListFun.SetItems(DDLPlan, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, DDLBgtDep.SelectedValue, Nothing, dtmDate, Nothing, ":", False, 2, Nothing, Nothing, False, False), "......", Nothing, False, True)

            ' This reads DDLOul before it is filled. A value that does not split into exactly two
            ' parts, such as an empty one, leaves intVer 0 and strPlanCode Nothing.
            aryString = DDLOul.SelectedValue.Split(":"c)
            Dim intVer As Integer, strPlanCode As String
            ' UBound is 1 only when the value contains exactly one colon.
            If UBound(aryString) = 1 Then
                intVer = Val(aryString(0))
                strPlanCode = aryString(1)
            End If

            ' The SQL builds each code as the trimmed version number, a colon and the outlay code,
            ' so a value can later be split on the colon.
            WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intVer, DDLBgtDep.SelectedValue, strPlanCode, Nothing, dtmDate, Nothing, ":", True, Nothing, Nothing, Nothing), "......", Nothing, False, False)

        End If

    End Sub

    ''' <summary>
    ''' Only DDLPlan is refilled here. DDLOul keeps its current list until DDLPlan's selection
    ''' changes.
    ''' </summary>
    Protected Sub DDLBgtDep_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLBgtDep.SelectedIndexChanged
        Dim dtmDate As String                '系統日期

        ' Same reference date rule as in Page_Load.
        If intDefYear + 1911 = Date.Today.Year Then
            dtmDate = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day
        Else
            dtmDate = (intDefYear + 1911) & "/12/31"
        End If

        '--- 依照計劃代碼檔帶計劃內容 ---
        WebDDListFun.SetItems(DDLPlan, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intDefYear, DDLBgtDep.SelectedValue, Nothing, dtmDate, Nothing, ":", False, 1, Nothing, Nothing, False, False), "......", Nothing, False, True)
    End Sub

    ''' <summary>
    ''' Only DDLOul is refilled, filtered by the department and DDLPlan's value (version:plan code).
    ''' </summary>
    Protected Sub DDLPlan_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLPlan.SelectedIndexChanged
        Dim aryString() As String
        Dim dtmDate As String
        If intDefYear + 1911 = Date.Today.Year Then
            dtmDate = (intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.Today.Day
        Else
            dtmDate = (intDefYear + 1911) & "/12/31"
        End If

        '--- 依照計劃代碼檔帶預算列別 ---
        aryString = DDLPlan.SelectedValue.Split(":"c)
        Dim intVer As Integer, strPlanCode As String
        ' A plan value without exactly one colon leaves intVer 0 and strPlanCode Nothing, and the
        ' outlay query then receives those.
        If UBound(aryString) = 1 Then
            intVer = Val(aryString(0))
            strPlanCode = aryString(1)
        End If

        ' Outlay codes again come back as version, colon, outlay code.
        WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intVer, DDLBgtDep.SelectedValue, strPlanCode, Nothing, dtmDate, Nothing, ":", True, Nothing, Nothing, Nothing), "......", Nothing, False, False)
    End Sub
End Class
