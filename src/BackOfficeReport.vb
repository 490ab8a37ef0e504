Imports pRoMiSeUtil.pRoMiSeUtil
Imports BackOfficeClass
Imports BackOfficeClass.Configuration
Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL
Imports System.Text
Imports System.IO
Imports POSMySQL.POSConvert
Imports POSMySQL.POSCalTransTime
Imports pRoMiSeProgramProperty.pRoMiSeProgramProperty
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports POSBackOfficeReportFromFront
Imports POSBackOfficeReportFromFront.POSBackOfficeReportFromFront
Imports PreGenDataSQL.PreGenDataSQL
Imports MySql.Data.MySqlClient
Imports ReportModule
Imports ReportModule.ReportUtilModule


''' <summary>
''' Entry points for the back-office reports. The cash in/out report is queried and rendered to HTML
''' in this class. The other public methods pass their arguments, together with the objDB helper, to
''' report modules and return the resulting HTML or DataTable unchanged. The shared methods at the
''' top need no instance and take their own database helper.
''' </summary>
Public Class BackOfficeReport

    ''' <summary>
    ''' Database helper created with each instance. Every instance method passes it to the queries
    ''' and report modules along with the caller's open MySqlConnection, so callers supply only the
    ''' connection.
    ''' </summary>
    Private objDB As New CDBUtil()

#Region "Get Language Text"

    ''' <summary>
    ''' Loads the texts for one page and text type from a language file in the Resources folder
    ''' under backOfficePath. An empty langFileName falls back to "Language09.xml". A missing file
    ''' yields a new DataTable with no rows or columns instead of an exception, so the result can
    ''' always go straight to GetLanguageText.
    ''' </summary>
    Public Shared Function GetLanguageDataTable(ByVal backOfficePath As String, ByVal langFileName As String, ByVal pageID As String, ByVal textType As Integer) As DataTable
        If langFileName = "" Then
            langFileName = "Language09.xml"
        End If
        ' The path is built by plain concatenation rather than Path.Combine, so backOfficePath is
        ' used exactly as given, followed by \Resources\ and the file name.
        Dim strLangFilePath As String = backOfficePath & "\Resources\" & langFileName

        ' File.Exists also returns False for a path it cannot check, such as an invalid or
        ' inaccessible one, so those cases end in the empty table too.
        If Not File.Exists(strLangFilePath) Then
            Return New DataTable
        End If

        ' The third argument is fixed at -1, the same value the cash in/out renderers below pass
        ' when they load report texts from LangPath.
        Return pRoMiSeLanguage.LangInfo(pageID, textType, -1, strLangFilePath)
    End Function

    ''' <summary>
    ''' Shared wrapper, so the renderers in this class and outside callers use one lookup. textID
    ''' selects the entry and langColumnName is a column name such as "lang" &amp; LangID.
    ''' defaultText travels with the call as the fallback text, for example "Summary" for entry 97.
    ''' </summary>
    Public Shared Function GetLanguageText(ByVal dtReportLang As DataTable, ByVal textID As Integer, ByVal langColumnName As String, ByVal defaultText As String) As String
        Return ReportUtilModule.RetreiveLanguageText(dtReportLang, textID, langColumnName, defaultText)
    End Function

#End Region

