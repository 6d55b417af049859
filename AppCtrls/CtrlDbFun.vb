' Database, date and text helpers shared by the payment user controls.
Friend Module CtrlDbFun

    Friend Function P(ByVal strName As String, ByVal objVal As Object, Optional ByVal intType As SqlDbType = SqlDbType.Int) As SqlParameter
        Dim objPar As SqlParameter = MyDBTools.DBSQLTool.GetSqlParameter(strName, objVal, intType)
        If intType = SqlDbType.NVarChar Then objPar.Size = 4000
        Return objPar
    End Function

    Friend Function S(ByVal strName As String, ByVal objVal As Object) As SqlParameter
        Return P(strName, objVal, SqlDbType.NVarChar)
    End Function

    ' A payment's keys: @y acmYear, @n acmNo, @py acpPayYear, @pn acpPayNo
    Friend Function PayKeys(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intPayYear As Integer, ByVal intPayNo As Integer) As List(Of SqlParameter)
        Return New List(Of SqlParameter) From {P("@y", intYear), P("@n", intAcmNo), P("@py", intPayYear), P("@pn", intPayNo)}
    End Function

    Friend Function GetTable(ByVal strSql As String, Optional ByVal colPar As IEnumerable(Of SqlParameter) = Nothing) As DataTable
        Dim objPars As New MyDBTools.DBBaseTool.ParameterCollection
        If colPar IsNot Nothing Then objPars.AddRange(colPar)
        Return MyDBTools.DBSQLTool.GetDBTable(strSql, objPars)
    End Function

    ' Runs one statement inside the caller's transaction; bolScalar answers the first value.
    Friend Function Exec(ByVal objTrans As SqlTransaction, ByVal strSql As String, ByVal colPar As IEnumerable(Of SqlParameter), Optional ByVal bolScalar As Boolean = False) As Object
        Using objCmd As New SqlCommand(strSql, objTrans.Connection, objTrans)
            objCmd.Parameters.AddRange(colPar.ToArray())
            If bolScalar Then Return objCmd.ExecuteScalar()
            Return objCmd.ExecuteNonQuery()
        End Using
    End Function

    ' A database date as ROC "yyy/MM/dd" (or western "yyyy/MM/dd"); "" when empty.
    Friend Function DateText(ByVal objVal As Object, Optional ByVal bolRoc As Boolean = True) As String
        If objVal Is Nothing OrElse IsDBNull(objVal) Then Return ""
        Dim strDate As String = CDate(objVal).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
        Return If(bolRoc, DB.Base.BIZ.BaseBiz.WDateToCDate(strDate), strDate)
    End Function

    Friend Function NumText(ByVal objVal As Object) As String
        If objVal Is Nothing OrElse IsDBNull(objVal) Then Return ""
        Return CDbl(objVal).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Function Num(ByVal strText As String) As Double
        Return Val(Replace(strText & "", ",", ""))
    End Function

    ' Text of a TextBox or Label inside a repeater item
    Friend Function Txt(ByVal objItem As Control, ByVal strId As String) As String
        Return Trim(CType(objItem.FindControl(strId), ITextControl).Text)
    End Function

    ' Mono renders no disabled attribute for a disabled DropDownList, so it is written here.
    Friend Sub SetEnabled(ByVal objCtrl As WebControl, ByVal bolEnabled As Boolean)
        objCtrl.Enabled = bolEnabled
        If Not TypeOf objCtrl Is DropDownList Then Exit Sub
        If bolEnabled Then objCtrl.Attributes.Remove("disabled") Else objCtrl.Attributes("disabled") = "disabled"
    End Sub

    Friend Function Flag(ByVal strVal As String, ByVal strDef As String) As String
        If strVal & "" <> "" Then Return strVal
        If strDef & "" <> "" Then Return strDef
        Return "0"
    End Function

End Module
