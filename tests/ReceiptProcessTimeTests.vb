''' <summary>
''' Tests the quick-service receipt process time report in its by-bill (ByDay) and by-date
''' (ByDateRange) views. SaveReceipt and SaveLine store each time as an offset from the sale date
''' parsed by TimeSpan.Parse, so a value such as "1.00:05:00" falls after midnight. RunReport uses
''' shop "1" and the range 1 to 3 March unless told otherwise, and the asserts read durations as
''' mm:ss. Running the report also fills OrderTransactionTimeDetail, which the last test counts to
''' check that a repeated run does not store rows twice.
''' </summary>
Public Class ReceiptProcessTimeTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>Saves a receipt of shop 1 (or shopID) with its open and paid times on saleDate.</summary>
    Private Sub SaveReceipt(ByVal transactionID As Integer, ByVal saleDate As Date, ByVal openTime As String, ByVal paidTime As String, _
                            Optional ByVal statusID As Integer = 2, Optional ByVal shopID As Integer = 1)
        ' ReceiptPayPrice is 100 times the ID, so receipt 1 prints 100.00. ReceiptYear 2024 and
        ' ReceiptMonth 3 become the 2403 in the receipt number.
        Db.Insert("OrderTransaction", "TransactionID", transactionID, "ComputerID", 1, "CloseComputerID", 1, "DocType", 1, _
                  "ShopID", shopID, "SaleDate", saleDate, "TransactionStatusID", statusID, "ReceiptID", transactionID, _
                  "ReceiptYear", 2024, "ReceiptMonth", 3, "ReceiptPayPrice", 100 * transactionID, "ReceiptTotalAmount", transactionID, _
                  "OpenTime", saleDate.Add(TimeSpan.Parse(openTime)), "PaidTime", saleDate.Add(TimeSpan.Parse(paidTime)))
    End Sub

    ''' <summary>Saves an order line with its order, send-to-KDS and finish times.</summary>
    Private Sub SaveLine(ByVal transactionID As Integer, ByVal lineID As Integer, ByVal saleDate As Date, _
                         ByVal orderTime As String, ByVal sendTime As String, ByVal finishTime As String)
        Db.Insert("OrderDetail", "TransactionID", transactionID, "ComputerID", 1, "OrderDetailID", lineID, _
                  "OrderTime", saleDate.Add(TimeSpan.Parse(orderTime)), "SendToKDSTime", saleDate.Add(TimeSpan.Parse(sendTime)), _
                  "FinishOrderTime", saleDate.Add(TimeSpan.Parse(finishTime)))
    End Sub

    ''' <summary>
    ''' Two receipts on 1 March (bill/order/process seconds 420/540/390 and 200/300/180), one on
    ''' 2 March (65/120/60); one on 3 March and one of shop 2 lie outside the report's bounds.
    ''' </summary>
    Private Sub SaveTwoDays()
        Dim d1 As New Date(2024, 3, 1), d2 As New Date(2024, 3, 2), d3 As New Date(2024, 3, 3)
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One")
        Db.Insert("ProductLevel", "ProductLevelID", 2, "ProductLevelCode", "S2", "ProductLevelName", "Shop Two")
        ' The DocumentTypeHeader INV prefixes the receipt number, which gives INV2403/00001 for
        ' receipt 1.
        Db.Insert("DocumentType", "DocumentTypeID", 1, "ComputerID", 1, "LangID", 2, "DocumentTypeHeader", "INV")
        ' Receipt 1 traces all three durations. Bill time runs from the first order at 10:01 to
        ' the last finish at 10:08, which is 420 s. Order time runs from the first order to paid
        ' at 10:10, which is 540 s. Process time runs from the first send at 10:01:30 to the last
        ' finish, which is 390 s. The open time 10:00 enters none of them.
        SaveReceipt(1, d1, "10:00:00", "10:10:00")
        SaveLine(1, 1, d1, "10:01:00", "10:01:30", "10:05:00")
        SaveLine(1, 2, d1, "10:02:00", "10:02:10", "10:08:00")
        ' Receipt 2 gives 11:00 to 11:03:20 = 200 s, 11:00 to 11:05 = 300 s, and 11:00:20 to
        ' 11:03:20 = 180 s.
        SaveReceipt(2, d1, "10:59:00", "11:05:00")
        SaveLine(2, 1, d1, "11:00:00", "11:00:20", "11:03:20")
        ' Receipt 3 gives 12:00 to 12:01:05 = 65 s, 12:00 to 12:02 = 120 s, and 12:00:05 to
        ' 12:01:05 = 60 s.
        SaveReceipt(3, d2, "11:58:00", "12:02:00")
        SaveLine(3, 1, d2, "12:00:00", "12:00:05", "12:01:05")
        SaveReceipt(4, d3, "09:00:00", "09:30:00")
        SaveLine(4, 1, d3, "09:01:00", "09:02:00", "09:20:00")
        SaveReceipt(5, d1, "09:00:00", "09:30:00", shopID:=2)
        SaveLine(5, 1, d1, "09:01:00", "09:02:00", "09:20:00")
    End Sub

    Private Function RunReport(ByVal viewBy As ViewSaleReportBy, Optional ByVal startDate As String = "'2024-03-01'", _
                               Optional ByVal endDate As String = "'2024-03-03'", Optional ByVal shops As String = "1") As String
        ' The colour, user, view type and "7" arguments are the same for every test, so only the
        ' view, dates and shops vary between runs.
        Return New BackOfficeReport().ReceiptProcessTimeReport(Cnn, "gray", "admin", 1, startDate, endDate, shops, viewBy, _
                                                               ViewProcessTimeReportType.QuickServiceProcessTime, Db.LangPath, "7")
    End Function

    Private Shared Function Cell(ByVal text As String) As String
        ' Matches the end of a cell whatever its opening tag, since the first cell of a row
        ' carries different attributes from the others.
        Return ">" & text & "</td>"
    End Function

    <Fact>
    Public Sub ByBill_ShowsEachReceiptsTimesAndTheAverages()
        SaveTwoDays()
        Dim html As String = RunReport(ViewSaleReportBy.ByDay)

        ' Receipt 1: first order 10:01, paid 10:10, first send 10:01, last finish 10:08.
        Assert.Contains("INV2403/00001</a>", html)
        Assert.Contains(Cell("100.00") & "<td align=""center"" class=""smallText"">10:01</td>" & _
                        "<td align=""center"" class=""smallText"">10:10</td>", html)
        ' These are receipt 1's last finish time, then its bill, order and process times: 420 s =
        ' 07:00, 540 s = 09:00 and 390 s = 06:30.
        Assert.Contains(Cell("10:08") & "<td align=""center"" class=""smallText"">07:00</td>" & _
                        "<td align=""center"" class=""smallText"">09:00</td>" & _
                        "<td align=""center"" class=""smallText"">06:30</td>", html)
        Assert.Contains(Cell("03:20") & "<td align=""center"" class=""smallText"">05:00</td>" & _
                        "<td align=""center"" class=""smallText"">03:00</td>", html)
        Assert.Contains(Cell("01:05") & "<td align=""center"" class=""smallText"">02:00</td>" & _
                        "<td align=""center"" class=""smallText"">01:00</td>", html)
        Assert.DoesNotContain("/00004", html)
        Assert.DoesNotContain("/00005", html)
        ' Averages over 3 receipts: (420+200+65)/3 = 228 s, (540+300+120)/3 = 320 s, (390+180+60)/3 = 210 s.
        Assert.Contains("(3 บิล)", html)
        ' 228 s = 03:48, 320 s = 05:20 and 210 s = 03:30.
        Assert.Contains(Cell("03:48"), html)
        Assert.Contains(Cell("05:20"), html)
        Assert.Contains(Cell("03:30"), html)
    End Sub

    <Fact>
    Public Sub ByDate_ShowsEachDaysAveragesAndTheAverages()
        SaveTwoDays()
        Dim html As String = RunReport(ViewSaleReportBy.ByDateRange)

        ' 1 March: 2 receipts, averages 310, 420 and 285 seconds; 2 March: 1 receipt.
        Assert.Contains(Cell("01/03/2024") & "<td align=""center"" class=""smallText"">2</td>" & _
                        "<td align=""center"" class=""smallText"">05:10</td>" & _
                        "<td align=""center"" class=""smallText"">07:00</td>" & _
                        "<td align=""center"" class=""smallText"">04:45</td>", html)
        ' The 1 March row averages (420+200)/2 = 310 s = 05:10, (540+300)/2 = 420 s = 07:00 and
        ' (390+180)/2 = 285 s = 04:45. The 2 March row holds receipt 3 alone.
        Assert.Contains(Cell("02/03/2024") & "<td align=""center"" class=""smallText"">1</td>" & _
                        "<td align=""center"" class=""smallText"">01:05</td>" & _
                        "<td align=""center"" class=""smallText"">02:00</td>" & _
                        "<td align=""center"" class=""smallText"">01:00</td>", html)
        Assert.DoesNotContain("03/03/2024", html)
        Assert.Contains("(3 บิล)", html)
        ' The summary weights each day by its receipts rather than averaging days equally. For
        ' bill time that is (310×2 + 65)/3 = 228 s = 03:48, the same as in the by-bill view.
        Assert.Contains(Cell("03:48"), html)
        Assert.Contains(Cell("05:20"), html)
        Assert.Contains(Cell("03:30"), html)
    End Sub

    <Fact>
    Public Sub VoidedReceipt_IsShownRedAndMarked()
        Dim d1 As New Date(2024, 3, 1)
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1")
        ' Status 5 marks the receipt as voided. Its bill time of 10:01 to 10:05 = 240 s shows as
        ' 04:00 in the red cell style.
        SaveReceipt(1, d1, "10:00:00", "10:10:00", statusID:=5)
        SaveLine(1, 1, d1, "10:01:00", "10:01:30", "10:05:00")
        Dim html As String = RunReport(ViewSaleReportBy.ByDay)

        Assert.Contains("2403/00001</a> (ยกเลิก) </td>", html)
        Assert.Contains("class=""smallRedText"">04:00</td>", html)
    End Sub

    <Theory>
    <InlineData(ViewSaleReportBy.ByDay)>
    <InlineData(ViewSaleReportBy.ByDateRange)>
    Public Sub ReceiptOverMidnight_CountsItsTimesAcrossMidnight(ByVal viewBy As ViewSaleReportBy)
        Dim d1 As New Date(2024, 3, 1)
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1")
        ' The paid and finish times fall on 2 March, while the sale date stays 1 March.
        SaveReceipt(1, d1, "23:55:00", "1.00:05:00")
        SaveLine(1, 1, d1, "23:58:00", "23:58:30", "1.00:03:00")
        ' Both views must give 23:58 to 00:03 = 300 s = 05:00, 23:58 to 00:05 = 420 s = 07:00, and
        ' 23:58:30 to 00:03 = 270 s = 04:30.
        Dim html As String = RunReport(viewBy)

        ' Bill 23:58 to 00:03, order 23:58 to 00:05 (paid), process 23:58:30 to 00:03.
        Assert.Contains(Cell("05:00") & "<td align=""center"" class=""smallText"">07:00</td>" & _
                        "<td align=""center"" class=""smallText"">04:30</td>", html)
    End Sub

    <Theory>
    <InlineData(ViewSaleReportBy.ByDay)>
    <InlineData(ViewSaleReportBy.ByDateRange)>
    Public Sub NoReceipts_GivesTheHeaderWithoutSummary(ByVal viewBy As ViewSaleReportBy)
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1")
        ' With no receipts, both views end right after the header row and write no averages
        ' summary.
        Dim html As String = RunReport(viewBy)

        Assert.Contains("Process Time</td></tr></table>", html)
        Assert.DoesNotContain("สรุปเวลาเฉลี่ย", html)
    End Sub

    <Fact>
    Public Sub SecondRunWithoutBounds_DoesNotCountReceiptsTwice()
        SaveTwoDays()
        ' The first run stores time rows for the three receipts inside its bounds. The second run,
        ' with empty dates and shops, takes every receipt.
        RunReport(ViewSaleReportBy.ByDateRange)
        Dim html As String = RunReport(ViewSaleReportBy.ByDateRange, "", "", "")

        ' Five rows, one per receipt, show that the three rows stored by the first run were not
        ' written again.
        Assert.Equal(5L, CLng(Db.Scalar("SELECT COUNT(*) FROM OrderTransactionTimeDetail")))
        Assert.Contains(Cell("03/03/2024") & "<td align=""center"" class=""smallText"">1</td>", html)
        ' The unbounded run includes receipt 4 on 3 March and receipt 5 of shop 2, which gives 5
        ' bills.
        Assert.Contains("(5 บิล)", html)
    End Sub
End Class