#Region "CreditCardReport_GetDisplayAdditionalColumn"

    ''' <summary>
    ''' Shared pass-through that asks ReportUtilModule which optional credit card report columns to
    ''' display. It reads the setting through the caller's own objDb and connection, not this
    ''' class's objDB field.
    ''' </summary>
    Public Shared Function CreditCardReport_GetDisplayAdditionalColumn(ByVal objDb As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As ReportModule.Report_CreditCard_DisplayAdditionalColumn
        Return ReportUtilModule.GetCreditCardDisplayColumnFromStringValue(objDb, objCnn)
    End Function

#End Region

#Region "Function Create Cash In/Out Report"
    ''' <summary>
    ''' Builds the cash in/out report as HTML. viewCashInOutType and shopID are first turned into
    ''' extra WHERE conditions. Then one query is chosen: three transaction-based shapes when
    ''' ReportByBill is True, a per-product grouping otherwise. The result goes to
    ''' GenCashInOutReportByTransaction or GenCashInOutReportByCashOutProduct. StartDate and EndDate
    ''' are concatenated straight into the SQL, so they must already be SQL date expressions. The
    ''' range is half-open: rows on StartDate are kept and rows on EndDate are excluded. A failure
    ''' is logged with its step and rethrown.
    ''' </summary>
    Public Function CashInOutReport(ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal viewCashInOutType As Integer, ByVal viewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal shopID As Integer, ByVal cashOutTransactionID As Integer, ByVal cashOutComputerID As Integer, ByVal ExpandReceipt As Boolean, ByVal LangPath As String, ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As String
        Dim strSQL, strTransactionStatusSQL, errStep As String
        Dim dtReport As DataTable
        Dim cat As Configuration.CCategory
        Dim dtProductLevel As DataTable
        Dim loopRole As Integer
        Dim strProductLevelIDList As String
        Dim strSelectCashOutAmount As String
        Dim strGroupOfShopID As String = ""

        ' Despite its name, strGroupOfShopID collects every extra filter. CashIn keeps rows with
        ' CashMovement -1 and CashOut keeps rows with CashMovement 1. Any other type adds only a
        ' space, so both directions appear in the report.
        Select Case viewCashInOutType
            Case ViewCashInOutTypeValue.CashIn
                strGroupOfShopID &= " AND ot.CashMovement = -1 "
            Case ViewCashInOutTypeValue.CashOut
                strGroupOfShopID &= " AND ot.CashMovement = 1 "
            Case Else
                strGroupOfShopID &= " "
        End Select

        ' A non-zero shopID limits the report to that one shop. Zero means every shop the staff
        ' role can access, resolved below into an IN list.
        If shopID <> 0 Then
            strGroupOfShopID &= " AND ot.ShopID = " & shopID & " "
        Else
            cat = New Configuration.CCategory
            ' Only the ProductLevelID column of the rows returned for -999 and StaffRoleID is used
            ' below, and those IDs are matched against ot.ShopID.
            dtProductLevel = cat.GetProductLevelAccess(-999, StaffRoleID, objCnn)

            strProductLevelIDList = ""

            For loopRole = 0 To dtProductLevel.Rows.Count - 1
                ' Each ID is followed by ", ", so IDs 3 and 7 build the text "3, 7, ".
                strProductLevelIDList &= dtProductLevel.Rows(loopRole)("ProductLevelID") & ", "
            Next

            ' With no accessible shop the list becomes "-1", which keeps the IN clause valid SQL
            ' instead of an empty "IN ()". Otherwise Mid drops the trailing two characters,
            ' turning "3, 7, " into "3, 7".
            If strProductLevelIDList = "" Then
                strProductLevelIDList = "-1"
            Else
                strProductLevelIDList = Mid(strProductLevelIDList, 1, Len(strProductLevelIDList) - 2)
            End If

            strGroupOfShopID &= " AND ot.ShopID IN (" & strProductLevelIDList & ") "
        End If

        ' errStep is written into the logged error text. Both branches set it to the same stage
        ' before building and running their query.
        errStep = ""

        Try
            ' True selects the transaction-based queries and GenCashInOutReportByTransaction.
            ' False selects the per-product grouping and GenCashInOutReportByCashOutProduct.
            If ReportByBill = True Then
                errStep = "Get Data From DB"

                ' ByAll, ByMonth, ByYear and ByDate share one query that returns a row per detail
                ' line. ByMonthSummary groups by calendar month, and every other value falls to
                ' the per-day grouping. The renderer chooses its layout from the same viewOption,
                ' so the two selections must stay consistent.
                Select Case viewOption
                    Case ViewCashInOutByType.ByAll, ViewCashInOutByType.ByMonth, ViewCashInOutByType.ByYear, ViewCashInOutByType.ByDate

                        ' CashOutAmount is selected only when that column exists in
                        ' CashOutOrderDetail, so the report runs on databases with or without it.
                        ' The renderers test dtCashInOut.Columns.Contains("CashOutAmount") to
                        ' decide whether to add the quantity column, so this probe and those tests
                        ' must stay in step.
                        strSelectCashOutAmount = ""
                        If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(objDB, objCnn, "CashOutOrderDetail", "CashOutAmount") = True Then
                            strSelectCashOutAmount = ", od.CashOutAmount "
                        End If

                        ' Detail listings accept Valid, Void and Refund transactions, so cancelled
                        ' bills are still listed. The renderer marks them and leaves them out of
                        ' its totals. The two summary queries below accept Valid only.
                        strTransactionStatusSQL = ""
                        strTransactionStatusSQL &= " AND ot.TransactionStatusID IN ("
                        strTransactionStatusSQL &= ReportTransactionStatus.Valid & ", "
                        strTransactionStatusSQL &= ReportTransactionStatus.Void & ", "
                        strTransactionStatusSQL &= ReportTransactionStatus.Refund & ") "

                        ' Returns one row per detail line. The INNER JOIN to ProductLevel supplies
                        ' the shop code and name. The detail join matches on both TransactionID
                        ' and ComputerID, the same pair the renderer uses to recognise a new bill.
                        ' DocumentType and Staffs are LEFT joins, so a missing header or staff
                        ' gives NULL columns that the renderer blanks out. The ORDER BY keeps each
                        ' shop's rows together, sorted by date and receipt, which the renderer's
                        ' break logic depends on.
                        strSQL = "Select dt.DocumentTypeHeader, ot.*, pl.ProductLevelCode, pl.ProductLevelName, " _
                        & "od.OrderDetailID, od.ProductCode, od.ProductName,  od.CashOutPrice, od.CashOutType, " _
                        & "s.StaffCode, s.StaffFirstName, s.StaffLastName " & strSelectCashOutAmount _
                        & "From CashOutOrderTransaction ot " _
                        & "INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " _
                        & " INNER JOIN CashOutOrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " _
                        & " LEFT OUTER JOIN DocumentType dt ON ot.DocType = dt.DocumentTypeID AND dt.ComputerID = 0 AND dt.ShopID = ot.ShopID AND dt.LangID = 1 " _
                        & " LEFT OUTER JOIN Staffs s ON s.StaffID = ot.CashOutStaffID Where ot.CashOutDate >= " & StartDate _
                        & " AND ot.CashOutDate < " & EndDate & strGroupOfShopID & strTransactionStatusSQL _
                        & " Order By pl.ProductLevelCode, pl.ProductLevelName, ot.CashOutDate, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, od.OrderDetailID "

                    Case ViewCashInOutByType.ByMonthSummary
                        ' Month and day summaries count only valid transactions, so voided and
                        ' refunded bills never reach these totals.
                        strTransactionStatusSQL = " AND ot.TransactionStatusID = " & ReportTransactionStatus.Valid & " "

                        ' Valid transactions are summed per shop, calendar month, year and
                        ' CashMovement, so a month yields up to two rows, one per direction. The
                        ' ORDER BY keeps each shop's months together and in order, which the
                        ' renderer needs to detect month and shop changes.
                        strSQL = "Select ot.ShopID, pl.ProductLevelCode, pl.ProductLevelName, " _
                        & "Month(ot.CashOutDate) as CashOutMonth, Year(ot.CashOutDate) as CashOutYear, " _
                        & " ot.CashMovement, Sum(ot.TotalCashOutPrice) as TotalCashOutPrice From CashOutOrderTransaction ot " _
                        & "INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID Where ot.CashOutDate >= " & StartDate _
                        & " AND ot.CashOutDate < " & EndDate & strGroupOfShopID & strTransactionStatusSQL _
                        & " Group By ot.ShopID, pl.ProductLevelCode, pl.ProductLevelName, Month(ot.CashOutDate), Year(ot.CashOutDate), ot.CashMovement " _
                        & " Order By pl.ProductLevelCode, pl.ProductLevelName, CashOutYear, CashOutMonth "

                    Case Else

                        strTransactionStatusSQL = " AND ot.TransactionStatusID = " & ReportTransactionStatus.Valid & " "

                        ' Like the month summary, but grouped by the CashOutDate value itself,
                        ' giving up to two rows per shop and day. CashOutMonth and CashOutYear are
                        ' still selected because the renderer compares them when it looks for
                        ' breaks.
                        strSQL = "Select ot.ShopID, pl.ProductLevelCode, pl.ProductLevelName, ot.CashOutDate, ot.CashMovement, " _
                        & "Month(ot.CashOutDate) as CashOutMonth, Year(ot.CashOutDate) as CashOutYear, " _
                        & "Sum(ot.TotalCashOutPrice) as TotalCashOutPrice From CashOutOrderTransaction ot " _
                        & "INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID Where ot.CashOutDate >= " & StartDate _
                        & " AND ot.CashOutDate < " & EndDate & strGroupOfShopID & strTransactionStatusSQL _
                        & " Group By ot.ShopID, pl.ProductLevelCode, pl.ProductLevelName, ot.CashOutDate, ot.CashMovement " _
                        & " Order By pl.ProductLevelCode, pl.ProductLevelName, ot.CashOutDate "

                End Select

                ' objDB.List runs the chosen query on the caller's connection. The renderer
                ' receives the whole result table.
                dtReport = objDB.List(strSQL, objCnn)

                ' shopID is passed on because the renderer prints shop headers, shop names in
                ' subtotal labels and an overall total only when it is 0.
                Return GenCashInOutReportByTransaction(GrayBGColor, AdminBGColor, viewCashInOutType, viewOption, shopID, dtReport, LangID, LangPath, objCnn)

            Else

                errStep = "Get Data From DB"

                ' The per-product query sums CashOutAmount instead of listing it per line, again
                ' only when the column exists.
                strSelectCashOutAmount = ""
                If POSDBSQLFront.POSUtilSQL.IsFieldNameExist(objDB, objCnn, "CashOutOrderDetail", "CashOutAmount") = True Then
                    strSelectCashOutAmount = ", Sum(CashOutAmount) as CashOutAmount "
                End If

                ' Only valid transactions count toward the product totals.
                strTransactionStatusSQL = " AND ot.TransactionStatusID = " & ReportTransactionStatus.Valid & " "

                ' Groups detail lines by product code and name, CashMovement and department.
                ' CashOutProducts and CashOutProductDept are LEFT joins, so a product with no
                ' department still appears, with NULL department columns. Because CashMovement is
                ' sorted first, one department can show up as two separate groups, one for each
                ' direction.
                strSQL = "Select pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, " _
                & "od.ProductCode, od.ProductName, ot.CashMovement,  Sum(od.CashOutPrice) as CashOutPrice " & strSelectCashOutAmount _
                & "From CashOutOrderTransaction ot " _
                & "INNER JOIN CashOutOrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " _
                & " LEFT OUTER JOIN CashOutProducts p ON od.ProductID = p.ProductID " _
                & " LEFT OUTER JOIN CashOutProductDept pd ON p.ProductDeptID = pd.ProductDeptID " _
                & "Where ot.CashOutDate >= " & StartDate _
                & " AND ot.CashOutDate < " & EndDate & strGroupOfShopID & strTransactionStatusSQL _
                & " Group By od.ProductCode, od.ProductName, ot.CashMovement, pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName " _
                & " Order By CashMovement, ProductDeptCode, ProductDeptName, ProductCode, ProductName "

                dtReport = objDB.List(strSQL, objCnn)

                ' The product renderer breaks groups on ProductDeptID, so it relies on the ORDER
                ' BY above to keep each department's rows adjacent within a CashMovement value.
                Return GenCashInOutReportByCashOutProduct(GrayBGColor, AdminBGColor, viewCashInOutType, viewOption, dtReport, LangID, LangPath, objCnn)

            End If
        Catch ex As Exception

            ' The full exception text and the step are stored through InsertErrorDetail, then the
            ' exception is rethrown so the caller still sees the failure. strSQL is reused for the
            ' message because the query text is no longer needed at this point.
            strSQL = "Cash In/Out Report Error At Step : " & errStep & " : " & ex.ToString()
            InsertErrorDetail(objDB, objCnn, strSQL)

            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Turns the transaction data into HTML table rows ending with a closing &lt;/table&gt; tag.
    ''' This method does not write the opening table tag or column headings. viewOption chooses one
    ''' of two layouts. Outside the range ByAll to ByDate, each month or day gets one subtotal row,
    ''' followed by shop and overall totals. Otherwise each detail line is printed, with shop
    ''' subtotals. Both layouts walk the rows once and make one extra pass after the last row to
    ''' flush the final group.
    ''' </summary>
    Private Function GenCashInOutReportByTransaction(ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal viewCashInOutType As Integer, ByVal viewOption As Integer, ByVal shopID As Integer, ByVal dtCashInOut As DataTable, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySqlConnection) As String
        Dim strReport As New StringBuilder
        Dim y As Integer
        Dim dtmSameDateTime As Date
        Dim sameDate As String
        Dim savedShopID As Integer
        Dim totalInShowColspan As Integer
        Dim subTotalLine As Boolean
        Dim savedComputerID As Integer
        Dim TransactionID As Integer
        Dim subTotalGrandTotal, subTotalGrandInTotal, subTotalGrandOutTotal As Decimal
        Dim subTotalInTotal, subTotalOutTotal As Decimal
        Dim dateCashOut As Date

        Dim objCultureInfo As System.Globalization.CultureInfo

        Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Every currency, quantity and date string below is formatted with this culture, built
        ' from FormatObject.CultureString. The one exception is the month heading produced with
        ' Format.
        objCultureInfo = New Globalization.CultureInfo(FormatObject.CultureString)

        ' Shared report texts loaded from LangPath. Entry 97 gives the "Summary" label and entry
        ' 96 the "(Voided)" mark.
        Dim dtOtherLang As DataTable = pRoMiSeLanguage.LangInfo(PageID.ReportPage, TextType.PageText, -1, LangPath)

        ' Column name for GetLanguageText; LangID 2 gives "lang2".
        Dim langCode As String = "lang" & LangID

        Dim strShopName, strDateCashOut As String
        ' CSS class used for data cells. The detail layout switches it to smallRedText for
        ' transactions that are not valid.
        Dim secondColumnFontCss As String = "smallText"

        strReport = New StringBuilder

        Select Case viewOption
            ' The summary layout covers values below ByAll or above ByDate, which includes
            ' ByMonthSummary. This matches the queries in CashInOutReport that return grouped
            ' TotalCashOutPrice sums for those options.
            Case Is < ViewCashInOutByType.ByAll, Is > ViewCashInOutByType.ByDate
                Dim subMonthTotal As Decimal
                Dim subYearTotal As Decimal
                Dim subMonthTotalOut As Decimal
                Dim subYearTotalOut As Decimal
                Dim subMonthGrandInTotal As Decimal
                Dim subMonthGrandOutTotal As Decimal
                Dim savedCashOutMonth As Integer
                Dim savedCashOutYear As Integer
                Dim dtmSearchDateShow As Date
                Dim strSearchDateShow As String
                Dim subTotalShopLine As Boolean
                ' Any option other than the month summary sums each day.
                Dim isDaySummary As Boolean = (viewOption <> ViewCashInOutByType.ByMonthSummary)

                ' This layout has three columns: date label, out total and in total. The shop
                ' header spans all three.
                totalInShowColspan = 3
                savedCashOutMonth = 0
                savedCashOutYear = 0
                ' Starting at -1 makes the first row open a shop header when shopID is 0, provided
                ' no shop uses that ID.
                savedShopID = -1

                ' The loop runs one step past the last row (y = Rows.Count) to flush the final
                ' group. That step prints its totals and exits before any row is read at that
                ' index. With an empty table, y = 0 is also the final step. The y = 0 test comes
                ' first, so no subtotal row is printed, only the closing tag plus, for shopID 0,
                ' an overall row of zeros.
                For y = 0 To dtCashInOut.Rows.Count

                    ' Decides which totals to close before row y is added. A shop change or the
                    ' end closes both the date total and the shop total. A change of month or
                    ' year, or of date in day mode, closes only the date total. Row 0 closes
                    ' nothing, which also keeps DateTime from being built below from the zero
                    ' month and year start values.
                    If y = 0 Then
                        subTotalLine = False
                        subTotalShopLine = False
                    ElseIf y = dtCashInOut.Rows.Count Then
                        subTotalLine = True
                        subTotalShopLine = True
                    ElseIf savedShopID <> dtCashInOut.Rows(y)("ShopID") Then
                        subTotalLine = True
                        subTotalShopLine = True
                    ElseIf savedCashOutMonth <> dtCashInOut.Rows(y)("CashOutMonth") _
                      Or savedCashOutYear <> dtCashInOut.Rows(y)("CashOutYear") _
                      Or (isDaySummary AndAlso dateCashOut <> dtCashInOut.Rows(y)("CashOutDate")) Then
                        subTotalLine = True
                        subTotalShopLine = False
                    Else
                        subTotalLine = False
                        subTotalShopLine = False
                    End If

                    If subTotalLine = True Then
                        ' Builds the first of the saved month for a month heading. Format uses the
                        ' thread's current culture, not objCultureInfo. In day mode the heading is
                        ' replaced by the saved CashOutDate, formatted with FullDateFormat and the
                        ' report culture.
                        dtmSearchDateShow = New DateTime(savedCashOutYear, savedCashOutMonth, 1)

                        strSearchDateShow = Format(dtmSearchDateShow, "MMMM yyyy")
                        If isDaySummary Then strSearchDateShow = dateCashOut.ToString(FormatObject.FullDateFormat, objCultureInfo)
                        strDateCashOut = strSearchDateShow

                        strReport.Append("<tr bgColor=""white"">")
                        ' The out column holds rows whose CashMovement is not 1 and the in column
                        ' holds CashMovement 1 rows. Both are already signed, so an out total of
                        ' 250 prints as -250 in the currency format.
                        strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """>" & strDateCashOut & "</td>")
                        strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subMonthTotalOut.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")
                        strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subMonthTotal.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")
                        ' The date totals roll into the shop totals and are reset, so each
                        ' subtotal row covers only its own month or day.
                        subMonthGrandInTotal += subMonthTotal
                        subMonthGrandOutTotal += subMonthTotalOut
                        subMonthTotalOut = 0
                        subMonthTotal = 0
                    End If

                    ' Shop total row. When shopID is 0, its label is "Summary" plus the shop name
                    ' taken from row y - 1, because row y already belongs to the next shop or lies
                    ' past the end.
                    If subTotalShopLine = True Then

                        If shopID = 0 Then
                            strReport.Append("<tr>")
                            strSearchDateShow = GetLanguageText(dtOtherLang, 97, langCode, "Summary") & " " & dtCashInOut.Rows(y - 1)("ProductLevelName")
                            strReport.Append("<td align=""right""  class=""" & secondColumnFontCss & """>" & strSearchDateShow & "</td>")
                        Else
                            strReport.Append("<tr bgColor=""#ebebeb"">")
                            strReport.Append("<td align=""right""  class=""" & secondColumnFontCss & """>" & GetLanguageText(dtOtherLang, 97, langCode, "Summary") & "</td>")
                        End If

                        strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subMonthGrandOutTotal.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")
                        strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subMonthGrandInTotal.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")
                        strReport.Append("</tr>")

                        ' The shop totals roll into the overall totals and are reset. Despite
                        ' their names, subYearTotal and subYearTotalOut accumulate across every
                        ' shop and year for the closing overall row.
                        subYearTotalOut += subMonthGrandOutTotal
                        subYearTotal += subMonthGrandInTotal
                        subMonthGrandOutTotal = 0
                        subMonthGrandInTotal = 0
                    End If

                    ' The overall row is printed only for all-shop reports. For a single shop it
                    ' would repeat the shop total printed just above.
                    If y = dtCashInOut.Rows.Count Then
                        If shopID = 0 Then
                            strReport.Append("<tr bgColor=""#ebebeb"">")
                            strReport.Append("<td align=""right""  class=""" & secondColumnFontCss & """>" & GetLanguageText(dtOtherLang, 97, langCode, "Summary") & "</td>")
                            strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subYearTotalOut.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")
                            strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subYearTotal.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")
                            strReport.Append("</tr>")
                        End If
                        Exit For
                    ElseIf savedShopID <> dtCashInOut.Rows(y)("ShopID") And shopID = 0 Then

                        strShopName = dtCashInOut.Rows(y)("ProductLevelCode") & " : " & dtCashInOut.Rows(y)("ProductLevelName")

                        strReport.Append("<td align=""left""  colspan=""" & totalInShowColspan & """  bgColor=""" & AdminBGColor & """ class=""tdHeader"" >" & strShopName & "</td>")
                        strReport.Append("</tr>")
                    End If

                    ' CashMovement 1 rows add to the in total and all other rows to the out total.
                    ' The price is multiplied by CashMovement first, so a -1 row of 250 adds -250.
                    If dtCashInOut.Rows(y)("CashMovement") = 1 Then
                        subMonthTotal += (dtCashInOut.Rows(y)("CashMovement") * dtCashInOut.Rows(y)("TotalCashOutPrice"))
                    Else
                        subMonthTotalOut += (dtCashInOut.Rows(y)("CashMovement") * dtCashInOut.Rows(y)("TotalCashOutPrice"))
                    End If

                    ' Saves this row's keys for the break test on the next pass. dateCashOut is
                    ' tracked only in day mode.
                    savedCashOutMonth = dtCashInOut.Rows(y)("CashOutMonth")
                    savedCashOutYear = dtCashInOut.Rows(y)("CashOutYear")
                    If isDaySummary Then dateCashOut = dtCashInOut.Rows(y)("CashOutDate")
                    savedShopID = dtCashInOut.Rows(y)("ShopID")

                Next y

                strReport.Append("</table>")

            ' Detail layout. Each output row is one detail line: date, receipt, product, optional
            ' quantity, signed price, reference, note, staff name and time, so 8 or 9 cells
            ' depending on CashOutAmount. Bill totals are added once per bill; quantities are
            ' added per valid line.
            Case Else
                Dim strShopSummaryText As String

                subTotalGrandOutTotal = 0
                ' Nothing is the Date default, which lets the first line show its date. As above,
                ' a start ShopID of -1 makes the first row open a shop header.
                dateCashOut = Nothing
                savedShopID = -1

                For y = 0 To dtCashInOut.Rows.Count

                    ' Only a shop change or the end of the data closes a group here. This layout
                    ' has no per-date subtotals.
                    If y = 0 Then
                        subTotalLine = False
                    ElseIf y = dtCashInOut.Rows.Count Then
                        subTotalLine = True
                    ElseIf savedShopID <> dtCashInOut.Rows(y)("ShopID") Then
                        subTotalLine = True
                    Else
                        subTotalLine = False
                    End If

                    '***** Show Subtotal each shop ******
                    If subTotalLine = True Then
                        If shopID = 0 Then
                            strReport.Append("<tr>")

                            ' The label reads the shop name from the previous row, row y - 1,
                            ' which holds the shop being closed.
                            If dtCashInOut.Rows.Count <> 0 Then
                                strShopSummaryText = GetLanguageText(dtOtherLang, 97, langCode, "Summary") & " " & dtCashInOut.Rows(y - 1)("ProductLevelName")
                            Else
                                strShopSummaryText = ""
                            End If

                            ' The label spans the date, receipt and product columns, so the
                            ' subtotal cells line up under the quantity and price columns.
                            strReport.Append("<td align=""right""  colspan=""3"" class=""" & secondColumnFontCss & """>" & strShopSummaryText & "</td>")
                        Else
                            strReport.Append("<tr bgColor=""#ebebeb"">")
                            strReport.Append("<td align=""right""  colspan=""3"" class=""" & secondColumnFontCss & """>" & GetLanguageText(dtOtherLang, 97, langCode, "Summary") & "</td>")
                        End If

                        If dtCashInOut.Columns.Contains("CashOutAmount") = True Then
                            ' subTotalOutTotal is the summed CashOutAmount of valid lines, printed
                            ' in the quantity format. subTotalGrandTotal is the sum of signed bill
                            ' totals.
                            strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subTotalOutTotal.ToString(FormatObject.QtyFormat, objCultureInfo) & "</td>")
                        End If

                        strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subTotalGrandTotal.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")
                        ' Four empty cells cover the reference, note, staff and time columns, so
                        ' the subtotal row has as many cells as a detail row.
                        strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """></td>")
                        strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """></td>")
                        strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """></td>")
                        strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """></td>")
                        strReport.Append("</tr>")

                        ' The shop totals roll into the overall totals and are reset. dateCashOut
                        ' is cleared so the first line of the next group shows its date again.
                        subTotalGrandInTotal += subTotalGrandTotal
                        subTotalGrandOutTotal += subTotalOutTotal

                        subTotalGrandTotal = 0
                        subTotalOutTotal = 0
                        dateCashOut = Nothing


                    End If

                    ' The overall row is printed only when shopID is 0, laid out like a shop
                    ' subtotal row.
                    If y = dtCashInOut.Rows.Count Then '* Show Summary *'
                        If shopID = 0 Then
                            strReport.Append("<tr bgColor=""#ebebeb"">")
                            strReport.Append("<td align=""right""  colspan=""3"" class=""" & secondColumnFontCss & """>" & GetLanguageText(dtOtherLang, 97, langCode, "Summary") & "</td>")

                            If dtCashInOut.Columns.Contains("CashOutAmount") = True Then
                                strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subTotalGrandOutTotal.ToString(FormatObject.QtyFormat, objCultureInfo) & "</td>")
                            End If

                            strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subTotalGrandInTotal.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")
                            strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """></td>")
                            strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """></td>")
                            strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """></td>")
                            strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """></td>")
                            strReport.Append("</tr>")
                        End If

                        Exit For
                    ElseIf shopID = 0 AndAlso savedShopID <> dtCashInOut.Rows(y)("ShopID") Then

                        ' The header span equals the cells in a detail row: 3 + 6 = 9 with
                        ' quantity (date, receipt, product, then quantity, price, reference, note,
                        ' staff, time), or 3 + 5 = 8 without it.
                        If dtCashInOut.Columns.Contains("CashOutAmount") = True Then
                            totalInShowColspan = 3 + 6
                        Else
                            totalInShowColspan = 3 + 5
                        End If

                        strShopName = dtCashInOut.Rows(y)("ProductLevelCode") & " : " & dtCashInOut.Rows(y)("ProductLevelName")

                        strReport.Append("<tr><td colspan=""" & totalInShowColspan & """ class=""tdHeader"" bgColor=""" & AdminBGColor & """>" & strShopName & "</td></tr>")

                        ' Clearing the saved date makes the first line under the new shop print
                        ' its date.
                        dateCashOut = Nothing

                    End If

                    strReport.Append("<tr bgColor=""white"">")

                    '* Show Detail
                    strDateCashOut = ""

                    ' A bill is identified by TransactionID and ComputerID together; both saved
                    ' keys start at the Integer default 0. Only a bill's first line prints the
                    ' receipt header and adds TotalCashOutPrice times CashMovement to the shop
                    ' total. A three-line bill totalling 300 with CashMovement -1 therefore adds
                    ' -300 once, not three times. Later lines of the same bill leave the receipt
                    ' cell blank.
                    If TransactionID <> dtCashInOut.Rows(y)("TransactionID") _
                    Or savedComputerID <> dtCashInOut.Rows(y)("ComputerID") Then

                        ' DocumentType is a LEFT join, so the header can be NULL. It is replaced
                        ' in the DataTable with an empty string before it reaches
                        ' GetReceiptHeader.
                        If IsDBNull(dtCashInOut.Rows(y)("DocumentTypeHeader")) = True Then
                            dtCashInOut.Rows(y)("DocumentTypeHeader") = ""
                        End If

                        strDateCashOut = GetReceiptHeader(dtCashInOut.Rows(y)("DocumentTypeHeader"), _
                                                dtCashInOut.Rows(y)("ReceiptYear"), _
                                                dtCashInOut.Rows(y)("ReceiptMonth"), _
                                                dtCashInOut.Rows(y)("ReceiptID"))

                        ' Void and Refund bills get the "(Voided)" mark and add nothing to the
                        ' bill total. Their lines are still listed with their prices.
                        Select Case dtCashInOut.Rows(y)("TransactionStatusID")
                            Case ReportTransactionStatus.Valid
                                '* Show Report By BIll *'
                                subTotalGrandTotal += (dtCashInOut.Rows(y)("TotalCashOutPrice") * dtCashInOut.Rows(y)("CashMovement"))

                            Case Else
                                strDateCashOut &= " " & GetLanguageText(dtOtherLang, 96, langCode, "(Voided)")
                        End Select

                    Else
                        strDateCashOut = ""
                    End If

                    ' Lines of bills that are not valid are drawn in red. secondColumnFontCss
                    ' keeps its value, so a subtotal row printed right after a red line also uses
                    ' the red class.
                    Select Case dtCashInOut.Rows(y)("TransactionStatusID")
                        Case ReportTransactionStatus.Valid
                            secondColumnFontCss = "smallText"
                        Case Else
                            secondColumnFontCss = "smallRedText"
                    End Select

                    ' The date is printed only when it differs from the previous line's date, so
                    ' lines from the same day show it once.
                    If dateCashOut <> dtCashInOut.Rows(y)("CashOutDate") Then
                        dtmSameDateTime = dtCashInOut.Rows(y)("CashOutDate")
                        sameDate = dtmSameDateTime.ToString(FormatObject.FullDateFormat, objCultureInfo)
                    Else
                        sameDate = ""
                    End If

                    strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """>" & sameDate & "</td>")
                    strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """>" & strDateCashOut & "</td>")

                    ' NULL text columns are replaced with empty strings directly in the DataTable,
                    ' so the caller's table is modified in place.
                    If IsDBNull(dtCashInOut.Rows(y)("ProductName")) = True Then
                        dtCashInOut.Rows(y)("ProductName") = ""
                    End If

                    strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """>" & dtCashInOut.Rows(y)("ProductName") & "</td>")

                    If dtCashInOut.Columns.Contains("CashOutAmount") = True Then
                        ' CashOutAmount is copied into a Decimal so it can be formatted with
                        ' QtyFormat.
                        subTotalInTotal = dtCashInOut.Rows(y)("CashOutAmount")
                        strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subTotalInTotal.ToString(FormatObject.QtyFormat, objCultureInfo) & "</td>")
                    End If

                    ' The line price is signed by CashMovement, matching the sign of the bill
                    ' total added above.
                    subTotalInTotal = dtCashInOut.Rows(y)("CashOutPrice") * dtCashInOut.Rows(y)("CashMovement")
                    strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subTotalInTotal.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")

                    If IsDBNull(dtCashInOut.Rows(y)("CashOutReference")) = True Then
                        dtCashInOut.Rows(y)("CashOutReference") = ""
                    End If

                    strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """>" & dtCashInOut.Rows(y)("CashOutReference") & "</td>")

                    If IsDBNull(dtCashInOut.Rows(y)("TransactionNote")) = True Then
                        dtCashInOut.Rows(y)("TransactionNote") = ""
                    End If

                    strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """>" & dtCashInOut.Rows(y)("TransactionNote") & "</td>")

                    If IsDBNull(dtCashInOut.Rows(y)("StaffFirstName")) = True Then
                        dtCashInOut.Rows(y)("StaffFirstName") = ""
                    End If


                    If IsDBNull(dtCashInOut.Rows(y)("StaffLastName")) = True Then
                        dtCashInOut.Rows(y)("StaffLastName") = ""
                    End If

                    strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """>" & dtCashInOut.Rows(y)("StaffFirstName") & " " & dtCashInOut.Rows(y)("StaffLastName") & "</td>")

                    ' A missing CashOutDateTime leaves the time cell empty instead of failing the
                    ' conversion to Date.
                    If IsDBNull(dtCashInOut.Rows(y)("CashOutDateTime")) Then
                        sameDate = ""
                    Else
                        dtmSameDateTime = dtCashInOut.Rows(y)("CashOutDateTime")
                        sameDate = dtmSameDateTime.ToString(FormatObject.ShortDateTime, objCultureInfo)
                    End If

                    strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """>" & sameDate & "</td>")

                    ' Only valid lines add to the quantity subtotal. Void and refund lines show
                    ' their quantity but are not counted.
                    If dtCashInOut.Columns.Contains("CashOutAmount") = True Then
                        Select Case dtCashInOut.Rows(y)("TransactionStatusID")
                            Case ReportTransactionStatus.Valid
                                subTotalOutTotal += dtCashInOut.Rows(y)("CashOutAmount")
                        End Select
                    End If

                    ' Saves this line's date, shop and bill keys for the comparisons on the next
                    ' pass.
                    dateCashOut = dtCashInOut.Rows(y)("CashOutDate")
                    savedShopID = dtCashInOut.Rows(y)("ShopID")
                    TransactionID = dtCashInOut.Rows(y)("TransactionID")
                    savedComputerID = dtCashInOut.Rows(y)("ComputerID")

                Next y
                strReport.Append("</table>")
        End Select

        Return strReport.ToString

    End Function

    ''' <summary>
    ''' Renders the per-product data as table rows grouped by department. Each department gets a
    ''' header row and a "Total For" subtotal. When there is data, an overall Summary row follows,
    ''' then a closing &lt;/table&gt; tag. Prices are signed by CashMovement before summing, so a
    ''' subtotal adds in amounts and subtracts out amounts. A quantity column appears only if the
    ''' query selected CashOutAmount.
    ''' </summary>
    Private Function GenCashInOutReportByCashOutProduct(ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal viewCashInOutType As Integer, ByVal viewOption As Integer, ByVal dtCashInOut As DataTable, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySqlConnection) As String
        Dim strReport As New StringBuilder

        Dim objCultureInfo As System.Globalization.CultureInfo

        Dim x, totalInShowColspan As Integer 'Number Of Total Line in Show Colspan

        Dim savedProductDeptID As Integer
        Dim textCashOut As String
        Dim subTotalGrandOutAmountTotal As Decimal
        Dim subTotalGrandOutPriceTotal As Decimal
        Dim subTotalOutAmountTotal As Decimal
        Dim subTotalOutPriceTotal As Decimal
        Dim subTotalCashOutPrice As Decimal
        Dim subTotalCashOutAmount As Decimal
        Dim dtReportLang, dtOtherLang As DataTable
        Dim firstColumn As Boolean

        Fm.FormatParam(FormatObject, LangID, objCnn)
        objCultureInfo = New Globalization.CultureInfo(FormatObject.CultureString)
        dtOtherLang = pRoMiSeLanguage.LangInfo(PageID.ReportPage, TextType.PageText, -1, LangPath)
        ' Cash in/out page texts; entry 11 gives the "Total For" label. The "Summary" label (entry
        ' 97) still comes from dtOtherLang.
        dtReportLang = pRoMiSeLanguage.LangInfo(PageID.CashInOutReport, TextType.PageText, -1, LangPath)

        Dim langCode As String = "lang" & LangID
        Dim strDeptHeader As String
        Dim secondColumnFontCss As String = "smallText"

        strReport = New StringBuilder

        ' Number of cells in a detail row (code, name, optional quantity, price), used as the span
        ' of each department header.
        If dtCashInOut.Columns.Contains("CashOutAmount") = True Then
            totalInShowColspan = 4
        Else
            totalInShowColspan = 3
        End If

        '* Change Product Dept Name to Other when Data is Nothing
        '*
        For x = 0 To dtCashInOut.Rows.Count - 1
            ' Before rendering, rows with no department get ID -99, code "-" and name "Other".
            ' They then group under a single "Other" heading instead of failing the DBNull
            ' comparisons below. The values are written into the caller's DataTable.
            If IsDBNull(dtCashInOut.Rows(x)("ProductDeptID")) = True Then
                dtCashInOut.Rows(x)("ProductDeptID") = -99
            End If

            If IsDBNull(dtCashInOut.Rows(x)("ProductDeptCode")) = True Then
                dtCashInOut.Rows(x)("ProductDeptCode") = "-"
            End If

            If IsDBNull(dtCashInOut.Rows(x)("ProductDeptName")) = True Then
                dtCashInOut.Rows(x)("ProductDeptName") = "Other"
            End If
        Next

        secondColumnFontCss = "smallText"
        ' Starting at -1 makes the first row open a department header, provided no department uses
        ' that ID.
        savedProductDeptID = -1

        ' The loop runs to Rows.Count, one step past the last row, so the final department
        ' subtotal and the summary are printed before it exits. firstColumn False marks a group
        ' break.
        For x = 0 To dtCashInOut.Rows.Count
            ' Row 0 and rows in the same department continue the group. A department change or the
            ' end closes the current subtotal. With an empty table, x = 0 is tested first, so
            ' neither a subtotal nor the summary is printed, only the closing tag.
            If x = 0 Then
                firstColumn = True
            ElseIf x = dtCashInOut.Rows.Count Then
                firstColumn = False
            ElseIf savedProductDeptID <> dtCashInOut.Rows(x)("ProductDeptID") Then
                firstColumn = False
            Else
                firstColumn = True
            End If

            If firstColumn = False Then '******** Show Sub Total Every Product Dept **************
                If x <> 0 Then
                    ' The label uses the department of row x - 1, the group being closed. Rows
                    ' that had no department give "Total For -:Other".
                    textCashOut = GetLanguageText(dtReportLang, 11, langCode, "Total For") & " " & dtCashInOut.Rows(x - 1)("ProductDeptCode") & ":" & dtCashInOut.Rows(x - 1)("ProductDeptName")

                    strReport.Append("<tr>")
                    strReport.Append("<td align=""right"" colspan=""2"" class=""" & secondColumnFontCss & """ >" & textCashOut & "</td>")

                    If dtCashInOut.Columns.Contains("CashOutAmount") = True Then
                        strReport.Append("<td align=""center"" class=""" & secondColumnFontCss & """>" & subTotalOutAmountTotal.ToString(FormatObject.QtyFormat, objCultureInfo) & "</td>")
                    End If

                    strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subTotalOutPriceTotal.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")

                    strReport.Append("</tr>")

                    ' Department totals roll into the overall totals and are reset for the next
                    ' group.
                    subTotalGrandOutPriceTotal += subTotalOutPriceTotal
                    subTotalGrandOutAmountTotal += subTotalOutAmountTotal

                    subTotalOutAmountTotal = 0
                    subTotalOutPriceTotal = 0
                End If
            End If

            If x = dtCashInOut.Rows.Count Then
                ' The summary row is skipped for an empty table, so no zero totals are shown.
                If (dtCashInOut.Rows.Count > 0) Then
                    strReport.Append("<tr bgColor=""#ebebeb"">")
                    strReport.Append("<td align=""right""  colspan=""2"" class=""" & secondColumnFontCss & """>" & GetLanguageText(dtOtherLang, 97, langCode, "Summary") & "</td>")


                    If dtCashInOut.Columns.Contains("CashOutAmount") = True Then
                        strReport.Append("<td align=""center"" class=""" & secondColumnFontCss & """>" & subTotalGrandOutAmountTotal.ToString(FormatObject.QtyFormat, objCultureInfo) & "</td>")
                    End If

                    strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subTotalGrandOutPriceTotal.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")
                    strReport.Append("</tr>")
                End If

                Exit For
            ElseIf savedProductDeptID <> dtCashInOut.Rows(x)("ProductDeptID") Then

                ' Prints the new department's code and name and saves its ID. savedProductDeptID
                ' changes only here, when a department starts.
                strDeptHeader = dtCashInOut.Rows(x)("ProductDeptCode") & ":" & dtCashInOut.Rows(x)("ProductDeptName")

                strReport.Append("<tr><td colspan=""" & totalInShowColspan & """ class=""tdHeader"" bgColor=""" & AdminBGColor & """>" & strDeptHeader & "</td></tr>")

                savedProductDeptID = dtCashInOut.Rows(x)("ProductDeptID")
            End If

            strReport.Append("<tr bgColor=""white"">")

            '* Show Detail
            If IsDBNull(dtCashInOut.Rows(x)("ProductCode")) = True Then
                ' NULL product codes and names are blanked in place, so the cells never show
                ' DBNull.
                dtCashInOut.Rows(x)("ProductCode") = ""
            End If

            If IsDBNull(dtCashInOut.Rows(x)("ProductName")) = True Then
                dtCashInOut.Rows(x)("ProductName") = ""
            End If

            strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """>" & dtCashInOut.Rows(x)("ProductCode") & "</td>")
            strReport.Append("<td align=""left"" class=""" & secondColumnFontCss & """>" & dtCashInOut.Rows(x)("ProductName") & "</td>")

            If dtCashInOut.Columns.Contains("CashOutAmount") = True Then
                ' Quantity is added unsigned while the price is signed. Two lines of quantity 2
                ' and price 100 in one group, one with CashMovement 1 and one with -1, give a
                ' subtotal of quantity 4 and price 0.
                subTotalCashOutAmount = dtCashInOut.Rows(x)("CashOutAmount")
                strReport.Append("<td align=""center"" class=""" & secondColumnFontCss & """>" & subTotalCashOutAmount.ToString(FormatObject.QtyFormat, objCultureInfo) & "</td>")
                subTotalOutAmountTotal = subTotalOutAmountTotal + subTotalCashOutAmount
            End If

            subTotalCashOutPrice = dtCashInOut.Rows(x)("CashOutPrice") * dtCashInOut.Rows(x)("CashMovement")
            strReport.Append("<td align=""right"" class=""" & secondColumnFontCss & """>" & subTotalCashOutPrice.ToString(FormatObject.CurrencyFormat, objCultureInfo) & "</td>")
            subTotalOutPriceTotal = subTotalOutPriceTotal + subTotalCashOutPrice
        Next x

        strReport.Append("</table>")

        Return strReport.ToString
    End Function


#End Region


#Region "Member And Staff Promotion Discount Usage Report"
    ''' <summary>
    ''' Full member or staff discount usage report, forwarded to MemberStaffDiscountReportModule
    ''' with this instance's objDB. The module receives groupOfPromoID before StartDate and EndDate,
    ''' unlike this signature, so keep the argument order when editing.
    ''' </summary>
    Public Function MemberStaffDiscountReport(ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal displayProductByDate As Boolean, ByVal forMemberDiscount As Boolean, ByVal viewMemberGroupID As Integer,
                                                   ByVal memberOrStaffCode As String,
                                                   ByVal memberOrStaffFirstName As String,
                                                   ByVal memberOrStaffLastName As String,
                                                   ByVal StartDate As String, ByVal EndDate As String, ByVal shopID As Integer, ByVal groupOfPromoID As String,
                                                   ByVal LangPath As String,
                                                   ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As String

        Return MemberStaffDiscountReportModule.CreateMemberStaffDiscountReport(objDB, objCnn,
                                                                               GrayBGColor, AdminBGColor, LangID,
                                                                               ReportByBill, ReportByProduct, displayProductByDate,
                                                                               forMemberDiscount, viewMemberGroupID,
                                                                               memberOrStaffCode, memberOrStaffFirstName, memberOrStaffLastName,
                                                                               groupOfPromoID, StartDate, EndDate, shopID,
                                                                               LangPath, StaffRoleID)
    End Function

    ''' <summary>
    ''' Shorter overload. It calls the full one with displayProductByDate False, empty first and
    ''' last name filters and an empty promotion list.
    ''' </summary>
    Public Function MemberStaffDiscountReport(ByVal GrayBGColor As String,
                                           ByVal AdminBGColor As String,
                                           ByVal LangID As Integer,
                                           ByVal ReportByBill As Boolean,
                                           ByVal ReportByProduct As Boolean,
                                           ByVal forMemberDiscount As Boolean,
                                           ByVal viewMemberGroupID As Integer,
                                           ByVal memberOrStaffCode As String,
                                           ByVal StartDate As String, ByVal EndDate As String, ByVal shopID As Integer,
                                           ByVal LangPath As String, ByVal StaffRoleID As Integer, ByVal objCnn As MySqlConnection) As String

        Return Me.MemberStaffDiscountReport(GrayBGColor, AdminBGColor, LangID, _
                            ReportByBill, ReportByProduct, False, forMemberDiscount, _
                            viewMemberGroupID, memberOrStaffCode, "", "", _
                            StartDate, EndDate, shopID, "", _
                            LangPath, StaffRoleID, objCnn)
    End Function

    ''' <summary>
    ''' Lists member groups for the promotion report filters, read through ReportSQL with this
    ''' instance's objDB.
    ''' </summary>
    Public Function MemberStaffDiscountReport_ListAllMemberGroup(ByVal objCnn As MySqlConnection) As DataTable
        Return ReportSQL.LoadAllMemberGroupForPromotion(Me.objDB, objCnn)
    End Function

    ''' <summary>
    ''' Lists staff roles for the same filters, through ReportSQL and objDB.
    ''' </summary>
    Public Function MemberStaffDiscountReport_ListAllStaffGroup(ByVal objCnn As MySqlConnection) As DataTable
        Return ReportSQL.LoadAllStaffRoleForPromotion(Me.objDB, objCnn)
    End Function

    ''' <summary>
    ''' Lists member or staff promotions. The three flags are passed to ReportSQL unchanged.
    ''' </summary>
    Public Function MemberStaffDiscountReport_ListAllPromotion(ByVal objCnn As MySqlConnection, ByVal forStaffPromotion As Boolean, ByVal onlyActivatePromo As Boolean, ByVal includeDeletePromo As Boolean) As DataTable
        Return ReportSQL.LoadAllMemberOrStaffPromotion(Me.objDB, objCnn, forStaffPromotion, onlyActivatePromo, includeDeletePromo)
    End Function

    ''' <summary>
    ''' Forwards the member group, member code and name filters, the useMoreThan threshold, the date
    ''' range, shop and role to CreateMemberUseIn1DayReport with this instance's objDB.
    ''' </summary>
    Public Function MemberUseIn1DayReport(ByVal GrayBGColor As String,
                                       ByVal AdminBGColor As String,
                                       ByVal LangID As Integer, _
                                       ByVal viewMemberGroupID As Integer,
                                       ByVal memberCode As String,
                                       ByVal memberFirstName As String,
                                       ByVal memberLastName As String,
                                       ByVal StartDate As String,
                                       ByVal EndDate As String,
                                       ByVal shopID As Integer,
                                       ByVal useMoreThan As Integer,
                                       ByVal LangPath As String,
                                       ByVal StaffRoleID As Integer,
                                       ByVal objCnn As MySqlConnection) As String

        Return MemberStaffDiscountReportModule.CreateMemberUseIn1DayReport(objDB, objCnn, _
                                                   GrayBGColor, AdminBGColor, LangID, _
                                                   viewMemberGroupID, memberCode, memberFirstName, memberLastName, _
                                                   useMoreThan, _
                                                   StartDate, EndDate, shopID, _
                                                   LangPath, StaffRoleID)


    End Function


#End Region


#Region "Consolidate Session Report"

    ''' <summary>
    ''' Forwards to SessionConsolidateReport.ConsolidateEndDaySessionReport with objDB. The session
    ''' dates go through as the strings given.
    ''' </summary>
    Public Function ConsolidateSession_EndDaySessionReport(ByVal GrayBGColor As String, _
                                                           ByVal AdminBGColor As String, _
                                                           ByVal shopID As Integer, _
                                                           ByVal staffID As Integer, _
                                                           ByVal langID As Integer, _
                                                           ByVal consolidateReportType As Integer, _
                                                           ByVal startSessionDate As String, _
                                                           ByVal endSessionDate As String, _
                                                           ByVal staffRoleID As Integer, _
                                                           ByVal objCnn As MySqlConnection) As String

        Return POSBackOfficeReportFromFront.SessionConsolidateReport.ConsolidateEndDaySessionReport(Me.objDB, objCnn, _
                                                                                 GrayBGColor, AdminBGColor, _
                                                                                 shopID, staffID, langID, _
                                                                                 consolidateReportType, _
                                                                                 startSessionDate, endSessionDate)


    End Function

#End Region

#Region "Sale Report By Hour Group"

    ''' <summary>
    ''' Hour group sale report. The range is given as separate day, month and year integers and
    ''' forwarded unchanged to HourGroupReport with objDB.
    ''' </summary>
    Function SaleReportByHourGroupReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal ReportByWeekly As Boolean, ByVal selHourGroupID As Integer, ByVal startDay As Integer, ByVal startMonth As Integer, ByVal startYear As Integer, ByVal endDay As Integer, ByVal endMonth As Integer, ByVal endYear As Integer, ByVal viewOption As Integer, ByVal groupOfShopID As String, ByVal LangPath As String, ByVal StaffRoleID As Integer) As String
        Return POSBackOfficeReportFromFront.HourGroupReport.CreateSaleReportByHourGroupReport(objDB, objCnn, _
                                                                      GrayBGColor, AdminBGColor, _
                                                                      LangID, _
                                                                      ReportByBill, ReportByProduct, ReportByWeekly, _
                                                                      selHourGroupID, startDay, startMonth, startYear, _
                                                                      endDay, endMonth, endYear, _
                                                                      viewOption, _
                                                                      groupOfShopID, _
                                                                      LangPath, StaffRoleID)

    End Function

