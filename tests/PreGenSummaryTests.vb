''' <summary>
''' PreGenSQL.PrepareSummaryDataForCreateSaleReport, run through the reports that read the
''' summary tables it fills.
''' </summary>
Public Class PreGenSummaryTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    Private Const StartLiteral As String = "'2024-03-05'"
    Private Const EndLiteral As String = "'2024-03-06'"

    Private Sub SaveReceipt(ByVal id As Integer, ByVal saleDate As Date, ByVal status As Integer)
        Db.Insert("OrderTransaction", "TransactionID", id, "ComputerID", 1, "CloseComputerID", 1, "ShopID", 1, "SaleDate", saleDate, _
                  "TransactionStatusID", status, "DocType", 1, "ReceiptID", id, "ReceiptYear", 2024, "ReceiptMonth", 3, "SaleMode", 1)
    End Sub

    ''' <summary>One order line; VAT is 7 % included, so the line's VAT parts are split off its prices.</summary>
    Private Sub SaveLine(ByVal id As Integer, ByVal lineID As Integer, ByVal productID As Integer, ByVal amount As Decimal, _
                         ByVal totalRetail As Decimal, ByVal salePrice As Decimal, Optional ByVal setType As Integer = 0, _
                         Optional ByVal parentLineID As Integer = 0, Optional ByVal saleMode As Integer = 1)
        Dim discount As Decimal = totalRetail - salePrice
        Dim net = Function(v As Decimal) Math.Round(v * 100D / 107D, 4)
        Db.Insert("OrderDetail", "TransactionID", id, "ComputerID", 1, "OrderDetailID", lineID, "ProductID", productID, _
                  "Amount", amount, "OrderStatusID", 1, "ProductSetType", setType, "ParentOrderDetailID", parentLineID, "SaleMode", saleMode, _
                  "VATType", 1, "VATPercent", 7, "TotalPrice", If(setType < 0, 0D, totalRetail), "TotalRetailPrice", totalRetail, _
                  "TotalRetailPriceBeforeVAT", net(totalRetail), "TotalRetailPriceVAT", totalRetail - net(totalRetail), _
                  "DiscountPrice", discount, "DiscountPriceBeforeVAT", net(discount), "DiscountPriceVAT", discount - net(discount), _
                  "SalePrice", salePrice, "SalePriceBeforeVAT", net(salePrice), "SalePriceVAT", salePrice - net(salePrice))
    End Sub

    Private Sub SavePay(ByVal id As Integer, ByVal payTypeID As Integer, ByVal amount As Decimal, Optional ByVal isFromEDC As Integer = 0)
        Db.Insert("PayDetail", "TransactionID", id, "ComputerID", 1, "PayTypeID", payTypeID, "Amount", amount, _
                  "IsFromEDC", isFromEDC, "SmartCardType", If(isFromEDC = 0, 0, 1), "CardHolderName", "BZ" & id)
    End Sub

    ''' <summary>
    ''' Two receipts of 2024-03-05 in shop 1 and one of the next day, which the range leaves out:
    ''' Coffee 2 + 1 for 150 retail, 140 sold; Tea 1 for 40; one Lunch Set (150 retail, sold 120)
    ''' holding 2 Soups; payments: cash 130 + 70 and 100 in Stars.
    ''' </summary>
    Private Sub SaveSales()
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One", "IsShop", 1)
        Db.Insert("ProductGroup", "ProductGroupID", 1, "ProductGroupCode", "G1", "ProductGroupName", "Drinks", "ProductLevelID", 1)
        Db.Insert("ProductDept", "ProductDeptID", 1, "ProductDeptCode", "D1", "ProductDeptName", "Hot", "ProductGroupID", 1)
        For Each p In {New With {.ID = 11, .Code = "P11", .Name = "Coffee"}, New With {.ID = 12, .Code = "P12", .Name = "Tea"}, _
                       New With {.ID = 20, .Code = "SET20", .Name = "Lunch Set"}, New With {.ID = 21, .Code = "P21", .Name = "Soup"}}
            Db.Insert("Products", "ProductID", p.ID, "ProductCode", p.Code, "ProductName", p.Name, "ProductDeptID", 1)
        Next
        Db.Insert("PayType", "TypeID", 1, "DisplayName", "Cash")
        Db.Insert("PayType", "TypeID", 5, "DisplayName", "Stars")
        Db.Insert("SaleMode", "SaleModeID", 1, "SaleModeName", "Dine In")
        Db.Insert("SaleMode", "SaleModeID", 2, "SaleModeName", "Take Away", "PrefixText", "TA-")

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
        SaveReceipt(3, New Date(2024, 3, 6), 2)
        SaveLine(3, 1, 11, 7, 350, 350)
        SavePay(3, 5, 350, 5)
    End Sub

    ''' <summary>The report's cells as text, each cell after a "|": "|P11 : Coffee|50.00|3".</summary>
    Private Shared Function Cells(ByVal html As String) As String
        Dim rx = Function(input As String, pattern As String, replacement As String) System.Text.RegularExpressions.Regex.Replace(input, pattern, replacement)
        Return rx(rx(rx(html, "<t[dh][^>]*>", "|"), "<[^>]*>", ""), "\s*\|\s*", "|")
    End Function

    <Fact>
    Public Sub SaleByProduct_ShowsTheProductSummaryOfTheRange()
        SaveSales()
        Dim html As String = New BackOfficeReport().SaleByProduct_New(Cnn, "gray", "admin", 1, StartLiteral, EndLiteral, 1, "", "", "", False, Db.LangPath)
        Dim text As String = Cells(html)
        Assert.Contains("|P11 : Coffee|50.00|3|150.00|10.00|140.00|", text)
        Assert.Contains("|SET20 : Lunch Set|150.00|1|150.00|30.00|120.00|", text)
        Assert.Contains("|**P21 : Soup|0.00|2|0.00|0.00|0.00|", text)
        Assert.Contains("|Grand Summary :|7|340.00|40.00|300.00", text)
    End Sub
End Class
