''' <summary>
''' Checks what SaleReportByNewGroup_Summary returns for group type 1 over the sales of
''' TestData.AddSales, including how product VAT and service charge are shared among lines. It also
''' checks that the report's work tables leave the connection, that four connections can run it at
''' once, that shop 1's copy tables are read when its property says so, and that a bill ID narrows
''' the report while shop 0 with no dates empties it.
''' </summary>
Public Class SaleReportTests
    <Fact>
    Public Sub ReportsEachProductOfTheGroupTypeWithItsShares()
        Using cnn = Connect()
            Reset(cnn)
            AddSales(cnn, "")
            Dim payments As DataTable = Nothing, creditMoney As DataTable = Nothing
            Dim rows = Report(cnn, 1, StartDate, EndDate, payments, creditMoney)

            ' Tea is of group type 2, the Coffee line of status 3 is left out, and bill 3 falls
            ' after EndDate, so only Coffee and Cake remain.
            Assert.Equal(2, rows.Rows.Count)
            Dim coffee = rows.Rows(0), cake = rows.Rows(1)
            Assert.Equal("S01 Main Shop Drinks P01 Coffee", String.Join(" ", coffee("ProductLevelCode"), coffee("ProductLevelName"), coffee("ProductGroupName"), coffee("ProductDeptCode"), coffee("ProductDeptName")))
            Assert.Equal("Bakery P02 Cake", String.Join(" ", cake("ProductGroupName"), cake("ProductDeptCode"), cake("ProductDeptName")))
            Const columns = "Amount,TotalRetailPrice,MemberDiscount,ProductVAT,SalePriceBeforeVAT,ServiceCharge,ServiceChargeVAT"
            ' Bill 1's product VAT 14 (15.05 less 1.05) is shared by sale prices 90, 50 and 60,
            ' giving Coffee 6.3 and Cake 3.5; Coffee adds bill 2's 3.5, and SalePriceBeforeVAT is
            ' the sale price less that VAT.
            AssertValues(coffee, columns, 3, 150, 10, 6.3 + 3.5, 83.7 + 46.5, 10, 0.7)
            AssertValues(cake, columns, 1, 50, 0, 3.5, 46.5, 5, 0.35)

            ' Cash is bills 1 and 2, 116.05 + 50, while bill 3's 99 is outside the dates.
            Assert.Equal(2, payments.Rows.Count)
            Assert.Equal("Cash", CStr(payments.Rows(0)("PayTypeName")))
            AssertValues(payments.Rows(0), "TotalPay", 116.05 + 50)
            AssertValues(payments.Rows(1), "PayTypeID,TotalPay", 2, 100)
            ' Only the credit money paid in cash with status 2, 30 + 20, is counted; the card
            ' payment of status 1 is not.
            Assert.Equal(1, creditMoney.Rows.Count)
            Assert.Equal("Cash", CStr(creditMoney.Rows(0)("PayTypeName")))
            AssertValues(creditMoney.Rows(0), "TotalPay", 50)

            ' The work tables are gone from this connection when a table of their name can be made again.
            For Each workTable In {"DummySaleReport", "DummySaleBeforeVAT", "DummyServiceCharge"}
                Exec(cnn, "CREATE TEMPORARY TABLE " & workTable & " (x int)")
            Next
        End Using
    End Sub

    <Fact>
    Public Sub RunsAtOnceOnOtherConnectionsKeepTheirOwnWorkTables()
        Using cnn = Connect()
            Reset(cnn)
            AddSales(cnn, "")
        End Using
        ' Four users at once, each running the report of one bill ten times: bill 1 sells 3 in group type 1, bill 2 sells 1.
        Dim users = Enumerable.Range(0, 4).Select(Function(user) Task.Factory.StartNew(
            Function()
                Dim sold = ""
                ' Each task opens its own connection and reports bill user Mod 2 + 1 of computer
                ' 1, so users 0 and 2 get bill 1 (Coffee 2 + Cake 1 = 3) and users 1 and 3 get
                ' bill 2.
                Using cnn = Connect()
                    For run As Integer = 1 To 10
                        Dim payments As DataTable = Nothing, creditMoney As DataTable = Nothing
                        sold &= CDbl(Report(cnn, 1, StartDate, EndDate, payments, creditMoney, user Mod 2 + 1, 1).Compute("SUM(Amount)", "")) & " "
                    Next
                End Using
                Return sold
            End Function, TaskCreationOptions.LongRunning)).ToArray()
        ' LongRunning gives each task its own thread, so the reports overlap, and a run that saw
        ' another bill's rows would break its string of ten equal sums.
        Assert.Equal({"3", "1", "3", "1"}.Select(Function(amount) String.Concat(Enumerable.Repeat(amount & " ", 10))), users.Select(Function(user) user.Result))
    End Sub

    <Fact>
    Public Sub ReadsTheShopsCopyTablesWhenPreferenceOneSaysSo()
        Using cnn = Connect()
            Reset(cnn)
            Exec(cnn, "UPDATE Property SET ImportDataToCopyTable=1 WHERE PropertyID=1")
            For Each table In {"OrderTransaction", "OrderDetail", "OrderDiscountDetail", "PayDetail", "PayByCreditMoney"}
                ' Shop 1's copy tables take the suffix 0001 and the plain tables' structure, and
                ' they receive the usual sales.
                Exec(cnn, "CREATE TABLE " & table & "0001 LIKE " & table)
            Next
            AddSales(cnn, "0001")
            ' Bill 4 (Cake 7 for 70) goes only into the plain tables, and the results below match
            ' the copy tables' sales alone.
            AddBill(cnn, "", 4, 1, "2026-12-01", 0, 0, 0)
            AddLine(cnn, "", 4, 1, 2, 1, 7, 70, 0, 0)
            AddPay(cnn, "", 4, 1, 1, 70)
            Dim payments As DataTable = Nothing, creditMoney As DataTable = Nothing
            Dim rows = Report(cnn, 1, StartDate, EndDate, payments, creditMoney)

            Assert.Equal(2, rows.Rows.Count)
            AssertValues(rows.Rows(1), "Amount", 1)
            AssertValues(payments.Rows(0), "TotalPay", 116.05 + 50)
            AssertValues(creditMoney.Rows(0), "TotalPay", 50)
        End Using
    End Sub

    <Fact>
    Public Sub OneBillKeepsOnlyItAndNoShopNorDatesKeepsNothing()
        Using cnn = Connect()
            Reset(cnn)
            AddSales(cnn, "")
            Dim payments As DataTable = Nothing, creditMoney As DataTable = Nothing
            ' Bill 2 of computer 1 alone, which is one Coffee at 50 paid 50 in cash.
            Dim rows = Report(cnn, 1, StartDate, EndDate, payments, creditMoney, 2, 1)
            Assert.Equal(1, rows.Rows.Count)
            AssertValues(rows.Rows(0), "Amount,TotalRetailPrice", 1, 50)
            Assert.Equal(1, payments.Rows.Count)
            AssertValues(payments.Rows(0), "TotalPay", 50)

            rows = Report(cnn, 0, "", "", payments, creditMoney)
            Assert.Equal(0, rows.Rows.Count)
            Assert.Equal(0, creditMoney.Rows.Count)
        End Using
    End Sub
End Class
