' Business helpers shared by the suite's pages: dates, lock date, report window, text files.
Namespace DB.Base.BIZ
    Public Class BaseBiz
        ' Western date text in (with or without a time part), ROC "yyy/MM/dd" out; "" for text that is no date.
        Public Shared Function WDateToCDate(ByVal strDate As String) As String
            Dim dtmDate As Date
            If Not Date.TryParse(strDate & "", dtmDate) Then Return ""
            Return (dtmDate.Year - 1911).ToString("000") & "/" & dtmDate.ToString("MM/dd", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
