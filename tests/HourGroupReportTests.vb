''' <summary>
''' Checks BackOfficeReport.SaleReportByHourGroupReport from 5 March 2024 to a chosen end day
''' against hourly summaries of shop 1. SaveShopAndHourGroups comes first: every sum is grouped by
''' its mapping of hours 8 and 9 to Morning and 18 to Evening. Bill views read Summary_HourlyReport,
''' and product views read Summary_SaleHourlyProduct.
''' </summary>
Public Class HourGroupReportTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ' Shop 1; hour group 1 "Morning" (hours 8, 9) and 2 "Evening" (hour 18).
    Private Sub SaveShopAndHourGroups()
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S01", "ProductLevelName", "Main", "IsShop", 1)
        ' Shop 2 is deleted, so the empty shop list leaves it out.
        Db.Insert("ProductLevel", "ProductLevelID", 2, "ProductLevelCode", "S02", "ProductLevelName", "Closed", "IsShop", 1, "Deleted", 1)
        Db.Insert("HourlyReport_GroupSetting", "GroupID", 1, "GroupName", "Morning", "Ordering", 1)
        Db.Insert("HourlyReport_GroupSetting", "GroupID", 2, "GroupName", "Evening", "Ordering", 2)
        Db.Insert("HourlyReport_GroupDetail", "GroupID", 1, "Hourly", 8)
        Db.Insert("HourlyReport_GroupDetail", "GroupID", 1, "Hourly", 9)
        Db.Insert("HourlyReport_GroupDetail", "GroupID", 2, "Hourly", 18)
    End Sub

    Private Sub SaveHour(ByVal day As Integer, ByVal hour As Integer, ByVal bills As Integer, ByVal customers As Integer, ByVal pay As Decimal, Optional ByVal docType As Integer = 1)
        Db.Insert("Summary_HourlyReport", "ShopID", 1, "DocType", docType, "SaleDate", New Date(2024, 3, day), "Hourly", hour, _
                  "TotalBill", bills, "TotalCustomer", customers, "ReceiptPayPrice", pay)
    End Sub

    Private Sub SaveBillRows()
        SaveShopAndHourGroups()
        SaveHour(5, 8, 2, 5, 300D)      ' Tuesday
        SaveHour(5, 9, 1, 1, 100D)
        SaveHour(5, 18, 4, 8, 1000D)
        SaveHour(6, 8, 1, 2, 50D)       ' Wednesday
        ' This DocType 2 row's 9999.00 appears in no total.
        SaveHour(5, 8, 9, 9, 9999D, 2)  ' not a daily transaction
        ' The 10th lies past end day 7 but in the week from Monday 4 March, so only the weekly
        ' view counts it.
        SaveHour(10, 18, 1, 1, 70D)     ' Sunday, outside the range but in its week
    End Sub

    Private Function Run(ByVal byBill As Boolean, ByVal byProduct As Boolean, ByVal weekly As Boolean, ByVal hourGroupID As Integer, _
                         ByVal endDay As Integer, ByVal viewOption As Integer, ByVal shops As String) As String
        Return New BackOfficeReport().SaleReportByHourGroupReport(Cnn, "gray", "admin", 1, byBill, byProduct, weekly, hourGroupID, _
                                                                 5, 3, 2024, endDay, 3, 2024, viewOption, shops, Db.LangPath, 1)
    End Function

    Private Shared Function Cell(ByVal text As String) As String
        Return "class=""smallText"">" & text & "</td>"
    End Function

    <Fact>
    Public Sub ByBill_SumsEachHourGroupByDayAndOverTheRange()
        SaveBillRows()

        ' Morning of the 5th sums hours 8 and 9: 300 + 100 = 400.00 over 3 bills and 6 customers,
        ' giving 6 / 3 = 2 per bill, 400 / 3 = 133.33 a check and 400 / 6 = 66.67 a head; All
        ' gives 1,450 / 16 = 90.625, shown as 90.63, and the 6th's empty Evening gives zero sums
        ' and blank ratios.
        Dim html As String = Run(True, False, True, 0, 7, 0, "")
        Dim text As String = CellTexts(html)

        ' Morning and Evening of the 5th and the 6th, the two summaries, then All.
        Assert.StartsWith("|S01|วันที่|05/03/2024|06/03/2024|Summary|Main|เวลา|Morning|Evening|Morning|Evening|Morning|Evening|All" & _
                          "||จำนวนเงิน|400.00|1,000.00|50.00|0.00|450.00|1,000.00|1,450.00||จำนวนบิล(TC)|3|4|1|0|4|4|8" & _
                          "||จำนวนลูกค้า|6|8|2|0|8|8|16||Avg. Spending/Bills|2|2|2||2|2|2||Avg. Check|133.33|250.00|50.00||112.50|250.00|181.25" & _
                          "||Avg. Spending/Head|66.67|125.00|25.00||56.25|125.00|90.63", text)
        Assert.DoesNotContain("Closed", text)
        Assert.Contains("<td align=""center"" class=""smallText"">All</td>", html)
    End Sub

    <Fact>
    Public Sub ByWeek_AveragesWholeWeeksAndSummarisesTheRange()
        SaveBillRows()

        ' Not by bill with weekly set gives the week view: the week from Monday 4 March adds the
        ' Sunday's 70.00, shaded gray, to 1,450.00, and 1,520.00 over seven days gives 217.14.
        Dim html As String = Run(False, False, True, 0, 7, 0, "1")

        Assert.Contains(Cell("Monday  04/03/2024"), html)
        Assert.Contains("bgColor = ""gray"" " & Cell("70.00"), html)
        Assert.Contains(Cell("217.14") & "<td align=""center""  " & Cell("290.00") & "<td align=""center""  " & Cell("35.00") & "</tr>", html)
        Assert.Contains(Cell("Summary 05/03/2024 - 06/03/2024"), html)
        ' The summary sets the range total 1,450.00 beside the whole-week total 1,520.00.
        Assert.Contains("<td align=""right""  " & Cell("1,450.00") & "<td align=""right""  " & Cell("1,520.00") & "</tr>", html)
    End Sub

    <Fact>
    Public Sub ByBill_WithNoShopOrNoSales_ShowsEmptyOrZeroCells()
        SaveShopAndHourGroups()

        ' No shop 7 exists, so the report is only its closing tag.
        Assert.Equal("</table>", Run(True, False, False, 0, 6, 0, "7"))
        ' With hour group 2 only Evening columns show, and the zero bill count leaves each ratio
        ' cell empty instead of dividing.
        Assert.Equal("|S01|วันที่|05/03/2024|Summary|Main|เวลา|Evening|Evening|All||จำนวนเงิน|0.00|0.00|0.00||จำนวนบิล(TC)|0|0|0" & _
                     "||จำนวนลูกค้า|0|0|0||Avg. Spending/Bills|||||Avg. Check|||||Avg. Spending/Head|||", CellTexts(Run(True, False, False, 2, 6, 0, "1")))
    End Sub

    <Fact>
    Public Sub ByProduct_OneHourGroup_SpansEachDayOverTwoColumnsAndKeepsEachOrderStatusApart()
        SaveShopAndHourGroups()
        For Each row In {New Object() {1, 2D, 90D}, New Object() {5, 1D, 30D}}
            Db.Insert("Summary_SaleHourlyProduct", "ShopID", 1, "DocType", 1, "SaleDate", New Date(2024, 3, 5), "Hourly", 8, _
                      "ProductCode", "P1", "ProductName", "Tea", "OrderStatusID", row(0), "Amount", row(1), "SalePrice", row(2), "TotalPrice", row(2))
        Next

        ' Group 1 with view option 1: the status 1 row and the status 5 row of Tea stay separate,
        ' the second marked **.
        Dim html As String = Run(False, True, False, 1, 6, 1, "1")

        Assert.Contains("colspan=""2"" class=""smallText"">05/03/2024</td>", html)
        Assert.Contains("|P1|Tea|0.00|2|90.00|||P1|Tea**|30.00|1|30.00|", CellTexts(html))
    End Sub

    <Theory>
    <InlineData(1, "05/03/2024")>
    <InlineData(2, "March 2024")>
    <InlineData(3, "05/03/2024 - 06/03/2024")>
    <InlineData(0, "")>
    Public Sub ByProduct_SumsQuantityAndPriceOfEachProductByHourGroup(ByVal viewOption As Integer, ByVal period As String)
        SaveShopAndHourGroups()
        ' Hours 8 and 9 both fall in Morning, so Tea sums to 2 + 1 = 3 and 90 + 45 = 135.00, and
        ' its price 50.00 is the retail 150 over 3; Cake alone fills Evening at 300 / 3 = 100.00.
        For Each row In {New Object() {8, "P1", "Tea", 2D, 90D, 100D}, New Object() {9, "P1", "Tea", 1D, 45D, 50D}, New Object() {18, "P2", "Cake", 3D, 300D, 300D}}
            Db.Insert("Summary_SaleHourlyProduct", "ShopID", 1, "DocType", 1, "SaleDate", New Date(2024, 3, 5), "Hourly", row(0), _
                      "ProductGroupName", "Drinks", "ProductDeptName", "Hot", "ProductCode", row(1), "ProductName", row(2), _
                      "OrderStatusID", 1, "Amount", row(3), "SalePrice", row(4), "TotalRetailPrice", row(5))
        Next

        Dim text As String = CellTexts(Run(False, True, False, 0, 6, viewOption, "1"))

        ' The view option sets only the period text of the heading, and a group in which a product
        ' has no sales shows - in both of its cells.
        Assert.Equal("|S01|Main|" & period & "|05/03/2024||Morning|Evening|กลุ่ม|หมวด|รหัสสินค้า|ชื่อสินค้า|ราคา|Qty.|SalePrice|Qty.|SalePrice" & _
                     "|Drinks|Hot|P1|Tea|50.00|3|135.00|-|-|Drinks|Hot|P2|Cake|100.00|-|-|3|300.00||Summary :||3|135.00|3|300.00", text)
    End Sub
End Class
