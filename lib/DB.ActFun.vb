' The procurement surplus returned to the budget (gbgtBudget rows of an act) and the budget check.
Namespace DB.ActFun.DAT
    ''' <summary>
    ''' Every statement here is scoped to one act and sub-act through strActWhere or the parameters
    ''' built by ActPars.
    ''' </summary>
    Public Class AutoBidAdjToBgt
        ''' <summary>
        ''' A NULL acmNo1 counts as sub-act 0.
        ''' </summary>
        Private Const strActWhere As String = " Where acmYear=@parAcmYear And acmNo=@parAcmNo And IsNull(acmNo1,0)=@parAcmNo1"
        Private Const strKeyWhere As String = " And depNo=@parDepNo And codCodeVer=@parVer And codPlanCode=@parPlan And oulOutlayCode=@parOutlay And bgsCode=@parSource"
        ' The act's first payment of the year.
        Private Const strFirstPay As String = "(Select Min(P.acpPayNo) From actPay P Where P.acmYear=@parAcmYear And P.acmNo=@parAcmNo And P.acpPayYear=@parAcmYear)"

        ' Budget key = depNo|ver|plan|outlay|source.
        Private Shared Function ActPars(ByVal intAcmYear As Integer, ByVal objAcmNo As Object, ByVal intAcmNo1 As Integer, Optional ByVal aryKey() As Object = Nothing, Optional ByVal objMoney As Object = Nothing) As SqlParameter()
            ' Without a key the five key parameters still get values, so every statement can use
            ' the same parameter set.
            If aryKey Is Nothing Then aryKey = New Object() {"", 0, "", "", ""}
            ' Key positions 0..4 are department, version, plan, outlay and source. Version goes
            ' through Val, so "2" becomes 2 and non-numeric text becomes 0. objMoney stays Nothing
            ' when only keys are needed.
            Return SqlFun.PayPars(intAcmYear, objAcmNo, 0, 0, SqlFun.Par("@parAcmNo1", intAcmNo1, SqlDbType.SmallInt), SqlFun.Par("@parDepNo", aryKey(0) & "", SqlDbType.NVarChar),
                SqlFun.Par("@parVer", CInt(Val(aryKey(1) & "")), SqlDbType.SmallInt), SqlFun.Par("@parPlan", aryKey(2) & "", SqlDbType.NVarChar), SqlFun.Par("@parOutlay", aryKey(3) & "", SqlDbType.NVarChar),
                SqlFun.Par("@parSource", aryKey(4) & "", SqlDbType.NVarChar), SqlFun.Par("@parMoney", objMoney, SqlDbType.Decimal))
        End Function

        ' The budget keys of the act's adjustment rows, merged into colData (a new list when Nothing).
        Public Shared Function GetOldAutoBidToBgtData(ByVal intAcmYear As Integer, ByVal objAcmNo As Object, ByVal intAcmNo1 As Integer, ByVal p4 As Integer, ByVal colData As Collections.SortedList,
                ByVal objCn As SqlConnection, ByVal objCm As SqlCommand, ByVal objTrans As SqlTransaction) As Collections.SortedList
            If colData Is Nothing Then colData = New Collections.SortedList
            ' Reads the same five columns in the key's order, so the joined text splits back into
            ' ActPars' positions.
            For Each objRow As DataRow In SqlFun.GetTable("Select depNo, codCodeVer, codPlanCode, oulOutlayCode, bgsCode From gbgtBudget" & strActWhere, objCm, objCn, objTrans, ActPars(intAcmYear, objAcmNo, intAcmNo1)).Rows
                Dim strKey As String = String.Join("|", objRow.ItemArray)
                ' The key serves as both key and value, so a key already in colData is not added
                ' twice. For example, "D01|1|P1|O1|S1" stays a single entry.
                colData(strKey) = strKey
            Next
            Return colData
        End Function

        Public Shared Sub DeletegbgtBudget(ByVal intAcmYear As Integer, ByVal objAcmNo As Object, ByVal intAcmNo1 As Integer, ByVal p4 As Integer, ByVal objCn As SqlConnection, ByVal objCm As SqlCommand, ByVal objTrans As SqlTransaction)
            ' Once these rows are deleted their keys can no longer be read, so
            ' GetOldAutoBidToBgtData has to run before this if the removed keys are to be checked.
            SqlFun.Exec("Delete From gbgtBudget" & strActWhere, objCm, objCn, objTrans, ActPars(intAcmYear, objAcmNo, intAcmNo1))
        End Sub

        ' Surplus = act money - the first payment's contract money, spread over that payment's visa lines by budget key in proportion to their money.
        Public Shared Sub SetBidToBgtData(ByVal intAcmYear As Integer, ByVal objAcmNo As Object, ByVal intAcmNo1 As Integer, ByVal p4 As Integer, ByVal objCn As SqlConnection, ByVal objCm As SqlCommand, ByVal objTrans As SqlTransaction)
            ' The act's money minus the contract money (appMoney) recorded for its first payment.
            Dim dblLeft As Double = SqlFun.GetNum("Select M.acmMoney-PP.appMoney From actMain M, actPayProd PP Where M.acmYear=@parAcmYear And M.acmNo=@parAcmNo And PP.acmYear=M.acmYear And PP.acmNo=M.acmNo" &
                " And PP.acpPayYear=@parAcmYear And PP.acpPayNo=" & strFirstPay, objCm, objCn, objTrans, ActPars(intAcmYear, objAcmNo, intAcmNo1))
            ' Visa money of that first payment, grouped by budget key. The fixed order makes the
            ' same row the last one on every run. The first five columns line up with ActPars' key
            ' positions; the money in the sixth is not read by ActPars.
            Dim objTable As DataTable = SqlFun.GetTable("Select acvBgtDepNo, codCodeVer, acvPlanCode, acvOutlayCode, acvBgtSource, IsNull(Sum(acvMoney),0) acvMoney From actVisa Where acmYear=@parAcmYear And acmNo=@parAcmNo" &
                " And acpPayYear=@parAcmYear And acpPayNo=" & strFirstPay & " Group By acvBgtDepNo, codCodeVer, acvPlanCode, acvOutlayCode, acvBgtSource Order By acvBgtDepNo, codCodeVer, acvPlanCode, acvOutlayCode, acvBgtSource",
                objCm, objCn, objTrans, ActPars(intAcmYear, objAcmNo, intAcmNo1))
            Dim dblTotal As Double = 0, dblDone As Double = 0, dblMoney As Double
            For Each objRow As DataRow In objTable.Rows
                dblTotal += CDbl(objRow.Item("acvMoney"))
            Next
            ' With no surplus or no visa money nothing is inserted; this also keeps dblTotal from
            ' being a divisor of 0.
            If dblLeft <= 0 OrElse dblTotal <= 0 Then Exit Sub
            For intIdx As Integer = 0 To objTable.Rows.Count - 1
                ' Each key's share is rounded to a whole amount. Math.Round on a Double rounds
                ' halves to the even neighbour, for example 2.5 to 2.
                dblMoney = Math.Round(dblLeft * CDbl(objTable.Rows(intIdx).Item("acvMoney")) / dblTotal)
                ' The last key takes the remainder, so the shares add up exactly. For example, a
                ' surplus of 100 over visa money of 1 and 2 gives round(33.33) = 33, then 100 − 33
                ' = 67.
                If intIdx = objTable.Rows.Count - 1 Then dblMoney = dblLeft - dblDone
                dblDone += dblMoney
                SqlFun.Exec("Insert Into gbgtBudget (bgtYear, depNo, codCodeVer, codPlanCode, oulOutlayCode, bgsCode, acmYear, acmNo, acmNo1, gbgMoney)" &
                    " Values (@parAcmYear, @parDepNo, @parVer, @parPlan, @parOutlay, @parSource, @parAcmYear, @parAcmNo, @parAcmNo1, @parMoney)", objCm, objCn, objTrans,
                    ActPars(intAcmYear, objAcmNo, intAcmNo1, objTable.Rows(intIdx).ItemArray, dblMoney))
            Next
        End Sub

        ' For every key: the year's visa money spent may not exceed the budget plus its adjustments.
        Public Shared Sub ChkOverBgtByBidToBgt(ByVal colData As Collections.SortedList, ByVal intAcmYear As Integer, ByVal objCn As SqlConnection, ByVal objCm As SqlCommand, ByVal objTrans As SqlTransaction)
            ' Nothing is checked when no keys were collected.
            If colData Is Nothing Then Exit Sub
            For Each strKey As String In colData.Keys
                ' For each key: the year's budget plus adjustment money minus the year's visa
                ' money over all acts. A negative result throws with the key in the message; the
                ' act and sub-act parameters are sent as 0 and no condition here uses them.
                If SqlFun.GetNum("Select (Select IsNull(Sum(bgtMoney),0) From bgtBudget Where bgtYear=@parAcmYear" & strKeyWhere & ") + (Select IsNull(Sum(gbgMoney),0) From gbgtBudget Where bgtYear=@parAcmYear" & strKeyWhere &
                        ") - (Select IsNull(Sum(acvMoney),0) From actVisa Where acmYear=@parAcmYear And acvBgtDepNo=@parDepNo And codCodeVer=@parVer And acvPlanCode=@parPlan And acvOutlayCode=@parOutlay And acvBgtSource=@parSource)",
                        objCm, objCn, objTrans, ActPars(intAcmYear, 0, 0, strKey.Split("|"c))) < 0 Then Throw New Exception("預算不足：" & strKey)
            Next
        End Sub
    End Class
End Namespace

Namespace DB.ActFun.BIZ
    Public Class ActFunBiz
    End Class
End Namespace
