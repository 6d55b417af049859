' Business helpers shared by the suite's pages: dates, lock date, report window, text files.
Namespace DB.Base.BIZ
    Public Class BaseBiz
        ' Western date text in (with or without a time part), ROC "yyy/MM/dd" out; "" for text that is no date.
        Public Shared Function WDateToCDate(ByVal strDate As String) As String
            Dim dtmDate As Date
            If Not Date.TryParse(strDate & "", dtmDate) Then Return ""
            Return (dtmDate.Year - 1911).ToString("000") & "/" & dtmDate.ToString("MM/dd", Globalization.CultureInfo.InvariantCulture)
        End Function

        ' Level above 2 ("" or no number = 9) and a mark date (ROC) on or before the lock date (western): no edit, no delete.
        Public Shared Sub CheckLockDate(ByVal strUserLevel As String, ByVal strMarkDate As String, ByVal strLockDate As String, ByVal btnEdit As Button, ByVal btnDelete As Button)
            Dim intLevel As Integer = 9
            If IsNumeric(strUserLevel) Then intLevel = Val(strUserLevel)
            Dim objMarkDate As Object = DB.SqlFun.DateVal(strMarkDate), objLockDate As Object = DB.SqlFun.DateVal(strLockDate)
            If intLevel > 2 AndAlso TypeOf objMarkDate Is Date AndAlso TypeOf objLockDate Is Date AndAlso CDate(objMarkDate) <= CDate(objLockDate) Then
                btnEdit.Enabled = False
                btnDelete.Enabled = False
            End If
        End Sub

        ' A script that opens strUrl in a new window.
        Public Shared Function OpenRptInWindows(ByVal strUrl As String) As String
            Return "<script type=""text/javascript"">window.open('" & (strUrl & "").Replace("\", "\\").Replace("'", "\'") & "', '_blank');</script>"
        End Function

        Public Shared Function ReadFromTextFile(ByVal strPath As String) As String
            Return IO.File.ReadAllText(strPath, Text.Encoding.UTF8)
        End Function
    End Class
End Namespace
