''' <summary>
''' Tests the prepaid card reports of BackOfficeReport: top-ups, refunds, the history summary,
''' current card info, the history of one card and the card lookup. SaveShopsAndCards is the common
''' base, with two shops, the RC and RF document headers, a member group and two cards with members.
''' SaveTopup, the refund rows and SaveHistory add the movements each test needs. Each test calls
''' one report over Day1 to Day2 and checks exact HTML fragments, the order of card numbers or the
''' returned rows. The top-up type value doubles as the transaction status of a valid top-up and as
''' the refund status.
''' </summary>
Public Class PrepaidReportTests
    Inherits DatabaseTest

    Private ReadOnly Report As New BackOfficeReport()
    Private ReadOnly Day1 As New Date(2024, 1, 10)
    Private ReadOnly Day2 As New Date(2024, 1, 20)
    Private Const TOPUP As Integer = pRoMiSeUtil.PrepaidType.Topup
    Private Const USE As Integer = pRoMiSeUtil.PrepaidType.Transaction

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>
    ''' Every card is in level 1 and its member in group 7. The fixed UpdateDate is what the
    ''' current-info report shows as 25/01/2024 14:30.
    ''' </summary>
    Private Sub SaveCard(ByVal cardID As Integer, ByVal cardNo As String, ByVal current As Decimal, ByVal memberID As Integer, ByVal firstName As String)
        Db.Insert("PrepaidCardInfo", "CardID", cardID, "ProductLevelID", 1, "CardNo", cardNo, "CurrentAmountMoney", current, "MemberID", memberID, _
                  "UpdateDate", New Date(2024, 1, 25, 14, 30, 0))
        Db.Insert("Members", "MemberID", memberID, "MemberCode", "M" & memberID, "MemberFirstName", firstName, "MemberGroupID", 7)
    End Sub

    ' A top-up bill with its receipt and the top-up detail row of the card.
    Private Sub SaveTopup(ByVal transID As Integer, ByVal shopID As Integer, ByVal cardID As Integer, ByVal topupDate As Date, ByVal amount As Decimal, ByVal status As Integer)
        Db.Insert("OrderTransaction", "TransactionID", transID, "ComputerID", 1, "CloseComputerID", 1, "DocType", 1, "ShopID", shopID, _
                  "ReceiptYear", 2024, "ReceiptMonth", 1, "ReceiptID", transID)
        Db.Insert("PrepaidCardTopupDetail", "TransactionID", transID, "ComputerID", 1, "CardID", cardID, "CardProductLevelID", 1, _
                  "MemberID", cardID * 10, "ShopID", shopID, "TopupDate", topupDate, "TotalTopupAmount", amount, "TransactionStatusID", status)
    End Sub

    Private Sub SaveShopsAndCards()
        Db.Insert("ProductLevel", "ProductLevelID", 1, "ProductLevelCode", "S1", "ProductLevelName", "Shop One")
        Db.Insert("ProductLevel", "ProductLevelID", 2, "ProductLevelCode", "S2", "ProductLevelName", "Shop Two")
        ' The receipt numbers expected later, such as RC2401/00011 and RF2401/00003, are built
        ' from these headers with the year, the month and a five-digit receipt ID.
        Db.Insert("DocumentType", "DocumentTypeID", 1, "ShopID", 0, "ComputerID", 1, "LangID", 2, "DocumentTypeHeader", "RC")
        Db.Insert("DocumentType", "DocumentTypeID", 30, "ShopID", 1, "ComputerID", 0, "LangID", 2, "DocumentTypeHeader", "RF")
        Db.Insert("MemberGroup", "MemberGroupID", 7, "MemberGroupName", "Gold")
        SaveCard(1, "P001", 150D, 10, "Ann")
        SaveCard(2, "P002", 20D, 20, "Bob")
    End Sub

    <Theory>
    <InlineData(0, "20/01/2024", "P001")>
    <InlineData(1, "P001", "20/01/2024")>
    Public Sub TopupReport_ListsTopupsOfTheShopsWithTotal(ByVal orderBy As Integer, ByVal firstCell As String, ByVal secondCell As String)
        SaveShopsAndCards()
        SaveTopup(11, 1, 1, Day2, 1234.5D, TOPUP)
        SaveTopup(12, 2, 2, Day1, 100D, TOPUP)
        ' Status 3 is not the top-up value, so its 999 is left out and the total is 1234.50 + 100
        ' = 1334.50.
        SaveTopup(13, 1, 2, Day1, 999D, 3)

        Dim html As String = Report.Prepaid_TopupReport(Cnn, "gray", "admin", 1, Day1, Day2, "1,2", "", orderBy, Db.LangPath, "0")

        Assert.Contains("RC2401/00011", html)
        Assert.Contains(">1,234.50<", html)
        Assert.Contains(">150.00<", html)
        Assert.Contains(">Shop Two<", html)
        Assert.Contains("colspan=""6"">Total Topup  </td><td align=""right"" class=""smallText"" >1,334.50<", html)
        Assert.DoesNotContain("999.00", html)
        ' Date first orders by date (card P002 of the 10th comes first); card first puts P001 first.
        Dim p1 As Integer = html.IndexOf(">P001<")
        Dim p2 As Integer = html.IndexOf(">P002<")
        Assert.Equal(orderBy = 1, p1 < p2)
        ' Starting 400 characters before P001 checks the order of the first two cells in P001's
        ' row.
        Assert.True(html.IndexOf(">" & firstCell & "<", p1 - 400) < html.IndexOf(">" & secondCell & "<", p1 - 400))
    End Sub

    <Fact>
    Public Sub TopupReport_OneShopAndNoRows_HasNoShopColumnNorTotal()
        SaveShopsAndCards()
        ' One shop and no saved top-ups leave only the header row, without a shop column or total
        ' row.
        Dim html As String = Report.Prepaid_TopupReport(Cnn, "gray", "admin", 1, Day1, Day2, "1", "P00", 0, Db.LangPath, "0")

        Assert.DoesNotContain("Shop Name", html)
        Assert.DoesNotContain("Total Topup", html)
        Assert.EndsWith("</tr></table>", html)
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    Public Sub RefundReport_ListsRefundsWithTheirTopup(ByVal orderBy As Integer)
        SaveShopsAndCards()
        Db.Insert("Staffs", "StaffID", 5, "StaffFirstName", "Sue")
        SaveTopup(11, 1, 1, Day1, 500D, TOPUP)
        SaveTopup(12, 1, 2, Day1, 80D, TOPUP)
        ' Each array holds card ID, top-up transaction, refund amount, receipt ID and note. 350 +
        ' 60 gives the 410 total, and DocType 30 makes the RF header.
        For Each r In {New Object() {1, 11, 350D, 3, "too much"}, New Object() {2, 12, 60D, 4, ""}}
            Db.Insert("PrepaidCardRefundDetail", "CardID", r(0), "CardProductLevelID", 1, "DocType", 30, "MemberID", r(0) * 10, "ShopID", 1, _
                      "ReceiptYear", 2024, "ReceiptMonth", 1, "ReceiptID", r(3), "RefundAmount", r(2), "RefundDate", Day2, _
                      "RefundFromComputerID", 1, "RefundFromTransactionID", r(1), "RefundNote", r(4), "RefundStaffID", 5, "RefundStatus", TOPUP)
        Next

        Dim html As String = Report.Prepaid_RefundReport(Cnn, "gray", "admin", 1, Day1, Day2, "1", "P001,P002", orderBy, Db.LangPath, "0")

        Assert.Contains(">RF2401/00003<", html)
        Assert.Contains(">RC2401/00011</a>", html)
        Assert.Contains(">350.00</td><td align=""right"" class=""smallText"" >150.00<", html)
        Assert.Contains(">500.00</td><td align=""left"" class=""smallText"" >too much<", html)
        Assert.Contains("colspan=""5"">Total Refund  </td><td align=""right"" class=""smallText"" >410.00<", html)
        ' The first header follows the ordering.
        Assert.Contains(If(orderBy = 0, "<tr><th align=""center"" class=""smallTdHeader"" bgcolor=""admin"" >Refund Date", _
                                        "<tr><th align=""center"" class=""smallTdHeader"" bgcolor=""admin"" >Prepaid Card No."), html)
    End Sub

    ''' <summary>
    ''' Card 1 gets 100 + 80 in top-ups and a -30 use, and cards 2 and 3 get 20 and 5. Card 3's
    ''' balance stays 0.
    ''' </summary>
    Private Sub SaveHistory()
        SaveShopsAndCards()
        SaveCard(3, "P003", 0D, 30, "Cid")
        Db.Insert("PrepaidType", "PrepaidType", TOPUP, "Description", "Topup")
        Db.Insert("PrepaidType", "PrepaidType", USE, "Description", "Use")
        For Each h In {New Object() {1, TOPUP, 100D}, New Object() {1, TOPUP, 80D}, New Object() {1, USE, -30D}, _
                       New Object() {2, TOPUP, 20D}, New Object() {3, TOPUP, 5D}}
            Db.Insert("PrepaidCardHistory", "CardID", h(0), "ProductLevelID", 1, "PrepaidType", h(1), "Amount", h(2), "PrepaidDate", Day1)
        Next
    End Sub

    <Theory>
    <InlineData(True, ">180.00<", ">-30.00<", ">Topup<")>
    <InlineData(False, ">2<", ">1<", "># Topup<")>
    Public Sub SummaryOfHistoryReport_ShowsAmountsOrCountsByType(ByVal isDisplayPrice As Boolean, ByVal topup As String, ByVal used As String, ByVal title As String)
        SaveHistory()
        Dim html As String = Report.Prepaid_SummaryOfHistoryReport(Cnn, "gray", "admin", 1, 0, Day1, Day2, "", 0D, 0D, False, isDisplayPrice, 0, 0, Db.LangPath, "0")

        Assert.Contains(title, html)
        Assert.Contains(">Gold<", html)
        Assert.Contains(">P001</a></td><td align=""left"" class=""smallText"" >Gold</td><td align=""left"" class=""smallText"" >M10</td>" & _
                        "<td align=""left"" class=""smallText"" >Ann</td><td align=""center"" class=""smallText"" " & topup & "/td>" & _
                        "<td align=""center"" class=""smallText"" " & used & "/td><td align=""right"" class=""smallText"" >150.00<", html)
        Assert.Equal(2, html.Split({"<tr bgColor="}, StringSplitOptions.None).Length - 1)
    End Sub

    ' Cards: P001 150.00, P002 20.00, P003 0.00.
    <Theory>
    <InlineData(0, 0, True, 0, 0, "P001,P002,P003")>
    <InlineData(1, 0, True, 0, 0, "P001,P002,P003")>
    <InlineData(0, 0, False, 0, 0, "P001,P002")>
    <InlineData(0, 10, False, 100, 0, "P002")>
    <InlineData(0, 0, True, 0, 2, "P001,P002")>
    Public Sub SummaryAndCurrentInfo_FilterOrderAndLimitCards(ByVal orderBy As Integer, ByVal amountFrom As Decimal, ByVal zero As Boolean, ByVal amountTo As Decimal, _
                                                              ByVal onlyRows As Integer, ByVal expected As String)
        SaveHistory()
        ' Renaming P001 to P009 while expecting it first shows that order 1 does not follow the
        ' card number.
        If orderBy = 1 Then Db.Execute("UPDATE PrepaidCardInfo SET CardNo = 'P009' WHERE CardID = 1")
        If orderBy = 1 Then expected = "P009,P002,P003"
        Dim summary As String = Report.Prepaid_SummaryOfHistoryReport(Cnn, "gray", "admin", 1, 7, Day1, Day2, "", amountFrom, amountTo, zero, True, orderBy, onlyRows, Db.LangPath, "0")
        Dim current As String = Report.Prepaid_CurrentInfoReport(Cnn, "gray", "admin", 1, 7, "", amountFrom, amountTo, zero, orderBy, onlyRows, Db.LangPath, "0")

        For Each html In {summary, current}
            Dim cards = System.Text.RegularExpressions.Regex.Matches(html, ">(P00\d)</a>").Cast(Of System.Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value)
            Assert.Equal(expected, String.Join(",", cards))
        Next
        Assert.Contains(">25/01/2024 14:30<", current)
    End Sub

    <Fact>
    Public Sub HistoryReport_RebuildsTheBalanceNewestFirstWithinTheDates()
        SaveShopsAndCards()
        Db.Insert("PrepaidType", "PrepaidType", TOPUP, "Description", "Topup")
        Db.Insert("PrepaidType", "PrepaidType", USE, "Description", "Use")
        Db.Insert("Staffs", "StaffID", 5, "StaffFirstName", "Sue", "StaffLastName", "Lee")
        For Each h In {New Object() {New Date(2024, 1, 5), TOPUP, 100D, "R1"}, New Object() {New Date(2024, 1, 12), TOPUP, 80D, "R2"}, _
                       New Object() {New Date(2024, 1, 15), USE, -30D, "R3"}}
            Db.Insert("PrepaidCardHistory", "CardID", 1, "ProductLevelID", 1, "PrepaidType", h(1), "Amount", h(2), "PrepaidDate", h(0), _
                      "InsertAtHQDateTime", CDate(h(0)).AddHours(9), "HistoryDateTime", h(0), "ReceiptNumber", h(3), "StaffID", 5, _
                      "InsertProductLevelID", 1, "TransactionID", 40)
        Next

        ' R1 of the 5th is before Day1, so the history starts from R2. The balance is worked back
        ' from the current 150.
        Dim html As String = Report.Prepaid_HistoryReport(Cnn, "gray", "admin", 1, 1, 1, Day1, Day2, Db.LangPath)

        ' Current 150.00: after the use of the 15th it is 150.00, after the top-up of the 12th 180.00.
        Assert.Contains(">R3</a></td><td align=""left"" class=""smallText"" >S1 - Shop One</td>", html)
        Assert.Contains(">Use</th><th align=""right"" class=""smallText"" >-30.00</th><th align=""right"" class=""smallText"" >150.00</th>" & _
                        "<th align=""left"" class=""smallText"" >Sue   Lee</th>", html)
        Assert.Contains(">Topup</th><th align=""right"" class=""smallText"" >80.00</th><th align=""right"" class=""smallText"" >180.00</th>", html)
        Assert.DoesNotContain(">R1<", html)
    End Sub

    <Fact>
    Public Sub GetCurrentCardInfo_ReturnsTheMemberCard()
        SaveShopsAndCards()
        ' The same lookup with 2 in the middle argument returns no row.
        Dim dt As DataTable = Report.Prepaid_GetCurrentCardInfo(Cnn, 1, 1, 1)

        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("P001", dt.Rows(0)("CardNo"))
        Assert.Equal(150D, CDec(dt.Rows(0)("CurrentAmountMoney")))
        Assert.Equal("Ann", dt.Rows(0)("MemberFirstName"))
        Assert.Equal("Gold", dt.Rows(0)("MemberGroupName"))
        Assert.Equal(0, Report.Prepaid_GetCurrentCardInfo(Cnn, 1, 2, 1).Rows.Count)
    End Sub
End Class