#End Region

#Region "Price Shift Report"
    ''' <summary>
    ''' Lists the other receipt payments used as filters for the price shift report.
    ''' </summary>
    Public Function PriceShiftReport_ListOtherReceiptPayment(ByVal objCnn As MySqlConnection) As DataTable
        Return POSBackOfficeReportFromFront.ReportSQL.GetOtherReceiptPayment(Me.objDB, objCnn)
    End Function

    ''' <summary>
    ''' Forwards the shop, payment and staff search filters to CreateTelralixPriceShiftReport with
    ''' this instance's objDB.
    ''' </summary>
    Public Function PriceShiftReport_CreateReport(ByVal objCnn As MySqlConnection, _
                                                  ByVal GrayBGColor As String, _
                                                  ByVal AdminBGColor As String, _
                                                  ByVal LangID As Integer, _
                                                  ByVal startDate As String, _
                                                  ByVal endDate As String, _
                                                  ByVal groupOfShopID As String, _
                                                  ByVal groupOfPaymentID As String, _
                                                  ByVal searchStaffCode As String, _
                                                  ByVal searchStaffFirstName As String, _
                                                  ByVal searchStaffLastName As String, _
                                                  ByVal LangPath As String, _
                                                  ByVal StaffRoleID As Integer) As String


        Return POSBackOfficeReportFromFront.TelralixPriceShift.CreateTelralixPriceShiftReport(Me.objDB, objCnn, _
                                                                                      GrayBGColor, AdminBGColor, LangID, _
                                                                                      startDate, endDate, _
                                                                                      groupOfShopID, groupOfPaymentID, _
                                                                                      searchStaffCode, searchStaffFirstName, searchStaffLastName, _
                                                                                      LangPath, StaffRoleID)
    End Function

#End Region

#Region "PMS MealCode Sale Report"

    ''' <summary>
    ''' Lists the meal codes for one shop through ReportSQL.
    ''' </summary>
    Public Function PMSMealCodeSale_ListPMSMealCode(ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Return POSBackOfficeReportFromFront.ReportSQL.GetPMSMealCode(Me.objDB, objCnn, shopID)
    End Function

    Public Function PMSMealCode_CreateSaleReport(ByVal objCnn As MySqlConnection, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal viewReportBy As ViewSaleReportBy, ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal groupOfMealCode As String, ByVal ExpandReceipt As Boolean, ByVal DisplayGraph As Boolean, ByVal LangPath As String, ByRef dtPayTypeList As DataTable, ByRef dtIncomeType As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet) As String

        Return String.Empty

    End Function

#End Region

#Region "Sale by Product Group Dept"

    ''' <summary>
    ''' Product group and department sale report. The product list is fixed at "-1", the two leading
    ''' flags are True and False, sale-date grouping is off, there is no percentage column, and the
    ''' last flag is False.
    ''' </summary>
    Public Function SaleByProductGroupDept_New(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, ByVal endDate As String, ByVal groupOfShopID As String, ByVal groupOfProductGroupID As String, ByVal groupOfProductDeptID As String, ByVal LangPath As String) As String
        Return POSBackOfficeReportFromFront.SaleByProductAndGroup.CreateSaleReportByProductReport(Me.objDB, objCnn, _
                                                                                                  GrayBGColor, AdminBGColor, LangID, _
                                                                                                  startDate, _
                                                                                                  endDate, _
                                                                                                  groupOfShopID, _
                                                                                                  groupOfProductGroupID, _
                                                                                                  groupOfProductDeptID, _
                                                                                                  "-1", _
                                                                                                  True, False, _
                                                                                                  False, DISPLAYPERCENTAGECOLUMN_NO, False, LangPath)
    End Function

    ''' <summary>
    ''' Shortest overload. It groups by sale date and shows no percentage column.
    ''' </summary>
    Function SaleByProduct_New(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, _
                                        ByVal endDate As String, ByVal shopID As Integer, ByVal groupOfProductGroupID As String, _
                                        ByVal groupOfProductDeptID As String, ByVal groupOfProduct As String, ByVal LangPath As String) As String

        Return SaleByProduct_New(objCnn, GrayBGColor, AdminBGColor, LangID, startDate, _
                            endDate, shopID, groupOfProductGroupID, groupOfProductDeptID, groupOfProduct, True, DISPLAYPERCENTAGECOLUMN_NO, LangPath)
    End Function

    ''' <summary>
    ''' Same as the full overload but with no percentage column.
    ''' </summary>
    Function SaleByProduct_New(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, _
                                        ByVal endDate As String, ByVal shopID As Integer, ByVal groupOfProductGroupID As String, _
                                        ByVal groupOfProductDeptID As String, ByVal groupOfProduct As String, ByVal isGroupBySaleDate As Boolean, ByVal LangPath As String) As String

        Return SaleByProduct_New(objCnn, GrayBGColor, AdminBGColor, LangID, startDate, _
                            endDate, shopID, groupOfProductGroupID, groupOfProductDeptID, groupOfProduct, isGroupBySaleDate, DISPLAYPERCENTAGECOLUMN_NO, LangPath)
    End Function

    ''' <summary>
    ''' Full overload for one shop. Both leading flags are False, and sale-date grouping and the
    ''' percentage column come from the caller.
    ''' </summary>
    Function SaleByProduct_New(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, _
                                        ByVal endDate As String, ByVal shopID As Integer, ByVal groupOfProductGroupID As String, _
                                        ByVal groupOfProductDeptID As String, ByVal groupOfProduct As String, ByVal isGroupBySaleDate As Boolean, ByVal displayPercentageColumnType As Integer, ByVal LangPath As String) As String

        Return POSBackOfficeReportFromFront.SaleByProductAndGroup.CreateSaleReportByProductReport(Me.objDB, objCnn, _
                                                                                                  GrayBGColor, AdminBGColor, LangID, _
                                                                                                  startDate, _
                                                                                                  endDate, _
                                                                                                  shopID, _
                                                                                                  groupOfProductGroupID, _
                                                                                                  groupOfProductDeptID, _
                                                                                                  groupOfProduct, _
                                                                                                  False, False, _
                                                                                                  isGroupBySaleDate, displayPercentageColumnType, False, LangPath)
    End Function

    ''' <summary>
    ''' Same call as SaleByProduct_New without sale-date grouping, except that the last Boolean
    ''' before LangPath is True.
    ''' </summary>
    Function SaleByProduct_New_Noodle(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, _
                                        ByVal endDate As String, ByVal shopID As Integer, ByVal groupOfProductGroupID As String, _
                                        ByVal groupOfProductDeptID As String, ByVal groupOfProduct As String, ByVal LangPath As String) As String

        Return POSBackOfficeReportFromFront.SaleByProductAndGroup.CreateSaleReportByProductReport(Me.objDB, objCnn, _
                                                                                                  GrayBGColor, AdminBGColor, LangID, _
                                                                                                  startDate, _
                                                                                                  endDate, _
                                                                                                  shopID, _
                                                                                                  groupOfProductGroupID, _
                                                                                                  groupOfProductDeptID, _
                                                                                                  groupOfProduct, _
                                                                                                  False, False, _
                                                                                                  False, DISPLAYPERCENTAGECOLUMN_NO, True, LangPath)
    End Function

    ''' <summary>
    ''' Forwards to the full all-shop overload with no percentage column.
    ''' </summary>
    Function SaleByProduct_NewForAllShop(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, ByVal endDate As String, ByVal groupOfAllshopID As String, ByVal groupOfProductGroupID As String, ByVal groupOfProductDeptID As String, ByVal groupOfProduct As String, ByVal LangPath As String) As String
        Return SaleByProduct_NewForAllShop(objCnn, GrayBGColor, AdminBGColor, LangID, startDate, _
                                    endDate, groupOfAllshopID, groupOfProductGroupID, _
                                    groupOfProductDeptID, groupOfProduct, _
                                    DISPLAYPERCENTAGECOLUMN_NO, LangPath)
    End Function

    ''' <summary>
    ''' All-shop variant. The second leading flag is True where the single-shop variants pass False,
    ''' and sale-date grouping is off.
    ''' </summary>
    Function SaleByProduct_NewForAllShop(ByVal objCnn As MySqlConnection, _
                                         ByVal GrayBGColor As String, _
                                         ByVal AdminBGColor As String, _
                                         ByVal LangID As Integer, _
                                         ByVal startDate As String, _
                                         ByVal endDate As String, _
                                         ByVal groupOfAllshopID As String, _
                                         ByVal groupOfProductGroupID As String, _
                                         ByVal groupOfProductDeptID As String, _
                                         ByVal groupOfProduct As String, _
                                         ByVal displayPercentageColumnType As Integer, _
                                         ByVal LangPath As String) As String


        Return POSBackOfficeReportFromFront.SaleByProductAndGroup.CreateSaleReportByProductReport(Me.objDB, objCnn, _
                                                                                                GrayBGColor, AdminBGColor, LangID, _
                                                                                                startDate, _
                                                                                                endDate, _
                                                                                                groupOfAllshopID, _
                                                                                                groupOfProductGroupID, _
                                                                                                groupOfProductDeptID, _
                                                                                                groupOfProduct, _
                                                                                                False, True, _
                                                                                                False, displayPercentageColumnType, False, LangPath)

    End Function

#End Region

#Region "Manual Open Cash Drawer Report"
    ''' <summary>
    ''' Forwards the open cash drawer report request to ReportHistoryOfFeatureOnComputer with objDB.
    ''' </summary>
    Public Function ManualOpenCashDrawerReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, ByVal endDate As String, ByVal groupOfShopID As String, ByVal LangPath As String) As String
        Return ReportHistoryOfFeatureOnComputer.CreateOpenCashDrawerReport(Me.objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, groupOfShopID, LangPath)
    End Function

#End Region

#Region "GetDateFromStartEndMySQLDateString"
    ''' <summary>
    ''' Turns two MySQL date strings into Date values by asking the database through ReportSQL. An
    ''' empty result sets both outputs to Nothing, which for Date means Date.MinValue.
    ''' </summary>
    Public Sub GetDateFromStartEndMySQLDateString(ByVal objCnn As MySqlConnection, ByVal startDate As String, ByVal endDate As String, ByRef dStartDate As Date, ByRef dEndDate As Date)
        Dim dtDate As DataTable = ReportSQL.ReturnDataValueFromMySQLDateText(objDB, objCnn, startDate, endDate)

        If dtDate.Rows.Count = 0 Then
            dStartDate = Nothing
            dEndDate = Nothing
        Else
            ' Each value is converted in its own Try, so a NULL or unconvertible EndDate does not
            ' discard a valid StartDate. A failed value becomes Date.MinValue.
            Try
                dStartDate = dtDate.Rows(0)("StartDate")
            Catch ex As Exception
                dStartDate = Nothing
            End Try

            Try
                dEndDate = dtDate.Rows(0)("EndDate")
            Catch ex As Exception
                dEndDate = Nothing
            End Try

        End If
    End Sub
#End Region

#Region "Sale By Member Group Report"
    ''' <summary>
    ''' Forwards the member group, shop and product filters and reportID to MemberSaleByProduct with
    ''' objDB.
    ''' </summary>
    Public Function MemberSaleByProductReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, ByVal endDate As String, ByVal groupOfMemberGroupID As String, ByVal groupOfViewShopID As String, ByVal groupOfProductGroupID As String, ByVal groupOfProductDeptID As String, ByVal groupOfProduct As String, ByVal LangPath As String, ByVal reportID As String) As String
        Return MemberSaleByProduct.CreateMemberSaleByProductReport(objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, groupOfMemberGroupID, groupOfViewShopID, groupOfProductGroupID, groupOfProductDeptID, groupOfProduct, LangPath, reportID)
    End Function
#End Region

#Region "Redeem Product Report"
    ''' <summary>
    ''' Forwards the redeem product report request, including viewReportType, to
    ''' RedeemProductReport.
    ''' </summary>
    Public Function MemberRedeemProductReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, ByVal endDate As String, ByVal groupOfMemberGroupID As String, ByVal groupOfViewShopID As String, ByVal viewReportType As ViewRedeemProductType, ByVal LangPath As String, ByVal reportID As String) As String
        Return RedeemProductReport.CreateRedeemProductReport(Me.objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, groupOfMemberGroupID, groupOfViewShopID, viewReportType, LangPath, reportID)
    End Function
#End Region

#Region "Receipt Processing time report"
    ''' <summary>
    ''' Forwards the sale date and report type choices to ReceiptProcessTimeReportModule.
    ''' </summary>
    Public Function ReceiptProcessTimeReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, ByVal endDate As String, ByVal groupOfShopID As String, ByVal viewSaleDateType As ViewSaleReportBy, ByVal viewReportType As ViewProcessTimeReportType, ByVal LangPath As String, ByVal reportID As String) As String
        Return ReceiptProcessTimeReportModule.CreateReceiptProcessTimeReport(Me.objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, groupOfShopID, viewSaleDateType, viewReportType, LangPath, reportID)
    End Function
