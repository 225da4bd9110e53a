' Prints the sales-by-table report of a shop: SHOP_ID START_DATE END_DATE, dates as yyyy-MM-dd, end date excluded.
Module Program

    Sub Main(args As String())
        ' Exits with code 2 on a wrong argument count, before any connection is opened.
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: dotnet run --project example -- SHOP_ID START_DATE END_DATE")
            Environment.Exit(2)
        End If

        Using objCnn As New OdbcConnection(ReportsConnection.ConnectionString())
            objCnn.Open()
            Dim Report As New pRoMiSeReports.pRoMiSeReports.ReportModule
            ' CDate parses each date argument, which is then rewritten as a quoted SQL literal,
            ' e.g. 2026-03-01 becomes '2026-03-01'. Table id -1 asks for every table, as the tests
            ' show by contrast with a single table id.
            Dim bills As DataTable = Report.SearchReportByTable("", "'" & CDate(args(1)).ToString("yyyy-MM-dd") & "'", "'" & CDate(args(2)).ToString("yyyy-MM-dd") & "'", CInt(args(0)), -1, 1, objCnn)
            For Each row As DataRow In Report.CreateSearchTableReportDataTable(bills, 1, objCnn).Rows
                ' ReceiptNumber holds an HTML link, e.g. ending in >TA2603/00001</a>; removing
                ' every tag leaves only TA2603/00001 for the console.
                Dim receipt As String = System.Text.RegularExpressions.Regex.Replace(row("ReceiptNumber").ToString, "<[^>]*>", "")
                Console.WriteLine(String.Join(" | ", row("TableName"), row("OrderNoList"), receipt, row("TotalSale"), row("SaleDate"),
                                              "opened " & row("OpenTime").ToString & " by " & row("OpenBy").ToString,
                                              "paid " & row("PaidTime").ToString & " by " & row("PaidBy").ToString))
            Next
        End Using
    End Sub

End Module
