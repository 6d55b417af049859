' Procurement items of the shown payment (table actPayDtlProd); editable in add/edit (the items and one
' blank row) and saved with the payment. The Get* members sum up the filled items for UCActPayProd.
Partial Public Class UCPayDtlProd
    Inherits System.Web.UI.UserControl

    ' Set by the page on every request (SetAllCtrlVariable)
    Public Property SetWorkStatus As String
    ''' <summary>
    ''' Together with SetDefAcmNo, SetDefPayYear and SetDefPayNo this forms the payment key that
    ''' Keys and BindItems hand to PayKeys. SetDefAcmNo1 takes no part in that key; it is only
    ''' written into each saved row.
    ''' </summary>
    Public Property SetDefYear As Integer
    Public Property SetDefMonth As Integer
    Public Property SetDefAcmNo As Double
    Public Property SetDefAcmNo1 As Integer
    Public Property SetDefPayYear As Integer
    Public Property SetDefPayNo As Double

    ''' <summary>
    ''' Set by BindItems just before DataBind and read by RPProd_ItemDataBound, so it must be
    ''' assigned first. It decides whether the bound text boxes can be typed in.
    ''' </summary>
    Private bolEditMode As Boolean

    ' Money typed, else quantity x price
    Private Function ItemMoney(ByVal objItem As RepeaterItem) As Double
        ' A typed money value wins over the product. For example, quantity 3 at price 10 with
        ' money left blank gives 30, while a typed money of 25 gives 25 for the same row.
        If Txt(objItem, "TBMoney") <> "" Then Return Num(Txt(objItem, "TBMoney"))
        Return Num(Txt(objItem, "TBQty")) * Num(Txt(objItem, "TBPrice"))
    End Function

    Private Function FilledItems() As IEnumerable(Of RepeaterItem)
        ' A row counts as filled when it has a name or a money other than zero. The blank row
        ' added in add/edit is therefore skipped by the sums and by SaveData until the user types
        ' into it.
        Return RPProd.Items.Cast(Of RepeaterItem).Where(Function(objItem) Txt(objItem, "TBName") <> "" OrElse ItemMoney(objItem) <> 0)
    End Function

    ' The intIdx-th vendor of the items (each once, in order); "" when there is none
    Private Function FacAt(ByVal intIdx As Integer) As String
        ' Items with a blank vendor are left out and repeated vendors count once. For example,
        ' items with vendors A, B, A, C give FacAt(1) = "B" and FacAt(3) = "". The comparison is
        ' case-sensitive.
        Dim colFac As List(Of String) = FilledItems().Select(Function(objItem) Txt(objItem, "TBFac")).Where(Function(strFac) strFac <> "").Distinct().ToList()
        Return If(intIdx < colFac.Count, colFac(intIdx), "")
    End Function

    Private Function FacMoney(ByVal intIdx As Integer) As Double
        Dim strFac As String = FacAt(intIdx)
        If strFac = "" Then Return 0
        ' Adds the money of every filled item carrying exactly that vendor. For example, items A
        ' 100, B 40 and A 50 give FacMoney(0) = 150.
        Return FilledItems().Where(Function(objItem) Txt(objItem, "TBFac") = strFac).Sum(Function(objItem) ItemMoney(objItem))
    End Function

    Public Function GetAcmProdFac() As String
        Return FacAt(0)
    End Function

    Public Function GetAcmProdFac1() As String
        Return FacAt(0)
    End Function

    Public Function GetAcmProdFac2() As String
        Return FacAt(1)
    End Function

    Public Function GetAcmProdFac3() As String
        Return FacAt(2)
    End Function

    Public Function GetAcmProdMoney() As Double
        ' Sums all filled items, including those with no vendor and those of a fourth or later
        ' vendor. This total can therefore be larger than GetAcmProdMoney1 + 2 + 3.
        Return FilledItems().Sum(Function(objItem) ItemMoney(objItem))
    End Function

    Public Function GetAcmProdMoney1() As Double
        Return FacMoney(0)
    End Function

    Public Function GetAcmProdMoney2() As Double
        Return FacMoney(1)
    End Function

    Public Function GetAcmProdMoney3() As Double
        Return FacMoney(2)
    End Function

    Public Function GetMaxProdQty() As Double
        ' DefaultIfEmpty(0) makes the answer 0 when no item is filled; Max over an empty sequence
        ' would throw instead.
        Return FilledItems().Select(Function(objItem) Num(Txt(objItem, "TBQty"))).DefaultIfEmpty(0).Max()
    End Function

    Public Sub AddData()
        ' Binds for editing but queries with payment number 0 instead of SetDefPayNo, then appends
        ' the blank entry row.
        BindItems(True, False)
    End Sub

    Public Sub EditData()
        BindItems(True, True)
    End Sub

    Public Sub CancelData()
        ' Rebinds read-only from the stored items of the current payment, discarding whatever was
        ' typed.
        BindItems(False, True)
    End Sub

    Private Function Keys() As List(Of SqlParameter)
        Return PayKeys(SetDefYear, SetDefAcmNo, SetDefPayYear, SetDefPayNo)
    End Function

    ' Deletes the payment's items and inserts the filled rows, numbered from 1.
    Public Sub SaveData(Optional ByVal p1 As Object = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
        ' The old rows are deleted first so that the inserted rows can be numbered 1..n again
        ' without clashing with earlier numbers. Both statements run on objTrans, so the caller's
        ' commit or rollback covers them together.
        Exec(objTrans, "Delete From actPayDtlProd Where acmYear=@y And acmNo=@n And acpPayYear=@py And acpPayNo=@pn", Keys())
        Dim intItemNo As Integer = 0
        For Each objItem As RepeaterItem In FilledItems()
            intItemNo += 1
            ' Keys() is called once per row so each insert gets its own parameter list to which
            ' the row's values are added.
            Dim colPar As List(Of SqlParameter) = Keys()
            colPar.AddRange({P("@n1", SetDefAcmNo1), P("@i", intItemNo), S("@name", Txt(objItem, "TBName")), S("@fac", Txt(objItem, "TBFac")),
                             P("@q", Num(Txt(objItem, "TBQty")), SqlDbType.Float), P("@pr", Num(Txt(objItem, "TBPrice")), SqlDbType.Float), P("@m", ItemMoney(objItem), SqlDbType.Float)})
            Exec(objTrans, "Insert Into actPayDtlProd (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, apdItemNo, apdName, apdFac, apdQty, apdPrice, apdMoney) Values (@y, @n, @n1, @py, @pn, @i, @name, @fac, @q, @pr, @m)", colPar)
        Next
    End Sub

    Private Sub BindItems(ByVal bolEdit As Boolean, ByVal bolLoad As Boolean)
        bolEditMode = bolEdit
        Dim objTable As DataTable = GetTable("Select apdName, apdFac, apdQty, apdPrice, apdMoney From actPayDtlProd Where acmYear=@y And acmNo=@n And acpPayYear=@py And acpPayNo=@pn Order By apdItemNo",
                                             PayKeys(SetDefYear, SetDefAcmNo, SetDefPayYear, IIf(bolLoad, SetDefPayNo, 0)))
        ' The extra row is all DBNull; after binding it becomes the empty line into which a new
        ' item is typed.
        If bolEdit Then objTable.Rows.Add(objTable.NewRow)
        RPProd.DataSource = objTable
        RPProd.DataBind()
    End Sub

    Private Sub RPProd_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles RPProd.ItemDataBound
        Dim objRow As DataRowView = e.Item.DataItem
        ' Header, footer and separator items carry no data row and are left alone.
        If objRow Is Nothing Then Exit Sub
        Dim aryId() As String = {"TBName", "TBFac", "TBQty", "TBPrice", "TBMoney"}
        For intIdx As Integer = 0 To 4
            With CType(e.Item.FindControl(aryId(intIdx)), TextBox)
                ' aryId follows the column order of BindItems' select. Indexes 0 and 1 are the
                ' text columns name and vendor, where & "" turns DBNull into ""; the rest go
                ' through NumText.
                .Text = If(intIdx < 2, objRow(intIdx) & "", NumText(objRow(intIdx)))
                .Enabled = bolEditMode
            End With
        Next
    End Sub

    ' Outside add/edit the items are read again for the payment set now.
    Private Sub UCPayDtlProd_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        ' In add/edit the repeater is not rebound here, so the rows bound by AddData/EditData and
        ' the user's typing stay. Otherwise the stored items for the keys set on this request are
        ' shown.
        If SetWorkStatus <> "add" AndAlso SetWorkStatus <> "edit" Then BindItems(False, True)
    End Sub

End Class