#End Region

#Region "Rensavio Report"

    ''' <summary>
    ''' CInt(reportID) throws InvalidCastException for text that is not numeric, before the module
    ''' is called. The same applies to the other methods below that convert reportID.
    ''' </summary>
    Public Function RensavioPasteSummarySaleReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal LangPath As String, ByVal reportID As String) As String
        Return POSBackOfficeReportFromFront.RensavioSummarySaleReport.CreateSummarySaleReport_PasteReport(objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, groupOfShopID, LangPath, CInt(reportID))
    End Function

    ''' <summary>
    ''' Same arguments as the method above, sent to the other summary sale report builder.
    ''' </summary>
    Public Function RensavioCyterenSummarySaleReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal LangPath As String, ByVal reportID As String) As String
        Return POSBackOfficeReportFromFront.RensavioSummarySaleReport.CreateSummarySaleReport_CyterenReport(objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, groupOfShopID, LangPath, CInt(reportID))
    End Function

    ''' <summary>
    ''' The daily, monthly and date-range flags and both Integer arrays are forwarded unchanged, and
    ''' reportID is converted with CInt.
    ''' </summary>
    Public Function Rensavio_OCEntReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal isDailyReport As Boolean, ByVal isMonthlyReport As Boolean, ByVal isDateRangeReport As Boolean, ByVal ocEntGroupID() As Integer, ByVal ocEntColumnType() As Integer, ByVal LangPath As String, ByVal reportID As String) As String
        Return RensavioSummarySaleReport.CreateOCEntReport(objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, groupOfShopID, isDailyReport, isMonthlyReport, isDateRangeReport, ocEntGroupID, ocEntColumnType, LangPath, CInt(reportID))
    End Function

#End Region

#Region "Buzz Bee Sale Report"
    ''' <summary>
    ''' Forwards the period flags and isDisplayByReceiptNo to CreateIxlaZoSaleReport, with reportID
    ''' converted by CInt.
    ''' </summary>
    Public Function IxlaZo_SaleReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal isDailyReport As Boolean, ByVal isMonthlyReport As Boolean, ByVal isDateRangeReport As Boolean, ByVal isDisplayByReceiptNo As Boolean, ByVal LangPath As String, ByVal reportID As String) As String
        Return IxlaZoValueDesignReportModule.CreateIxlaZoSaleReport(objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, groupOfShopID, isDailyReport, isMonthlyReport, isDateRangeReport, isDisplayByReceiptNo, LangPath, CInt(reportID))
    End Function
#End Region

#Region "Buzz Bee Promotion Report"
    ''' <summary>
    ''' Forwards the voucher type list to CreateIxlaZoPromotionReport.
    ''' </summary>
    Public Function IxlaZo_RedeemReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal groupOfVoucherTypeID As String, ByVal LangPath As String, ByVal reportID As String) As String
        Return IxlaZoValueDesignReportModule.CreateIxlaZoPromotionReport(objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, groupOfShopID, groupOfVoucherTypeID, LangPath, CInt(reportID))
    End Function
