Imports System.Text.RegularExpressions

Public Class HtmlReportTests
    ''' <summary>
    ''' Fetches group type 1's rows, payments and credit money through TestData.Report, then lets
    ''' GenOutputSaleByDept_Summary write the HTML into outString, with #cccccc and #eeeeee as the
    ''' row colours.
    ''' </summary>
    Private Shared Function Html(ByVal cnn As MySqlConnection, ByVal shop As Integer, ByVal startDate As String, ByVal endDate As String) As String
        Dim payments As DataTable = Nothing, creditMoney As DataTable = Nothing
        Dim rows = Report(cnn, shop, startDate, endDate, payments, creditMoney)
        Dim outString As String = "", grandTotal, vatTotal As Double
        Call New ReportClass().GenOutputSaleByDept_Summary(outString, grandTotal, vatTotal, True, "#cccccc", "#eeeeee", rows, payments, creditMoney, shop, startDate, endDate, cnn)
        Return outString
    End Function

    ' The texts of the cells of each row.
    Private Shared Function Cells(ByVal html As String) As String()
        ' Each <tr> match becomes its cell texts joined by "|", each text being what follows the
        ' last '>' before a '</td>'; since '.' stops at line breaks, a row written over several
        ' lines is not matched.
        Return Regex.Matches(html, "<tr[^>]*>(.*?)</tr>").Select(Function(tr) String.Join("|", Regex.Matches(tr.Groups(1).Value, ">([^<]*)</td>").Select(Function(td) td.Groups(1).Value))).ToArray()
    End Function

    <Fact>
    Public Sub RendersARowForEachProductAndAGrandTotal()
        Using cnn = Connect()
            Reset(cnn)
            AddSales(cnn, "")
            ' Coffee's 3.0 is 2 from bill 1 plus 1 from bill 2, and its 10.70 is its 100 of bill
            ' 1's 150 service-charged retail, times 15 + 1.05.
            Dim outString = Html(cnn, 1, StartDate, EndDate)

            ' Net = retail - discounts + service charge with its VAT; its share is of all nets, 150.70 + 55.35.
            Assert.Equal({"S01|Main Shop|Drinks|P01|Coffee|3.0|75.00%|150.00|75.00%|10.70|10.00|150.70|73.14%",
                          "S01|Main Shop|Bakery|P02|Cake|1.0|25.00%|50.00|25.00%|5.35|0.00|55.35|26.86%",
                          "Grand Total|4.0|100.00%|200.00|100.00%|16.05|10.00|206.05|100.00%"}, Cells(outString))
            Assert.Contains("<tr bgColor=""#cccccc""><td colspan=""5"" align=""right"" class=""smallText"">Grand Total", outString)
            Assert.EndsWith("</tr></table>", outString)
        End Using
    End Sub

    <Fact>
    Public Sub ShopWithoutProductLevelShowsDashesAndNoRowsOnlyCloseTheTable()
        Using cnn = Connect()
            Reset(cnn)
            AddBill(cnn, "", 1, 2, "2026-12-01", 0, 0, 0)
            AddLine(cnn, "", 1, 1, 2, 1, 1, 50, 0, 0)
            Assert.StartsWith("-|-|Bakery|P02|Cake|1.0|", Cells(Html(cnn, 2, StartDate, EndDate))(0))

            ' With shop 0 and no dates there are no rows, and the output is only the closing tag,
            ' so the opening <table> has to come from the caller.
            Assert.Equal("</table>", Html(cnn, 0, "", ""))
        End Using
    End Sub
End Class
