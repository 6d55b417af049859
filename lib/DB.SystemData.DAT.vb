' Menu settings.
Namespace DB.SystemData.DAT
    Public Class SysDataDT
        ' The sysMenu row under the keys PK_MnuNo, mnuName, mnuAlias, mnuMode; empty when the menu is unknown.
        Public Shared Function GetMenuModeDT(ByVal strMenuID As String, ByVal p2 As Object) As Collections.SortedList
            Dim colMenu As New Collections.SortedList
            Dim objTable As DataTable = SqlFun.GetTable("Select PK_MnuNo, mnuName, mnuAlias, mnuMode From sysMenu Where PK_MnuNo=@parMnuNo", Nothing, Nothing, Nothing, SqlFun.Par("@parMnuNo", strMenuID & "", SqlDbType.NVarChar))
            If objTable.Rows.Count > 0 Then
                For Each strKey As String In New String() {"PK_MnuNo", "mnuName", "mnuAlias", "mnuMode"}
                    colMenu.Add(strKey, objTable.Rows(0).Item(strKey) & "")
                Next
            End If
            Return colMenu
        End Function
    End Class
End Namespace
