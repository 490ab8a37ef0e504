Imports pRoMiSeUtil.pRoMiSeUtil

''' <summary>
''' BackOfficeReport.MemberStaffDiscountReport, MemberUseIn1DayReport and the lists their filters offer.
''' </summary>
Public Class MemberStaffDiscountTests
    Inherits DatabaseTest

    Private ReadOnly Report As New BackOfficeReport()
    Private ReadOnly StartDate As String = FormatDateForMySQL(New Date(2024, 1, 1))
    Private ReadOnly EndDate As String = FormatDateForMySQL(New Date(2024, 2, 1))

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
        ' Shop 1, seen by staff role 1; two member groups, two members, a staff member.
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S01", "ProductLevelName", "Main")
        ' Only staff role 1 has shop access, so a call made with role 7 sees no shop.
        Db.Insert("StaffRoleAccess", "StaffRoleID", 1, "ProductLevelID", 1)
        Db.Insert("MemberGroup", "MemberGroupID", 1, "MemberGroupCode", "G1", "MemberGroupName", "Gold")
        Db.Insert("MemberGroup", "MemberGroupID", 2, "MemberGroupCode", "G2", "MemberGroupName", "Silver")
        Db.Insert("Members", "MemberID", 1, "MemberCode", "M001", "MemberFirstName", "Ann", "MemberLastName", "Lee", "MemberGroupID", 1)
        Db.Insert("Members", "MemberID", 2, "MemberCode", "M002", "MemberFirstName", "Bob", "MemberLastName", "Kay", "MemberGroupID", 2)
        Db.Insert("StaffRole", "StaffRoleID", 2, "StaffRoleName", "Cashier")
        Db.Insert("Staffs", "StaffID", 5, "StaffCode", "ST05", "StaffFirstName", "Cal", "StaffLastName", "Dee", "StaffRoleID", 2)
        ' Price groups 10 and 11 have TypeID 1, the type the member discount lines use; group 20
        ' has TypeID 3, the type of the staff line.
        Db.Insert("PromotionPriceGroup", "PriceGroupID", 10, "PromotionPriceName", "Gold 10%", "TypeID", 1, "Activated", 1)
        Db.Insert("PromotionPriceGroup", "PriceGroupID", 11, "PromotionPriceName", "Silver 5%", "TypeID", 1, "Activated", 1)
        Db.Insert("PromotionPriceGroup", "PriceGroupID", 20, "PromotionPriceName", "Staff 20%", "TypeID", 3, "Activated", 1)
        Db.Insert("Products", "ProductID", 100, "ProductCode", "P100", "ProductName", "Latte")
        Db.Insert("SaleMode", "SaleModeID", 2, "SaleModeName", "Take Away")
    End Sub

    ''' <summary>A sale receipt of shop 1 with a member or staff promotion.</summary>
    Private Sub Receipt(ByVal id As Integer, ByVal day As Integer, ByVal receiptID As Integer, ByVal pay As Decimal, ByVal discount As Decimal, _
                        Optional ByVal memberID As Integer = 0, Optional ByVal memberPromo As Integer = 0, _
                        Optional ByVal staffID As Integer = 0, Optional ByVal staffPromo As Integer = 0)
        ' The receipt number prints as 2401/ followed by the receipt ID in five digits. Open and
        ' paid times use the transaction ID as minutes, so receipt 1 opens at 09:01 and is paid at
        ' 10:01.
        Db.Insert("OrderTransaction", "TransactionID", id, "ComputerID", 1, "ShopID", 1, "SaleDate", New Date(2024, 1, day), _
                  "TransactionStatusID", 2, "ReceiptID", receiptID, "ReceiptYear", 2024, "ReceiptMonth", 1, "SaleMode", 2, _
                  "ReceiptPayPrice", pay, "ReceiptDiscount", discount, "OpenTime", New Date(2024, 1, day, 9, id, 0), _
                  "PaidTime", New Date(2024, 1, day, 10, id, 0), _
                  "MemberDiscountID", memberID, "MemberPriceGroupID", memberPromo, "StaffDiscountID", staffID, "StaffPriceGroupID", staffPromo)
    End Sub

    ''' <summary>A line of a receipt with the promotion discount on it.</summary>
    Private Sub Line(ByVal id As Integer, ByVal detailID As Integer, ByVal amount As Decimal, ByVal retailPrice As Decimal, ByVal discount As Decimal, ByVal typeID As Integer)
        ' The discount row shares the line's OrderDetailID, which binds it to this line.
        Db.Insert("OrderDetail", "TransactionID", id, "ComputerID", 1, "OrderDetailID", detailID, "ProductID", 100, "OrderStatusID", 1, _
                  "Amount", amount, "RetailPrice", retailPrice, "Price", retailPrice)
        Db.Insert("OrderPromotionDiscountDetail", "TransactionID", id, "ComputerID", 1, "OrderDetailID", detailID, "DiscountPrice", discount, "TypeID", typeID)
    End Sub

    Private Sub SaveMemberSales()
        ' Line discounts add up to each receipt's discount: 6.50 + 3.50 = 10.00, then 5.00 and
        ' 2.25.
        Receipt(1, 10, 12, 90D, 10D, memberID:=1, memberPromo:=10)
        Line(1, 1, 2, 45D, 6.5D, 1)
        Line(1, 2, 1, 10D, 3.5D, 1)
        Receipt(2, 11, 13, 45D, 5D, memberID:=1, memberPromo:=10)
        Line(2, 1, 1, 50D, 5D, 1)
        Receipt(3, 10, 14, 20D, 2.25D, memberID:=2, memberPromo:=11)
        Line(3, 1, 1, 22.25D, 2.25D, 1)
    End Sub

    <Fact>
    Public Sub MemberDiscountByBill_SumsEachReceiptAndEachPromotion()
        SaveMemberSales()
        ' Gold 10% sums M001's receipts 1 and 2, 10.00 + 5.00 = 15.00; Silver 5% has only receipt
        ' 3.
        Dim html As String = Report.MemberStaffDiscountReport("#eee", "#ccc", 1, True, False, True, 0, "", StartDate, EndDate, 0, Db.LangPath, 1, Cnn)

        Assert.Contains(">2401/00012</a></td><td align=""right"" class=""smallText"">10.00</td><td align=""right"" class=""smallText"">90.00</td>", html)
        Assert.Contains(">2401/00013</a></td><td align=""right"" class=""smallText"">5.00</td><td align=""right"" class=""smallText"">45.00</td>", html)
        Assert.Contains("Gold 10%</td><td align=""right"" class=""smallText"">15.00</td>", html)
        Assert.Contains("Silver 5%</td><td align=""right"" class=""smallText"">2.25</td>", html)
        Assert.True(html.IndexOf("M001") < html.IndexOf("M002"))
    End Sub

    <Fact>
    Public Sub MemberDiscount_FiltersByGroupCodeNamesShopAndPromotion()
        SaveMemberSales()
        ' Group 2, code M00 and the name parts single out M002. The promotion text "11, 99" keeps
        ' 11, even though 99 matches nothing.
        Dim html As String = Report.MemberStaffDiscountReport("#eee", "#ccc", 1, True, False, False, True, 2, "M00", "Bo", "Ka", _
                                                              StartDate, EndDate, 1, "11, 99", Db.LangPath, 1, Cnn)
        Assert.Contains("M002", html)
        Assert.Contains(">2.25<", html)
        Assert.DoesNotContain("M001", html)

        ' A promotion list with no number in it keeps no promotion; a role that sees no shop sees nothing.
        html = Report.MemberStaffDiscountReport("#eee", "#ccc", 1, True, False, False, True, 0, "", "", "", StartDate, EndDate, 0, "x", Db.LangPath, 1, Cnn)
        Assert.Equal("</table>", html)
        ' Same call as in the first test, except that staff role 7 is passed.
        html = Report.MemberStaffDiscountReport("#eee", "#ccc", 1, True, False, True, 0, "", StartDate, EndDate, 0, Db.LangPath, 7, Cnn)
        Assert.Equal("</table>", html)
    End Sub

    <Fact>
    Public Sub StaffDiscountByBill_ShortOverload()
        ' Staff receipt: 2 × 45 = 90, less the 7.00 staff discount, gives 83.00 paid. The member
        ' sales are added so the test can show they stay out.
        Receipt(4, 10, 15, 83D, 7D, staffID:=5, staffPromo:=20)
        Line(4, 1, 2, 45D, 7D, 3)
        SaveMemberSales()
        ' Shorter overload with staff group 2 and code prefix ST0.
        Dim html As String = Report.MemberStaffDiscountReport("#eee", "#ccc", 1, True, False, False, 2, "ST0", StartDate, EndDate, 1, Db.LangPath, 1, Cnn)

        Assert.Contains(">ST05</td><td align=""left"" class=""smallText"">Cal Dee</td><td align=""left"" class=""smallText"">Staff 20%</td>", html)
        Assert.Contains(">2401/00015</a></td><td align=""right"" class=""smallText"">7.00</td><td align=""right"" class=""smallText"">83.00</td>", html)
        Assert.DoesNotContain("M001", html)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub DiscountByProduct_StaffWithoutDateMemberWithDate(ByVal forMember As Boolean)
        Receipt(4, 10, 15, 83D, 7D, staffID:=5, staffPromo:=20)
        Line(4, 1, 2, 45D, 7D, 3)
        SaveMemberSales()
        Dim html As String
        If forMember Then
            ' Member run: group 1, code M0, promotion 10. Staff run: group 2, code ST, promotion
            ' 20. Each run expects only its own side's rows.
            html = Report.MemberStaffDiscountReport("#eee", "#ccc", 1, False, True, True, True, 1, "M0", "Ann", "Lee", StartDate, EndDate, 1, "10", Db.LangPath, 1, Cnn)
        Else
            html = Report.MemberStaffDiscountReport("#eee", "#ccc", 1, False, True, False, False, 2, "ST", "Cal", "Dee", StartDate, EndDate, 1, "20", Db.LangPath, 1, Cnn)
        End If

        Assert.Contains(If(forMember, ">M001<", ">ST05<"), html)
        Assert.DoesNotContain(If(forMember, "ST05", "M001"), html)
        ' The first P100 row is receipt 1's first line, 2 at 45.00 for 90.00, with a 6.50 member
        ' discount. The staff line has the same price and amount but a 7.00 discount.
        Assert.Contains(">P100</td><td align=""left"" class=""smallText"">Latte</td><td align=""right"" class=""smallText"">45.00</td>" & _
                        "<td align=""right"" class=""smallText"">2</td><td align=""right"" class=""smallText"">90.00</td>" & _
                        "<td align=""right"" class=""smallText"">" & If(forMember, "6.50", "7.00") & "</td>", html)
        Assert.Contains(If(forMember, "Gold 10%</td><td align=""right"" class=""smallText"">15.00</td>", "Staff 20%</td><td align=""right"" class=""smallText"">7.00</td>"), html)
        ' Only the member view has a date column, which widens the summary colspan from 8 to 9.
        Assert.Equal(forMember, html.Contains(">10/01/2024<"))
        Assert.Contains("colspan=""" & If(forMember, 9, 8) & """", html)
    End Sub

    <Fact>
    Public Sub FilterLists_OfferMemberAndStaffGroupsAndPromotions()
        ' Link IDs 1 and 2 match member group 1 and staff role 2, and only those groups are
        ' expected in the group lists.
        Db.Insert("PromotionLink", "LinkID", 1, "PriceGroupID", 10)
        Db.Insert("PromotionLink", "LinkID", 2, "PriceGroupID", 20)
        Db.Insert("PromotionPriceGroup", "PriceGroupID", 12, "PromotionPriceName", "Old member", "TypeID", 1, "Deleted", 1)
        ' A deleted member promotion and an expired bundle of TypeID 5.
        Db.Insert("PromotionPriceGroup", "PriceGroupID", 30, "PromotionPriceName", "Bundle", "TypeID", 5, "Activated", 1, "PriceToDate", New Date(2000, 1, 1))

        Dim groups As DataTable = Report.MemberStaffDiscountReport_ListAllMemberGroup(Cnn)
        Assert.Equal("Gold", groups.Rows.Cast(Of DataRow).Single()("GroupName"))
        Assert.Equal("Cashier", Report.MemberStaffDiscountReport_ListAllStaffGroup(Cnn).Rows.Cast(Of DataRow).Single()("GroupName"))
        ' The expected orders follow the promotion names: Bundle, Gold 10%, Old member, Silver 5%.
        ' The call with its third flag set brings the deleted group 12 in between 10 and 11.
        Assert.Equal({10, 11}, Report.MemberStaffDiscountReport_ListAllPromotion(Cnn, False, True, False).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("PriceGroupID"))))
        Assert.Equal({10, 12, 11}, Report.MemberStaffDiscountReport_ListAllPromotion(Cnn, False, False, True).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("PriceGroupID"))))
        Assert.Equal({20}, Report.MemberStaffDiscountReport_ListAllPromotion(Cnn, True, True, False).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("PriceGroupID"))))

        ' Every kind of promotion; the expired bundle only when expired ones are shown.
        Assert.Equal({30, 10, 11}, ReportShareSQL.ListPromotionData(DbUtil, Cnn, False, False, False).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("PriceGroupID"))))
        ' With the first flag set the expired bundle drops out; the deleted group 12 is in neither
        ' call.
        Assert.Equal({10, 11}, ReportShareSQL.ListPromotionData(DbUtil, Cnn, True, False, False).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("PriceGroupID"))))
        ' ListMemberGroup gives both groups, linked or not.
        Assert.Equal({"G1", "G2"}, ReportShareSQL.ListMemberGroup(DbUtil, Cnn).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MemberGroupCode"))))
    End Sub

    <Theory>
    <InlineData(2, True)>
    <InlineData(3, False)>
    Public Sub MemberUseIn1Day_ListsMembersUsingDiscountMoreThanGivenTimes(ByVal moreThan As Integer, ByVal listed As Boolean)
        ' M001 uses promotion 10 on three receipts in one day and once on the next day; M002 uses
        ' one once.
        Receipt(1, 10, 21, 100D, 10D, memberID:=1, memberPromo:=10)
        Receipt(2, 10, 22, 50D, 5D, memberID:=1, memberPromo:=10)
        Receipt(3, 10, 23, 25D, 2.5D, memberID:=1, memberPromo:=10)
        Receipt(4, 11, 24, 80D, 8D, memberID:=1, memberPromo:=10)
        Receipt(5, 10, 25, 30D, 3D, memberID:=2, memberPromo:=11)
        ' M001 qualifies only when its 3 uses that day exceed moreThan. 3 > 2 lists it; with 3 > 3
        ' only the closing tag is left.
        Dim html As String = Report.MemberUseIn1DayReport("#eee", "#ccc", 1, 0, "", "", "", StartDate, EndDate, 0, moreThan, Db.LangPath, 1, Cnn)

        If Not listed Then
            Assert.Equal("</table>", html)
            Return
        End If
        Assert.Contains(">M001</td><td align=""left"" class=""smallText"">Ann Lee</td><td align=""left"" class=""smallText"">10 January 2024</td>", html)
        ' Receipt 21: 100.00 paid plus 10.00 discount gives 110.00 before discount.
        Assert.Contains(">2401/00021</a></td><td align=""center"" class=""smallText"">Take Away</td><td align=""center"" class=""smallText"">09:01</td>" & _
                        "<td align=""center"" class=""smallText"">10:01</td><td align=""right"" class=""smallText"">110.00</td>" & _
                        "<td align=""right"" class=""smallText"">10.00</td><td align=""right"" class=""smallText"">100.00</td>", html)
        ' Day totals for the 3 receipts: 110 + 55 + 27.50 = 192.50, discounts 10 + 5 + 2.50 =
        ' 17.50, paid 100 + 50 + 25 = 175.00.
        Assert.Contains("<td align=""center"" class=""smallText"">3</td><td align=""right"" class=""smallText"">192.50</td>" & _
                        "<td align=""right"" class=""smallText"">17.50</td><td align=""right"" class=""smallText"">175.00</td>", html)
        ' Receipt 24 is M001's only use on the next day, so it is not listed.
        Assert.DoesNotContain("2401/00024", html)
        Assert.DoesNotContain("M002", html)
        ' Work tables named memberusein1day are expected to be gone once the report returns.
        Assert.Equal(0L, Db.Scalar("Select Count(*) From information_schema.TABLES Where TABLE_SCHEMA = DATABASE() AND TABLE_NAME Like 'memberusein1day%'"))
    End Sub
End Class
