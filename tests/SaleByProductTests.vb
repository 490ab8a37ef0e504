''' <summary>
''' Checks the sale-by-product reports of BackOfficeReport against a small fixture of two shops, two
''' groups, two departments, three products and six sale lines. Each test first calls SaveSales,
''' which uses SaveLine to write each sale as one OrderTransaction holding one OrderDetail. Each
''' test then turns the returned HTML into bar-joined cell text with CellTexts and compares it.
''' Every expected figure traces back to those lines. Average price is retail over quantity,
''' discount is retail minus net, and the share columns divide by the group or shop column total.
''' </summary>
Public Class SaleByProductTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>
    ''' Both dates are passed already quoted as SQL literals. The line dated 7 March never shows in
    ''' any result, so the end day itself is left out.
    ''' </summary>
    Private Const StartDate As String = "'2024-03-05'"
    Private Const EndDate As String = "'2024-03-07'"

    ' One sale a line: shop, day of March 2024, product, quantity, retail and net price.
    Private Sub SaveLine(ByVal id As Integer, ByVal shopID As Integer, ByVal day As Integer, ByVal productID As Integer, ByVal amount As Decimal, _
                         ByVal retail As Decimal, ByVal sale As Decimal, Optional ByVal status As Integer = 1)
        ' Every transaction gets status 2 and DocType 1, and its single detail always has
        ' OrderDetailID 1, so each id may be used once per test. TotalPrice and TotalRetailPrice
        ' both take the retail price, and the reports show retail minus sale as the discount.
        Db.Insert("OrderTransaction", "TransactionID", id, "ComputerID", 1, "ShopID", shopID, "SaleDate", New Date(2024, 3, day), _
                  "TransactionStatusID", 2, "DocType", 1, "ReceiptID", id)
        Db.Insert("OrderDetail", "TransactionID", id, "ComputerID", 1, "OrderDetailID", 1, "ProductID", productID, "Amount", amount, _
                  "OrderStatusID", status, "TotalPrice", retail, "TotalRetailPrice", retail, "SalePrice", sale)
    End Sub

    ' Shops 1 Main and 2 Mall; G1 Drinks / D1 Hot: Coffee, Tea; G2 Food / D2 Rice: Rice.
    Private Sub SaveSales()
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Main", "IsShop", 1)
        Db.Insert("ProductLevel", "ProductLevelID", 2, "ProductLevelCode", "S2", "ProductLevelName", "Mall", "IsShop", 1)
        Db.Insert("ProductGroup", "ProductGroupID", 1, "ProductGroupCode", "G1", "ProductGroupName", "Drinks", "ProductLevelID", 1)
        Db.Insert("ProductGroup", "ProductGroupID", 2, "ProductGroupCode", "G2", "ProductGroupName", "Food", "ProductLevelID", 1)
        Db.Insert("ProductDept", "ProductDeptID", 1, "ProductDeptCode", "D1", "ProductDeptName", "Hot", "ProductGroupID", 1)
        Db.Insert("ProductDept", "ProductDeptID", 2, "ProductDeptCode", "D2", "ProductDeptName", "Rice", "ProductGroupID", 2)
        Db.Insert("Products", "ProductID", 11, "ProductCode", "P11", "ProductName", "Coffee", "ProductDeptID", 1)
        Db.Insert("Products", "ProductID", 12, "ProductCode", "P12", "ProductName", "Tea", "ProductDeptID", 1)
        Db.Insert("Products", "ProductID", 21, "ProductCode", "P21", "ProductName", "Rice", "ProductDeptID", 2)
        SaveLine(1, 1, 5, 11, 2, 100, 90)
        SaveLine(2, 1, 6, 11, 1, 50, 50)
        SaveLine(3, 1, 5, 12, 1, 40, 40)
        SaveLine(4, 1, 5, 21, 3, 150, 150)
        ' This is the only Mall line, so reports run for shop 1 alone must leave its 4 and 180 out
        ' of every total.
        SaveLine(5, 2, 5, 11, 4, 200, 180)
        SaveLine(6, 1, 7, 11, 9, 450, 450)      ' after the range
    End Sub

    <Fact>
    Public Sub SaleByProduct_GroupedBySaleDate_ShowsEachDayAndTheSummaries()
        SaveSales()
        ' Only shop 1 is reported here, as the totals show: none of them includes the Mall line.
        Dim text As String = CellTexts(New BackOfficeReport().SaleByProduct_New(Cnn, "gray", "admin", 1, StartDate, EndDate, 1, "", "", "", Db.LangPath))

        ' Coffee on 5 March: retail 100 over quantity 2 gives 50.00 a unit, and the discount is
        ' 100 - 90 = 10.00. Its Summary adds the 6 March line to give 3, 150.00, 10.00 and 140.00.
        ' The Dept total adds Tea's 1 and 40.00.
        Assert.Contains("|G1 : Drinks|D1 : Hot|P11 : Coffee|05/03/2024|50.00|2|100.00|10.00|90.00|06/03/2024|50.00|1|50.00|0.00|50.00" & _
                        "|Summary|3|150.00|10.00|140.00|P12 : Tea|05/03/2024|40.00|1|40.00|0.00|40.00|Summary|1|40.00|0.00|40.00" & _
                        "|Summary Dept : D1 : Hot|4|190.00|10.00|180.00|Summary Group : G1 : Drinks|4|190.00|10.00|180.00|G2 : Food|", text)
        ' The grand line adds Rice's 3 and 150.00 to the Drinks totals of 4 and 190.00.
        Assert.EndsWith("|Summary Group : G2 : Food|3|150.00|0.00|150.00|Grand Summary :|7|340.00|10.00|330.00", text)
    End Sub

    <Fact>
    Public Sub SaleByProduct_WithPercentageColumns_ShowsMenuAndSaleMixInTheGroup()
        SaveSales()
        ' The "1" after the shop limits the report to group G1, which is why Rice is absent. With
        ' these arguments each product is one row over both days.
        Dim text As String = CellTexts(New BackOfficeReport().SaleByProduct_New(Cnn, "gray", "admin", 1, StartDate, EndDate, 1, "1", "", "", False, 1, Db.LangPath))

        ' Shares within the group: Coffee's quantity 3 of 4 gives 0.75, and its net 140 of 180
        ' gives 0.78. Tea gives 1/4 = 0.25 and 40/180 = 0.22. The grand line leaves its share
        ' cells empty.
        Assert.Contains("|P11 : Coffee|50.00|3|150.00|10.00|140.00|0.75|0.78|P12 : Tea|40.00|1|40.00|0.00|40.00|0.25|0.22" & _
                        "|Summary Dept : D1 : Hot|4|190.00|10.00|180.00|1.00|1.00|Summary Group : G1 : Drinks|4|190.00|10.00|180.00|1.00|1.00" & _
                        "|Grand Summary :|4|190.00|10.00|180.00||", text)
        Assert.DoesNotContain("Rice", text)
    End Sub

    <Fact>
    Public Sub SaleByProduct_WithoutSales_ShowsNoRows()
        SaveSales()
        Dim report As New BackOfficeReport()

        ' April holds no sales, so nothing but the closing tag comes back.
        Assert.Equal("</table>", report.SaleByProduct_New(Cnn, "gray", "admin", 1, "'2024-04-01'", "'2024-04-02'", 1, "", "", "", True, Db.LangPath))
        ' The product list "99" matches no product.
        Assert.Equal("</table>", report.SaleByProduct_New_Noodle(Cnn, "gray", "admin", 1, StartDate, EndDate, 1, "", "", "99", Db.LangPath))
    End Sub

    <Fact>
    Public Sub SaleByProductGroupDept_SumsEachDeptByDayOverTheShops()
        SaveSales()
        ' This is a Tea line with status 5 and a sale price of 0, which the report keeps apart
        ' from normal sales.
        SaveLine(7, 1, 5, 12, 2, 60, 0, 5)
        Dim text As String = CellTexts(New BackOfficeReport().SaleByProductGroupDept_New(Cnn, "gray", "admin", 1, StartDate, EndDate, "1, 2", "1", "", Db.LangPath))
        ' An empty shop list must give the same text as listing both shops.
        Assert.Equal(text, CellTexts(New BackOfficeReport().SaleByProductGroupDept_New(Cnn, "gray", "admin", 1, StartDate, EndDate, "", "1", "", Db.LangPath)))

        ' D1 on 5 March sums Coffee 2 from Main, Tea 1 and Coffee 4 from Mall: 7, 340.00, 10 + 0 +
        ' 20 = 30.00 and 310.00. The status-5 line sits under "* D1" with a discount of 60 - 0 =
        ' 60.00. The group line adds both parts: 10, 450.00, 90.00 and 360.00.
        Assert.Equal("|G1 : Drinks|D1 : Hot|05/03/2024|7|340.00|30.00|310.00|06/03/2024|1|50.00|0.00|50.00|Summary Dept : D1 : Hot|8|390.00|30.00|360.00" & _
                     "|* D1 : Hot|05/03/2024|2|60.00|60.00|0.00|Summary Dept : * D1 : Hot|2|60.00|60.00|0.00" & _
                     "|Summary Group : G1 : Drinks|10|450.00|90.00|360.00", text)
    End Sub

    <Fact>
    Public Sub SaleByProductNoodle_RepeatsTheNamesOnEachRow()
        SaveSales()
        ' The product list "11, 21" keeps Coffee and Rice and drops Tea.
        Dim text As String = CellTexts(New BackOfficeReport().SaleByProduct_New_Noodle(Cnn, "gray", "admin", 1, StartDate, EndDate, 1, "", "", "11, 21", Db.LangPath))

        ' One Coffee row dated 05/03/2024 carries both days, 2 + 1 = 3. The closing Summary adds
        ' both groups: 6, 300.00 and 150 + 140 = 290.00 net.
        Assert.Equal("|G1 : Drinks|G1 : Drinks|D1 : Hot|P11 : Coffee|05/03/2024|50.00|3|150.00|10.00|140.00|Summary Group : G1 : Drinks|3|150.00|10.00|140.00" & _
                     "|G2 : Food|G2 : Food|D2 : Rice|P21 : Rice|05/03/2024|50.00|3|150.00|0.00|150.00|Summary Group : G2 : Food|3|150.00|0.00|150.00" & _
                     "|Summary|6|300.00|10.00|290.00", text)
    End Sub

    <Fact>
    Public Sub SaleByProductForAllShop_ShowsEachShopAndAllShops()
        SaveSales()
        Dim report As New BackOfficeReport()

        ' The shop list "1, 2" produces Main and Mall columns and then an All Shop column.
        Dim text As String = CellTexts(report.SaleByProduct_NewForAllShop(Cnn, "gray", "admin", 1, StartDate, EndDate, "1, 2", "1", "", "", Db.LangPath))
        ' All Shop sums the shop columns, so Coffee gets 3 + 4 = 7 and 140 + 180 = 320.00. Tea has
        ' no Mall sale and shows 0 and 0.00 there. The average 50.00 holds over all shops, 350 /
        ' 7.
        Assert.Contains("|||Main|Mall|All Shop|Product|Avg. Price/Unit|Qty.|Net Price|Qty.|Net Price|Qty.|Net Price|G1 : Drinks|D1 : Hot" & _
                        "|P11 : Coffee|50.00|3|140.00|4|180.00|7|320.00|P12 : Tea|40.00|1|40.00|0|0.00|1|40.00" & _
                        "|Summary Dept : D1 : Hot|4|180.00|4|180.00|8|360.00|Summary Group : G1 : Drinks|4|180.00|4|180.00|8|360.00" & _
                        "|Grand Summary :|4|180.00|4|180.00|8|360.00", text)

        text = CellTexts(report.SaleByProduct_NewForAllShop(Cnn, "gray", "admin", 1, StartDate, EndDate, "1, 2", "1", "", "", 1, Db.LangPath))
        ' Shares are taken per shop column: All Shop Coffee gets 7/8 = 0.875, which rounds to
        ' 0.88, and 320/360 gives 0.89. Tea gets 1/8, shown as 0.13, and 40/360 = 0.11. Mall Tea
        ' shows 0.00 shares.
        Assert.Contains("|P11 : Coffee|50.00|3|140.00|0.75|0.78|4|180.00|1.00|1.00|7|320.00|0.88|0.89" & _
                        "|P12 : Tea|40.00|1|40.00|0.25|0.22|0|0.00|0.00|0.00|1|40.00|0.13|0.11", text)
    End Sub
End Class
