' Data of the suite's custom controls that the pages call directly.
Namespace AppCtrlCustom
    Public Class ActPayAttPaidFrom
        ' The payment's "paid from" rows, inside the caller's transaction.
        Public Shared Sub DeleteData(ByVal intAcmYear As Integer, ByVal strAcmNo As String, ByVal intAcmNo1 As Integer, ByVal intAcpPayYear As Integer, ByVal intAcpPayNo As Integer, Optional ByVal p6 As Object = Nothing,
                Optional ByVal objCm As SqlCommand = Nothing, Optional ByVal objCn As SqlConnection = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
            DB.SqlFun.Exec("Delete From actPayAttPaidFrom" & DB.SqlFun.strPayWhere, objCm, objCn, objTrans, DB.SqlFun.PayPars(intAcmYear, strAcmNo, intAcpPayYear, intAcpPayNo))
        End Sub
    End Class
End Namespace