#End Region

#Region "Product Detail In Flexible Set"
    ''' <summary>
    ''' Forwards the shop and sale mode display flags to ProductDetailInFlexibleProductReport.
    ''' </summary>
    Public Function ProductDetailInFlexibleSetReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal isDisplayByShop As Boolean, ByVal isDisplayBySaleMode As Boolean, ByVal LangPath As String, ByVal reportID As String) As String
        Return POSBackOfficeReportFromFront.ProductDetailInFlexibleProductReport.CreateProductDetailInFlexibleSetReport(objDB, objCnn, _
                                                                                   GrayBGColor, AdminBGColor, LangID, _
                                                                                   startDate, endDate, groupOfShopID, _
                                                                                   isDisplayByShop, isDisplayBySaleMode, _
                                                                                   LangPath, CInt(reportID))
    End Function

#End Region

#Region "Manual Member Redemption Code"
    ''' <summary>
    ''' Unlike most methods here, reportID is passed on as a string without CInt.
    ''' </summary>
    Public Function Member_HistoryOfChangeMemberCodeReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal memberGroupID As Integer, ByVal searchMemberCode As String, ByVal groupOfShopID As String, ByVal displayFrontFunction As String, ByVal orderingType As Integer, ByVal LangPath As String, ByVal reportID As String) As String
        Return POSBackOfficeReportFromFront.ReportHistoryOfFeatureOnComputer.CreateHistoryOfChangeMemberCodeReport(Me.objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, memberGroupID, searchMemberCode, groupOfShopID, displayFrontFunction, orderingType, LangPath, reportID)
    End Function
