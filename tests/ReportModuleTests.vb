' The jobs of ReportModule against the database that db/start.sh sets up. Each test first deletes and then
' inserts its own rows (its own shop, transaction and staff ids), so it passes on a fresh and on a reused database.
Public Class ReportModuleTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test opens and disposes its own
    ''' connection.
    ''' </summary>
    Private ReadOnly objCnn As New OdbcConnection(ReportsConnection.ConnectionString())
    Private ReadOnly Report As New pRoMiSeReports.pRoMiSeReports.ReportModule

    Public Sub New()
        objCnn.Open()
    End Sub

    ''' <summary>
    ''' Runs after each test and closes the connection opened in the constructor.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        objCnn.Dispose()
    End Sub

    ''' <summary>
    ''' Parameters are named p0, p1 and so on from the current count; only their order matters to
    ''' the ? placeholders. A Nothing value is stored as SQL NULL, e.g. a missing OrderBookNo or
    ''' EndTime.
    ''' </summary>
    Private Sub Exec(ByVal strSql As String, ByVal ParamArray values() As Object)
        Using objCmd As New OdbcCommand(strSql, objCnn)
            For Each value As Object In values
                objCmd.Parameters.AddWithValue("p" & objCmd.Parameters.Count, If(value, DBNull.Value))
            Next
            objCmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub AddStaff(ByVal StaffID As Integer, ByVal FirstName As String)
        ' replace into lets reruns overwrite the staff row. The code is "S" plus the id and the
        ' last name is always Lee, which is why tests expect "Dee Lee" and "S71  Ann Lee".
        Exec("replace into Staffs (StaffID, StaffCode, StaffFirstName, StaffLastName) values (?,?,?,?)", StaffID, "S" & StaffID, FirstName, "Lee")
    End Sub

    Private Sub AddShop(ByVal ShopID As Integer)
        ' The shop code is "P" plus the id, e.g. P72, which the clock-in report shows in Col1.
        Exec("replace into ProductLevel (ProductLevelID, ProductLevelCode, ProductLevelName) values (?,?,?)", ShopID, "P" & ShopID, "Shop " & ShopID)
    End Sub

    Private Sub ClearShop(ByVal ShopID As Integer)
        ' Deletes by ComputerID because AddBill and AddItem use the shop id as the computer id.
        For Each table As String In {"OrderTransaction", "OrderDetail", "OrderDiscountDetail", "OrderBookRecord"}
            Exec("delete from " & table & " where ComputerID=?", ShopID)
        Next
        ' Restores shop 1's headers TA and CB, because tests set the header of type 35 to NULL and
        ' later expectations depend on CB.
        Exec("replace into DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader) values (8,1,0,1,'TA'), (35,1,0,1,'CB')")
    End Sub

    ' A bill of shop ShopID on 1 March 2026, made on computer ShopID, paid (status 2) or not.
    Private Sub AddBill(ByVal TransactionID As Integer, ByVal ShopID As Integer, ByVal TableID As Integer, ByVal DocType As Integer, ByVal ReceiptID As Integer, ByVal StatusID As Integer)
        ' Receipt year 2026 and month 3 are fixed, so receipt numbers read xx2603/.... ShopID also
        ' fills ComputerID, CloseComputerID and both staff ids, so AddStaff(ShopID) names the
        ' opener and the payer. Open time is 11:00 and paid time is 13:15.
        Exec("insert into OrderTransaction (TransactionID, ComputerID, ShopID, TableID, TransactionStatusID, DocType, ReceiptYear, ReceiptMonth, ReceiptID, SaleDate, CloseComputerID, OpenStaffID, PaidStaffID, OpenTime, PaidTime) values (?,?,?,?,?,?,2026,3,?,?,?,?,?,?,?)",
             TransactionID, ShopID, ShopID, TableID, StatusID, DocType, ReceiptID, #3/1/2026#, ShopID, ShopID, ShopID, #3/1/2026 11:00:00 AM#, #3/1/2026 1:15:00 PM#)
    End Sub

    Private Sub AddItem(ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal OrderDetailID As Integer, ByVal ProductID As Integer, ByVal Amount As Decimal, ByVal SalePrice As Decimal, ByVal OrderBookNo As String, ByVal OrderNumber As Integer)
        ' One item spans three tables joined on TransactionID, ComputerID and OrderDetailID.
        ' Submit time 12:30 becomes the expected PrintTime, and OtherFoodName Special is the name
        ' expected for ProductID 0.
        Exec("insert into OrderDetail (TransactionID, ComputerID, OrderDetailID, ProductID, OtherFoodName, Amount, SubmitOrderDateTime, OrderStaffID) values (?,?,?,?,'Special',?,?,?)",
             TransactionID, ComputerID, OrderDetailID, ProductID, Amount, #3/1/2026 12:30:00 PM#, ComputerID)
        Exec("insert into OrderDiscountDetail (TransactionID, ComputerID, OrderDetailID, SalePrice) values (?,?,?,?)", TransactionID, ComputerID, OrderDetailID, SalePrice)
        Exec("insert into OrderBookRecord (TransactionID, ComputerID, OrderDetailID, OrderBookNo, OrderNumber) values (?,?,?,?,?)", TransactionID, ComputerID, OrderDetailID, OrderBookNo, OrderNumber)
    End Sub

    ''' <summary>
    ''' Cell values as strings in row order, so Assert.Equal can compare them with an array.
    ''' </summary>
    Private Function Column(ByVal dtTable As DataTable, ByVal ColumnName As String) As List(Of String)
        Dim values As New List(Of String)
        For Each row As DataRow In dtTable.Rows
            values.Add(row(ColumnName).ToString)
        Next
        Return values
    End Function

    Private Sub AddSession(ByVal ShopID As Integer, ByVal StaffID As Integer, ByVal StartTime As Date, ByVal EndTime As Object)
        ' SessionDate is the date part of StartTime; a Nothing EndTime stores NULL, an open
        ' session.
        Exec("insert into StaffWorkingSession (ProductLevelID, StaffID, SessionDate, StartTime, EndTime) values (?,?,?,?,?)", ShopID, StaffID, StartTime.Date, StartTime, EndTime)
    End Sub

    <Fact>
    Public Sub OrderNumberSearchListsTheItemsOfPaidBillsWithTheirReceiptNumbers()
        ClearShop(81)
        ' Shop 81's own headers OWN and OWN35 are expected only while FrontSystemType is 1; with
        ' 0, shop 1's TA and CB appear.
        Exec("replace into DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader) values (8,81,0,1,'OWN'), (35,81,0,1,'OWN35')")
        Exec("replace into TableNo (TableID, TableName) values (8101,'T81')")
        Exec("replace into Products (ProductID, ProductName) values (8101,'Tea')")
        AddStaff(81, "Dee")
        ' Bill 8101 is paid (status 2) with two items in book B7, order 12.
        AddBill(8101, 81, 8101, 8, 42, 2)
        AddItem(8101, 81, 1, 8101, 2, 1234.5D, "B7", 12)
        AddItem(8101, 81, 2, 0, 1, 80, "B7", 12)
        ' Bill 8102 has type 35 and receipt 7, and its item is in book B8.
        AddBill(8102, 81, 8101, 35, 7, 2)
        AddItem(8102, 81, 1, 8101, 1, 40, "B8", 12)
        ' Bill 8103 has status 1, so its B7 item is expected to be left out.
        AddBill(8103, 81, 8101, 8, 0, 1)
        AddItem(8103, 81, 1, 8101, 1, 40, "B7", 12)
        Exec("update Property set FrontSystemType=0 where PropertyID=1")

        ' Book B7 is expected to give two rows, both items of 8101, and not the unpaid bill's
        ' item.
        Dim raw As DataTable = Report.SearchOrderNumberReport("", "'2026-03-01'", "'2026-03-02'", 81, "B7", "", 1, objCnn)
        Dim result As DataTable = Report.CreateSearchOrderNumberReportDataTable(raw, 1, objCnn)
        Assert.Equal(2, result.Rows.Count)
        Dim tea As DataRow = result.Select("ProductName='Tea'")(0)
        Assert.Equal("Special", result.Select("ProductName<>'Tea'")(0)("ProductName").ToString)
        Assert.Equal("B7/12", tea("OrderNumber").ToString)
        Assert.Equal("T81", tea("TableName").ToString)
        ' The sale price 1234.5 appears as 1,234.50 and is not multiplied by the quantity 2.
        Assert.Equal("1,234.50", tea("ProductPrice").ToString)
        Assert.Equal("2", tea("ProductQty").ToString)
        Assert.Equal("01 March 2026", tea("SaleDate").ToString)
        Assert.Equal("01 March 2026 12:30", tea("PrintTime").ToString)
        Assert.Equal("Dee Lee", tea("PrintBy").ToString)
        ' The link carries TransactionID=8101, and its text has the shape GetReceiptHeader gives:
        ' TA, 26, 03, "/", 00042.
        Assert.Contains("TransactionID=8101'", tea("ReceiptNumber").ToString)
        Assert.EndsWith(">TA2603/00042</a>", tea("ReceiptNumber").ToString)

        ' A book number of one space matches nothing.
        Assert.Equal(0, Report.SearchOrderNumberReport("", "'2026-03-01'", "'2026-03-02'", 81, " ", "", 1, objCnn).Rows.Count)

        ' An empty book with order 12 is expected to give all three paid items across B7 and B8.
        ' Row 2 is 8102's item, receipt CB2603/00007.
        raw = Report.SearchOrderNumberReport("", "'2026-03-01'", "'2026-03-02'", 81, "", "12", 1, objCnn)
        Assert.Equal(3, raw.Rows.Count)
        Assert.EndsWith(">CB2603/00007</a>", Report.CreateSearchOrderNumberReportDataTable(raw, 1, objCnn).Rows(2)("ReceiptNumber").ToString)
        ' FrontSystemType is set to 1 only around one call and reset at once, so the rest of this
        ' test and other tests see 0.
        Exec("update Property set FrontSystemType=1 where PropertyID=1")
        result = Report.CreateSearchOrderNumberReportDataTable(raw, 1, objCnn)
        Exec("update Property set FrontSystemType=0 where PropertyID=1")
        Assert.EndsWith(">OWN2603/00042</a>", result.Rows(0)("ReceiptNumber").ToString)
        Assert.EndsWith(">OWN352603/00007</a>", result.Rows(2)("ReceiptNumber").ToString)

        ' A combine-bill document type with no header gives a receipt number without one.
        Exec("update DocumentType set DocumentTypeHeader=NULL where DocumentTypeID=35 AND ShopID=1")
        ' With a NULL header, the receipt number starts directly with 2603.
        Assert.EndsWith(">2603/00007</a>", Report.CreateSearchOrderNumberReportDataTable(raw, 1, objCnn).Rows(2)("ReceiptNumber").ToString)
    End Sub

    <Fact>
    Public Sub SalesByTableGivesOneRowPerPaidBillWithItsOrderNumbers()
        ClearShop(82)
        Exec("replace into TableNo (TableID, TableName) values (8201,'T1'), (8202,'T2')")
        AddStaff(82, "Eve")
        AddBill(8201, 82, 8201, 8, 1, 2)
        ' Bill 8201 gets three items: book B7 order 3, no book with order 5, and a zero-price item
        ' with order 0.
        AddItem(8201, 82, 1, 0, 1, 100, "B7", 3)
        AddItem(8201, 82, 2, 0, 1, 50.5D, Nothing, 5)
        AddItem(8201, 82, 3, 0, 1, 0, Nothing, 0)
        AddBill(8202, 82, 8202, 8, 2, 2)
        AddItem(8202, 82, 1, 0, 1, 20, Nothing, 0)
        ' Unpaid bill 8203 is expected to be absent from the results.
        AddBill(8203, 82, 8201, 8, 0, 1)
        AddItem(8203, 82, 1, 0, 1, 20, "B7", 4)
        Exec("update Property set FrontSystemType=0 where PropertyID=1")

        Dim raw As DataTable = Report.SearchReportByTable("", "'2026-03-01'", "'2026-03-02'", 82, -1, 1, objCnn)
        Dim result As DataTable = Report.CreateSearchTableReportDataTable(raw, 1, objCnn)
        Assert.Equal({"8201", "8202"}, Column(result, "TransactionID"))
        ' 100 + 50.5 + 0 gives 150.50; bill 8202's single item gives 20.00.
        Assert.Equal({"150.50", "20.00"}, Column(result, "TotalSale"))
        ' The item without a book shows as "/5". An order 0 adds nothing, so bill 8202 gets "".
        Assert.Equal({"/5, B7/3", ""}, Column(result, "OrderNoList"))
        Dim bill As DataRow = result.Rows(0)
        Assert.Equal("T1", bill("TableName").ToString)
        ' The times from AddBill are shown in MyDateTime's DateAndTime form.
        Assert.Equal("01 March 2026 11:00", bill("OpenTime").ToString)
        Assert.Equal("01 March 2026 13:15", bill("PaidTime").ToString)
        Assert.Equal("Eve Lee", bill("PaidBy").ToString)
        Assert.EndsWith(">TA2603/00001</a>", bill("ReceiptNumber").ToString)

        ' Table id 8202 is expected to narrow the result to that table's bill.
        raw = Report.SearchReportByTable("", "'2026-03-01'", "'2026-03-02'", 82, 8202, 1, objCnn)
        Assert.Equal({"8202"}, Column(Report.CreateSearchTableReportDataTable(raw, 1, objCnn), "TransactionID"))

        ' Blanking type 35's header leaves this type 8 receipt at TA2603/00002. The header stays
        ' NULL until the next ClearShop.
        Exec("update DocumentType set DocumentTypeHeader=NULL where DocumentTypeID=35 AND ShopID=1")
        Assert.EndsWith(">TA2603/00002</a>", Report.CreateSearchTableReportDataTable(raw, 1, objCnn).Rows(0)("ReceiptNumber").ToString)
    End Sub

    <Fact>
    Public Sub DocumentsByGroupFillsTheTableWithNetAndStandardCostPrices()
        Exec("delete from Document where ShopID=84")
        Exec("delete from DocDetail where ShopID=84")
        Exec("delete from DocumentTypeGroupValue where DocumentTypeGroupID=84")
        ' Types 1 and 10 take stock in and type 2 takes it out. Group 84 holds types 1 and 2 only.
        Exec("replace into DocumentType (DocumentTypeID, ShopID, LangID, DocumentTypeName, MovementInStock) values (1,84,1,'Receive',1), (2,84,1,'Transfer out',-1), (10,84,1,'Direct',1)")
        Exec("insert into DocumentTypeGroupValue (DocumentTypeGroupID, DocumentTypeID) values (84,1), (84,2)")
        Exec("replace into MaterialGroup (MaterialGroupID, MaterialGroupName) values (8401,'Meat'), (8402,'Veg')")
        Exec("replace into MaterialDept (MaterialDeptID, MaterialGroupID) values (8401,8401), (8402,8402)")
        Exec("replace into Materials (MaterialID, MaterialDeptID) values (8401,8401), (8402,8402)")
        AddShop(84)
        ' Each array is id, type and status; all are dated 5 March. Document 8403 has status 1, so
        ' its 1000 is expected to stay out of the standard cost.
        For Each doc As Object() In {New Object() {8401, 1, 2}, New Object() {8402, 2, 2}, New Object() {8403, 1, 1}, New Object() {8404, 10, 2}}
            Exec("insert into Document (DocumentID, ShopID, DocumentTypeID, DocumentDate, DocumentStatus, ProductLevelID) values (?,84,?,?,?,84)", doc(0), doc(1), #3/5/2026#, doc(2))
        Next
        ' Each array is document, material, small-unit amount and net price.
        For Each line As Object() In {New Object() {8401, 8401, 10, 100}, New Object() {8401, 8402, 4, 20}, New Object() {8402, 8401, 2, 24}, New Object() {8403, 8401, 5, 1000}, New Object() {8404, 8402, 1, 7}}
            Exec("insert into DocDetail (DocumentID, ShopID, ProductID, UnitSmallAmount, ProductNetPrice) values (?,84,?,?,?)", line(0), line(1), line(2), line(3))
        Next

        ' Refills DocGroupReport84 for the group and reads it back sorted, as "id type group net
        ' std" strings.
        Dim Fill = Function(GroupID As Integer) As List(Of String)
                       Report.DocumentByGroupReport("DocGroupReport84", 84, GroupID, "'2026-03-01'", "'2026-04-01'", 3, 2026, 1, "", objCnn)
                       Dim filled As DataTable = New POSMySQL.POSControl.CDBUtil().List("select * from DocGroupReport84 order by DocumentID, MaterialGroupID", objCnn)
                       Dim rows As New List(Of String)
                       For Each row As DataRow In filled.Rows
                           rows.Add(row("DocumentID") & " " & row("DocumentTypeName") & " " & row("MaterialGroupName") & " " & Format(row("TotalNetPrice"), "0.00") & " " & Format(row("TotalDocPrice"), "0.00"))
                       Next
                       Return rows
                   End Function

        ' Standard cost per unit over March's stock-in documents: meat 100/10, veg (20+7)/(4+1).
        Assert.Equal({"8401 Receive Meat 100.00 100.00", "8401 Receive Veg 20.00 21.60", "8402 Transfer out Meat -24.00 -20.00"}, Fill(84))
        ' Group 0 is expected to give only the Direct document: 1 unit at the 5.40 veg cost
        ' against a net 7.00. Transfer-out rows carry negative signs, e.g. -2 × 10 = -20.00.
        Assert.Equal({"8404 Direct Veg 7.00 5.40"}, Fill(0))
    End Sub

    <Fact>
    Public Sub HistoryOfOrdersListsMovesAndDeletesUnderADateHeadingPerDay()
        Exec("delete from OrderTransaction where ShopID=71")
        For Each table As String In {"HistoryOfMoveTable", "HistoryOfMoveOrderDetail", "HistoryOfChangeDetailSubmitOrder"}
            Exec("delete from " & table & " where ComputerID=71")
        Next
        ' Bill 7101 is paid with receipt 5 and type 8; bill 7102 is still open.
        Exec("insert into OrderTransaction (TransactionID, ComputerID, ShopID, TableID, TransactionStatusID, DocType, ReceiptYear, ReceiptMonth, ReceiptID, SaleDate) values (7101,71,71,7101,2,8,2026,3,5,?)", #3/1/2026#)
        Exec("insert into OrderTransaction (TransactionID, ComputerID, ShopID, TableID, SaleDate) values (7102,71,71,7102,?)", #3/1/2026#)
        ' Shop 0's type 8 header TA gives the expected reference #TA/5.
        Exec("replace into DocumentType (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader) values (8,0,0,1,'TA')")
        Exec("replace into TableNo (TableID, TableName) values (7101,'T1'), (7102,'T2')")
        Exec("replace into Products (ProductID, ProductName) values (7101,'Tea')")
        AddStaff(71, "Ann")
        ' Function ids: 1 delete, 10 move order, 11 move table.
        Exec("replace into FrontFunctionDescription (FrontFunctionID, FrontFunctionCode, Description, Description_TH, DisplayInReport) values (1,'DEL','Delete order','-',1), (10,'MO','Move order','-',1), (11,'MT','Move table','-',1)")
        Exec("insert into HistoryOfChangeDetailSubmitOrder (TransactionID, ComputerID, TableID, ProductID, ProductName, OrderAmount, StaffID, ChangeDateTime, FrontFunctionID) values (7101,71,7101,7101,'Tea',2,71,?,1)", #3/1/2026 10:00:00 AM#)
        Exec("insert into HistoryOfMoveTable (TransactionID, ComputerID, TableID, ToTransactionID, ToComputerID, ToTableID, MoveStaffID, MoveDateTime, FrontFunctionID) values (7101,71,7101,7102,71,7102,71,?,11)", #3/1/2026 12:00:00 PM#)
        ' On 2 March at 9:00, one of three items moves from 7102 to 7101.
        Exec("insert into HistoryOfMoveOrderDetail (TransactionID, ComputerID, TableID, ProductID, OrderAmount, ToTransactionID, ToComputerID, ToTableID, MoveAmount, MoveStaffID, MoveDateTime, FrontFunctionID) values (7102,71,7102,7101,3,7101,71,7101,1,71,?,10)", #3/2/2026 9:00:00 AM#)
        ' An order moved from a table into a bill with no table.
        Exec("insert into HistoryOfMoveOrderDetail (TransactionID, ComputerID, TableID, ProductID, OrderAmount, ToTransactionID, ToComputerID, ToTableID, MoveAmount, MoveStaffID, MoveDateTime, FrontFunctionID) values (7101,71,7101,7101,2,7103,71,0,1,71,?,10)", #3/2/2026 10:00:00 AM#)

        Dim raw As DataTable = Report.CreateHistoryOfOrderReport(objCnn, 71, "'2026-03-01'", "'2026-03-02'", 0, 71, True, True, True, 1)
        Dim result As DataTable = Report.CreateHistoryOrderReportDataTable(raw, 71)

        ' A -1 row heads each day and carries the date in ProductName. The expected order is
        ' delete, then move table on 1 March, and two moves on 2 March.
        Assert.Equal({"-1", "1", "11", "-1", "10", "10"}, Column(result, "FrontFunctionID"))
        Assert.Equal("01 March 2026", result.Rows(0)("ProductName").ToString)
        Assert.Equal("02 March 2026", result.Rows(3)("ProductName").ToString)
        Assert.Equal("Tea", result.Rows(1)("ProductName").ToString)
        Assert.Equal("2", result.Rows(1)("OriginalAmount").ToString)
        Assert.Equal("T1", result.Rows(2)("FromTableName").ToString)
        Assert.Equal("T2", result.Rows(2)("ToTableName").ToString)
        Assert.Equal("12:00", result.Rows(2)("MoveDateTime").ToString)
        Assert.Equal("S71  Ann Lee", result.Rows(2)("MoveStaff").ToString)
        ' The move's source is shown as TransactionID/ComputerID. Its target is a link to paid
        ' bill 7101 with text #TA/5.
        Assert.Equal("(7102/71)", result.Rows(4)("MoveFromReference").ToString)
        Assert.Contains(">#TA/5</a>", result.Rows(4)("MoveToReference").ToString)
        Assert.Equal("1", result.Rows(4)("MoveAmount").ToString)

        ' With the first of the three flags False, the move-table row (11) is expected gone,
        ' leaving 5 rows.
        raw = Report.CreateHistoryOfOrderReport(objCnn, 71, "'2026-03-01'", "'2026-03-02'", 0, 71, False, True, True, 1)
        result = Report.CreateHistoryOrderReportDataTable(raw, 71)
        Assert.Equal(5, result.Rows.Count)
        Assert.DoesNotContain(result.Select(), Function(row) row("FrontFunctionID").ToString = "11")
    End Sub

    <Fact>
    Public Sub ClockInOutReportGivesThaiHeadingsAndADashForAnOpenSession()
        Exec("delete from StaffWorkingSession where ProductLevelID=72")
        AddShop(72)
        AddStaff(72, "Bee")
        AddSession(72, 72, #3/1/2026 8:00:00 AM#, #3/1/2026 5:00:00 PM#)
        ' A session with no end time is expected to show "-" as its clock-out.
        AddSession(72, 72, #3/2/2026 8:30:00 AM#, Nothing)

        Dim result As New DataSet
        ' Fills the dataset with a ColumnData table of headings and a DataOutput table of rows.
        Report.ClockInOutReport(result, "'2026-03-01'", "'2026-03-03'", 72, 0, "", 2, objCnn)

        Assert.Equal("รหัสสาขา", result.Tables("ColumnData").Rows(0)("Col1").ToString)
        Assert.Equal("เวลาออกงาน", result.Tables("ColumnData").Rows(0)("Col7").ToString)
        Dim output As DataTable = result.Tables("DataOutput")
        Assert.Equal(2, output.Rows.Count)
        Assert.Equal("P72", output.Rows(0)("Col1").ToString)
        Assert.Equal("Bee Lee", output.Rows(0)("Col4").ToString)
        Assert.Equal("01 March 2026", output.Rows(0)("Col5").ToString)
        ' Clock times are expected in HH:mm:ss form.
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
        AddSession(73, 73, #3/2/2026 6:00:00 PM#, #3/2/2026 10:00:00 PM#)
        ' 10 March is after the end date, so this session is expected to be left out.
        AddSession(73, 73, #3/10/2026 9:00:00 AM#, Nothing)
        ' This session belongs to shop 74 and is expected to be left out of shop 73's export.
        AddSession(74, 73, #3/1/2026 8:00:00 AM#, Nothing)

        Dim result As DataTable = Nothing
        Report.ClockInOutExport(result, "'2026-03-01'", "'2026-03-05'", 73, 0, "", objCnn)

        Dim sessions As New List(Of String)
        For Each row As DataRow In result.Rows
            sessions.Add(row("ProductLevelID").ToString & " " & Format(row("ClockInTime"), "yyyy-MM-dd HH:mm"))
        Next
        ' Sorted, so the assertion does not depend on the export's row order.
        sessions.Sort()
        Assert.Equal({"73 2026-03-01 08:00", "73 2026-03-02 09:00", "73 2026-03-02 18:00"}, sessions)
    End Sub

End Class
