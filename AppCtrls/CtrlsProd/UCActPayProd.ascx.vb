' Procurement record of the shown payment (table actPayProd): vendor, money, quantity and the secretary's
' quotation flag. Shown outside add/edit (handing the flag to the page by SetQuotFlag); saved with the
' payment from what the page hands over (GetAcmProdFac, GetCBStatus).
Partial Public Class UCActPayProd
    Inherits System.Web.UI.UserControl

    Public Event GetAcmProdFac()
    Public Event GetCBStatus(ByRef strQuot As String, ByRef strUser As String, ByRef strDate As String)
    Public Event SetQuotFlag(ByRef strQuot As String, ByRef strUser As String, ByRef strDate As String, ByRef strMemo As String, ByRef dblMoney As Double)

    ' Set by the page on every request (SetAllCtrlVariable)
    Public Property SetWorkStatus As String
    Public Property SetDefYear As Integer
    Public Property intCtrlAcmNo As Double
    Public Property intCtrlAcmNo1 As Integer
    Public Property intCtrlAcmNo2 As Integer
    Public Property intCtrlAcpPayYear As Integer
    Public Property intCtrlAcpPayNo As Double
    Public Property strCtrlModFlag As String
    ' Set by the page while saving (GetAcmProdFac)
    Public Property strAcmProdFac As String
    Public Property strAcmProdFac1 As String
    Public Property strAcmProdFac2 As String
    Public Property strAcmProdFac3 As String
    Public Property dblAcmProdMoney As Double
    Public Property dblAcmProdMoney1 As Double
    Public Property dblAcmProdMoney2 As Double
    Public Property dblAcmProdMoney3 As Double
    Public Property dblAcmProdQty As Double

    Private Function Keys() As List(Of SqlParameter)
        Return PayKeys(SetDefYear, intCtrlAcmNo, intCtrlAcpPayYear, intCtrlAcpPayNo)
    End Function

    Private Sub ShowData()
        Dim objTable As DataTable = GetTable("Select appFac, appMoney, appQty, appQuotFlag, appQuotUser, appQuotDate From actPayProd Where acmYear=@y And acmNo=@n And acpPayYear=@py And acpPayNo=@pn", Keys())
        Dim objRow As DataRow = If(objTable.Rows.Count > 0, objTable.Rows(0), objTable.NewRow)
        Dim strQuot As String = objRow("appQuotFlag") & "", strUser As String = objRow("appQuotUser") & "", strDate As String = objRow("appQuotDate") & ""
        Dim strMemo As String = "", dblMoney As Double = Val(objRow("appMoney") & "")
        LBFac.Text = objRow("appFac") & ""
        LBMoney.Text = If(IsDBNull(objRow("appMoney")), "", Format(dblMoney, "#,0"))
        LBQty.Text = NumText(objRow("appQty"))
        LBQuot.Text = If(strQuot = "1", strUser & " " & strDate, "")
        RaiseEvent SetQuotFlag(strQuot, strUser, strDate, strMemo, dblMoney)
    End Sub

    Public Sub AddData()
        LBFac.Text = "" : LBMoney.Text = "" : LBQty.Text = "" : LBQuot.Text = ""
    End Sub

    Public Sub EditData()
        ' The record is not typed in: SaveData takes it from the items and the quotation box.
    End Sub

    Public Sub CancelData()
        ShowData()
    End Sub

    ' Deletes and inserts the payment's record inside the page's transaction (none when there is nothing to keep).
    Public Sub SaveData(Optional ByVal p1 As Object = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
        RaiseEvent GetAcmProdFac()
        Dim strQuot As String = "0", strUser As String = "", strDate As String = ""
        RaiseEvent GetCBStatus(strQuot, strUser, strDate)
        Exec(objTrans, "Delete From actPayProd Where acmYear=@y And acmNo=@n And acpPayYear=@py And acpPayNo=@pn", Keys())
        If strAcmProdFac & "" = "" AndAlso dblAcmProdMoney = 0 AndAlso strQuot <> "1" Then Exit Sub
        Dim colPar As List(Of SqlParameter) = Keys()
        colPar.AddRange({P("@n1", intCtrlAcmNo1), S("@f", strAcmProdFac & ""), S("@f1", strAcmProdFac1 & ""), S("@f2", strAcmProdFac2 & ""), S("@f3", strAcmProdFac3 & ""),
                         P("@m", dblAcmProdMoney, SqlDbType.Float), P("@m1", dblAcmProdMoney1, SqlDbType.Float), P("@m2", dblAcmProdMoney2, SqlDbType.Float), P("@m3", dblAcmProdMoney3, SqlDbType.Float),
                         P("@q", dblAcmProdQty, SqlDbType.Float), S("@qf", Flag(strQuot, "0")), S("@qu", strUser & ""), S("@qd", strDate & "")})
        Exec(objTrans, "Insert Into actPayProd (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, appFac, appFac1, appFac2, appFac3, appMoney, appMoney1, appMoney2, appMoney3, appQty, appQuotFlag, appQuotUser, appQuotDate)" &
             " Values (@y, @n, @n1, @py, @pn, @f, @f1, @f2, @f3, @m, @m1, @m2, @m3, @q, @qf, @qu, @qd)", colPar)
    End Sub

    ' Outside add/edit the record is read again for the payment set now and its flag handed to the page.
    Private Sub UCActPayProd_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        If SetWorkStatus <> "add" AndAlso SetWorkStatus <> "edit" Then ShowData()
    End Sub

End Class
