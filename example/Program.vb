' Runs both kitchen reports on the database that the setting POS_DB_CONNECTION names (by default
' the local posreport database) and prints their rows.
' Usage: dotnet run --project example -- DATE_FROM DATE_TO ORDER_DATE   (dates as yyyy-MM-dd)
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports POSOrderProcessReport

Module Program

    Sub Main(ByVal args As String())
        Dim connectionString As String = If(Environment.GetEnvironmentVariable("POS_DB_CONNECTION"), _
            "Server=localhost;Database=posreport;User ID=pos;Password=pos")
        ' One CDBUtil runs the SQL of both reports on objCnn, so the connection must already be
        ' open when either report is called.
        Dim dbUtil As POSControl.CDBUtil = New POSControl.CDBUtil()
        ' Both reports fill dtReport and strError, and the second call reuses them, so each result
        ' is printed before the next report runs.
        Dim dtReport As DataTable = Nothing
        Dim strError As String = ""

        Using objCnn As MySqlConnection = New MySqlConnection(connectionString)
            objCnn.Open()

            ' args must hold three dates: args(0) and args(1) bound the average time report, and
            ' args(2) is the one order date of the transaction list.
            Console.WriteLine("Order process average time, " & args(0) & " to " & args(1) & ", slowest first:")
            ' An empty weekday list, no time window, -1 for group and dept and 0 records leave the
            ' report unfiltered and unlimited, as the tests' defaults show.
            If OrderProcessReport.DisplayOrderProcessAverageTimeReport(dbUtil, objCnn, "example", 1, CDate(args(0)), CDate(args(1)), _
                    "", False, Nothing, Nothing, -1, -1, True, 0, dtReport, strError) Then
                PrintRows(dtReport)
            Else
                Console.WriteLine(strError)
            End If

            Console.WriteLine()
            Console.WriteLine("List of order processing by transaction, " & args(2) & ":")
            ' -1 for group, dept and product means no filter.
            If OrderProcessReport.DisplayListOfOrderProcessByTransactionReport(dbUtil, objCnn, "example", 1, CDate(args(2)), _
                    False, Nothing, Nothing, -1, -1, -1, dtReport, strError) Then
                PrintRows(dtReport)
            Else
                Console.WriteLine(strError)
            End If
        End Using
    End Sub

    Private Sub PrintRows(ByVal dtReport As DataTable)
        Console.WriteLine(String.Join(" | ", dtReport.Columns.Cast(Of DataColumn)().Select(Function(column) column.ColumnName)))
        For Each row As DataRow In dtReport.Rows
            Console.WriteLine(String.Join(" | ", row.ItemArray))
        Next
    End Sub

End Module