#End Region

#Region "Prefinish Report by Material"
    ''' <summary>
    ''' Forwards the inventory ID, material filters and StaffRoleID to InventoryReportModule.
    ''' </summary>
    Public Function PrefinishReport_ByMaterial(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal invID As Integer, ByVal materialGroupID As String, ByVal materialDeptID As String, ByVal materialCode As String, ByVal isDisplayDetailByDate As Boolean, ByVal LangPath As String, ByVal StaffRoleID As Integer) As String
        Return POSBackOfficeReportFromFront.InventoryReportModule.CreatePrefinishByMaterialReport(Me.objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, invID, materialGroupID, materialDeptID, materialCode, isDisplayDetailByDate, LangPath, StaffRoleID)
    End Function
#End Region

#Region "Value Design Log"
    ''' <summary>
    ''' Forwards the function type list and card number search to CreateValueDesignLogReport.
    ''' </summary>
    Public Function ValueDesign_LogReport(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal groupOfFunctionType As String, ByVal searchCardNo As String, ByVal LangPath As String, ByVal reportID As String) As String
        Return IxlaZoValueDesignReportModule.CreateValueDesignLogReport(Me.objDB, objCnn, GrayBGColor, AdminBGColor, LangID, startDate, endDate, groupOfShopID, groupOfFunctionType, searchCardNo, LangPath, CInt(reportID))
    End Function
