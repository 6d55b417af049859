' Payee names of a payment. FrmActPay has no PlaceHolder4 to put it in, so the control is never shown:
' it keeps only the members the page sets and calls, and has nothing to show or save.
Partial Public Class UCPayName
    Inherits System.Web.UI.UserControl

    Public Property strWorkStatus As String
    Public Property strCtrlModFlag As String
    Public Property intCtrlDefYear As Integer
    Public Property intCtrlAcmNo As Double
    Public Property intCtrlAcpPayYear As Integer
    Public Property intCtrlAcpPayNo As Double
    Public Property intCtrlDefMonth As Integer
    Public Property intCtrlAcmNo1 As String

    Public Sub AddData()
    End Sub

    Public Sub EditData()
    End Sub

    Public Sub CancelData()
    End Sub

    Public Sub DeleteData(Optional ByVal p1 As Object = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
    End Sub

    Public Sub SaveData(Optional ByVal p1 As Object = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
    End Sub

End Class
