Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports System
Imports System.Data
Imports System.Data.Odbc

Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports CostingClass

''' <summary>
''' Produces point-of-sale reports from data reached over an ODBC connection: order-number and table
''' sales searches, an order-move and deletion history, stock documents totalled by material group,
''' and staff clock-in/out sessions. Most reports pair a query method with a formatting method. The
''' query method splices filter arguments into SQL text and returns raw rows through the CDBUtil
''' helpers. The formatting method turns those rows into a display DataTable of strings, where
''' receipt cells are HTML anchors that open BillDetails.aspx in a popup. CreateHistoryOfOrderReport
''' and DocumentByGroupReport stage their data in real database tables whose names carry a
''' caller-supplied suffix or name, so two calls that share that suffix or name overwrite each
''' other's work tables.
''' </summary>
Public Class ReportModule

    ''' <summary>
    ''' Helper for the SELECT and command calls of every method except CreateHistoryOfOrderReport,
    ''' which goes through DBUtil.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim getReport As New POSMySQL.POSControl.GenReports
    ''' <summary>
    ''' Formats SaleDate, SubmitOrderDateTime, OpenTime and PaidTime in the two search formatters,
    ''' using the "DateOnly" and "DateAndTime" modes.
    ''' </summary>
    Dim DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime
    ''' <summary>
    ''' Source of the GetDocType lookups that give the fallback receipt headers for document types 8
    ''' and 35.
    ''' </summary>
    Dim getInfo As New POSMySQL.POSControl.CCategory
    ''' <summary>
    ''' Builds the receipt number text from a header, year, month and receipt ID through
    ''' GetReceiptHeader.
    ''' </summary>
    Dim FormatDocNumber As New POSMySQL.GlobalFunctions.FormatText
    ''' <summary>
    ''' Reads preference row 1, whose FrontSystemType decides where the formatters take receipt
    ''' headers from.
    ''' </summary>
    Dim getProp As New POSMySQL.POSControl.CPreferences
    Dim DBUtil As New POSMySQL.POSControl.CDBUtil

    ''' <summary>
    ''' Its MaterialStdCost fills the "_Std" cost table that DocumentByGroupReport joins for
    ''' standard material prices.
    ''' </summary>
    Dim CostInfo As New CostingClass.pRoMiSeCosting.CostClass

    ''' <summary>
    ''' Returns one row per sold order line of a paid transaction (TransactionStatusID 2, ReceiptID
    ''' above 0) whose order-book record matches the given order number, book number, or both.
    ''' StartDate and EndDate are inserted into the SQL with no quoting, so the caller must pass
    ''' them already written as SQL date literals or expressions. The rows are meant for
    ''' CreateSearchOrderNumberReportDataTable, which reads the column names selected here.
    ''' </summary>
    Public Function SearchOrderNumberReport(ByVal SessionParam As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer _
                                    , ByVal OrderBookNo As String, ByVal OrderNumber As String, ByVal LangID As Integer, ByVal objCnn As OdbcConnection) As DataTable

        Dim str As String = ""
        Dim shps, shps1 As String
        Dim i As Integer
        Dim CastZero As String
        Dim Result As DataTable

        Dim strSql, UseShopID As String

        Dim [Property] As New POSMySQL.POSControl.CPreferences
        Dim TempDt As DataTable

        ' Rows(0) assumes PropertyInfo returns at least one row; an empty result throws before any
        ' query runs.
        TempDt = [Property].PropertyInfo(1, objCnn)

        ' With ImportDataToCopyTable set to 1, ShopID is left-padded with zeros to four
        ' characters, so 7 becomes "0007". A ShopID of four or more digits gets no padding,
        ' because the loop runs zero times.
        If TempDt.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            For i = 1 To 4 - Len(ShopID.ToString)
                CastZero = CastZero & "0"
            Next
            UseShopID = CastZero & ShopID.ToString
        Else
            UseShopID = ""
        End If

        ' A ShopID of zero or below adds no shop condition, so every shop is searched.
        If ShopID > 0 Then
            str = str & " AND a.ShopID IN (" & ShopID.ToString & ")"
            shps = shps & " AND ShopID IN (" & ShopID.ToString & ")"
            shps1 = shps1 & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' The date filter needs both bounds; if either is empty, no date condition is added. The
        ' range is half-open: the start is inclusive and the end is exclusive.
        If StartDate <> "" And EndDate <> "" Then
            str = str & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        ' Backslashes are doubled and single quotes doubled before the value is put between
        ' quotes, so a'b\c is sent as 'a''b\\c'.
        If Trim(OrderNumber) <> "" Then
            str = str & " AND ob.OrderNumber='" & Replace(Replace(OrderNumber, "\", "\\"), "'", "''") & "'"
        End If

        If Trim(OrderBookNo) <> "" Then
            str = str & " AND ob.OrderBookNo='" & Replace(Replace(OrderBookNo, "\", "\\"), "'", "''") & "'"
        End If

        ' Without an order number or a book number, "0=1" makes the query return no rows instead
        ' of every order line in the range.
        If Trim(OrderNumber) = "" And Trim(OrderBookNo) = "" Then
            str = str & " AND 0=1"
        End If

        ' Transactions, details and discount details are inner-joined on TransactionID, ComputerID
        ' and OrderDetailID. Table, document type, staff, product and order-book data are
        ' left-joined, so a missing lookup leaves NULLs instead of dropping the line. Because the
        ' ob conditions from str sit in the WHERE clause, only lines with a matching
        ' OrderBookRecord survive them. ProductSetType -1 and -3 are excluded. ProductName falls
        ' back to OtherFoodName when ProductID is 0. OrderNo is "book/number", with "-" for a NULL
        ' book, so book NULL and number 15 give "-/15".
        strSql = "select a.TableID,a.TransactionID,a.ComputerID,b.OrderDetailID,a.ShopID,a.TransactionStatusID" _
                 & ",a.ReceiptID,a.ReceiptMonth" _
                 & ",a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,a.SaleDate,tb.TableName,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS PrintBy" _
                 & ",c.SalePrice,b.SubmitOrderDateTime,b.OrderStaffID,ob.*,b.ProductID,b.Amount,IF(b.ProductID=0,b.OtherFoodName,p.ProductName) AS ProductName,CONCAT(IF(ob.OrderBookNo is NULL,'-',ob.OrderBookNo),'/',ob.OrderNumber) AS OrderNo from (OrderTransaction a, OrderDetail b, OrderDiscountDetail c) left outer join TableNo tb ON a.TableID=tb.TableID" _
                 & " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) AND dt.LangID=" & LangID.ToString _
                 & " left outer join Staffs s1 ON b.OrderStaffID=s1.StaffID left outer join Products p ON b.ProductID=p.ProductID left outer join OrderBookRecord ob ON b.OrderDetailID=ob.OrderDetailID AND b.TransactionID=ob.TransactionID AND b.ComputerID=ob.ComputerID where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND a.TransactionStatusID=2 " & str & " Order By a.SaleDate,a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        Result = objDB.List(strSql, objCnn)

        Return Result

    End Function

    ''' <summary>
    ''' Converts the rows of SearchOrderNumberReport into one display row each, in the same order,
    ''' with text columns ready for a grid. The input must carry every column read below, including
    ''' DocType, DocumentTypeHeader, ReceiptID/Month/Year, ShopID and OrderNo. Quantities are
    ''' formatted with no decimals and prices with two, so a SalePrice of 1234.5 becomes "1,234.50".
    ''' </summary>
    Public Function CreateSearchOrderNumberReportDataTable(ByVal dtTable As DataTable, ByVal LangID As Integer, ByVal objCnn As Odbc.OdbcConnection) As DataTable
        Dim header As String

        Dim dtData As New DataTable
        Dim drow As DataRow
        dtData.Columns.Clear()

        dtData.Columns.Add("TransactionID", System.Type.GetType("System.Int32"))
        dtData.Columns.Add("ComputerID", System.Type.GetType("System.Int32"))
        dtData.Columns.Add("OrderDetailID", System.Type.GetType("System.Int32"))
        dtData.Columns.Add("TableName", System.Type.GetType("System.String"))
        dtData.Columns.Add("OrderNumber", System.Type.GetType("System.String"))
        dtData.Columns.Add("ReceiptNumber", System.Type.GetType("System.String"))
        dtData.Columns.Add("ProductPrice", System.Type.GetType("System.String"))
        dtData.Columns.Add("SaleDate", System.Type.GetType("System.String"))
        dtData.Columns.Add("PrintTime", System.Type.GetType("System.String"))
        dtData.Columns.Add("PrintBy", System.Type.GetType("System.String"))
        dtData.Columns.Add("ProductName", System.Type.GetType("System.String"))
        dtData.Columns.Add("ProductQty", System.Type.GetType("System.String"))

        Dim i As Integer

        Dim TempDt As DataTable
        ' Read once before the loop; each row's header choice uses only FrontSystemType from this
        ' row.
        TempDt = getProp.PropertyInfo(1, objCnn)

        Dim TakeAwayComHeader As String
        Dim TakeAway As DataTable
        ' The header for document type 8 is looked up once, not per row, and becomes the fallback
        ' header for rows that do not carry their own.
        TakeAway = getInfo.GetDocType(1, 0, 8, LangID, objCnn)
        If TakeAway.Rows.Count > 0 Then
            If Not IsDBNull(TakeAway.Rows(0).Item("DocumentTypeHeader")) Then
                TakeAwayComHeader = TakeAway.Rows(0).Item("DocumentTypeHeader")
            End If
        End If

        Dim ReceiptNumber As String
        Dim ComBill As DataTable
        ' The header for document type 35 is looked up once as well, and stays "" when no row or a
        ' NULL header comes back.
        ComBill = getInfo.GetDocType(1, 0, 35, LangID, objCnn)
        Dim ComBillComHeader As String = ""
        If ComBill.Rows.Count > 0 Then
            If Not IsDBNull(ComBill.Rows(0).Item("DocumentTypeHeader")) Then
                ComBillComHeader = ComBill.Rows(0).Item("DocumentTypeHeader")
            End If
        End If

        For i = 0 To dtTable.Rows.Count - 1
            drow = dtData.NewRow

            drow.Item("TransactionID") = dtTable.Rows(i).Item("TransactionID")
            drow.Item("ComputerID") = dtTable.Rows(i).Item("ComputerID")
            drow.Item("OrderDetailID") = dtTable.Rows(i).Item("OrderDetailID")
            drow.Item("TableName") = dtTable.Rows(i).Item("TableName")

            drow.Item("SaleDate") = DateTimeUtil.FormatDateTime(dtTable.Rows(i).Item("SaleDate"), "DateOnly")
            drow.Item("PrintTime") = DateTimeUtil.FormatDateTime(dtTable.Rows(i).Item("SubmitOrderDateTime"), "DateAndTime")
            drow.Item("PrintBy") = dtTable.Rows(i).Item("PrintBy")
            drow.Item("ProductName") = dtTable.Rows(i).Item("ProductName")
            drow.Item("ProductQty") = Format(dtTable.Rows(i).Item("Amount"), "##,##0")
            drow.Item("ProductPrice") = Format(dtTable.Rows(i).Item("SalePrice"), "##,##0.00")

            ' Header rule: DocType 37 always takes the row's joined DocumentTypeHeader. Any other
            ' type also takes it when FrontSystemType is 1. Otherwise DocType 35 takes the type-35
            ' header and every other type takes the type-8 header. For example, FrontSystemType 0
            ' and DocType 10 give the type-8 header. A NULL joined header leaves "".
            header = ""

            If dtTable.Rows(i).Item("DocType") = 37 Then
                If Not IsDBNull(dtTable.Rows(i).Item("DocumentTypeHeader")) Then
                    header = dtTable.Rows(i).Item("DocumentTypeHeader")
                End If
            Else
                If TempDt.Rows(0).Item("FrontSystemType") = 1 Then
                    If Not IsDBNull(dtTable.Rows(i).Item("DocumentTypeHeader")) Then
                        header = dtTable.Rows(i).Item("DocumentTypeHeader")
                    End If
                Else
                    If dtTable.Rows(i).Item("DocType") = 35 Then ' CombineBill
                        header = ComBillComHeader
                    Else
                        header = TakeAwayComHeader
                    End If
                End If
            End If

            ' A NULL in any of the three receipt parts shows "-" instead of calling
            ' GetReceiptHeader with missing values.
            If IsDBNull(dtTable.Rows(i).Item("ReceiptID")) Or IsDBNull(dtTable.Rows(i).Item("ReceiptMonth")) Or IsDBNull(dtTable.Rows(i).Item("ReceiptYear")) Then
                ReceiptNumber = "-"
            Else
                ReceiptNumber = FormatDocNumber.GetReceiptHeader(header, dtTable.Rows(i).Item("ReceiptYear"), dtTable.Rows(i).Item("ReceiptMonth"), dtTable.Rows(i).Item("ReceiptID"))
            End If

            ' The cell holds an HTML anchor whose JavaScript opens BillDetails.aspx in a 750x600
            ' popup for this ComputerID, ShopID and TransactionID, so whatever displays the table
            ' must render this column as HTML, not as plain text.
            drow.Item("ReceiptNumber") = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(i).Item("ComputerID").ToString & "&ShopID=" & dtTable.Rows(i).Item("ShopID").ToString & "&TransactionID=" & dtTable.Rows(i).Item("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & ReceiptNumber & "</a>"

            ' Copied as built by the query's CONCAT, including the "-" placeholder for a missing
            ' book number.
            drow.Item("OrderNumber") = dtTable.Rows(i).Item("OrderNo")

            dtData.Rows.Add(drow)

        Next

        Return dtData

    End Function

    ''' <summary>
    ''' Returns one row per paid transaction, with SalePrice summed over its order lines, for the
    ''' table-based search. A TableID of 0 or above filters on that table, so 0 is a real filter
    ''' value; only a negative TableID searches all tables. Dates are raw SQL literals with a
    ''' half-open range, as in SearchOrderNumberReport.
    ''' </summary>
    Public Function SearchReportByTable(ByVal SessionParam As String, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer _
                                        , ByVal TableID As Integer, ByVal LangID As Integer, ByVal objCnn As OdbcConnection) As DataTable

        Dim str As String = ""
        Dim shps, shps1 As String
        Dim i As Integer
        Dim CastZero As String
        Dim Result As DataTable

        Dim strSql, UseShopID As String

        Dim [Property] As New POSMySQL.POSControl.CPreferences
        Dim TempDt As DataTable

        ' Rows(0) assumes PropertyInfo returns at least one row.
        TempDt = [Property].PropertyInfo(1, objCnn)

        ' Zero-pads ShopID to four characters when ImportDataToCopyTable is 1, so 42 becomes
        ' "0042".
        If TempDt.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            For i = 1 To 4 - Len(ShopID.ToString)
                CastZero = CastZero & "0"
            Next
            UseShopID = CastZero & ShopID.ToString
        Else
            UseShopID = ""
        End If

        ' A ShopID of zero or below leaves the shop unrestricted.
        If ShopID > 0 Then
            str = str & " AND a.ShopID IN (" & ShopID.ToString & ")"
            shps = shps & " AND ShopID IN (" & ShopID.ToString & ")"
            shps1 = shps1 & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' Both bounds are required; the end date is exclusive.
        If StartDate <> "" And EndDate <> "" Then
            str = str & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        ' Negative TableIDs skip this condition; 0 and above are matched exactly.
        If TableID >= 0 Then
            str = str & " AND a.TableID=" & TableID.ToString
        End If

        ' The same three-table inner join as the order-number search, minus the order-book and
        ' product joins. The GROUP BY collapses each transaction's detail rows into one and sums
        ' c.SalePrice. OpenBy and PaidBy come from two separate Staffs joins on OpenStaffID and
        ' PaidStaffID. The ordering puts TableID first so each table's transactions appear
        ' together.
        strSql = "select a.TableID,a.TransactionID,a.ComputerID,a.ShopID,a.TransactionStatusID" _
                 & ",a.ReceiptID,a.ReceiptMonth" _
                 & ",a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,a.SaleDate,tb.TableName,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS OpenBy,CONCAT(s2.StaffFirstName,' ',s2.StaffLastName) AS PaidBy,OpenTime,PaidTime" _
                 & ", SUM(c.SalePrice) AS SalePrice from (OrderTransaction a, OrderDetail b, OrderDiscountDetail c) left outer join TableNo tb ON a.TableID=tb.TableID" _
                 & " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) AND dt.LangID=" & LangID.ToString _
                 & " left outer join Staffs s1 ON a.OpenStaffID=s1.StaffID left outer join Staffs s2 ON a.PaidStaffID=s2.StaffID where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND a.TransactionStatusID=2 " & str _
                 & " GROUP BY a.TableID,a.TransactionID,a.ComputerID,a.ShopID,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,a.SaleDate,tb.TableName,s1.StaffFirstName,s1.StaffLastName,s2.StaffFirstName,s2.StaffLastName,OpenTime,PaidTime Order By a.TableID,a.SaleDate,a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        Result = objDB.List(strSql, objCnn)

        Return Result

    End Function

    ''' <summary>
    ''' Converts SearchReportByTable rows into display rows and adds, for each transaction, a
    ''' comma-separated list of its order numbers read from OrderBookRecord. The receipt header and
    ''' link rules match CreateSearchOrderNumberReportDataTable. It issues one extra query per input
    ''' row.
    ''' </summary>
    Public Function CreateSearchTableReportDataTable(ByVal dtTable As DataTable, ByVal LangID As Integer, ByVal objCnn As Odbc.OdbcConnection) As DataTable
        Dim header, OrderList As String
        Dim OrderData As DataTable

        Dim dtData As New DataTable
        Dim drow As DataRow
        dtData.Columns.Clear()

        dtData.Columns.Add("TransactionID", System.Type.GetType("System.Int32"))
        dtData.Columns.Add("ComputerID", System.Type.GetType("System.Int32"))
        dtData.Columns.Add("TableName", System.Type.GetType("System.String"))
        dtData.Columns.Add("OrderNoList", System.Type.GetType("System.String"))
        dtData.Columns.Add("ReceiptNumber", System.Type.GetType("System.String"))
        dtData.Columns.Add("TotalSale", System.Type.GetType("System.String"))
        dtData.Columns.Add("SaleDate", System.Type.GetType("System.String"))
        dtData.Columns.Add("OpenTime", System.Type.GetType("System.String"))
        dtData.Columns.Add("OpenBy", System.Type.GetType("System.String"))
        dtData.Columns.Add("PaidTime", System.Type.GetType("System.String"))
        dtData.Columns.Add("PaidBy", System.Type.GetType("System.String"))

        Dim i, j As Integer

        Dim TempDt As DataTable
        ' Used only for FrontSystemType in the header rule inside the loop.
        TempDt = getProp.PropertyInfo(1, objCnn)

        Dim TakeAwayComHeader As String
        Dim TakeAway As DataTable
        ' The fallback header for document type 8 is fetched once before the loop.
        TakeAway = getInfo.GetDocType(1, 0, 8, LangID, objCnn)
        If TakeAway.Rows.Count > 0 Then
            If Not IsDBNull(TakeAway.Rows(0).Item("DocumentTypeHeader")) Then
                TakeAwayComHeader = TakeAway.Rows(0).Item("DocumentTypeHeader")
            End If
        End If

        Dim ReceiptNumber As String
        Dim ComBill As DataTable
        ' The header for document type 35 is fetched once; it stays "" when absent or NULL.
        ComBill = getInfo.GetDocType(1, 0, 35, LangID, objCnn)
        Dim ComBillComHeader As String = ""
        If ComBill.Rows.Count > 0 Then
            If Not IsDBNull(ComBill.Rows(0).Item("DocumentTypeHeader")) Then
                ComBillComHeader = ComBill.Rows(0).Item("DocumentTypeHeader")
            End If
        End If

        For i = 0 To dtTable.Rows.Count - 1
            drow = dtData.NewRow

            drow.Item("TransactionID") = dtTable.Rows(i).Item("TransactionID")
            drow.Item("ComputerID") = dtTable.Rows(i).Item("ComputerID")
            drow.Item("TableName") = dtTable.Rows(i).Item("TableName")

            drow.Item("SaleDate") = DateTimeUtil.FormatDateTime(dtTable.Rows(i).Item("SaleDate"), "DateOnly")
            drow.Item("PaidTime") = DateTimeUtil.FormatDateTime(dtTable.Rows(i).Item("PaidTime"), "DateAndTime")
            drow.Item("OpenTime") = DateTimeUtil.FormatDateTime(dtTable.Rows(i).Item("OpenTime"), "DateAndTime")
            drow.Item("OpenBy") = dtTable.Rows(i).Item("OpenBy")
            drow.Item("PaidBy") = dtTable.Rows(i).Item("PaidBy")
            ' The summed SalePrice is shown with two decimals and thousands separators, so 1500
            ' becomes "1,500.00".
            drow.Item("TotalSale") = Format(dtTable.Rows(i).Item("SalePrice"), "##,##0.00")

            header = ""

            If dtTable.Rows(i).Item("DocType") = 37 Then
                If Not IsDBNull(dtTable.Rows(i).Item("DocumentTypeHeader")) Then
                    header = dtTable.Rows(i).Item("DocumentTypeHeader")
                End If
            Else
                If TempDt.Rows(0).Item("FrontSystemType") = 1 Then
                    If Not IsDBNull(dtTable.Rows(i).Item("DocumentTypeHeader")) Then
                        header = dtTable.Rows(i).Item("DocumentTypeHeader")
                    End If
                Else
                    If dtTable.Rows(i).Item("DocType") = 35 Then ' CombineBill
                        header = ComBillComHeader
                    Else
                        header = TakeAwayComHeader
                    End If
                End If
            End If

            ' Any NULL receipt part gives "-" instead of a formatted number.
            If IsDBNull(dtTable.Rows(i).Item("ReceiptID")) Or IsDBNull(dtTable.Rows(i).Item("ReceiptMonth")) Or IsDBNull(dtTable.Rows(i).Item("ReceiptYear")) Then
                ReceiptNumber = "-"
            Else
                ReceiptNumber = FormatDocNumber.GetReceiptHeader(header, dtTable.Rows(i).Item("ReceiptYear"), dtTable.Rows(i).Item("ReceiptMonth"), dtTable.Rows(i).Item("ReceiptID"))
            End If

            ' The HTML popup link to BillDetails.aspx is keyed by this row's ComputerID, ShopID
            ' and TransactionID.
            drow.Item("ReceiptNumber") = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(i).Item("ComputerID").ToString & "&ShopID=" & dtTable.Rows(i).Item("ShopID").ToString & "&TransactionID=" & dtTable.Rows(i).Item("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & ReceiptNumber & "</a>"

            ' Distinct "book/number" labels for this transaction, with "-" for a NULL book,
            ' ordered by book and then number.
            OrderData = objDB.List("select distinct(CONCAT(IF(OrderBookNo is NULL,'-',OrderBookNo),'/',OrderNumber)) AS OrderNo from orderbookrecord where transactionid=" & dtTable.Rows(i).Item("TransactionID").ToString & " and computerid=" & dtTable.Rows(i).Item("ComputerID").ToString & " order by OrderBookNo,OrderNumber", objCnn)
            OrderList = ""
            ' Each label first loses "/0" and then every "-". Empty results are skipped and the
            ' rest are joined with ", ". For example, "-/15" becomes "/15", "-/0" becomes "" and
            ' is dropped, and "B/0" becomes "B", giving "/15, B". A number starting with 0 also
            ' loses the slash, so "-/05" becomes "5".
            For j = 0 To OrderData.Rows.Count - 1
                If Trim(Replace(Replace(OrderData.Rows(j).Item("OrderNo"), "/0", ""), "-", "")) <> "" Then
                    If Trim(OrderList) = "" Then
                        OrderList = Replace(Replace(OrderData.Rows(j).Item("OrderNo"), "/0", ""), "-", "")
                    Else
                        OrderList = OrderList & ", " & Replace(Replace(OrderData.Rows(j).Item("OrderNo"), "/0", ""), "-", "")
                    End If
                End If
            Next

            drow.Item("OrderNoList") = OrderList

            dtData.Rows.Add(drow)

        Next

        Return dtData

    End Function

    ''' <summary>
    ''' Collects table moves, order moves and order deletions for one shop and date range, then
    ''' returns them joined to their front-function descriptions and ordered by MoveDateTime, ready
    ''' for CreateHistoryOrderReportDataTable. The work happens in real tables suffixed with
    ''' posComID, built in a fixed order: candidate transactions, the three event tables, the
    ''' transactions those events touch, their receipt details, and finally one unified report
    ''' table. Every event table is created even when its view flag is False, so the later joins
    ''' find it empty instead of missing. All work tables are dropped after the final read.
    ''' </summary>
    Public Function CreateHistoryOfOrderReport(ByVal objCnn As OdbcConnection _
                         , ByVal shopID As Integer _
                         , ByVal startSaleDate As String _
                         , ByVal endSaleDate As String _
                         , ByVal fSystemType As Integer _
                         , ByVal posComID As Integer _
                         , ByVal viewMoveTable As Boolean _
                         , ByVal viewMoveOrder As Boolean _
                         , ByVal viewDeleteOrder As Boolean _
                         , ByVal LangID As Integer _
                         ) As DataTable

        Dim str As String
        Dim dtTemp As DataTable
        Dim defaultDocTypeCon As String
        Dim sqlStr As String
        Dim addStr As String

        ' The bounds are raw SQL literals and each can be omitted on its own. Unlike the other
        ' reports, the end bound here is inclusive (<=).
        If startSaleDate <> "" Then addStr = " AND SaleDate >= " & startSaleDate & " "
        If endSaleDate <> "" Then addStr = addStr & " AND SaleDate <= " & endSaleDate & " "

        ' Dropping before creating clears rows left by an earlier run with the same posComID.
        sqlStr = "Drop Table If Exists SelectTransactionTemp" & posComID & ";"
        DBUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Create Table If Not Exists SelectTransactionTemp" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL); "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Candidates come from both OrderTransaction and OrderTransactionFront, so a pair present
        ' in both is listed twice until MoveTransTemp removes duplicates.
        sqlStr = "Insert INTO SelectTransactionTemp" & posComID & " Select TransactionID, ComputerID From OrderTransaction Where ShopID = " & shopID & addStr
        DBUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Insert INTO SelectTransactionTemp" & posComID & " Select TransactionID, ComputerID From OrderTransactionFront Where ShopID = " & shopID & addStr
        DBUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Drop Table If Exists MoveTableTemp" & posComID & ";"
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Holds the table moves of the candidate transactions, with both table names and the
        ' moving staff copied in.
        sqlStr = "Create Table If Not Exists MoveTableTemp" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL, TableID int NOT NULL, " _
                                                & " TableName varchar(100), ToTransactionID int NOT NULL, ToComputerID int NOT NULL, " _
                                                & " ToTableID int NOT NULL, ToTableName varchar(100), MoveStaffID int NOT NULL, " _
                                                & " MoveStaffCode varchar(20) NULL, MoveStaffFirstName varchar(50), MoveStaffLastName varchar(50), " _
                                                & " MoveDateTime datetime, FrontFunctionID int NOT NULL, HistoryNote text NULL); "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Inner joins to Staffs and to TableNo on both the source and destination tables mean a
        ' move whose staff or either table no longer exists is left out.
        If viewMoveTable = True Then
            sqlStr = "Insert INTO MoveTableTemp" & posComID & " Select hmt.TransactionID, hmt.ComputerID, hmt.TableID, t1.TableName, hmt.ToTransactionID, " _
                    & " hmt.ToComputerID, hmt.ToTableID, t2.TableName, hmt.MoveStaffID, s.StaffCode, " _
                    & " s.StaffFirstName, s.StaffLastName, hmt.MoveDateTime, hmt.FrontFunctionID, hmt.HistoryNote" _
                    & " From SelectTransactionTemp" & posComID & " ot, HistoryOfMoveTable hmt, Staffs s, " _
                    & " TableNo t1, TableNo t2 Where ot.TransactionID = hmt.TransactionID AND ot.ComputerID = hmt.ComputerID AND " _
                    & " s.StaffID = hmt.MoveStaffID AND t1.TableID = hmt.TableID AND t2.TableID = hmt.ToTableID "
            DBUtil.sqlExecute(sqlStr, objCnn)
        End If

        sqlStr = "Drop Table If Exists MoveOrderTemp" & posComID & ";"
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Holds the order-line moves of the candidate transactions, with product name, ordered and
        ' moved amounts, and staff.
        sqlStr = "Create Table If Not Exists MoveOrderTemp" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL, TableID int NOT NULL, " _
                                            & " ProductID int NOT NULL, ProductName varchar(100), OrderAmount decimal(18,4), ToTransactionID int NOT NULL, " _
                                            & " ToComputerID int NOT NULL, ToTableID int NOT NULL, MoveAmount decimal(18,4), MoveStaffID int NOT NULL, " _
                                            & " MoveStaffCode varchar(20) NULL, MoveStaffFirstName varchar(50), MoveStaffLastName varchar(50), " _
                                            & " MoveDateTime datetime, FrontFunctionID int NOT NULL, HistoryNote text NULL); "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Only front functions 10 and 13 count as order moves. This first insert handles real
        ' products and takes their names from Products.
        If viewMoveOrder = True Then
            sqlStr = "Insert INTO MoveOrderTemp" & posComID & " Select hmo.TransactionID, hmo.ComputerID, hmo.TableID, hmo.ProductID, p.ProductName, " _
                    & " hmo.OrderAmount, hmo.ToTransactionID, hmo.ToComputerID, hmo.ToTableID, hmo.MoveAmount, " _
                    & " hmo.MoveStaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, hmo.MoveDateTime, " _
                    & " hmo.FrontFunctionID, hmo.HistoryNote From SelectTransactionTemp" & posComID & " ot, HistoryOfMoveOrderDetail hmo, " _
                    & " Staffs s, Products p Where ot.TransactionID = hmo.TransactionID AND ot.ComputerID = hmo.ComputerID AND " _
                    & " s.StaffID = hmo.MoveStaffID AND p.ProductID = hmo.ProductID AND hmo.ProductID <> 0 AND " _
                    & " hmo.FrontFunctionID IN (10,13) "
            DBUtil.sqlExecute(sqlStr, objCnn)

            ' Lines with ProductID 0 have no Products row, so they take hmo.OtherProductName
            ' instead; together the two inserts cover every ProductID.
            sqlStr = "Insert INTO MoveOrderTemp" & posComID & " Select hmo.TransactionID, hmo.ComputerID, hmo.TableID, hmo.ProductID, hmo.OtherProductName, " _
                    & " hmo.OrderAmount, hmo.ToTransactionID, hmo.ToComputerID, hmo.ToTableID, hmo.MoveAmount, " _
                    & " hmo.MoveStaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, hmo.MoveDateTime, " _
                    & " hmo.FrontFunctionID, hmo.HistoryNote From SelectTransactionTemp" & posComID & " ot, HistoryOfMoveOrderDetail hmo, " _
                    & " Staffs s Where ot.TransactionID = hmo.TransactionID AND ot.ComputerID = hmo.ComputerID AND " _
                    & " s.StaffID = hmo.MoveStaffID AND hmo.ProductID = 0 AND " _
                    & " hmo.FrontFunctionID IN (10,13) "
            DBUtil.sqlExecute(sqlStr, objCnn)
        End If

        sqlStr = "Drop Table If Exists DeleteOrderTemp" & posComID & ";"
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Holds the order deletions and changes; DeleteAmount receives the change's OrderAmount.
        sqlStr = "Create Table If Not Exists DeleteOrderTemp" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL, TableID int NOT NULL, " _
                                            & " ProductID int NOT NULL, ProductName varchar(100), DeleteAmount decimal(10,4) NOT NULL, DeleteStaffID int NOT NULL, " _
                                            & " DeleteStaffCode varchar(20) NULL, DeleteStaffFirstName varchar(50), DeleteStaffLastName varchar(50), " _
                                            & " DeleteDateTime datetime, FrontFunctionID int NOT NULL, HistoryNote text NULL); "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Only front functions 1, 6, 7, 27 and 28 are collected here. The formatter treats these
        ' same IDs as deletions with no destination.
        If viewDeleteOrder = True Then
            sqlStr = "Insert INTO DeleteOrderTemp" & posComID & " Select hcs.TransactionID, hcs.ComputerID, hcs.TableID, hcs.ProductID, hcs.ProductName, " _
                     & " hcs.OrderAmount, hcs.StaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, hcs.ChangeDateTime, " _
                     & " hcs.FrontFunctionID, hcs.HistoryNote From SelectTransactionTemp" & posComID & " ot, HistoryOfChangeDetailSubmitOrder hcs, Staffs s Where ot.TransactionID = hcs.TransactionID AND ot.ComputerID = hcs.ComputerID AND " _
                     & " s.StaffID = hcs.StaffID AND hcs.FrontFunctionID IN (1,6,7,27,28) "
            DBUtil.sqlExecute(sqlStr, objCnn)
        End If

        ' SelectTransactionTemp is emptied and reused to hold every transaction the collected
        ' events touch. This includes move destinations outside the date range, so their receipt
        ' details can still be looked up.
        sqlStr = "Delete From SelectTransactionTemp" & posComID & ";"
        DBUtil.sqlExecute(sqlStr, objCnn)

        If viewMoveTable = True Then
            ' Both source and destination transactions are added for table moves, and likewise for
            ' order moves below.
            sqlStr = "Insert INTO SelectTransactionTemp" & posComID & " Select TransactionID, ComputerID From MoveTableTemp" & posComID
            DBUtil.sqlExecute(sqlStr, objCnn)

            sqlStr = "Insert INTO SelectTransactionTemp" & posComID & " Select ToTransactionID, ToComputerID From MoveTableTemp" & posComID
            DBUtil.sqlExecute(sqlStr, objCnn)
        End If

        If viewMoveOrder = True Then
            sqlStr = "Insert INTO SelectTransactionTemp" & posComID & " Select TransactionID, ComputerID From MoveOrderTemp" & posComID
            DBUtil.sqlExecute(sqlStr, objCnn)

            sqlStr = "Insert INTO SelectTransactionTemp" & posComID & " Select ToTransactionID, ToComputerID From MoveOrderTemp" & posComID
            DBUtil.sqlExecute(sqlStr, objCnn)
        End If

        If viewDeleteOrder = True Then
            sqlStr = "Insert INTO SelectTransactionTemp" & posComID & " Select TransactionID, ComputerID From DeleteOrderTemp" & posComID
            DBUtil.sqlExecute(sqlStr, objCnn)
        End If

        ' Reduces the collected pairs to distinct (TransactionID, ComputerID) values.
        sqlStr = "Drop Table If Exists MoveTransTemp" & posComID & ";"
        DBUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Create Table If Not Exists MoveTransTemp" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL); "
        DBUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Insert INTO MoveTransTemp" & posComID & " Select Distinct TransactionID, ComputerID From SelectTransactionTemp" & posComID
        DBUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Drop Table If Exists MoveTransactionDetailTemp" & posComID & ";"
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Holds one receipt-detail row per touched transaction; the report joins it twice, as ot1
        ' for the source and ot2 for the destination.
        sqlStr = "Create Table If Not Exists MoveTransactionDetailTemp" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL, DocType int NOT NULL, " _
                                                & " ReceiptYear int NOT NULL, ReceiptMonth tinyint NOT NULL, ReceiptID int NOT NULL, " _
                                                & " DocumentTypeHeader varchar(20) NULL, TransactionStatusID int NOT NULL, SaleDate Date NULL, " _
                                                & " ShopID int NOT NULL); "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' The index on (TransactionID, ComputerID) supports the two self-joins per insert into
        ' GenerateHistoryReportTemp.
        sqlStr = "ALTER TABLE MoveTransactionDetailTemp" & posComID & " ADD INDEX MoveTransDetailIndex (TransactionID, ComputerID);"
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' fSystemType 0 matches DocumentType rows with ComputerID 0, and 1 matches the
        ' transaction's closing computer. Any other value leaves the string Nothing, which
        ' concatenates as empty, so no ComputerID condition is applied.
        If fSystemType = 0 Then
            defaultDocTypeCon = " AND dt.ComputerID = 0 "
        ElseIf fSystemType = 1 Then
            defaultDocTypeCon = " AND dt.ComputerID = ot.CloseComputerID "
        End If

        ' Receipted transactions (ReceiptID not 0) get their header from DocumentType with ShopID
        ' 0 and LangID 1. Because the join is inner, a receipted transaction with no matching
        ' DocumentType row gets no detail row, and its events drop out of every later join.
        sqlStr = "Insert INTO MoveTransactionDetailTemp" & posComID & " Select mt.TransactionID, mt.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " _
                & " ot.ReceiptID, dt.DocumentTypeHeader, ot.TransactionStatusID, ot.SaleDate, ot.ShopID From MoveTransTemp" & posComID & " mt, OrderTransaction ot, DocumentType dt Where mt.TransactionID = ot.TransactionID AND mt.ComputerID = ot.ComputerID AND " _
                & " ot.DocType = dt.DocumentTypeID AND dt.ShopID = 0 AND dt.LangID = 1 " & defaultDocTypeCon & " AND ot.ReceiptID <> 0 "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Transactions without a receipt get a row with an empty header; the formatter shows their
        ' references as "(TransactionID/ComputerID)".
        sqlStr = "Insert INTO MoveTransactionDetailTemp" & posComID & " Select mt.TransactionID, mt.ComputerID, ot.DocType, ot.ReceiptYear, ot.ReceiptMonth, " _
                & " ot.ReceiptID, '', ot.TransactionStatusID, ot.SaleDate, ot.ShopID From MoveTransTemp" & posComID & " mt, OrderTransaction ot Where mt.TransactionID = ot.TransactionID AND mt.ComputerID = ot.ComputerID AND " _
                & " ot.ReceiptID = 0 "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Touched transactions missing from OrderTransaction, such as those found only in
        ' OrderTransactionFront, get a placeholder row with zeros, status -1, a NULL date and
        ' ShopID 0, so their events still join.
        sqlStr = "Insert INTO MoveTransactionDetailTemp" & posComID & " Select mt.TransactionID, mt.ComputerID, 0,0,0,0, '', -1, NULL, 0 From MoveTransTemp" & posComID & " mt LEFT OUTER JOIN OrderTransaction ot ON " _
                & " mt.TransactionID = ot.TransactionID AND mt.ComputerID = ot.ComputerID Where ot.TransactionID Is NULL "
        DBUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Drop Table If Exists GenerateHistoryReportTemp" & posComID & ";"
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' The unified report layout: each event keeps From* and To* receipt details, and rows that
        ' have no destination fill the To* fields with zeros.
        sqlStr = "Create Table If Not Exists GenerateHistoryReportTemp" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL, TableName varchar(100) NULL, " _
                                                & " ToTransactionID int NOT NULL, ToComputerID int NOT NULL, ToTableName varchar(100) NULL, " _
                                                & " MoveStaffCode varchar(50) NULL, MoveStaffFirstName varchar(100) NULL, " _
                                                & " MoveStaffLastName varchar(100), MoveDateTime datetime NULL, FrontFunctionID int NOT NULL, " _
                                                & " ProductName varchar(100), OrderAmount decimal(18,4), MoveAmount decimal(18,4), " _
                                                & " FromDocType int NOT NULL, FromReceiptYear int NOT NULL, FromReceiptMonth tinyint NOT NULL, " _
                                                & " FromReceiptID int NOT NULL, " _
                                                & " FromDocumentTypeHeader varchar(20), FromTransactionStatusID tinyint, FromSaleDate date NULL, " _
                                                & " ToDocType int NOT NULL, ToReceiptYear int NOT NULL, ToReceiptMonth tinyint NOT NULL, " _
                                                & " ToReceiptID int NOT NULL, " _
                                                & " ToDocumentTypeHeader varchar(20), ToTransactionStatusID tinyint, ToSaleDate date NULL, " _
                                                & " FrontFunctionCode varchar(10) NULL, HistoryNote text NULL); "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Order moves where both tables are nonzero take both table names from TableNo. An event
        ' is kept only when both its transactions have detail rows and its function has a
        ' FrontFunctionDescription.
        sqlStr = "Insert INTO GenerateHistoryReportTemp" & posComID & "(TransactionID, ComputerID, TableName, " _
                                                & " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " _
                                                & " MoveDateTime, FrontFunctionID, ProductName, OrderAmount, MoveAmount, FromDocType, " _
                                                & " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " _
                                                & " FromTransactionStatusID, FromSaleDate, ToDocType, " _
                                                & " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " _
                                                & " ToTransactionStatusID, ToSaleDate, FrontFunctionCode, HistoryNote) Select " _
                                                & " mt.TransactionID, mt.ComputerID, t1.TableName, mt.ToTransactionID, mt.ToComputerID, " _
                                                & " t2.TableName as ToTableName, mt.MoveStaffCode, mt.MoveStaffFirstName, mt.MoveStaffLastName, " _
                                                & " mt.MoveDateTime, mt.FrontFunctionID, mt.ProductName, mt.OrderAmount, mt.MoveAmount,  " _
                                                & " ot1.DocType as FromDocType, ot1.ReceiptYear as FromReceiptYear, ot1.ReceiptMonth as FromReceiptMonth, " _
                                                & " ot1.ReceiptID as FromReceiptID, ot1.DocumentTypeHeader as FromDocumentTypeHeader, " _
                                                & " ot1.TransactionStatusID as FromTransactionStatusID, ot1.SaleDate as FromSaleDate, " _
                                                & " ot2.DocType as ToDocType, ot2.ReceiptYear as ToReceiptYear, ot2.ReceiptMonth as ToReceiptMonth, " _
                                                & " ot2.ReceiptID as ToReceiptID, ot2.DocumentTypeHeader as ToDocumentTypeHeader, " _
                                                & " ot2.TransactionStatusID as ToTransactionStatusID, ot2.SaleDate as ToSaleDate, ff.FrontFunctionCode, " _
                                                & " mt.HistoryNote From MoveOrderTemp" & posComID & " mt, MoveTransactionDetailTemp" & posComID & " ot1, " _
                                                & " TableNo t1, TableNo t2, MoveTransactionDetailTemp" & posComID & " ot2, FrontFunctionDescription ff Where " _
                                                & " mt.TransactionID = ot1.TransactionID AND mt.ComputerID = ot1.ComputerID AND " _
                                                & " t1.TableID = mt.TableID AND t2.TableID = mt.ToTableID AND mt.TableID <> 0 AND mt.ToTableID <> 0 AND " _
                                                & " mt.ToTransactionID = ot2.TransactionID AND mt.ToComputerID = ot2.ComputerID AND " _
                                                & " ff.FrontFunctionID = mt.FrontFunctionID "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Order moves where either table is 0 get blank table names instead of a TableNo join,
        ' which would find no table 0.
        sqlStr = "Insert INTO GenerateHistoryReportTemp" & posComID & "(TransactionID, ComputerID, TableName, " _
                                                & " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " _
                                                & " MoveDateTime, FrontFunctionID, ProductName, OrderAmount, MoveAmount, FromDocType, " _
                                                & " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " _
                                                & " FromTransactionStatusID, FromSaleDate, ToDocType, " _
                                                & " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " _
                                                & " ToTransactionStatusID, ToSaleDate, FrontFunctionCode, HistoryNote) Select " _
                                                & " mt.TransactionID, mt.ComputerID, '', mt.ToTransactionID, mt.ToComputerID, " _
                                                & " '' as ToTableName, mt.MoveStaffCode, mt.MoveStaffFirstName, mt.MoveStaffLastName, " _
                                                & " mt.MoveDateTime, mt.FrontFunctionID, mt.ProductName, mt.OrderAmount, mt.MoveAmount,  " _
                                                & " ot1.DocType as FromDocType, ot1.ReceiptYear as FromReceiptYear, ot1.ReceiptMonth as FromReceiptMonth, " _
                                                & " ot1.ReceiptID as FromReceiptID, ot1.DocumentTypeHeader as FromDocumentTypeHeader, " _
                                                & " ot1.TransactionStatusID as FromTransactionStatusID, ot1.SaleDate as FromSaleDate, " _
                                                & " ot2.DocType as ToDocType, ot2.ReceiptYear as ToReceiptYear, ot2.ReceiptMonth as ToReceiptMonth, " _
                                                & " ot2.ReceiptID as ToReceiptID, ot2.DocumentTypeHeader as ToDocumentTypeHeader, " _
                                                & " ot2.TransactionStatusID as ToTransactionStatusID, ot2.SaleDate as ToSaleDate, ff.FrontFunctionCode, " _
                                                & " mt.HistoryNote From MoveOrderTemp" & posComID & " mt, MoveTransactionDetailTemp" & posComID & " ot1, " _
                                                & " MoveTransactionDetailTemp" & posComID & " ot2, FrontFunctionDescription ff Where " _
                                                & " mt.TransactionID = ot1.TransactionID AND mt.ComputerID = ot1.ComputerID AND " _
                                                & " (mt.TableID = 0 OR mt.ToTableID = 0) AND " _
                                                & " mt.ToTransactionID = ot2.TransactionID AND " _
                                                & " mt.ToComputerID = ot2.ComputerID AND " _
                                                & " ff.FrontFunctionID = mt.FrontFunctionID "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Table moves keep the names stored earlier. They have no product, so ProductName is blank
        ' and both amounts are 0.
        sqlStr = "Insert INTO GenerateHistoryReportTemp" & posComID & "(TransactionID, ComputerID, TableName, " _
                                                & " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " _
                                                & " MoveDateTime, FrontFunctionID, ProductName, OrderAmount, MoveAmount, FromDocType, " _
                                                & " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " _
                                                & " FromTransactionStatusID, FromSaleDate, ToDocType, " _
                                                & " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " _
                                                & " ToTransactionStatusID, ToSaleDate, FrontFunctionCode, HistoryNote) Select " _
                                                & " mt.TransactionID, mt.ComputerID, mt.TableName, mt.ToTransactionID, mt.ToComputerID, " _
                                                & " mt.ToTableName, mt.MoveStaffCode, mt.MoveStaffFirstName, mt.MoveStaffLastName, " _
                                                & " mt.MoveDateTime, mt.FrontFunctionID, '' as ProductName, 0 as OrderAmount, 0 as MoveAmount,  " _
                                                & " ot1.DocType as FromDocType, ot1.ReceiptYear as FromReceiptYear, ot1.ReceiptMonth as FromReceiptMonth, " _
                                                & " ot1.ReceiptID as FromReceiptID, ot1.DocumentTypeHeader as FromDocumentTypeHeader, " _
                                                & " ot1.TransactionStatusID as FromTransactionStatusID, ot1.SaleDate as FromSaleDate, " _
                                                & " ot2.DocType as ToDocType, ot2.ReceiptYear as ToReceiptYear, ot2.ReceiptMonth as ToReceiptMonth, " _
                                                & " ot2.ReceiptID as ToReceiptID, ot2.DocumentTypeHeader as ToDocumentTypeHeader, " _
                                                & " ot2.TransactionStatusID as ToTransactionStatusID, ot2.SaleDate as ToSaleDate, ff.FrontFunctionCode, " _
                                                & " mt.HistoryNote From MoveTableTemp" & posComID & " mt, MoveTransactionDetailTemp" & posComID & " ot1, " _
                                                & " MoveTransactionDetailTemp" & posComID & " ot2, FrontFunctionDescription ff Where " _
                                                & " mt.TransactionID = ot1.TransactionID AND mt.ComputerID = ot1.ComputerID AND " _
                                                & " mt.ToTransactionID = ot2.TransactionID AND " _
                                                & " mt.ToComputerID = ot2.ComputerID AND " _
                                                & " ff.FrontFunctionID = mt.FrontFunctionID "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Deletions on a real table take its name from TableNo. Since a deletion has no
        ' destination, every To* field is 0 or empty and ToSaleDate is NULL.
        sqlStr = "Insert INTO GenerateHistoryReportTemp" & posComID & "(TransactionID, ComputerID, TableName, " _
                                                & " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " _
                                                & " MoveDateTime, FrontFunctionID, ProductName, OrderAmount, MoveAmount, FromDocType, " _
                                                & " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " _
                                                & " FromTransactionStatusID, FromSaleDate, ToDocType, " _
                                                & " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " _
                                                & " ToTransactionStatusID, ToSaleDate, FrontFunctionCode, HistoryNote) Select " _
                                                & " dt.TransactionID, dt.ComputerID, t.TableName, 0 as ToTransactionID, 0 as ToComputerID, " _
                                                & " '' as ToTableName, dt.DeleteStaffCode, dt.DeleteStaffFirstName, dt.DeleteStaffLastName, " _
                                                & " dt.DeleteDateTime, dt.FrontFunctionID, dt.ProductName, DeleteAmount as OrderAmount, 0 as MoveAmount,  " _
                                                & " ot.DocType as FromDocType, ot.ReceiptYear as FromReceiptYear, ot.ReceiptMonth as FromReceiptMonth, " _
                                                & " ot.ReceiptID as FromReceiptID, ot.DocumentTypeHeader as FromDocumentTypeHeader, " _
                                                & " ot.TransactionStatusID as FromTransactionStatusID, ot.SaleDate as FromSaleDate, " _
                                                & " 0 as ToDocType, 0 as ToReceiptYear, 0 as ToReceiptMonth, 0 as ToReceiptID, '' as ToDocumentTypeHeader, " _
                                                & " 0 as ToTransactionStatusID, NULL as ToSaleDate, ff.FrontFunctionCode, dt.HistoryNote From DeleteOrderTemp" & posComID & " dt, MoveTransactionDetailTemp" & posComID & " ot, " _
                                                & " TableNo t, FrontFunctionDescription ff Where " _
                                                & " dt.TransactionID = ot.TransactionID AND dt.ComputerID = ot.ComputerID AND " _
                                                & " dt.TableID = t.TableID AND dt.TableID <> 0 AND " _
                                                & " ff.FrontFunctionID = dt.FrontFunctionID "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' Deletions with TableID 0 are inserted with a blank table name, so they are not lost to
        ' the TableNo join used for the other deletions.
        sqlStr = "Insert INTO GenerateHistoryReportTemp" & posComID & "(TransactionID, ComputerID, TableName, " _
                                                & " ToTransactionID, ToComputerID, ToTableName, MoveStaffCode, MoveStaffFirstName, MoveStaffLastName, " _
                                                & " MoveDateTime, FrontFunctionID, ProductName, OrderAmount, MoveAmount, FromDocType, " _
                                                & " FromReceiptYear, FromReceiptMonth, FromReceiptID, FromDocumentTypeHeader, " _
                                                & " FromTransactionStatusID, FromSaleDate, ToDocType, " _
                                                & " ToReceiptYear, ToReceiptMonth, ToReceiptID, ToDocumentTypeHeader, " _
                                                & " ToTransactionStatusID, ToSaleDate, FrontFunctionCode, HistoryNote) Select " _
                                                & " dt.TransactionID, dt.ComputerID, '' as TableName, 0 as ToTransactionID, 0 as ToComputerID, " _
                                                & " '' as ToTableName, dt.DeleteStaffCode, dt.DeleteStaffFirstName, dt.DeleteStaffLastName, " _
                                                & " dt.DeleteDateTime, dt.FrontFunctionID, dt.ProductName, DeleteAmount as OrderAmount, 0 as MoveAmount,  " _
                                                & " ot.DocType as FromDocType, ot.ReceiptYear as FromReceiptYear, ot.ReceiptMonth as FromReceiptMonth, " _
                                                & " ot.ReceiptID as FromReceiptID, ot.DocumentTypeHeader as FromDocumentTypeHeader, " _
                                                & " ot.TransactionStatusID as FromTransactionStatusID, ot.SaleDate as FromSaleDate, " _
                                                & " 0 as ToDocType, 0 as ToReceiptYear, 0 as ToReceiptMonth, 0 as ToReceiptID, '' as ToDocumentTypeHeader, " _
                                                & " 0 as ToTransactionStatusID, NULL as ToSaleDate, ff.FrontFunctionCode, dt.HistoryNote From DeleteOrderTemp" & posComID & " dt, MoveTransactionDetailTemp" & posComID & " ot, " _
                                                & " FrontFunctionDescription ff Where " _
                                                & " dt.TransactionID = ot.TransactionID AND dt.ComputerID = ot.ComputerID AND " _
                                                & " dt.TableID = 0 AND " _
                                                & " ff.FrontFunctionID = dt.FrontFunctionID "
        DBUtil.sqlExecute(sqlStr, objCnn)

        ' LangID 2 reads Description_TH; any other LangID falls back to Description.
        Dim description As String = ",b.Description As Description"
        If LangID = 1 Then : description = ",b.Description As Description"
        ElseIf LangID = 2 Then : description = ",b.Description_TH As Description"
        End If

        ' Only functions flagged DisplayInReport=1 are returned. Ordering by MoveDateTime is what
        ' lets the formatter insert one heading row per day.
        str = "Select a.*" & description & " From GenerateHistoryReportTemp" & posComID & " a left outer join FrontFunctionDescription b ON a.FrontFunctionID=b.FrontFunctionID where DisplayInReport=1 " _
            & " Order by MoveDateTime "

        dtTemp = DBUtil.List(str, objCnn)

        ' All seven work tables are dropped once the result has been read into dtTemp.
        DBUtil.sqlExecute("Drop Table If Exists GenerateHistoryReportTemp" & posComID & ";", objCnn)

        DBUtil.sqlExecute("Drop Table If Exists SelectTransactionTemp" & posComID & ";", objCnn)
        DBUtil.sqlExecute("Drop Table If Exists MoveTableTemp" & posComID & ";", objCnn)
        DBUtil.sqlExecute("Drop Table If Exists MoveOrderTemp" & posComID & ";", objCnn)
        DBUtil.sqlExecute("Drop Table If Exists MoveTransactionDetailTemp" & posComID & ";", objCnn)
        DBUtil.sqlExecute("Drop Table If Exists MoveTransTemp" & posComID & ";", objCnn)
        DBUtil.sqlExecute("Drop Table If Exists DeleteOrderTemp" & posComID & ";", objCnn)

        Return dtTemp
    End Function

    ''' <summary>
    ''' Defines the display layout of the history report. IDs are integers, FrontFunctionID is
    ''' Int16, and every shown value is pre-formatted text.
    ''' </summary>
    Private Function CreateHistoryOrderDataTableStructure() As DataTable
        Dim dtHistory As New DataTable

        dtHistory.Columns.Clear()
        dtHistory.Columns.Add("FromTransactionID", System.Type.GetType("System.Int32"))
        dtHistory.Columns.Add("FromComputerID", System.Type.GetType("System.Int32"))
        dtHistory.Columns.Add("ToTransactionID", System.Type.GetType("System.Int32"))
        dtHistory.Columns.Add("ToComputerID", System.Type.GetType("System.Int32"))
        dtHistory.Columns.Add("FromTableName", System.Type.GetType("System.String"))
        dtHistory.Columns.Add("ToTableName", System.Type.GetType("System.String"))
        dtHistory.Columns.Add("FrontFunctionID", System.Type.GetType("System.Int16"))
        dtHistory.Columns.Add("OperationCode", System.Type.GetType("System.String"))
        dtHistory.Columns.Add("OperationDesp", System.Type.GetType("System.String"))
        dtHistory.Columns.Add("MoveStaff", System.Type.GetType("System.String"))
        dtHistory.Columns.Add("MoveDateTime", System.Type.GetType("System.String"))
        dtHistory.Columns.Add("ProductName", System.Type.GetType("System.String"))
        dtHistory.Columns.Add("OriginalAmount", System.Type.GetType("System.String"))
        dtHistory.Columns.Add("MoveAmount", System.Type.GetType("System.String"))
        dtHistory.Columns.Add("MoveFromReference", System.Type.GetType("System.String"))
        dtHistory.Columns.Add("MoveToReference", System.Type.GetType("System.String"))
        dtHistory.Columns.Add("HistoryNote", System.Type.GetType("System.String"))

        Return dtHistory
    End Function

    ''' <summary>
    ''' Appends one history row. Heading rows are written with -1 in all four IDs and in
    ''' FrontFunctionID, which marks them apart from event rows.
    ''' </summary>
    Private Sub InsertDataIntoHistoryOrderDataTable(ByVal dtHistory As DataTable, ByVal fromTransID As Integer, ByVal fromComID As Integer, ByVal toTransID As Integer, ByVal toComID As Integer, ByVal fromTableName As String, ByVal toTableName As String, ByVal frontFunctionID As Integer, ByVal optCode As String, ByVal optDesp As String, ByVal moveStaff As String, ByVal moveDateTime As String, ByVal productName As String, ByVal originalAmount As String, ByVal moveAmount As String, ByVal moveFromRef As String, ByVal moveToRef As String, ByVal historyNote As String)
        Dim drow As DataRow
        drow = dtHistory.NewRow

        drow.Item("OperationCode") = optCode
        drow.Item("OperationDesp") = optDesp
        drow.Item("FromTableName") = fromTableName
        drow.Item("ToTableName") = toTableName
        drow.Item("ProductName") = productName
        drow.Item("OriginalAmount") = originalAmount
        drow.Item("MoveAmount") = moveAmount
        drow.Item("MoveStaff") = moveStaff
        drow.Item("MoveDateTime") = moveDateTime
        drow.Item("MoveFromReference") = moveFromRef
        drow.Item("MoveToReference") = moveToRef
        drow.Item("FromTransactionID") = fromTransID
        drow.Item("FromComputerID") = fromComID
        drow.Item("ToTransactionID") = toTransID
        drow.Item("ToComputerID") = toComID
        drow.Item("FrontFunctionID") = frontFunctionID
        drow.Item("HistoryNote") = historyNote

        dtHistory.Rows.Add(drow)
    End Sub

    ''' <summary>
    ''' Turns the rows of CreateHistoryOfOrderReport into display rows, inserting a date heading row
    ''' before the first event of each calendar day. The input must be sorted by MoveDateTime,
    ''' otherwise the same day can get several headings. MoveDateTime must also be non-NULL in every
    ''' row, since it is assigned to a Date. ShopID is used only in the bill links.
    ''' </summary>
    Public Function CreateHistoryOrderReportDataTable(ByVal dtHistRawData As DataTable, _
                                                      ByVal ShopID As Integer) As DataTable
        Dim row As Integer
        Dim MoveDate As Date
        Dim headingDate As DateTime

        Dim fromTableName As String
        Dim toTableName As String
        Dim moveStaff As String
        Dim moveFromRef As String
        Dim moveToRef As String
        Dim historyNote As String
        Dim historyData As String
        Dim strDesp As String

        Dim frontFunctionCode As String

        Dim moveDateStr As String
        Dim productName As String
        Dim originalAmount As String
        Dim moveAmount As String

        Dim dtHistory As DataTable
        dtHistory = CreateHistoryOrderDataTableStructure()

        ' Seeding headingDate with the day before the first event forces a heading before the
        ' first row; for example, a first event on day D seeds D-1. Empty input skips this and the
        ' loop below never runs.
        If dtHistRawData.Rows.Count > 0 Then
            MoveDate = dtHistRawData.Rows(0).Item("MoveDateTime")
            headingDate = MoveDate.Date.AddDays(-1)
        End If

        For row = 0 To dtHistRawData.Rows.Count - 1

            MoveDate = dtHistRawData.Rows(row).Item("MoveDateTime")

            ' The heading row places the "dd MMMM yyyy" text in the ProductName argument, leaving
            ' MoveDateTime empty, and the month name follows the current culture.
            If headingDate <> MoveDate.Date Then
                headingDate = MoveDate.Date
                moveDateStr = Format(headingDate, "dd MMMM yyyy")
                Call InsertDataIntoHistoryOrderDataTable(dtHistory, -1, -1, -1, -1, "", "", -1, "", "", "", "", moveDateStr, "", "", "", "", "")
            End If

            ' A NULL table name, such as on the placeholder detail rows, becomes "".
            If IsDBNull(dtHistRawData.Rows(row).Item("TableName")) = False Then
                fromTableName = dtHistRawData.Rows(row).Item("TableName")
            Else
                fromTableName = ""
            End If
            If IsDBNull(dtHistRawData.Rows(row).Item("ToTableName")) = False Then
                toTableName = dtHistRawData.Rows(row).Item("ToTableName")
            Else
                toTableName = ""
            End If

            frontFunctionCode = dtHistRawData.Rows(row).Item("FrontFunctionCode")

            ' Functions 10 and 13 show both the ordered and moved amounts, and the deletion
            ' functions show only the ordered amount. Any other function shows "-" and blanks. The
            ' "#,##0.##" format drops zero decimals, so 3 becomes "3" and 2.5 becomes "2.5".
            Select Case dtHistRawData.Rows(row).Item("FrontFunctionID")
                Case 10, 13
                    productName = dtHistRawData.Rows(row).Item("ProductName")
                    originalAmount = Format(dtHistRawData.Rows(row).Item("OrderAmount"), "#,##0.##")
                    moveAmount = Format(dtHistRawData.Rows(row).Item("MoveAmount"), "#,##0.##")

                Case 1, 6, 7, 27, 28
                    productName = dtHistRawData.Rows(row).Item("ProductName")
                    originalAmount = Format(dtHistRawData.Rows(row).Item("OrderAmount"), "#,##0.##")
                    moveAmount = ""

                Case Else
                    productName = "-"
                    originalAmount = ""
                    moveAmount = ""

            End Select

            ' A source without a receipt is shown as plain "(TransactionID/ComputerID)", such as
            ' "(120/3)". Otherwise it is "#" plus the header, "/", and the receipt ID, such as
            ' "#INV/45", wrapped in a bill link. A NULL header still gives "#/45".
            If dtHistRawData.Rows(row).Item("FromReceiptID") = 0 Then
                moveFromRef = "(" & dtHistRawData.Rows(row).Item("TransactionID") & "/" & dtHistRawData.Rows(row).Item("ComputerID") & ")"
            Else
                If Not IsDBNull(dtHistRawData.Rows(row).Item("FromDocumentTypeHeader")) Then
                    moveFromRef = "#" & dtHistRawData.Rows(row).Item("FromDocumentTypeHeader")
                Else
                    moveFromRef = "#"
                End If
                moveFromRef = moveFromRef & "/" & dtHistRawData.Rows(row).Item("FromReceiptID")

                historyData = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtHistRawData.Rows(row).Item("ComputerID").ToString & "&ShopID=" & ShopID.ToString & "&TransactionID=" & dtHistRawData.Rows(row).Item("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & moveFromRef & "</a>"
                moveFromRef = historyData
            End If

            ' Deletion functions have no destination, so their To reference is blank. Other
            ' functions follow the same receipt rule on the To columns, and the link points to the
            ' destination transaction.
            Select Case dtHistRawData.Rows(row).Item("FrontFunctionID")
                Case 1, 6, 7, 27, 28
                    moveToRef = ""
                Case Else
                    If dtHistRawData.Rows(row).Item("ToReceiptID") = 0 Then
                        moveToRef = "(" & dtHistRawData.Rows(row).Item("ToTransactionID") & "/" & dtHistRawData.Rows(row).Item("ToComputerID") & ")"
                    Else
                        If Not IsDBNull(dtHistRawData.Rows(row).Item("ToDocumentTypeHeader")) Then
                            moveToRef = "#" & dtHistRawData.Rows(row).Item("ToDocumentTypeHeader")
                        Else
                            moveToRef = "#"
                        End If
                        moveToRef = moveToRef & "/" & dtHistRawData.Rows(row).Item("ToReceiptID")

                        historyData = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtHistRawData.Rows(row).Item("ToComputerID").ToString & "&ShopID=" & ShopID.ToString & "&TransactionID=" & dtHistRawData.Rows(row).Item("ToTransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & moveToRef & "</a>"
                        moveToRef = historyData
                    End If

            End Select

            ' Event rows carry only the time as HH:mm; the day comes from the preceding heading
            ' row.
            Dim moveTimeStr As String
            moveTimeStr = Format(MoveDate, "HH:mm")

            ' Formatted as staff code, two spaces, first name, one space, last name.
            moveStaff = dtHistRawData.Rows(row).Item("MoveStaffCode") & "  " & dtHistRawData.Rows(row).Item("MoveStaffFirstName") & " " & dtHistRawData.Rows(row).Item("MoveStaffLastName")

            If IsDBNull(dtHistRawData.Rows(row).Item("HistoryNote")) = False Then
                historyNote = Trim(dtHistRawData.Rows(row).Item("HistoryNote"))
            Else
                historyNote = ""
            End If

            If IsDBNull(dtHistRawData.Rows(row).Item("Description")) = False Then
                strDesp = Trim(dtHistRawData.Rows(row).Item("Description"))
            Else
                strDesp = ""
            End If

            ' IDs and FrontFunctionID are passed through from the raw row, so real events never
            ' carry the -1 marker used by heading rows.
            Call InsertDataIntoHistoryOrderDataTable(dtHistory, dtHistRawData.Rows(row).Item("TransactionID"), dtHistRawData.Rows(row).Item("ComputerID"), dtHistRawData.Rows(row).Item("ToTransactionID"), dtHistRawData.Rows(row).Item("ToComputerID"), fromTableName, toTableName, dtHistRawData.Rows(row).Item("FrontFunctionID"), frontFunctionCode, strDesp, moveStaff, moveTimeStr, productName, originalAmount, moveAmount, moveFromRef, moveToRef, historyNote)
        Next row

        Return dtHistory
    End Function

    ''' <summary>
    ''' Fills the caller-named table TableNameString with one row per approved document
    ''' (DocumentStatus 2) and material group in the half-open date range, holding standard-cost and
    ''' net totals. It first has MaterialStdCost build TableNameString &amp; "_Std" for SelMonth and
    ''' SelYear, which the query joins for unit costs. StartDate and EndDate are raw SQL literals.
    ''' The results live in the database table, not in the returned value.
    ''' </summary>
    Public Function DocumentByGroupReport(ByVal TableNameString As String, ByVal ShopID As Integer, ByVal DocumentTypeGroupID As Integer, ByVal StartDate As String, ByVal EndDate As String _
                                            , ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal LangID As Integer, ByVal OrderByString As String _
                                            , ByVal objCnn As OdbcConnection) As DataTable
        Dim DocTypeCon, StdTable As String
        Dim dtTemp1 As DataTable
        Dim dtGroupDoc As DataTable
        Dim i As Integer

        StdTable = TableNameString & "_Std"
        CostInfo.MaterialStdCost(StdTable, SelMonth, SelYear, ShopID, objCnn)

        ' A LangID above zero restricts document type names to that language.
        If LangID > 0 And IsNumeric(LangID) = True Then
            DocTypeCon = DocTypeCon & " AND a.LangID=" & LangID.ToString
        End If

        ' ShopID filters on the document's ProductLevelID, not on its ShopID column.
        If ShopID > 0 Then
            DocTypeCon = DocTypeCon & " AND b.ProductLevelID=" & ShopID.ToString
        End If
        ' For a positive group, the group's document types are listed after a leading -999, so the
        ' IN list is never empty. Types 3 and 7 give "IN (-999,3,7)", and a group with no types
        ' gives "IN (-999)". A group of 0 means document type 10 only, and a negative group adds
        ' no type filter.
        If DocumentTypeGroupID > 0 Then
            dtTemp1 = objDB.List("select DocumentTypeID from DocumentTypeGroupValue where DocumentTypeGroupID=" & DocumentTypeGroupID.ToString, objCnn)
            Dim strDocType As String = ""
            For i = 0 To dtTemp1.Rows.Count - 1
                strDocType = strDocType & "," & dtTemp1.Rows(i).Item("DocumentTypeID").ToString
            Next
            If strDocType <> "" Then
                DocTypeCon = DocTypeCon & " AND a.DocumentTypeID IN (-999" & strDocType & ")"
            Else
                DocTypeCon = DocTypeCon & " AND a.DocumentTypeID IN (-999)"
            End If
        Else
            If DocumentTypeGroupID = 0 Then
                DocTypeCon = DocTypeCon & " AND a.DocumentTypeID IN (10)"
            End If
        End If

        If OrderByString = "" Then
            OrderByString = " Order By pl.ProductLevelOrder,pl.ProductLevelID,a.DocumentTypeID,b.DocumentDate,DocumentYear,DocumentMonth,DocumentNumber,mg.MaterialGroupID"
        End If

        Dim strSelect As String

        ' TotalDocPrice sums MovementInStock × UnitSmallAmount × the standard unit cost
        ' TotalPrice/TotalAmount; movement 1, 2 small units and a standard of 100 over 50 give 4.
        ' TotalNetPrice sums MovementInStock × ProductNetPrice. A material missing from the _Std
        ' table contributes NULL, which SUM skips. The source document referenced by DocumentIDRef
        ' supplies the From product-level name.
        strSelect = " select CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS ApproveStaff,CONCAT(s1.StaffFirstName,' ',s1.StaffLastName) AS InputStaff,a.DocumentTypeName,a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber, b.DocumentID,b.ShopID" _
                    & ", b.Remark,b.ProductLevelID,b.ToInvID,pl2.ProductLevelName AS ToProductLevelName,fp.ProductLevelID AS FromProductLevelID,fp.ProductLevelName AS FromProductLevelName,pl.ProductLevelName,pl.ProductLevelOrder,mg.MaterialGroupID,mg.MaterialGroupName" _
                    & ",b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName,SUM(a.MovementInStock*c.UnitSmallAmount*std.TotalPrice/std.TotalAmount) AS TotalDocPrice, SUM(a.MovementInStock*c.ProductNetPrice) AS TotalNetPrice" _
                    & " from (documenttype a, document b, docdetail c) left outer join materials m ON c.ProductID=m.MaterialID left outer join " & StdTable & " std ON c.ProductID=std.MaterialID left outer join UnitSmall d ON c.ProductUnit=d.UnitSmallID" _
                    & " left outer join Vendors v ON b.VendorID=v.VendorID AND b.VendorGroupID=v.VendorGroupID AND b.VendorShopID=v.ShopID" _
                    & " left outer join Staffs s ON b.ApproveBy=s.StaffID left outer join Staffs s1 ON b.InputBy=s1.StaffID left outer join ProductLevel pl ON b.ProductLevelID=pl.ProductLevelID" _
                    & " left outer join MaterialDept md ON m.MaterialDeptID=md.MaterialDeptID left outer join MaterialGroup mg ON md.MaterialGroupID=mg.MaterialGroupID" _
                    & " left outer join ProductLevel pl2 ON b.ToInvID=pl2.ProductLevelID left outer join Document aa ON b.DocumentIDRef=aa.DocumentID AND b.DocIDRefShopID=aa.ShopID left outer join ProductLevel fp ON aa.ProductLevelID=fp.ProductLevelID" _
                    & " where a.DocumentTypeID=b.DocumentTypeID AND a.ShopID=b.ShopID AND b.DocumentID=c.DocumentID AND b.ShopID=c.ShopID AND b.DocumentStatus=2" _
                    & " AND b.DocumentDate >= " & StartDate & " AND b.DocumentDate < " & EndDate & DocTypeCon & " group by a.DocumentTypeID,b.DocumentDate,b.DocumentMonth,b.DocumentYear,b.DocumentNumber, b.DocumentID,b.ShopID,b.ProductLevelID,b.ToInvID,pl2.ProductLevelName,pl.ProductLevelName,b.VendorID,b.VendorGroupID,b.VendorShopID,v.VendorName,mg.MaterialGroupID,mg.MaterialGroupName "

        ' The target table is rebuilt on every call. The INSERT below has no column list, so the
        ' column order here must stay in step with the 26 expressions in strSelect.
        objDB.sqlExecute("Drop Table If Exists " & TableNameString, objCnn)
        objDB.sqlExecute("create table if not exists " & TableNameString & " (ApproveStaff varchar(200), InputStaff varchar(200), DocumentTypeName varchar(200), DocumentTypeID int, DocumentDate datetime, " _
                        & "DocumentMonth smallint, DocumentYear smallint, DocumentNumber int, DocumentID int, ShopID int, Remark varchar(255), ProductLevelID int, ToInvID int, ToProductLevelName varchar(200) " _
                        & ", FromProductLevelID int, FromProductLevelName varchar(200), ProductLevelName varchar(200), ProductLevelOrder int, MaterialGroupID int, MaterialGroupName varchar(200), VendorID int, VendorGroupID int, VendorShopID int, VendorName varchar(200), TotalDocPrice decimal(18,4), TotalNetPrice decimal(18,4))", objCnn)

        objDB.sqlExecute("insert into " & TableNameString & strSelect, objCnn)

        Return dtGroupDoc

    End Function

    ''' <summary>
    ''' Adds two tables to the caller's DataSet: "ColumnData", holding one heading row in the
    ''' requested language, and "DataOutput", holding one row per staff working session. Both share
    ''' the Property plus Col1..Col7 layout. The DataSet must not already hold tables with those
    ''' names, since DataSet rejects duplicate table names. Dates are raw SQL literals with an
    ''' exclusive end.
    ''' </summary>
    Public Function ClockInOutReport(ByRef ResultData As DataSet, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal GroupByParam As Integer, ByVal OrderByString As String, ByVal LangID As Integer, ByVal objCnn As OdbcConnection) As String

        Dim DocsCon As String = ""
        Dim strSql As String

        Dim ResultTable As DataTable
        Dim OutputTable, ColumnTable As DataTable

        Dim i As Integer

        Dim OrderBy As String
        Dim OutputRow As DataRow
        Dim ColumnRow As DataRow

        Dim Str As String

        ' ShopID is matched against the session's ProductLevelID; zero or below leaves every shop
        ' in.
        If ShopID > 0 Then
            DocsCon = DocsCon & " AND a.ProductLevelID IN (" & ShopID.ToString & ")"
        End If

        If StartDate <> "" And EndDate <> "" Then
            DocsCon = DocsCon & " AND (a.SessionDate >= " & StartDate & " AND a.SessionDate < " & EndDate & ")"
        End If

        ' The default order is shop code, shop ID, then start time; a non-blank OrderByString
        ' replaces it verbatim, without the "Order By" keyword.
        OrderBy = " pl.ProductLevelCode,pl.ProductLevelID,a.StartTime"
        If Trim(OrderByString) <> "" Then
            OrderBy = OrderByString
        End If

        strSql = "select a.*,pl.ProductLevelName,pl.ProductLevelCode,CONCAT(s.StaffFirstName,' ',s.StaffLastName) AS StaffFullName,s.StaffCode "

        strSql = strSql & " from StaffWorkingSession a, ProductLevel pl, Staffs s " _
             & " where a.ProductLevelID=pl.ProductLevelID AND a.StaffID=s.StaffID " _
             & DocsCon _
             & " Order By " & OrderBy

        ResultTable = objDB.List(strSql, objCnn)

        ColumnTable = New DataTable
        OutputTable = New DataTable

        ColumnTable.Columns.Clear()
        OutputTable.Columns.Clear()

        ColumnTable.Columns.Add("Property", System.Type.GetType("System.Int32"))
        OutputTable.Columns.Add("Property", System.Type.GetType("System.Int32"))
        For i = 1 To 7
            ColumnTable.Columns.Add("Col" & i.ToString, System.Type.GetType("System.String"))
            OutputTable.Columns.Add("Col" & i.ToString, System.Type.GetType("System.String"))
        Next

        ColumnRow = ColumnTable.NewRow

        ' LangID 2 gets localized headings; every other value gets the English ones.
        If LangID = 2 Then
            ColumnRow.Item("Col1") = "รหัสสาขา"
            ColumnRow.Item("Col2") = "ชื่อสาขา"
            ColumnRow.Item("Col3") = "รหัสพนักงาน"
            ColumnRow.Item("Col4") = "ชื่อพนักงาน"
            ColumnRow.Item("Col5") = "วันที่"
            ColumnRow.Item("Col6") = "เวลาเข้างาน"
            ColumnRow.Item("Col7") = "เวลาออกงาน"
        Else
            ColumnRow.Item("Col1") = "Shop Code"
            ColumnRow.Item("Col2") = "Shop Name"
            ColumnRow.Item("Col3") = "Staff Code"
            ColumnRow.Item("Col4") = "Staff Name"
            ColumnRow.Item("Col5") = "Date"
            ColumnRow.Item("Col6") = "Time In"
            ColumnRow.Item("Col7") = "Time Out"
        End If

        ColumnTable.Rows.Add(ColumnRow)

        For i = 0 To ResultTable.Rows.Count - 1

            OutputRow = OutputTable.NewRow

            ' Data rows always carry Property 0; the heading row leaves Property NULL.
            OutputRow.Item(0) = 0

            OutputRow.Item("Col1") = ResultTable.Rows(i).Item("ProductLevelCode")
            OutputRow.Item("Col2") = ResultTable.Rows(i).Item("ProductLevelName")
            OutputRow.Item("Col3") = ResultTable.Rows(i).Item("StaffCode")
            OutputRow.Item("Col4") = ResultTable.Rows(i).Item("StaffFullName")
            ' SessionDate is shown as "dd MMMM yyyy" and times as HH:mm:ss. A session with a NULL
            ' EndTime, one not yet clocked out, shows "-".
            OutputRow.Item("Col5") = Format(ResultTable.Rows(i).Item("SessionDate"), "dd MMMM yyyy")
            OutputRow.Item("Col6") = Format(ResultTable.Rows(i).Item("StartTime"), "HH:mm:ss")

            If Not IsDBNull(ResultTable.Rows(i).Item("EndTime")) Then
                OutputRow.Item("Col7") = Format(ResultTable.Rows(i).Item("EndTime"), "HH:mm:ss")
            Else
                OutputRow.Item("Col7") = "-"
            End If

            OutputTable.Rows.Add(OutputRow)

        Next

        ColumnTable.TableName = "ColumnData"
        ResultData.Tables.Add(ColumnTable)

        OutputTable.TableName = "DataOutput"
        ResultData.Tables.Add(OutputTable)

        Return Str

    End Function

    ''' <summary>
    ''' Returns the raw session rows through ResultData, replacing whatever the caller passed, for
    ''' export instead of display. The GROUP BY on shop, staff, date and start time collapses
    ''' sessions that share all four. The default order is ProductLevelID then StaffID, and a
    ''' non-blank OrderByString replaces it verbatim.
    ''' </summary>
    Public Function ClockInOutExport(ByRef ResultData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal GroupByParam As Integer, ByVal OrderByString As String, ByVal objCnn As OdbcConnection) As String

        Dim DocsCon As String = ""
        Dim strSql As String

        Dim Str As String
        Dim OrderBy As String

        ' Filters on the session's ProductLevelID only when ShopID is positive.
        If ShopID > 0 Then
            DocsCon = DocsCon & " AND a.ProductLevelID IN (" & ShopID.ToString & ")"
        End If

        ' Both dates are needed to add the range, and the end is exclusive.
        If StartDate <> "" And EndDate <> "" Then
            DocsCon = DocsCon & " AND (a.SessionDate >= " & StartDate & " AND a.SessionDate < " & EndDate & ")"
        End If

        OrderBy = " ProductLevelID,a.StaffID"
        If Trim(OrderByString) <> "" Then
            OrderBy = OrderByString
        End If

        strSql = "select a.ProductLevelID,pl.ProductLevelCode,a.StaffID,s.StaffCode,s.StaffFirstName,s.StaffLastName,a.SessionDate,StartTime As ClockInTime,EndTime AS ClockOutTime "

        strSql = strSql & " from StaffWorkingSession a, ProductLevel pl, Staffs s " _
             & " where a.ProductLevelID=pl.ProductLevelID AND a.StaffID=s.StaffID " _
             & DocsCon _
             & " group by a.ProductLevelID,pl.ProductLevelCode,a.StaffID,s.StaffCode,a.SessionDate,a.StartTime " _
             & " Order By " & OrderBy

        ResultData = objDB.List(strSql, objCnn)

        Return Str

    End Function

End Class
