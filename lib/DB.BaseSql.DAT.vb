' Acts and payments: the act list, the ready/pass/final flags, stage checks and the accounting system's intake.
Namespace DB.BaseSql.DAT
    ''' <summary>
    ''' The act list and the payment ready flag.
    ''' </summary>
    Public Class BaseAct
        ''' <summary>
        ''' One list serves twice: with "M." put before each name it becomes the select list, and
        ''' with "|" between names it becomes the regex of columns allowed for sorting. A column
        ''' added here is both selected and sortable.
        ''' </summary>
        Private Const strActCols As String = "acmYear,acmNo,acmWordNum,acmWordNumSubNo,acmTopWordNum,acmSourWordNum,acmKidNum,acmActKind,acmMarkDate,acmMoney,acmMemo,acmBgtDepNo,acmWorkDepNo,acmBizNo,acmEmpNo,acmWorkUserNo,acmTeaCode,acmUnitPassFlag,acmProdVisaKind,acmProdKind,acmEtcPayment,acmProdLevelKind,acmAutoPrePayFlag,acmCateGrpFlag,acmFinalFlag,acmFinalDate,acmProdFac,acmProdFac1,acmProdFac2,acmProdFac3,acmProdMoney,acmProdMoney1,acmProdMoney2,acmProdMoney3"

        ' One row per act/sub-act of the year; parFindTxt holds the search dialog's fields (see FindWhere), parWhereTxt is the
        ' caller's SQL, used as given, and parOrderTxt a column of the list with ASC or DESC (else the newest act comes first).
        Public Shared Function GetAllActMainDT(ByVal parAcmYear As Integer, ByVal parKidNum As String, Optional ByVal parFindTxt As String = Nothing, Optional ByVal parAcmNo As Integer = -1, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal p6 As Object = Nothing,
                Optional ByVal parSMonth As Object = Nothing, Optional ByVal parEMonth As Object = Nothing, Optional ByVal p9 As Object = Nothing, Optional ByVal parWorkDepNo As String = Nothing, Optional ByVal parBgtDepNo As String = Nothing,
                Optional ByVal p12 As Object = Nothing, Optional ByVal p13 As Object = Nothing, Optional ByVal p14 As Object = Nothing, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parField As String = Nothing,
                Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing, Optional ByVal p19 As Object = Nothing, Optional ByVal p20 As Object = Nothing, Optional ByVal p21 As Object = Nothing,
                Optional ByVal p22 As Object = Nothing, Optional ByVal p23 As Object = Nothing) As DataTable
            ' The inner select is wrapped as X so the order can use aliases such as acpPaidMoney.
            ' The left join gives one row per sub-act, or a single row with acmNo1 0 when the act
            ' has none. acpPaidMoney sums the act's payments whose acmNo1 equals that number, and
            ' is 0 when there is none.
            Dim strSql As String = "Select * From (Select M." & strActCols.Replace(",", ", M.") & ", IsNull(M1.acmNo1,0) acmNo1, M1.acm1Money, M1.acm1Memo, D.depName acmBgtDepName," &
                " (Select IsNull(Sum(PD.acpMoney),0) From actPay PD Where PD.acmYear=M.acmYear And PD.acmNo=M.acmNo And PD.acmNo1=IsNull(M1.acmNo1,0)) acpPaidMoney"
            ' parField is extra select text placed into the query as given.
            If parField & "" <> "" Then strSql &= ", " & parField
            strSql &= " From actMain M Left Join actMain1 M1 On M1.acmYear=M.acmYear And M1.acmNo=M.acmNo Left Join basDep D On D.depNo=M.acmBgtDepNo Where M.acmYear=@parAcmYear"
            If parKidNum & "" <> "" Then strSql &= " And M.acmKidNum=@parKidNum"
            If parAcmNo > 0 Then strSql &= " And M.acmNo=@parAcmNo"
            If parAcmWordNum & "" <> "" Then strSql &= " And M.acmWordNum=@parAcmWordNum"
            ' Val turns missing or non-numeric months into 0.
            Dim intEMonth As Integer = Val(parEMonth & ""), intSMonth As Integer = Val(parSMonth & "")
            If intEMonth > 0 Then
                ' With an end month, the range runs from the first day of the start month up to,
                ' but not including, the first day after the end month. For example, year 112 with
                ' months 3 to 5 gives 2023-03-01 ≤ date < 2023-06-01.
                strSql &= " And M.acmMarkDate>=@parSDate And M.acmMarkDate<@parEDate"
                If intSMonth <= 0 Then intSMonth = intEMonth
            Else
                ' Without an end month no date condition is added. Both months become 1 only so
                ' that the date parameters, which are always built, get a valid date; months
                ' outside 1–12 make the Date constructor throw.
                intSMonth = 1 : intEMonth = 1
            End If
            If parWorkDepNo & "" <> "" Then strSql &= " And M.acmWorkDepNo=@parWorkDepNo"
            If parBgtDepNo & "" <> "" Then strSql &= " And M.acmBgtDepNo=@parBgtDepNo"
            ' The default −1 means any sub-act; 0 selects acts without sub-acts.
            If parAcmNo1 >= 0 Then strSql &= " And IsNull(M1.acmNo1,0)=@parAcmNo1"
            Dim colFind As New List(Of SqlParameter)
            ' Sorting is accepted only as one listed column or alias, a single space, and ASC or
            ' DESC, ignoring case. For example, "acmMoney desc" is used, while "acmMoney" alone or
            ' two columns fall back to the default order.
            Dim bolOrder As Boolean = Text.RegularExpressions.Regex.IsMatch(parOrderTxt & "", "^(" & strActCols.Replace(",", "|") & "|acmNo1|acm1Money|acm1Memo|acmBgtDepName|acpPaidMoney) (ASC|DESC)$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' The search conditions come first, then parWhereTxt as given, all inside X. The
            ' default order puts the highest act number first, then the higher sub-act.
            strSql &= FindWhere(parAcmYear, parFindTxt, colFind) & " " & parWhereTxt & ") X Order By " & IIf(bolOrder, parOrderTxt, "acmNo Desc, acmNo1 Desc")
            ' Every parameter is sent even when its condition was not added, followed by the
            ' search parameters. Adding 1911 to the ROC year gives the western year.
            Return SqlFun.GetTable(strSql, Nothing, Nothing, Nothing, New SqlParameter() {SqlFun.Par("@parAcmYear", parAcmYear, SqlDbType.SmallInt), SqlFun.Par("@parKidNum", parKidNum & "", SqlDbType.NVarChar),
                SqlFun.Par("@parAcmNo", parAcmNo, SqlDbType.Int), SqlFun.Par("@parAcmWordNum", parAcmWordNum & "", SqlDbType.NVarChar),
                SqlFun.Par("@parSDate", New Date(parAcmYear + 1911, intSMonth, 1), SqlDbType.DateTime), SqlFun.Par("@parEDate", New Date(parAcmYear + 1911, intEMonth, 1).AddMonths(1), SqlDbType.DateTime),
                SqlFun.Par("@parWorkDepNo", parWorkDepNo & "", SqlDbType.NVarChar), SqlFun.Par("@parBgtDepNo", parBgtDepNo & "", SqlDbType.NVarChar), SqlFun.Par("@parAcmNo1", parAcmNo1, SqlDbType.SmallInt)}.Concat(colFind).ToArray())
        End Function

        ' The search dialog's filled fields, handed on by FrmSearchPay.aspx as name=value&..., as conditions over the act M,
        ' its sub-act M1 and the act's visa lines V; each value goes into colFind as a parameter.
        Private Shared Function FindWhere(ByVal parAcmYear As Integer, ByVal parFindTxt As String, ByVal colFind As List(Of SqlParameter)) As String
            ' ParseQueryString URL-decodes the pairs; Nothing or "" gives an empty collection and
            ' no conditions.
            Dim colVal As Specialized.NameValueCollection = HttpUtility.ParseQueryString(parFindTxt & "")
            Dim strAct As String = "", strVisa As String = ""
            For Each strKey As String In colVal.AllKeys
                ' aryPart is only read for DDLPlan and DDLOul.
                Dim strVal As String = colVal(strKey) & "", aryPart() As String = strVal.Split(":"c)
                ' Blank fields add no condition.
                If strVal = "" Then Continue For
                Select Case strKey
                    Case "DDLBgtDep" : strAct &= " And M.acmBgtDepNo=" & FindPar(colFind, strKey, strVal, SqlDbType.NVarChar)
                    Case "DDLWorkDep" : strAct &= " And M.acmWorkDepNo=" & FindPar(colFind, strKey, strVal, SqlDbType.NVarChar)
                    Case "DDLWorkUnit" : strAct &= " And M.acmBizNo=" & FindPar(colFind, strKey, strVal, SqlDbType.NVarChar)
                    Case "DDLMonth"
                        ' The value is a month number of the ROC year. For example, "4" in year
                        ' 112 selects 2023-04-01 up to, but not including, 2023-05-01.
                        Dim dtmMonth As New Date(parAcmYear + 1911, CInt(Val(strVal)), 1)
                        strAct &= " And M.acmMarkDate>=" & FindPar(colFind, "SDate", dtmMonth, SqlDbType.DateTime) & " And M.acmMarkDate<" & FindPar(colFind, "EDate", dtmMonth.AddMonths(1), SqlDbType.DateTime)
                    ' The text is wrapped in % on both sides, so the column only has to contain
                    ' it; % or _ typed by the user act as wildcards.
                    Case "TBStaff" : strAct &= " And M.acmWorkUserNo Like " & FindPar(colFind, strKey, "%" & strVal & "%", SqlDbType.NVarChar)
                    Case "TBMemo" : strAct &= " And M.acmMemo Like " & FindPar(colFind, strKey, "%" & strVal & "%", SqlDbType.NVarChar)
                    ' Val reads the leading number, so "1200元" filters on 1200 and text with no
                    ' leading number filters on 0.
                    Case "TBMoney" : strAct &= " And M.acmMoney=" & FindPar(colFind, strKey, Val(strVal), SqlDbType.Decimal)
                    Case "TBAcmWordNum" : strAct &= " And M.acmWordNum Like " & FindPar(colFind, strKey, "%" & strVal & "%", SqlDbType.NVarChar)
                    ' A NULL flag is compared as '0'.
                    Case "DDLFinalKind" : strAct &= " And IsNull(M.acmFinalFlag,'0')=" & FindPar(colFind, strKey, strVal, SqlDbType.NVarChar)
                    Case "DDLLevelKind" : strAct &= " And IsNull(M.acmProdLevelKind,'0')=" & FindPar(colFind, strKey, strVal, SqlDbType.NVarChar)
                    ' True when the act has a payment of that kind for the same sub-act.
                    Case "DDLPayKind" : strAct &= " And Exists (Select * From actPay P Where P.acmYear=M.acmYear And P.acmNo=M.acmNo And P.acmNo1=IsNull(M1.acmNo1,0) And P.acpPayKind=" & FindPar(colFind, strKey, strVal, SqlDbType.NVarChar) & ")"
                    Case "DDLAccKind" : strVisa &= " And V.acvAccKind=" & FindPar(colFind, strKey, strVal, SqlDbType.NVarChar)
                    Case "DDLBgtSource" : strVisa &= " And V.acvBgtSource=" & FindPar(colFind, strKey, strVal, SqlDbType.NVarChar)
                    Case "DDLPlan", "DDLOul"    ' version:plan code, version:outlay code
                        ' The version comes from the first part and the code from the last. For
                        ' example, "2:A01" gives version 2 and code "A01", while "5" alone gives
                        ' version 5 and code "5". The names DDLPlanVer and DDLPlan keep the two
                        ' parameters apart.
                        strVisa &= " And V.codCodeVer=" & FindPar(colFind, strKey & "Ver", CInt(Val(aryPart(0))), SqlDbType.SmallInt) &
                            " And V." & IIf(strKey = "DDLPlan", "acvPlanCode", "acvOutlayCode") & "=" & FindPar(colFind, strKey, aryPart(UBound(aryPart)), SqlDbType.NVarChar)
                    Case "TBAcvMemo" : strVisa &= " And V.acvMemo Like " & FindPar(colFind, strKey, "%" & strVal & "%", SqlDbType.NVarChar)
                    Case "TBacvMoney" : strVisa &= " And V.acvMoney=" & FindPar(colFind, strKey, Val(strVal), SqlDbType.Decimal)
                End Select
            Next
            ' All visa conditions share one Exists, so a single visa line of the act and sub-act
            ' has to meet all of them together.
            If strVisa <> "" Then strAct &= " And Exists (Select * From actVisa V Where V.acmYear=M.acmYear And V.acmNo=M.acmNo And V.acmNo1=IsNull(M1.acmNo1,0)" & strVisa & ")"
            Return strAct
        End Function

        ' Adds objValue to colFind as parameter @find<strName> and gives back that name.
        Private Shared Function FindPar(ByVal colFind As List(Of SqlParameter), ByVal strName As String, ByVal objValue As Object, ByVal objType As SqlDbType) As String
            ' The name is "@find" plus the field name, so it is unique only while each field name
            ' is used once per search.
            colFind.Add(SqlFun.Par("@find" & strName, objValue, objType))
            Return "@find" & strName
        End Function

        ' On its own connection: the payment is ready ("1") when accounting-passed and no stage row of it is pending.
        Public Shared Sub UpdatePayReadyFlag(ByVal strStageTable As String, ByVal strPayTable As String, ByVal intAcmYear As Integer, ByVal strAcmNo As String, ByVal intAcmNo1 As Integer, Optional ByVal p6 As Object = Nothing, Optional ByVal intAcpPayYear As Integer = 0, Optional ByVal intAcpPayNo As Integer = 0)
            ' The table names are put into the SQL as given. A payment is set to '1' only when it
            ' is accounting-passed and has no stage row with apsFlag '0'; every other payment
            ' matched by the key gets '0'.
            SqlFun.Exec("Update " & strPayTable & " Set acpReadyFlag=Case When IsNull(acpPassFlag,'0')='1' And Not Exists (Select * From " & strStageTable & " S Where S.acmYear=" & strPayTable & ".acmYear And S.acmNo=" & strPayTable & ".acmNo" &
                " And S.acpPayYear=" & strPayTable & ".acpPayYear And S.acpPayNo=" & strPayTable & ".acpPayNo And S.apsFlag='0') Then '1' Else '0' End" & SqlFun.strPayWhere,
                Nothing, Nothing, Nothing, SqlFun.PayPars(intAcmYear, strAcmNo, intAcpPayYear, intAcpPayNo))
        End Sub
    End Class

    ''' <summary>
    ''' Stage checks and the opening of a transaction.
    ''' </summary>
    Public Class BaseFun
        ' "OK", or a message when a stage after parStage has already handled the act.
        Public Shared Function ChkStageData(ByVal intAcmYear As Integer, ByVal objAcmNo As Object, ByVal intStage As Integer) As String
            ' Counts rows from any of the act's payments whose stage number is above intStage and
            ' which are already handled (apsFlag '1').
            If SqlFun.GetNum("Select Count(*) From actPayStage Where acmYear=@parAcmYear And acmNo=@parAcmNo And apsStage>@parStage And apsFlag='1'", Nothing, Nothing, Nothing,
                SqlFun.PayPars(intAcmYear, objAcmNo, 0, 0, SqlFun.Par("@parStage", intStage, SqlDbType.SmallInt))) > 0 Then Return "此動支已有後續關卡處理，請確認。"
            Return "OK"
        End Function

        ' Given none: opens a connection, a transaction and a command bound to both, hands them back and answers True.
        Public Shared Function ChecMSDbCon(ByRef objCm As SqlCommand, ByRef objTrans As SqlTransaction, ByRef objCn As SqlConnection) As Boolean
            ' If any of the three is already given, nothing is opened and the caller's objects
            ' stay as they are.
            If objCm IsNot Nothing OrElse objTrans IsNot Nothing OrElse objCn IsNot Nothing Then Return False
            objCn = ToolsFun.MsDbFun.NewConn()
            ' The connection must be open before BeginTransaction.
            objCn.Open()
            objTrans = objCn.BeginTransaction()
            ' The command is bound to both the connection and the transaction; commands on a
            ' connection with an open transaction must carry it. On True the caller owns all three
            ' and has to commit or roll back and close them.
            objCm = New SqlCommand("", objCn, objTrans)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Deletion and flag updates of payments.
    ''' </summary>
    Public Class BasePayMDL
        ' The payment and its visa lines, procurement items/record, stage rows and attachment ticks.
        Public Shared Sub DeleteActPayData(ByVal intAcmYear As Integer, ByVal strAcmNo As String, ByVal intAcpPayYear As Integer, ByVal intAcpPayNo As Integer, ByVal strUserName As String, ByVal objCm As SqlCommand, ByVal objTrans As SqlTransaction, ByVal objCn As SqlConnection)
            ' The rows carrying the payment's key go first and the payment row actPay last.
            For Each strTable As String In New String() {"actVisa", "actPayDtlProd", "actPayProd", "actPayStage", "actPayAttItem", "actPay"}
                ' Every table is filtered by the same payment key.
                SqlFun.Exec("Delete From " & strTable & SqlFun.strPayWhere, objCm, objCn, objTrans, SqlFun.PayPars(intAcmYear, strAcmNo, intAcpPayYear, intAcpPayNo))
            Next
        End Sub

        Public Shared Sub UpdateMyFinalFlag(ByVal intAcmYear As Integer, ByVal strAcmWordNum As String, ByVal strPassFlag As String, ByVal strPassDate As String, Optional ByVal p5 As Object = Nothing, Optional ByVal strStage As String = "",
                Optional ByVal objCm As SqlCommand = Nothing, Optional ByVal objCn As SqlConnection = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
            ' Matches by word number, so every actMain row of that year with this word number gets
            ' the same flag and date.
            SqlFun.Exec("Update actMain Set acmFinalFlag=@parFlag, acmFinalDate=@parDate Where acmYear=@parAcmYear And acmWordNum=@parAcmWordNum", objCm, objCn, objTrans,
                SqlFun.Par("@parFlag", strPassFlag & "", SqlDbType.NVarChar), SqlFun.Par("@parDate", SqlFun.DateVal(strPassDate), SqlDbType.DateTime),
                SqlFun.Par("@parAcmYear", intAcmYear, SqlDbType.SmallInt), SqlFun.Par("@parAcmWordNum", strAcmWordNum & "", SqlDbType.NVarChar))
        End Sub

        ' Sets ("1") or clears one payment's accounting pass; dblPassMoney -1 leaves the money as it is.
        Public Shared Sub UpdateAccPassFlag(ByVal strTable As String, ByVal intAcmYear As Integer, ByVal objAcmNo As Object, ByVal intAcpPayYear As Integer, ByVal intAcpPayNo As Integer, ByVal strPassFlag As String, ByVal strPassDate As String,
                ByVal dblPassMoney As Double, ByVal intPayBat As Integer, ByVal strPassMemo As String, ByVal strUserName As String, ByVal intAcmNo1 As Integer, Optional ByVal p13 As Object = Nothing,
                Optional ByVal objCn As SqlConnection = Nothing, Optional ByVal objCm As SqlCommand = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
            ' This default clears all accounting-pass fields and is used for any flag other than
            ' "1".
            Dim strSql As String = "Update " & strTable & " Set acpPassFlag='0', acpPassDate=Null, acpPassMoney=Null, acpPayBat=Null, acpPassMemo=Null, acpPassUser=Null"
            If strPassFlag = "1" Then
                strSql = "Update " & strTable & " Set acpPassFlag='1', acpPassDate=@parDate, acpPayBat=@parBat, acpPassMemo=@parMemo, acpPassUser=@parUser"
                ' For example, dblPassMoney −1 leaves acpPassMoney out of the SET, so the stored
                ' money stays; on clearing, the money is set to Null anyway.
                If dblPassMoney <> -1 Then strSql &= ", acpPassMoney=@parMoney"
            End If
            SqlFun.Exec(strSql & SqlFun.strPayWhere, objCm, objCn, objTrans, SqlFun.PayPars(intAcmYear, objAcmNo, intAcpPayYear, intAcpPayNo,
                SqlFun.Par("@parDate", SqlFun.DateVal(strPassDate), SqlDbType.DateTime), SqlFun.Par("@parBat", intPayBat, SqlDbType.SmallInt), SqlFun.Par("@parMemo", strPassMemo & "", SqlDbType.NVarChar),
                SqlFun.Par("@parUser", strUserName & "", SqlDbType.NVarChar), SqlFun.Par("@parMoney", dblPassMoney, SqlDbType.Decimal)))
        End Sub

        ' Sets ("1") or clears the unit pass; -1 = key not given (all payments of the act, or of all sub-acts).
        Public Shared Sub UpdateAcpUnitPassFlag(ByVal strTable As String, ByVal intAcmYear As Integer, ByVal objAcmNo As Object, ByVal strFlag As String, ByVal strPassDate As String, ByVal strUserName As String,
                Optional ByVal p7 As Integer = -1, Optional ByVal intAcmNo1 As Integer = -1, Optional ByVal p9 As Integer = -1, Optional ByVal intAcpPayYear As Integer = -1, Optional ByVal intAcpPayNo As Integer = -1,
                Optional ByVal p12 As Integer = -1, Optional ByVal strPayBat As String = "", Optional ByVal objCn As SqlConnection = Nothing, Optional ByVal objCm As SqlCommand = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
            ' The same clear/set pattern as UpdateAccPassFlag, for the unit-pass columns.
            Dim strSql As String = "Update " & strTable & " Set acpUnitPassFlag='0', acpUnitPassDate=Null, acpUnitPassUser=Null"
            If strFlag = "1" Then strSql = "Update " & strTable & " Set acpUnitPassFlag='1', acpUnitPassDate=@parDate, acpUnitPassUser=@parUser"
            strSql &= " Where acmYear=@parAcmYear And acmNo=@parAcmNo"
            ' Each key other than −1 narrows the scope. For example, sub-act 2 with both payment
            ' keys −1 updates every payment of sub-act 2.
            If intAcmNo1 <> -1 Then strSql &= " And IsNull(acmNo1,0)=@parAcmNo1"
            If intAcpPayYear <> -1 Then strSql &= " And acpPayYear=@parAcpPayYear"
            If intAcpPayNo <> -1 Then strSql &= " And acpPayNo=@parAcpPayNo"
            ' All values are passed every time; the statement uses only those whose condition was
            ' added.
            SqlFun.Exec(strSql, objCm, objCn, objTrans, SqlFun.PayPars(intAcmYear, objAcmNo, intAcpPayYear, intAcpPayNo,
                SqlFun.Par("@parDate", SqlFun.DateVal(strPassDate), SqlDbType.DateTime), SqlFun.Par("@parUser", strUserName & "", SqlDbType.NVarChar), SqlFun.Par("@parAcmNo1", intAcmNo1, SqlDbType.SmallInt)))
        End Sub
    End Class

    ''' <summary>
    ''' Handing passed payments to accVisaIntake and removing them again.
    ''' </summary>
    Public Class PayVisaToAccData
        ' After an accounting pass: the payment's visa lines go once into the accounting system's intake with an exchange number.
        Public Shared Sub ChkAccExchNo(ByVal intAcmYear As Integer, ByVal objAcmNo As Object, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing,
                Optional ByVal p7 As Object = Nothing, Optional ByVal intAcpPayYear As Integer = 0, Optional ByVal intAcpPayNo As Integer = 0, Optional ByVal p10 As Object = Nothing, Optional ByVal p11 As Object = Nothing,
                Optional ByVal strFlag As String = "", Optional ByVal p13 As Object = Nothing, Optional ByVal objCm As SqlCommand = Nothing, Optional ByVal objCn As SqlConnection = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
            ' These visa columns are copied unchanged; aviExchNo is added to them.
            Const strCols As String = "acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acvNo, acvBgtDepNo, acvAccKind, acvBgtSource, codCodeVer, acvPlanCode, acvOutlayCode, acvMoney, acvMemo"
            ' If any intake row already exists for this year, act, payment year and number,
            ' nothing is inserted, so a repeated call adds no duplicates and later visa changes
            ' are not copied. The exchange number is year-act-payment; for example, 112, "0045"
            ' and payment 3 give "112-45-3", since Val drops the leading zeros.
            SqlFun.Exec("Insert Into accVisaIntake (" & strCols & ", aviExchNo) Select " & strCols & ", @parExchNo From actVisa" & SqlFun.strPayWhere &
                " And Not Exists (Select * From accVisaIntake I Where I.acmYear=@parAcmYear And I.acmNo=@parAcmNo And I.acpPayYear=@parAcpPayYear And I.acpPayNo=@parAcpPayNo)", objCm, objCn, objTrans,
                SqlFun.PayPars(intAcmYear, objAcmNo, intAcpPayYear, intAcpPayNo, SqlFun.Par("@parExchNo", intAcmYear & "-" & Val(objAcmNo & "") & "-" & intAcpPayNo, SqlDbType.NVarChar)))
        End Sub

        Public Shared Sub DeleteAccVisaData(ByVal intAcmYear As Integer, ByVal strAcmNo As String, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal intAcpPayYear As Integer = 0, Optional ByVal strAcpPayNo As String = "",
                Optional ByVal p7 As Object = Nothing, Optional ByVal objCm As SqlCommand = Nothing, Optional ByVal objCn As SqlConnection = Nothing, Optional ByVal objTrans As SqlTransaction = Nothing)
            ' Removes the payment's intake rows, after which ChkAccExchNo can insert them anew.
            SqlFun.Exec("Delete From accVisaIntake" & SqlFun.strPayWhere, objCm, objCn, objTrans, SqlFun.PayPars(intAcmYear, strAcmNo, intAcpPayYear, strAcpPayNo))
        End Sub
    End Class
End Namespace
