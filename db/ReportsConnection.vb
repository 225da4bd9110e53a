' The ODBC connection string of the report database that db/start.sh sets up; the tests and the example share it.
' Set REPORTS_ODBC to point them at another server.
Public Module ReportsConnection

    Public Function ConnectionString() As String
        Dim value As String = Environment.GetEnvironmentVariable("REPORTS_ODBC")
        If String.IsNullOrEmpty(value) Then
            value = "Driver={MariaDB Unicode};Server=localhost;Port=3306;Database=reports;Uid=reports;Pwd=reports;"
        End If
        Return value
    End Function

End Module
