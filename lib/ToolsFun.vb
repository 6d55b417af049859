' The suite's web helpers: messages, drop-down lists, database access and dates.
Namespace ToolsFun

    Public Class WebMsgFun
        ' Writes the alert into the response at once, so it is seen even when the caller ends the response next.
        Public Shared Sub Show(ByVal strMsg As String)
            Dim strJs As String = (strMsg & "").Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "").Replace(vbLf, "\n")
            HttpContext.Current.Response.Write("<script type=""text/javascript"">alert('" & strJs & "');</script>")
        End Sub
    End Class

    Public Class WebDDListFun
        ' Column 0 is the value, column 1 the text; parFirstText adds a leading item with value "".
        Public Shared Sub SetItems(ByVal objDDL As DropDownList, ByVal objTable As DataTable, Optional ByVal parFirstText As String = Nothing, Optional ByVal parSelValue As String = Nothing, Optional ByVal parKeepItems As Boolean = False, Optional ByVal parShowCode As Boolean = True)
            If Not parKeepItems Then objDDL.Items.Clear()
            If parFirstText IsNot Nothing Then objDDL.Items.Add(New ListItem(parFirstText, ""))
            For Each objRow As DataRow In objTable.Rows
                Dim strText As String = objRow.Item(1) & ""
                If parShowCode Then strText = objRow.Item(0) & " " & strText
                objDDL.Items.Add(New ListItem(strText, objRow.Item(0) & ""))
            Next
            If parSelValue IsNot Nothing Then objDDL.SelectedIndex = FindIdx(objDDL.Items, parSelValue)
        End Sub

        Public Shared Function FindIdx(ByVal objItems As ListItemCollection, ByVal parValue As Object) As Integer
            Return objItems.IndexOf(objItems.FindByValue(parValue & ""))
        End Function
    End Class

    Public Class MsDbFun
        Public Shared Function NewConn() As SqlConnection
            Return New SqlConnection(MyDBTools.DBTools.DBConfig.ConnectionString)
        End Function

        Public Shared Sub CloseConn(ByVal objConn As SqlConnection)
            If objConn Is Nothing Then Exit Sub
            objConn.Close()
            objConn.Dispose()
        End Sub

        Public Shared Function GetDbTable(ByVal strSql As String) As DataTable
            Return MyDBTools.DBSQLTool.GetDBTable(strSql, Nothing)
        End Function

        ' Runs on the caller's connection and transaction when given, else on a connection of its own.
        Public Shared Function GetDbVal(ByVal strSql As String, Optional ByVal parPars As MyDBTools.DBBaseTool.ParameterCollection = Nothing, Optional ByVal objConn As SqlConnection = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing) As Object
            Dim bolOwnConn As Boolean = objConn Is Nothing
            If bolOwnConn Then
                objConn = NewConn()
                objConn.Open()
            End If
            Try
                Using objCmd As New SqlCommand(strSql, objConn, objTrans)
                    If parPars IsNot Nothing Then objCmd.Parameters.AddRange(parPars.ToArray())
                    Dim objVal As Object = objCmd.ExecuteScalar()
                    If objVal Is DBNull.Value Then Return Nothing
                    Return objVal
                End Using
            Finally
                If bolOwnConn Then CloseConn(objConn)
            End Try
        End Function
    End Class

    Public Class WebDateFun
        ' ROC ("115/12/01") or western ("2026/12/01", or as the server's culture writes a date) text in;
        ' the date, or Nothing when the text is no date.
        Public Shared Function StrToDate(ByVal strDate As String) As Object
            Dim aryPart() As String = Trim(strDate & "").Split(" "c)(0).Replace("-", "/").Split("/"c)
            Dim intY, intM, intD As Integer, dtmDate As Date
            If aryPart.Length = 3 AndAlso Integer.TryParse(aryPart(0), intY) AndAlso Integer.TryParse(aryPart(1), intM) AndAlso Integer.TryParse(aryPart(2), intD) Then
                If intY < 1000 Then intY += 1911
                If intM >= 1 AndAlso intM <= 12 AndAlso intD >= 1 AndAlso intD <= Date.DaysInMonth(intY, intM) Then Return New Date(intY, intM, intD)
            End If
            If Date.TryParse(strDate & "", dtmDate) Then Return dtmDate.Date
            Return Nothing
        End Function
    End Class

End Namespace
