''' <summary>
''' Tests three custom sale reports of BackOfficeReport and the OC/Ent group list of ReportShareSQL.
''' The OC/Ent report sums promotion discounts per product group, in sections chosen by the pay type
''' or voucher price group linked to each OC/Ent group. The Paste and Cyteren summaries read report
''' groups created by SaveMapping, which maps product depts to a new group and inserts one product
''' per dept with ID dept × 10, so product 200 belongs to dept 20. Cells flattens the HTML into
''' pipe-separated cell text, so the asserts check column order as well as values.
''' </summary>
Public Class RensavioReportTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    Private Sub SaveShopAndProducts()
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One", "IsShop", 1)
        ' The header RC, together with ReceiptYear 2024, ReceiptMonth 3 and receipt ID 12, yields
        ' the printed number RC2403/00012.
        Db.Insert("DocumentType", "DocumentTypeID", 1, "ComputerID", 1, "LangID", 1, "DocumentTypeHeader", "RC")
        Db.Insert("ProductGroup", "ProductGroupID", 1, "ProductGroupCode", "F", "ProductGroupName", "Food")
        Db.Insert("ProductGroup", "ProductGroupID", 2, "ProductGroupCode", "D", "ProductGroupName", "Drink")
        Db.Insert("ProductDept", "ProductDeptID", 10, "ProductGroupID", 1)
        Db.Insert("ProductDept", "ProductDeptID", 20, "ProductGroupID", 2)
        ' Product 100 sits in dept 10 of Food and product 200 in dept 20 of Drink.
        Db.Insert("Products", "ProductID", 100, "ProductDeptID", 10)
        Db.Insert("Products", "ProductID", 200, "ProductDeptID", 20)
    End Sub

    ''' <summary>
    ''' Takes pairs of product ID and discount. Each pair adds an order line and a price group 5
    ''' discount on that line, and OrderDetailID i + 1 ties the two together. The array must hold an
    ''' even count of values, since each step reads two.
    ''' </summary>
    Private Sub SaveReceipt(ByVal transactionID As Integer, ByVal receiptID As Integer, ByVal ParamArray productAndDiscount() As Decimal)
        Db.Insert("OrderTransaction", "TransactionID", transactionID, "ComputerID", 1, "CloseComputerID", 1, "ShopID", 1, "DocType", 1, _
                  "SaleDate", New Date(2024, 3, 5), "TransactionStatusID", 2, "ReceiptYear", 2024, "ReceiptMonth", 3, "ReceiptID", receiptID)
        For i As Integer = 0 To productAndDiscount.Length - 1 Step 2
            Db.Insert("OrderDetail", "TransactionID", transactionID, "ComputerID", 1, "OrderDetailID", i + 1, "ProductID", CInt(productAndDiscount(i)), "OrderStatusID", 1)
            Db.Insert("OrderPromotionDiscountDetail", "TransactionID", transactionID, "ComputerID", 1, "OrderDetailID", i + 1, _
                      "PriceGroupID", 5, "DiscountPrice", productAndDiscount(i + 1))
        Next
    End Sub

    Private Function OCEntReport(ByVal groupIDs() As Integer, ByVal columnTypes() As Integer) As String
        ' Covers 1 March to 1 April for shop "1". Callers choose only the OC/Ent group IDs and
        ' their column types.
        Return New BackOfficeReport().Rensavio_OCEntReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 1), New Date(2024, 4, 1), "1", _
                                                           True, False, False, groupIDs, columnTypes, Db.LangPath, "1")
    End Function

    <Fact>
    Public Sub OCEntReport_SumsDiscountsByPaymentAndDiscountGroup()
        SaveShopAndProducts()
        ' Receipt 1, numbered 12, gives Food product 100 a discount of 150 and Drink product 200 a
        ' discount of 40.
        SaveReceipt(1, 12, 100, 150D, 200, 40D)
        ' Receipt 1 is paid with pay type 7, which group 1 (OC) links to. Receipt 2 is paid by a
        ' voucher of price group 5, which group 2 (Ent) links to, so each receipt lands in one
        ' section.
        Db.Insert("PayDetail", "TransactionID", 1, "ComputerID", 1, "PayTypeID", 7, "PaidByName", "Guest A")
        Db.Insert("PayType", "TypeID", 7, "DisplayName", "Officer Check")
        SaveReceipt(2, 13, 100, 80D)
        Db.Insert("PayByVoucher", "TransactionID", 2, "ComputerID", 1, "PriceGroupID", 5, "ReferenceNo", "Boss")
        Db.Insert("PromotionPriceGroup", "PriceGroupID", 5, "PromotionPriceName", "Staff Meal")
        Db.Insert("CustomReport_OCEntGroup", "GroupID", 1, "GroupName", "OC")
        Db.Insert("CustomReport_OCEntGroup", "GroupID", 2, "GroupName", "Ent")
        Db.Insert("CustomReport_OCEntGroupLink", "GroupID", 1, "LinkID", 7)
        Db.Insert("CustomReport_OCEntGroupLink", "GroupID", 2, "LinkID", 5)

        ' The groups come back in GroupID order.
        Dim groups As DataTable = ReportShareSQL.Rensavio_ListOCEntGroup(DbUtil, Cnn)
        Assert.Equal("OC", groups.Rows(0)("GroupName"))
        Assert.Equal("Ent", groups.Rows(1)("GroupName"))

        Dim html As String = OCEntReport({1, 2}, {1, 2})
        Assert.Contains("OC : Officer Check", html)
        Assert.Contains("Ent : Staff Meal", html)
        Assert.Contains("RC2403/00012", html)
        Assert.Contains("Guest A", html)
        ' Drink is listed before Food even though Food has the lower group ID.
        Assert.Contains("|Date|Reciept#|Remark|Drink|Food|Total|", Cells(html))
        ' The OC row and its section total are Drink 40 + Food 150 = 190, with the payer's name as
        ' the remark.
        Assert.Contains("|Guest A|40.00|150.00|190.00|Total |40.00|150.00|190.00|", Cells(html))
        ' The Ent row has no Drink discount, so its cell is empty and its section total shows "-".
        ' The grand summary adds both sections: Drink 40, Food 150 + 80 = 230, total 270.
        Assert.Contains("|Boss||80.00|80.00|Total |-|80.00|80.00|Grand Summary |40.00|230.00|270.00|", Cells(html))
    End Sub

    Private Sub SaveMapping(ByVal groupID As Integer, ByVal name As String, ByVal columnType As Integer, ByVal deptIDs() As Integer, Optional ByVal deptDetail As Integer = 0)
        ' Ordering copies the group ID, so report groups appear in the order of their IDs.
        Db.Insert("CustomReport_MappingProductGroup", "NewProductGroupID", groupID, "NewProductGroupName", name, "ColumnType", columnType, _
                  "DisplayProductDeptDetail", deptDetail, "Ordering", groupID)
        For Each deptID As Integer In deptIDs
            Db.Insert("CustomReport_MappingProductGroupDetail", "NewProductGroupID", groupID, "ProductDeptID", deptID)
            ' Each mapped dept gets a product with ID dept × 10, so sale lines can name product
            ' 100 for dept 10.
            Db.Insert("Products", "ProductID", deptID * 10, "ProductDeptID", deptID)
        Next
    End Sub

    Private Sub SaveSale(ByVal transactionID As Integer, ByVal saleMode As Integer, ByVal customers As Integer, ByVal serviceCharge As Decimal, ByVal vat As Decimal)
        Db.Insert("OrderTransaction", "TransactionID", transactionID, "ComputerID", 1, "ShopID", 1, "SaleDate", New Date(2024, 3, 5), "TransactionStatusID", 2, _
                  "ReceiptID", transactionID, "SaleMode", saleMode, "NoCustomer", customers, "ServiceCharge", serviceCharge, "TransactionVAT", vat)
    End Sub

    ''' <summary>Saves a line of product (dept * 10) and amount, then pairs of column name and value.</summary>
    Private Sub SaveLine(ByVal transactionID As Integer, ByVal lineID As Integer, ByVal productID As Integer, ByVal amount As Decimal, ByVal ParamArray columnsAndValues() As Object)
        ' The fixed columns come first and the caller's name/value pairs are appended, so each
        ' line can add columns such as SalePrice, VATType or SaleMode.
        Dim values As New List(Of Object) From {"TransactionID", transactionID, "ComputerID", 1, "OrderDetailID", lineID, "ProductID", productID, _
                                                 "Amount", amount, "OrderStatusID", 1}
        values.AddRange(columnsAndValues)
        Db.Insert("OrderDetail", values.ToArray())
    End Sub

    ''' <summary>Shop 1, the Food group (dept 10) and the Beverage group split by dept, with dept 20 mapped to Wine, compared as Bev/Food.</summary>
    Private Sub SavePasteGroups(ByVal beverageDeptIDs() As Integer)
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One")
        SaveMapping(1, "Food", 1, {10})
        SaveMapping(2, "Beverage", 1, beverageDeptIDs, 1)
        ' Only dept 20 gets a dept mapping, so sales of any other Beverage dept fall under No
        ' Mapping.
        Db.Insert("CustomReport_MappingProductDept", "NewProductDeptID", 5, "NewProductDeptName", "Wine", "NewProductGroupID", 2)
        Db.Insert("CustomReport_MappingProductDeptDetail", "NewProductDeptID", 5, "ProductDeptID", 20)
        Db.Insert("CustomReport_PasteCompareSaleGroupColumn", "MappingProductGroupID", 2, "CompareWithMappingProductGroupID", 1, "DisplayName", "Bev/Food")
    End Sub

    <Fact>
    Public Sub PasteReport_SumsGroupsDeptsServiceChargeVATAndOCEntByDate()
        ' Depts 20 and 21 both belong to Beverage, but 21 has no dept mapping.
        SavePasteGroups({20, 21})
        SaveMapping(3, "OC", 2, {30})
        SaveMapping(4, "Ent", 3, {40})
        SaveSale(1, 1, 2, 10D, 14D)
        ' Food at 107 with VATType 1 and 7 % shows as 100.00, while the Wine line with VATType 2
        ' keeps its price of 50.
        SaveLine(1, 1, 100, 1D, "SalePrice", 107D, "VATType", 1, "VATPercent", 7D)
        SaveLine(1, 2, 200, 2D, "SalePrice", 50D, "VATType", 2, "VATPercent", 7D)
        SaveLine(1, 3, 210, 1D, "SalePrice", 30D)
        SaveLine(1, 4, 300, 1D, "SalePrice", 20D)
        SaveLine(1, 5, 400, 1D, "SalePrice", 100D, "VATType", 2, "VATPercent", 7D)

        Dim html As String = Cells(New BackOfficeReport().RensavioPasteSummarySaleReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 5), New Date(2024, 3, 7), "1", Db.LangPath, "1"))
        Assert.StartsWith("|Date|Food|Beverage|Total Revenue|Service Charge|OC|VAT|Ent|Total Sale|Bev/Food|Sale Analysis||||Wine|No Mapping|Total Beverage|", html)
        ' Wine 50 and No Mapping 30 make Total Beverage 80, and Total Revenue is 100 + 80 = 180.
        ' Total Sale is 180 + 10 + 20 + 7 + 107 = 324, and Bev/Food is 80/100 = 0.80. Then come 1
        ' bill and 2 customers, with 324 − 7 VAT = 317 per bill and 317/2 = 158.50 per customer.
        Assert.Contains("|05/03/2024|100.00|50.00|30.00|80.00|180.00|10.00|20.00|7.00|107.00|324.00|0.80|1|2|317.00|158.50|", html)
        ' A day with no sales still gets a row of zeros, with "-" in the ratio and average cells.
        Assert.Contains("|06/03/2024|0.00|0.00|0.00|0.00|0.00|0.00|0.00|0.00|0.00|0.00|-|0|0|-|-|", html)
        Assert.EndsWith("||100.00|50.00|30.00|80.00|180.00|10.00|20.00|7.00|107.00|324.00|0.80|1|2|317.00|158.50|", html)
    End Sub

    <Fact>
    Public Sub PasteReport_CountsAGroupWithOneMappedDeptInTheTotals()
        SavePasteGroups({20})
        SaveSale(1, 1, 2, 10D, 1.3D)
        SaveLine(1, 1, 100, 1D, "SalePrice", 50D)
        SaveLine(1, 2, 200, 1D, "SalePrice", 70D)

        Dim html As String = Cells(New BackOfficeReport().RensavioPasteSummarySaleReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 5), New Date(2024, 3, 7), "1", Db.LangPath, "1"))
        ' Every Beverage dept is mapped and there are no OC or Ent groups, so the No Mapping, OC
        ' and Ent columns are left out.
        Assert.StartsWith("|Date|Food|Beverage|Total Revenue|Service Charge|VAT|Total Sale|Bev/Food|Sale Analysis||||Wine|Total Beverage|", html)
        ' Total Sale is 120 + 10 + 1.30 = 131.30, and Bev/Food is 70/50 = 1.40.
        Assert.Contains("|05/03/2024|50.00|70.00|70.00|120.00|10.00|1.30|131.30|1.40|", html)
    End Sub

    <Fact>
    Public Sub PasteReport_SumsServiceChargeVATAndCountsOfEveryShop()
        SavePasteGroups({20})
        Db.Insert("ProductLevel", "ProductLevelID", 2, "ProductLevelCode", "S2", "ProductLevelName", "Shop Two")
        SaveSale(1, 1, 2, 10D, 1.3D)
        SaveLine(1, 1, 100, 1D, "SalePrice", 50D)
        Db.Insert("OrderTransaction", "TransactionID", 2, "ComputerID", 1, "ShopID", 2, "SaleDate", New Date(2024, 3, 5), "TransactionStatusID", 2, _
                  "ReceiptID", 2, "SaleMode", 1, "NoCustomer", 3, "ServiceCharge", 5D, "TransactionVAT", 0.7D)
        SaveLine(2, 1, 200, 1D, "SalePrice", 70D)

        Dim html As String = Cells(New BackOfficeReport().RensavioPasteSummarySaleReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 5), New Date(2024, 3, 6), "1, 2", Db.LangPath, "1"))
        ' Shop 2's sale joins shop 1's: service charge 10 + 5 = 15, VAT 1.3 + 0.7 = 2, and
        ' customers 2 + 3 = 5. The Total Sale less VAT, 137 − 2 = 135, gives 67.50 per bill and
        ' 27.00 per customer.
        Assert.Contains("|05/03/2024|50.00|70.00|70.00|120.00|15.00|2.00|137.00|1.40|2|5|67.50|27.00|", html)
    End Sub

    <Fact>
    Public Sub CyterenReport_SplitsDineInAndWineBarSales()
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One")
        SaveMapping(11, "Retail Food", 11, {10})
        SaveMapping(12, "Wine", 12, {20})
        ' Sale 1 uses SaleMode 2 and sale 2 uses SaleMode 1, and the report places their lines in
        ' separate column sections.
        SaveSale(1, 2, 2, 0D, 7D)
        SaveLine(1, 1, 100, 2D, "SaleMode", 2, "SalePriceBeforeVAT", 100D, "SalePriceVAT", 7D)
        SaveSale(2, 1, 3, 20D, 15.4D)
        SaveLine(2, 1, 200, 1D, "SaleMode", 1, "SalePriceBeforeVAT", 200D, "SalePriceVAT", 14D, "ServiceChargeBeforeVAT", 20D, "ServiceChargeVAT", 1.4D)
        ' Product 100 sold in SaleMode 1 is expected under No Mapping of that section, where only
        ' Wine is mapped.
        SaveLine(2, 2, 100, 1D, "SaleMode", 1, "SalePriceBeforeVAT", 50D, "SalePrice", 50D)

        Dim html As String = Cells(New BackOfficeReport().RensavioCyterenSummarySaleReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 5), New Date(2024, 3, 6), "1", Db.LangPath, "1"))
        Assert.Contains("|Date|QTY|Retail Food|Sub Total|VAT|Total|Check|Average Check|Cover|Average Cover|QTY|Wine|QTY|No Mapping|Sub Total|ServiceCharge|VAT|Total|", html)
        ' The SaleMode 2 part has qty 2, 100 + 7 VAT = 107, and 1 check and 2 covers averaging 100
        ' and 50 before VAT. The SaleMode 1 part has Wine 200 and No Mapping 50 for 250, plus 20
        ' service charge and 15.40 VAT, which makes 285.40. It shows 250 + 20 = 270 per check and
        ' 270/3 = 90 per cover. The last cell is 107 + 285.40 = 392.40.
        Assert.Contains("|05/03/2024|2|100.00|100.00|7.00|107.00|1|100.00|2|50.00|1|200.00|1|50.00|250.00|20.00|15.40|285.40|1|270.00|3|90.00|392.40|", html)
        Assert.EndsWith("||2|100.00|100.00|7.00|107.00|1|100.00|2|50.00|1|200.00|1|50.00|250.00|20.00|15.40|285.40|1|270.00|3|90.00|392.40|", html)
    End Sub

    <Fact>
    Public Sub OCEntReport_NoRows_GivesHeaderOnly()
        SaveShopAndProducts()
        ' With no receipts, the report ends at the Total header and writes no Grand Summary.
        Dim html As String = OCEntReport({1}, {1})
        Assert.DoesNotContain("Grand Summary", html)
        Assert.EndsWith("Total</th></tr></table>", html)
    End Sub

End Class
