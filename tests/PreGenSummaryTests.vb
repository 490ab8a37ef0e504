''' <summary>
''' PreGenSQL.PrepareSummaryDataForCreateSaleReport, run through the reports that read the
''' summary tables it fills.
''' </summary>
Public Class PreGenSummaryTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>
    ''' Passed as quoted SQL literals to the report and prepare calls. The expected totals leave out
    ''' receipt 3 of 2024-03-06, so the end date acts as an exclusive bound.
    ''' </summary>
    Private Const StartLiteral As String = "'2024-03-05'"
    Private Const EndLiteral As String = "'2024-03-06'"

    ''' <summary>
    ''' Every receipt goes to computer 1 and shop 1, with ReceiptID equal to the transaction ID. The
    ''' data uses status 2 for the valid receipts and 5 for the refunded one.
    ''' </summary>
    Private Sub SaveReceipt(ByVal id As Integer, ByVal saleDate As Date, ByVal status As Integer)
        Db.Insert("OrderTransaction", "TransactionID", id, "ComputerID", 1, "CloseComputerID", 1, "ShopID", 1, "SaleDate", saleDate, _
                  "TransactionStatusID", status, "DocType", 1, "ReceiptID", id, "ReceiptYear", 2024, "ReceiptMonth", 3, "SaleMode", 1)
    End Sub

    ''' <summary>One order line; VAT is 7 % included, so the line's VAT parts are split off its prices.</summary>
    Private Sub SaveLine(ByVal id As Integer, ByVal lineID As Integer, ByVal productID As Integer, ByVal amount As Decimal, _
                         ByVal totalRetail As Decimal, ByVal salePrice As Decimal, Optional ByVal setType As Integer = 0, _
                         Optional ByVal parentLineID As Integer = 0, Optional ByVal saleMode As Integer = 1)
        ' Net values are the price divided by 1.07 and rounded to 4 places, and each VAT part is
        ' the rest. For example, a 90 sale gives 84.1121 net and 5.8879 VAT, and a 10 discount
        ' gives 9.3458 and 0.6542.
        Dim discount As Decimal = totalRetail - salePrice
        Dim net = Function(v As Decimal) Math.Round(v * 100D / 107D, 4)
        ' A negative set type marks a set's child line, which points at its parent through
        ' ParentOrderDetailID and gets TotalPrice 0 while keeping its retail price.
        Db.Insert("OrderDetail", "TransactionID", id, "ComputerID", 1, "OrderDetailID", lineID, "ProductID", productID, _
                  "Amount", amount, "OrderStatusID", 1, "ProductSetType", setType, "ParentOrderDetailID", parentLineID, "SaleMode", saleMode, _
                  "VATType", 1, "VATPercent", 7, "TotalPrice", If(setType < 0, 0D, totalRetail), "TotalRetailPrice", totalRetail, _
                  "TotalRetailPriceBeforeVAT", net(totalRetail), "TotalRetailPriceVAT", totalRetail - net(totalRetail), _
                  "DiscountPrice", discount, "DiscountPriceBeforeVAT", net(discount), "DiscountPriceVAT", discount - net(discount), _
                  "SalePrice", salePrice, "SalePriceBeforeVAT", net(salePrice), "SalePriceVAT", salePrice - net(salePrice))
    End Sub

    Private Sub SavePay(ByVal id As Integer, ByVal payTypeID As Integer, ByVal amount As Decimal, Optional ByVal isFromEDC As Integer = 0)
        ' A card holder name and SmartCardType 1 are set only for EDC payments, so cash rows carry
        ' type 0.
        Db.Insert("PayDetail", "TransactionID", id, "ComputerID", 1, "PayTypeID", payTypeID, "Amount", amount, _
                  "IsFromEDC", isFromEDC, "SmartCardType", If(isFromEDC = 0, 0, 1), "CardHolderName", "BZ" & id)
    End Sub

    ''' <summary>
    ''' Two receipts of 2024-03-05 in shop 1, and a refunded one of that day and one of the next
    ''' day, which the reports leave out. The two: Coffee 2 + 1 for 150 retail, 140 sold; Tea 1
    ''' for 40; one Lunch Set (150 retail, sold 120) holding 2 Soups; cash 130 + 70 and 100 in Stars.
    ''' </summary>
    Private Sub SaveSales()
        ' One shop level, group and department hold all four products, so the mapping in
        ' RensavioPaste puts every sale into one column.
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One", "IsShop", 1)
        Db.Insert("ProductGroup", "ProductGroupID", 1, "ProductGroupCode", "G1", "ProductGroupName", "Drinks", "ProductLevelID", 1)
        Db.Insert("ProductDept", "ProductDeptID", 1, "ProductDeptCode", "D1", "ProductDeptName", "Hot", "ProductGroupID", 1)
        For Each p In {New With {.ID = 11, .Code = "P11", .Name = "Coffee"}, New With {.ID = 12, .Code = "P12", .Name = "Tea"}, _
                       New With {.ID = 20, .Code = "SET20", .Name = "Lunch Set"}, New With {.ID = 21, .Code = "P21", .Name = "Soup"}}
            Db.Insert("Products", "ProductID", p.ID, "ProductCode", p.Code, "ProductName", p.Name, "ProductDeptID", 1)
        Next
        Db.Insert("PayType", "TypeID", 1, "DisplayName", "Cash")
        Db.Insert("PayType", "TypeID", 5, "DisplayName", "Stars")

        ' Receipt 1 sells 2 coffees for 100 retail, 90 sold, plus tea for 40, and is paid 130
        ' cash. Receipt 2 sells one more coffee for 50.
        SaveReceipt(1, New Date(2024, 3, 5), 2)
        SaveLine(1, 1, 11, 2, 100, 90)
        SaveLine(1, 2, 12, 1, 40, 40)
        SavePay(1, 1, 130)
        SaveReceipt(2, New Date(2024, 3, 5), 2)
        SaveLine(2, 1, 11, 1, 50, 50)
        SaveLine(2, 2, 20, 1, 150, 120, 7, 0, 2)
        SaveLine(2, 3, 21, 2, 60, 0, -7, 2, 2)
        SavePay(2, 1, 70)
        SavePay(2, 5, 100, 5)
        ' Receipt 3 falls on the day after the range, and receipt 4 has status 5 with a set
        ' holding 9 soups.
        SaveReceipt(3, New Date(2024, 3, 6), 2)
        SaveLine(3, 1, 11, 7, 350, 350)
        SavePay(3, 5, 350, 5)
        SaveReceipt(4, New Date(2024, 3, 5), 5)
        SaveLine(4, 1, 20, 1, 150, 150, 7)
        SaveLine(4, 2, 21, 9, 270, 0, -7, 1)
        SavePay(4, 5, 150, 5)
    End Sub

    <Fact>
    Public Sub SaleByProduct_ShowsTheProductSummaryOfTheRange()
        SaveSales()
        ' Coffee is 3 units, 150 retail, 10 discount and 140 sold. The grand row adds 3 + 1 + 1 +
        ' 2 = 7 items, 150 + 40 + 150 = 340 retail and 10 + 30 = 40 discount, leaving 300 sold.
        Dim html As String = New BackOfficeReport().SaleByProduct_New(Cnn, "gray", "admin", 1, StartLiteral, EndLiteral, 1, "", "", "", False, Db.LangPath)
        Dim text As String = CellTexts(html)
        Assert.Contains("|P11 : Coffee|50.00|3|150.00|10.00|140.00|", text)
        Assert.Contains("|SET20 : Lunch Set|150.00|1|150.00|30.00|120.00|", text)
        Assert.Contains("|**P21 : Soup|0.00|2|0.00|0.00|0.00|", text)
        Assert.Contains("|Grand Summary :|7|340.00|40.00|300.00", text)
    End Sub

    <Fact>
    Public Sub IxlaZoSaleReport_ShowsTheStarsPaymentsOfTheRange()
        SaveSales()
        ' Only the 100 Stars payment of receipt 2 is expected. The 350 of the next day and the 150
        ' of the refunded receipt are not.
        Dim html As String = New BackOfficeReport().IxlaZo_SaleReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 5), New Date(2024, 3, 6), "1", False, False, True, False, Db.LangPath, "1")
        Assert.Contains("|05/03/2024|-|100.00|100.00|", CellTexts(html))
    End Sub

    <Fact>
    Public Sub ProductDetailInFlexibleSet_ShowsTheSetAndItsProducts()
        SaveSales()
        ' The flexible set report shows only the set line and its child soups, so the plain coffee
        ' sales must not appear.
        Dim text As String = CellTexts(New BackOfficeReport().ProductDetailInFlexibleSetReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 5), New Date(2024, 3, 6), "1", False, False, Db.LangPath, "1"))
        Assert.Contains("||SET20|Lunch Set|150.00|1|150.00|30.00|120.00|", text)
        Assert.Contains("||P21|Soup||2||||", text)
        Assert.DoesNotContain("P11", text)
    End Sub

    <Fact>
    Public Sub RensavioCyteren_ShowsTheOrderLinesBySaleMode()
        SaveSales()
        Dim text As String = CellTexts(New BackOfficeReport().RensavioCyterenSummarySaleReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 5), New Date(2024, 3, 6), "1", Db.LangPath, "1"))
        ' Sale mode 2 (the set and its soups): 120.00; the other lines: 4 items, 180.00 of which 11.78 VAT.
        Assert.Contains("|05/03/2024|3|112.15|112.15|7.85|120.00|", text)
        ' Sale mode 1 covers coffee 3 and tea 1, sold for 90 + 40 + 50 = 180, which is 168.22
        ' before 7 % VAT.
        Assert.Contains("|4|168.22|168.22|0.00|11.78|180.00|2|84.11|0|-|300.00|", text)
    End Sub

    <Fact>
    Public Sub RensavioPaste_ShowsTheProductSummaryByMappedGroup()
        SaveSales()
        ' Mapping group Food takes department 1, so every product of the sales falls into it.
        Db.Insert("CustomReport_MappingProductGroup", "NewProductGroupID", 1, "NewProductGroupName", "Food", "ColumnType", 1, "Ordering", 1)
        Db.Insert("CustomReport_MappingProductGroupDetail", "NewProductGroupID", 1, "ProductDeptID", 1)
        Dim text As String = CellTexts(New BackOfficeReport().RensavioPasteSummarySaleReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 5), New Date(2024, 3, 6), "1", Db.LangPath, "1"))
        ' 300.00 sold with 7 % VAT included is 280.37 before VAT.
        Assert.Contains("|Food|", text)
        Assert.Contains("|05/03/2024|280.37|280.37|", text)
    End Sub

    <Fact>
    Public Sub Prepare_ReplacesOnlyTheRowsOfTheShopsAndDates()
        SaveSales()
        ' Three rows set up before preparing: a stale shop-1 row inside the range, a shop-2 row on
        ' the same day and a shop-1 payment row on the next day.
        Db.Insert("Summary_ProductReport", "ShopID", 1, "SaleDate", New Date(2024, 3, 5), "ProductID", 12, "Amount", 99)
        Db.Insert("Summary_ProductReport", "ShopID", 2, "SaleDate", New Date(2024, 3, 5), "ProductID", 12, "Amount", 5)
        Db.Insert("Summary_PaymentReport", "ShopID", 1, "SaleDate", New Date(2024, 3, 6), "PayTypeID", 5, "TotalPay", 8)
        ' Running the preparation twice shows that it replaces the rows of its shop and dates
        ' rather than adding to them.
        For i As Integer = 1 To 2
            PreGenDataSQL.PreGenSQL.PrepareSummaryDataForCreateSaleReport(DbUtil, Cnn, 1, "1, 3, 19, 20", "1", StartLiteral, EndLiteral)
        Next
        ' The stale shop-1 row goes; the shop-2 row and the row of the next day stay; the refund
        ' is kept with its status, except in the payments (17 + 5 items, 300 + 8 paid).
        Dim total = Function(sql As String) CDec(Db.Scalar(sql))
        ' The 17 items are coffee 3, tea 1, set 1 and soups 2, plus the refund's set 1 and soups
        ' 9. The stale 99 row is gone.
        Assert.Equal(22D, total("Select Sum(Amount) From Summary_ProductReport"))
        ' Cash 130 + 70 plus Stars 100 gives 300, and with the 8 of the next day 308. The refund's
        ' 150 is left out.
        Assert.Equal(308D, total("Select Sum(TotalPay) From Summary_PaymentReport"))
        ' Receipts 1, 2 and 4 are exported. Receipt 3 is outside the dates.
        Assert.Equal(3D, total("Select Count(*) From Export_Sale_OrderTransaction"))
        ' Retail sums to 140 for receipt 1, 50 + 150 + 60 = 260 for receipt 2 and 150 + 270 = 420
        ' for receipt 4, 820 in all.
        Assert.Equal(820D, total("Select Sum(TotalRetailPrice) From Export_Sale_OrderDetail"))
        ' Only the 2 soups of receipt 2 count here, while the product-in-flexible summary adds the
        ' refund's 9 to give 11.
        Assert.Equal(2D, total("Select Sum(FlexibleAmount) From Summary_FlexibleProductDetail"))
        Assert.Equal(11D, total("Select Sum(Amount) From Summary_ProductInFlexible"))
    End Sub
End Class
