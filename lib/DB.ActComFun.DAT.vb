' Status checks of acts and payments, the find-by-number check and the visa lines' pass.
Namespace DB.ActComFun.DAT
    ''' <summary>
    ''' Petty-cash check for one payment.
    ''' </summary>
    Public Class ActDataStatus
        ' "" when the payment is free, else why it is not (it is in the petty-cash system).
        Public Shared Function ChkActDataInCash(ByVal intAcmYear As Integer, ByVal objAcmNo As Object, ByVal intAcpPayYear As Integer, ByVal intAcpPayNo As Integer, ByVal strUserLevel As String) As String
            ' Any cashPay row with this payment's key makes the payment count as taken over by
            ' petty cash, and the message is returned.
            If SqlFun.GetNum("Select Count(*) From cashPay" & SqlFun.strPayWhere, Nothing, Nothing, Nothing, SqlFun.PayPars(intAcmYear, objAcmNo, intAcpPayYear, intAcpPayNo)) > 0 Then Return "資料已到零用金系統。"
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' Lookup of an act by its word number, with unit and pass checks.
    ''' </summary>
    Public Class CoreFun
        ' "OK" with the act's unit, month and pass state ("1" all passed, "0" some not, "" no payment), else a message.
        Public Shared Function ChkSearchAcmWordNumP(ByVal intAcmYear As Integer, ByVal strSearchNo As String, ByVal intSearchNo1 As Integer, ByVal strModFlag As String, ByVal strDepNo As String, ByVal strKidNum As String,
                Optional ByVal p7 As Object = Nothing, Optional ByVal strAlias As String = "M", Optional ByVal strLoadSortDepFlag As String = "0", Optional ByVal strShowNotUnitPass As String = "0",
                Optional ByRef strUnitNo As String = "", Optional ByRef intMonth As Integer = 0, Optional ByRef strWorkFlag As String = "") As String
            ' Reads the act by year and word number; only the first returned row is used
            ' afterwards.
            Dim strSql As String = "Select M.acmWorkDepNo, M.acmBgtDepNo, M.acmMarkDate, M.acmUnitPassFlag, M.acmNo From actMain M Where M.acmYear=@parAcmYear And M.acmWordNum=@parAcmWordNum"
            ' With a sub-act number above 0 the act must also have that sub-act in actMain1. With
            ' 0, no sub-act condition is added, although the parameter is still sent.
            If intSearchNo1 > 0 Then strSql &= " And Exists (Select * From actMain1 M1 Where M1.acmYear=M.acmYear And M1.acmNo=M.acmNo And M1.acmNo1=@parAcmNo1)"
            Dim objTable As DataTable = SqlFun.GetTable(strSql, Nothing, Nothing, Nothing, SqlFun.Par("@parAcmYear", intAcmYear, SqlDbType.SmallInt),
                SqlFun.Par("@parAcmWordNum", strSearchNo & "", SqlDbType.NVarChar), SqlFun.Par("@parAcmNo1", intSearchNo1, SqlDbType.SmallInt))
            If objTable.Rows.Count = 0 Then Return "查無此動支編號。"
            ' Modes "2" and "3" skip the own-unit check and judge payments by the accounting pass
            ' (acpPassFlag) instead of the unit pass.
            Dim objRow As DataRow = objTable.Rows(0), bolAcc As Boolean = (strModFlag = "2" OrElse strModFlag = "3")
            ' The ByRef unit is filled before the checks, so the caller receives it even when a
            ' message is returned. It comes from the budget unit when strLoadSortDepFlag is "1",
            ' else from the working unit.
            strUnitNo = objRow.Item(If(strLoadSortDepFlag = "1", "acmBgtDepNo", "acmWorkDepNo")) & ""
            If Not bolAcc AndAlso strUnitNo <> strDepNo & "" Then Return "此動支編號不屬於本單位。"
            ' In mode "2" the act itself must be unit-passed, unless strShowNotUnitPass is
            ' something other than "0".
            If strModFlag = "2" AndAlso strShowNotUnitPass = "0" AndAlso objRow.Item("acmUnitPassFlag") & "" <> "1" Then Return "此動支編號尚未經單位審核。"
            intMonth = 0
            ' Without a mark date the month stays 0.
            If Not IsDBNull(objRow.Item("acmMarkDate")) Then intMonth = CDate(objRow.Item("acmMarkDate")).Month
            ' Counts the act's payments for this sub-act (a NULL acmNo1 is treated as 0) and how
            ' many of them carry the chosen pass flag set to '1'.
            objTable = SqlFun.GetTable("Select Count(*), Sum(Case When IsNull(" & IIf(bolAcc, "acpPassFlag", "acpUnitPassFlag") & ",'0')='1' Then 1 Else 0 End) From actPay Where acmYear=@parAcmYear And acmNo=@parAcmNo And IsNull(acmNo1,0)=@parAcmNo1",
                Nothing, Nothing, Nothing, SqlFun.PayPars(intAcmYear, objRow.Item("acmNo"), 0, 0, SqlFun.Par("@parAcmNo1", intSearchNo1, SqlDbType.SmallInt)))
            With objTable.Rows(0)
                ' For example, 3 payments with 3 passed give "1", 3 with 2 passed give "0", and no
                ' payment gives "". The NULL sum over no rows reads as 0 through Val.
                strWorkFlag = IIf(Val(.Item(0) & "") = 0, "", IIf(Val(.Item(1) & "") = Val(.Item(0) & ""), "1", "0"))
            End With
            Return "OK"
        End Function

        ' The act/sub-act's visa lines follow their payment's accounting pass: set with the date, or cleared.
        Public Shared Sub AutoPassVisa(ByVal intAcmYear As Integer, ByVal strAcmWordNum As String, ByVal objAcmNo As Object, ByVal intAcmNo1 As Integer, ByVal p5 As Integer, ByVal p6 As Integer, ByVal strPassDate As String,
                ByVal objCm As SqlCommand, ByVal objCn As SqlConnection, ByVal objTrans As SqlTransaction)
            ' {0} is filled differently for the two statements below; the rest of the condition
            ' selects the lines whose own payment is accounting-passed.
            Const strWhere As String = " Where acmYear=@parAcmYear And acmNo=@parAcmNo And IsNull(acmNo1,0)=@parAcmNo1 And {0} Exists (Select * From actPay P Where P.acmYear=actVisa.acmYear And P.acmNo=actVisa.acmNo" &
                " And P.acpPayYear=actVisa.acpPayYear And P.acpPayNo=actVisa.acpPayNo And P.acpPassFlag='1')"
            ' The first statement sets only lines not yet passed, so lines already passed keep
            ' their earlier date. The second, with "Not", clears lines whose payment is not
            ' passed. Each line matches at most one of the two.
            For Each strSql As String In New String() {"Update actVisa Set acvPassFlag='1', acvPassDate=@parDate" & String.Format(strWhere, "IsNull(acvPassFlag,'0')<>'1' And"),
                    "Update actVisa Set acvPassFlag='0', acvPassDate=Null" & String.Format(strWhere, "Not")}
                ' The payment keys are given as 0, since the statements reach payments through
                ' actVisa's own columns. A fresh parameter array is built for each statement.
                SqlFun.Exec(strSql, objCm, objCn, objTrans, SqlFun.PayPars(intAcmYear, objAcmNo, 0, 0, SqlFun.Par("@parAcmNo1", intAcmNo1, SqlDbType.SmallInt),
                    SqlFun.Par("@parDate", SqlFun.DateVal(strPassDate), SqlDbType.DateTime)))
            Next
        End Sub
    End Class
End Namespace
