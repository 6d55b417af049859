' Basic codes: departments, account kinds, budget sources, business names (column 0 code, column 1 name).
Namespace DB.BasicData.DAT
    Public Class BasicDataDT
        ' Departments valid at parDate (today when it is no date); one department when parDepNo is given.
        Public Shared Function GetDepDT(Optional ByVal p1 As Object = Nothing, Optional ByVal parDepNo As String = Nothing, Optional ByVal p3 As Object = Nothing, Optional ByVal parDate As Object = Nothing, Optional ByVal p5 As Integer = 0, Optional ByVal p6 As Boolean = False, Optional ByVal p7 As Object = Nothing, Optional ByVal p8 As Object = Nothing) As DataTable
            ' SqlFun.DateVal hands back a Date unchanged and turns text into one through
            ' StrToDate, so "115/12/01" becomes 2026-12-01 once 1911 is added to the ROC year;
            ' Nothing, "" or text that is no date gives DBNull, which the next line replaces.
            Dim objDate As Object = SqlFun.DateVal(parDate)
            If IsDBNull(objDate) Then objDate = Date.Today
            ' A department shows when its begin date is on or before the date and its end date is
            ' missing or on or after it, so one ending on 2026-12-01 is still listed on that day.
            Dim strSql As String = "Select depNo, depName From basDep Where depBeginDate<=@parDate And (depEndDate Is Null Or depEndDate>=@parDate)"
            ' Appending "" turns Nothing into "", so Nothing and "" both leave this filter off;
            ' @parDepNo is still passed below, but SqlFun drops any parameter whose name the SQL
            ' text does not contain.
            If parDepNo & "" <> "" Then strSql &= " And depNo=@parDepNo"
            ' With no command or connection given, SqlFun.GetTable runs the query through
            ' DBSQLTool.GetDBTable on a connection of its own.
            Return SqlFun.GetTable(strSql & " Order By depNo", Nothing, Nothing, Nothing, SqlFun.Par("@parDate", objDate, SqlDbType.DateTime), SqlFun.Par("@parDepNo", parDepNo & "", SqlDbType.NVarChar))
        End Function

        Public Shared Function GetAccKindDT(ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object) As DataTable
            ' Account kinds carry no year or date filter, so every row of basAccKind is returned.
            Return SqlFun.GetTable("Select accKindCode, accKindName From basAccKind Order By accKindCode", Nothing, Nothing, Nothing)
        End Function

        Public Shared Function GetBgtSourceDT(ByVal p1 As Object, ByVal parYear As Integer, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Integer, ByVal p6 As Object, ByVal parSep As String, ByVal p8 As Object, ByVal p9 As Object) As DataTable
            ' parYear is sent as SmallInt, so the year must fit in 16 bits; a year with no rows
            ' gives an empty table.
            Return SqlFun.GetTable("Select bgsCode, bgsName From basBgtSource Where bgsYear=@parYear Order By bgsCode", Nothing, Nothing, Nothing, SqlFun.Par("@parYear", parYear, SqlDbType.SmallInt))
        End Function

        Public Shared Function GetBizNameDT(ByVal p1 As String, ByVal parYear As Integer, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, ByVal parSep As String, ByVal p7 As Object, ByVal p8 As Object) As DataTable
            ' An empty result still fills a drop-down through WebDDListFun.SetItems, leaving only
            ' its optional leading item.
            Return SqlFun.GetTable("Select bizNo, bizName From basBizName Where bizYear=@parYear Order By bizNo", Nothing, Nothing, Nothing, SqlFun.Par("@parYear", parYear, SqlDbType.SmallInt))
        End Function
    End Class
End Namespace
