Namespace GlobalFunctions

    Public Class MyDateTime

        ' "DateOnly" gives the date as the reports show it, "DateAndTime" adds hours and minutes; a DBNull gives "".
        Public Function FormatDateTime(ByVal DateValue As Object, ByVal FormatType As String) As String
            If IsDBNull(DateValue) Then Return ""
            If FormatType = "DateAndTime" Then Return Format(DateValue, "dd MMMM yyyy HH:mm")
            Return Format(DateValue, "dd MMMM yyyy")
        End Function

    End Class

    Public Class FormatText

        ' Receipt number: header, two-digit year and month, "/", the id in five digits, e.g. TA2603/00042.
        Public Function GetReceiptHeader(ByVal Header As String, ByVal ReceiptYear As Integer, ByVal ReceiptMonth As Integer, ByVal ReceiptID As Integer) As String
            Return Header & Format(ReceiptYear Mod 100, "00") & Format(ReceiptMonth, "00") & "/" & Format(ReceiptID, "00000")
        End Function

    End Class

End Namespace
