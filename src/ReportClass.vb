Imports MySql.Data.MySqlClient
''' <summary>
''' Produces a sales summary grouped by product new group for one shop and date range.
''' SaleReportByNewGroup_Summary queries MySQL for the aggregated rows and the payment tables.
''' GenOutputSaleByDept_Summary turns those rows into HTML table rows. The caller passes the
''' DataTable returned by the first method, as dtTable, into the second.
''' </summary>
Public Class ReportClass
    ''' <summary>
    ''' Every query and statement in this class goes through this helper. List returns a DataTable
    ''' and sqlExecute runs a statement without results, both on the connection the caller passes
    ''' in.
    ''' </summary>
    Private objDB As New POSMySQL.POSControl.CDBUtil
    Private DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime
    Private FormatDocNumber As New POSMySQL.GlobalFunctions.FormatText

    ''' <summary>
    ''' Builds three temporary tables of per-bill and per-line totals, then runs one large aggregate
    ''' that spreads bill-level amounts (service charge, VAT, bill discount) over each line in
    ''' proportion to its price. The result is one row per new group and product code. The temporary
    ''' tables live only on objCnn, so every step here must share that one connection and run in
    ''' this order. PayByCreditMoney and PaymentResult are filled through ByRef for the caller.
    ''' </summary>
    Public Function SaleReportByNewGroup_Summary(ByVal NewGroupTypeID As Integer, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef PaymentResult As DataTable, ByRef PayByCreditMoney As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim strCriteria As String = ""
        Dim strCriteria2 As String
        Dim strCriteria3 As String
        Dim CopyTable As String

        Dim PrefObj As New BackOfficeClass.Configuration.CPreferences
        Dim loopIndex As Integer
        Dim strSQL As String
        Dim ReportType As String
        Dim FieldGroupBy As String
        Dim dt As DataTable
        Dim msg As String = ""

        Dim dtPreference As DataTable
        ' Row 0 of the preferences table decides whether sales are read from per-shop copy tables
        ' or from the base tables.
        dtPreference = PrefObj.PropertyInfo(1, objCnn)

        Dim sqlPayByCreditMoney As String
        ' Copy tables are named by appending the shop ID zero-padded to four digits. For example,
        ' ShopID 12 runs the loop for 1 To 2, giving "00" and a suffix of "0012", so
        ' OrderTransaction becomes OrderTransaction0012. A shop ID of four or more digits makes
        ' the loop run zero times and is used as is. With the preference off, the suffix is empty
        ' and the base tables are used.
        If dtPreference.Rows(0).Item("ImportDataToCopyTable") = 1 Then
            Dim ZeroCode As String
            For loopIndex = 1 To 4 - Len(ShopID.ToString)
                ZeroCode = ZeroCode & "0"
            Next
            CopyTable = ZeroCode & ShopID.ToString
        Else
            CopyTable = ""
        End If
        ' A single bill is selected only when both IDs are positive. Otherwise every bill that
        ' matches the other criteria is reported. This filter goes into strCriteria alone, so the
        ' credit-money query and the before-VAT table ignore it.
        If (TransactionID > 0 And ComputerID > 0) Then
            strCriteria = strCriteria & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If
        ' Three criteria strings are kept because the queries differ in aliasing and date column.
        ' strCriteria serves the aliased order queries, strCriteria2 serves the unaliased
        ' paybycreditmoney query on PayDate, and strCriteria3 fills DummySaleBeforeVAT.
        If ShopID > 0 Then
            strCriteria = strCriteria & " AND a.ShopID IN (" & ShopID.ToString & ")"
            strCriteria2 = strCriteria2 & " AND ShopID IN (" & ShopID.ToString & ")"
            strCriteria3 = strCriteria3 & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        ' The dates are concatenated without quotes, so the caller must pass ready SQL date
        ' expressions or quoted literals. The range includes StartDate and excludes EndDate, and
        ' it applies only when both are non-empty.
        If (StartDate <> "" And EndDate <> "") Then
            strCriteria = strCriteria & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            strCriteria2 = strCriteria2 & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            strCriteria3 = strCriteria3 & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"

        End If
        ' With neither shop nor dates given, the credit-money query and the before-VAT table are
        ' made to return no rows through 0=1. The main query still runs with strCriteria, which
        ' may be empty.
        If Trim(strCriteria2) = "" Then
            strCriteria2 = " AND 0=1"
            strCriteria3 = " AND 0=1"
        End If
        FieldGroupBy = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"
        ' Sums credit-money payments with status 2 per pay type. The left join keeps pay types
        ' that have no name, with PayTypeName null.
        sqlPayByCreditMoney = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & CopyTable & " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & strCriteria2 & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"
        PayByCreditMoney = objDB.List(sqlPayByCreditMoney, objCnn)

        ' For each bill and VAT type, TotalProductSale is the sum of SalePrice over lines that
        ' have a receipt, whose set type is not -1, -3 or -6, and whose order status is 1 or 5.
        ' The main query divides by it to give each line its share of bill-level VAT and discount.
        strSQL = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice FROM OrderTransaction" & CopyTable & " a, OrderDetail" & CopyTable & " b, OrderDiscountDetail" & CopyTable & " c WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) " & strCriteria & " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"
        ' Each temporary table is dropped before it is created, so running the report again on the
        ' same connection does not fail on an existing table.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("create temporary table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
        objDB.sqlExecute("insert into DummySaleReport " & strSQL, objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyServiceCharge", objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleBeforeVAT", objCnn)
        ' One row per qualifying line with its retail price before VAT. Lines with order status 5
        ' are kept but contribute 0, so they take no share of the service charge. Unlike
        ' DummySaleReport, this also requires TransactionStatusID=2.
        strSQL = "select a.transactionid,a.computerid,b.OrderDetailID,b.HasServiceCharge,IF(b.OrderStatusID = 1,c.TotalRetailPrice,0) AS SalePriceBeforeVAT  FROM ordertransaction" & CopyTable & " a, orderdetail" & CopyTable & " b , orderdiscountdetail" & CopyTable & " c WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) AND a.TransactionStatusID=2 " & strCriteria3
        objDB.sqlExecute("create temporary table DummySaleBeforeVAT (TransactionID int, ComputerID int, OrderDetailID int, HasServiceCharge int, SaleBeforeVAT decimal(18,6))", objCnn)
        ' The key on the line identity speeds up the later joins. It also means a duplicated line
        ' key would make the insert fail.
        objDB.sqlExecute("ALTER TABLE DummySaleBeforeVAT ADD PRIMARY KEY (TransactionID,ComputerID,OrderDetailID)", objCnn)
        objDB.sqlExecute("insert into DummySaleBeforeVAT " & strSQL, objCnn)
        ' Per bill, this sums the before-VAT price of the lines that carry a service charge. That
        ' sum is the denominator used to allocate the bill's ServiceCharge and ServiceChargeVAT to
        ' those lines.
        strSQL = "select transactionid,computerid,sum(SaleBeforeVAT) as TotalSaleBeforeVAT from DummySaleBeforeVAT WHERE HasServiceCharge=1 GROUP BY TransactionID,ComputerID"
        objDB.sqlExecute("create temporary table DummyServiceCharge (TransactionID int, ComputerID int, TotalSaleBeforeVAT decimal(18,6))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyServiceCharge ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)
        objDB.sqlExecute("insert into DummyServiceCharge " & strSQL, objCnn)

        ' Each line's service charge share is SaleBeforeVAT*ServiceCharge/TotalSaleBeforeVAT. For
        ' example, a 10.00 charge and a line worth 60 of 200 gives 3.00. For VAT type 1,
        ' ProductVAT is (rounded TransactionVAT - TransactionExcludeVAT -
        ' ServiceChargeVAT)*SalePrice/TotalProductSale; with bill VAT 14, 0 and 0 and a line of 50
        ' of 200, that is 3.50. For type 2, the share comes from TransactionExcludeVAT only.
        ' OtherAmountDiscount is spread the same way as CompensateOtherDiscount. The filter on
        ' pg.ProductNewGroupType drops products not mapped to a group of NewGroupTypeID.
        strSQL = "SELECT pl.ProductLevelID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder,pg.ProductNewGroupID AS ProductGroupID,p.ProductCode AS ProductDeptCode,pg.ProductNewGroupCode AS ProductGroupCode, p.ProductName AS ProductDeptName,pg.ProductNewGroupName AS ProductGroupName,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceCharge/bb.TotalSaleBeforeVAT)) AS ServiceCharge,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT,SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(c.TotalRetailPrice) AS TotalRetailPrice,SUM(f.TotalProductSale) AS TotalProductSale, SUM(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)) AS TransactionIncludeVAT,  SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT, SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT, SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, SUM(IF(b.VATType=2,Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT FROM ordertransaction" & CopyTable & " a inner join orderdetail" & CopyTable & " b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join orderdiscountdetail" & CopyTable & " c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID inner join DummySaleReport f ON a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType inner join DummySaleBeforeVAT aa ON a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND b.OrderDetailID=aa.OrderDetailID left outer join dummyservicecharge bb ON a.TransactionID=bb.TransactionID AND a.ComputerID=bb.ComputerID   left outer join Products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductNewGroupMapping pm ON pd.ProductDeptCode=pm.ProductDeptCode left outer join ProductNewGroup pg ON pm.ProductNewGroupID=pg.ProductNewGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID WHERE a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) AND a.TransactionStatusID=2 AND pg.ProductNewGroupType=" & NewGroupTypeID.ToString & " " & strCriteria & "  GROUP BY pg.ProductNewGroupID,p.ProductCode,pg.ProductNewGroupCode, p.ProductName,pg.ProductNewGroupName,pl.ProductLevelID,pl.ProductLevelCode,pl.ProductLevelName,pl.ProductLevelOrder ORDER BY pl.ProductLevelCode,pg.ProductNewGroupOrdering,p.ProductCode"
        Dim sqlGetPaymentResult As String
        ' Payments per pay type, split by the IsSale, IsVAT and IsOtherReceipt flags. The prepaid
        ' discount is rounded to two decimals per payment row before it is summed.
        sqlGetPaymentResult = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt from ordertransaction" & CopyTable & " a, paydetail" & CopyTable & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & strCriteria & " group by b.PayTypeID,c.PayType,IsSale, IsVAT order by b.PayTypeID,c.PayType,IsSale DESC"
        ' Both queries must run before the drops below, because the main query joins the temporary
        ' tables.
        dt = objDB.List(strSQL, objCnn)
        PaymentResult = objDB.List(sqlGetPaymentResult, objCnn)
        ' Drops the temporary tables so a later call on this connection starts clean.
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummyServiceCharge", objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleBeforeVAT", objCnn)
        objDB.sqlExecute("DROP TEMPORARY TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)

        ' Only the returned DataTable and the two ByRef payment tables carry data out.
        ' outputString and grandTotal are cleared here.
        outputString = ""
        grandTotal = 0
        Return dt
    End Function
    ''' <summary>
    ''' Renders the rows from SaleReportByNewGroup_Summary as HTML table rows, one per row in
    ''' dtTable, then a grand-total row. The output ends with a closing table tag but writes no
    ''' opening tag or header, so the caller must have written those. It makes two passes: the first
    ''' computes the denominators for the percentage columns, and the second writes the cells and
    ''' keeps the running totals. The HTML is returned through outString.
    ''' </summary>
    Public Function GenOutputSaleByDept_Summary(ByRef outString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal dtTable As DataTable, ByVal PaymentResult As DataTable, ByVal PayByCreditMoney As DataTable, ByVal ShopID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As String
        Dim CopyTable As String
        Dim ProductGroupBGColor As String
        Dim RowIndex As Integer
        Dim pgID As Integer
        Dim loopIndex, spanLoopIndex, NewGroupTypeID As Integer
        Dim DeptSum As Double
        Dim SumOfGroup() As Double
        Dim prevPgID As Integer
        Dim GrandTotalAmount As Double
        Dim GrandTotalOfDetailDiscount As Double
        Dim GrandTotalOfEachProductOtherDiscount As Double
        Dim GrandTotalOfProductVAT As Double
        Dim GrandTotalOfProductExcludeVAT As Double
        Dim GrandTotalOfTransactionIncludeVAT As Double
        Dim GrandTotalOfServiceChargAfterVAT As Double
        Dim GrandTotalOfServiceChargeVAT As Double
        Dim GrandTotalOfCompensateeachProductOtherDiscount As Double
        Dim GrandTotalOfCompensateOtherDiscount As Double
        Dim MinusOneAmount As Double
        Dim GrandTotalOfMinusOneAmount As Double
        Dim MinusOneVat As Double
        Dim MinusOneIncludeVat As Double
        Dim GrandTotalOfMinusOneVAT As Double
        Dim GrandTotalOfMinusOneExcludeVat As Double
        Dim GrandTotalOfMinusOneIncludeVat As Double

        Dim SumByGroup As Double
        Dim SumByGroupAmount As Double
        Dim SumByGroupOfDetailDiscount() As Double
        Dim SumByGroupOfEachProductOtherDiscount As Double
        Dim SumByGroupOfProductVAT As Double
        Dim SumByGroupOfProductExcludeVAT As Double
        Dim SumByGroupOfTransactionIncludeVAT As Double
        Dim SumByGroupOfServiceChargAfterVAT As Double
        Dim SumByGroupOfServiceChargeVAT As Double
        Dim SumByGroupOfCompensateeachProductOtherDiscount As Double
        Dim SumByGroupOfCompensateOtherDiscount As Double
        Dim PrefObj As BackOfficeClass.Configuration.CPreferences
        Dim dtTable3 As DataTable
        Dim sCaption As String
        Dim NewTableRow As DataRow
        Dim ColTest As DataColumn
        Dim dtProductGroup As DataTable
        Dim TotalCatSalePrice As Double
        Dim strSQL As String = ""
        Dim msg As String

        Dim TextFontStyle As String
        Dim RowNumber As Integer, TotalAmount As Double
        Dim TotalNumberOfVAT0, TotalAmountOfVAT0, TotalNumberOfVAT7, TotalAmountOfVAT7 As Double
        Dim TotalVATForBill, TotalAmountForBill As Double

        Dim GrandTotalOfReceiveCash, TotalPrice, AmountByProduct, TotalVatByProduct, TotalPriceExcludeVATByProduct, ChangeMoney, AmountByProductOnlyProduct As Double
        Dim TotalVatByCategory, TotalPriceExcludeVATByCategory, TotalVatByProductGroup, TotalPriceExcludeVATByProductGroup, GrandTotalOfProductAmount, GrandTotalOfProductGroupAmount As Double
        Dim GrandTotalOfSummaryAmount, GrandTotalOfSummaryVatAmount, GrandTotalOfSummaryCreditAmount, GrandTotalOfSummaryCashAmount, GrandTotalOfServiceChargeWOVAT As Double
        Dim GrandTotalOfNoVatPaymentAmount, GrandTotalOfSummaryNovatAmount, GrandTotalOfSummaryExcludeVAT, GrandTotalOfSummaryIncludeVAT As Double
        Dim GrandCustomerDiscount, GrandOtherDiscount, TotalSummaryByTransaction, GrandTotalSummaryByTransaction, GrandTotalProductByTransaction, GrandTotalProductGroupByTransaction, GrandTotalCreditMoneyByTransaction, GrandTotalNoVATPaymentByTransaction As Double


        Dim dtTable2, dtPreference, PaymentType As DataTable
        Dim strSQL2 As String
        Dim RetailPrice As Double
        Dim TotalSalePriceBeforeVAT As Double
        Dim BGColor As String
        Dim sb As New System.Text.StringBuilder
        Dim ServiceCharge, ServiceChargeVAT As Double
        Dim TotalRetailPrice As Double
        Dim dtPayTypeName As DataTable
        Dim TotalCreditMoney As Double

        GrandTotalOfProductGroupAmount = 0
        SumByGroupOfTransactionIncludeVAT = 0
        GrandOtherDiscount = 0
        TotalVATForBill = 0
        TotalVatByProduct = 0
        SumByGroupOfProductExcludeVAT = 0
        TotalPriceExcludeVATByProduct = 0
        GrandTotalAmount = 0
        SumByGroupOfServiceChargAfterVAT = 0
        TotalVatByCategory = 0
        SumByGroup = 0
        GrandTotalOfTransactionIncludeVAT = 0
        GrandTotalOfCompensateOtherDiscount = 0
        TotalPriceExcludeVATByCategory = 0
        TotalVatByProductGroup = 0
        GrandTotalOfProductExcludeVAT = 0
        TotalPriceExcludeVATByProductGroup = 0
        GrandTotalOfServiceChargAfterVAT = 0
        SumByGroupAmount = 0
        GrandTotalOfServiceChargeWOVAT = 0
        ' Slots 1 to 6 hold discount totals by kind. Slot 1 is price promotion, 2 member, 3 staff,
        ' 4 coupon, 5 voucher, and 6 combines other percent, each-product other and the
        ' compensated bill discount.
        ReDim SumByGroupOfDetailDiscount(7)
        RetailPrice = 0
        BGColor = "white"

        PrefObj = New BackOfficeClass.Configuration.CPreferences
        dtPreference = PrefObj.PropertyInfo(1, objCnn)

        TextFontStyle = "smallText"
        RowNumber = 1
        TotalSummaryByTransaction = 0
        TotalAmount = 0
        GrandTotalSummaryByTransaction = 0
        PaymentType = New System.Data.DataTable("ParentTable")

        ColTest = New DataColumn
        ColTest.DataType = System.Type.GetType("System.String")
        ColTest.ColumnName = "ProductGroupName"
        PaymentType.Columns.Add(ColTest)

        ColTest = New DataColumn
        ColTest.DataType = System.Type.GetType("System.Double")
        ColTest.ColumnName = "ProductGroupSale"
        PaymentType.Columns.Add(ColTest)

        ' The first pass must finish before any row is written, because the percentage cells
        ' divide by its totals. TotalAmount is the overall quantity.
        ' GrandTotalSummaryByTransaction is the gross price, retail plus excluded VAT.
        ' TotalSummaryByTransaction is the net price before VAT plus product VAT and service
        ' charge with its VAT. A row adds to a sum only when the listed columns are not null.
        For loopIndex = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("SalePriceBeforeVAT")) And Not IsDBNull(dtTable.Rows(loopIndex).Item("ProductVAT")) And Not IsDBNull(dtTable.Rows(loopIndex).Item("ServiceChargeVAT")) Then
                TotalSummaryByTransaction += dtTable.Rows(loopIndex).Item("SalePriceBeforeVAT") + dtTable.Rows(loopIndex).Item("ProductVAT") + dtTable.Rows(loopIndex).Item("ServiceChargeVAT") + dtTable.Rows(loopIndex).Item("ServiceCharge")
            End If
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(loopIndex).Item("ProductExcludeVAT")) Then
                GrandTotalSummaryByTransaction += dtTable.Rows(loopIndex).Item("TotalRetailPrice") + dtTable.Rows(loopIndex).Item("ProductExcludeVAT")
            End If
            TotalAmount += dtTable.Rows(loopIndex).Item("Amount")
        Next

        ' The second pass writes one HTML row per data row in query order, that is, by level code,
        ' group ordering and product code.
        For loopIndex = 0 To dtTable.Rows.Count - 1
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("ProductGroupID")) Then
                pgID = dtTable.Rows(loopIndex).Item("ProductGroupID")
            Else
                pgID = 0
            End If
            sb = sb.Append("<tr bgColor=""" & BGColor & """>")

            ' Null text columns are shown as "-" so that every row has the same number of cells.
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("ProductLevelCode")) Then
                sb = sb.Append("<td align=""left"" class=""" & TextFontStyle & """>" & dtTable.Rows(loopIndex).Item("ProductLevelCode") & "</td>")
            Else
                sb = sb.Append("<td align=""left"" class=""" & TextFontStyle & """>-</td>")
            End If
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("ProductLevelName")) Then
                sb = sb.Append("<td align=""left"" class=""" & TextFontStyle & """>" & dtTable.Rows(loopIndex).Item("ProductLevelName") & "</td>")
            Else
                sb = sb.Append("<td align=""left"" class=""" & TextFontStyle & """>-</td>")
            End If
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("ProductGroupName")) Then
                sb = sb.Append("<td align=""left"" class=""" & TextFontStyle & """>" & dtTable.Rows(loopIndex).Item("ProductGroupName") & "</td>")
            Else
                sb = sb.Append("<td align=""left"" class=""" & TextFontStyle & """>-</td>")
            End If

            If Not IsDBNull(dtTable.Rows(loopIndex).Item("ProductDeptCode")) Then
                sb = sb.Append("<td align=""left"" class=""" & TextFontStyle & """>" & dtTable.Rows(loopIndex).Item("ProductDeptCode") & "</td>")
            Else
                sb = sb.Append("<td align=""left"" class=""" & TextFontStyle & """>-</td>")
            End If

            If Not IsDBNull(dtTable.Rows(loopIndex).Item("ProductDeptName")) Then
                sb = sb.Append("<td align=""left"" class=""" & TextFontStyle & """>" & dtTable.Rows(loopIndex).Item("ProductDeptName") + sCaption & "</td>")
            Else
                sb = sb.Append("<td align=""left"" class=""" & TextFontStyle & """>-</td>")
            End If

            ' The quantity share is the row's Amount over TotalAmount from the first pass. For
            ' example, 5 of 20 shows 25.00%. A null Amount writes two "-" cells so the columns
            ' stay aligned.
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("Amount")) Then
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(dtTable.Rows(loopIndex).Item("Amount"), "##,##0.0") & "</td>")
                AmountByProduct = dtTable.Rows(loopIndex).Item("Amount")
                GrandTotalAmount += AmountByProduct
                SumByGroupAmount += AmountByProduct
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(((AmountByProduct / TotalAmount) * 100), "##,##0.00") & "%</td>")
            Else
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>-</td>")
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>-</td>")
                AmountByProduct = 0
            End If
            ' Gross sales are TotalRetailPrice plus ProductExcludeVAT, which adds VAT charged on
            ' top for VAT type 2 lines. For example, retail 100 and excluded VAT 7 shows 107.00.
            ' Its share is taken against GrandTotalSummaryByTransaction.
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(loopIndex).Item("ProductExcludeVAT")) Then
                RetailPrice = dtTable.Rows(loopIndex).Item("TotalRetailPrice") + dtTable.Rows(loopIndex).Item("ProductExcludeVAT")
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(RetailPrice, "##,##0.00") & "</td>")
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(((RetailPrice / GrandTotalSummaryByTransaction) * 100), "##,##0.00") & "%</td>")
                GrandTotalOfProductGroupAmount += dtTable.Rows(loopIndex).Item("TotalRetailPrice") + dtTable.Rows(loopIndex).Item("ProductExcludeVAT")
                SumByGroup += dtTable.Rows(loopIndex).Item("TotalRetailPrice") + dtTable.Rows(loopIndex).Item("ProductExcludeVAT")
            Else
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>0.00</td>")
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>0.00%</td>")
            End If

            ' The service charge cell shows the charge plus its VAT as allocated to this row by
            ' the query.
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("ServiceCharge")) And Not IsDBNull(dtTable.Rows(loopIndex).Item("ServiceChargeVAT")) Then
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(dtTable.Rows(loopIndex).Item("ServiceCharge") + dtTable.Rows(loopIndex).Item("ServiceChargeVAT"), "##,##0.00") & "</td>")
                SumByGroupOfServiceChargAfterVAT += dtTable.Rows(loopIndex).Item("ServiceCharge") + dtTable.Rows(loopIndex).Item("ServiceChargeVAT")
                GrandTotalOfServiceChargAfterVAT += dtTable.Rows(loopIndex).Item("ServiceCharge") + dtTable.Rows(loopIndex).Item("ServiceChargeVAT")
            Else
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>0.00</td>")
            End If
            ' MinusOneAmount is the gap between retail price and TotalPrice for the row. It counts
            ' as a discount and is kept for both the discount cell and the net cell.
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(loopIndex).Item("TotalPrice")) Then
                MinusOneAmount = dtTable.Rows(loopIndex).Item("TotalRetailPrice") - dtTable.Rows(loopIndex).Item("TotalPrice")
                SumByGroupOfTransactionIncludeVAT += (dtTable.Rows(loopIndex).Item("TotalRetailPrice") - dtTable.Rows(loopIndex).Item("TotalPrice"))
                GrandTotalOfTransactionIncludeVAT += (dtTable.Rows(loopIndex).Item("TotalRetailPrice") - dtTable.Rows(loopIndex).Item("TotalPrice"))
            Else
                MinusOneAmount = 0
            End If


            ' This total is reset for each row, so despite its name it holds only the current
            ' row's discounts. The running totals are kept in the slot array and in the two
            ' accumulators below.
            GrandTotalOfDetailDiscount = 0
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("MemberDiscount")) Then
                GrandTotalOfDetailDiscount += dtTable.Rows(loopIndex).Item("MemberDiscount")
                SumByGroupOfDetailDiscount(2) += dtTable.Rows(loopIndex).Item("MemberDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("StaffDiscount")) Then
                GrandTotalOfDetailDiscount += dtTable.Rows(loopIndex).Item("StaffDiscount")
                SumByGroupOfDetailDiscount(3) += dtTable.Rows(loopIndex).Item("StaffDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("CouponDiscount")) Then
                GrandTotalOfDetailDiscount += dtTable.Rows(loopIndex).Item("CouponDiscount")
                SumByGroupOfDetailDiscount(4) += dtTable.Rows(loopIndex).Item("CouponDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("OtherPercentDiscount")) Then
                GrandTotalOfDetailDiscount += dtTable.Rows(loopIndex).Item("OtherPercentDiscount")
                SumByGroupOfDetailDiscount(6) += dtTable.Rows(loopIndex).Item("OtherPercentDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("EachProductOtherDiscount")) Then
                GrandTotalOfDetailDiscount += dtTable.Rows(loopIndex).Item("EachProductOtherDiscount")
                SumByGroupOfDetailDiscount(6) += dtTable.Rows(loopIndex).Item("EachProductOtherDiscount")
            End If
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("VoucherDiscount")) Then
                GrandTotalOfDetailDiscount += dtTable.Rows(loopIndex).Item("VoucherDiscount")
                SumByGroupOfDetailDiscount(5) += dtTable.Rows(loopIndex).Item("VoucherDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(loopIndex).Item("CompensateOtherDiscount")) Then
                GrandTotalOfDetailDiscount += dtTable.Rows(loopIndex).Item("CompensateOtherDiscount")
                SumByGroupOfDetailDiscount(6) += dtTable.Rows(loopIndex).Item("CompensateOtherDiscount")
            End If

            If Not IsDBNull(dtTable.Rows(loopIndex).Item("PricePromotionDiscount")) Then
                GrandTotalOfDetailDiscount += dtTable.Rows(loopIndex).Item("PricePromotionDiscount")
                SumByGroupOfDetailDiscount(1) += dtTable.Rows(loopIndex).Item("PricePromotionDiscount")
            End If

            ' Both accumulators add the same row discount. The grand-total row uses
            ' GrandTotalOfCompensateOtherDiscount.
            GrandOtherDiscount += GrandTotalOfDetailDiscount
            GrandTotalOfCompensateOtherDiscount += GrandTotalOfDetailDiscount

            ' The discount cell is the row's listed discounts plus MinusOneAmount. For example,
            ' retail 100, TotalPrice 95 and member discount 3 give 8.00.
            sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format((GrandTotalOfDetailDiscount + MinusOneAmount), "##,##0.00") & "</td>")

            ' Net is gross minus discounts minus MinusOneAmount, plus service charge and its VAT.
            ' Continuing the example, with gross 107, discounts 3, gap 5, charge 10 and VAT 0.70,
            ' net is 109.70. The percentage is taken against TotalSummaryByTransaction.
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("TotalRetailPrice")) And Not IsDBNull(dtTable.Rows(loopIndex).Item("ProductExcludeVAT")) And Not IsDBNull(dtTable.Rows(loopIndex).Item("ServiceChargeVAT")) Then
                MinusOneIncludeVat = (dtTable.Rows(loopIndex).Item("TotalRetailPrice") + dtTable.Rows(loopIndex).Item("ProductExcludeVAT")) - GrandTotalOfDetailDiscount - MinusOneAmount + dtTable.Rows(loopIndex).Item("ServiceChargeVAT") + dtTable.Rows(loopIndex).Item("ServiceCharge")
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(MinusOneIncludeVat, "##,##0.00") & "</td>")
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(((MinusOneIncludeVat / TotalSummaryByTransaction) * 100), "##,##0.00") & "%</td>")
                SumByGroupOfProductExcludeVAT += MinusOneIncludeVat
                GrandTotalOfProductExcludeVAT += MinusOneIncludeVat
            Else
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>0.00</td>")
                sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>0.00%</td>")

            End If
            sb = sb.Append("</tr>")
            RowNumber += 1
            If Not IsDBNull(dtTable.Rows(loopIndex).Item("ProductGroupID")) Then
                prevPgID = dtTable.Rows(loopIndex).Item("ProductGroupID")
            Else
                prevPgID = 0
            End If
        Next
        ' The total row appears only when rows exist. The colspan of 5 covers the five text
        ' columns. Its discount cell adds the MinusOneAmount total to the discount total, matching
        ' the per-row cells.
        If dtTable.Rows.Count > 0 Then
            sb = sb.Append("<tr bgColor=""" & GrayBGColor & """>")
            sb = sb.Append("<td colspan=""5"" align=""right"" class=""" & TextFontStyle & """>Grand Total</td>")
            sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(SumByGroupAmount, "##,##0.0") & "</td>")
            sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(((SumByGroupAmount / TotalAmount) * 100), "##,##0.00") & "%</td>")
            sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(SumByGroup, "##,##0.00") & "</td>")
            sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(((SumByGroup / GrandTotalSummaryByTransaction) * 100), "##,##0.00") & "%</td>")
            sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(GrandTotalOfServiceChargAfterVAT, "##,##0.00") & "</td>")
            sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format((GrandTotalOfTransactionIncludeVAT + GrandTotalOfCompensateOtherDiscount), "##,##0.00") & "</td>")
            sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(GrandTotalOfProductExcludeVAT, "##,##0.00") & "</td>")
            sb = sb.Append("<td align=""right"" class=""" & TextFontStyle & """>" & Format(((GrandTotalOfProductExcludeVAT / TotalSummaryByTransaction) * 100), "##,##0.00") & "%</td>")
            sb = sb.Append("</tr>")
        End If
        ' Closes the table that the caller opened and hands the whole HTML back through outString.
        sb = sb.Append("</table>")
        outString = sb.ToString()
        Return msg
    End Function
End Class
