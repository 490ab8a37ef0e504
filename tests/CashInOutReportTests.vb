''' <summary>
''' Checks BackOfficeReport.CashInOutReport against receipts saved through the fixture, reading the
''' HTML by runs of adjacent cells. Most tests start from SaveShopsAndReceipts and call Report,
''' which varies only the layout, cash type, view, shop, role and start date. Every total asserted
''' follows from which receipts count: status 2 receipts of shops that role 3 reaches, signed by
''' their CashMovement.
''' </summary>
Public Class CashInOutReportTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Role 3 reaches shops 1 and 2 only, so receipt 6 of shop 9 stays out of the all-shop reports.
    ''' </summary>
    Private Const ShopRole As Integer = 3

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>Saves a receipt of one line; movement 1 or -1, status 2 valid, 3 voided, 4 refunded.</summary>
    Private Sub SaveReceipt(ByVal id As Integer, ByVal shopID As Integer, ByVal day As Date, ByVal movement As Integer, ByVal status As Integer, ByVal productID As Integer, ByVal price As Decimal)
        ' The printed number joins the shop's DocumentType 8 header with year, month and
        ' ReceiptID, so receipt 1 of shop 1 reads CO2401/00001; the time nine hours into the day
        ' prints as 09:00, and each saved line has CashOutAmount 2.
        Db.Insert("CashOutOrderTransaction", "TransactionID", id, "ComputerID", 1, "ShopID", shopID, "CashOutDate", day, "CashMovement", movement,
                  "TransactionStatusID", status, "TotalCashOutPrice", price, "ReceiptYear", day.Year, "ReceiptMonth", day.Month, "ReceiptID", id,
                  "DocType", 8, "CashOutStaffID", 5, "CashOutReference", "REF" & id, "TransactionNote", "Note" & id, "CashOutDateTime", day.AddHours(9))
        Db.Insert("CashOutOrderDetail", "TransactionID", id, "ComputerID", 1, "OrderDetailID", 1, "ProductID", productID,
                  "ProductCode", "P" & productID, "ProductName", "Item" & productID, "CashOutPrice", price, "CashOutAmount", 2)
    End Sub

    ''' <summary>Shops 1 and 2 seen by the role, shop 9 not; receipts 1 to 6.</summary>
    Private Sub SaveShopsAndReceipts()
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One")
        Db.Insert("ProductLevel", "ProductLevelID", 2, "ProductLevelCode", "S2", "ProductLevelName", "Shop Two")
        Db.Insert("ProductLevel", "ProductLevelID", 9, "ProductLevelCode", "S9", "ProductLevelName", "Shop Nine")
        Db.Insert("StaffRoleAccess", "StaffRoleID", ShopRole, "ProductLevelID", 1)
        Db.Insert("StaffRoleAccess", "StaffRoleID", ShopRole, "ProductLevelID", 2)
        Db.Insert("Staffs", "StaffID", 5, "StaffFirstName", "Ann", "StaffLastName", "Lee")
        Db.Insert("DocumentType", "DocumentTypeID", 8, "ShopID", 1, "LangID", 1, "DocumentTypeHeader", "CO")
        Db.Insert("DocumentType", "DocumentTypeID", 8, "ShopID", 2, "LangID", 1, "DocumentTypeHeader", "CX")
        ' Only product 10 has a department; product 11 of receipt 2 has no CashOutProducts row and
        ' lands under Other in the by-product layout.
        Db.Insert("CashOutProducts", "ProductID", 10, "ProductDeptID", 7)
        Db.Insert("CashOutProductDept", "ProductDeptID", 7, "ProductDeptCode", "D7", "ProductDeptName", "Supplies")
        SaveReceipt(1, 1, New Date(2024, 1, 5), 1, 2, 10, 100.5D)
        ' Movement -1 makes receipt 2 show -1,234.00, while voided receipt 3 and refunded receipt
        ' 4 add to no total.
        SaveReceipt(2, 1, New Date(2024, 1, 6), -1, 2, 11, 1234D)
        SaveReceipt(3, 1, New Date(2024, 1, 6), 1, 3, 10, 40D)
        SaveReceipt(4, 2, New Date(2024, 2, 6), 1, 4, 10, 30D)
        SaveReceipt(5, 2, New Date(2024, 2, 7), 1, 2, 10, 7D)
        SaveReceipt(6, 9, New Date(2024, 1, 5), 1, 2, 10, 999D)
    End Sub

    Private Function Report(ByVal byBill As Boolean, ByVal cashType As Integer, ByVal viewOption As Integer, ByVal shopID As Integer, Optional ByVal role As Integer = ShopRole, Optional ByVal startDate As String = "'2024-01-01'") As String
        ' The second flag is the opposite of byBill, so each call picks one of the two layouts.
        Return New BackOfficeReport().CashInOutReport("#cccccc", "#336699", 1, byBill, Not byBill, cashType, viewOption, startDate, "'2024-03-01'",
                                                      shopID, 0, 0, False, Db.LangPath, role, Cnn)
    End Function

    ''' <summary>Asserts cells that follow one another in a row of the HTML, whatever their attributes.</summary>
    Private Shared Sub AssertCells(ByVal html As String, ByVal ParamArray cells() As String)
        ' Cells Summary and 2 give >Summary</td><td[^>]*>2</td>, which matches only adjacent cells
        ' whose texts fill them whole.
        Dim pattern As String = ">" & String.Join("</td><td[^>]*>", cells.Select(Function(c) System.Text.RegularExpressions.Regex.Escape(c))) & "</td>"
        Assert.True(System.Text.RegularExpressions.Regex.IsMatch(html, pattern), "Not found: " & String.Join(" | ", cells))
    End Sub

    <Fact>
    Public Sub ByBill_ShopsOfRole_ListsReceiptsWithShopAndGrandTotals()
        SaveShopsAndReceipts()
        Dim html As String = Report(True, 0, BackOfficeClass.ViewCashInOutByType.ByAll, 0)

        AssertCells(html, "S1 : Shop One")
        AssertCells(html, "5 January 2024", "CO2401/00001", "Item10", "2", "100.50", "REF1", "Note1", "Ann Lee", "05/01/2024 09:00")
        AssertCells(html, "6 January 2024", "CO2401/00002", "Item11", "2", "-1,234.00")
        Assert.Contains("class=""smallRedText"">CO2401/00003 (Voided)</td>", html)
        Assert.Contains("class=""smallRedText"">CX2402/00004 (Voided)</td>", html)
        ' Shop One counts receipts 1 and 2: 2 + 2 = 4 and 100.50 - 1,234.00 = -1,133.50; adding
        ' Shop Two's receipt 5 gives 6 and -1,126.50.
        AssertCells(html, "Summary Shop One", "4", "-1,133.50")
        AssertCells(html, "Summary Shop Two", "2", "7.00")
        AssertCells(html, "Summary", "6", "-1,126.50")
        Assert.DoesNotContain("Shop Nine", html)
    End Sub

    <Theory>
    <InlineData(BackOfficeClass.ViewCashInOutTypeValue.CashIn, "-1,234.00", "100.50")>
    <InlineData(BackOfficeClass.ViewCashInOutTypeValue.CashOut, "100.50", "1,234.00")>
    Public Sub ByBill_OneShop_CashInOrCashOutKeepsOneMovement(ByVal cashType As Integer, ByVal kept As String, ByVal dropped As String)
        SaveShopsAndReceipts()
        ' With one shop the shop heading is dropped; CashIn keeps receipt 2 and CashOut keeps
        ' receipt 1, so the summary counts one line of amount 2.
        Dim html As String = Report(True, cashType, BackOfficeClass.ViewCashInOutByType.ByDate, 1)

        AssertCells(html, "Summary", "2", kept)
        Assert.DoesNotContain(dropped, html)
        Assert.DoesNotContain("Shop One", html)
    End Sub

    <Fact>
    Public Sub ByMonthSummary_SumsOutAndInOfEachMonthAndShop()
        SaveShopsAndReceipts()
        SaveReceipt(7, 1, New Date(2024, 2, 1), 1, 2, 10, 20D)
        Dim html As String = Report(True, 0, BackOfficeClass.ViewCashInOutByType.ByMonthSummary, 0)

        ' Each month gives the movement -1 sum, then the movement 1 sum; shop 1 adds receipt 7 to
        ' reach 100.50 + 20.00 = 120.50.
        AssertCells(html, "January 2024", "-1,234.00", "100.50")
        AssertCells(html, "February 2024", "0.00", "20.00")
        AssertCells(html, "Summary Shop One", "-1,234.00", "120.50")
        AssertCells(html, "Summary Shop Two", "0.00", "7.00")
        AssertCells(html, "Summary", "-1,234.00", "127.50")
    End Sub

    <Fact>
    Public Sub ByDaySummary_AnyOtherViewOption_SumsOutAndInOfEachDayAndShop()
        SaveShopsAndReceipts()
        SaveReceipt(7, 1, New Date(2024, 1, 6), 1, 2, 10, 20D)
        ' View 5 matches no named view and falls to the by-day summary; 6 January adds receipt 7's
        ' 20.00 but not voided receipt 3's 40.00.
        Dim html As String = Report(True, 0, 5, 0)

        AssertCells(html, "5 January 2024", "0.00", "100.50")
        AssertCells(html, "6 January 2024", "-1,234.00", "20.00")
        AssertCells(html, "Summary Shop One", "-1,234.00", "120.50")
        AssertCells(html, "7 February 2024", "0.00", "7.00")
        AssertCells(html, "Summary", "-1,234.00", "127.50")
    End Sub

    <Fact>
    Public Sub ByCashOutProduct_TotalsEachDeptAndOtherForProductsWithoutDept()
        SaveShopsAndReceipts()
        Dim html As String = Report(False, 0, BackOfficeClass.ViewCashInOutByType.ByAll, 0)

        Assert.Contains(">-:Other</td></tr><tr bgColor=""white"">", html)
        AssertCells(html, "P11", "Item11", "2", "-1,234.00")
        ' Product 10 totals across shops: receipts 1 and 5 give 2 + 2 = 4 and 100.50 + 7.00 =
        ' 107.50.
        AssertCells(html, "P10", "Item10", "4", "107.50")
        AssertCells(html, "Total For D7:Supplies", "4", "107.50")
        AssertCells(html, "Summary", "6", "-1,126.50")
    End Sub

    <Theory>
    <InlineData(True, "<tr bgColor=""#ebebeb""><td align=""right""  colspan=""3"" class=""smallText"">Summary</td><td align=""right"" class=""smallText"">0</td><td align=""right"" class=""smallText"">0.00</td>")>
    <InlineData(False, "</table>")>
    Public Sub RoleWithoutShops_GivesEmptyReport(ByVal byBill As Boolean, ByVal expected As String)
        SaveShopsAndReceipts()
        Dim html As String = Report(byBill, 0, BackOfficeClass.ViewCashInOutByType.ByAll, 0, role:=99)

        ' Role 99 reaches no shop: the by-bill layout opens on a zero summary row, and the
        ' by-product layout is only its closing tag.
        Assert.StartsWith(expected, html)
        Assert.DoesNotContain("Item", html)
    End Sub

    <Fact>
    Public Sub BadDateLiteral_LogsTheErrorAndThrows()
        ' With no start-date literal the query fails, and the report writes an ErrorDetail row
        ' naming the step before the MySqlException reaches the test.
        Assert.ThrowsAny(Of MySqlException)(Function() Report(True, 0, BackOfficeClass.ViewCashInOutByType.ByAll, 1, startDate:=""))
        Assert.StartsWith("Cash In/Out Report Error At Step : Get Data From DB", CStr(Db.Scalar("Select ErrorText From ErrorDetail")))
    End Sub
End Class
