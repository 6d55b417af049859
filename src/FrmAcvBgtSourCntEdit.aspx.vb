' Lets the user edit the acvBgtSourCnt value of one actVisa row, keyed by acmYear, acmNo and acvNo
' from the query string. Page_Load reads the three keys on every request but fills the text box
' only on the first load, so on a postback the user's typed text is kept. btnSave_Click writes the
' text back under the same keys. On success, CloseWindow hands the saved number to the client
' function fnGetInfo and closes the window.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web
Imports System.Data.SqlClient

Imports MyDBTools
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBTools
Imports MyDBTools.DBBaseTool
Imports ToolsFun
Imports DB.ActFun.DAT
Imports DB.ActFun.BIZ


Partial Public Class FrmAcvBgtSourCntEdit
    Inherits System.Web.UI.Page

    Dim intDefYear As Integer                     '預設年度

    Dim intDefAcmNo As Integer
    Dim intDefAcvNo As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Page fields start empty on each request, so the keys are read again here before
        ' btnSave_Click needs them. Val turns a missing or non-numeric key into 0, and that key
        ' then matches no row.
        intDefYear = Val(Request.QueryString("acmYear") & "")
        intDefAcmNo = Val(Request.QueryString("acmNo") & "")
        intDefAcvNo = Val(Request.QueryString("acvNo") & "")

        If Not IsPostBack Then

            Dim strSQL As String
            strSQL = " Select * From actVisa " & _
                     " Where acmYear=@parAcmYear And acmNo=@parAcmNo And acvNo=@parAcvNo "

            Dim parCollect As New MyDBTools.DBBaseTool.ParameterCollection
            parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcmYear", intDefYear, SqlDbType.SmallInt))
            parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcmNo", intDefAcmNo, SqlDbType.Int))
            parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcvNo", intDefAcvNo, SqlDbType.SmallInt))

            Dim dt As DataTable
            dt = MyDBTools.DBSQLTool.GetDBTable(strSQL, parCollect)

            ' With no matching row, the text box keeps whatever the markup gave it.
            If dt.Rows.Count > 0 Then
                ctl_AcvBgtSourCnt.Text = dt.Rows(0).Item("acvBgtSourCnt").ToString
            End If

        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        Dim strSQL As String

        strSQL = " Update actVisa " & _
                 " Set acvBgtSourCnt=@parAcvBgtSourCnt " & _
                 " Where acmYear=@parAcmYear And acmNo=@parAcmNo And acvNo=@parAcvNo "


        Dim parCollect As New MyDBTools.DBBaseTool.ParameterCollection
        parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcmYear", intDefYear, SqlDbType.SmallInt))
        parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcmNo", intDefAcmNo, SqlDbType.Int))
        parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcvNo", intDefAcvNo, SqlDbType.SmallInt))

        ' Val reads only the leading number of the text: an empty box saves 0 and "7x" saves 7.
        parCollect.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcvBgtSourCnt", Val(ctl_AcvBgtSourCnt.Text), SqlDbType.SmallInt))

        Try
            MyDBTools.DBSQLTool.GetDBExec(strSQL, parCollect)
            ToolsFun.WebMsgFun.Show("更新成功。")

            ' This runs only if GetDBExec returned without throwing. The argument is the number
            ' Val produced, turned into text, so the caller receives the value as saved rather
            ' than the raw box text.
            CloseWindow(Val(ctl_AcvBgtSourCnt.Text))

        Catch ex As Exception

            ' On any exception the message is shown and the script that closes the window is never
            ' registered.
            ToolsFun.WebMsgFun.Show(ex.Message)
        End Try
    End Sub

    Private Sub CloseWindow(ByVal parMemoKeys As String)
        Dim cstext1 As System.Web.UI.ClientScriptManager = Me.ClientScript
        Dim cstype As Type = Me.GetType
        ' The fixed key "close" keeps the script from being registered twice in one response.
        If Not cstext1.IsStartupScriptRegistered(cstype, "close") Then
            cstext1.RegisterStartupScript(cstype, "close", " fnGetInfo('" & parMemoKeys & "');window.close();", True)     '資料回傳到原來的視窗
        End If
    End Sub

End Class
