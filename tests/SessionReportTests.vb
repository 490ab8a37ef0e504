''' <summary>
''' Tests the end-of-day session report of BackOfficeReport for shop 11. Each test stores sessions,
''' receipts with their payments, and cash movements, then searches the returned HTML for exact
''' rows. Row builds the markup of a label-and-amount line so that amounts match exactly. The theory
''' checks which sections each report type draws. The last test passes a bad date literal and
''' expects the error text instead of a table.
''' </summary>
Public Class SessionReportTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    Private Sub SaveReceipt(ByVal sessionID As Integer, ByVal transactionID As Integer, ByVal statusID As Integer, ByVal salePrice As Decimal, ByVal discount As Decimal, _
        ByVal serviceCharge As Decimal, ByVal vat As Decimal, ByVal payPrice As Decimal, ByVal payTypeID As Integer)
        ' ReceiptTotalAmount is set to transactionID + 2 and appears in no expected row. Each
        ' receipt gets one PayDetail that pays the whole payPrice with payTypeID.
        Db.Insert("OrderTransaction", "TransactionID", transactionID, "ComputerID", 1, "ShopID", 11, "SessionID", sessionID, "TransactionStatusID", statusID, _
            "ReceiptSalePrice", salePrice, "ReceiptTotalAmount", transactionID + 2, "ReceiptDiscount", discount, "ServiceCharge", serviceCharge, "TransactionVAT", vat, "ReceiptPayPrice", payPrice)
        Db.Insert("PayDetail", "TransactionID", transactionID, "ComputerID", 1, "PayTypeID", payTypeID, "Amount", payPrice)
    End Sub

    Private Sub SaveCash(ByVal sessionID As Integer, ByVal transactionID As Integer, ByVal movement As Integer, ByVal amount As Decimal)
        ' A movement of 1 later shows as Cash Out and -1 as Cash In.
        Db.Insert("CashOutOrderTransaction", "TransactionID", transactionID, "ComputerID", 1, "ShopID", 11, "SessionID", sessionID, _
            "CashMovement", movement, "TotalCashOutPrice", amount, "TransactionStatusID", 2)
    End Sub

    ''' <summary>A line drawn as LeftRemarkText: the label, an empty cell, the amount.</summary>
    Private Shared Function Row(ByVal label As String, ByVal amount As String) As String
        Return label & "</td><td class=""smallText""></td><td class=""smallText"">" & amount & "</td>"
    End Function

    ''' <summary>
    ''' Type 0 draws both sections, 1 only the sale rows and 2 only the non-sale rows.
    ''' </summary>
    <Theory>
    <InlineData(0, True, True)>
    <InlineData(1, True, False)>
    <InlineData(2, False, True)>
    Public Sub EndDaySessionReport_SumsTheShopSessionsOfTheDates(ByVal reportType As Integer, ByVal hasSale As Boolean, ByVal hasNonSale As Boolean)
        Db.Insert("ProductLevel", "ProductLevelID", 11, "ProductLevelCode", "S11", "ProductLevelName", "Main Shop")
        Db.Insert("PayType", "TypeID", 1, "DisplayName", "Cash", "PayTypeOrdering", 1)
        Db.Insert("PayType", "TypeID", 2, "DisplayName", "Credit Card", "PayTypeOrdering", 2)
        Db.Insert("SessionEnquiry", "SessionID", 5, "ComputerID", 1, "ShopID", 11, "SessionDate", New Date(2024, 1, 31), "OpenSessionAmount", 500)
        SaveReceipt(5, 1, 2, 1000D, 50D, 95D, 72.45D, 1117.45D, 1)
        SaveReceipt(5, 2, 2, 200.5D, 0D, 20.05D, 15.44D, 235.99D, 2)
        ' This receipt has status 3, so none of its 777 or 7 amounts reach any total.
        SaveReceipt(5, 3, 3, 777D, 7D, 7D, 7D, 777D, 1)
        SaveCash(5, 1, 1, 300.25D)
        SaveCash(5, 2, -1, 150D)
        ' The next day's session is past the end date.
        Db.Insert("SessionEnquiry", "SessionID", 6, "ComputerID", 1, "ShopID", 11, "SessionDate", New Date(2024, 2, 1), "OpenSessionAmount", 40)
        SaveReceipt(6, 4, 2, 999D, 9D, 9D, 9D, 999D, 1)
        SaveCash(6, 3, 1, 88D)

        ' The end date is 1 February, yet session 6 of that day is left out and the header ends at
        ' 31/01/2024.
        Dim html As String = New BackOfficeReport().ConsolidateSession_EndDaySessionReport("", "", 11, 1, 1, reportType, "'2024-01-31'", "'2024-02-01'", 0, Cnn)

        Assert.StartsWith("<table>", html)
        Assert.Contains("S11 Main Shop", html)
        Assert.Contains("31/01/2024 - 31/01/2024", html)
        ' Sums of receipts 1 and 2: 1000 + 200.5 = 1,200.50 and 95 + 20.05 = 115.05. VAT is 72.45
        ' + 15.44 = 87.89. Total Payment is 1,117.45 + 235.99 = 1,353.44, and because its cells
        ' use boldText it is not built with Row.
        Dim saleRows() As String = {Row("Total Sale", "1,200.50"), Row("Discount", "50.00"), Row("Service Charge", "115.05"), _
            Row("VAT", "87.89"), "Total Payment</td><td class=""boldText""></td><td class=""boldText"">1,353.44", _
            Row("Cash", "1,117.45"), Row("Credit Card", "235.99")}
        Dim nonSaleRows() As String = {Row("Open Session Amount", "500.00"), Row("Cash In", "150.00"), Row("Cash Out", "300.25")}
        For Each expected As String In saleRows
            ' Assert.Equal on Contains also proves that a section's rows are absent when its flag
            ' is False.
            Assert.Equal(hasSale, html.Contains(expected))
        Next
        For Each expected As String In nonSaleRows
            Assert.Equal(hasNonSale, html.Contains(expected))
        Next
    End Sub

    <Fact>
    Public Sub EndDaySessionReport_ReturnsTheErrorTextWhenTheQueryFails()
        ' An unquoted NoSuchDate end date makes the query fail.
        Dim html As String = New BackOfficeReport().ConsolidateSession_EndDaySessionReport("", "", 11, 1, 1, 0, "'2024-01-31'", "NoSuchDate", 0, Cnn)

        Assert.DoesNotContain("<table>", html)
        Assert.Contains("NoSuchDate", html)
    End Sub
End Class
