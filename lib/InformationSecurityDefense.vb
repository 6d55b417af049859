' Encoding of user text before it is shown or used; quotes are left alone, since the output also goes into SQL.
Namespace InformationSecurityDefense
    Public Class Defense_XSS
        Public Shared Function XSSHtmlEncode(ByVal strText As String) As String
            Return (strText & "").Replace("<", "&lt;").Replace(">", "&gt;")
        End Function

        Public Shared Function XSSHtmlEncodeV1(ByVal strText As String, ByVal intLevel As Integer) As String
            Return XSSHtmlEncode(strText)
        End Function
    End Class
End Namespace
