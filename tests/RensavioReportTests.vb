Public Class RensavioReportTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    Private Sub SaveShopAndProducts()
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One", "IsShop", 1)
        Db.Insert("DocumentType", "DocumentTypeID", 1, "ComputerID", 1, "LangID", 1, "DocumentTypeHeader", "RC")
        Db.Insert("ProductGroup", "ProductGroupID", 1, "ProductGroupCode", "F", "ProductGroupName", "Food")
        Db.Insert("ProductGroup", "ProductGroupID", 2, "ProductGroupCode", "D", "ProductGroupName", "Drink")
        Db.Insert("ProductDept", "ProductDeptID", 10, "ProductGroupID", 1)
        Db.Insert("ProductDept", "ProductDeptID", 20, "ProductGroupID", 2)
        Db.Insert("Products", "ProductID", 100, "ProductDeptID", 10)
        Db.Insert("Products", "ProductID", 200, "ProductDeptID", 20)
    End Sub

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
        Return New BackOfficeReport().Rensavio_OCEntReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 1), New Date(2024, 4, 1), "1", _
                                                           True, False, False, groupIDs, columnTypes, Db.LangPath, "1")
    End Function

    <Fact>
    Public Sub OCEntReport_SumsDiscountsByPaymentAndDiscountGroup()
        SaveShopAndProducts()
        SaveReceipt(1, 12, 100, 150D, 200, 40D)
        Db.Insert("PayDetail", "TransactionID", 1, "ComputerID", 1, "PayTypeID", 7, "PaidByName", "Guest A")
        Db.Insert("PayType", "TypeID", 7, "DisplayName", "Officer Check")
        SaveReceipt(2, 13, 100, 80D)
        Db.Insert("PayByVoucher", "TransactionID", 2, "ComputerID", 1, "PriceGroupID", 5, "ReferenceNo", "Boss")
        Db.Insert("PromotionPriceGroup", "PriceGroupID", 5, "PromotionPriceName", "Staff Meal")
        Db.Insert("CustomReport_OCEntGroup", "GroupID", 1, "GroupName", "OC")
        Db.Insert("CustomReport_OCEntGroup", "GroupID", 2, "GroupName", "Ent")
        Db.Insert("CustomReport_OCEntGroupLink", "GroupID", 1, "LinkID", 7)
        Db.Insert("CustomReport_OCEntGroupLink", "GroupID", 2, "LinkID", 5)

        Dim groups As DataTable = ReportShareSQL.Rensavio_ListOCEntGroup(DbUtil, Cnn)
        Assert.Equal("OC", groups.Rows(0)("GroupName"))
        Assert.Equal("Ent", groups.Rows(1)("GroupName"))

        Dim html As String = OCEntReport({1, 2}, {1, 2})
        Assert.Contains("OC : Officer Check", html)
        Assert.Contains("Ent : Staff Meal", html)
        Assert.Contains("RC2403/00012", html)
        Assert.Contains("Guest A", html)
        Assert.Contains("|Date|Reciept#|Remark|Drink|Food|Total|", Cells(html))
        Assert.Contains("|Guest A|40.00|150.00|190.00|Total |40.00|150.00|190.00|", Cells(html))
        Assert.Contains("|Boss||80.00|80.00|Total |-|80.00|80.00|Grand Summary |40.00|230.00|270.00|", Cells(html))
    End Sub

    <Fact>
    Public Sub OCEntReport_NoRows_GivesHeaderOnly()
        SaveShopAndProducts()
        Dim html As String = OCEntReport({1}, {1})
        Assert.DoesNotContain("Grand Summary", html)
        Assert.EndsWith("Total</th></tr></table>", html)
    End Sub

End Class

''' <summary>The texts of the cells of a report, each closed by "|" (empty cells give "||").</summary>
Public Module ReportCells
    Public Function Cells(ByVal html As String) As String
        Dim text As String = System.Text.RegularExpressions.Regex.Replace(html, "</t[dh]>", "|")
        text = System.Text.RegularExpressions.Regex.Replace(text, "<[^>]*>", "")
        Return "|" & System.Net.WebUtility.HtmlDecode(text).Replace("  ", " ")
    End Function
End Module
