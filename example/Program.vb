' The report page's part: prints the sale report by new group of one shop as HTML, then the payments and the credit money.
' Usage: dotnet run --project example -- NewGroupTypeID ShopID StartDate EndDate   (dates yyyy-MM-dd, EndDate not included)
' The connection string is REPORT_DB_CONNECTION, by default the server that scripts/start-db.sh starts.
Module Program
    Sub Main(ByVal args As String())
        Dim shopID = CInt(args(1))
        Dim startDate = "'" & Date.Parse(args(2)).ToString("yyyy-MM-dd") & "'"
        Dim endDate = "'" & Date.Parse(args(3)).ToString("yyyy-MM-dd") & "'"
        Using cnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("REPORT_DB_CONNECTION"), "Server=127.0.0.1;Port=3307;Database=pos;Uid=root;Pwd="))
            cnn.Open()
            Dim report As New ReportClass
            Dim output As String = "", html As String = ""
            Dim grandTotal, vatTotal As Double
            Dim graph As DataSet = Nothing, payments As DataTable = Nothing, creditMoney As DataTable = Nothing
            Dim rows = report.SaleReportByNewGroup_Summary(CInt(args(0)), output, grandTotal, vatTotal, graph, payments, creditMoney, startDate, endDate, shopID, 0, 0, cnn)
            report.GenOutputSaleByDept_Summary(html, grandTotal, vatTotal, True, "#cccccc", "#eeeeee", rows, payments, creditMoney, shopID, startDate, endDate, cnn)
            Console.WriteLine("<table>" & html)
            PrintRows("Payments", payments)
            PrintRows("Credit money", creditMoney)
        End Using
    End Sub

    Private Sub PrintRows(ByVal title As String, ByVal table As DataTable)
        Console.WriteLine()
        Console.WriteLine(title & ": " & String.Join(vbTab, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each row As DataRow In table.Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
    End Sub
End Module