#End Region

#Region "Reward Prepaid"

    ''' <summary>
    ''' Top-up report. It shares CreatePrepaidTopupOrRefundReport with Prepaid_RefundReport and
    ''' differs only in passing False as the flag after LangID.
    ''' </summary>
    Public Function Prepaid_TopupReport(ByVal objCnn As MySqlConnection, _
                                        ByVal GrayBGColor As String, _
                                        ByVal AdminBGColor As String, _
                                        ByVal LangID As Integer, _
                                        ByVal startDate As Date, _
                                        ByVal endDate As Date, _
                                        ByVal groupOfShopID As String, _
                                        ByVal searchPrepaidCardNo As String, _
                                        ByVal orderBy As Integer, _
                                        ByVal LangPath As String, _
                                        ByVal reportID As String) As String
        Return POSBackOfficeReportFromFront.RewardPrepaidReportModule.CreatePrepaidTopupOrRefundReport(Me.objDB, objCnn, GrayBGColor, AdminBGColor, LangID, False, startDate, endDate, groupOfShopID, searchPrepaidCardNo, orderBy, LangPath, CInt(reportID))
    End Function

    ''' <summary>
    ''' Refund report, the same call as the top-up report with True in that flag.
    ''' </summary>
    Public Function Prepaid_RefundReport(ByVal objCnn As MySqlConnection, _
                                       ByVal GrayBGColor As String, _
                                       ByVal AdminBGColor As String, _
                                       ByVal LangID As Integer, _
                                       ByVal startDate As Date, _
                                       ByVal endDate As Date, _
                                       ByVal groupOfShopID As String, _
                                       ByVal searchPrepaidCardNo As String, _
                                       ByVal orderBy As Integer, _
                                       ByVal LangPath As String, _
                                       ByVal reportID As String) As String
        Return POSBackOfficeReportFromFront.RewardPrepaidReportModule.CreatePrepaidTopupOrRefundReport(Me.objDB, objCnn, GrayBGColor, AdminBGColor, LangID, True, startDate, endDate, groupOfShopID, searchPrepaidCardNo, orderBy, LangPath, CInt(reportID))
    End Function

    ''' <summary>
    ''' Forwards the amount range, zero-amount and price flags, ordering and row limit to
    ''' CreatePrepaidSummaryOfHistoryInfoReport.
    ''' </summary>
    Public Function Prepaid_SummaryOfHistoryReport(ByVal objCnn As MySqlConnection, _
                                      ByVal GrayBGColor As String, _
                                      ByVal AdminBGColor As String, _
                                      ByVal LangID As Integer, _
                                      ByVal memberGroupID As Integer, _
                                      ByVal startDate As Date, _
                                      ByVal endDate As Date, _
                                      ByVal searchPrepaidCardNo As String, _
                                      ByVal displayCurrentAmountFrom As Decimal, _
                                      ByVal displayCurrentAmountTo As Decimal, _
                                      ByVal includeZeroAmount As Boolean, _
                                      ByVal isDisplayPrice As Boolean, _
                                      ByVal orderBy As Integer, _
                                      ByVal displayOnlyRow As Integer, _
                                      ByVal LangPath As String, _
                                      ByVal reportID As String) As String
        Return POSBackOfficeReportFromFront.RewardPrepaidReportModule.CreatePrepaidSummaryOfHistoryInfoReport(Me.objDB, objCnn, GrayBGColor, AdminBGColor, LangID, memberGroupID, startDate, endDate, searchPrepaidCardNo, displayCurrentAmountFrom, displayCurrentAmountTo, includeZeroAmount, isDisplayPrice, orderBy, displayOnlyRow, LangPath, CInt(reportID))
    End Function

    ''' <summary>
    ''' History of one card, selected by cardID and cardProductLevelID. This call takes no reportID.
    ''' </summary>
    Public Function Prepaid_HistoryReport(ByVal objCnn As MySqlConnection, _
                                   ByVal GrayBGColor As String, _
                                   ByVal AdminBGColor As String, _
                                   ByVal LangID As Integer, _
                                   ByVal cardID As Integer, _
                                   ByVal cardProductLevelID As Integer, _
                                   ByVal startDate As Date, _
                                   ByVal endDate As Date, _
                                   ByVal LangPath As String) As String
        Return POSBackOfficeReportFromFront.RewardPrepaidReportModule.CreatePrepaidHistoryInfoReport(Me.objDB, objCnn, GrayBGColor, AdminBGColor, LangID, cardID, cardProductLevelID, startDate, endDate, LangPath)
    End Function

    ''' <summary>
    ''' Forwards the current prepaid card filters, without a date range, to
    ''' CreatePrepaidCurrentInfoReport.
    ''' </summary>
    Public Function Prepaid_CurrentInfoReport(ByVal objCnn As MySqlConnection, _
                                  ByVal GrayBGColor As String, _
                                  ByVal AdminBGColor As String, _
                                  ByVal LangID As Integer, _
                                  ByVal memberGroupID As Integer, _
                                  ByVal searchPrepaidCardNo As String, _
                                  ByVal displayCurrentAmountFrom As Decimal, _
                                  ByVal displayCurrentAmountTo As Decimal, _
                                  ByVal includeZeroAmount As Boolean, _
                                  ByVal orderBy As Integer, _
                                  ByVal displayOnlyRow As Integer, _
                                  ByVal LangPath As String, _
                                  ByVal reportID As String) As String
        Return POSBackOfficeReportFromFront.RewardPrepaidReportModule.CreatePrepaidCurrentInfoReport(Me.objDB, objCnn, GrayBGColor, AdminBGColor, LangID, memberGroupID, searchPrepaidCardNo, displayCurrentAmountFrom, displayCurrentAmountTo, includeZeroAmount, orderBy, displayOnlyRow, LangPath, CInt(reportID))
    End Function

    ''' <summary>
    ''' Returns one card's current prepaid details as a DataTable through ReportSQL.
    ''' </summary>
    Public Function Prepaid_GetCurrentCardInfo(ByVal objCnn As MySqlConnection, ByVal cardID As Integer, ByVal cardProductLevelID As Integer, ByVal langID As Integer) As DataTable
        Return POSBackOfficeReportFromFront.ReportSQL.Prepaid_GetPrepaidInfo(Me.objDB, objCnn, cardID, cardProductLevelID, langID)
    End Function

#End Region

End Class
