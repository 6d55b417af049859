' Helpers of the DB.* classes: parameterized SQL on the caller's command/connection/transaction, or on a connection of its own.
Namespace DB
    Friend Class SqlFun
        Friend Const strPayWhere As String = " Where acmYear=@parAcmYear And acmNo=@parAcmNo And acpPayYear=@parAcpPayYear And acpPayNo=@parAcpPayNo"

        Friend Shared Function Par(ByVal strName As String, ByVal objValue As Object, ByVal objType As SqlDbType) As SqlParameter
            Return MyDBTools.DBSQLTool.GetSqlParameter(strName, objValue, objType)
        End Function

        ' The keys of one payment (see strPayWhere), followed by aryMore.
        Friend Shared Function PayPars(ByVal intYear As Integer, ByVal objAcmNo As Object, ByVal intPayYear As Integer, ByVal objPayNo As Object, ByVal ParamArray aryMore() As SqlParameter) As SqlParameter()
            Return New SqlParameter() {Par("@parAcmYear", intYear, SqlDbType.SmallInt), Par("@parAcmNo", CInt(Val(objAcmNo & "")), SqlDbType.Int),
                Par("@parAcpPayYear", intPayYear, SqlDbType.SmallInt), Par("@parAcpPayNo", CInt(Val(objPayNo & "")), SqlDbType.SmallInt)}.Concat(aryMore).ToArray()
        End Function

        ' ROC or western date text (or a Date) in; the Date, or DBNull when it is empty or no date.
        Friend Shared Function DateVal(ByVal objDate As Object) As Object
            If TypeOf objDate Is Date Then Return objDate
            Dim objRet As Object = ToolsFun.WebDateFun.StrToDate(objDate & "")
            If objRet Is Nothing Then Return DBNull.Value
            Return objRet
        End Function

        Private Shared Function SetCmd(ByVal strSql As String, ByVal objCm As SqlCommand, ByVal objCn As SqlConnection, ByVal objTrans As SqlTransaction, ByVal aryPar() As SqlParameter) As SqlCommand
            If objCm Is Nothing Then objCm = New SqlCommand(strSql, objCn, objTrans)
            objCm.CommandText = strSql
            objCm.Parameters.Clear()
            objCm.Parameters.AddRange(Used(strSql, aryPar))
            Return objCm
        End Function

        ' Only the parameters the SQL names are handed on, so a caller may give all it has.
        Private Shared Function Used(ByVal strSql As String, ByVal aryPar() As SqlParameter) As SqlParameter()
            Return aryPar.Where(Function(objPar) Text.RegularExpressions.Regex.IsMatch(strSql, objPar.ParameterName & "\b", Text.RegularExpressions.RegexOptions.IgnoreCase)).ToArray()
        End Function

        Friend Shared Function Exec(ByVal strSql As String, ByVal objCm As SqlCommand, ByVal objCn As SqlConnection, ByVal objTrans As SqlTransaction, ByVal ParamArray aryPar() As SqlParameter) As Integer
            If objCm Is Nothing AndAlso objCn Is Nothing Then
                Dim colPar As New MyDBTools.DBBaseTool.ParameterCollection
                colPar.AddRange(Used(strSql, aryPar))
                Return MyDBTools.DBSQLTool.GetDBExec(strSql, colPar)
            End If
            Return SetCmd(strSql, objCm, objCn, objTrans, aryPar).ExecuteNonQuery()
        End Function

        Friend Shared Function GetTable(ByVal strSql As String, ByVal objCm As SqlCommand, ByVal objCn As SqlConnection, ByVal objTrans As SqlTransaction, ByVal ParamArray aryPar() As SqlParameter) As DataTable
            Dim objTable As New DataTable
            If objCm Is Nothing AndAlso objCn Is Nothing Then
                Dim colPar As New MyDBTools.DBBaseTool.ParameterCollection
                colPar.AddRange(Used(strSql, aryPar))
                Return MyDBTools.DBSQLTool.GetDBTable(strSql, colPar)
            End If
            Dim objAdapter As New SqlDataAdapter(SetCmd(strSql, objCm, objCn, objTrans, aryPar))
            objAdapter.Fill(objTable)
            Return objTable
        End Function

        ' The first value of the first row as a number (0 when there is none).
        Friend Shared Function GetNum(ByVal strSql As String, ByVal objCm As SqlCommand, ByVal objCn As SqlConnection, ByVal objTrans As SqlTransaction, ByVal ParamArray aryPar() As SqlParameter) As Double
            Dim objTable As DataTable = GetTable(strSql, objCm, objCn, objTrans, aryPar)
            If objTable.Rows.Count = 0 OrElse IsDBNull(objTable.Rows(0).Item(0)) Then Return 0
            Return CDbl(objTable.Rows(0).Item(0))
        End Function
    End Class
End Namespace
