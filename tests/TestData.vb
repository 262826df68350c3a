' Rows for the tests: they all share the one database's rows, so no test runs beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests call Reset, then AddSales or AddBill, AddLine and AddPay, then Report; every helper works
''' on an open connection from Connect, which the caller disposes.
''' </summary>
Public Module TestData
    ''' <summary>
    ''' The dates keep their single quotes, as Program.Main also wraps them, and AddSales' bill 3 on
    ''' 5 December falls after EndDate.
    ''' </summary>
    Public Const StartDate As String = "'2026-12-01'"
    Public Const EndDate As String = "'2026-12-03'"

    Public Function Connect() As MySqlConnection
        ' Uses the same variable and default server as Program.Main, so the tests and the example
        ' reach one database.
        Dim cnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("REPORT_DB_CONNECTION"), "Server=127.0.0.1;Port=3307;Database=pos;Uid=root;Pwd="))
        cnn.Open()
        Return cnn
    End Function

    Public Sub Exec(ByVal cnn As MySqlConnection, ByVal sql As String, ByVal ParamArray values() As Object)
        Dim cmd As New MySqlCommand(sql, cnn)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        cmd.ExecuteNonQuery()
    End Sub

    ' Empties the database and adds one shop, products in groups 1 and 2 of type 1 and group 3 of type 2, and two pay types.
    Public Sub Reset(ByVal cnn As MySqlConnection)
        ' Only rows are deleted, so these tables must already exist.
        For Each table In {"Property", "ProductLevel", "ProductDept", "Products", "ProductNewGroup", "ProductNewGroupMapping", "PayType", "OrderTransaction", "OrderDetail", "OrderDiscountDetail", "PayDetail", "PayByCreditMoney"}
            Exec(cnn, "DELETE FROM " & table)
        Next
        ' The copy tables are dropped rather than emptied, so the copy-table test can create them
        ' again, and IF EXISTS lets this pass when they are absent.
        Exec(cnn, "DROP TABLE IF EXISTS OrderTransaction0001, OrderDetail0001, OrderDiscountDetail0001, PayDetail0001, PayByCreditMoney0001")
        ' This is shop 1's property row, whose ImportDataToCopyTable the copy-table test turns on
        ' later by an update.
        Exec(cnn, "INSERT INTO Property VALUES (1, 0)")
        Exec(cnn, "INSERT INTO ProductLevel VALUES (1, 'S01', 'Main Shop', 1)")
        Exec(cnn, "INSERT INTO ProductDept VALUES (1, 'D1'), (2, 'D2'), (3, 'D3')")
        Exec(cnn, "INSERT INTO Products VALUES (1, 1, 'P01', 'Coffee'), (2, 2, 'P02', 'Cake'), (3, 3, 'P03', 'Tea')")
        ' Tea's group G3 is of type 2, so the report for type 1 never shows it.
        Exec(cnn, "INSERT INTO ProductNewGroup VALUES (1, 1, 'G1', 'Drinks', 1), (2, 1, 'G2', 'Bakery', 2), (3, 2, 'G3', 'Other type', 1)")
        Exec(cnn, "INSERT INTO ProductNewGroupMapping VALUES (1, 'D1'), (2, 'D2'), (3, 'D3')")
        Exec(cnn, "INSERT INTO PayType VALUES (1, 'Cash', 1, 1, 0), (2, 'Card', 1, 1, 0)")
    End Sub

    Public Sub AddBill(ByVal cnn As MySqlConnection, ByVal copy As String, ByVal id As Integer, ByVal shop As Integer, ByVal saleDate As String, ByVal serviceCharge As Double, ByVal serviceChargeVAT As Double, ByVal transactionVAT As Double)
        ' ReceiptID repeats the bill ID, and ComputerID is always 1, the computer ID the
        ' concurrency test passes.
        Exec(cnn, "INSERT INTO OrderTransaction" & copy & " (TransactionID, ComputerID, ShopID, SaleDate, ReceiptID, TransactionStatusID, NoCustomer, ServiceCharge, ServiceChargeVAT, TransactionVAT) VALUES (@p0, 1, @p1, @p2, @p0, 2, 1, @p3, @p4, @p5)", id, shop, saleDate, serviceCharge, serviceChargeVAT, transactionVAT)
    End Sub

    ' A VAT-included line: TotalPrice = TotalRetailPrice, SalePrice after the member discount.
    Public Sub AddLine(ByVal cnn As MySqlConnection, ByVal copy As String, ByVal id As Integer, ByVal line As Integer, ByVal product As Integer, ByVal status As Integer, ByVal amount As Double, ByVal retail As Double, ByVal memberDiscount As Double, ByVal hasServiceCharge As Integer)
        Exec(cnn, "INSERT INTO OrderDetail" & copy & " (OrderDetailID, TransactionID, ComputerID, ProductID, OrderStatusID, VATType, HasServiceCharge, Amount) VALUES (@p0, @p1, 1, @p2, @p3, 1, @p4, @p5)", line, id, product, status, hasServiceCharge, amount)
        ' The discount row shares OrderDetailID, TransactionID and ComputerID with its line; for
        ' example, retail 100 with discount 10 gives TotalPrice 100 and SalePrice 90.
        Exec(cnn, "INSERT INTO OrderDiscountDetail" & copy & " (OrderDetailID, TransactionID, ComputerID, TotalRetailPrice, TotalPrice, SalePrice, MemberDiscount) VALUES (@p0, @p1, 1, @p2, @p2, @p3, @p4)", line, id, retail, retail - memberDiscount, memberDiscount)
    End Sub

    Public Sub AddPay(ByVal cnn As MySqlConnection, ByVal copy As String, ByVal id As Integer, ByVal payID As Integer, ByVal payType As Integer, ByVal amount As Double)
        Exec(cnn, "INSERT INTO PayDetail" & copy & " (PayDetailID, TransactionID, ComputerID, PayTypeID, Amount) VALUES (@p0, @p1, 1, @p2, @p3)", payID, id, payType, amount)
    End Sub

    ' Shop 1, 1 to 2 December: bill 1 (Coffee with a member discount, Cake, Tea of the other group type, a voided Coffee,
    ' service charge 15 + VAT 1.05 on Coffee and Cake, product VAT 14) and bill 2 (Coffee, VAT 3.50);
    ' bill 3 on 5 December is outside; credit money 30 + 20 paid by cash (status 2) and 99 by card of status 1.
    Public Sub AddSales(ByVal cnn As MySqlConnection, ByVal copy As String)
        ' TransactionVAT 15.05 is product VAT 14 plus service-charge VAT 1.05.
        AddBill(cnn, copy, 1, 1, "2026-12-01", 15, 1.05, 15.05)
        AddLine(cnn, copy, 1, 1, 1, 1, 2, 100, 10, 1)
        AddLine(cnn, copy, 1, 2, 2, 1, 1, 50, 0, 1)
        AddLine(cnn, copy, 1, 3, 3, 1, 1, 60, 0, 0)
        ' Status 3 marks the voided Coffee, whose 500 stays out of every total although it has
        ' HasServiceCharge 1.
        AddLine(cnn, copy, 1, 4, 1, 3, 5, 500, 0, 1)
        AddPay(cnn, copy, 1, 1, 1, 116.05)
        AddPay(cnn, copy, 1, 2, 2, 100)
        AddBill(cnn, copy, 2, 1, "2026-12-02", 0, 0, 3.5)
        AddLine(cnn, copy, 2, 1, 1, 1, 1, 50, 0, 0)
        AddPay(cnn, copy, 2, 1, 1, 50)
        AddBill(cnn, copy, 3, 1, "2026-12-05", 0, 0, 0)
        AddLine(cnn, copy, 3, 1, 2, 1, 9, 99, 0, 0)
        AddPay(cnn, copy, 3, 1, 1, 99)
        ' Of these three credit money payments inside the dates, only the cash ones of status 2,
        ' 30 + 20, appear in the report.
        Exec(cnn, "INSERT INTO PayByCreditMoney" & copy & " (PayID, ShopID, PayDate, PayTypeID, CreditMoneyStatusID, PayAmount) VALUES (1, 1, '2026-12-01', 1, 2, 30), (2, 1, '2026-12-02', 1, 2, 20), (3, 1, '2026-12-02', 2, 1, 99)")
    End Sub

    ' Calls the sale report for group type 1 as the report page does.
    Public Function Report(ByVal cnn As MySqlConnection, ByVal shop As Integer, ByVal startDate As String, ByVal endDate As String, ByRef payments As DataTable, ByRef creditMoney As DataTable, Optional ByVal transactionID As Integer = 0, Optional ByVal computerID As Integer = 0) As DataTable
        Dim output As String = ""
        Dim total, vat As Double
        Dim graph As DataSet = Nothing
        ' Passes group type 1 and drops the output text, totals and graph that the call sets,
        ' while payments and creditMoney come back through ByRef.
        Return New ReportClass().SaleReportByNewGroup_Summary(1, output, total, vat, graph, payments, creditMoney, startDate, endDate, shop, transactionID, computerID, cnn)
    End Function

    Public Sub AssertValues(ByVal row As DataRow, ByVal columns As String, ByVal ParamArray expected() As Double)
        Dim names = columns.Split(","c)
        For i As Integer = 0 To names.Length - 1
            ' Values pair with names by position and must match within 0.005, so expected must
            ' hold at least as many values as names.
            Assert.True(Math.Abs(expected(i) - CDbl(row(names(i)))) < 0.005, names(i) & ": expected " & expected(i) & ", got " & row(names(i)).ToString())
        Next
    End Sub
End Module
