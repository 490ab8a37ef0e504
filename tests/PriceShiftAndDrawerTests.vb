''' <summary>
''' Exercises four BackOfficeReport lookups against rows seeded through Db.Insert: the per-staff
''' price shift report, the list of other-receipt pay types, the PMS meal codes of a shop and the
''' manual cash drawer report. Tests that check shop or staff names call SaveShopsAndStaffs first,
''' because those names come from the ProductLevel and Staffs rows it inserts. HTML results are
''' flattened by CellTexts into pipe-separated cell text, so the asserts depend on column order as
''' well as values. Date bounds are passed already wrapped in SQL quotes.
''' </summary>
Public Class PriceShiftAndDrawerTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    Private Sub SaveShopsAndStaffs()
        ' Two shops flagged IsShop and two staff, so the filters below have rows to find by code
        ' or name and rows to exclude.
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S01", "ProductLevelName", "Main", "IsShop", 1)
        Db.Insert("ProductLevel", "ProductLevelID", 2, "ProductLevelCode", "S02", "ProductLevelName", "Mall", "IsShop", 1)
        Db.Insert("Staffs", "StaffID", 7, "StaffCode", "A07", "StaffFirstName", "Ann", "StaffLastName", "Lee")
        Db.Insert("Staffs", "StaffID", 8, "StaffCode", "B08", "StaffFirstName", "Bob", "StaffLastName", "Kim")
    End Sub

    Private Sub SaveBill(ByVal id As Integer, ByVal shopID As Integer, ByVal staffID As Integer, ByVal payTypeID As Integer, ByVal amount As Decimal)
        ' Every bill is dated 5 March 2024 with status 11 and paid by one PayDetail row, and it
        ' reuses the transaction ID as its receipt ID.
        Db.Insert("OrderTransaction", "TransactionID", id, "ComputerID", 1, "ShopID", shopID, "PaidStaffID", staffID, "ReceiptID", id, _
                  "TransactionStatusID", 11, "SaleDate", New Date(2024, 3, 5))
        Db.Insert("PayDetail", "TransactionID", id, "ComputerID", 1, "PayTypeID", payTypeID, "Amount", amount)
    End Sub

    <Fact>
    Public Sub PriceShiftReport_CountsBillsAmountsAndLongSessionsByStaff()
        SaveShopsAndStaffs()
        SaveBill(1, 1, 7, 50, 300D)
        SaveBill(2, 1, 7, 50, 200D)
        SaveBill(3, 1, 8, 50, 500D)
        SaveBill(4, 1, 8, 51, 900D)            ' another payment: filtered out
        SaveBill(5, 2, 8, 50, 700D)            ' another shop: filtered out
        ' Ann's session lasts 9 hours and Bob's lasts 4, which is why Ann gets 1 and Bob 0 in the
        ' long-session column asserted below.
        Db.Insert("StaffWorkingSession", "StaffID", 7, "ProductLevelID", 1, "SessionDate", New Date(2024, 3, 5), _
                  "StartTime", New DateTime(2024, 3, 5, 8, 0, 0), "EndTime", New DateTime(2024, 3, 5, 17, 0, 0))
        Db.Insert("StaffWorkingSession", "StaffID", 8, "ProductLevelID", 1, "SessionDate", New Date(2024, 3, 5), _
                  "StartTime", New DateTime(2024, 3, 5, 8, 0, 0), "EndTime", New DateTime(2024, 3, 5, 12, 0, 0))
        Dim report As New BackOfficeReport()

        ' Shop "1" and pay type "50" leave bills 1 to 3. Ann has 2 bills worth 500 and Bob has 1
        ' bill worth 500, so the bill shares are 2/3 = 66.67 % and 1/3 = 33.33 %, and each amount
        ' share is 500/1,000 = 50.00 %.
        Dim text As String = CellTexts(report.PriceShiftReport_CreateReport(Cnn, "", "", 1, "'2024-03-01'", "'2024-04-01'", "1", "50", "", "", "", Db.LangPath, 1))

        Assert.StartsWith("|1)|A07|Ann Lee|S01 Main|1|2|66.67 %|500.00|50.00 %|2)|B08|Bob Kim|S01 Main|0|1|33.33 %|500.00|50.00 %|", text)
        ' The totals row adds the long sessions (1), the bills (3) and the amount (1,000.00), and
        ' each share column sums to 100.00 %.
        Assert.EndsWith(" :|1|3|100.00 %|1,000.00|100.00 %", text)
    End Sub

    <Theory>
    <InlineData("A0", "", "", True)>
    <InlineData("", "", "Kim", False)>
    <InlineData("Z", "", "", False)>
    Public Sub PriceShiftReport_FindsStaffByCodeOrName(ByVal code As String, ByVal first As String, ByVal last As String, ByVal annFound As Boolean)
        SaveShopsAndStaffs()
        SaveBill(1, 1, 7, 50, 300D)
        SaveBill(2, 2, 8, 50, 200D)
        Dim report As New BackOfficeReport()

        ' Shop and pay type are left empty, so both bills are eligible and the code, first name
        ' and last name decide who appears. "A0" matches Ann's code A07 but not B08, "Kim" matches
        ' Bob's last name but not Ann's, and "Z" matches neither.
        Dim html As String = report.PriceShiftReport_CreateReport(Cnn, "", "", 1, "'2024-03-01'", "'2024-04-01'", "", "", code, first, last, Db.LangPath, 1)

        Assert.Equal(annFound, html.Contains("Ann Lee"))
        Assert.Equal(last = "Kim", html.Contains("Bob Kim"))
        ' When no staff member matches, the report returns nothing but the closing table tag.
        If code = "Z" Then Assert.Equal("</table>", html)
    End Sub

    <Fact>
    Public Sub PriceShiftReport_ListOtherReceiptPayment_ListsOtherReceiptTypesInOrder()
        ' Tip has the lower PayTypeOrdering, so it must come before Deposit. Cash lacks
        ' IsOtherReceipt and must not appear.
        Db.Insert("PayType", "TypeID", 50, "DisplayName", "Deposit", "IsOtherReceipt", 1, "PayTypeOrdering", 2)
        Db.Insert("PayType", "TypeID", 51, "DisplayName", "Tip", "IsOtherReceipt", 1, "PayTypeOrdering", 1)
        Db.Insert("PayType", "TypeID", 1, "DisplayName", "Cash")

        Dim dt As DataTable = New BackOfficeReport().PriceShiftReport_ListOtherReceiptPayment(Cnn)

        Assert.Equal({"Tip", "Deposit"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DisplayName"))).ToArray())
    End Sub

    <Fact>
    Public Sub PMSMealCodeSale_ListPMSMealCode_ListsTheShopsLiveCodes()
        ' Shop 1 has the live codes L and B plus a deleted D. Shop 2 has B and S.
        Db.Insert("PMS_MappingMealCode", "MealCode", "L", "MealName", "Lunch", "ProductLevelID", 1)
        Db.Insert("PMS_MappingMealCode", "MealCode", "B", "MealName", "Breakfast", "ProductLevelID", 1)
        Db.Insert("PMS_MappingMealCode", "MealCode", "B", "MealName", "Breakfast", "ProductLevelID", 2)
        Db.Insert("PMS_MappingMealCode", "MealCode", "D", "MealName", "Dinner", "ProductLevelID", 1, "Deleted", 1)
        Db.Insert("PMS_MappingMealCode", "MealCode", "S", "MealName", "Snack", "ProductLevelID", 2)
        Dim report As New BackOfficeReport()

        Dim shop1 As DataTable = report.PMSMealCodeSale_ListPMSMealCode(Cnn, 1)
        Dim all As DataTable = report.PMSMealCodeSale_ListPMSMealCode(Cnn, 0)

        ' Results are sorted by code and the deleted D is left out. Shop 0 means every shop, and B
        ' is listed once even though two shops map it.
        Assert.Equal({"B", "L"}, shop1.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MealCode"))).ToArray())
        Assert.Equal({"B", "L", "S"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MealCode"))).ToArray())
    End Sub

    <Fact>
    Public Sub ManualOpenCashDrawerReport_ListsHandOpeningsOfTheShops()
        SaveShopsAndStaffs()
        Db.Insert("ComputerName", "ComputerID", 3, "ComputerName", "POS-3")
        ' The expected output has a single row, so the FrontFunctionID 2 row of the same shop and
        ' computer must not show.
        Db.Insert("HistoryOfFeatureOnComputer", "ComputerID", 3, "FrontFunctionID", 1, "ProductLevelID", 1, "StaffID", 7, _
                  "HistoryDateTime", New DateTime(2024, 3, 5, 10, 15, 0), "HistoryNote", "Change <coins>")
        Db.Insert("HistoryOfFeatureOnComputer", "ComputerID", 3, "FrontFunctionID", 2, "ProductLevelID", 1, "StaffID", 7, _
                  "HistoryDateTime", New DateTime(2024, 3, 5, 11, 0, 0), "HistoryNote", "Other function")
        ' This shop 2 row points to computer 9 and staff 99, neither of which has a row.
        Db.Insert("HistoryOfFeatureOnComputer", "ComputerID", 9, "FrontFunctionID", 1, "ProductLevelID", 2, "StaffID", 99, _
                  "HistoryDateTime", New DateTime(2024, 3, 9, 9, 0, 0), "HistoryNote", "Mall drawer")
        Dim report As New BackOfficeReport()

        ' Shop "1" keeps the first row, an empty shop list takes both shops, and the April range
        ' holds no openings.
        Dim html As String = report.ManualOpenCashDrawerReport(Cnn, "", "", 1, "'2024-03-01'", "'2024-04-01'", "1", Db.LangPath)
        Dim all As String = report.ManualOpenCashDrawerReport(Cnn, "", "", 1, "'2024-03-01'", "'2024-04-01'", "", Db.LangPath)
        Dim none As String = report.ManualOpenCashDrawerReport(Cnn, "", "", 1, "'2024-04-01'", "'2024-05-01'", "", Db.LangPath)

        ' The note is HTML-encoded, the staff name is printed with two spaces between first and
        ' last name, and the time uses a long date form.
        Assert.Equal("|1|S01 - Main|POS-3|A07 - Ann  Lee|5 March 2024 10:15:00|Change &lt;coins&gt;", CellTexts(html))
        ' A missing computer leaves its cell empty and a missing staff member prints "-".
        Assert.EndsWith("|2|S02 - Mall||-|9 March 2024 09:00:00|Mall drawer", CellTexts(all))
        ' With no rows, the report returns an empty string rather than an empty table.
        Assert.Equal("", none)
    End Sub
End Class
