Imports System.Globalization
Imports System.Net
Imports System.Text

''' <summary>
''' Four report builders share this module, and each returns a complete HTML table as a string. A
''' builder fetches its rows through ReportSQL, looks up header texts by number in a language table,
''' and appends header, data and optional totals rows to a StringBuilder. The ordering constants
''' below are passed into the listing and summary builders as their orderBy argument.
''' </summary>
Module RewardPrepaidReportModule
    'PrepaidTopupOrRefund
    Friend Const PREPAIDTOPUPREFUND_ORDERBY_DATE As Integer = 0
    ''' <summary>
    ''' The listing tests orderBy only against the date constant. This value, or any other non-zero
    ''' value, therefore gets the card-first layout.
    ''' </summary>
    Friend Const PREPAIDTOPUPREFUND_ORDERBY_CARDNO As Integer = 1

    'PrepaidSummaryOfHistoryInfo
    Friend Const PREPAIDSUMMARYHISTORY_ORDERBY_CARDNO As Integer = 0
    ''' <summary>
    ''' Passed through like the card constant above. The builders draw the lines in the order the
    ''' rows arrive and apply no sorting of their own.
    ''' </summary>
    Friend Const PREPAIDSUMMARYHISTORY_ORDERBY_CURRENTAMOUNT As Integer = 1

    ''' <summary>
    ''' Top-up or refund listing for the given shops and dates. orderBy 0 puts the date first; any
    ''' other value puts the card number first. The header and the data rows must follow the same
    ''' order, or the cells shift under the wrong titles.
    ''' </summary>
    Friend Function CreatePrepaidTopupOrRefundReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                        ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal isRefundReport As Boolean, _
                        ByVal startDate As Date, ByVal endDate As Date, _
                         ByVal groupOfShopID As String, ByVal searchPrepaidCardNo As String, _
                        ByVal orderBy As Integer, ByVal LangPath As String, ByVal reportID As Integer) As String

        ' All markup is built here and only turned into a string on return. If any conversion
        ' below throws, the caller gets no partial table.
        Dim htmlResult As New StringBuilder
        ' FormatObject must be filled for this language before any date or currency below is
        ' formatted.
        Fm.FormatParam(FormatObject, LangID, objCnn)
        ' dateString is reused as scratch text for every data cell, not only for dates. Each cell
        ' assigns it before appending, so no value carries over between cells.
        Dim className, StartDateString, EndDateString, dateString As String
        Dim bSameShop As Boolean
        Dim i As Integer
        ' The row amount is added as a late-bound Object. The column's run-time value is converted
        ' to Decimal on each addition.
        Dim total As Decimal
        Dim thisDate As Date
        Dim thisCulture As CultureInfo
        Dim LangDataTable, prepaidTopupOrRefundTable As DataTable
        ' Holds the colspan of the totals label, chosen from bSameShop so the total lands under
        ' the amount column.
        Dim colRowSpan As Integer
        ' Holds the class attribute written into every cell and link. It starts as the header
        ' class and is switched once, just before the first data row.
        Dim CellWidth As String

        ' Both bounds are formatted the same way and go to the query unchanged. Any further range
        ' handling happens in the query, not here.
        StartDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
        EndDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate)
        ' Both queries receive the top-up type, including the refund query.
        Dim topupPrepaidType As String = PrepaidType.Topup
        ' Split on commas with no trimming. For example, "3,7" gives two elements and turns on the
        ' shop column, while "3" gives one and hides it.
        Dim groupOfShopIDArray() As String = Split(groupOfShopID, ",")
        ' A single shop ID hides the shop column in header and rows. An empty groupOfShopID also
        ' splits into one element and counts as one shop.
        bSameShop = groupOfShopIDArray.Length = 1

        ' The two calls take identical arguments, and only the query differs. The refund and
        ' top-up branches below then read different column names from the table each call returns.
        If isRefundReport Then
            prepaidTopupOrRefundTable = ReportSQL.Prepaid_Refund_GetReportData(dbUtil, objCnn, StartDateString, EndDateString, _
                            groupOfShopID, topupPrepaidType, searchPrepaidCardNo, orderBy)
        Else
            prepaidTopupOrRefundTable = ReportSQL.Prepaid_Topup_GetReportData(dbUtil, objCnn, StartDateString, EndDateString, _
                            groupOfShopID, topupPrepaidType, searchPrepaidCardNo, orderBy)
        End If

        ' The culture name comes from the database for this LangID. It is used only for the date
        ' cells; currency cells go through Format and FormatObject.CurrencyFormat instead.
        Dim LanguageField As String = POSDBSQLFront.POSUtilSQL.GetCultureStringFromLanguage(dbUtil, objCnn, LangID)
        ' CultureInfo throws for a name it does not recognise, so the whole report fails before
        ' any markup is written.
        thisCulture = New CultureInfo(LanguageField)
        ' Every header text below is read from this table through GetLanguageText, with a number
        ' that picks the entry and the lang column for the language.
        LangDataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(PREPAID_TOPUPREFUND_LANGID, 1, -1, LangPath)
        ' Column name for the language texts; for example, LangID 2 gives "lang2".
        Dim lang As String = "lang" & LangID
        CellWidth = "smallTdHeader"
        ' Headers use the header class; it switches to the text class once data rows start.
        htmlResult.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
        ' The header row starts here. Its cells must match, one for one, the cells each data row
        ' appends below.
        htmlResult.Append("<tr>")
        ' Refund layout: date, card and optional shop in orderBy order, then refund receipt,
        ' member code, member name, refund amount, current amount, top-up receipt, top-up amount
        ' and note. That makes 9 columns, or 10 with the shop column.
        If isRefundReport Then
            ' Date first: the shop column sits between the date and the card number. In the
            ' card-first layout it comes after the date instead.
            If orderBy = PREPAIDTOPUPREFUND_ORDERBY_DATE Then
                className = BackOfficeReport.GetLanguageText(LangDataTable, 6, lang, "Refund Date")
                htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
                If Not bSameShop Then
                    className = BackOfficeReport.GetLanguageText(LangDataTable, 5, lang, "Shop Name")
                    htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
                End If
                className = BackOfficeReport.GetLanguageText(LangDataTable, 8, lang, "Prepaid Card No.")
                htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            Else
                className = BackOfficeReport.GetLanguageText(LangDataTable, 8, lang, "Prepaid Card No.")
                htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
                className = BackOfficeReport.GetLanguageText(LangDataTable, 6, lang, "Refund Date")
                htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
                If Not bSameShop Then
                    className = BackOfficeReport.GetLanguageText(LangDataTable, 5, lang, "Shop Name")
                    htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
                End If
            End If
            ' From here on the columns are the same in both orders, so only the three leading
            ' columns differ between layouts.
            className = BackOfficeReport.GetLanguageText(LangDataTable, 7, lang, "Refund Reciept#")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            className = BackOfficeReport.GetLanguageText(LangDataTable, 9, lang, "Member Code")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            className = BackOfficeReport.GetLanguageText(LangDataTable, 10, lang, "Member Name")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            className = BackOfficeReport.GetLanguageText(LangDataTable, 11, lang, "Refund Amount")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            className = BackOfficeReport.GetLanguageText(LangDataTable, 16, lang, "Current Amount")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            className = BackOfficeReport.GetLanguageText(LangDataTable, 12, lang, "Topup Receipt No.")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            className = BackOfficeReport.GetLanguageText(LangDataTable, 13, lang, "Topup Amount")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            className = BackOfficeReport.GetLanguageText(LangDataTable, 14, lang, "Refund Note")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            ' The header row is closed before any data, so an empty result still yields a table
            ' with its titles.
            htmlResult.Append("</tr>")

            ' The sum starts at zero for each call, since total is a local variable.
            total = 0
            ' With no rows, no data rows and no totals row are written, and the table holds only
            ' the header.
            If prepaidTopupOrRefundTable.Rows.Count > 0 Then
                ' Data rows use the text class. The totals row reuses it, which holds because the
                ' totals row is only drawn when there are rows.
                CellWidth = "smallText"

                ' Rows are written in the order the query returned them; nothing is sorted here.
                For i = 0 To prepaidTopupOrRefundTable.Rows.Count - 1
                    ' Data rows always have a white background, and only the totals row uses
                    ' GrayBGColor.
                    htmlResult.Append("<tr bgColor= ""white"" >")
                    If orderBy = PREPAIDTOPUPREFUND_ORDERBY_DATE Then
                        ' RefundDate has no DBNull guard here, so it must be set on every row or
                        ' the conversion throws.
                        thisDate = CType(prepaidTopupOrRefundTable.Rows(i)("RefundDate"), Date)
                        ' The date pattern comes from FormatObject, but month and day names follow
                        ' thisCulture. For example, a pattern with a month name shows that name in
                        ' the report's language.
                        dateString = thisDate.ToString(FormatObject.DateFormat, thisCulture)
                        htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                        If Not bSameShop Then
                            ' ProductLevelName supplies the shop cell. It is read without a DBNull
                            ' guard, unlike the member and note columns.
                            dateString = WebUtility.HtmlEncode(CType(prepaidTopupOrRefundTable.Rows(i)("ProductLevelName"), String))
                            htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                        End If
                        ' DBNull is replaced with "" in the row itself, since CStr and CType to
                        ' String fail on DBNull. The same is done for the member, receipt-header and
                        ' note columns below.
                        If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("CardNo")) Then prepaidTopupOrRefundTable.Rows(i)("CardNo") = ""
                        ' The card number is HTML-encoded before it becomes the link text below.
                        dateString = WebUtility.HtmlEncode(CStr(prepaidTopupOrRefundTable.Rows(i)("CardNo")))
                        ' Opens the card's member info page in a new 800 by 600 window. The page
                        ' is chosen by CardID and CardProductLevelID taken from the same row,
                        ' while the visible text is the encoded card number.
                        dateString = "<a class=""" & CellWidth & """ href=""JavaScript: " & _
                                            "newWindow = window.open( '../ReportPrepaid/PrepaidMemberInfo.aspx?" & _
                                            "CardID=" & prepaidTopupOrRefundTable.Rows(i)("CardID") & _
                                            "&CardProductLevelID=" & prepaidTopupOrRefundTable.Rows(i)("CardProductLevelID") & _
                                            "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0," & _
                                            "scrollBars=1,resizable=1' ); newWindow.focus()"">" & dateString & "</a>"
                        ' In date-first order this card cell is the third column with shops shown,
                        ' or the second without.
                        htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                    Else
                        ' The cells here are the same as in the date-first branch, only reordered
                        ' to card, date, shop. Any change to one branch must be made in the other
                        ' and in the header.
                        If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("CardNo")) Then prepaidTopupOrRefundTable.Rows(i)("CardNo") = ""
                        dateString = WebUtility.HtmlEncode(CStr(prepaidTopupOrRefundTable.Rows(i)("CardNo")))
                        dateString = "<a class=""" & CellWidth & """ href=""JavaScript: " & _
                                            "newWindow = window.open( '../ReportPrepaid/PrepaidMemberInfo.aspx?" & _
                                            "CardID=" & prepaidTopupOrRefundTable.Rows(i)("CardID") & _
                                            "&CardProductLevelID=" & prepaidTopupOrRefundTable.Rows(i)("CardProductLevelID") & _
                                            "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0," & _
                                            "scrollBars=1,resizable=1' ); newWindow.focus()"">" & dateString & "</a>"
                        htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                        ' Same date handling as the date-first branch, so RefundDate must be set
                        ' on every row here too.
                        thisDate = CType(prepaidTopupOrRefundTable.Rows(i)("RefundDate"), Date)
                        dateString = thisDate.ToString(FormatObject.DateFormat, thisCulture)
                        htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                        If Not bSameShop Then
                            ' The shop cell comes last of the three leading cells here, matching
                            ' the card-first header.
                            dateString = WebUtility.HtmlEncode(CType(prepaidTopupOrRefundTable.Rows(i)("ProductLevelName"), String))
                            htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                        End If
                    End If
                    'Refund Receipt No
                    If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("RefundReceiptHeader")) Then prepaidTopupOrRefundTable.Rows(i)("RefundReceiptHeader") = ""
                    ' The refund receipt number is built from its header, year, month and ID.
                    dateString = pRoMiSeUtil.pRoMiSeUtil.GetReceiptHeader(CType(prepaidTopupOrRefundTable.Rows(i)("RefundReceiptHeader"), String), CType(prepaidTopupOrRefundTable.Rows(i)("ReceiptYear"), Integer), _
                            CType(prepaidTopupOrRefundTable.Rows(i)("ReceiptMonth"), Integer), CType(prepaidTopupOrRefundTable.Rows(i)("ReceiptID"), String))
                    ' The built receipt number is encoded as a whole, so any markup characters in
                    ' the header text are shown as text.
                    dateString = WebUtility.HtmlEncode(dateString)
                    ' The refund receipt is plain text, while the top-up receipt further along is
                    ' a link.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    'Member Code
                    If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("MemberCode")) Then prepaidTopupOrRefundTable.Rows(i)("MemberCode") = ""
                    ' An empty member code yields an empty cell rather than an exception.
                    dateString = WebUtility.HtmlEncode(CType(prepaidTopupOrRefundTable.Rows(i)("MemberCode"), String))
                    ' Member code is the first of the cells shared by both orders.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    'Member Name
                    If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("MemberFirstName")) Then prepaidTopupOrRefundTable.Rows(i)("MemberFirstName") = ""
                    ' Both name parts are set to "" before the join below, so the concatenation
                    ' never meets DBNull.
                    If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("MemberLastName")) Then prepaidTopupOrRefundTable.Rows(i)("MemberLastName") = ""
                    ' First and last name are joined with two spaces; unlike the summary reports,
                    ' they are not trimmed, so an empty part leaves the spaces.
                    dateString = prepaidTopupOrRefundTable.Rows(i)("MemberFirstName") & "  " & prepaidTopupOrRefundTable.Rows(i)("MemberLastName")
                    ' The name is encoded after joining, so the two spaces between the parts
                    ' survive as ordinary spaces.
                    dateString = WebUtility.HtmlEncode(dateString)
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    '  Refund Amount
                    dateString = Format(prepaidTopupOrRefundTable.Rows(i)("RefundAmount"), FormatObject.CurrencyFormat)
                    ' Amounts are right-aligned and text cells left-aligned, in both listings.
                    htmlResult.Append("<td align=""right"" class=""" & CellWidth & """ >" & dateString & "</td>")
                    ' CurrentAmountMoney is shown per row but not summed; only RefundAmount feeds
                    ' the total.
                    dateString = Format(prepaidTopupOrRefundTable.Rows(i)("CurrentAmountMoney"), FormatObject.CurrencyFormat)
                    ' This cell is the first of the four that the totals row leaves empty.
                    htmlResult.Append("<td align=""right"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    'Transaction Receipt
                    If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("TransReceiptHeader")) Then prepaidTopupOrRefundTable.Rows(i)("TransReceiptHeader") = ""
                    ' The year, month and ID columns are converted without DBNull guards, so they
                    ' must be present on every row. Only the header part may be null.
                    dateString = pRoMiSeUtil.pRoMiSeUtil.GetReceiptHeader(CType(prepaidTopupOrRefundTable.Rows(i)("TransReceiptHeader"), String), CType(prepaidTopupOrRefundTable.Rows(i)("TransReceiptYear"), Integer), _
                            CType(prepaidTopupOrRefundTable.Rows(i)("TransReceiptMonth"), Integer), CType(prepaidTopupOrRefundTable.Rows(i)("TransReceiptID"), String))
                    ' The text is encoded before it is wrapped in the link, so only the link
                    ' markup itself is raw HTML.
                    dateString = WebUtility.HtmlEncode(dateString)
                    ' This link opens the top-up bill through the Receipt* ID columns, not the
                    ' refund's own IDs.
                    dateString = "<a class=""" & CellWidth & """ href=""JavaScript: " & _
                        "newWindow = window.open( '../Reports/BillDetails.aspx?" & _
                            "ComputerID=" & prepaidTopupOrRefundTable.Rows(i)("ReceiptComputerID") & _
                            "&ShopID=" & prepaidTopupOrRefundTable.Rows(i)("ReceiptShopID") & _
                            "&TransactionID=" & prepaidTopupOrRefundTable.Rows(i)("ReceiptTransactionID") & _
                        "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & dateString & "</a>"
                    ' The top-up receipt cell is the only link after the card column in the refund
                    ' layout.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                    ' TotalTopupAmount is shown for reference and is not added to the refund
                    ' total.
                    dateString = Format(prepaidTopupOrRefundTable.Rows(i)("TotalTopupAmount"), FormatObject.CurrencyFormat)
                    htmlResult.Append("<td align=""right"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    ' Refund notes are free text, so a null note becomes "" and the cell stays
                    ' empty.
                    If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("RefundNote")) Then prepaidTopupOrRefundTable.Rows(i)("RefundNote") = ""
                    ' Encoding keeps any markup typed into a note from changing the table.
                    dateString = WebUtility.HtmlEncode(CType(prepaidTopupOrRefundTable.Rows(i)("RefundNote"), String))
                    ' The note is the last column, matching the last refund header.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    ' The total adds the raw amounts, not the formatted text, so formatting cannot
                    ' change the sum.
                    total += prepaidTopupOrRefundTable.Rows(i)("RefundAmount")

                    ' Each data row closes with the same number of cells as the header: 9, or 10
                    ' when the shop column is shown.
                    htmlResult.Append("</tr>")
                Next
            End If
            ' Same condition as the data block above, so the totals row appears exactly when data
            ' rows were written.
            If prepaidTopupOrRefundTable.Rows.Count > 0 Then
                ' The label spans every column before Refund Amount: date, card, refund receipt,
                ' member code and member name, plus shop when shown, so 5 or 6. The four empty
                ' cells after the total fill Current Amount, Topup Receipt No., Topup Amount and
                ' Refund Note.
                If Not bSameShop Then colRowSpan = 6 Else colRowSpan = 5
                ' The gray row tells the totals apart from the white data rows.
                htmlResult.Append("<tr bgColor=""" & GrayBGColor & """>")
                ' The two trailing spaces pad the label away from the right edge of its cell.
                className = BackOfficeReport.GetLanguageText(LangDataTable, 15, lang, "Total Refund") & "  "
                ' For example, with three shops the label spans 6 cells, and the total then falls
                ' in the seventh, under Refund Amount.
                htmlResult.Append("<td align=""right"" class=""" & CellWidth & """ colspan=""" & colRowSpan & """>" & className & "</td>")
                ' The sum is formatted once, with the same currency pattern as the row amounts.
                className = Format(total, FormatObject.CurrencyFormat)
                ' This cell must stay directly after the spanning label to sit under the Refund
                ' Amount header.
                htmlResult.Append("<td align=""right"" class=""" & CellWidth & """ >" & className & "</td>")
                ' The four empty cells that follow bring the totals row to the header's width.
                htmlResult.Append("<td></td>")
                htmlResult.Append("<td></td>")
                htmlResult.Append("<td></td>")
                htmlResult.Append("<td></td>")
                htmlResult.Append("</tr>")
            End If
            ' The refund branch closes its own table, and the top-up branch does the same, so each
            ' call emits exactly one closing tag.
            htmlResult.Append("</table>")


        Else
            ' Top-up layout: date, card and optional shop in orderBy order, then top-up receipt,
            ' member code, member name, top-up amount and current amount. That makes 7 columns, or
            ' 8 with the shop column.
            If orderBy = PREPAIDTOPUPREFUND_ORDERBY_DATE Then
                className = BackOfficeReport.GetLanguageText(LangDataTable, 20, lang, "Topup Date")
                htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
                If Not bSameShop Then
                    className = BackOfficeReport.GetLanguageText(LangDataTable, 5, lang, "Shop Name")
                    htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
                End If
                className = BackOfficeReport.GetLanguageText(LangDataTable, 8, lang, "Prepaid Card No.")
                htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            Else
                className = BackOfficeReport.GetLanguageText(LangDataTable, 8, lang, "Prepaid Card No.")
                htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
                className = BackOfficeReport.GetLanguageText(LangDataTable, 20, lang, "Topup Date")
                htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
                If Not bSameShop Then
                    className = BackOfficeReport.GetLanguageText(LangDataTable, 5, lang, "Shop Name")
                    htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
                End If
            End If
            ' Unlike the refund layout, the receipt column comes before the member columns and no
            ' note column follows.
            className = BackOfficeReport.GetLanguageText(LangDataTable, 12, lang, "Topup Receipt No.")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            className = BackOfficeReport.GetLanguageText(LangDataTable, 9, lang, "Member Code")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            className = BackOfficeReport.GetLanguageText(LangDataTable, 10, lang, "Member Name")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            className = BackOfficeReport.GetLanguageText(LangDataTable, 13, lang, "Topup Amount")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            className = BackOfficeReport.GetLanguageText(LangDataTable, 16, lang, "Current Amount")
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
            ' The header is closed before any data, as in the refund branch.
            htmlResult.Append("</tr>")

            ' The top-up sum starts at zero in this branch as well.
            total = 0
            If prepaidTopupOrRefundTable.Rows.Count > 0 Then
                ' Switched only when rows exist, since the totals row below reuses the text class.
                CellWidth = "smallText"

                ' Each query row becomes one table row, with no grouping or folding.
                For i = 0 To prepaidTopupOrRefundTable.Rows.Count - 1
                    ' White background, as in the refund rows.
                    htmlResult.Append("<tr bgColor= ""white"" >")
                    If orderBy = PREPAIDTOPUPREFUND_ORDERBY_DATE Then
                        ' TopupDate has no DBNull guard, so it must be set on every row.
                        thisDate = CType(prepaidTopupOrRefundTable.Rows(i)("TopupDate"), Date)
                        dateString = thisDate.ToString(FormatObject.DateFormat, thisCulture)
                        htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                        If Not bSameShop Then
                            ' The shop name is read unguarded, as in the refund listing.
                            dateString = WebUtility.HtmlEncode(CType(prepaidTopupOrRefundTable.Rows(i)("ProductLevelName"), String))
                            htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                        End If
                        If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("CardNo")) Then prepaidTopupOrRefundTable.Rows(i)("CardNo") = ""
                        ' In the top-up listing the card number is plain encoded text, with no
                        ' link to the member info page.
                        dateString = WebUtility.HtmlEncode(CStr(prepaidTopupOrRefundTable.Rows(i)("CardNo")))
                        htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                    Else
                        ' The card-first order mirrors the header's card, date, shop order.
                        If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("CardNo")) Then prepaidTopupOrRefundTable.Rows(i)("CardNo") = ""
                        dateString = WebUtility.HtmlEncode(CStr(prepaidTopupOrRefundTable.Rows(i)("CardNo")))
                        htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                        ' The date formatting is the same as in the date-first branch.
                        thisDate = CType(prepaidTopupOrRefundTable.Rows(i)("TopupDate"), Date)
                        dateString = thisDate.ToString(FormatObject.DateFormat, thisCulture)
                        htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                        If Not bSameShop Then
                            ' The shop cell comes after the date in card-first order.
                            dateString = WebUtility.HtmlEncode(CType(prepaidTopupOrRefundTable.Rows(i)("ProductLevelName"), String))
                            htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")
                        End If
                    End If
                    'Topup Receipt No
                    If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("ReceiptHeader")) Then prepaidTopupOrRefundTable.Rows(i)("ReceiptHeader") = ""
                    ' The receipt number is built from this row's own header, year, month and ID.
                    ' Only the header is guarded against DBNull.
                    dateString = pRoMiSeUtil.pRoMiSeUtil.GetReceiptHeader(CType(prepaidTopupOrRefundTable.Rows(i)("ReceiptHeader"), String), CType(prepaidTopupOrRefundTable.Rows(i)("ReceiptYear"), Integer), _
                            CType(prepaidTopupOrRefundTable.Rows(i)("ReceiptMonth"), Integer), CType(prepaidTopupOrRefundTable.Rows(i)("ReceiptID"), String))
                    ' The number is encoded before it is wrapped in the link.
                    dateString = WebUtility.HtmlEncode(dateString)
                    ' In the top-up listing the receipt links to its own bill through ComputerID,
                    ' ShopID and TransactionID.
                    dateString = "<a class=""" & CellWidth & """ href=""JavaScript: " & _
                        "newWindow = window.open( '../Reports/BillDetails.aspx?" & _
                            "ComputerID=" & prepaidTopupOrRefundTable.Rows(i)("ComputerID") & _
                            "&ShopID=" & prepaidTopupOrRefundTable.Rows(i)("ShopID") & _
                            "&TransactionID=" & prepaidTopupOrRefundTable.Rows(i)("TransactionID") & _
                        "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & dateString & "</a>"
                    ' The receipt link is the fourth cell with the shop column shown, or the third
                    ' without.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    'Member Code
                    If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("MemberCode")) Then prepaidTopupOrRefundTable.Rows(i)("MemberCode") = ""
                    ' A null member code was replaced with "" just above, so this conversion
                    ' cannot meet DBNull.
                    dateString = WebUtility.HtmlEncode(CType(prepaidTopupOrRefundTable.Rows(i)("MemberCode"), String))
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    'Member Name
                    If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("MemberFirstName")) Then prepaidTopupOrRefundTable.Rows(i)("MemberFirstName") = ""
                    If IsDBNull(prepaidTopupOrRefundTable.Rows(i)("MemberLastName")) Then prepaidTopupOrRefundTable.Rows(i)("MemberLastName") = ""
                    ' The name parts are joined with two spaces and, as in the refund listing, not
                    ' trimmed.
                    dateString = prepaidTopupOrRefundTable.Rows(i)("MemberFirstName") & "  " & prepaidTopupOrRefundTable.Rows(i)("MemberLastName")
                    ' The name is encoded after joining, so the separator stays plain text.
                    dateString = WebUtility.HtmlEncode(dateString)
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    '  Topup amount
                    dateString = Format(prepaidTopupOrRefundTable.Rows(i)("TotalTopupAmount"), FormatObject.CurrencyFormat)
                    ' The Topup Amount cell is right-aligned, and its value also feeds the total
                    ' below.
                    htmlResult.Append("<td align=""right"" class=""" & CellWidth & """ >" & dateString & "</td>")
                    ' Current Amount
                    dateString = Format(prepaidTopupOrRefundTable.Rows(i)("CurrentAmountMoney"), FormatObject.CurrencyFormat)
                    ' The current balance is shown per row but not summed.
                    htmlResult.Append("<td align=""right"" class=""" & CellWidth & """ >" & dateString & "</td>")


                    ' The top-up total adds the same column shown in the Topup Amount cell.
                    total += prepaidTopupOrRefundTable.Rows(i)("TotalTopupAmount")

                    ' A row has 7 cells, or 8 with the shop column, matching the top-up header.
                    htmlResult.Append("</tr>")
                Next
            End If
            ' The totals row is drawn only when data rows exist, matching the loop guard above.
            If prepaidTopupOrRefundTable.Rows.Count > 0 Then
                ' Same rule as the refund total: 5 or 6 columns come before Topup Amount, and one
                ' empty cell fills Current Amount.
                If Not bSameShop Then colRowSpan = 6 Else colRowSpan = 5
                ' The same gray background as the refund totals row.
                htmlResult.Append("<tr bgColor=""" & GrayBGColor & """>")
                ' Text entry 21 labels the top-up total, with the same two-space padding as the
                ' refund label.
                className = BackOfficeReport.GetLanguageText(LangDataTable, 21, lang, "Total Topup") & "  "
                ' For example, with one shop the label spans 5 cells, and the total sits under
                ' Topup Amount as the sixth.
                htmlResult.Append("<td align=""right"" class=""" & CellWidth & """ colspan=""" & colRowSpan & """>" & className & "</td>")
                className = Format(total, FormatObject.CurrencyFormat)
                ' This cell must come directly after the label to align with its column.
                htmlResult.Append("<td align=""right"" class=""" & CellWidth & """ >" & className & "</td>")
                ' A single empty cell fills Current Amount, bringing the row to 7 or 8 cells.
                htmlResult.Append("<td></td>")
                htmlResult.Append("</tr>")
            End If
            ' The top-up branch closes its own table.
            htmlResult.Append("</table>")
        End If

        ' Whichever branch ran, the string is a complete table even when the query returned no
        ' rows.
        Return htmlResult.ToString

    End Function

    ''' <summary>
    ''' Summary per card and card product level, with one column per prepaid type. The data holds
    ''' one row per card, level and type. The first unprocessed row of a card writes the whole line
    ''' and marks the card's other rows as done.
    ''' </summary>
    Friend Function CreatePrepaidSummaryOfHistoryInfoReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                        ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, _
                        ByVal memberGroupID As Integer, _
                        ByVal startDate As Date, ByVal endDate As Date, ByVal searchPrepaidCardNo As String, ByVal displayCurrentAmountFrom As Decimal, _
                        ByVal displayCurrentAmountTo As Decimal, ByVal includeZeroAmount As Boolean, ByVal isDisplayPrice As Boolean, _
                        ByVal orderBy As Integer, ByVal displayOnlyRow As Integer, ByVal LangPath As String, ByVal reportID As Integer) As String

        ' The whole summary table is built in memory and returned at the end.
        Dim htmlResult As New StringBuilder
        Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Both date strings go only to the data call; this builder never compares dates itself.
        Dim StartDateString, EndDateString As String
        Dim className As String
        ' count walks the data rows, and pTypeIndex walks the prepaid types, both for the header
        ' and for each line.
        Dim count, pTypeIndex As Integer
        Dim LangDataTable, cardDataTable, prepaidTypeTable As DataTable
        ' Holds the matches for one card, level and type; only the first match is ever used.
        Dim row() As DataRow

        StartDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
        EndDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate)

        ' An empty table is passed in so the data call can fill it. Its rows afterwards decide how
        ' many type columns appear and in what order.
        prepaidTypeTable = New DataTable
        ' The card filter, amount range, zero-amount flag and member group are all applied by this
        ' call. This builder draws every row it gets back.
        cardDataTable = ReportSQL.Prepaid_SummaryHistory_GetReportData(dbUtil, objCnn, memberGroupID, _
                StartDateString, EndDateString, searchPrepaidCardNo, displayCurrentAmountFrom, displayCurrentAmountTo, _
                includeZeroAmount, orderBy, prepaidTypeTable) 'return prepaidtypeTable too

        ' The same language table is used by the current-info report, which reads entries 4, 5, 6,
        ' 17 and 18 of it as well.
        LangDataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(PREPAID_SUMMARYHISTORY_LANGID, 1, -1, LangPath)
        Dim lang As String = "lang" & LangID
        Dim CellWidth As String = "smallTdHeader"
        ' The table opening matches the other reports.
        htmlResult.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")

        'Create header for table
        htmlResult.Append("<tr>")
        ' The index column title is a literal "#" and is not looked up in the language table.
        className = "#"
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        ' The four fixed columns after "#" are card, member group, member code and member name.
        ' The type columns follow, then Current Amount.
        className = BackOfficeReport.GetLanguageText(LangDataTable, 6, lang, "Prepaid Card No.")
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        className = BackOfficeReport.GetLanguageText(LangDataTable, 4, lang, "Member Group")
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        className = BackOfficeReport.GetLanguageText(LangDataTable, 5, lang, "MemberCode")
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        className = BackOfficeReport.GetLanguageText(LangDataTable, 17, lang, "Member Name")
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")

        ' For example, three types give 5 fixed columns, 3 type columns and Current Amount, for 9
        ' header cells. No type rows means only the fixed columns and Current Amount.
        For pTypeIndex = 0 To prepaidTypeTable.Rows.Count - 1
            ' A null description is set to "" in the table itself, since CStr fails on DBNull.
            If IsDBNull(prepaidTypeTable.Rows(pTypeIndex)("Description")) Then prepaidTypeTable.Rows(pTypeIndex)("Description") = ""

            ' Type titles stay plain when amounts are shown and get a "# " prefix when counts are
            ' shown.
            If isDisplayPrice Then
                ' The description is encoded because it comes from data and becomes header text.
                className = WebUtility.HtmlEncode(CStr(prepaidTypeTable.Rows(pTypeIndex)("Description")))
            Else
                className = "# " & WebUtility.HtmlEncode(CStr(prepaidTypeTable.Rows(pTypeIndex)("Description")))
            End If
            ' Each type header is written in the same pass order as the cells filled per card
            ' below.
            htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        Next
        ' Current Amount is always the last column, after all the type columns.
        className = BackOfficeReport.GetLanguageText(LangDataTable, 18, lang, "Current Amount")
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        ' The header is closed before the data, so an empty result shows only titles.
        htmlResult.Append("</tr>")

        ' Without card rows, the loop is skipped and the table closes straight after the header.
        If cardDataTable.Rows.Count > 0 Then
            ' Rows use the text class from here on.
            CellWidth = "smallText"
            ' Counts drawn lines, not data rows. For example, rows for card A type 1, card A type
            ' 2 and card B type 1 give lines numbered 1 and 2, and the limit check compares
            ' against this count.
            Dim totalRowDisplay As Integer = 0

            ' The loop visits every data row, but only unprocessed rows start a line.
            For count = 0 To cardDataTable.Rows.Count() - 1

                ' Rows already drawn into an earlier card line are skipped here. This relies on
                ' the data call setting AlreadyProcess to 0 on every row.
                If cardDataTable.Rows(count)("AlreadyProcess") = 0 Then
                    ' The line number is taken before any cells are written, so the first line is
                    ' numbered 1.
                    totalRowDisplay += 1
                    ' Each card line starts with a white background.
                    htmlResult.Append("<tr bgColor= ""white"" >")
                    'index row
                    className = CType(totalRowDisplay, String) & "."
                    ' The index cell shows the line number followed by a dot, for example "3.".
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & className & "</td>")

                    ' ByCardProductLevel: card no
                    className = WebUtility.HtmlEncode(CType(cardDataTable.Rows(count)("CardNo"), String))
                    ' The card number links to the member info page for this card and level, in an
                    ' 800 by 600 window. CardNo is read without a DBNull guard here.
                    className = "<a class=""" & CellWidth & """ href=""JavaScript: " & _
                                            "newWindow = window.open( '../ReportPrepaid/PrepaidMemberInfo.aspx?" & _
                                            "CardID=" & cardDataTable.Rows(count)("CardID") & _
                                            "&CardProductLevelID=" & cardDataTable.Rows(count)("CardProductLevelID") & _
                                            "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0," & _
                                            "scrollBars=1,resizable=1' ); newWindow.focus()"">" & className & "</a>"
                    ' The card cell is the second column, after the line number.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & className & "</td>")
                    'member group name
                    If IsDBNull(cardDataTable.Rows(count)("MemberGroupName")) Then cardDataTable.Rows(count)("MemberGroupName") = ""
                    ' The member group shown comes from the first unprocessed row of the card.
                    className = WebUtility.HtmlEncode(CType(cardDataTable.Rows(count)("MemberGroupName"), String))
                    ' Member group is the third column.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & className & "</td>")
                    'Member Code
                    If IsDBNull(cardDataTable.Rows(count)("MemberCode")) Then cardDataTable.Rows(count)("MemberCode") = ""
                    ' A null member code was already set to "" in the row.
                    className = WebUtility.HtmlEncode(CType(cardDataTable.Rows(count)("MemberCode"), String))
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & className & "</td>")
                    'Member Name
                    If IsDBNull(cardDataTable.Rows(count)("MemberFirstName")) Then cardDataTable.Rows(count)("MemberFirstName") = ""
                    ' Both name parts are set to "" before the join, so Trim below always receives
                    ' a string.
                    If IsDBNull(cardDataTable.Rows(count)("MemberLastName")) Then cardDataTable.Rows(count)("MemberLastName") = ""
                    ' The raw parts are joined first; the trimming and encoding happen when the
                    ' cell is appended.
                    className = cardDataTable.Rows(count)("MemberFirstName") & "  " & cardDataTable.Rows(count)("MemberLastName")
                    ' Trim drops the padding left by an empty first or last name.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & WebUtility.HtmlEncode(Trim(className)) & "</td>")

                    ' The inner loop repeats the header's type order, so each line gets one cell
                    ' per type column even when the card has no row for that type.
                    For pTypeIndex = 0 To prepaidTypeTable.Rows.Count - 1
                        ' Finds this card's row for the current type. The filter text is built
                        ' from the raw values, so CardID, CardProductLevelID and PrepaidType must
                        ' be numeric. Columns follow prepaidTypeTable order, the same order as the
                        ' header, so cells line up with their titles.
                        row = cardDataTable.Select("CardID = " & cardDataTable.Rows(count)("CardID") & " AND CardProductLevelID = " & cardDataTable.Rows(count)("CardProductLevelID") & _
                                " AND " & " PrepaidType = " & prepaidTypeTable.Rows(pTypeIndex)("PrepaidType"))
                        ' An empty result means this card has no row for this type.
                        If row.Length <> 0 Then
                            ' A null count or amount is written back as 0, so the cell shows 0
                            ' rather than failing.
                            If IsDBNull(row(0)("NoByPrepaidType")) Then row(0)("NoByPrepaidType") = 0
                            If IsDBNull(row(0)("TotalAmount")) Then row(0)("TotalAmount") = 0
                            ' Amount mode shows the money per type; otherwise it shows the count,
                            ' which matches the "# " prefix in the header.
                            If isDisplayPrice Then
                                ' In amount mode the type's TotalAmount is formatted with the
                                ' report's currency pattern.
                                className = Format(row(0)("TotalAmount"), FormatObject.CurrencyFormat)
                            Else
                                ' In count mode the number is converted to text for the cell
                                ' without any currency format.
                                className = row(0)("NoByPrepaidType")
                            End If
                            ' Marks the row so the outer loop does not draw this card a second
                            ' time when it reaches it.
                            row(0)("AlreadyProcess") = 1 'already processsed
                        Else
                            ' A type with no activity for this card leaves the cell blank rather
                            ' than 0.
                            className = ""
                        End If
                        ' Type cells are centred, unlike the right-aligned Current Amount that
                        ' follows.
                        htmlResult.Append("<td align=""center"" class=""" & CellWidth & """ >" & className & "</td>")
                    Next
                    ' Current Amount
                    className = Format(cardDataTable.Rows(count)("CurrentAmountMoney"), FormatObject.CurrencyFormat)
                    ' The balance comes from the row that started the line, not from the type rows
                    ' found by Select.
                    htmlResult.Append("<td align=""right"" class=""" & CellWidth & """ >" & className & "</td>")

                    ' Every drawn line has 6 cells plus one per type, matching the header.
                    htmlResult.Append("</tr>")
                End If
                ' displayOnlyRow 0 means no limit. Otherwise the loop stops once that many lines
                ' are drawn; for example, 50 stops right after the 50th card. The jump lands
                ' before the closing table tag, so the HTML stays complete.
                If displayOnlyRow <> 0 And displayOnlyRow <= totalRowDisplay Then GoTo ExitForLoop 'just display Only a RowNumber

            Next
        End If
' Reached by normal loop end, by the row limit, or straight away when there are no rows, so the
' closing tag below is always written.
ExitForLoop:

        ' The summary table ends here in every case.
        htmlResult.Append("</table>")

        ' The result is always one complete table.
        Return htmlResult.ToString

    End Function

    ''' <summary>
    ''' Current balance per card with its last update time; no date range applies. Each data row is
    ''' one line here, with no folding.
    ''' </summary>
    Friend Function CreatePrepaidCurrentInfoReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                        ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal memberGroupID As Integer, ByVal searchPrepaidCardNo As String, _
                         ByVal displayCurrentAmountFrom As Decimal, ByVal displayCurrentAmountTo As Decimal, ByVal includeZeroAmount As Boolean, ByVal orderBy As Integer, _
                        ByVal displayOnlyRow As Integer, ByVal LangPath As String, ByVal reportID As Integer) As String

        ' The current-info table is built in memory and returned at the end.
        Dim htmlResult As New StringBuilder
        Fm.FormatParam(FormatObject, LangID, objCnn)
        ' className is reused as scratch text for every cell.
        Dim className As String
        Dim count As Integer
        ' Holds the update time only while it is being formatted.
        Dim thisDate As Date
        Dim LangDataTable, cardDataTable As DataTable

        ' No dates are passed; the group, card filter, amount range and zero-amount flag are all
        ' applied by this call.
        cardDataTable = ReportSQL.Prepaid_CurrentInfo_GetReportData(dbUtil, objCnn, memberGroupID, searchPrepaidCardNo, _
                displayCurrentAmountFrom, displayCurrentAmountTo, includeZeroAmount, orderBy)

        ' Reuses the summary report's language table, so its header texts share entries 4, 5, 6,
        ' 17 and 18, with entry 20 for Last Update.
        LangDataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(PREPAID_SUMMARYHISTORY_LANGID, 1, -1, LangPath)
        Dim lang As String = "lang" & LangID
        ' Starts with the header class and is switched to the text class only when rows exist.
        Dim CellWidth As String = "smallTdHeader"
        ' The table opening matches the other reports.
        htmlResult.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")

        'Create header for table
        htmlResult.Append("<tr>")
        ' The "#" title is literal, as in the summary report.
        className = "#"
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        ' There are seven fixed columns: index, card, group, code, name, balance and last update.
        className = BackOfficeReport.GetLanguageText(LangDataTable, 6, lang, "Prepaid Card No.")
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        className = BackOfficeReport.GetLanguageText(LangDataTable, 4, lang, "Member Group")
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        className = BackOfficeReport.GetLanguageText(LangDataTable, 5, lang, "MemberCode")
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        className = BackOfficeReport.GetLanguageText(LangDataTable, 17, lang, "Member Name")
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        className = BackOfficeReport.GetLanguageText(LangDataTable, 18, lang, "Current Amount")
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        className = BackOfficeReport.GetLanguageText(LangDataTable, 20, lang, "Last Update")
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & className & "</th>")
        ' The header is closed before any data, so an empty result gives a titled empty table.
        htmlResult.Append("</tr>")

        ' With no rows, the loop is skipped and the label below is reached directly.
        If cardDataTable.Rows.Count > 0 Then
            ' Rows and cells use the text class from here on.
            CellWidth = "smallText"
            ' Counts lines for the index column and the row limit. Here it always equals the rows
            ' drawn so far, because no row is skipped.
            Dim totalRowDisplay As Integer = 0

            ' Each row becomes one line, in the order the data call returned them.
            For count = 0 To cardDataTable.Rows.Count() - 1
                ' Incremented before drawing, so numbering starts at 1.
                totalRowDisplay += 1
                ' Each line has a white background.
                htmlResult.Append("<tr bgColor= ""white"" >")
                'index row
                className = CType(totalRowDisplay, String) & "."
                ' The index cell shows the line number followed by a dot.
                htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & className & "</td>")

                ' ByCardProductLevel: card no
                className = WebUtility.HtmlEncode(CType(cardDataTable.Rows(count)("CardNo"), String))
                ' Opens the same member info page as the summary report, keyed by this row's
                ' CardID and CardProductLevelID.
                className = "<a class=""" & CellWidth & """ href=""JavaScript: " & _
                                        "newWindow = window.open( '../ReportPrepaid/PrepaidMemberInfo.aspx?" & _
                                        "CardID=" & cardDataTable.Rows(count)("CardID") & _
                                        "&CardProductLevelID=" & cardDataTable.Rows(count)("CardProductLevelID") & _
                                        "', '', 'width=800,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0," & _
                                        "scrollBars=1,resizable=1' ); newWindow.focus()"">" & className & "</a>"
                ' CardNo is converted without a DBNull guard, so every row needs a card number.
                htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & className & "</td>")
                'member group name
                If IsDBNull(cardDataTable.Rows(count)("MemberGroupName")) Then cardDataTable.Rows(count)("MemberGroupName") = ""
                ' A null group name was replaced with "" just above.
                className = WebUtility.HtmlEncode(CType(cardDataTable.Rows(count)("MemberGroupName"), String))
                htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & className & "</td>")
                'Member Code
                If IsDBNull(cardDataTable.Rows(count)("MemberCode")) Then cardDataTable.Rows(count)("MemberCode") = ""
                ' The member code is encoded before output.
                className = WebUtility.HtmlEncode(CType(cardDataTable.Rows(count)("MemberCode"), String))
                htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & className & "</td>")
                'Member Name
                If IsDBNull(cardDataTable.Rows(count)("MemberFirstName")) Then cardDataTable.Rows(count)("MemberFirstName") = ""
                If IsDBNull(cardDataTable.Rows(count)("MemberLastName")) Then cardDataTable.Rows(count)("MemberLastName") = ""
                ' The name parts are joined with two spaces; Trim on the next line removes the
                ' padding left by an empty part.
                className = cardDataTable.Rows(count)("MemberFirstName") & "  " & cardDataTable.Rows(count)("MemberLastName")
                ' The name is trimmed and then encoded as it is appended.
                htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & WebUtility.HtmlEncode(Trim(className)) & "</td>")

                ' Current Amount
                className = Format(cardDataTable.Rows(count)("CurrentAmountMoney"), FormatObject.CurrencyFormat)
                ' The balance is right-aligned and formatted with the report's currency pattern.
                htmlResult.Append("<td align=""right"" class=""" & CellWidth & """ >" & className & "</td>")
                'Last Update

                If IsDBNull(cardDataTable.Rows(count)("UpdateDate")) Then
                    ' A card with no recorded update time shows an empty Last Update cell.
                    className = ""
                Else
                    ' Only non-null values reach this conversion.
                    thisDate = CType(cardDataTable.Rows(count)("UpdateDate"), Date)
                    ' Uses the format's own short date-time pattern, not the language's culture.
                    className = Format(thisDate, FormatObject.ShortDateTime)
                End If
                ' The update time is centred, the only centred data cell in this report.
                htmlResult.Append("<td align=""center"" class=""" & CellWidth & """ >" & className & "</td>")

                ' Each line has the same 7 cells as the header.
                htmlResult.Append("</tr>")

                ' Same limit as the summary report: 0 shows all rows, otherwise the loop stops
                ' after that many lines and jumps to close the table.
                If displayOnlyRow <> 0 And displayOnlyRow <= totalRowDisplay Then GoTo ExitForLoop 'just display Only a RowNumber

            Next
        End If
' Reached when the loop ends, when the row limit is met, or when there are no rows, so the table
' is always closed.
ExitForLoop:

        ' Closes the current-info table in every case.
        htmlResult.Append("</table>")

        ' Returns the whole table as one string.
        Return htmlResult.ToString

    End Function

    ''' <summary>
    ''' Lists one card's history between startDate and endDate, with the balance after each row. The
    ''' balance is rebuilt backwards from the card's current amount, so the history rows must come
    ''' newest first or every balance shown is wrong.
    ''' </summary>
    Friend Function CreatePrepaidHistoryInfoReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                        ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal cardID As Integer, ByVal cardProductLevelID As Integer, _
                         ByVal startDate As Date, ByVal endDate As Date, ByVal langPath As String) As String

        ' Set anew for each history row and decides whether that row is drawn.
        Dim bHistoryWithinDate As Boolean
        ' The running balance, which starts at the card's current amount and is reduced by each
        ' row's amount.
        Dim totalAmount As Decimal
        Dim htmlResult As New StringBuilder
        ' Scratch text reused for the header titles and then for every cell.
        Dim dateString As String
        Dim thisDate As Date
        Dim PrepaidInfoTable As DataTable
        Dim PrepaidHistoryTable As DataTable
        Dim i As Integer
        ' The date used both for the range test and for the stop condition at the end of each
        ' pass.
        Dim keyDateForCheck As DateTime

        ' This call comes first, so FormatObject is ready before any amount or date is formatted
        ' below.
        Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Only Rows(0) and its CurrentAmountMoney are read from this table.
        PrepaidInfoTable = ReportSQL.Prepaid_GetPrepaidInfo(dbUtil, objCnn, cardID, cardProductLevelID, LangID)
        ' The whole history of the card is fetched with no dates; the date range is applied row by
        ' row in the loop.
        PrepaidHistoryTable = ReportSQL.Prepaid_GetPrepaidHistory(dbUtil, objCnn, cardID, cardProductLevelID)
        ' Starts with the header class and switches to the text class only if there is history.
        Dim CellWidth As String = "smallTdHeader"
        ' The table opening matches the other reports.
        htmlResult.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
        htmlResult.Append("<tr>")
        ' All eight titles are fixed English strings here; none is looked up in a language table.
        dateString = "Receipt No"
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & dateString & "</th>")
        dateString = "Shop Name"
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & dateString & "</th>")
        dateString = "Insert Date"
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & dateString & "</th>")
        dateString = "Type"
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & dateString & "</th>")
        dateString = "Amount"
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & dateString & "</th>")
        dateString = "Total Prepaid Amount"
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & dateString & "</th>")
        dateString = "Staff Name"
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & dateString & "</th>")
        dateString = "Note"
        htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ bgcolor=""" & AdminBGColor & """ >" & dateString & "</th>")
        ' The header is closed; with no history, only this row is written.
        htmlResult.Append("</tr>")

        ' The info row is read only when history exists, so a card with no history never touches
        ' PrepaidInfoTable.
        If PrepaidHistoryTable.Rows.Count > 0 Then
            ' Data rows use the text class from here on.
            CellWidth = "smallText"
            ' Start from the card's current balance; the newest row shows it unchanged.
            ' PrepaidInfoTable must hold a row whenever the card has history, or Rows(0) throws
            ' here.
            totalAmount = CType(PrepaidInfoTable.Rows(0)("CurrentAmountMoney"), Decimal)

            ' Worked trace: current 50.00, with rows newest first of -20.00 and +70.00. The first
            ' row shows 50.00, the balance becomes 70.00, the second row shows 70.00, and the
            ' balance then becomes 0.00.
            For i = 0 To PrepaidHistoryTable.Rows.Count() - 1

                ' The HQ insert time decides whether a row is in range when it is set; rows
                ' without it fall back to their prepaid date.
                If IsDBNull(PrepaidHistoryTable.Rows(i)("InsertAtHQDateTime")) Then
                    ' PrepaidDate must be set on any row without an HQ insert time, or the
                    ' conversion fails.
                    keyDateForCheck = CType(PrepaidHistoryTable.Rows(i)("PrepaidDate"), Date)  'Use Prepaid Date as Key Date for check
                Else
                    ' The HQ insert time, when present, decides both the range test and the stop
                    ' test for this row.
                    keyDateForCheck = CType(PrepaidHistoryTable.Rows(i)("InsertAtHQDateTime"), Date)  'Use Insert At HQ Date as Key Date for check
                End If

                ' Compared by calendar day, since the time of the key is dropped. A row on
                ' endDate's day passes when endDate carries no time.
                If (startDate <= keyDateForCheck.Date) And (keyDateForCheck.Date <= endDate) Then
                    ' If startDate carries a time of day, rows from that same day fail this test,
                    ' since the key's date is taken at midnight.
                    bHistoryWithinDate = True
                Else
                    ' Out-of-range rows are not drawn but are still subtracted below.
                    bHistoryWithinDate = False
                End If

                ' Only rows inside the range produce markup.
                If bHistoryWithinDate Then
                    ' Each history line has a white background.
                    htmlResult.Append("<tr bgColor= ""white"" >")

                    'Receipt no
                    If IsDBNull(PrepaidHistoryTable.Rows(i)("ReceiptNumber")) Then PrepaidHistoryTable.Rows(i)("ReceiptNumber") = ""
                    ' The receipt number is encoded first; the matching cases below then wrap it
                    ' in a link.
                    dateString = WebUtility.HtmlEncode(CType(PrepaidHistoryTable.Rows(i)("ReceiptNumber"), String))
                    ' Only these types link to the bill page; UpdatePointLastAmount and any other
                    ' type show the receipt number as plain text.
                    Select Case PrepaidHistoryTable.Rows(i)("PrepaidType")
                        ' These five types link to the bill page. The shop part of the link comes
                        ' from InsertProductLevelID.
                        Case PrepaidType.Transaction, PrepaidType.Refund, PrepaidType.Topup, PrepaidType.TopupRealSales, PrepaidType.ConvertFromPoint
                            ' Opens the bill page in a 750 by 600 window, keyed by ComputerID,
                            ' shop and TransactionID from this row.
                            dateString = "<a class=""" & CellWidth & """ href=""JavaScript: " & _
                                    "newWindow = window.open( '../Reports/BillDetails.aspx?" & _
                                            "ComputerID=" & PrepaidHistoryTable.Rows(i)("ComputerID") & _
                                            "&ShopID=" & PrepaidHistoryTable.Rows(i)("InsertProductLevelID") & _
                                            "&TransactionID=" & PrepaidHistoryTable.Rows(i)("TransactionID") & _
                                    "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & dateString & "</a>"
                        ' This case, and any type not listed, leaves dateString as the plain
                        ' encoded receipt number.
                        Case PrepaidType.UpdatePointLastAmount
                    End Select
                    ' The receipt cell is written whether or not it is a link.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")


                    'Shop Name
                    If IsDBNull(PrepaidHistoryTable.Rows(i)("ProductLevelCode")) Then PrepaidHistoryTable.Rows(i)("ProductLevelCode") = ""
                    ' Both parts are set to "" before joining, so the " - " separator always
                    ' appears.
                    If IsDBNull(PrepaidHistoryTable.Rows(i)("ProductLevelName")) Then PrepaidHistoryTable.Rows(i)("ProductLevelName") = ""
                    ' Shop shown as code and name; a missing part leaves the " - " separator in
                    ' place.
                    dateString = PrepaidHistoryTable.Rows(i)("ProductLevelCode") & " - " & PrepaidHistoryTable.Rows(i)("ProductLevelName")
                    ' Code and name are encoded together after joining.
                    dateString = WebUtility.HtmlEncode(dateString)
                    ' The shop cell is the second column.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    'Insert Date
                    If IsDBNull(PrepaidHistoryTable.Rows(i)("InsertAtHQDateTime")) Then
                        ' Rows without an HQ insert time show no insert date, even though their
                        ' prepaid date still decided the range.
                        dateString = ""
                    Else
                        ' Only non-null values reach this conversion.
                        thisDate = CType(PrepaidHistoryTable.Rows(i)("InsertAtHQDateTime"), Date)
                        ' The short date-time pattern comes from FormatObject, as in the
                        ' current-info report.
                        dateString = Format(thisDate, FormatObject.ShortDateTime)
                    End If
                    ' The insert date is the third column.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    ' Type
                    If IsDBNull(PrepaidHistoryTable.Rows(i)("PrepaidTypeDescription")) Then PrepaidHistoryTable.Rows(i)("PrepaidTypeDescription") = ""
                    ' The type description is encoded before output.
                    dateString = WebUtility.HtmlEncode(CStr(PrepaidHistoryTable.Rows(i)("PrepaidTypeDescription")))
                    ' The Type, Amount, balance and staff cells are written as th elements with
                    ' the text class, while the receipt, shop, date and note cells use td.
                    htmlResult.Append("<th align=""center"" class=""" & CellWidth & """ >" & dateString & "</th>")
                    '  Amount
                    dateString = Format(PrepaidHistoryTable.Rows(i)("Amount"), FormatObject.CurrencyFormat)
                    ' The row's own amount is shown with the currency pattern, including its sign.
                    htmlResult.Append("<th align=""right"" class=""" & CellWidth & """ >" & dateString & "</th>")
                    '  Total Amount
                    dateString = Format(totalAmount, FormatObject.CurrencyFormat)
                    ' Shows the balance before this row is subtracted, which is the balance after
                    ' this row took effect.
                    htmlResult.Append("<th align=""right"" class=""" & CellWidth & """ >" & dateString & "</th>")

                    'Staff Name
                    If IsDBNull(PrepaidHistoryTable.Rows(i)("StaffFirstName")) Then PrepaidHistoryTable.Rows(i)("StaffFirstName") = ""
                    ' Both staff name parts are set to "" before joining.
                    If IsDBNull(PrepaidHistoryTable.Rows(i)("StaffLastName")) Then PrepaidHistoryTable.Rows(i)("StaffLastName") = ""
                    ' Staff names joined with three spaces and not trimmed.
                    dateString = PrepaidHistoryTable.Rows(i)("StaffFirstName") & "   " & PrepaidHistoryTable.Rows(i)("StaffLastName")
                    ' The staff name is encoded after joining, so the three spaces remain plain
                    ' text.
                    dateString = WebUtility.HtmlEncode(dateString)
                    ' The staff cell is left-aligned, unlike the centred or right-aligned th cells
                    ' before it.
                    htmlResult.Append("<th align=""left"" class=""" & CellWidth & """ >" & dateString & "</th>")

                    'Note
                    If IsDBNull(PrepaidHistoryTable.Rows(i)("PrepaidComment")) Then PrepaidHistoryTable.Rows(i)("PrepaidComment") = ""
                    ' The comment is free text, so it is encoded.
                    dateString = WebUtility.HtmlEncode(CStr(PrepaidHistoryTable.Rows(i)("PrepaidComment")))
                    ' The note is the eighth and last column, matching the header.
                    htmlResult.Append("<td align=""left"" class=""" & CellWidth & """ >" & dateString & "</td>")

                    ' Each drawn history row has the same 8 cells as the header.
                    htmlResult.Append("</tr>")
                End If

                ' Step back to the balance before this row. Example: current 100.00, newest row
                ' +30.00 shows 100.00, and the next older row then shows 70.00. This runs for rows
                ' outside the date range too, so older rows that are shown still get the right
                ' balance.
                totalAmount = CType(totalAmount - PrepaidHistoryTable.Rows(i)("Amount"), Decimal)
                ' Stop at the first row older than startDate; with newest-first order every later
                ' row is older still. Its amount has already been subtracted above, which no
                ' longer matters once the loop ends.
                If keyDateForCheck.Date < startDate Then Exit For  'if keyDate < startDate =>end condition
            Next
        End If

        ' The table is closed even when no history row fell inside the range.
        htmlResult.Append("</table>")

        ' Returns the history table as one string.
        Return htmlResult.ToString
    End Function
End Module
