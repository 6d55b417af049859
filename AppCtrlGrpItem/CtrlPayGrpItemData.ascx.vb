' Attachment items of the menu's group (attGroupItem of strCtrlAtkCode) ticked for the shown payment
' (actPayAttItem); the ticks can be changed in add/edit and are saved and deleted with the payment.
Partial Public Class CtrlPayGrpItemData
    Inherits System.Web.UI.UserControl

    ' Set by the page on every request (SetAllCtrlVariable)
    Public Property strCtrlWorkStatus As String
    Public Property intCtrlAcmYear As Integer
    ''' <summary>
    ''' intCtrlAcmNo is a Double, but Keys sends it as an Int parameter through CInt, which rounds
    ''' to the nearest integer (for example 35.0 becomes 35).
    ''' </summary>
    Public Property intCtrlAcmNo As Double
    Public Property intCtrlAcmNo1 As Integer
    Public Property intCtrlAcpPayYear As Integer
    Public Property intCtrlAcpPayNo As Double
    Public Property intCtrlAcpPayNo1 As Integer
    Public Property strCtrlMenuCode As String
    Public Property strCtrlAtkCode As String

    Private Function P(ByVal strName As String, ByVal objVal As Object) As SqlParameter
        Return MyDBTools.DBSQLTool.GetSqlParameter(strName, objVal, SqlDbType.Int)
    End Function

    ' @y acmYear, @n acmNo, @py acpPayYear, @pn acpPayNo, @k atkCode
    Private Function Keys() As MyDBTools.DBBaseTool.ParameterCollection
        ' The parameter order @y, @n, @py, @pn, @k matters, because the next statement but one
        ' reaches @k by index 4.
        Dim colPar As New MyDBTools.DBBaseTool.ParameterCollection
        ' Appending "" to strCtrlAtkCode turns a Nothing code into an empty string before it
        ' becomes the @k value.
        colPar.AddRange({P("@y", intCtrlAcmYear), P("@n", CInt(intCtrlAcmNo)), P("@py", intCtrlAcpPayYear), P("@pn", CInt(intCtrlAcpPayNo)),
                         MyDBTools.DBSQLTool.GetSqlParameter("@k", strCtrlAtkCode & "", SqlDbType.NVarChar)})
        ' Index 4 is the @k NVarChar parameter. SaveData and DeleteData each call Keys to get a
        ' fresh collection, so this size is set on every new one.
        colPar(4).Size = 4000
        Return colPar
    End Function

    ''' <summary>
    ''' objTrans must be a live transaction, because the command takes its connection from it. The
    ''' statement therefore commits or rolls back with the rest of the payment.
    ''' </summary>
    Private Sub Exec(ByVal objTrans As SqlTransaction, ByVal strSql As String, ByVal colPar As List(Of SqlParameter))
        Using objCmd As New SqlCommand(strSql, objTrans.Connection, objTrans)
            objCmd.Parameters.AddRange(colPar.ToArray())
            objCmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub LoadItems(ByVal bolTicks As Boolean)
        ' The correlated subquery gives, for each item of the group, the highest apaChecked stored
        ' for this payment. An item with no stored row gets NULL and stays unticked.
        Dim objTable As DataTable = MyDBTools.DBSQLTool.GetDBTable("Select I.atiItemNo, I.atiItemName, (Select Max(A.apaChecked) From actPayAttItem A Where A.acmYear=@y And A.acmNo=@n And A.acpPayYear=@py" &
            " And A.acpPayNo=@pn And A.atkCode=I.atkCode And A.atiItemNo=I.atiItemNo) From attGroupItem I Where I.atkCode=@k Order By I.atiItemNo", Keys())
        CBLItems.Items.Clear()
        For Each objRow As DataRow In objTable.Rows
            Dim objItem As New ListItem(objRow(1) & "", objRow(0) & "")
            ' An item is ticked only when bolTicks is set and the stored value reads "1". In
            ' AddData every box therefore starts clear.
            objItem.Selected = bolTicks AndAlso objRow(2) & "" = "1"
            CBLItems.Items.Add(objItem)
        Next
    End Sub

    Public Sub AddData()
        LoadItems(False)
    End Sub

    Public Sub EditData()
        LoadItems(True)
    End Sub

    Public Sub SaveData(Optional ByVal p1 As Object = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
        ' Deleting first makes the save a full replacement: after it, the table holds exactly the
        ' boxes now ticked, and a box that was unticked simply loses its row.
        DeleteData(, objTrans)
        For Each objItem As ListItem In CBLItems.Items
            If Not objItem.Selected Then Continue For
            Dim colPar As MyDBTools.DBBaseTool.ParameterCollection = Keys()
            ' @n1 and the item number are added after the five keys. Each insert uses its own
            ' fresh collection, so no parameter object is shared between two commands.
            colPar.AddRange({P("@n1", intCtrlAcmNo1), P("@i", CInt(objItem.Value))})
            Exec(objTrans, "Insert Into actPayAttItem (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, atkCode, atiItemNo, apaChecked) Values (@y, @n, @n1, @py, @pn, @k, @i, '1')", colPar)
        Next
    End Sub

    Public Sub DeleteData(Optional ByVal p1 As Object = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
        Exec(objTrans, "Delete From actPayAttItem Where acmYear=@y And acmNo=@n And acpPayYear=@py And acpPayNo=@pn And atkCode=@k", Keys())
    End Sub

    ' Outside add/edit the ticks are read again for the payment set now and cannot be changed.
    Private Sub CtrlPayGrpItemData_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        Dim bolEdit As Boolean = strCtrlWorkStatus = "add" OrElse strCtrlWorkStatus = "edit"
        ' In add and edit the list is not reloaded, so the ticks posted back by the user survive
        ' until SaveData reads them.
        If Not bolEdit Then LoadItems(True)
        CBLItems.Enabled = bolEdit
    End Sub

End Class
