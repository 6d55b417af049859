' Plan codes and the login check.
Namespace DB.LSBAct.DAT
    Public Class BaseCodeDT
        ' Plans of the year valid at parDate, valued version, parSep and plan code; of one department, or of all when parDepNo is "".
        Public Shared Function GetDepPlanDT(ByVal p1 As Object, ByVal parYear As Integer, ByVal parDepNo As String, ByVal p4 As Object, ByVal parDate As Object, ByVal p6 As Object, ByVal parSep As String, ByVal p8 As Boolean, ByVal p9 As Integer, ByVal p10 As Object, ByVal p11 As Object, ByVal p12 As Boolean, ByVal p13 As Boolean) As DataTable
            Dim objDate As Object = SqlFun.DateVal(parDate)
            If IsDBNull(objDate) Then objDate = Date.Today
            Dim strSql As String = "Select Distinct LTRIM(STR(codCodeVer))+@parSep+codPlanCode As Code, codPlanName From codDepPlan Where codYear=@parYear And codBeginDate<=@parDate And (codEndDate Is Null Or codEndDate>=@parDate)"
            If parDepNo & "" <> "" Then strSql &= " And depNo=@parDepNo"
            Return SqlFun.GetTable(strSql & " Order By 1", Nothing, Nothing, Nothing, SqlFun.Par("@parYear", parYear, SqlDbType.SmallInt), SqlFun.Par("@parSep", parSep & "", SqlDbType.NVarChar),
                SqlFun.Par("@parDate", objDate, SqlDbType.DateTime), SqlFun.Par("@parDepNo", parDepNo & "", SqlDbType.NVarChar))
        End Function

        ' The caller's column list over codDepPlanOutlay A, by department, version (non-zero) and plan code when given.
        Public Shared Function GetDepPlanOutlayDT(ByVal parFields As String, ByVal parVer As Integer, ByVal parDepNo As String, ByVal parPlanCode As String, ByVal p5 As Object, ByVal parDate As Object, ByVal p7 As Object, ByVal parSep As String, ByVal p9 As Boolean, ByVal p10 As Object, ByVal p11 As Object, ByVal p12 As Object) As DataTable
            Dim strSql As String = "Select " & parFields & " From codDepPlanOutlay A Where 1=1"
            If parDepNo & "" <> "" Then strSql &= " And A.depNo=@parDepNo"
            If parVer <> 0 Then strSql &= " And A.codCodeVer=@parVer"
            If parPlanCode & "" <> "" Then strSql &= " And A.codPlanCode=@parPlanCode"
            Return SqlFun.GetTable(strSql & " Order By 1", Nothing, Nothing, Nothing, SqlFun.Par("@parDepNo", parDepNo & "", SqlDbType.NVarChar),
                SqlFun.Par("@parVer", parVer, SqlDbType.SmallInt), SqlFun.Par("@parPlanCode", parPlanCode & "", SqlDbType.NVarChar))
        End Function
    End Class

    Public Class BasicData
        ' No user in the session: ask to sign in and end the response.
        Public Shared Sub CheckSession(ByVal objPage As Page, ByVal objUserName As Object, ByVal strFlag As String)
            If objUserName & "" <> "" Then Exit Sub
            ToolsFun.WebMsgFun.Show("請先登入系統。")
            objPage.Response.End()
        End Sub
    End Class
End Namespace

Namespace DB.LSBAct.BIZ
    Public Class LSBActBiz
    End Class
End Namespace
