' The jobs of ReportModule against the database that db/start.sh sets up. Each test first deletes and then
' inserts its own rows (its own shop, transaction and staff ids), so it passes on a fresh and on a reused database.
Public Class ReportModuleTests
    Implements IDisposable

    Private ReadOnly objCnn As New OdbcConnection(ReportsConnection.ConnectionString())
    Private ReadOnly Report As New pRoMiSeReports.pRoMiSeReports.ReportModule

    Public Sub New()
        objCnn.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objCnn.Dispose()
    End Sub

    Private Sub Exec(ByVal strSql As String, ByVal ParamArray values() As Object)
        Using objCmd As New OdbcCommand(strSql, objCnn)
            For Each value As Object In values
                objCmd.Parameters.AddWithValue("p" & objCmd.Parameters.Count, If(value, DBNull.Value))
            Next
            objCmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddStaff(ByVal StaffID As Integer, ByVal FirstName As String)
        Exec("replace into Staffs (StaffID, StaffCode, StaffFirstName, StaffLastName) values (?,?,?,?)", StaffID, "S" & StaffID, FirstName, "Lee")
    End Sub

    Private Sub AddShop(ByVal ShopID As Integer)
        Exec("replace into ProductLevel (ProductLevelID, ProductLevelCode, ProductLevelName) values (?,?,?)", ShopID, "P" & ShopID, "Shop " & ShopID)
    End Sub

    Private Sub AddSession(ByVal ShopID As Integer, ByVal StaffID As Integer, ByVal StartTime As Date, ByVal EndTime As Object)
        Exec("insert into StaffWorkingSession (ProductLevelID, StaffID, SessionDate, StartTime, EndTime) values (?,?,?,?,?)", ShopID, StaffID, StartTime.Date, StartTime, EndTime)
    End Sub

    <Fact>
    Public Sub HistoryOfOrdersListsMovesAndDeletesUnderADateHeadingPerDay()
        Exec("delete from OrderTransaction where ShopID=71")
        For Each table As String In {"HistoryOfMoveTable", "HistoryOfMoveOrderDetail", "HistoryOfChangeDetailSubmitOrder"}
            Exec("delete from " & table & " where ComputerID=71")
        Next
        Exec("insert into OrderTransaction (TransactionID, ComputerID, ShopID, TableID, TransactionStatusID, DocType, ReceiptYear, ReceiptMonth, ReceiptID, SaleDate) values (7101,71,71,7101,2,8,2026,3,5,?)", #3/1/2026#)
        Exec("insert into OrderTransaction (TransactionID, ComputerID, ShopID, TableID, SaleDate) values (7102,71,71,7102,?)", #3/1/2026#)
        Exec("replace into DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader) values (8,0,0,1,'TA')")
        Exec("replace into TableNo (TableID, TableName) values (7101,'T1'), (7102,'T2')")
        Exec("replace into Products (ProductID, ProductName) values (7101,'Tea')")
        AddStaff(71, "Ann")
        Exec("replace into FrontFunctionDescription (FrontFunctionID, FrontFunctionCode, Description, Description_TH, DisplayInReport) values (1,'DEL','Delete order','-',1), (10,'MO','Move order','-',1), (11,'MT','Move table','-',1)")
        Exec("insert into HistoryOfChangeDetailSubmitOrder (TransactionID, ComputerID, TableID, ProductID, ProductName, OrderAmount, StaffID, ChangeDateTime, FrontFunctionID) values (7101,71,7101,7101,'Tea',2,71,?,1)", #3/1/2026 10:00:00 AM#)
        Exec("insert into HistoryOfMoveTable (TransactionID, ComputerID, TableID, ToTransactionID, ToComputerID, ToTableID, MoveStaffID, MoveDateTime, FrontFunctionID) values (7101,71,7101,7102,71,7102,71,?,11)", #3/1/2026 12:00:00 PM#)
        Exec("insert into HistoryOfMoveOrderDetail (TransactionID, ComputerID, TableID, ProductID, OrderAmount, ToTransactionID, ToComputerID, ToTableID, MoveAmount, MoveStaffID, MoveDateTime, FrontFunctionID) values (7102,71,7102,7101,3,7101,71,7101,1,71,?,10)", #3/2/2026 9:00:00 AM#)

        Dim raw As DataTable = Report.CreateHistoryOfOrderReport(objCnn, 71, "'2026-03-01'", "'2026-03-02'", 0, 71, True, True, True, 1)
        Dim result As DataTable = Report.CreateHistoryOrderReportDataTable(raw, 71)

        Dim functions As New List(Of String)
        For Each row As DataRow In result.Rows
            functions.Add(row("FrontFunctionID").ToString)
        Next
        Assert.Equal({"-1", "1", "11", "-1", "10"}, functions)
        Assert.Equal("01 March 2026", result.Rows(0)("ProductName").ToString)
        Assert.Equal("02 March 2026", result.Rows(3)("ProductName").ToString)
        Assert.Equal("Tea", result.Rows(1)("ProductName").ToString)
        Assert.Equal("2", result.Rows(1)("OriginalAmount").ToString)
        Assert.Equal("T1", result.Rows(2)("FromTableName").ToString)
        Assert.Equal("T2", result.Rows(2)("ToTableName").ToString)
        Assert.Equal("12:00", result.Rows(2)("MoveDateTime").ToString)
        Assert.Equal("S71  Ann Lee", result.Rows(2)("MoveStaff").ToString)
        Assert.Equal("(7102/71)", result.Rows(4)("MoveFromReference").ToString)
        Assert.Contains(">#TA/5</a>", result.Rows(4)("MoveToReference").ToString)
        Assert.Equal("1", result.Rows(4)("MoveAmount").ToString)

        raw = Report.CreateHistoryOfOrderReport(objCnn, 71, "'2026-03-01'", "'2026-03-02'", 0, 71, False, True, True, 1)
        result = Report.CreateHistoryOrderReportDataTable(raw, 71)
        Assert.Equal(4, result.Rows.Count)
        Assert.DoesNotContain(result.Select(), Function(row) row("FrontFunctionID").ToString = "11")
    End Sub

    <Fact>
    Public Sub ClockInOutReportGivesThaiHeadingsAndADashForAnOpenSession()
        Exec("delete from StaffWorkingSession where ProductLevelID=72")
        AddShop(72)
        AddStaff(72, "Bee")
        AddSession(72, 72, #3/1/2026 8:00:00 AM#, #3/1/2026 5:00:00 PM#)
        AddSession(72, 72, #3/2/2026 8:30:00 AM#, Nothing)

        Dim result As New DataSet
        Report.ClockInOutReport(result, "'2026-03-01'", "'2026-03-03'", 72, 0, "", 2, objCnn)

        Assert.Equal("รหัสสาขา", result.Tables("ColumnData").Rows(0)("Col1").ToString)
        Assert.Equal("เวลาออกงาน", result.Tables("ColumnData").Rows(0)("Col7").ToString)
        Dim output As DataTable = result.Tables("DataOutput")
        Assert.Equal(2, output.Rows.Count)
        Assert.Equal("P72", output.Rows(0)("Col1").ToString)
        Assert.Equal("Bee Lee", output.Rows(0)("Col4").ToString)
        Assert.Equal("01 March 2026", output.Rows(0)("Col5").ToString)
        Assert.Equal("08:00:00", output.Rows(0)("Col6").ToString)
        Assert.Equal("17:00:00", output.Rows(0)("Col7").ToString)
        Assert.Equal("-", output.Rows(1)("Col7").ToString)
    End Sub

    <Fact>
    Public Sub ClockInOutExportKeepsToTheShopAndTheDates()
        Exec("delete from StaffWorkingSession where ProductLevelID IN (73,74)")
        AddShop(73)
        AddShop(74)
        AddStaff(73, "Cat")
        AddSession(73, 73, #3/1/2026 8:00:00 AM#, #3/1/2026 4:00:00 PM#)
        AddSession(73, 73, #3/2/2026 9:00:00 AM#, #3/2/2026 3:00:00 PM#)
        AddSession(73, 73, #3/10/2026 9:00:00 AM#, Nothing)
        AddSession(74, 73, #3/1/2026 8:00:00 AM#, Nothing)

        Dim result As DataTable = Nothing
        Report.ClockInOutExport(result, "'2026-03-01'", "'2026-03-05'", 73, 0, "", objCnn)

        Dim sessions As New List(Of String)
        For Each row As DataRow In result.Rows
            sessions.Add(row("ProductLevelID").ToString & " " & Format(row("ClockInTime"), "yyyy-MM-dd HH:mm"))
        Next
        sessions.Sort()
        Assert.Equal({"73 2026-03-01 08:00", "73 2026-03-02 09:00"}, sessions)
    End Sub

End Class
