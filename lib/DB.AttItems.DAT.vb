' Attachment item groups.
Namespace DB.AttItems.DAT
    Public Class attGroupItem
        ' The atkCode of the group serving the menu alias; "" when none.
        Public Shared Function GetAttItemForMenuVal(ByVal strMenuAlias As String) As String
            Dim objTable As DataTable = SqlFun.GetTable("Select Min(atkCode) From attGroupItem Where atiMenuAlias=@parAlias", Nothing, Nothing, Nothing, SqlFun.Par("@parAlias", strMenuAlias & "", SqlDbType.NVarChar))
            Return objTable.Rows(0).Item(0) & ""
        End Function
    End Class
End Namespace
