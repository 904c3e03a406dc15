Imports MySql.Data.MySqlClient
Imports POSOrderProcessReport

' Order process average time report, over the week of Sunday 2026-12-13 to Saturday 2026-12-19.
Public Class AverageTimeReportTests

    ''' <summary>
    ''' The defaults match an unfiltered, unlimited report sorted slowest first, and each test
    ''' overrides only the argument it checks.
    ''' </summary>
    Private Shared Function RunReport(ByVal objCnn As MySqlConnection, Optional ByVal viewDayOfWeek As String = "", _
        Optional ByVal isViewTimeBetween As Boolean = False, Optional ByVal viewStartTime As Date = Nothing, Optional ByVal viewEndTime As Date = Nothing, _
        Optional ByVal productGroupID As Integer = -1, Optional ByVal productDeptID As Integer = -1, _
        Optional ByVal isDisplayTopAverage As Boolean = True, Optional ByVal noDisplayRecord As Integer = 0) As DataTable
        Dim dtReport As DataTable = Nothing
        Dim strError As String = Nothing
        ' strError is the assertion message, so a failed run shows the report's own error text.
        Assert.True(OrderProcessReport.DisplayOrderProcessAverageTimeReport(DbUtil, objCnn, "avg-test", 1, #12/13/2026#, #12/19/2026#, _
            viewDayOfWeek, isViewTimeBetween, viewStartTime, viewEndTime, productGroupID, productDeptID, _
            isDisplayTopAverage, noDisplayRecord, dtReport, strError), strError)
        ' A successful run must also leave strError empty, even though it was passed in as
        ' Nothing.
        Assert.Equal("", strError)
        Return dtReport
    End Function

    ''' <summary>
    ''' The weekday columns Sunday to Saturday and TotalAverageTime of the product's row.
    ''' </summary>
    Private Shared Function Times(ByVal dtReport As DataTable, ByVal productName As String) As String()
        ' Single throws unless exactly one row has this name, so each product must fill one row;
        ' CStr would throw on DBNull, so empty weekday cells must come back as "".
        Dim row As DataRow = dtReport.Select("ProductName = '" & productName & "'").Single()
        Return {"Sunday", "Monday", "Tueday", "Wednesday", "Thursday", "Friday", "Saturday", "TotalAverageTime"} _
            .Select(Function(column) CStr(row(column))).ToArray()
    End Function

    ''' <summary>
    ''' Names are kept in the report's row order, which lets tests check the sort.
    ''' </summary>
    Private Shared Function ProductNames(ByVal dtReport As DataTable) As String()
        Return dtReport.Rows.Cast(Of DataRow)().Select(Function(row) CStr(row("ProductName"))).ToArray()
    End Function

    ''' <summary>
    ''' Each cell is the sum of item times divided by the sum of amounts, as m:ss. Steak on Monday:
    ''' (600 s + 240 s) / (2 + 1) = 280 s = 4:40. Over all days: (600 + 240 + 480) / 4 = 330 s =
    ''' 5:30.
    ''' </summary>
    <Fact>
    Public Sub AveragesEachProductPerWeekdayAndOverAllDays()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            AddItem(objCnn, 1, 101, "Steak", 2, #12/14/2026 12:00:00 PM#, #12/14/2026 12:10:00 PM#)
            AddItem(objCnn, 1, 101, "Steak", 1, #12/14/2026 12:01:00 PM#, #12/14/2026 12:05:00 PM#)
            AddItem(objCnn, 2, 101, "Steak", 1, #12/16/2026 8:00:00 PM#, #12/16/2026 8:08:00 PM#)
            AddItem(objCnn, 3, 201, "Mojito", 1, #12/13/2026 12:00:00 PM#, #12/13/2026 12:01:30 PM#)
            AddItem(objCnn, 4, 201, "Mojito", 1, #12/19/2026 12:00:00 PM#, #12/19/2026 12:02:30 PM#)

            Dim dtReport As DataTable = RunReport(objCnn)

            Assert.Equal({"", "4:40", "", "8:00", "", "", "", "5:30"}, Times(dtReport, "Steak"))
            Assert.Equal({"1:30", "", "", "", "", "", "2:30", "2:00"}, Times(dtReport, "Mojito"))
            ' The codes and names come through product 101 to dept 10 and group 1.
            Dim steak As DataRow = dtReport.Select("ProductName = 'Steak'").Single()
            Assert.Equal(New Object() {"G1", "Food", "D10", "Grill", "P101"}, New Object() {steak("ProductGroupCode"), steak("ProductGroupName"), _
                steak("ProductDeptCode"), steak("ProductDeptName"), steak("ProductCode")})
        End Using
    End Sub

    ''' <summary>
    ''' An item without a finish time counts in neither the time nor the amount: Burger stays 300 s
    ''' / 1 = 5:00, and Cake, with only an unfinished item, gets no row.
    ''' </summary>
    <Fact>
    Public Sub LeavesOutUnfinishedItemsAndShowsNAForAZeroAmount()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            AddItem(objCnn, 1, 102, "Burger", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:05:00 PM#)
            AddItem(objCnn, 1, 102, "Burger", 1, #12/14/2026 12:00:00 PM#, Nothing)
            AddItem(objCnn, 1, 111, "Cake", 1, #12/14/2026 12:00:00 PM#, Nothing)
            ' An amount of 0 makes the average a division by zero, which the report shows as N/A.
            AddItem(objCnn, 1, 201, "Mojito", 0, #12/14/2026 12:00:00 PM#, #12/14/2026 12:01:00 PM#)

            Dim dtReport As DataTable = RunReport(objCnn)

            ' Row order doesn't matter here, so the names are sorted before comparing.
            Assert.Equal({"Burger", "Mojito"}, ProductNames(dtReport).OrderBy(Function(name) name))
            Assert.Equal({"", "5:00", "", "", "", "", "", "5:00"}, Times(dtReport, "Burger"))
            Assert.Equal({"", "N/A", "", "", "", "", "", "N/A"}, Times(dtReport, "Mojito"))
        End Using
    End Sub

    ''' <summary>
    ''' Only Sunday and Saturday items count, in the weekday cells and in the total: Steak (60 +
    ''' 180) / 2 = 2:00 leaves out its Monday item, and Burger, seen only on Monday, drops out.
    ''' </summary>
    <Fact>
    Public Sub KeepsOnlyTheListedWeekdays()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            AddItem(objCnn, 1, 101, "Steak", 1, #12/13/2026 12:00:00 PM#, #12/13/2026 12:01:00 PM#)
            AddItem(objCnn, 2, 101, "Steak", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:02:00 PM#)
            AddItem(objCnn, 3, 101, "Steak", 1, #12/19/2026 12:00:00 PM#, #12/19/2026 12:03:00 PM#)
            AddItem(objCnn, 4, 102, "Burger", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:02:00 PM#)

            Dim dtReport As DataTable = RunReport(objCnn, viewDayOfWeek:=OrderProcessReport.MYSQL_SUNDAY & "," & OrderProcessReport.MYSQL_SATURDAY)

            Assert.Equal({"Steak"}, ProductNames(dtReport))
            Assert.Equal({"1:00", "", "", "", "", "", "3:00", "2:00"}, Times(dtReport, "Steak"))
        End Using
    End Sub

    ''' <summary>
    ''' The window is tested against the submit time of day: 11:00 to 13:00 keeps Steak at 12:00 but
    ''' not Burger at 14:00.
    ''' </summary>
    <Fact>
    Public Sub KeepsItemsSubmittedInTheTimeWindowAlsoAcrossMidnight()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            AddItem(objCnn, 1, 101, "Steak", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:01:00 PM#)
            AddItem(objCnn, 2, 102, "Burger", 1, #12/14/2026 2:00:00 PM#, #12/14/2026 2:01:00 PM#)
            AddItem(objCnn, 3, 111, "Cake", 1, #12/14/2026 11:00:00 PM#, #12/14/2026 11:01:00 PM#)
            AddItem(objCnn, 3, 201, "Mojito", 1, #12/15/2026 1:00:00 AM#, #12/15/2026 1:01:00 AM#, orderDate:=#12/14/2026#)

            Assert.Equal({"Steak"}, ProductNames(RunReport(objCnn, isViewTimeBetween:=True, viewStartTime:=#11:00:00 AM#, viewEndTime:=#1:00:00 PM#)))
            ' A start after the end wraps past midnight, so Cake at 23:00 and Mojito at 01:00 on
            ' the next day are both kept.
            Dim dtAcrossMidnight As DataTable = RunReport(objCnn, isViewTimeBetween:=True, viewStartTime:=#10:00:00 PM#, viewEndTime:=#2:00:00 AM#)
            Assert.Equal({"Cake", "Mojito"}, ProductNames(dtAcrossMidnight).OrderBy(Function(name) name))
        End Using
    End Sub

    ''' <summary>
    ''' Product ID 0 has no Products row, and its items show Other Product as group and dept; Soup
    ''' and Tea still get one row each, because rows are kept apart by product name.
    ''' </summary>
    <Fact>
    Public Sub FiltersByGroupAndDeptAndShowsOtherProductsOnlyWithoutAFilter()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            AddItem(objCnn, 1, 101, "Steak", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:01:00 PM#)
            AddItem(objCnn, 1, 111, "Cake", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:02:00 PM#)
            AddItem(objCnn, 1, 201, "Mojito", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:03:00 PM#)
            AddItem(objCnn, 1, 0, "Soup", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:04:00 PM#)
            AddItem(objCnn, 2, 0, "Tea", 1, #12/16/2026 12:00:00 PM#, #12/16/2026 12:05:00 PM#)

            Dim dtReport As DataTable = RunReport(objCnn)
            Assert.Equal(5, dtReport.Rows.Count)
            Dim soup As DataRow = dtReport.Select("ProductName = 'Soup'").Single()
            Assert.Equal(New Object() {"Other Product", "Other Product"}, New Object() {soup("ProductGroupName"), soup("ProductDeptName")})
            Assert.Equal({"", "4:00", "", "", "", "", "", "4:00"}, Times(dtReport, "Soup"))
            Assert.Equal({"", "", "", "5:00", "", "", "", "5:00"}, Times(dtReport, "Tea"))

            ' Any group or dept filter leaves out the other products; Cake, 2:00, comes before
            ' Steak, 1:00, because the default sort is slowest first.
            Assert.Equal({"Cake", "Steak"}, ProductNames(RunReport(objCnn, productGroupID:=1)))
            Assert.Equal({"Cake"}, ProductNames(RunReport(objCnn, productDeptID:=11)))
        End Using
    End Sub

    ''' <summary>
    ''' Averages of 1, 2, 3 and 4 minutes make the order clear: True with a limit of 2 keeps the two
    ''' slowest, and False with 0 lists all four, fastest first.
    ''' </summary>
    <Fact>
    Public Sub SortsSlowestOrFastestFirstAndKeepsTheRecordLimit()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            AddItem(objCnn, 1, 101, "Steak", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:01:00 PM#)
            AddItem(objCnn, 1, 102, "Burger", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:02:00 PM#)
            AddItem(objCnn, 1, 111, "Cake", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:03:00 PM#)
            AddItem(objCnn, 1, 201, "Mojito", 1, #12/14/2026 12:00:00 PM#, #12/14/2026 12:04:00 PM#)

            Assert.Equal({"Mojito", "Cake"}, ProductNames(RunReport(objCnn, isDisplayTopAverage:=True, noDisplayRecord:=2)))
            Assert.Equal({"Steak", "Burger", "Cake", "Mojito"}, ProductNames(RunReport(objCnn, isDisplayTopAverage:=False, noDisplayRecord:=0)))
        End Using
    End Sub

    <Fact>
    Public Sub ReturnsFalseWithTheErrorWhenAQueryFails()
        Using objCnn As MySqlConnection = OpenCleanDatabase()
            ' Renaming Products makes the report's query fail on a real server error.
            Execute(objCnn, "Rename Table Products TO ProductsAway")
            Try
                Dim dtReport As DataTable = Nothing
                Dim strError As String = ""
                Assert.False(OrderProcessReport.DisplayOrderProcessAverageTimeReport(DbUtil, objCnn, "avg-test", 1, #12/13/2026#, #12/19/2026#, _
                    "", False, Nothing, Nothing, -1, -1, True, 0, dtReport, strError))
                Assert.Contains("Products' doesn't exist", strError)
            Finally
                ' The Finally puts the table back, so later tests, which clear and refill
                ' Products, still find it.
                Execute(objCnn, "Rename Table ProductsAway TO Products")
            End Try
        End Using
    End Sub

End Class
