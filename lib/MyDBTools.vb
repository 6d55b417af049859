' The suite's parameterized database helpers.
Namespace MyDBTools

    Public Class DBSQLTool
        Public Shared Function GetSqlParameter(ByVal parName As String, ByVal parValue As Object, ByVal parType As SqlDbType) As SqlParameter
            Dim objPar As New SqlParameter(parName, parType)
            ' Nothing becomes DBNull so the parameter goes to the server as SQL NULL; a parameter
            ' whose Value stays Nothing makes SqlClient report it as not supplied.
            objPar.Value = IIf(parValue Is Nothing, DBNull.Value, parValue)
            Return objPar
        End Function

        Public Shared Function GetDBTable(ByVal strSql As String, ByVal parPars As DBBaseTool.ParameterCollection) As DataTable
            Dim objTable As New DataTable
            ' The connection is not opened here because Fill opens a closed connection and closes
            ' it again; the Using blocks still dispose both objects when the query fails.
            Using objConn As SqlConnection = ToolsFun.MsDbFun.NewConn()
                Using objAdapter As New SqlDataAdapter(strSql, objConn)
                    If parPars IsNot Nothing Then objAdapter.SelectCommand.Parameters.AddRange(parPars.ToArray())
                    objAdapter.Fill(objTable)
                End Using
            End Using
            Return objTable
        End Function

        Public Shared Function GetDBExec(ByVal strSql As String, ByVal parPars As DBBaseTool.ParameterCollection) As Integer
            Using objConn As SqlConnection = ToolsFun.MsDbFun.NewConn()
                ' ExecuteNonQuery, unlike Fill, needs an open connection, hence the explicit Open.
                objConn.Open()
                Using objCmd As New SqlCommand(strSql, objConn)
                    If parPars IsNot Nothing Then objCmd.Parameters.AddRange(parPars.ToArray())
                    ' The count of affected rows is returned from inside the Using blocks, which
                    ' still close the connection.
                    Return objCmd.ExecuteNonQuery()
                End Using
            End Using
        End Function
    End Class

End Namespace

Namespace MyDBTools.DBBaseTool
    Public Class ParameterCollection
        Inherits List(Of SqlParameter)
    End Class
End Namespace

Namespace MyDBTools.DBTools
    Public Class DBConfig
        Public Shared Function ConnectionString() As String
            ' The indexer gives Nothing when no "ActDB" entry is configured, so reading
            ' ConnectionString then throws a NullReferenceException.
            Return Configuration.ConfigurationManager.ConnectionStrings("ActDB").ConnectionString
        End Function
    End Class
End Namespace
