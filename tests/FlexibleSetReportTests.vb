''' <summary>
''' Checks BackOfficeReport.ProductDetailInFlexibleSetReport over sets saved by SaveSetSale, each a
''' set line with two product lines under it, read through Cells so that every cell ends in a bar.
''' Report saves the shops, products and sale modes itself, then runs the report for March 2024 over
''' the shops given, with flags that split sets by shop or by sale mode.
''' </summary>
Public Class FlexibleSetReportTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>Saves a receipt of one shop and sale mode selling set 500 (two sets) made of products 100 and 200.</summary>
    Private Sub SaveSetSale(ByVal transactionID As Integer, ByVal shopID As Integer, ByVal saleMode As Integer, ByVal salePrice As Decimal, Optional ByVal status As Integer = 1)
        ' The transaction is status 2 on 5 March 2024, inside the March range; only the set line
        ' takes the given price, mode and status.
        Db.Insert("OrderTransaction", "TransactionID", transactionID, "ComputerID", 1, "ShopID", shopID, "SaleDate", New Date(2024, 3, 5), _
                  "TransactionStatusID", 2, "ReceiptID", transactionID)
        ' Two sets at retail 300 in all give Amount/Unit 300 / 2 = 150.00, and Diff is retail
        ' minus sale price, as in 300 - 250 = 50.00.
        Db.Insert("OrderDetail", "TransactionID", transactionID, "ComputerID", 1, "OrderDetailID", 1, "ProductID", 500, "Amount", 2D, _
                  "TotalRetailPrice", 300D, "TotalPrice", 300D, "SalePrice", salePrice, "SaleMode", saleMode, "OrderStatusID", status)
        ' ParentOrderDetailID 1 hangs both products under the set, where they print indented by a
        ' leading space.
        Db.Insert("OrderDetail", "TransactionID", transactionID, "ComputerID", 1, "OrderDetailID", 2, "ProductID", 100, "Amount", 2D, _
                  "ParentOrderDetailID", 1, "SaleMode", saleMode, "OrderStatusID", 1)
        Db.Insert("OrderDetail", "TransactionID", transactionID, "ComputerID", 1, "OrderDetailID", 3, "ProductID", 200, "Amount", 4D, _
                  "ParentOrderDetailID", 1, "SaleMode", saleMode, "OrderStatusID", 1)
    End Sub

    Private Function Report(ByVal shops As String, ByVal byShop As Boolean, ByVal bySaleMode As Boolean) As String
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One")
        Db.Insert("ProductLevel", "ProductLevelID", 2, "ProductLevelCode", "S2", "ProductLevelName", "Shop Two")
        Db.Insert("Products", "ProductID", 500, "ProductCode", "SET1", "ProductName", "Lunch Set")
        Db.Insert("Products", "ProductID", 100, "ProductCode", "P100", "ProductName", "Rice")
        Db.Insert("Products", "ProductID", 200, "ProductCode", "P200", "ProductName", "Soup")
        Db.Insert("SaleMode", "SaleModeID", 1, "SaleModeName", "Eat In")
        ' Only mode 2 has a prefix, put before the set and product names when modes are split.
        Db.Insert("SaleMode", "SaleModeID", 2, "SaleModeName", "Take Away", "PrefixText", "(T) ")
        Return New BackOfficeReport().ProductDetailInFlexibleSetReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 1), New Date(2024, 4, 1), shops, _
                                                                       byShop, bySaleMode, Db.LangPath, "1")
    End Function

    <Fact>
    Public Sub Report_ListsSetsWithTheirProducts()
        SaveSetSale(1, 1, 1, 250D)
        SaveSetSale(2, 1, 2, 270D)
        Dim html As String = Cells(Report("1", False, False))
        Assert.Contains("||Product Code|Product Name|Amount/Unit|Amount|Total Retail Price|Diff|Sale Price|", html)
        ' Unsplit, both sales merge: 2 + 2 sets, retail 600.00, sale 250 + 270 = 520.00, Diff
        ' 80.00; Rice 4, Soup 8, and the set's product total 4 + 8 = 12.
        Assert.Contains("||SET1|Lunch Set|150.00|4|600.00|80.00|520.00||P100| Rice||4|||||P200| Soup||8||||", html)
        Assert.Contains("||Total Product In Lunch Set||12||||Product Set Summary|", html)
        Assert.Contains("|SET1|Lunch Set|4|600.00|80.00|520.00|", html)
    End Sub

    <Theory>
    <InlineData("1", False, True, "|SET1|(T) Lunch Set|150.00|2|300.00|30.00|270.00||P100| (T) Rice||2|||||P200| (T) Soup||4|||||Total Product In (T) Lunch Set||6||||" & _
                                  "|SET1|Lunch Set|150.00|2|300.00|50.00|250.00||P100| Rice||2|||||P200| Soup||4|||||Total Product In Lunch Set||6||||")>
    <InlineData("1, 2", True, False, "|SET1|Lunch Set|150.00|2|300.00|50.00|250.00||P100| Rice||2|||||P200| Soup||4|||||Total Product In Lunch Set||6||||" & _
                                     "|SET1|Lunch Set|150.00|2|300.00|30.00|270.00||P100| Rice||2|||||P200| Soup||4|||||Total Product In Lunch Set||6||||")>
    Public Sub Report_SplitsSetsBySaleModeOrByShop(ByVal shops As String, ByVal byShop As Boolean, ByVal bySaleMode As Boolean, ByVal expected As String)
        SaveSetSale(1, 1, 1, 250D)
        ' The second sale differs only in the split under test, so two groups appear, the 270 one
        ' listed second by shop and first by sale mode.
        SaveSetSale(2, If(byShop, 2, 1), If(bySaleMode, 2, 1), 270D)
        Assert.Contains(expected, Cells(Report(shops, byShop, bySaleMode)))
    End Sub

    <Fact>
    Public Sub Report_ListsEachOrderStatusOfASetWithItsOwnProducts()
        SaveSetSale(1, 1, 1, 250D)
        ' Only the set line has status 5, yet that set forms its own group, with its own Rice and
        ' Soup.
        SaveSetSale(2, 1, 1, 270D, 5)
        Dim html As String = Cells(Report("1", False, False))
        Assert.Contains("|SET1|Lunch Set|150.00|2|300.00|50.00|250.00||P100| Rice||2|||||P200| Soup||4|||||Total Product In Lunch Set||6||||", html)
        Assert.Contains("|SET1|Lunch Set|150.00|2|300.00|30.00|270.00||P100| Rice||2|||||P200| Soup||4|||||Total Product In Lunch Set||6||||", html)
    End Sub

    <Fact>
    Public Sub Report_NoSets_GivesHeadersOnly()
        ' With no sale both tables print their headers only.
        Assert.EndsWith("|Sale Price|Product Set Summary|Product Code|Product Name|Amount|Total Retail Price|Diff|Sale Price|", Cells(Report("1", False, False)))
    End Sub

End Class
