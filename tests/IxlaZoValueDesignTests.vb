''' <summary>
''' Tests three report builders of BackOfficeReport against rows written straight into the test
''' database: the voucher redeem report, the card log report and the IxlaZo payment sale report.
''' Each test first stores a shop, a document type and receipts through SaveShopAndReceipt. It then
''' adds its own voucher, log or payment rows and reads the report for the month of those receipts.
''' Cells reduces the HTML to its cell texts, so runs of rows can be matched as one string.
''' SaveShopAndReceipt must be called for transaction 1 first in each test, because only that call
''' creates the shop and document type that the other receipts rely on.
''' </summary>
Public Class IxlaZoValueDesignTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>
    ''' Stores one receipt of shop 1. With year 2024, month 3 and header RC, receipt 12 is expected
    ''' to print as RC2403/00012. The shop and document type are written only on the call for
    ''' transaction 1, so repeated calls in one test add no duplicate rows.
    ''' </summary>
    Private Sub SaveShopAndReceipt(ByVal transactionID As Integer, ByVal receiptID As Integer, ByVal salePrice As Decimal)
        If transactionID = 1 Then
            Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One", "IsShop", 1)
            Db.Insert("DocumentType", "DocumentTypeID", 1, "ComputerID", 1, "LangID", 1, "DocumentTypeHeader", "RC")
        End If
        Db.Insert("OrderTransaction", "TransactionID", transactionID, "ComputerID", 1, "CloseComputerID", 1, "ShopID", 1, "DocType", 1, _
                  "SaleDate", New Date(2024, 3, 5), "TransactionStatusID", 2, "ReceiptYear", 2024, "ReceiptMonth", 3, "ReceiptID", receiptID, _
                  "ReceiptSalePrice", salePrice)
    End Sub

    ''' <summary>
    ''' Writes the voucher twice: PayByVoucher holds the reference text and
    ''' OrderPromotionDiscountDetail holds the discount. Both rows share the transaction ID, and the
    ''' same ID is reused as the voucher ID so the two rows pair up.
    ''' </summary>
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
        ' REF1|POS99 is expected to come out split into a Reference cell and a POS TransactionID
        ' cell. REF2 has no second part, so its POS cell stays empty.
        SaveVoucher(1, 3, "REF1|POS99", 25D)
        SaveVoucher(2, 3, "REF2", 15D)
        SaveVoucher(3, 4, "REF3", 10D)

        ' Only the two types with RequireReferenceNo 2 are expected in the list; Gift, with 0, is
        ' left out.
        Dim promotions As DataTable = ReportShareSQL.ListIxlaZoPromotion(DbUtil, Cnn)
        Assert.Equal(2, promotions.Rows.Count)
        Assert.Equal("Coupon A", promotions.Rows(0)("VoucherTypeName"))

        Dim html As String = RedeemReport("3, 4")
        Assert.Contains("|S1-Shop One|Coupon A|5 March 2024|RC2403/00012|REF1|POS99|25.00|200.00|", Cells(html))
        ' Coupon A subtotal: 2 receipts, discounts 25 + 15 = 40.00 and prices 200 + 90 = 290.00.
        ' The grand total adds Coupon B's 10.00 and 70.00, giving 3, 50.00 and 360.00.
        Assert.Contains("|RC2403/00013|REF2||15.00|90.00|Summary for Coupon A |2|40.00|290.00|", Cells(html))
        Assert.Contains("|Summary for Coupon B |1|10.00|70.00|Summary All |3|50.00|360.00|", Cells(html))
        ' Asking only for type 3 drops the type 4 voucher and its reference.
        Assert.DoesNotContain("REF3", Cells(RedeemReport("3")))
    End Sub

    <Fact>
    Public Sub RedeemReport_NoRows_GivesHeaderOnly()
        Dim html As String = RedeemReport("")
        Assert.EndsWith("|ShopName|VoucherTypeName|SaleDate|ReceiptNo|Reference|POS TransactionID|Discount|Total Price|", Cells(html))
    End Sub

    ''' <summary>
    ''' Function types 1 and 2 over the receipts' month; an empty card text asks for every card.
    ''' </summary>
    Private Function LogReport(ByVal cardNo As String) As String
        Return New BackOfficeReport().ValueDesign_LogReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 1), New Date(2024, 4, 1), "1", "1, 2", cardNo, Db.LangPath, "1")
    End Function

    <Fact>
    Public Sub ValueDesignLogReport_ListsTheLogsOfTheCards()
        SaveShopAndReceipt(1, 12, 500D)
        Db.Insert("ValueDesign_FunctionType", "FunctionType", 1, "Description", "Charge", "DisplayInReport", 1)
        Db.Insert("ValueDesign_FunctionType", "FunctionType", 2, "Description", "Pay", "DisplayInReport", 1)
        ' Function type 3 is not displayed in reports, so the list below has 2 rows.
        Db.Insert("ValueDesign_FunctionType", "FunctionType", 3, "Description", "Check", "DisplayInReport", 0)
        Db.Insert("ValueDesign_LogInfo", "CardID", "C001", "FunctionType", 1, "ShopID", 1, "SaleDate", New Date(2024, 3, 5), _
                  "UpdateDate", New Date(2024, 3, 5, 10, 30, 0), "Amount", 500D, "BonusAmount", 50D, "TransactionID", 1, "ComputerID", 1)
        ' C002 points at transaction 15 of computer 3, which has no receipt, and it has no bonus.
        ' So (Ref :15/ 3) is expected in place of a receipt number, with 0.00 as the bonus.
        Db.Insert("ValueDesign_LogInfo", "CardID", "C002", "FunctionType", 2, "ShopID", 1, "SaleDate", New Date(2024, 3, 6), _
                  "UpdateDate", New Date(2024, 3, 6, 9, 0, 0), "Amount", 1234.5D, "TransactionID", 15, "ComputerID", 3)
        ' C003 has no transaction and is expected only when no card filter is given.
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

    ''' <summary>
    ''' Stores three receipts and moves transaction 3 to the next day. It pays them with pay types 8
    ''' and 9, whose card holder names BZ1 to BZ3 fill the transaction column. The 50.00 cash
    ''' payment of type 1 is expected in no column. isDaily chooses the per-receipt list, and its
    ''' negation, the flag after it, chooses the summary.
    ''' </summary>
    Private Function SaleReport(ByVal shops As String, ByVal isDaily As Boolean) As String
        SaveShopAndReceipt(1, 12, 0D)
        SaveShopAndReceipt(2, 13, 0D)
        SaveShopAndReceipt(3, 14, 0D)
        Db.Execute("UPDATE OrderTransaction SET SaleDate = '2024-03-06' WHERE TransactionID = 3")
        ' A second DocumentType row for language 2, beside the language 1 row that
        ' SaveShopAndReceipt wrote.
        Db.Insert("DocumentType", "DocumentTypeID", 1, "ComputerID", 1, "LangID", 2, "DocumentTypeHeader", "RC")
        Db.Insert("PayType", "TypeID", 8, "DisplayName", "Ixla Pay")
        Db.Insert("PayType", "TypeID", 9, "DisplayName", "Ixla Point")
        Db.Insert("PayType", "TypeID", 1, "DisplayName", "Cash")
        Db.Insert("PayDetail", "TransactionID", 1, "ComputerID", 1, "PayTypeID", 8, "IsFromEDC", 5, "Amount", 100D, "CardHolderName", "BZ1")
        Db.Insert("PayDetail", "TransactionID", 1, "ComputerID", 1, "PayTypeID", 1, "Amount", 50D)
        Db.Insert("PayDetail", "TransactionID", 2, "ComputerID", 1, "PayTypeID", 9, "IsFromEDC", 5, "Amount", 30D, "CardHolderName", "BZ2")
        Db.Insert("PayDetail", "TransactionID", 3, "ComputerID", 1, "PayTypeID", 8, "IsFromEDC", 5, "Amount", 20D, "CardHolderName", "BZ3")
        Return New BackOfficeReport().IxlaZo_SaleReport(Cnn, "gray", "admin", 1, New Date(2024, 3, 1), New Date(2024, 4, 1), shops, _
                                                        isDaily, Not isDaily, False, False, Db.LangPath, "1")
    End Function

    <Fact>
    Public Sub SaleReport_Daily_ListsIxlaZoPaymentsByReceipt()
        Dim html As String = SaleReport("1", True)
        Assert.Contains("|SaleDate|ReceiptNo|Ixlazos TransactionID|Ixla Pay|Ixla Point|Total Payment|", Cells(html))
        ' A pay type that a receipt did not use shows - in its column.
        Assert.Contains("|05/03/2024|RC2403/00012|BZ1|100.00|-|100.00|05/03/2024|RC2403/00013|BZ2|-|30.00|30.00|", Cells(html))
        ' Summary: Ixla Pay 100 + 20 = 120.00 and Ixla Point 30.00, for 150.00 in all; the cash
        ' stays out.
        Assert.Contains("|06/03/2024|RC2403/00014|BZ3|20.00|-|20.00|Summary |120.00|30.00|150.00|", Cells(html))
    End Sub

    <Theory>
    <InlineData("1", "|SaleDate|Ixla Pay|Ixla Point|Total Payment|05/03/2024|100.00|30.00|130.00|06/03/2024|20.00|-|20.00|Summary |120.00|30.00|150.00|")>
    <InlineData("1, 2", "|ShopName|Ixla Pay|Ixla Point|Total Payment|Shop One|120.00|30.00|150.00|Summary |120.00|30.00|150.00|")>
    Public Sub SaleReport_SumsByDateForOneShopAndByShopForMore(ByVal shops As String, ByVal expected As String)
        ' For shop 1 alone the rows are per day: 100 + 30 = 130.00 on the first day and 20.00 on
        ' the next. For shops 1 and 2 the rows are per shop, and only Shop One has data.
        Assert.Equal(expected, Cells(SaleReport(shops, False)))
    End Sub

End Class
