Public Class IxlaZoValueDesignTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    Private Sub SaveShopAndReceipt(ByVal transactionID As Integer, ByVal receiptID As Integer, ByVal salePrice As Decimal)
        If transactionID = 1 Then
            Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One", "IsShop", 1)
            Db.Insert("DocumentType", "DocumentTypeID", 1, "ComputerID", 1, "LangID", 1, "DocumentTypeHeader", "RC")
        End If
        Db.Insert("OrderTransaction", "TransactionID", transactionID, "ComputerID", 1, "CloseComputerID", 1, "ShopID", 1, "DocType", 1, _
                  "SaleDate", New Date(2024, 3, 5), "TransactionStatusID", 2, "ReceiptYear", 2024, "ReceiptMonth", 3, "ReceiptID", receiptID, _
                  "ReceiptSalePrice", salePrice)
    End Sub

    Private Sub SaveVoucher(ByVal transactionID As Integer, ByVal voucherTypeID As Integer, ByVal referenceNo As String, ByVal discount As Decimal)
        Db.Insert("PayByVoucher", "TransactionID", transactionID, "ComputerID", 1, "VoucherTypeID", voucherTypeID, "VoucherID", transactionID, "ReferenceNo", referenceNo)
        Db.Insert("OrderPromotionDiscountDetail", "TransactionID", transactionID, "ComputerID", 1, "LinkID", voucherTypeID, "VoucherID", transactionID, "DiscountPrice", discount)
    End Sub

    Private Function RedeemReport(ByVal voucherTypeIDs As String) As String
        Return New BackOfficeReport().IxlaZo_RedeemReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 1), New Date(2024, 4, 1), "1", voucherTypeIDs, Db.LangPath, "1")
    End Function

    <Fact>
    Public Sub RedeemReport_SubtotalsEachVoucherType()
        SaveShopAndReceipt(1, 12, 200D)
        SaveShopAndReceipt(2, 13, 90D)
        SaveShopAndReceipt(3, 14, 70D)
        Db.Insert("VoucherDetail", "VoucherTypeID", 3, "VoucherTypeName", "Coupon A", "RequireReferenceNo", 2)
        Db.Insert("VoucherDetail", "VoucherTypeID", 4, "VoucherTypeName", "Coupon B", "RequireReferenceNo", 2)
        Db.Insert("VoucherDetail", "VoucherTypeID", 5, "VoucherTypeName", "Gift", "RequireReferenceNo", 0)
        SaveVoucher(1, 3, "REF1|POS99", 25D)
        SaveVoucher(2, 3, "REF2", 15D)
        SaveVoucher(3, 4, "REF3", 10D)

        Dim promotions As DataTable = ReportShareSQL.ListIxlaZoPromotion(DbUtil, Cnn)
        Assert.Equal(2, promotions.Rows.Count)
        Assert.Equal("Coupon A", promotions.Rows(0)("VoucherTypeName"))

        Dim html As String = RedeemReport("3, 4")
        Assert.Contains("|S1-Shop One|Coupon A|5 March 2024|RC2403/00012|REF1|POS99|25.00|200.00|", Cells(html))
        Assert.Contains("|RC2403/00013|REF2||15.00|90.00|Summary for Coupon A |2|40.00|290.00|", Cells(html))
        Assert.Contains("|Summary for Coupon B |1|10.00|70.00|Summary All |3|50.00|360.00|", Cells(html))
        Assert.DoesNotContain("REF3", Cells(RedeemReport("3")))
    End Sub

    <Fact>
    Public Sub RedeemReport_NoRows_GivesHeaderOnly()
        Dim html As String = RedeemReport("")
        Assert.EndsWith("|ShopName|VoucherTypeName|SaleDate|ReceiptNo|Reference|POS TransactionID|Discount|Total Price|", Cells(html))
    End Sub

    Private Function LogReport(ByVal cardNo As String) As String
        Return New BackOfficeReport().ValueDesign_LogReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 1), New Date(2024, 4, 1), "1", "1, 2", cardNo, Db.LangPath, "1")
    End Function

    <Fact>
    Public Sub ValueDesignLogReport_ListsTheLogsOfTheCards()
        SaveShopAndReceipt(1, 12, 500D)
        Db.Insert("ValueDesign_FunctionType", "FunctionType", 1, "Description", "Charge", "DisplayInReport", 1)
        Db.Insert("ValueDesign_FunctionType", "FunctionType", 2, "Description", "Pay", "DisplayInReport", 1)
        Db.Insert("ValueDesign_FunctionType", "FunctionType", 3, "Description", "Check", "DisplayInReport", 0)
        Db.Insert("ValueDesign_LogInfo", "CardID", "C001", "FunctionType", 1, "ShopID", 1, "SaleDate", New Date(2024, 3, 5), _
                  "UpdateDate", New Date(2024, 3, 5, 10, 30, 0), "Amount", 500D, "BonusAmount", 50D, "TransactionID", 1, "ComputerID", 1)
        Db.Insert("ValueDesign_LogInfo", "CardID", "C002", "FunctionType", 2, "ShopID", 1, "SaleDate", New Date(2024, 3, 6), _
                  "UpdateDate", New Date(2024, 3, 6, 9, 0, 0), "Amount", 1234.5D, "TransactionID", 15, "ComputerID", 3)
        Db.Insert("ValueDesign_LogInfo", "CardID", "C003", "FunctionType", 1, "ShopID", 1, "SaleDate", New Date(2024, 3, 7), _
                  "UpdateDate", New Date(2024, 3, 7, 9, 0, 0), "Amount", 10D)

        Dim functionTypes As DataTable = ReportShareSQL.ListValueDesignFunctionTypeForReport(DbUtil, Cnn)
        Assert.Equal(2, functionTypes.Rows.Count)

        Dim html As String = LogReport("C001,C002")
        Assert.Contains("|C001|Charge|S1-Shop One|5 March 2024|500.00|50.00|RC2403/00012|5 March 2024 10:30:00|", Cells(html))
        Assert.Contains("|C002|Pay|S1-Shop One|6 March 2024|1,234.50|0.00|(Ref :15/ 3) |6 March 2024 09:00:00|", Cells(html))
        Assert.DoesNotContain("C003", html)
        Assert.Contains("|C003|", Cells(LogReport("")))
    End Sub

End Class
