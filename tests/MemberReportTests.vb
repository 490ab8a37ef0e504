Imports System.Text.RegularExpressions
Imports pRoMiSeUtil.pRoMiSeUtil

''' <summary>
''' BackOfficeReport.MemberSaleByProductReport, MemberRedeemProductReport and
''' Member_HistoryOfChangeMemberCodeReport, with the ReportShareSQL look-ups they rest on.
''' </summary>
Public Class MemberReportTests
    Inherits DatabaseTest

    ''' <summary>
    ''' xUnit creates a new instance for each test, so the constructor's inserts run before every
    ''' test.
    ''' </summary>
    Private ReadOnly Report As New BackOfficeReport()
    ''' <summary>
    ''' The range is passed as SQL date text; the no-sale call further down writes its own quoted
    ''' literals in the same place.
    ''' </summary>
    Private ReadOnly StartDate As String = FormatDateForMySQL(New Date(2024, 1, 1))
    Private ReadOnly EndDate As String = FormatDateForMySQL(New Date(2024, 2, 1))

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
        ' Two shops ordered S01 then S02, and two member groups with one member each. Product P100
        ' sits in department PD1 of group PG1. Only M900 has mail, mobile and birthday, which fill
        ' the contact columns.
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S01", "ProductLevelName", "Main", "ProductLevelOrder", 1)
        Db.Insert("ProductLevel", "ProductLevelID", 2, "ProductLevelCode", "S02", "ProductLevelName", "Mall", "ProductLevelOrder", 2)
        Db.Insert("MemberGroup", "MemberGroupID", 1, "MemberGroupCode", "G1", "MemberGroupName", "Gold")
        Db.Insert("MemberGroup", "MemberGroupID", 2, "MemberGroupCode", "G2", "MemberGroupName", "Silver")
        Db.Insert("Members", "MemberID", 1, "MemberCode", "M900", "MemberFirstName", "Ann", "MemberLastName", "Lee", "MemberGroupID", 1, _
                  "MemberEmail", "ann@x.org", "MemberMobile", "0811", "MemberBirthday", New Date(1990, 5, 4))
        Db.Insert("Members", "MemberID", 2, "MemberCode", "M100", "MemberFirstName", "Bob", "MemberLastName", "Kay", "MemberGroupID", 2)
        Db.Insert("ProductGroup", "ProductGroupID", 1, "ProductGroupCode", "PG1")
        Db.Insert("ProductDept", "ProductDeptID", 1, "ProductDeptCode", "PD1", "ProductGroupID", 1)
        Db.Insert("Products", "ProductID", 100, "ProductCode", "P100", "ProductName", "Latte", "ProductDeptID", 1)
    End Sub

    ''' <summary>A member's daily sale receipt with one line of product 100.</summary>
    Private Sub MemberSale(ByVal id As Integer, ByVal memberID As Integer, ByVal shopID As Integer, ByVal amount As Decimal, ByVal pay As Decimal)
        ' MemberDiscountID ties the receipt to the member. The pay price goes on both the receipt
        ' and its discount line, and every sale falls on one day inside the range.
        Db.Insert("OrderTransaction", "TransactionID", id, "ComputerID", 1, "ShopID", shopID, "SaleDate", New Date(2024, 1, 10), "DocType", 1, _
                  "TransactionStatusID", 2, "ReceiptID", id, "ReceiptPayPrice", pay, "MemberDiscountID", memberID)
        Db.Insert("OrderDetail", "TransactionID", id, "ComputerID", 1, "OrderDetailID", 1, "ProductID", 100, "OrderStatusID", 1, "Amount", amount)
        Db.Insert("OrderDiscountDetail", "TransactionID", id, "ComputerID", 1, "OrderDetailID", 1, "SalePrice", pay)
    End Sub

    <Fact>
    Public Sub MemberSaleByProduct_GivesQuantitiesByMemberGroupWithPointsAndTotalSales()
        ' M900 (Gold) buys 2 at S01 and 1 at S02; M100 (Silver) buys 3 at S01.
        MemberSale(1, 1, 1, 2, 90D)
        MemberSale(2, 1, 2, 1, 45D)
        MemberSale(3, 2, 1, 3, 60D)
        Db.Insert("RewardPointSummary", "MemberID", 1, "TotalPoint", 1250)
        Dim html As String = Report.MemberSaleByProductReport(Cnn, "#eee", "#ccc", 1, StartDate, EndDate, "", "", "", "", "", Db.LangPath, "8")

        Assert.Contains("P100 : Latte", html)
        ' M900's S01 row shows its quantity there, 2, with the member's 1,250 points and sales of
        ' 90 + 45 = 135.00 across both shops.
        Assert.Contains(">Gold</td><td align=""left"" class=""smallText"">M900</td><td align=""left"" class=""smallText"">Ann Lee</td>" & _
                        "<td align=""left"" class=""smallText"">S01 : Main</td><td align=""center"" class=""smallText"">2</td>" & _
                        "<td align=""center"" class=""smallText"">1,250</td><td align=""center"" class=""smallText"">135.00</td>" & _
                        "<td align=""center"" class=""smallText"">4 May 1990</td>", html)
        ' The mobile number is expected with an HTML-encoded apostrophe in front of it.
        Assert.Contains(">ann@x.org</td><td align=""left"" class=""smallText"">&#39;0811</td>", html)
        ' Group totals: Gold 2 + 1 = 3, Silver 3, Summary 6.
        Assert.Contains(">G1 : Gold</td><td align=""center"" class=""smallText"">3</td>", html)
        Assert.Contains(">G2 : Silver</td><td align=""center"" class=""smallText"">3</td>", html)
        Assert.Contains(">Summary</td><td align=""center"" class=""smallText"">6</td>", html)

        ' The shop and member group filters; the work tables are dropped afterwards.
        html = Report.MemberSaleByProductReport(Cnn, "#eee", "#ccc", 1, StartDate, EndDate, "1", "1", "1", "1", "100", Db.LangPath, "8")
        ' Only M900's S01 sale of 2 remains after the filters.
        Assert.Contains(">Summary</td><td align=""center"" class=""smallText"">2</td>", html)
        Assert.DoesNotContain("M100", html)
        Assert.Equal(0L, Db.Scalar("Select Count(*) From information_schema.TABLES Where TABLE_SCHEMA = DATABASE() AND TABLE_NAME Like '%forsalebyproduct%'"))

        ' No sale in the range: only the closing tag.
        Assert.Equal("</table>", Report.MemberSaleByProductReport(Cnn, "#eee", "#ccc", 1, "'2023-01-01'", "'2023-02-01'", "", "", "", "", "", Db.LangPath, "8"))
    End Sub

    <Fact>
    Public Sub ReportError_IsLoggedWithItsStepAndThrown()
        ' The unbalanced parenthesis in the shop filter makes the SQL fail. The MySqlException is
        ' expected to reach the caller after the step is logged in ErrorDetail.
        Assert.ThrowsAny(Of MySqlException)(Function() Report.MemberRedeemProductReport(Cnn, "#eee", "#ccc", 1, StartDate, EndDate, "", "1)", _
                                                                                          ViewRedeemProductType.SummaryByProduct, Db.LangPath, "9"))
        Assert.StartsWith("Redeem Product Report Error At Step : Get Data From DB : ", CStr(Db.Scalar("Select ErrorText From ErrorDetail")))
    End Sub

    <Fact>
    Public Sub RewardPointLookups_ReadSettingAndMemberSummary()
        ' The setting counts only when a row with Deleted 0 exists: first none, then a deleted
        ' row, then a live one.
        Assert.False(ReportShareSQL.SystemHasRewardPointSetting(DbUtil, Cnn))
        Db.Insert("RewardPointSetting", "Deleted", 1)
        Assert.False(ReportShareSQL.SystemHasRewardPointSetting(DbUtil, Cnn))
        Db.Insert("RewardPointSetting", "Deleted", 0)
        Assert.True(ReportShareSQL.SystemHasRewardPointSetting(DbUtil, Cnn))

        Db.Insert("RewardPointSummary", "MemberID", 1, "TotalPoint", 1250)
        Assert.Equal(1250D, CDec(ReportShareSQL.GetMemberRewardPointSummary(DbUtil, Cnn, 1).Rows(0)("TotalPoint")))
        ' A member without a summary row gives an empty table, not a zero.
        Assert.Equal(0, ReportShareSQL.GetMemberRewardPointSummary(DbUtil, Cnn, 2).Rows.Count)
    End Sub

    ''' <summary>Counts the cells of the first table row that contains the text.</summary>
    Private Shared Function CellsOfRow(ByVal html As String, ByVal text As String) As Integer
        ' Splitting on <tr makes each piece one row. First throws when no row holds the text,
        ' which fails the test. Counting <td gives the row's cells, header cells included.
        Dim row As String = html.Split({"<tr"}, StringSplitOptions.None).First(Function(r) r.Contains(text))
        Return Regex.Matches(row, "<td").Count
    End Function

    <Theory>
    <InlineData(ViewRedeemProductType.ListMemberDetailByProductAndDate, 8, True, True, "2")>
    <InlineData(ViewRedeemProductType.SummaryByMemberByProduct, 6, False, True, "3")>
    <InlineData(ViewRedeemProductType.SummaryByProductPerShop, 4, True, False, "4")>
    <InlineData(ViewRedeemProductType.SummaryByProduct, 3, False, False, "5")>
    Public Sub MemberRedeemProduct_EachViewRowsMatchItsHeader(ByVal view As ViewRedeemProductType, ByVal colspan As Integer, _
                                                              ByVal hasShop As Boolean, ByVal hasMember As Boolean, ByVal firstAmount As String)
        ' One price of 45 for product 100 that covers the whole range; it feeds the price column.
        Db.Insert("ProductPrice", "ProductID", 100, "MainPrice", 1, "SaleMode", 1, "FromDate", New Date(2024, 1, 1), "ToDate", New Date(2024, 12, 31), "ProductPrice", 45)
        ' The counted redeems have amounts 2, 1 and 2 at 100 points per unit. That gives 5 units,
        ' 500 points and 5 × 45 = 225.00 in the summary.
        Dim details = {New With {.Txn = 1, .Member = 1, .Shop = 1, .Amount = 2}, New With {.Txn = 2, .Member = 1, .Shop = 2, .Amount = 1}, _
                       New With {.Txn = 3, .Member = 2, .Shop = 1, .Amount = 2}}
        For Each d In details
            Db.Insert("RedeemPointOrderTransaction", "TransactionID", d.Txn, "ComputerID", 1, "MemberID", d.Member, "ShopID", d.Shop, _
                      "RedeemDate", New Date(2024, 1, 10), "TransactionStatusID", 2)
            Db.Insert("RedeemPointOrderDetail", "TransactionID", d.Txn, "ComputerID", 1, "ProductID", 100, "Amount", d.Amount, "TotalPoint", d.Amount * 100)
        Next
        ' Left out: a voucher coupon, a redeem paid with points, a redeem of February.
        Db.Insert("RedeemPointOrderDetail", "TransactionID", 1, "ComputerID", 1, "ProductID", 100, "Amount", 7, "IsCreateVoucherCoupon", 1)
        Db.Insert("RedeemPointOrderTransaction", "TransactionID", 4, "ComputerID", 1, "MemberID", 1, "ShopID", 1, "RedeemDate", New Date(2024, 1, 10), "TransactionStatusID", 2, "IsForPayment", 1)
        Db.Insert("RedeemPointOrderDetail", "TransactionID", 4, "ComputerID", 1, "ProductID", 100, "Amount", 7)
        ' Transaction 5 falls on the end date itself and is expected to be left out, so the end of
        ' the range is not included.
        Db.Insert("RedeemPointOrderTransaction", "TransactionID", 5, "ComputerID", 1, "MemberID", 1, "ShopID", 1, "RedeemDate", New Date(2024, 2, 1), "TransactionStatusID", 2)
        Db.Insert("RedeemPointOrderDetail", "TransactionID", 5, "ComputerID", 1, "ProductID", 100, "Amount", 7)

        Dim html As String = Report.MemberRedeemProductReport(Cnn, "#eee", "#ccc", 1, StartDate, EndDate, "", "", view, Db.LangPath, "9")

        ' The header has the label columns that the Summary cell spans plus three value columns.
        ' The P100 data row must have the same number of cells.
        Dim headerCells As Integer = CellsOfRow(html, "smallTdHeader")
        Assert.Equal(colspan + 3, headerCells)
        Assert.Equal(headerCells, CellsOfRow(html, ">P100<"))
        Assert.Contains("colspan=" & colspan & " >Summary</td><td align=""center"" class=""smallText"">500</td><td align=""right"" class=""smallText""></td>" & _
                        "<td align=""right"" class=""smallText"">225.00</td>", html)
        ' firstAmount is the first Latte row's amount in each view: 2 for transaction 1 alone, 3
        ' for M900's 2 + 1, 4 for shop S01's 2 + 2, and 5 for everything.
        Assert.Contains(">Latte</td><td align=""center"" class=""smallText"">" & firstAmount & "</td>", html)
        Assert.Equal(hasShop, html.Contains(">S01 : Main<"))
        Assert.Equal(hasMember, html.Contains(">M900<"))
        Assert.Equal(view = ViewRedeemProductType.ListMemberDetailByProductAndDate, html.Contains(">10/01/2024<"))

        ' The shop and member group filters.
        html = Report.MemberRedeemProductReport(Cnn, "#eee", "#ccc", 1, StartDate, EndDate, "2", "1", view, Db.LangPath, "9")
        ' With member group 2 and shop 1, only transaction 3 is left: 2 units, 200 points and 2 ×
        ' 45 = 90.00.
        Assert.Contains(">Summary</td><td align=""center"" class=""smallText"">200</td>", html)
        Assert.Contains(">90.00</td></table>", html)
    End Sub

    <Theory>
    <InlineData(0, "M900")>
    <InlineData(1, "M100")>
    Public Sub HistoryOfChangeMemberCode_OrdersByShopOrByMember(ByVal ordering As Integer, ByVal firstMember As String)
        ' Function 50 is displayed in reports and has a second-language description; 51 is not
        ' marked for reports.
        Db.Insert("FrontFunctionDescription", "FrontFunctionID", 50, "Description", "Change member code", "Description_TH", "TH change", _
                  "FrontFunctionGroupID", 11, "DisplayInReport", 1)
        Db.Insert("FrontFunctionDescription", "FrontFunctionID", 51, "Description", "Renew", "FrontFunctionGroupID", 11)
        Db.Insert("Staffs", "StaffID", 5, "StaffCode", "ST05")
        Db.Insert("HistoryOfChangeMemberCode", "MemberID", 1, "ProductLevelID", 1, "FrontFunctionID", 50, "ChangeFromMemberCode", "M001", _
                  "ChangeToMemberCode", "M900", "HistoryDateTime", New Date(2024, 1, 10, 14, 30, 0), "MemberExpireDate", New Date(2025, 1, 10), _
                  "ChangeNote", "lost card", "ChangeStaffID", 5)
        ' M100's change comes before M900's in the range.
        Db.Insert("HistoryOfChangeMemberCode", "MemberID", 2, "ProductLevelID", 2, "FrontFunctionID", 50, "ChangeFromMemberCode", "M002", _
                  "ChangeToMemberCode", "M100", "HistoryDateTime", New Date(2024, 1, 9, 9, 0, 0))
        ' This change falls on the end date, so M777 must not appear.
        Db.Insert("HistoryOfChangeMemberCode", "MemberID", 2, "ProductLevelID", 2, "FrontFunctionID", 50, "ChangeToMemberCode", "M777", _
                  "HistoryDateTime", New Date(2024, 2, 1, 9, 0, 0))

        Dim html As String = Report.Member_HistoryOfChangeMemberCodeReport(Cnn, "#eee", "#ccc", 1, New Date(2024, 1, 1), New Date(2024, 2, 1), 0, "", "", "50", ordering, Db.LangPath, "10")

        Dim rows As String() = html.Split({"</tr>"}, StringSplitOptions.None)
        ' Splitting on </tr> gives the header, two data rows and the text after the last row.
        Assert.Equal(4, rows.Length)
        ' Ordering 0 puts M900 of S01 first; ordering 1 puts M100 first.
        Assert.Contains(">" & firstMember & "<", rows(1))
        Dim shopCells As String = "<td align=""left"" class=""smallText"" >S01</td><td align=""left"" class=""smallText"" >Main</td>"
        ' The member's first and last names are expected joined by two spaces.
        Dim ann As String = rows.Single(Function(r) r.Contains("Ann  Lee"))
        Assert.Contains("Change member code</td><td align=""left"" class=""smallText"" >M001</td><td align=""left"" class=""smallText"" >M900</td>" & _
                        "<td align=""left"" class=""smallText"" >10/01/2025</td><td align=""left"" class=""smallText"" >lost card</td>" & _
                        "<td align=""left"" class=""smallText"" >10 January 2024 14:30:00</td>" & If(ordering = 1, shopCells, ""), ann)
        ' With ordering 0 the shop code and name cells follow a number cell; with ordering 1 they
        ' end the row instead.
        Assert.Equal(ordering = 0, ann.Contains(">1</td>" & shopCells) OrElse ann.Contains(">2</td>" & shopCells))
        Assert.DoesNotContain("M777", html)

        ' A member code search matches the old or the new code; a function not asked for shows nothing.
        html = Report.Member_HistoryOfChangeMemberCodeReport(Cnn, "#eee", "#ccc", 2, New Date(2024, 1, 1), New Date(2024, 2, 1), 2, "M00", "2", "50", ordering, Db.LangPath, "10")
        ' Language 2 switches in the second-language description. The M00 search finds M002, an
        ' old code, while the shop filter keeps one row.
        Assert.Contains("TH change", html)
        Assert.Equal(3, html.Split({"</tr>"}, StringSplitOptions.None).Length)
        html = Report.Member_HistoryOfChangeMemberCodeReport(Cnn, "#eee", "#ccc", 1, New Date(2024, 1, 1), New Date(2024, 2, 1), 0, "", "", "51", ordering, Db.LangPath, "10")
        ' Only the header row is left when function 51 is asked for.
        Assert.Equal(2, html.Split({"</tr>"}, StringSplitOptions.None).Length)

        ' Member 1's history holds only the M900 change, and only function 50 is offered for the
        ' filter.
        Assert.Equal({"M900"}, ReportShareSQL.ListHistoryOfChangeMemberCode(DbUtil, Cnn, 1).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ChangeToMemberCode"))))
        Assert.Equal({50}, ReportShareSQL.GetFrontFunctionForHistoryMemberCode(DbUtil, Cnn).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("FrontFunctionID"))))
    End Sub
End Class
