Imports MySql.Data.MySqlClient
Imports POSOrderProcessReport

' List of order processing by transaction, for the order date 2026-12-14.
Public Class ListByTransactionReportTests

    ''' <summary>
    ''' Every run covers the order date 2026-12-14, and the defaults apply no time window and no
    ''' filter.
    ''' </summary>
    Private Shared Function RunReport(ByVal objCnn As MySqlConnection, _
        Optional ByVal isSearchTimeBetween As Boolean = False, Optional ByVal orderStartTime As Date = Nothing, Optional ByVal orderEndTime As Date = Nothing, _
        Optional ByVal productGroupID As Integer = -1, Optional ByVal productDeptID As Integer = -1, Optional ByVal productID As Integer = -1) As DataTable
        Dim dtReport As DataTable = Nothing
        Dim strError As String = Nothing
        Assert.True(OrderProcessReport.DisplayListOfOrderProcessByTransactionReport(DbUtil, objCnn, "list-test", 1, #12/14/2026#, _
            isSearchTimeBetween, orderStartTime, orderEndTime, productGroupID, productDeptID, productID, dtReport, strError), strError)
        Assert.Equal("", strError)
        Return dtReport
    End Function

    ''' <summary>
    ''' Each row becomes the chosen columns joined by |, with DBNull showing as an empty part.
    ''' </summary>
    Private Shared Function Lines(ByVal dtReport As DataTable, ByVal ParamArray columns() As String) As String()
        Return dtReport.Rows.Cast(Of DataRow)().Select(Function(row) String.Join("|", columns.Select(Function(column) row(column)))).ToArray()
    End Function

    ''' <summary>
    ''' Receipt and table show only on a transaction's first row, and product columns only on a
    ''' product's first row. TotalAmount sums the product's amounts (2 + 1 = 3), and ProcessNo
    ''' counts its items. Times show as HH:mm, so a 12:00:30 start reads 12:00, but the process time
    ''' keeps the seconds: 1:30.
    ''' </summary>
    <Fact>
    Public Sub ListsEachItemByReceiptAndProduct()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            AddTransaction(objCnn, 1, 42)
            AddTransaction(objCnn, 2, 43)
            AddItem(objCnn, 1, 101, "Steak", 2, #12/14/2026 12:00:00 PM#, #12/14/2026 12:10:00 PM#)
            AddItem(objCnn, 1, 101, "Steak", 1, #12/14/2026 12:01:00 PM#, #12/14/2026 12:05:00 PM#)
            AddItem(objCnn, 1, 201, "Mojito", 1, #12/14/2026 12:00:30 PM#, #12/14/2026 12:02:00 PM#)
            ' The table name comes from DisplayTableName; Ben has no last name, so his staff name
            ' is his first name alone.
            AddItem(objCnn, 2, 102, "Burger", 1, #12/14/2026 7:00:00 PM#, #12/14/2026 7:12:30 PM#, staffID:=2, tableName:="T7")

            Assert.Equal({"RC2612/00042|T5|Food|Grill|P101|Steak|3|1|2|12:00|12:10|10:00|Anna  Lee", _
                          "|||||||2|1|12:01|12:05|4:00|Anna  Lee", _
                          "||Drinks|Bar|P201|Mojito|1|1|1|12:00|12:02|1:30|Anna  Lee", _
                          "RC2612/00043|T7|Food|Grill|P102|Burger|1|1|1|19:00|19:12|12:30|Ben"}, _
                Lines(RunReport(objCnn), "ReceiptNumber", "TableName", "ProductGroupName", "ProductDeptName", "ProductCode", "ProductName", _
                    "TotalAmount", "ProcessNo", "ProcessAmount", "StartTime", "FinishTime", "ProcessTime", "SubmitStaffName"))
        End Using
    End Sub

    ''' <summary>
    ''' The receipt number is the header chosen through DocumentType, then the year, month and
    ''' receipt ID, for example RC2612/00042.
    ''' </summary>
    <Fact>
    Public Sub TakesTheReceiptHeaderByFrontSystemTypeAndShowsNAWithoutAReceipt()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            AddTransaction(objCnn, 1, 42, closeComputerID:=3)
            AddTransaction(objCnn, 2, 0)
            AddTransaction(objCnn, 3, 0)
            AddItem(objCnn, 1, 101, "Steak", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:10:00 PM#)
            AddItem(objCnn, 2, 102, "Burger", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:10:00 PM#)
            AddItem(objCnn, 2, 111, "Cake", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:10:00 PM#)
            AddItem(objCnn, 3, 102, "Burger", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:10:00 PM#)

            ' Transactions without a receipt stay apart, each with its own N/A.
            Assert.Equal({"N/A|Burger", "|Cake", "N/A|Burger", "RC2612/00042|Steak"}, Lines(RunReport(objCnn), "ReceiptNumber", "ProductName"))
            ' With FrontSystemType 1, the receipt of the transaction closed on computer 3 takes
            ' the KC header instead of RC.
            Execute(objCnn, "Update Property Set FrontSystemType = @p0", 1)
            Assert.Equal({"N/A", "", "N/A", "KC2612/00042"}, Lines(RunReport(objCnn), "ReceiptNumber"))
        End Using
    End Sub

    ''' <summary>
    ''' A finish after midnight still counts forward: 23:50 to 00:05 is 15:00. An item without a
    ''' finish shows N/A for both its finish and its process time.
    ''' </summary>
    <Fact>
    Public Sub ShowsNAWithoutAFinishAndCountsProcessTimeAcrossMidnight()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            AddTransaction(objCnn, 1, 42)
            AddItem(objCnn, 1, 101, "Steak", 1, #12/14/2026 11:50:00 PM#, #12/15/2026 12:05:00 AM#)
            AddItem(objCnn, 1, 102, "Burger", 1, #12/14/2026 12:00:00 PM#, Nothing)

            Assert.Equal({"Steak|23:50|00:05|15:00", "Burger|12:00|N/A|N/A"}, _
                Lines(RunReport(objCnn), "ProductName", "StartTime", "FinishTime", "ProcessTime"))
        End Using
    End Sub

    <Fact>
    Public Sub KeepsItemsSubmittedInTheTimeWindowAlsoAcrossMidnight()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            AddTransaction(objCnn, 1, 42)
            AddItem(objCnn, 1, 101, "Steak", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:01:00 PM#)
            AddItem(objCnn, 1, 102, "Burger", 1, #12/14/2026 2:00:00 PM#, #12/14/2026 2:01:00 PM#)
            AddItem(objCnn, 1, 111, "Cake", 1, #12/14/2026 11:00:00 PM#, #12/14/2026 11:01:00 PM#)
            AddItem(objCnn, 1, 201, "Mojito", 1, #12/15/2026 1:00:00 AM#, #12/15/2026 1:01:00 AM#, orderDate:=#12/14/2026#)

            ' The arguments are, in order, the time window switch, its start and its end.
            Assert.Equal({"Steak"}, Lines(RunReport(objCnn, True, #11:00:00 AM#, #1:00:00 PM#), "ProductName"))
            ' The window wraps midnight, so Cake at 23:00 and Mojito at 01:00 on the next day,
            ' with order date 2026-12-14, are both listed.
            Assert.Equal({"Cake", "Mojito"}, Lines(RunReport(objCnn, True, #10:00:00 PM#, #2:00:00 AM#), "ProductName"))
        End Using
    End Sub

    ''' <summary>
    ''' Without a filter, the product 0 item is listed under Other Product; any group, dept or
    ''' product filter leaves it out.
    ''' </summary>
    <Fact>
    Public Sub FiltersByGroupDeptAndProductAndShowsOtherProductsOnlyWithoutAFilter()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            AddTransaction(objCnn, 1, 42)
            AddItem(objCnn, 1, 0, "Soup", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:01:00 PM#)
            AddItem(objCnn, 1, 101, "Steak", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:01:00 PM#)
            AddItem(objCnn, 1, 111, "Cake", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:01:00 PM#)
            AddItem(objCnn, 1, 201, "Mojito", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:01:00 PM#)

            Assert.Equal({"Other Product|Other Product|Soup", "Food|Grill|Steak", "Food|Pastry|Cake", "Drinks|Bar|Mojito"}, _
                Lines(RunReport(objCnn), "ProductGroupName", "ProductDeptName", "ProductName"))
            Assert.Equal({"Steak", "Cake"}, Lines(RunReport(objCnn, productGroupID:=1), "ProductName"))
            Assert.Equal({"Cake"}, Lines(RunReport(objCnn, productDeptID:=11), "ProductName"))
            ' The product filter keeps only items of that product ID.
            Assert.Equal({"Mojito"}, Lines(RunReport(objCnn, productID:=201), "ProductName"))
        End Using
    End Sub

    <Fact>
    Public Sub ReturnsFalseWithTheErrorWhenAQueryFails()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            ' Renaming DocumentType makes the receipt lookup fail, and the Finally restores the
            ' table for later tests.
            Execute(objCnn, "Rename Table DocumentType TO DocumentTypeAway")
            Try
                Dim dtReport As DataTable = Nothing
                Dim strError As String = ""
                Assert.False(OrderProcessReport.DisplayListOfOrderProcessByTransactionReport(DbUtil, objCnn, "list-test", 1, #12/14/2026#, _
                    False, Nothing, Nothing, -1, -1, -1, dtReport, strError))
                Assert.Contains("DocumentType' doesn't exist", strError)
            Finally
                Execute(objCnn, "Rename Table DocumentTypeAway TO DocumentType")
            End Try
        End Using
    End Sub

End Class
