' Builds two order-processing reports from OrderProcessDetail rows in MySQL. The first gives the
' average processing time per product for each weekday and over all days. The second lists each
' processed item of one order date by transaction, with its start, finish and elapsed time. Each
' public Display method calls a private query method that fills work tables named with the report
' ID, reads DataTables from them and drops them. The Display method then walks those rows in their
' SQL order and reshapes them into a report table, made by a Create method and filled one row at a
' time by an Insert method. Elapsed times are worked out in SQL as seconds and formatted as h:m:ss
' text, and any exception ends up in strError with a False result.
Imports System.Text.RegularExpressions
Imports MySql.Data
Imports POSMySQL
Imports pRoMiSeUtil.pRoMiSeUtil

''' <summary>
''' All members are Shared and the only class-level values are constants, so nothing carries over
''' between calls; the two report paths share only the connection they are given and the work tables
''' named after the report ID.
''' </summary>
Public Class OrderProcessReport

	''' <summary>
	''' Day numbers as returned by MySQL's DayOfWeek(), 1 for Sunday through 7 for Saturday. The
	''' average report stores DayOfWeek(OrderDate) and matches it against these in a Select Case,
	''' and its all-days marker value 100 has to stay outside this 1 to 7 range.
	''' </summary>
	Public Const MYSQL_SUNDAY As Integer = 1
	Public Const MYSQL_MONDAY As Integer = 2
	Public Const MYSQL_TUEDAY As Integer = 3
	Public Const MYSQL_WEDNESDAY As Integer = 4
	Public Const MYSQL_THURSDAY As Integer = 5
	Public Const MYSQL_FRIDAY As Integer = 6
	Public Const MYSQL_SATURDAY As Integer = 7

	' The submit time in seconds from midnight of the order date, so that an item sent after
	' midnight counts past 86400, where the end bound of a window that crosses midnight lies.
	Private Const SUBMIT_SECOND_OF_ORDER_DATE As String = "((To_Days(SubmitOrderDateTime) - To_Days(OrderDate)) * 86400 + Time_To_Sec(SubmitOrderDateTime))"

	' ****************************************************************************************************************
	'  Order Process Average Report
	' ****************************************************************************************************************

    Private Shared Function CreateDataTableForOrderProcessAverageReport() As DataTable

        ' Builds the empty average report table: an ID, code and name for group, department and
        ' product, then one column per weekday and a total column.
        Dim dtResult As DataTable = New DataTable()
        dtResult.Columns.Add("ProductGroupID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ProductGroupCode", Type.GetType("System.String"))
        dtResult.Columns.Add("ProductGroupName", Type.GetType("System.String"))

        dtResult.Columns.Add("ProductDeptID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ProductDeptCode", Type.GetType("System.String"))
        dtResult.Columns.Add("ProductDeptName", Type.GetType("System.String"))

        dtResult.Columns.Add("ProductID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ProductCode", Type.GetType("System.String"))
        dtResult.Columns.Add("ProductName", Type.GetType("System.String"))

        ' Day and total columns are strings because they hold formatted times such as 3:52, "N/A"
        ' for a zero amount, or an empty string for a day with no finished items. These names are
        ' the keys that InsertDataInOrderProcessAverageReport writes to, so a rename, including
        ' the Tueday spelling, has to be made in both places.
        dtResult.Columns.Add("Sunday", Type.GetType("System.String"))
        dtResult.Columns.Add("Monday", Type.GetType("System.String"))
        dtResult.Columns.Add("Tueday", Type.GetType("System.String"))
        dtResult.Columns.Add("Wednesday", Type.GetType("System.String"))
        dtResult.Columns.Add("Thursday", Type.GetType("System.String"))
        dtResult.Columns.Add("Friday", Type.GetType("System.String"))
        dtResult.Columns.Add("Saturday", Type.GetType("System.String"))
        dtResult.Columns.Add("TotalAverageTime", Type.GetType("System.String"))

        Return dtResult
    End Function

    Private Shared Sub InsertDataInOrderProcessAverageReport(ByRef dtReport As DataTable, _
        ByVal groupID As Integer, ByVal groupCode As String, ByVal groupName As String, _
        ByVal deptID As Integer, ByVal deptCode As String, ByVal deptName As String, _
        ByVal productID As Integer, ByVal productCode As String, ByVal productName As String, _
        ByVal sunData As String, ByVal monData As String, ByVal tueData As String, ByVal wedData As String, _
        ByVal thurData As String, ByVal friData As String, ByVal satData As String, ByVal totalAvgData As String)

        Dim NewRow As DataRow
        ' Fills one row using the column names of CreateDataTableForOrderProcessAverageReport, so
        ' dtReport must come from that method; writing to a column name it lacks throws, and the
        ' caller's Try turns that into a False result.
        NewRow = dtReport.NewRow()

        NewRow("ProductGroupID") = groupID
        NewRow("ProductGroupCode") = groupCode
        NewRow("ProductGroupName") = groupName

        NewRow("ProductDeptID") = deptID
        NewRow("ProductDeptCode") = deptCode
        NewRow("ProductDeptName") = deptName

        NewRow("ProductID") = productID
        NewRow("ProductCode") = productCode
        NewRow("ProductName") = productName

        NewRow("Sunday") = sunData
        NewRow("Monday") = monData
        NewRow("Tueday") = tueData
        NewRow("Wednesday") = wedData
        NewRow("Thursday") = thurData
        NewRow("Friday") = friData
        NewRow("Saturday") = satData
        NewRow("TotalAverageTime") = totalAvgData

        dtReport.Rows.Add(NewRow)
    End Sub

    Private Shared Function CalculateAverageTimeAndConvertToMinuteStringFormat(ByVal totalProductAmount As Decimal, ByVal totalProcessTime As Integer) As String

        ' A zero total amount gives "N/A" instead of dividing. Callers also pass 0 for DBNull
        ' sums, so those show as "N/A" too.
        If totalProductAmount = 0 Then Return "N/A"
        ' The time is per unit of product, not per row. Integer divided by Decimal gives a
        ' Decimal, and CType to Integer rounds to the nearest second, with halves going to even.
        ' Example: 930 seconds over an amount of 4 is 232.5, which becomes 232 and formats as
        ' 3:52.
        Dim avgTime As Integer = CType(totalProcessTime / totalProductAmount, Integer)
        Return ConvertToMinuteStringFormat(avgTime)
    End Function

    Private Shared Function ConvertToMinuteStringFormat(ByVal processTime As Integer) As String

        ' Splits seconds with integer division and Mod. Example: 3725 gives hour 1, remainder 125,
        ' minute 2 and second 5, which prints as 1:2:05. The hour part appears only when it is
        ' above zero, so 232 prints as 3:52, and only the seconds are padded to two digits.
        Dim theHour As Integer = processTime \ 3600
        Dim remainSecondHH As Integer = processTime Mod 3600
        Dim theMinute As Integer = remainSecondHH \ 60
        Dim remainSecondMM As Integer = remainSecondHH Mod 60
        Dim resultTime = ""
        If theHour > 0 Then resultTime = resultTime & theHour & ":"
        resultTime = resultTime & theMinute & ":" & Format(remainSecondMM, "00")
        Return resultTime
    End Function

    Public Shared Function DisplayOrderProcessAverageTimeReport(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlClient.MySqlConnection, _
        ByVal reportID As String, ByVal productLevelID As Integer, ByVal orderDateFrom As Date, ByVal orderDateTo As Date, _
        ByVal viewDayOfWeek As String, ByVal isViewTimeBetween As Boolean, ByVal viewStartTime As Date, ByVal viewEndTime As Date, _
        ByVal productGroupID As Integer, ByVal productDeptID As Integer, _
        ByVal isDisplayTopAverage As Boolean, ByVal noDisplayRecord As Integer, _
    ByRef dtReport As DataTable, ByRef strError As String) As Boolean

        ' On success strError is set to empty and True is returned. An exception from the queries
        ' or the reshaping puts its full text in strError and returns False, and dtReport may then
        ' hold only the rows added so far.
        Try

            Dim dtAllAvgTime As DataTable = New DataTable()
            Dim dtDayOfWeekAvgTime As DataTable = New DataTable()

            ' Create Result DataTable
            dtReport = CreateDataTableForOrderProcessAverageReport()

            ' Fills dtAllAvgTime with one all-days row per product, already filtered, sorted by
            ' average and limited. It fills dtDayOfWeekAvgTime with per-weekday sums ordered by
            ' ProductID, ProductName and DayOfWeek. The integer it returns carries no data and is
            ' ignored.
            Call GetOrderProcessAverageTime(dbUtil, _
                            objCnn, reportID, productLevelID, _
                            orderDateFrom, orderDateTo, viewDayOfWeek, isViewTimeBetween, viewStartTime, viewEndTime, _
                            productGroupID, productDeptID, _
                            isDisplayTopAverage, noDisplayRecord, _
                            dtDayOfWeekAvgTime, dtAllAvgTime)

            Dim rowIdx As Integer
            Dim i As Integer

            Dim totalAvgData As String
            Dim sunData As String
            Dim monData As String
            Dim tueData As String
            Dim wedData As String
            Dim thurData As String
            Dim friData As String
            Dim satData As String

            Dim isSameProduct As Boolean
            Dim totalProductAmount As Decimal
            Dim totalProcessTime As Integer
            ' Convert DataTable
            For rowIdx = 0 To dtAllAvgTime.Rows.Count - 1

                ' The day strings start empty again for each product, so a weekday with no summary
                ' row shows blank instead of a value left over from the previous product.
                totalAvgData = ""
                monData = ""
                tueData = ""
                wedData = ""
                thurData = ""
                friData = ""
                satData = ""
                sunData = ""

                ' isSameProduct turns True at the first matching row and stays True, so the first
                ' non-matching row after it ends the scan. This works only because one product's
                ' per-day rows are next to each other under the ORDER BY in
                ' GetOrderProcessAverageTime.
                isSameProduct = False
                For i = 0 To dtDayOfWeekAvgTime.Rows.Count - 1
                    ' Products without a catalogue ID (ID 0, shown as Other Product) can only be
                    ' told apart by name, so both IDs must be 0 and the names must agree. Any
                    ' other product matches on ID alone.
                    If dtAllAvgTime.Rows(rowIdx)("ProductID") = 0 And dtDayOfWeekAvgTime.Rows(i)("ProductID") = 0 _
                        And dtAllAvgTime.Rows(rowIdx)("ProductName") = dtDayOfWeekAvgTime.Rows(i)("ProductName") Then
                        isSameProduct = True
                    ElseIf dtAllAvgTime.Rows(rowIdx)("ProductID") <> 0 And dtAllAvgTime.Rows(rowIdx)("ProductID") = dtDayOfWeekAvgTime.Rows(i)("ProductID") Then
                        isSameProduct = True
                    Else
                        ' A match already seen followed by a miss means this product's block of
                        ' day rows is over, so the rest of the table is skipped.
                        If isSameProduct = True Then Exit For
                    End If

                    If isSameProduct = True Then

                        ' A DBNull amount becomes 0 and so shows as "N/A". A DBNull process time
                        ' becomes 0 and shows as 0:00 when the amount is not zero.
                        If Not IsDBNull(dtDayOfWeekAvgTime.Rows(i)("TotalProductAmount")) Then
                            totalProductAmount = CType(dtDayOfWeekAvgTime.Rows(i)("TotalProductAmount"), Decimal)
                        Else
                            totalProductAmount = 0
                        End If

                        If Not IsDBNull(dtDayOfWeekAvgTime.Rows(i)("TotalProcessTime")) Then
                            totalProcessTime = CType(dtDayOfWeekAvgTime.Rows(i)("TotalProcessTime"), Integer)
                        Else
                            totalProcessTime = 0
                        End If

                        ' DayOfWeek uses MySQL's 1 to 7 numbering; any other value falls through
                        ' without setting a column.
                        Select Case dtDayOfWeekAvgTime.Rows(i)("DayOfWeek")
                            Case MYSQL_SUNDAY
                                sunData = CalculateAverageTimeAndConvertToMinuteStringFormat(totalProductAmount, totalProcessTime)
                            Case MYSQL_MONDAY
                                monData = CalculateAverageTimeAndConvertToMinuteStringFormat(totalProductAmount, totalProcessTime)
                            Case MYSQL_TUEDAY
                                tueData = CalculateAverageTimeAndConvertToMinuteStringFormat(totalProductAmount, totalProcessTime)
                            Case MYSQL_WEDNESDAY
                                wedData = CalculateAverageTimeAndConvertToMinuteStringFormat(totalProductAmount, totalProcessTime)
                            Case MYSQL_THURSDAY
                                thurData = CalculateAverageTimeAndConvertToMinuteStringFormat(totalProductAmount, totalProcessTime)
                            Case MYSQL_FRIDAY
                                friData = CalculateAverageTimeAndConvertToMinuteStringFormat(totalProductAmount, totalProcessTime)

                            Case MYSQL_SATURDAY
                                satData = CalculateAverageTimeAndConvertToMinuteStringFormat(totalProductAmount, totalProcessTime)

                        End Select


                    End If
                Next

                ' The overall figure comes from the DayOfWeek 100 summary row that was selected
                ' into dtAllAvgTime. It is therefore total time over total amount across all days,
                ' not a mean of the seven day averages.
                If Not IsDBNull(dtAllAvgTime.Rows(rowIdx)("TotalProductAmount")) Then
                    totalProductAmount = CType(dtAllAvgTime.Rows(rowIdx)("TotalProductAmount"), Decimal)
                Else
                    totalProductAmount = 0
                End If

                If Not IsDBNull(dtAllAvgTime.Rows(rowIdx)("TotalProcessTime")) Then
                    totalProcessTime = CType(dtAllAvgTime.Rows(rowIdx)("TotalProcessTime"), Integer)
                Else
                    totalProcessTime = 0
                End If

                totalAvgData = CalculateAverageTimeAndConvertToMinuteStringFormat(totalProductAmount, totalProcessTime)

                ' The group, department and product values are cast straight from the query row.
                ' Other Product rows carry -1 IDs and empty codes from the UNION branch of the
                ' query.
                Call InsertDataInOrderProcessAverageReport(dtReport, _
                        CType(dtAllAvgTime.Rows(rowIdx)("ProductGroupID"), Integer), CType(dtAllAvgTime.Rows(rowIdx)("ProductGroupCode"), String), CType(dtAllAvgTime.Rows(rowIdx)("ProductGroupName"), String), _
                        CType(dtAllAvgTime.Rows(rowIdx)("ProductDeptID"), Integer), CType(dtAllAvgTime.Rows(rowIdx)("ProductDeptCode"), String), CType(dtAllAvgTime.Rows(rowIdx)("ProductDeptName"), String), _
                        CType(dtAllAvgTime.Rows(rowIdx)("ProductID"), Integer), CType(dtAllAvgTime.Rows(rowIdx)("ProductCode"), String), CType(dtAllAvgTime.Rows(rowIdx)("ProductName"), String), _
                        sunData, monData, tueData, wedData, thurData, friData, satData, _
                        totalAvgData)
            Next
        Catch Excep As Exception
            strError = Excep.ToString
            Return False
        End Try

        strError = ""
        Return True
    End Function

    Private Shared Function GetServerCurrentDateTime(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlClient.MySqlConnection) As Date

        ' Asks the MySQL server for its own clock through Now(), so the result follows the
        ' server's time, not this machine's. If no row comes back, the local Now is used instead.
        Dim sSQL As String = "Select Now() as CurDateTime "
        Dim dtData As DataTable = dbUtil.List(sSQL, objCnn)
        If dtData.Rows.Count = 0 Then
            Return Now
        End If

        ' The cell is returned as it is and converted to Date on return.
        Return dtData.Rows(0).Item("CurDateTime")
    End Function

    Private Shared Sub CreateProductOrderingTempTable(ByVal dbUtil As POSControl.CDBUtil, _
                ByVal objCnn As MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal reportID As Integer, _
                                ByVal orderType As Integer)
        ' Drop Product Group 
        Dim sSQL As String = "Drop Table If Exists OrderProcessProductGroupOrdering" & reportID & ";"
        ' Builds three work tables for this reportID, for groups, departments and products in that
        ' order. Each table's AUTO_INCREMENT column records a row's position in the chosen sort.
        ' Each table draws only from the one before it, so departments are limited to groups whose
        ' ProductLevelID equals shopID, and products to those departments. Dropping each table
        ' first means a rerun with the same ID starts from empty tables.
        dbUtil.sqlExecute(sSQL, objCnn)

        ' Create ProductGroupOrdering table
        sSQL = "Create Table If Not Exists OrderProcessProductGroupOrdering" & reportID & " (" & _
               "ProductGroupOrdering int NOT NULL Primary Key AUTO_INCREMENT, " & _
               "ProductGroupID int NOT NULL); "


        ' The auto-increment key numbers rows in the order they are inserted, which follows the
        ' ORDER BY of the INSERT ... SELECT below, so ProductGroupOrdering 1 is the first group
        ' under the chosen sort.
        dbUtil.sqlExecute(sSQL, objCnn)

        ' Add Index ProductGroupID To Temp Table OrderProcessProductGroupOrdering
        sSQL = "ALTER TABLE OrderProcessProductGroupOrdering" & reportID & " ADD INDEX  OrderProcessProductGroupOrdering" & reportID & "Index (ProductGroupID);"
        ' The index on ProductGroupID serves the join from ProductDept in the department insert
        ' further down.
        dbUtil.sqlExecute(sSQL, objCnn)
        ' Insert Product Group To Temp Table
        sSQL = "Insert INTO OrderProcessProductGroupOrdering" & reportID & "(ProductGroupID) Select pg.ProductGroupID From ProductGroup pg Where " & _
                 "ProductLevelID = " & shopID & " Order by "
        ' orderType 0 sorts by ID, 1 by code, then name, then ID, and 2 by name, then ID. The
        ' trailing ID keeps ties in a fixed order.
        Select Case orderType
            Case 0
                ' Order by GroupID
                sSQL = sSQL & " ProductGroupID "
            Case 1
                ' Order by GroupCode, GroupName, GroupID 
                sSQL = sSQL & " ProductGroupCode, ProductGroupName, ProductGroupID "
            Case 2
                ' Order by GroupName, GroupID 
                sSQL = sSQL & " ProductGroupName, ProductGroupID "

        End Select
        dbUtil.sqlExecute(sSQL, objCnn)
        ' Drop ProductDeptOrdering table
        sSQL = "Drop Table If Exists OrderProcessProductDeptOrdering" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)

        ' Create ProductDeptOrdering Table
        sSQL = "Create Table If Not Exists OrderProcessProductDeptOrdering" & reportID & " (" & _
                        "ProductDeptOrdering int NOT NULL Primary Key AUTO_INCREMENT, " & _
                        "ProductDeptID int NOT NULL); "


        dbUtil.sqlExecute(sSQL, objCnn)

        ' Add Index  ProductDeptID To Temp table OrderProcessProductDeptOrdering
        sSQL = "ALTER TABLE OrderProcessProductDeptOrdering" & reportID & " ADD INDEX  OrderProcessProductDeptOrdering" & reportID & "Index (ProductDeptID);"
        dbUtil.sqlExecute(sSQL, objCnn)

        ' Insert Product Dept To Temp Table
        sSQL = "Insert INTO OrderProcessProductDeptOrdering" & reportID & "(ProductDeptID) " & _
                "Select pd.ProductDeptID From ProductDept pd, " & _
                 "OrderProcessProductGroupOrdering" & reportID & " op Where pd.ProductGroupID = op.ProductGroupID Order by "


        ' Departments are sorted by their own columns across all groups, so the department
        ' numbering is not nested inside the group numbering.
        Select Case orderType
            Case 0
                ' Order by DeptID
                sSQL = sSQL & " ProductDeptID "
            Case 1
                ' Order by DeptCode, DeptName, DeptID 
                sSQL = sSQL & " ProductDeptCode, ProductDeptName, ProductDeptID "
            Case 2
                ' Order by DeptName, DeptID 
                sSQL = sSQL & " ProductDeptName, ProductDeptID "

        End Select
        dbUtil.sqlExecute(sSQL, objCnn)


        ' Drop ProductOrdering table
        sSQL = "Drop Table If Exists OrderProcessProductOrdering" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)

        ' Create Product Ordering Table
        sSQL = "Create Table If Not Exists OrderProcessProductOrdering" & reportID & " (" & _
                       "ProductOrdering int NOT NULL Primary Key AUTO_INCREMENT, " & _
                       "ProductID int NOT NULL); "


        dbUtil.sqlExecute(sSQL, objCnn)
        ' Add Index  ProductID To Temp table OrderProcessProductOrdering
        sSQL = "ALTER TABLE OrderProcessProductOrdering" & reportID & " ADD INDEX  OrderProcessProductOrdering" & reportID & "Index (ProductID);"
        ' The ProductID index serves joins from other queries against this ordering table.
        dbUtil.sqlExecute(sSQL, objCnn)

        ' Insert Product To Temp Table

        sSQL = "Insert INTO OrderProcessProductOrdering" & reportID & "(ProductID) Select p.ProductID " & _
                "From Products p, OrderProcessProductDeptOrdering" & reportID & " op " & _
                "Where p.ProductDeptID = op.ProductDeptID Order by "

        ' The same three orderType choices as for groups and departments, applied to the Products
        ' columns.
        Select Case orderType
            Case 0
                ' Order by ProductID
                sSQL = sSQL & " ProductID "
            Case 1
                ' Order by ProductCode, ProductName, ProductID 
                sSQL = sSQL & " ProductCode, ProductName, ProductID "
            Case 2
                ' Order by ProductName, ProductID 
                sSQL = sSQL & " ProductName, ProductID "

        End Select

        dbUtil.sqlExecute(sSQL, objCnn)


    End Sub

    Private Shared Sub DropProductOrderingTempTable(ByVal dbUtil As POSControl.CDBUtil, _
                    ByVal objCnn As MySqlClient.MySqlConnection, ByVal reportID As Integer)
        ' Drop Product Group 
        Dim sSQL As String = "Drop Table If Exists OrderProcessProductGroupOrdering" & reportID & ";"
        ' Removes the three ordering tables made by CreateProductOrderingTempTable for the same
        ' reportID. Drop If Exists lets it run even when some of them were never created.
        dbUtil.sqlExecute(sSQL, objCnn)

        sSQL = "Drop Table If Exists OrderProcessProductDeptOrdering" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)

        sSQL = "Drop Table If Exists OrderProcessProductOrdering" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)
    End Sub


    Private Shared Function GetOrderProcessAverageTime(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlClient.MySqlConnection, _
                ByVal reportID As String, ByVal productLevelID As Integer, ByVal orderDateFrom As Date, ByVal orderDateTo As Date, _
                ByVal viewDayOfWeek As String, ByVal isViewTimeBetween As Boolean, ByVal viewStartTime As Date, ByVal viewEndTime As Date, _
                 ByVal productGroupID As Integer, ByVal productDeptID As Integer, _
                ByVal isDisplayTopAverage As Boolean, ByVal noDisplayRecord As Integer, _
                ByRef dtDayOfWeekAvgTime As DataTable, ByRef dtAllAvgTime As DataTable) As Integer

        ' Runs the average report in SQL. Matching OrderProcessDetail rows are copied into a
        ' Select work table with computed seconds. These are summed into a Summary work table per
        ' product and weekday, plus one all-days row per product marked DayOfWeek 100. Two result
        ' sets are read from the Summary table, and then both tables are dropped. Reports run
        ' under different reportIDs use separate tables.
        Dim stdDayOfWeek As String
        Dim stdDateFrom As String
        Dim stdDateTo As String

        Dim stdViewStartTime As Integer
        Dim stdViewEndTime As Integer

        Dim sSQL As String

        Dim stdFinishSecond As String
        Dim stdSubmitSecond As String

        Dim stdCal As String
        Dim stdWhere As String

        ' Table name suffix may only hold letters, digits and underscores
        reportID = Regex.Replace(If(reportID, ""), "[^0-9A-Za-z_]", "")

        ' Make Where Condition For Day Of Week 
        If Trim(viewDayOfWeek) <> "" Then
            ' Only digits, commas and spaces survive in the day list, so a value such as 1,7
            ' limits the report to Sundays and Saturdays in MySQL numbering.
            stdDayOfWeek = " AND DayOfWeek(OrderDate) IN (" & Regex.Replace(viewDayOfWeek, "[^0-9, ]", "") & ") "
        Else
            stdDayOfWeek = " "
        End If

        ' Convert Search Date To Standard Date
        stdDateFrom = FormatDateForMySQL(orderDateFrom)
        stdDateTo = FormatDateForMySQL(orderDateTo)

        ' Dropping before creating clears rows left by an earlier run with the same reportID, such
        ' as one that stopped before its final drops.
        sSQL = "Drop Table If Exists SelectOrderProcessForAverageTimeReport" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)

        sSQL = "Create Table If Not Exists SelectOrderProcessForAverageTimeReport" & reportID & "(" & _
                            "ProductID int NOT NULL, " & _
                            "ProductName varchar(50) NULL, " & _
                            "ProductAmount decimal(10,2), " & _
                            "ProductSetType int, " & _
                            "SubmitOrderDateTime datetime NULL, " & _
                            "FinishDateTime datetime NULL, " & _
                            "PrinterID int, " & _
                            "ProcessStatus int, " & _
                            "SubmitSecond int NULL, " & _
                            "FinishSecond int NULL, " & _
                            "ProcessTime int NULL, " & _
                            "DayOfWeek int NOT NULL); "

        dbUtil.sqlExecute(sSQL, objCnn)

        ' The finish time in seconds, counted from midnight of the submit day: the whole days
        ' between the two dates times 86400, plus the finish time of day. Example: a submit at
        ' 23:50:00 is 85800 and a finish at 00:10:00 the next day is 86400 + 600 = 87000, so
        ' ProcessTime is 1200 seconds.
        stdFinishSecond = "(((To_Days(FinishDateTime) - To_Days(SubmitOrderDateTime)) * 86400) +  Time_To_Sec(FinishDateTime)) "
        stdSubmitSecond = "Time_To_Sec(SubmitOrderDateTime)"

        ' Three expressions in the order SubmitSecond, FinishSecond, ProcessTime, matching the
        ' insert column list below; reordering either side puts values into the wrong columns.
        stdCal = stdSubmitSecond & ", " & stdFinishSecond & ", " & stdFinishSecond & " - " & stdSubmitSecond

        If isViewTimeBetween = True Then
            stdViewStartTime = ConvertTimeToSecond(viewStartTime)
            stdViewEndTime = ConvertTimeToSecond(viewEndTime)

            ' A start later than the end means the window wraps past midnight, so the end is moved
            ' into the next day. Example, with times as seconds of day: 22:00 to 02:00 gives 79200
            ' to 93600, and an item submitted at 01:00 on the day after its OrderDate scores 86400
            ' + 3600 = 90000, which falls inside.
            If viewStartTime > viewEndTime Then
                stdViewEndTime = stdViewEndTime + 86400
            End If
            stdWhere = " AND " & SUBMIT_SECOND_OF_ORDER_DATE & " >= " & stdViewStartTime & " AND " & SUBMIT_SECOND_OF_ORDER_DATE & " <= " & stdViewEndTime

        Else
            stdWhere = ""
        End If

        ' Rows are filtered by ProductLevelID, an inclusive OrderDate range, the weekday list and
        ' the optional submit window. DayOfWeek is taken from OrderDate, not from the submit time,
        ' so an item sent after midnight still counts on its order day.
        sSQL = "Insert INTO SelectOrderProcessForAverageTimeReport" & reportID & "(ProductID, " & _
                "ProductName,  ProductAmount, ProductSetType, " & _
                "SubmitOrderDateTime, FinishDateTime, " & _
                "PrinterID, ProcessStatus,  SubmitSecond, FinishSecond, ProcessTime, DayOfWeek)" & _
                " Select ProductID, ProductName, ProductAmount, ProductSetType, " & _
                "SubmitOrderDateTime, FinishDateTime, " & _
                " PrinterID, ProcessStatus, " & stdCal & ", DayOfWeek(OrderDate) " & _
                "From OrderProcessDetail Where ProductLevelID = " & productLevelID & _
                " AND OrderDate >= " & stdDateFrom & " AND " & _
                " OrderDate <= " & stdDateTo & stdDayOfWeek & stdWhere

        dbUtil.sqlExecute(sSQL, objCnn)

        sSQL = "Drop Table If Exists SummaryOrderProcessForAverageTimeReport" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)

        sSQL = "Create Table If Not Exists SummaryOrderProcessForAverageTimeReport" & reportID & "(" & _
                                             "ProductID int NOT NULL, " & _
                                             "ProductName varchar(50) NULL, " & _
                                             "TotalProductAmount decimal(10,2), " & _
                                             "TotalProcessTime int NULL, " & _
                                             "TotalRecord int NULL, " & _
                                             "DayOfWeek int NOT NULL); "

        dbUtil.sqlExecute(sSQL, objCnn)

        ' Totals per product and weekday. Rows with no FinishDateTime are left out, so unfinished
        ' items add neither amount nor time.
        sSQL = "Insert INTO SummaryOrderProcessForAverageTimeReport" & reportID & "(ProductID, " & _
                        "ProductName,  TotalProductAmount, TotalProcessTime, TotalRecord, " & _
                        "DayOfWeek) Select ProductID, ProductName, Sum(ProductAmount), " & _
                        "Sum(ProcessTime), Count(*), DayOfWeek " & _
                        "From SelectOrderProcessForAverageTimeReport" & reportID & " " & _
                        "Where NOT (FinishDateTime IS NULL) " & _
                        "Group by ProductID, ProductName, DayOfWeek "

        dbUtil.sqlExecute(sSQL, objCnn)

        ' The same totals over all weekdays, tagged with DayOfWeek 100 so that the reads below can
        ' tell them apart from the 1 to 7 rows.
        sSQL = "Insert INTO SummaryOrderProcessForAverageTimeReport" & reportID & "(ProductID, " & _
                       "ProductName,  TotalProductAmount, TotalProcessTime, TotalRecord, " & _
                       "DayOfWeek) Select ProductID, ProductName, Sum(ProductAmount), " & _
                       "Sum(ProcessTime), Count(*), 100 " & _
                       "From SelectOrderProcessForAverageTimeReport" & reportID & " " & _
                       "Where NOT (FinishDateTime IS NULL) " & _
                       "Group by ProductID, ProductName "

        dbUtil.sqlExecute(sSQL, objCnn)

        ' Make Where Condition for Filter Group , dept and Product 

        If productDeptID <> -1 Then
            ' stdDateFrom and stdDateTo are reused here for the department and group filters,
            ' because their date values are already in the insert above. A value of -1 means no
            ' filter.
            stdDateFrom = " AND pd.ProductDeptID = " & productDeptID & " "
        Else
            stdDateFrom = " "
        End If

        If productGroupID <> -1 Then
            stdDateTo = " AND pg.ProductGroupID = " & productGroupID & " "
        Else
            stdDateTo = " "
        End If


        ' The fastest products come first unless isDisplayTopAverage asks for the slowest first.
        ' Group, department and product codes break ties.
        If isDisplayTopAverage = False Then
            stdWhere = "Order by AverageProcessTime ASC, ProductGroupCode, ProductDeptCode, ProductCode "
        Else
            stdWhere = "Order by AverageProcessTime DESC, ProductGroupCode, ProductDeptCode, ProductCode "
        End If
        ' A noDisplayRecord of 0 or less returns all rows. Otherwise the LIMIT, placed after the
        ' UNION, caps the combined list, Other Product rows included.
        If noDisplayRecord > 0 Then
            stdWhere = stdWhere & " Limit 0, " & noDisplayRecord & " "
        End If

        ' The average is total seconds over total amount, so it is time per unit. Summary rows
        ' whose product has no match in Products, ProductDept and ProductGroup are dropped by the
        ' joins.
        sSQL = "Select pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, pd.ProductDeptID, " & _
                " pd.ProductDeptCode, pd.ProductDeptName, p.ProductID, p.ProductCode, p.ProductName, " & _
                " sp.TotalProductAmount, sp.TotalProcessTime, " & _
                "(sp.TotalProcessTime / sp.TotalProductAmount)  as AverageProcessTime " & _
                "From SummaryOrderProcessForAverageTimeReport" & reportID & " sp, Products p, ProductDept pd,  ProductGroup pg " & _
                "Where sp.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND  pd.ProductGroupID = pg.ProductGroupID AND sp.DayOfWeek = 100 " & stdDateFrom & stdDateTo

        ' Find Other Product
        If productGroupID = -1 And productDeptID = -1 Then
            ' Items recorded with ProductID 0 have no catalogue entry, so they are added under a
            ' placeholder group and department -1 named Other Product. This happens only when
            ' neither a group nor a department filter is set, and each distinct name becomes its
            ' own row.
            sSQL = sSQL & " UNION Select -1, '', 'Other Product', -1, '', 'Other Product', " & _
                              "sp.ProductID, '', sp.ProductName, " & _
                               " sp.TotalProductAmount, sp.TotalProcessTime, " & _
                               "(sp.TotalProcessTime / sp.TotalProductAmount)  as AverageProcessTime " & _
                               "From SummaryOrderProcessForAverageTimeReport" & reportID & " sp Where sp.ProductID = 0 AND sp.DayOfWeek = 100 "
        End If

        sSQL = sSQL & stdWhere

        dtAllAvgTime = dbUtil.List(sSQL, objCnn)

        ' Only the weekday rows, sorted so that each product's days form one contiguous block for
        ' the display loop's early exit.
        sSQL = "Select ProductID, ProductName, TotalProductAmount, TotalProcessTIme, DayOfWeek From SummaryOrderProcessForAverageTimeReport" & reportID & " Where " & _
               "DayOfWeek <> 100 Order by ProductID, ProductName, DayOfWeek "

        dtDayOfWeekAvgTime = dbUtil.List(sSQL, objCnn)

        ' The work tables are dropped only after both reads. If an earlier step throws, they stay
        ' until the next run's opening drop.
        sSQL = "Drop Table If Exists SelectOrderProcessForAverageTimeReport" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)

        sSQL = "Drop Table If Exists SummaryOrderProcessForAverageTimeReport" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)


        ' Always returns 0; the data comes back through the two ByRef tables.
        Return 0
    End Function

    ' ****************************************************************************************************************
    '  List Of Order Processing By Transaction Report
    ' ****************************************************************************************************************

    Private Shared Function CreateDataTableForListOfOrderProcessReport() As DataTable

        ' Report table for the per-transaction list. TableID is a string column although the
        ' insert passes an Integer, which the DataRow converts, and amounts and times are stored
        ' as text that is already formatted.
        Dim dtResult As DataTable = New DataTable()

        dtResult.Columns.Add("TransactionID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ComputerID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ReceiptNumber", Type.GetType("System.String"))

        dtResult.Columns.Add("ProductGroupID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ProductGroupCode", Type.GetType("System.String"))
        dtResult.Columns.Add("ProductGroupName", Type.GetType("System.String"))

        dtResult.Columns.Add("ProductDeptID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ProductDeptCode", Type.GetType("System.String"))
        dtResult.Columns.Add("ProductDeptName", Type.GetType("System.String"))

        dtResult.Columns.Add("ProductID", Type.GetType("System.Int32"))
        dtResult.Columns.Add("ProductCode", Type.GetType("System.String"))
        dtResult.Columns.Add("ProductName", Type.GetType("System.String"))

        dtResult.Columns.Add("TableID", Type.GetType("System.String"))
        dtResult.Columns.Add("TableName", Type.GetType("System.String"))
        dtResult.Columns.Add("TotalAmount", Type.GetType("System.String"))
        dtResult.Columns.Add("ProcessNo", Type.GetType("System.String"))
        dtResult.Columns.Add("ProcessAmount", Type.GetType("System.String"))
        dtResult.Columns.Add("StartTime", Type.GetType("System.String"))
        dtResult.Columns.Add("FinishTime", Type.GetType("System.String"))
        dtResult.Columns.Add("ProcessTime", Type.GetType("System.String"))
        dtResult.Columns.Add("SubmitStaffName", Type.GetType("System.String"))


        Return dtResult
    End Function

    Private Shared Sub InsertDataInListOfOrderProcessReport(ByRef dtReport As DataTable, _
        ByVal transID As Integer, ByVal transComID As Integer, ByVal receiptNo As String, _
        ByVal groupID As Integer, ByVal groupCode As String, ByVal groupName As String, _
        ByVal deptID As Integer, ByVal deptCode As String, ByVal deptName As String, _
        ByVal productID As Integer, ByVal productCode As String, ByVal productName As String, _
        ByVal tableID As Integer, ByVal tableName As String, ByVal totalAmount As String, _
        ByVal processNo As String, ByVal processAmount As String, _
        ByVal startTime As String, ByVal finishTime As String, ByVal processTime As String, _
        ByVal submitStaffName As String)

        Dim NewRow As DataRow
        ' Adds one list row. The caller passes blank strings on repeat rows, so the receipt,
        ' table, product and total each show only once per block.
        NewRow = dtReport.NewRow()

        NewRow("TransactionID") = transID
        NewRow("ComputerID") = transComID
        NewRow("ReceiptNumber") = receiptNo

        NewRow("ProductGroupID") = groupID
        NewRow("ProductGroupCode") = groupCode
        NewRow("ProductGroupName") = groupName

        NewRow("ProductDeptID") = deptID
        NewRow("ProductDeptCode") = deptCode
        NewRow("ProductDeptName") = deptName

        NewRow("ProductID") = productID
        NewRow("ProductCode") = productCode
        NewRow("ProductName") = productName

        NewRow("TableID") = tableID
        NewRow("TableName") = tableName
        NewRow("TotalAmount") = totalAmount
        NewRow("ProcessNo") = processNo
        NewRow("ProcessAmount") = processAmount
        NewRow("StartTime") = startTime
        NewRow("FinishTime") = finishTime
        NewRow("ProcessTime") = processTime
        NewRow("SubmitStaffName") = submitStaffName

        dtReport.Rows.Add(NewRow)
    End Sub

    Public Shared Function DisplayListOfOrderProcessByTransactionReport(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlClient.MySqlConnection, _
        ByVal reportID As String, ByVal productLevelID As Integer, ByVal orderDate As Date, _
        ByVal isSearchTimeBetween As Boolean, ByVal orderStartTime As Date, ByVal orderEndTime As Date, _
        ByVal productGroupID As Integer, ByVal productDeptID As Integer, ByVal productID As Integer, _
        ByRef dtReport As DataTable, ByRef strError As String) As Boolean

        ' processNo is declared outside the loop so the item counter carries from row to row
        ' within a product block; it is reset only when a new block starts.
        Dim processNo As Integer
        Try
            Dim dtListOfOrder As DataTable = New DataTable()
            Dim dtProcessTotalAmount As DataTable = New DataTable()

            ' Document type 1 is the value passed to GetDocumentHeader when building receipt
            ' numbers below.
            Dim receiptDocType As Integer = 1

            ' Create Result DataTable
            dtReport = CreateDataTableForListOfOrderProcessReport()

            ' Returns dtListOfOrder with one row per processed item, joined to the catalogue,
            ' receipt and staff data, and dtProcessTotalAmount with each product's summed amount
            ' per transaction.
            Call ListOfOrderProcessByTransaction(dbUtil, objCnn, reportID, productLevelID, orderDate, _
                                    isSearchTimeBetween, orderStartTime, orderEndTime, _
                                    productGroupID, productDeptID, productID, _
                                    dtListOfOrder, dtProcessTotalAmount)
            Dim rowIdx As Integer
            Dim i As Integer

            Dim groupCode As String
            Dim groupName As String
            Dim deptCode As String
            Dim deptName As String
            Dim productCode As String
            Dim productName As String
            Dim receiptHeader As String
            Dim displayTableName As String

            Dim strProductAmount As String
            Dim decProductAmount As Decimal

            ' Keys of the previous row. Starting at -1 makes the first row open a new transaction
            ' and a new product block, as long as no real ID is -1.
            Dim lastProductName As String = ""
            Dim lastTransID As Integer = -1
            Dim lastComputerID As Integer = -1
            Dim lastProductID As Integer = -1

            Dim strProcessNumber As String
            Dim strProcessAmount As String
            Dim strStartTime As String
            Dim strFinishTime As String
            Dim strProcessTime As String
            Dim strSubmitStaffName As String
            ' Convert DataTable
            For rowIdx = 0 To dtListOfOrder.Rows.Count - 1

                ' A change in either TransactionID or ComputerID starts a new transaction, since
                ' the pair identifies a transaction, as it does in the joins of
                ' ListOfOrderProcessByTransaction.
                If lastTransID <> dtListOfOrder.Rows(rowIdx)("TransactionID") Or lastComputerID <> dtListOfOrder.Rows(rowIdx)("ComputerID") Then
                    lastTransID = dtListOfOrder.Rows(rowIdx)("TransactionID")
                    lastComputerID = dtListOfOrder.Rows(rowIdx)("ComputerID")
                    ' Resetting the product key makes the first item of each transaction open a
                    ' product block, even when it is the same product as the last item of the
                    ' previous transaction.
                    lastProductID = -1

                    ' A transaction with a receipt gets a number built by GetDocumentHeader from
                    ' its header, year, month and ID; a ReceiptID of 0 or less shows "N/A".
                    If dtListOfOrder.Rows(rowIdx)("ReceiptID") > 0 Then

                        If Not IsDBNull(dtListOfOrder.Rows(rowIdx)("ReceiptHeader")) Then
                            receiptHeader = CType(dtListOfOrder.Rows(rowIdx)("ReceiptHeader"), String)
                        Else
                            receiptHeader = ""
                        End If
                        receiptHeader = GetDocumentHeader(receiptHeader, CType(dtListOfOrder.Rows(rowIdx)("ReceiptYear"), Integer), CType(dtListOfOrder.Rows(rowIdx)("ReceiptMonth"), Integer), CType(dtListOfOrder.Rows(rowIdx)("ReceiptID"), String), receiptDocType)
                    Else
                        receiptHeader = "N/A"
                    End If

                    If Not IsDBNull(dtListOfOrder.Rows(rowIdx)("DisplayTableName")) Then
                        displayTableName = dtListOfOrder.Rows(rowIdx)("DisplayTableName")
                    Else
                        displayTableName = ""
                    End If
                Else
                    ' Later rows of the same transaction leave the receipt and table blank, so
                    ' these print only on its first row.
                    receiptHeader = ""
                    displayTableName = ""
                End If

                ' Product blocks split when the ID or the name changes, so Other Product items,
                ' which all have ID 0, are split by name.
                If lastProductID <> dtListOfOrder.Rows(rowIdx)("ProductID") Or lastProductName <> dtListOfOrder.Rows(rowIdx)("ProductName") Then

                    lastProductID = dtListOfOrder.Rows(rowIdx)("ProductID")
                    lastProductName = dtListOfOrder.Rows(rowIdx)("ProductName")

                    groupCode = dtListOfOrder.Rows(rowIdx)("ProductGroupCode")
                    groupName = dtListOfOrder.Rows(rowIdx)("ProductGroupName")

                    deptCode = dtListOfOrder.Rows(rowIdx)("ProductDeptCode")
                    deptName = dtListOfOrder.Rows(rowIdx)("ProductDeptName")

                    productCode = dtListOfOrder.Rows(rowIdx)("ProductCode")
                    productName = dtListOfOrder.Rows(rowIdx)("ProductName")

                    decProductAmount = 0
                    ' A linear search for this transaction and product's total. A missing or NULL
                    ' total leaves 0, which displays as 0.
                    For i = 0 To dtProcessTotalAmount.Rows.Count - 1
                        If lastTransID = dtProcessTotalAmount.Rows(i)("TransactionID") And lastComputerID = dtProcessTotalAmount.Rows(i)("ComputerID") _
                            And lastProductID = dtProcessTotalAmount.Rows(i)("ProductID") And lastProductName = dtProcessTotalAmount.Rows(i)("ProductName") Then
                            If IsDBNull(dtProcessTotalAmount.Rows(i)("TotalAmount")) Then Exit For
                            decProductAmount = CType(dtProcessTotalAmount.Rows(i)("TotalAmount"), Decimal)
                            Exit For
                        End If
                    Next

                    ' Example of the format: 1234.5 shows as 1,234.5 and 2 shows as 2.
                    strProductAmount = Format(decProductAmount, "#,##0.##")
                    ' Set to 0 here so that the increment below numbers the block's first item 1.
                    ' With two rows of one product followed by one row of another, the numbers run
                    ' 1, 2, 1.
                    processNo = 0
                Else
                    ' Continuation rows of a product block leave the descriptive columns and the
                    ' total blank.
                    groupCode = ""
                    groupName = ""

                    deptCode = ""
                    deptName = ""

                    productCode = ""
                    productName = ""
                    strProductAmount = ""
                End If

                processNo = processNo + 1
                strProcessNumber = processNo

                ' Each row's own amount, unlike the block total worked out above.
                strProcessAmount = Format(dtListOfOrder.Rows(rowIdx)("ProductAmount"), "#,##0.##")

                If Not IsDBNull(dtListOfOrder.Rows(rowIdx)("SubmitOrderDateTime")) Then
                    ' Times show as hours and minutes on a 24-hour clock; a missing time shows
                    ' N/A.
                    strStartTime = Format(dtListOfOrder.Rows(rowIdx)("SubmitOrderDateTime"), "HH:mm")
                Else
                    strStartTime = "N/A"
                End If


                If Not IsDBNull(dtListOfOrder.Rows(rowIdx)("FinishDateTime")) Then
                    strFinishTime = Format(dtListOfOrder.Rows(rowIdx)("FinishDateTime"), "HH:mm")
                Else
                    strFinishTime = "N/A"
                End If

                ' ProcessTime is NULL when FinishDateTime is NULL, because SQL arithmetic with
                ' NULL yields NULL, so unfinished items show N/A.
                If Not IsDBNull(dtListOfOrder.Rows(rowIdx)("ProcessTime")) Then
                    strProcessTime = ConvertToMinuteStringFormat(CType(dtListOfOrder.Rows(rowIdx)("ProcessTime"), Integer))
                Else
                    strProcessTime = "N/A"
                End If

                ' First and last names are joined with two spaces and then trimmed, so a missing
                ' first name leaves only the last name, and a missing last name leaves only the
                ' first.
                strSubmitStaffName = ""
                If Not IsDBNull(dtListOfOrder.Rows(rowIdx)("SubmitStaffFirstName")) Then
                    strSubmitStaffName = dtListOfOrder.Rows(rowIdx)("SubmitStaffFirstName")
                End If


                If Not IsDBNull(dtListOfOrder.Rows(rowIdx)("SubmitStaffLastName")) Then
                    strSubmitStaffName = strSubmitStaffName & "  " & dtListOfOrder.Rows(rowIdx)("SubmitStaffLastName")
                End If

                strSubmitStaffName = Trim(strSubmitStaffName)

                ' The IDs come straight from the query row; the text fields are the values worked
                ' out above, which may be blank.
                Call InsertDataInListOfOrderProcessReport(dtReport, _
                        CType(dtListOfOrder.Rows(rowIdx)("TransactionID"), Integer), CType(dtListOfOrder.Rows(rowIdx)("ComputerID"), Integer), receiptHeader, _
                        CType(dtListOfOrder.Rows(rowIdx)("ProductGroupID"), Integer), groupCode, groupName, _
                        CType(dtListOfOrder.Rows(rowIdx)("ProductDeptID"), Integer), deptCode, deptName, _
                        CType(dtListOfOrder.Rows(rowIdx)("ProductID"), Integer), productCode, productName, _
                        CType(dtListOfOrder.Rows(rowIdx)("TableID"), Integer), displayTableName, strProductAmount, _
                        strProcessNumber, strProcessAmount, strStartTime, strFinishTime, strProcessTime, strSubmitStaffName)
            Next
        Catch Excep As Exception
            ' As in the average report, the exception text is returned and dtReport may be only
            ' partly filled.
            strError = Excep.ToString
            Return False
        End Try

        strError = ""
        Return True
    End Function

    Private Shared Function ListOfOrderProcessByTransaction(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlClient.MySqlConnection, _
                ByVal reportID As String, ByVal productLevelID As Integer, ByVal orderDate As Date, _
                ByVal isSearchTimeBetween As Boolean, ByVal orderStartTime As Date, ByVal orderEndTime As Date, _
                 ByVal productGroupID As Integer, ByVal productDeptID As Integer, ByVal productID As Integer, _
                 ByRef dtListOfOrder As DataTable, ByRef dtProcessTotalAmount As DataTable) As Integer

        ' Collects one order date's processed items into a work table. It builds a second work
        ' table with each involved transaction's receipt details, then joins the two to the
        ' product catalogue and the staff. It returns the joined rows and per-product totals
        ' before dropping both tables.
        Dim sSQL As String
        Dim dtProperty As DataTable
        Dim frontSystemType As Integer

        ' Table name suffix may only hold letters, digits and underscores
        reportID = Regex.Replace(If(reportID, ""), "[^0-9A-Za-z_]", "")

        ' FrontSystemType decides how a document type header is matched below: 0 takes
        ' DocumentType rows for ComputerID 0, and 1 takes rows for the computer that closed the
        ' transaction. With no Property row it counts as 0.
        sSQL = "Select FrontSystemType From Property "
        dtProperty = dbUtil.List(sSQL, objCnn)
        If dtProperty.Rows.Count = 0 Then
            frontSystemType = 0
        Else
            frontSystemType = CType(dtProperty.Rows(0).Item("FrontSystemType"), Integer)
        End If

        Dim stdViewStartTime As Integer
        Dim stdViewEndTime As Integer

        Dim stdOrderDate As String

        Dim stdFinishSecond As String
        Dim stdSubmitSecond As String

        Dim stdCal As String
        Dim stdWhere As String

        ' Convert Search Date To Standard Date
        stdOrderDate = FormatDateForMySQL(orderDate)

        ' Dropping first clears anything left under this reportID by an earlier run.
        sSQL = "Drop Table If Exists OrderProcessListByTransactionReport" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)

        sSQL = "Create Table If Not Exists OrderProcessListByTransactionReport" & reportID & "(" & _
                            "TransactionID int NOT NULL, " & _
                            "ComputerID int NOT NULL, " & _
                            "ProductID int NOT NULL, " & _
                            "ProductName varchar(50) NULL, " & _
                            "ProductAmount decimal(10,2), " & _
                            "ProductSetType int, " & _
                            "SubmitOrderDateTime datetime NULL, " & _
                            "FinishDateTime datetime NULL, " & _
                            "PrinterID int, " & _
                            "ProcessStatus int, " & _
                            "ProcessTime int NULL, " & _
                            "ProcessID int NOT NULL, " & _
                            "SubProcessID int NOT NULL, " & _
                            "SubmitOrderStaffID int NOT NULL, " & _
                            "FinishStaffID int NOT NULL, " & _
                            "TableID int NOT NULL, " & _
                            "DisplayTableName varchar(200) NULL); "

        dbUtil.sqlExecute(sSQL, objCnn)

        stdFinishSecond = "(((To_Days(FinishDateTime) - To_Days(SubmitOrderDateTime)) * 86400) +  Time_To_Sec(FinishDateTime)) "
        stdSubmitSecond = "Time_To_Sec(SubmitOrderDateTime)"

        ' Only the elapsed seconds are stored in this report; the finish expression counts a
        ' finish on a later day in the same way as in the average report.
        stdCal = stdFinishSecond & " - " & stdSubmitSecond

        If isSearchTimeBetween = True Then
            stdViewStartTime = ConvertTimeToSecond(orderStartTime)
            stdViewEndTime = ConvertTimeToSecond(orderEndTime)

            ' The same midnight wrap as in the average report: a start after the end moves the end
            ' into the next day.
            If orderStartTime > orderEndTime Then
                stdViewEndTime = stdViewEndTime + 86400
            End If
            stdWhere = " AND " & SUBMIT_SECOND_OF_ORDER_DATE & " >= " & stdViewStartTime & " AND " & _
                        SUBMIT_SECOND_OF_ORDER_DATE & " <= " & stdViewEndTime

        Else
            stdWhere = ""
        End If

        ' Unlike the average report, this copies a single OrderDate and keeps unfinished items,
        ' whose ProcessTime is NULL.
        sSQL = "Insert INTO OrderProcessListByTransactionReport" & reportID & "(TransactionID, " & _
                 " ComputerID, ProductID, ProductName, ProductAmount, ProductSetType,  SubmitOrderDateTime, FinishDateTime, " & _
                 "PrinterID, ProcessStatus, ProcessTime,  ProcessID, SubProcessID, " & _
                 "SubmitOrderStaffID, FinishStaffID, TableID, DisplayTableName) " & _
                 "Select TransactionID, ComputerID, ProductID, ProductName, ProductAmount, ProductSetType, " & _
                 " SubmitOrderDateTime, FinishDateTime,  PrinterID, ProcessStatus, " & stdCal & ", ProcessID, SubProcessID, " & _
                 " SubmitOrderStaffID, FinishStaffID, TableID, DisplayTableName From OrderProcessDetail " & _
                 "Where ProductLevelID = " & productLevelID & " AND OrderDate = " & stdOrderDate & stdWhere

        dbUtil.sqlExecute(sSQL, objCnn)

        sSQL = "Drop Table If Exists SelectTransactionProcessForListByTransactionReport" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)

        sSQL = "Create Table If Not Exists SelectTransactionProcessForListByTransactionReport" & reportID & "(" & _
                            "TransactionID int NOT NULL, " & _
                            "ComputerID int NOT NULL, " & _
                            "DocType int NOT NULL, " & _
                            "ReceiptHeader varchar(50) NULL, " & _
                            "ReceiptYear int NOT NULL, " & _
                            "ReceiptMonth int NOT NULL, " & _
                            "ReceiptID int NOT NULL, " & _
                            "TransactionStatusID int NOT NULL); "

        dbUtil.sqlExecute(sSQL, objCnn)

        ' stdWhere is reused here for the DocumentType match, after serving as the time filter
        ' above.
        If frontSystemType = 0 Then
            stdWhere = " AND dt.ComputerID = 0 "
        ElseIf frontSystemType = 1 Then
            stdWhere = " AND dt.ComputerID = ot.CloseComputerID "
        End If


        ' The first half takes transactions with a receipt year and month and adds the document
        ' header in language 1. The second half takes transactions with year and month both 0 and
        ' gives them an empty header. UNION drops duplicate rows. A transaction that fits neither
        ' half is absent, and its items then fall out of the inner join below.
        sSQL = "Insert INTO SelectTransactionProcessForListByTransactionReport" & reportID & "(TransactionID, " & _
                            " ComputerID, DocType, ReceiptHeader, ReceiptYear, ReceiptMonth, ReceiptID, " & _
                            "TransactionStatusID) " & _
                            "Select Distinct ot.TransactionID, ot.ComputerID, ot.DocType, dt.DocumentTypeHeader, " & _
                            " ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, ot.TransactionStatusID " & _
                            "From OrderProcessListByTransactionReport" & reportID & " sp, OrderTransaction ot, " & _
                            " DocumentType dt Where sp.TransactionID = ot.TransactionID AND " & _
                            "sp.ComputerID = ot.ComputerID AND " & _
                            " ot.DocType = dt.DocumentTypeID AND dt.LangID = 1 AND ot.ReceiptYear <> 0 AND " & _
                            " ot.ReceiptMonth <> 0 " & stdWhere & _
                            " UNION Select Distinct ot.TransactionID, ot.ComputerID, ot.DocType, '', " & _
                            " ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, ot.TransactionStatusID " & _
                            "From OrderProcessListByTransactionReport" & reportID & " sp, OrderTransaction ot " & _
                            "Where sp.TransactionID = ot.TransactionID AND " & _
                            "sp.ComputerID = ot.ComputerID AND " & _
                            " ot.ReceiptYear = 0 AND ot.ReceiptMonth = 0 "

        dbUtil.sqlExecute(sSQL, objCnn)


        ' stdOrderDate, stdFinishSecond and stdSubmitSecond are reused as the department, group
        ' and product filters; -1 turns each one off.
        If productDeptID <> -1 Then
            stdOrderDate = " AND pd.ProductDeptID = " & productDeptID & " "
        Else
            stdOrderDate = " "
        End If

        If productGroupID <> -1 Then
            stdFinishSecond = " AND pg.ProductGroupID = " & productGroupID & " "
        Else
            stdFinishSecond = " "
        End If

        If productID <> -1 Then
            stdSubmitSecond = " AND p.ProductID = " & productID & " "
        Else
            stdSubmitSecond = " "
        End If

        ' Catalogue items (ProductID not 0) are joined to their product, department, group and
        ' selected transaction. The staff join is an outer join, so an unknown submit staff member
        ' leaves the name columns NULL instead of dropping the row.
        sSQL = "Select pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, pd.ProductDeptID, " & _
                " pd.ProductDeptCode, pd.ProductDeptName, p.ProductCode, ot.ReceiptHeader, ot.ReceiptYear, " & _
                " ot.ReceiptMonth, ot.ReceiptID, ot.TransactionstatusID, s.StaffCode as SubmitStaffCode, " & _
                " s.StaffFirstName as SubmitStaffFirstName, s.StaffLastName as SubmitStaffLastName, sp.* From OrderProcessListByTransactionReport" & reportID & " sp INNER JOIN Products p ON " & _
                " sp.ProductID = p.ProductID INNER JOIN ProductDept pd ON " & _
                " p.ProductDeptID = pd.ProductDeptID INNER JOIN ProductGroup pg ON " & _
                " pd.ProductGroupID = pg.ProductGroupID INNER JOIN SelectTransactionProcessForListByTransactionReport" & reportID & " ot ON " & _
                " sp.TransactionID = ot.TransactionID AND sp.ComputerID = ot.ComputerID " & _
                " LEFT OUTER JOIN Staffs s ON s.StaffID = sp.SubmitOrderStaffID Where sp.ProductID <> 0 " & stdOrderDate & stdFinishSecond & stdSubmitSecond

        ' ProductID 0 items are added as Other Product only when no group, department or product
        ' filter is set. Their leading literal columns line up by position with the first SELECT.
        If productGroupID = -1 And productDeptID = -1 And productID = -1 Then
            sSQL = sSQL & " UNION Select -1, '', 'Other Product', -1, '', 'Other Product', '', " & _
                " ot.ReceiptHeader, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, " & _
                " ot.TransactionstatusID, s.StaffCode as SubmitStaffCode, " & _
                " s.StaffFirstName as SubmitStaffFirstName, s.StaffLastName as SubmitStaffLastName, sp.* From OrderProcessListByTransactionReport" & reportID & " sp INNER JOIN " & _
                " SelectTransactionProcessForListByTransactionReport" & reportID & " ot ON " & _
                " sp.TransactionID = ot.TransactionID AND sp.ComputerID = ot.ComputerID " & _
                " LEFT OUTER JOIN Staffs s ON s.StaffID = sp.SubmitOrderStaffID Where sp.ProductID = 0 "
        End If

        ' This Order by covers both halves of the UNION. The display loop groups rows only by
        ' comparing each row with the one before it, so it depends on this order. TransactionID
        ' and ComputerID keep the rows of transactions without a receipt (all 0) apart.
        sSQL = sSQL & " Order by ReceiptYear, ReceiptMonth, ReceiptID, TransactionID, ComputerID, ProductID, SubmitOrderDateTime, ProcessID, SubProcessID "

        dtListOfOrder = dbUtil.List(sSQL, objCnn)

        ' Totals of ProductAmount per transaction and product, including unfinished items. The
        ' display loop matches them on TransactionID, ComputerID, ProductID and ProductName.
        sSQL = "Select TransactionID, ComputerID, ProductID, ProductName, Sum(ProductAmount) as TotalAmount " & _
               "From OrderProcessListByTransactionReport" & reportID & " Group by TransactionID, ComputerID, " & _
               "ProductID, ProductName Order by TransactionID, ComputerID, ProductID, ProductName "

        dtProcessTotalAmount = dbUtil.List(sSQL, objCnn)

        ' Dropped after both reads; if an earlier step throws, the tables stay until the next
        ' run's opening drop.
        sSQL = "Drop Table If Exists OrderProcessListByTransactionReport" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)

        sSQL = "Drop Table If Exists SelectTransactionProcessForListByTransactionReport" & reportID & ";"
        dbUtil.sqlExecute(sSQL, objCnn)

        ' Always returns 0; the results come back through the ByRef tables.
        Return 0
    End Function

End Class
