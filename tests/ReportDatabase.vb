' The test database: a connection to it, cleared and filled with the products, staff and document
' headers that every test shares, and the rows that each test adds.
Imports MySql.Data.MySqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module ReportDatabase

    Public ReadOnly DbUtil As POSMySQL.POSControl.CDBUtil = New POSMySQL.POSControl.CDBUtil()
    Private processID As Integer

    Public Function OpenCleanDatabase() As MySqlConnection
        Dim objCnn As MySqlConnection = New MySqlConnection(If(Environment.GetEnvironmentVariable("POS_DB_CONNECTION"), _
            "Server=localhost;Database=posreport;User ID=pos;Password=pos"))
        objCnn.Open()
        For Each table As String In {"OrderProcessDetail", "OrderTransaction", "DocumentType", "Property", "Staffs", "Products", "ProductDept", "ProductGroup"}
            Execute(objCnn, "Delete From " & table)
        Next
        ' Groups 1 Food and 2 Drinks; depts 10 Grill and 11 Pastry in Food, 20 Bar in Drinks.
        Execute(objCnn, "Insert INTO ProductGroup VALUES (@p0, 1, @p1, @p2), (@p3, 1, @p4, @p5)", 1, "G1", "Food", 2, "G2", "Drinks")
        Execute(objCnn, "Insert INTO ProductDept VALUES (@p0, @p1, @p2, @p3), (@p4, @p5, @p6, @p7), (@p8, @p9, @p10, @p11)", _
            10, 1, "D10", "Grill", 11, 1, "D11", "Pastry", 20, 2, "D20", "Bar")
        Execute(objCnn, "Insert INTO Products VALUES (@p0, @p1, @p2, @p3), (@p4, @p5, @p6, @p7), (@p8, @p9, @p10, @p11), (@p12, @p13, @p14, @p15)", _
            101, 10, "P101", "Steak", 102, 10, "P102", "Burger", 111, 11, "P111", "Cake", 201, 20, "P201", "Mojito")
        Execute(objCnn, "Insert INTO Staffs VALUES (@p0, @p1, @p2, @p3), (@p4, @p5, @p6, @p7)", 1, "S1", "Anna", "Lee", 2, "S2", "Ben", DBNull.Value)
        Execute(objCnn, "Insert INTO Property VALUES (@p0)", 0)
        Execute(objCnn, "Insert INTO DocumentType VALUES (@p0, @p1, @p2, @p3), (@p4, @p5, @p6, @p7)", 1, 1, 0, "RC", 1, 1, 3, "KC")
        Return objCnn
    End Function

    Public Sub Execute(ByVal objCnn As MySqlConnection, ByVal sSQL As String, ByVal ParamArray values() As Object)
        Using cmd As MySqlCommand = New MySqlCommand(sSQL, objCnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' A transaction of ComputerID 1, closed on closeComputerID; receiptID 0 for none.
    ''' </summary>
    Public Sub AddTransaction(ByVal objCnn As MySqlConnection, ByVal transactionID As Integer, ByVal receiptID As Integer, _
        Optional ByVal closeComputerID As Integer = 1)
        Dim receiptYear As Integer = If(receiptID > 0, 2026, 0)
        Dim receiptMonth As Integer = If(receiptID > 0, 12, 0)
        Execute(objCnn, "Insert INTO OrderTransaction VALUES (@p0, 1, @p1, 1, @p2, @p3, @p4, 2)", _
            transactionID, closeComputerID, receiptYear, receiptMonth, receiptID)
    End Sub

    ''' <summary>
    ''' An item of product level 1, ordered on the day of its submit time unless orderDate is given.
    ''' A finish of Nothing leaves FinishDateTime empty.
    ''' </summary>
    Public Sub AddItem(ByVal objCnn As MySqlConnection, ByVal transactionID As Integer, ByVal productID As Integer, _
        ByVal productName As String, ByVal amount As Decimal, ByVal submit As Date, ByVal finish As Date?, _
        Optional ByVal orderDate As Date? = Nothing, Optional ByVal staffID As Integer = 1, Optional ByVal tableName As String = "T5")
        processID += 1
        Execute(objCnn, "Insert INTO OrderProcessDetail (TransactionID, ComputerID, ProcessID, SubProcessID, ProductLevelID, " & _
            "OrderDate, ProductID, ProductName, ProductAmount, SubmitOrderDateTime, FinishDateTime, SubmitOrderStaffID, TableID, " & _
            "DisplayTableName) VALUES (@p0, 1, @p1, 0, 1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 5, @p9)", _
            transactionID, processID, If(orderDate, submit.Date), productID, productName, amount, submit, _
            If(finish.HasValue, CObj(finish.Value), DBNull.Value), staffID, tableName)
    End Sub

End Module
