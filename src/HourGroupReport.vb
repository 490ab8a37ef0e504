' Builds HTML table markup for sales reports split by hour group, in three layouts: per shop by
' day, per shop by calendar week, and per shop by product. CreateSaleReportByHourGroupReport turns
' the separate date parts into dates, gets the report rows and lookup tables through ReportSQL,
' and hands them to one of the three Gen functions. Each Gen function walks the shop rows, then
' each day in the range and each hour group. For each cell it picks the matching report row with
' DataTable.Select and appends one cell per metric to a set of per-row StringBuilders, which are
' wrapped into tr rows at the end of each block. The summary classes at the bottom collect totals
' during that walk, and Fm.FormatParam must set up FormatObject before any cell is formatted.
Imports System.Text

Module HourGroupReport

#Region "Report by bill"
    ''' <summary>
    ''' Entry point for all three layouts. endDate is treated as exclusive later on: the day loops
    ''' run only while the date is below it, and the weekly path passes endDate minus one day as the
    ''' last included day. When both ReportByBill and ReportByWeekly are set, the by-bill layout
    ''' wins. When neither is set, the product layout is built, and viewOption only changes its
    ''' period caption. The two Date constructors run before the Try block, so an invalid day, month
    ''' or year throws without being logged.
    ''' </summary>
    Friend Function CreateSaleReportByHourGroupReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                          ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                          ByVal GrayBGColor As String, _
                                          ByVal AdminBGColor As String, _
                                          ByVal LangID As Integer, _
                                          ByVal ReportByBill As Boolean, _
                                          ByVal ReportByProduct As Boolean, _
                                          ByVal ReportByWeekly As Boolean, _
                                          ByVal selHourGroupID As Integer, _
                                          ByVal startDay As Integer, _
                                          ByVal startMonth As Integer, _
                                          ByVal startYear As Integer, _
                                          ByVal endDay As Integer, _
                                          ByVal endMonth As Integer, _
                                          ByVal endYear As Integer, _
                                          ByVal viewOption As Integer, _
                                          ByVal groupOfShopID As String, _
                                          ByVal LangPath As String, _
                                          ByVal StaffRoleID As Integer) As String

        Dim dtReport As DataTable
        ' These start empty and are passed to the ReportSQL call. The Gen functions then read
        ' shop, hour group and product columns from them, so that call is where their rows come
        ' from.
        Dim dtShopData As New DataTable
        Dim dtHourGroup As New DataTable
        Dim dtProduct As New DataTable

        Dim startDate As New Date(startYear, startMonth, startDay)
        Dim endDate As New Date(endYear, endMonth, endDay)


        Dim endDateStr As String
        Dim startDateStr As String
        Dim weeklyStartDate As Date
        Dim weeklyEndDate As Date
        ' Weekly mode widens the query range to whole Monday-to-Sunday weeks. Days outside the
        ' requested range still get data and are shown in gray. For a request from a Wednesday up
        ' to an exclusive Friday, the query covers the Monday before up to the Monday after.
        If ReportByWeekly Then
            ' GetStartAndEndDateForWeeklyReport takes the last included day and returns an
            ' exclusive end. That is why one day is taken off endDate here, while the non-weekly
            ' branch passes endDate as it is.
            Call GetStartAndEndDateForWeeklyReport(startDate, endDate.AddDays(-1), weeklyStartDate, weeklyEndDate)
            startDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(weeklyStartDate)
            endDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(weeklyEndDate)
        Else
            startDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
            endDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate)
        End If


        ' Holds the stage name that goes into the logged error text, so a failure can be traced to
        ' either the query or the HTML generation.
        Dim errStep As String = ""
        Try
            ' The by-bill and weekly layouts share one shop-level query. Only the product layout
            ' needs per-product rows.
            If ReportByBill Or ReportByWeekly Then

                errStep = "Get Data From DB"

                ' With ReportByWeekly set, startDateStr and endDateStr hold the widened week
                ' bounds. The plain date range is still passed to the generator so it can tell
                ' in-range days from padding days.
                dtReport = ReportSQL.HourGroup_SummarySaleByShop(dbUtil, objCnn, groupOfShopID, startDateStr, endDateStr, _
                                                           selHourGroupID, dtShopData, dtHourGroup)

                errStep = "Generate Report By Shop"

                ' The weekly generator also gets the widened bounds, because its day loop walks
                ' those rather than startDate to endDate.
                If ReportByBill Then
                    Return GenHourGroupReportByShopReport(dbUtil, objCnn, dtReport, dtShopData, dtHourGroup, _
                                                           startDate, endDate, GrayBGColor, AdminBGColor, LangID, LangPath)
                Else
                    Return GenHourGroupReportByWeeklyReport(dbUtil, objCnn, dtReport, dtShopData, dtHourGroup, _
                                                           startDate, endDate, weeklyStartDate, weeklyEndDate, _
                                                            GrayBGColor, AdminBGColor, LangID, LangPath)
                End If

            Else

                errStep = "Get Data From DB"

                ' This query also supplies dtProduct, the list of product rows printed for every
                ' shop.
                dtReport = ReportSQL.HourGroup_SummarySaleByProductByShop(dbUtil, objCnn, groupOfShopID, startDateStr, endDateStr, _
                                                                    selHourGroupID, dtShopData, dtHourGroup, dtProduct)

                errStep = "Generate Report By Shop By Product"
                ' viewOption is used only here, to pick the period caption in the product header.
                Return GenHourGroupReportByProductByShopReport(dbUtil, objCnn, dtReport, dtShopData, dtProduct, dtHourGroup, _
                                                         startDate, endDate, viewOption, GrayBGColor, AdminBGColor, _
                                                          LangID, LangPath)

            End If
        Catch ex As Exception
            ' The logged text joins the failing stage with the full exception text, including its
            ' stack trace, before the exception is passed on to the caller.
            Dim errStr As String = "Sale Report By HourGroup Error At Step : " & errStep & " : " & ex.ToString
            Call POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, errStr)
            Throw ex
        End Try
    End Function

#Region "Gen Report By Shop By Date"
    ''' <summary>
    ''' Builds one block per shop. The first header row has a date cell for each day, spanning as
    ''' many cells as there are hour groups. The second header row names each group. Six value rows
    ''' follow: price, bills, customers, customers per bill, price per bill and price per customer.
    ''' After the days come one summary column per hour group and a final All column. The returned
    ''' string starts with a row rather than a table tag and ends with a closing table tag.
    ''' </summary>
    Private Function GenHourGroupReportByShopReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                              ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                              ByVal dtReport As DataTable,
                                              ByVal dtShopData As DataTable,
                                              ByVal dtHourGroup As DataTable,
                                              ByVal startDate As Date,
                                              ByVal endDate As Date,
                                              ByVal GrayBGColor As String,
                                              ByVal AdminBGColor As String,
                                              ByVal langID As Integer,
                                              ByVal langPath As String) As String
        Dim textClass = "smallText"
        ' FormatObject is read right after this call for CultureString and DateFormat, and later
        ' by the cell helpers for CurrencyFormat and QtyFormat, so this call must come before any
        ' cell is written.
        Fm.FormatParam(FormatObject, langID, objCnn)
        Dim ci = New System.Globalization.CultureInfo(FormatObject.CultureString)
        ' The language table is loaded once per report and passed to every RetreiveLanguageText
        ' call, together with langText as the column key (for example "lang2" when langID is 2)
        ' and a fallback text.
        Dim dt As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(SALEREPORTBYHOURGROUP_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, langPath)

        Dim langText As String = "lang" & langID
        Dim sb As New StringBuilder

        ' Each row of dtShopData is one shop block, identified by ProductLevelID in the row filter
        ' and labeled by its code and name.
        For k As Integer = 0 To dtShopData.Rows.Count - 1
            ' An empty white row separates consecutive shop blocks. It is not written before the
            ' first block.
            If k > 0 Then
                sb.Append("<tr bgColor=""white""></tr>")
            End If

            Dim strTotalPriceBuild As New StringBuilder
            Dim strTotalBillBuild As New StringBuilder
            Dim strTotalCustomerBuild As New StringBuilder
            Dim strAvgPerBillBuild As New StringBuilder
            Dim strAvgPerCustomerBuild As New StringBuilder
            Dim strAvgCustBillBuild As New StringBuilder
            Dim strDateBuild As New StringBuilder
            Dim strHourGroupBuild As New StringBuilder

            ' This call replaces all eight builders through ByRef, so the New StringBuilder
            ' declarations above are only placeholders. It also writes the shop code and name
            ' column and the label column, so each value row starts with its caption.
            Call HourGroupReportByShop_InitialAllReportColumn(textClass,
                                                        ci,
                                                        dtShopData.Rows(k)("ProductLevelCode"),
                                                        dtShopData.Rows(k)("ProductLevelName"),
                                                        dt,
                                                        langText,
                                                        False,
                                                                strDateBuild, strHourGroupBuild,
                                                                strTotalPriceBuild, strTotalBillBuild, strTotalCustomerBuild,
                                                                strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)

            Dim strDateBuildText As String
            Dim saleDateSearchText As String
            Dim cntHourGroup As String
            Dim netPriceTotal As Decimal
            Dim QtyTC_Total As Integer
            Dim QtyCustomer_Total As Integer

            ' Keyed by (0, GroupID): each hour group has one entry that sums that group over every
            ' day of the range. Entries are kept in dtHourGroup order because a group is first
            ' inserted on the first day.
            Dim grandHourGroupSummary As New List(Of HourGroupSaleSummaryByWeek_Data)

            Dim selectedDate As Date = startDate
            ' Walks each day from startDate up to but not including endDate. If the two are equal,
            ' no day columns are produced.
            While selectedDate < endDate

                ' Every hour group gets one cell per day, so the date cell spans the group count.
                ' With 3 groups, each date spans 3 cells.
                cntHourGroup = dtHourGroup.Rows.Count
                strDateBuildText = selectedDate.ToString(FormatObject.DateFormat, ci)
                strDateBuild.Append("<td align=""center"" " & " colspan=""" & cntHourGroup & """ class=""" & textClass & """>" & strDateBuildText & "</td>")

                For i As Integer = 0 To dtHourGroup.Rows.Count - 1
                    strHourGroupBuild.Append("<td align=""center"" class=""" & textClass & """>" & dtHourGroup.Rows(i)("GroupName") & "</td>")

                    ' A DataTable.Select filter for one shop, one hour group and one calendar day.
                    ' The day, month and year are matched as separate columns.
                    saleDateSearchText = "GroupID = " & dtHourGroup.Rows(i)("GroupID") & _
                                " AND ProductLevelID = " & dtShopData.Rows(k)("ProductLevelID") & _
                                " AND " & "SaleDay = " & Microsoft.VisualBasic.Day(selectedDate) & _
                                " AND SaleMonth = " & Microsoft.VisualBasic.Month(selectedDate) & _
                                " AND SaleYear = " & selectedDate.Year

                    Dim foundRows() As DataRow
                    foundRows = dtReport.Select(saleDateSearchText)

                    ' A missing row gives zeros. When several rows match, only the first one is
                    ' read. Each DBNull column also becomes zero, so a partial row still yields
                    ' cells.
                    If foundRows.Length = 0 Then
                        netPriceTotal = 0
                        QtyTC_Total = 0
                        QtyCustomer_Total = 0
                    Else
                        If Not IsDBNull(foundRows(0)("TotalCustomer")) Then
                            QtyCustomer_Total = foundRows(0)("TotalCustomer")
                        Else
                            QtyCustomer_Total = 0
                        End If

                        If Not IsDBNull(foundRows(0)("TotalBill")) Then
                            QtyTC_Total = foundRows(0)("TotalBill")
                        Else
                            QtyTC_Total = 0
                        End If

                        If Not IsDBNull(foundRows(0)("ReceiptPayPrice")) Then
                            netPriceTotal = foundRows(0)("ReceiptPayPrice")
                        Else
                            netPriceTotal = 0
                        End If
                    End If

                    ' This writes an empty string back into dtHourGroup itself, so later uses of
                    ' GroupName in this call, such as the summary entry name, see the empty string
                    ' rather than DBNull.
                    If IsDBNull(dtHourGroup.Rows(i)("GroupName")) Then
                        dtHourGroup.Rows(i)("GroupName") = ""
                    End If

                    ' An empty bgColor means no bgColor attribute is written. False keeps the
                    ' cells centered, unlike the right-aligned cells of the weekly grand summary.
                    Call HourGroupReportByShop_InsertTotalPriceBillAndAverage(textClass, "", ci, False, _
                                                                               netPriceTotal, QtyTC_Total, QtyCustomer_Total, strTotalPriceBuild, _
                                                                               strTotalBillBuild, strTotalCustomerBuild, _
                                                                               strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)

                    ' Adds this day's values to the group's running total. The first day inserts
                    ' the entry with the group name used for the summary header.
                    Call HourGroupSaleSummaryByWeek_Data.UpdateOrInsertNewHourGroupByWeekSummary(grandHourGroupSummary, 0, _
                                                                                        dtHourGroup.Rows(i)("GroupID"), dtHourGroup.Rows(i)("GroupName"), _
                                                                                        QtyTC_Total, QtyCustomer_Total, netPriceTotal)

                Next

                selectedDate = selectedDate.AddDays(1)
            End While


            ' These three variables are reused here as totals across all groups. They are reset
            ' because they still hold the last cell's values from the day loop.
            netPriceTotal = 0
            QtyTC_Total = 0
            QtyCustomer_Total = 0
            ' When the range is not empty, the Summary header spans one column per hour group plus
            ' the All column. With 3 groups that is 4 cells. With startDate equal to endDate the
            ' group list is empty and only the All column is shown.
            If startDate <> endDate Then
                cntHourGroup = dtHourGroup.Rows.Count + 1
            Else
                cntHourGroup = 1
            End If
            ' Text entry 20 with fallback "Summary" is used as the caption over the summary
            ' columns.
            strDateBuildText = RetreiveLanguageText(dt, 20, langText, "Summary")
            strDateBuild.Append("<td align=""center"" " & " colspan=""" & cntHourGroup & """ class=""" & textClass & """>" & strDateBuildText & "</td>")


            ' Always adds to the All totals. The per-group summary cells are only written when the
            ' range holds at least one day.
            For Each summaryInfo As HourGroupSaleSummaryByWeek_Data In grandHourGroupSummary

                If startDate <> endDate Then
                    strHourGroupBuild.Append("<td align=""center"" class=""" & textClass & """>" & summaryInfo.HourGroupName & "</td>")

                    Call HourGroupReportByShop_InsertTotalPriceBillAndAverage(textClass, "", ci, False, _
                                                                                           summaryInfo.SalePrice, summaryInfo.TotalBill, summaryInfo.TotalCustomer, strTotalPriceBuild, _
                                                                                           strTotalBillBuild, strTotalCustomerBuild, _
                                                                                           strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)
                End If

                netPriceTotal += summaryInfo.SalePrice
                QtyTC_Total += summaryInfo.TotalBill
                QtyCustomer_Total += summaryInfo.TotalCustomer

            Next

            ' The All column sits under the same Summary header. Its values are the sums of every
            ' group's totals, so for an empty range it shows zeros and blank averages.
            strDateBuildText = RetreiveLanguageText(dt, 20, langText, "All")
            strHourGroupBuild.Append("<td align=""center"" class=""" & textClass & """>" & strDateBuildText & "</td>")

            ' Per-bill and per-customer averages here are computed from the overall totals, not
            ' averaged from the group cells. For example, 100 customers over 40 bills shows 2.5.
            Call HourGroupReportByShop_InsertTotalPriceBillAndAverage(textClass, "", ci, False, _
                                                                       netPriceTotal, QtyTC_Total, QtyCustomer_Total, strTotalPriceBuild, _
                                                                       strTotalBillBuild, strTotalCustomerBuild, _
                                                                       strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)


            ' The rows are emitted in a fixed order, the two header rows first and then the value
            ' rows. That order matches the label cells written by
            ' HourGroupReportByShop_InitialAllReportColumn.
            strDateBuildText = "<tr bgColor=""" & AdminBGColor & """ class = ""tdHeader"">" & strDateBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            sb.Append("<tr bgColor=""" & AdminBGColor & """ class = ""tdHeader"">" & strHourGroupBuild.ToString & "</tr>")


            'Col Total Price
            strDateBuildText = "<tr bgColor=""white"">" & strTotalPriceBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            'Col Total Bill
            strDateBuildText = "<tr bgColor=""white"">" & strTotalBillBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            'Col Total Customer
            strDateBuildText = "<tr bgColor=""white"">" & strTotalCustomerBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            'AvgCustBill
            strDateBuildText = "<tr bgColor=""white"">" & strAvgCustBillBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            'AvgPerBill
            strDateBuildText = "<tr bgColor=""white"">" & strAvgPerBillBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            'AvgPerCustomer
            strDateBuildText = "<tr bgColor=""white"">" & strAvgPerCustomerBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

        Next

        ' Written once after all shop blocks.
        sb.Append("</table>")

        Return sb.ToString
    End Function

#End Region

#Region "Gen Report By Weekly"

    ''' <summary>
    ''' Lays each shop out week by week, Monday to Sunday, from weeklyStartDate up to the exclusive
    ''' weeklyEndDate. Every Sunday closes a week block with three average columns (whole week,
    ''' weekdays, weekend) and emits it. After the last week, a separate table shows two totals: one
    ''' for the requested days only and one for all days shown.
    ''' </summary>
    Private Function GenHourGroupReportByWeeklyReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                              ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                              ByVal dtReport As DataTable,
                                              ByVal dtShopData As DataTable,
                                              ByVal dtHourGroup As DataTable,
                                              ByVal startDate As Date,
                                              ByVal endDate As Date,
                                              ByVal weeklyStartDate As Date,
                                              ByVal weeklyEndDate As Date,
                                              ByVal GrayBGColor As String,
                                              ByVal AdminBGColor As String,
                                              ByVal langID As Integer,
                                              ByVal langPath As String) As String
        ' Set per day. Padding days outside startDate to endDate get GrayBGColor, and requested
        ' days get no color attribute.
        Dim bgColor As String
        Dim textClass = "smallText"
        Fm.FormatParam(FormatObject, langID, objCnn)
        Dim ci = New System.Globalization.CultureInfo(FormatObject.CultureString)
        Dim dt As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(SALEREPORTBYHOURGROUP_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, langPath)

        Dim langText As String = "lang" & langID
        Dim sb As New StringBuilder

        For k As Integer = 0 To dtShopData.Rows.Count - 1
            If k > 0 Then
                sb.Append("<tr bgColor=""white""></tr>")
            End If

            Dim strTotalPriceBuild As New StringBuilder
            Dim strTotalBillBuild As New StringBuilder
            Dim strTotalCustomerBuild As New StringBuilder
            Dim strAvgPerBillBuild As New StringBuilder
            Dim strAvgPerCustomerBuild As New StringBuilder
            Dim strAvgCustBillBuild As New StringBuilder
            Dim strDateBuild As New StringBuilder
            Dim strHourGroupBuild As New StringBuilder

            Call HourGroupReportByShop_InitialAllReportColumn(textClass,
                                                        ci,
                                                        dtShopData.Rows(k)("ProductLevelCode"),
                                                        dtShopData.Rows(k)("ProductLevelName"),
                                                        dt,
                                                        langText,
                                                        False,
                                                                strDateBuild, strHourGroupBuild,
                                                                strTotalPriceBuild, strTotalBillBuild, strTotalCustomerBuild,
                                                                strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)

            Dim strDateBuildText As String
            Dim saleDateSearchText As String
            Dim cntHourGroup As String
            Dim netPriceTotal As Decimal
            Dim QtyTC_Total As Integer
            Dim QtyCustomer_Total As Integer

            ' Keyed by (0, 0), so it ends up as a single entry that sums every group on every day
            ' walked, padding days included. It feeds the All Summary column.
            Dim grandHourGroupSummary As New List(Of HourGroupSaleSummaryByWeek_Data)

            ' Keyed by day of week and GroupID, and cleared after each Sunday. Within one week,
            ' each entry therefore holds a single day's value for one group.
            Dim avgAllWeek As New List(Of HourGroupSaleSummaryByWeek_Data)
            ' Also keyed by (0, 0), but only days inside the requested range are added. It feeds
            ' the dated Summary column.
            Dim oneWeekSummary As New List(Of HourGroupSaleSummaryByWeek_Data)

            ' weeklyStartDate is a Monday and weeklyEndDate is the day after a Sunday. The last
            ' day processed is therefore a Sunday, and the week-closing branch emits every day's
            ' column.
            Dim selectedDate As Date = weeklyStartDate
            While selectedDate < weeklyEndDate

                cntHourGroup = dtHourGroup.Rows.Count
                ' Unlike the by-shop layout, the caption puts the day name, formatted with the
                ' report culture, in front of the date.
                strDateBuildText = selectedDate.ToString("dddd", ci) & "  " & selectedDate.ToString(FormatObject.DateFormat, ci)
                strDateBuild.Append("<td align=""center"" colspan=""" & cntHourGroup & """ class=""" & textClass & """>" & strDateBuildText & "</td>")
                ' The upper bound is exclusive, matching endDate as given to the day loops
                ' elsewhere.
                If selectedDate >= startDate And selectedDate < endDate Then
                    bgColor = ""
                Else
                    bgColor = GrayBGColor
                End If

                For i As Integer = 0 To dtHourGroup.Rows.Count - 1
                    strHourGroupBuild.Append("<td align=""center"" class=""" & textClass & """>" & dtHourGroup.Rows(i)("GroupName") & "</td>")

                    saleDateSearchText = "GroupID = " & dtHourGroup.Rows(i)("GroupID") & _
                                " AND ProductLevelID = " & dtShopData.Rows(k)("ProductLevelID") & _
                                " AND " & "SaleDay = " & Microsoft.VisualBasic.Day(selectedDate) & _
                                " AND SaleMonth = " & Microsoft.VisualBasic.Month(selectedDate) & _
                                " AND SaleYear = " & selectedDate.Year

                    Dim foundRows() As DataRow
                    foundRows = dtReport.Select(saleDateSearchText)

                    If foundRows.Length = 0 Then
                        netPriceTotal = 0
                        QtyTC_Total = 0
                        QtyCustomer_Total = 0
                    Else
                        If Not IsDBNull(foundRows(0)("TotalCustomer")) Then
                            QtyCustomer_Total = foundRows(0)("TotalCustomer")
                        Else
                            QtyCustomer_Total = 0
                        End If

                        If Not IsDBNull(foundRows(0)("TotalBill")) Then
                            QtyTC_Total = foundRows(0)("TotalBill")
                        Else
                            QtyTC_Total = 0
                        End If

                        If Not IsDBNull(foundRows(0)("ReceiptPayPrice")) Then
                            netPriceTotal = foundRows(0)("ReceiptPayPrice")
                        Else
                            netPriceTotal = 0
                        End If
                    End If

                    If IsDBNull(dtHourGroup.Rows(i)("GroupName")) Then
                        dtHourGroup.Rows(i)("GroupName") = ""
                    End If
                    ' bgColor carries the gray marking for padding days into all six value cells
                    ' of this group.
                    Call HourGroupReportByShop_InsertTotalPriceBillAndAverage(textClass, bgColor, ci, False, _
                                                                               netPriceTotal, QtyTC_Total, QtyCustomer_Total, strTotalPriceBuild, _
                                                                               strTotalBillBuild, strTotalCustomerBuild, _
                                                                               strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)

                    ' selectedDate.DayOfWeek is stored as an integer from 0 for Sunday to 6 for
                    ' Saturday. The week-closing step below uses it to split weekdays from the
                    ' weekend.
                    Call HourGroupSaleSummaryByWeek_Data.UpdateOrInsertNewHourGroupByWeekSummary(avgAllWeek, selectedDate.DayOfWeek, _
                                                                                        dtHourGroup.Rows(i)("GroupID"), dtHourGroup.Rows(i)("GroupName"), _
                                                                                        QtyTC_Total, QtyCustomer_Total, netPriceTotal)

                    ' Only requested days count toward the dated Summary column. Padding days
                    ' still show in the table and in All Summary.
                    If selectedDate >= startDate And selectedDate < endDate Then
                        Call HourGroupSaleSummaryByWeek_Data.UpdateOrInsertNewHourGroupByWeekSummary(oneWeekSummary, 0, _
                                                                                         0, "", _
                                                                                       QtyTC_Total, QtyCustomer_Total, netPriceTotal)
                    End If

                    ' Groups and days collapse into one entry here, because both keys are always
                    ' 0.
                    Call HourGroupSaleSummaryByWeek_Data.UpdateOrInsertNewHourGroupByWeekSummary(grandHourGroupSummary, 0, _
                                                                                        0, "", _
                                                                                        QtyTC_Total, QtyCustomer_Total, netPriceTotal)
                Next

                ' Sunday is the last day of each block. This branch closes the current week, emits
                ' its rows and starts fresh builders for the next week.
                If selectedDate.DayOfWeek = DayOfWeek.Sunday Then
                    ' These are reset because they still hold the last cell's values. From here
                    ' they are reused as the whole-week totals.
                    netPriceTotal = 0
                    QtyTC_Total = 0
                    QtyCustomer_Total = 0
                    Dim netPriceTotalInDay As Decimal = 0
                    Dim QtyTC_TotalInDay As Integer = 0
                    Dim QtyCustomer_TotalInDay As Integer = 0
                    Dim netPriceTotalHoliday As Decimal = 0
                    Dim QtyTC_TotalHoliday As Integer = 0
                    Dim QtyCustomer_TotalHoliday As Integer = 0

                    ' Sums the week's entries into three sets: Saturday and Sunday, the other five
                    ' days, and all seven days.
                    For Each oneWeek As HourGroupSaleSummaryByWeek_Data In avgAllWeek
                        Select Case oneWeek.DayOfWeek
                            Case DayOfWeek.Sunday, DayOfWeek.Saturday
                                netPriceTotalHoliday += oneWeek.SalePrice
                                QtyTC_TotalHoliday += oneWeek.TotalBill
                                QtyCustomer_TotalHoliday += oneWeek.TotalCustomer
                            Case Else
                                netPriceTotalInDay += oneWeek.SalePrice
                                QtyTC_TotalInDay += oneWeek.TotalBill
                                QtyCustomer_TotalInDay += oneWeek.TotalCustomer
                        End Select
                        netPriceTotal += oneWeek.SalePrice
                        QtyTC_Total += oneWeek.TotalBill
                        QtyCustomer_Total += oneWeek.TotalCustomer
                    Next

                    cntHourGroup = 1

                    strDateBuildText = RetreiveLanguageText(dt, 24, langText, "Avg. One Week (Mon-Sun)")
                    strDateBuild.Append("<td align=""center""  colspan=""" & cntHourGroup & """ class=""" & textClass & """>" & strDateBuildText & "</td>")

                    ' An empty cell in the hour-group row keeps it aligned with the one-cell
                    ' average column in the date row.
                    strHourGroupBuild.Append("<td align=""center""  colspan=""" & cntHourGroup & """ class=""" & textClass & """>" & "" & "</td>")

                    ' The week totals are divided by 7. A week whose first days were padding still
                    ' divides by 7, because padding days are part of avgAllWeek.
                    Call HourGroupReportByShop_InsertAllWeekAveragePriceBill(textClass, "", ci, 7, _
                                                                               netPriceTotal, QtyTC_Total, QtyCustomer_Total, strTotalPriceBuild, _
                                                                               strTotalBillBuild, strTotalCustomerBuild, _
                                                                               strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)


                    cntHourGroup = 1

                    strDateBuildText = RetreiveLanguageText(dt, 25, langText, "Avg. WeekDay (Mon-Fri)")
                    strDateBuild.Append("<td align=""center""  colspan=""" & cntHourGroup & """ class=""" & textClass & """>" & strDateBuildText & "</td>")

                    strHourGroupBuild.Append("<td align=""center""  colspan=""" & cntHourGroup & """ class=""" & textClass & """>" & "" & "</td>")

                    ' The weekday totals are divided by 5 and the weekend totals below by 2. For
                    ' example, weekend sales of 900 show 450.00 per day.
                    Call HourGroupReportByShop_InsertAllWeekAveragePriceBill(textClass, "", ci, 5, _
                                                                               netPriceTotalInDay, QtyTC_TotalInDay, QtyCustomer_TotalInDay, strTotalPriceBuild, _
                                                                               strTotalBillBuild, strTotalCustomerBuild, _
                                                                               strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)


                    'Holiday
                    cntHourGroup = 1

                    strDateBuildText = RetreiveLanguageText(dt, 26, langText, "Avg. WeekEnd (Sat-Sun)")
                    strDateBuild.Append("<td align=""center""  colspan=""" & cntHourGroup & """ class=""" & textClass & """>" & strDateBuildText & "</td>")

                    strHourGroupBuild.Append("<td align=""center""  colspan=""" & cntHourGroup & """ class=""" & textClass & """>" & "" & "</td>")

                    Call HourGroupReportByShop_InsertAllWeekAveragePriceBill(textClass, "", ci, 2, _
                                                                               netPriceTotalHoliday, QtyTC_TotalHoliday, QtyCustomer_TotalHoliday, strTotalPriceBuild, _
                                                                               strTotalBillBuild, strTotalCustomerBuild, _
                                                                               strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)

                    'Force clear All Week Average
                    avgAllWeek.Clear()

                    ' The week block is emitted only here, so days after the last Sunday would
                    ' never appear. The week bounds from GetStartAndEndDateForWeeklyReport prevent
                    ' that.
                    strDateBuildText = "<tr bgColor=""" & AdminBGColor & """ class = ""tdHeader"">" & strDateBuild.ToString & "</tr>"
                    sb.Append(strDateBuildText)

                    sb.Append("<tr bgColor=""" & AdminBGColor & """ class = ""tdHeader"">" & strHourGroupBuild.ToString & "</tr>")


                    'Col Total Price
                    strDateBuildText = "<tr bgColor=""white"">" & strTotalPriceBuild.ToString & "</tr>"
                    sb.Append(strDateBuildText)

                    'Col Total Bill
                    strDateBuildText = "<tr bgColor=""white"">" & strTotalBillBuild.ToString & "</tr>"
                    sb.Append(strDateBuildText)

                    'Col Total Customer
                    strDateBuildText = "<tr bgColor=""white"">" & strTotalCustomerBuild.ToString & "</tr>"
                    sb.Append(strDateBuildText)

                    'AvgCustBill
                    strDateBuildText = "<tr bgColor=""white"">" & strAvgCustBillBuild.ToString & "</tr>"
                    sb.Append(strDateBuildText)

                    'AvgPerBill
                    strDateBuildText = "<tr bgColor=""white"">" & strAvgPerBillBuild.ToString & "</tr>"
                    sb.Append(strDateBuildText)

                    'AvgPerCustomer
                    strDateBuildText = "<tr bgColor=""white"">" & strAvgPerCustomerBuild.ToString & "</tr>"
                    sb.Append(strDateBuildText)


                    ' New builders for the next week. An empty code and name keep the first column
                    ' in place, so the next week starts with the same label layout but no shop
                    ' caption.
                    Call HourGroupReportByShop_InitialAllReportColumn(textClass,
                                                            ci,
                                                            "",
                                                            "",
                                                            dt,
                                                            langText,
                                                            False,
                                                                    strDateBuild, strHourGroupBuild,
                                                                    strTotalPriceBuild, strTotalBillBuild, strTotalCustomerBuild,
                                                                    strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)

                End If

                selectedDate = selectedDate.AddDays(1)
            End While

            ' Closes the table that holds this shop's week blocks. The summary for this shop
            ' follows in a separate table.
            sb.Append("</table>")

            ' True leaves out the shop column and leaves the label header cell blank. The value
            ' rows keep their captions.
            Call HourGroupReportByShop_InitialAllReportColumn(textClass,
                                                        ci,
                                                        "",
                                                        "",
                                                        dt,
                                                        langText,
                                                        True,
                                                                strDateBuild, strHourGroupBuild,
                                                                strTotalPriceBuild, strTotalBillBuild, strTotalCustomerBuild,
                                                                strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)

            ' Exactly two summary columns are built: index 0 for the requested days and index 1
            ' for every day shown, padding included.
            For l As Integer = 0 To 2 - 1
                If l = 0 Then

                    strDateBuildText = RetreiveLanguageText(dt, 20, langText, "Summary") & " "
                    ' The caption shows the last included day, endDate minus one day. A one-day
                    ' request shows a single date, while a longer one shows a range such as the
                    ' Wednesday through the Thursday.
                    If startDate = endDate.AddDays(-1) Then
                        strDateBuildText &= startDate.ToString(FormatObject.DateFormat, ci)
                    Else
                        strDateBuildText &= startDate.ToString(FormatObject.DateFormat, ci) & " - " & endDate.AddDays(-1).ToString(FormatObject.DateFormat, ci)
                    End If

                Else
                    ' Text entry 27 is used here, with the fallback " All Summary ".
                    strDateBuildText = RetreiveLanguageText(dt, 27, langText, " All Summary ") & " "
                End If
                strDateBuild.Append("<td align=""center"" class=""" & textClass & """>" & strDateBuildText & "</td>")

                strHourGroupBuild.Append("<td align=""center""  class=""" & textClass & """>" & "" & "</td>")

                ' Reset before each column, so the requested-days column and the all-days column
                ' are added up independently.
                netPriceTotal = 0
                QtyTC_Total = 0
                QtyCustomer_Total = 0
                If l = 0 Then
                    For Each summaryInfo As HourGroupSaleSummaryByWeek_Data In oneWeekSummary

                        netPriceTotal += summaryInfo.SalePrice
                        QtyTC_Total += summaryInfo.TotalBill
                        QtyCustomer_Total += summaryInfo.TotalCustomer

                    Next
                Else
                    For Each summaryInfo As HourGroupSaleSummaryByWeek_Data In grandHourGroupSummary

                        netPriceTotal += summaryInfo.SalePrice
                        QtyTC_Total += summaryInfo.TotalBill
                        QtyCustomer_Total += summaryInfo.TotalCustomer

                    Next
                End If

                ' True right-aligns these summary cells, and they use the normal per-bill and
                ' per-customer averages rather than per-day averages.
                Call HourGroupReportByShop_InsertTotalPriceBillAndAverage(textClass, "", ci, True, _
                                                                           netPriceTotal, QtyTC_Total, QtyCustomer_Total, strTotalPriceBuild, _
                                                                           strTotalBillBuild, strTotalCustomerBuild, _
                                                                           strAvgCustBillBuild, strAvgPerBillBuild, strAvgPerCustomerBuild)
            Next

            ' A new bordered table is opened for the summary columns after a line break. Only the
            ' date row and the six value rows go into it.
            sb.Append("<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")

            strDateBuildText = "<tr bgColor=""" & AdminBGColor & """ class = ""tdHeader"">" & strDateBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            'Col Total Price
            strDateBuildText = "<tr bgColor=""white"">" & strTotalPriceBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            'Col Total Bill
            strDateBuildText = "<tr bgColor=""white"">" & strTotalBillBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            'Col Total Customer
            strDateBuildText = "<tr bgColor=""white"">" & strTotalCustomerBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            'AvgCustBill
            strDateBuildText = "<tr bgColor=""white"">" & strAvgCustBillBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            'AvgPerBill
            strDateBuildText = "<tr bgColor=""white"">" & strAvgPerBillBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

            'AvgPerCustomer
            strDateBuildText = "<tr bgColor=""white"">" & strAvgPerCustomerBuild.ToString & "</tr>"
            sb.Append(strDateBuildText)

        Next

        ' Closes the summary table opened for the last shop.
        sb.Append("</table>")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Appends one cell to each of the six value rows. Customers per bill uses QtyFormat, and the
    ''' two money averages use CurrencyFormat. With 12 bills, 30 customers and a price of 1,200, the
    ''' cells show 2.5, 100.00 and 40.00 with the default formats.
    ''' </summary>
    Private Sub HourGroupReportByShop_InsertTotalPriceBillAndAverage(ByVal textClass As String, _
                                       ByVal bgColor As String, _
                                       ByVal ci As System.Globalization.CultureInfo, _
                                       ByVal isForGrandSummary As Boolean, _
                                       ByVal totalPrice As Decimal, _
                                       ByVal totalBill As Integer, _
                                       ByVal totalCustomer As Integer, _
                                       ByRef strTotalPriceBuild As StringBuilder, _
                                       ByRef strTotalBillBuild As StringBuilder, _
                                       ByRef strTotalCustomerBuild As StringBuilder, _
                                       ByRef strAvgCustBillBuild As StringBuilder, _
                                       ByRef strAvgPerBillBuild As StringBuilder, _
                                       ByRef strAvgPerCustomerBuild As StringBuilder)
        Dim str As String
        Dim avgCustBill As Decimal
        Dim align As String
        Dim bgColorStr As String = ""

        ' The attribute is added only when a color is given. By-shop cells and summary cells pass
        ' an empty string, and weekly padding days pass the gray color.
        If bgColor <> "" Then
            bgColorStr &= " bgColor = """ & bgColor & """"
        End If

        If Not isForGrandSummary Then
            align = "center"
        Else
            align = "right"
        End If
        strTotalPriceBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & totalPrice.ToString(FormatObject.CurrencyFormat, ci) & "</td>")
        strTotalBillBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & totalBill.ToString(FormatObject.QtyFormat, ci) & "</td>")
        strTotalCustomerBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & totalCustomer.ToString(FormatObject.QtyFormat, ci) & "</td>")

        ' Zero bills leave the customers-per-bill and price-per-bill cells blank rather than
        ' dividing by zero. Zero customers does the same for the price-per-customer cell.
        If totalBill = 0 Then
            str = ""
        Else
            ' Both operands are integers, but VB's / operator gives a fractional result. For
            ' example, 30 customers over 12 bills keeps 2.5 instead of truncating to 2.
            avgCustBill = totalCustomer / totalBill
            str = avgCustBill.ToString(FormatObject.QtyFormat, ci)
        End If
        strAvgCustBillBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & str & "</td>")

        If totalBill = 0 Then
            str = ""
        Else
            avgCustBill = totalPrice / totalBill
            str = avgCustBill.ToString(FormatObject.CurrencyFormat, ci)
        End If
        strAvgPerBillBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & str & "</td>")

        If totalCustomer = 0 Then
            str = ""
        Else
            avgCustBill = totalPrice / totalCustomer
            str = avgCustBill.ToString(FormatObject.CurrencyFormat, ci)
        End If
        strAvgPerCustomerBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & str & "</td>")
    End Sub

    ''' <summary>
    ''' Shows each total divided by the number of days, with the three per-bill and per-customer
    ''' average cells left blank. Bill and customer averages use CurrencyFormat here, not QtyFormat.
    ''' For example, 43 bills over 5 days shows 8.60 with the default CurrencyFormat.
    ''' </summary>
    Private Sub HourGroupReportByShop_InsertAllWeekAveragePriceBill(ByVal textClass As String, _
                               ByVal bgColor As String, _
                               ByVal ci As System.Globalization.CultureInfo, _
                               ByVal noDayForAvg As Integer, _
                               ByVal totalPrice As Decimal, _
                               ByVal totalBill As Integer, _
                               ByVal totalCustomer As Integer, _
                               ByRef strTotalPriceBuild As StringBuilder, _
                               ByRef strTotalBillBuild As StringBuilder, _
                               ByRef strTotalCustomerBuild As StringBuilder, _
                               ByRef strAvgCustBillBuild As StringBuilder, _
                               ByRef strAvgPerBillBuild As StringBuilder, _
                               ByRef strAvgPerCustomerBuild As StringBuilder)
        Dim str As String
        Dim avgPerDay As Decimal
        Dim align As String
        Dim bgColorStr As String = ""

        If bgColor <> "" Then
            bgColorStr &= " bgColor = """ & bgColor & """"
        End If

        align = "center"
        ' A zero day count is treated as 1, so the totals are shown unchanged instead of raising a
        ' division error. The callers here always pass 7, 5 or 2.
        If noDayForAvg = 0 Then
            noDayForAvg = 1
        End If
        avgPerDay = totalPrice / noDayForAvg
        strTotalPriceBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & avgPerDay.ToString(FormatObject.CurrencyFormat, ci) & "</td>")

        ' Integer division with / again keeps the fraction, which is why the bill and customer
        ' cells need a decimal format.
        avgPerDay = totalBill / noDayForAvg
        strTotalBillBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & avgPerDay.ToString(FormatObject.CurrencyFormat, ci) & "</td>")

        avgPerDay = totalCustomer / noDayForAvg
        strTotalCustomerBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & avgPerDay.ToString(FormatObject.CurrencyFormat, ci) & "</td>")

        ' The three ratio rows get empty cells so each row still has one cell per column and stays
        ' aligned with the header.
        str = ""
        strAvgCustBillBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & str & "</td>")
        strAvgPerBillBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & str & "</td>")
        strAvgPerCustomerBuild.Append("<td align=""" & align & """ " & bgColorStr & " class=""" & textClass & """>" & str & "</td>")

    End Sub

#End Region

    ''' <summary>
    ''' Replaces all eight builders through ByRef and writes the leading label columns. When not for
    ''' the grand summary, it writes a shop column (code over name, blank in the value rows) and
    ''' then a label column. The label column holds captions for the two header rows and the six
    ''' value rows. The fallback texts are used when the language table has no entry for the given
    ''' ID.
    ''' </summary>
    Private Sub HourGroupReportByShop_InitialAllReportColumn(ByVal textClass As String, _
                                               ByVal ci As System.Globalization.CultureInfo, _
                                               ByVal shopCode As String, _
                                               ByVal shopName As String, _
                                               ByVal dtSaleLangData As DataTable, _
                                               ByVal langText As String, _
                                               ByVal isForGrandSummary As Boolean, _
                                               ByRef strDateBuild As StringBuilder, _
                                               ByRef strHourGroupBuild As StringBuilder, _
                                               ByRef strTotalPriceBuild As StringBuilder, _
                                               ByRef strTotalBillBuild As StringBuilder, _
                                               ByRef strTotalCustomerBuild As StringBuilder, _
                                               ByRef strAvgCustBillBuild As StringBuilder, _
                                               ByRef strAvgPerBillBuild As StringBuilder, _
                                               ByRef strAvgPerCustomerBuild As StringBuilder)
        strDateBuild = New StringBuilder
        strHourGroupBuild = New StringBuilder
        strTotalPriceBuild = New StringBuilder
        strTotalBillBuild = New StringBuilder
        strTotalCustomerBuild = New StringBuilder
        strAvgPerBillBuild = New StringBuilder
        strAvgPerCustomerBuild = New StringBuilder
        strAvgCustBillBuild = New StringBuilder

        ' The shop column appears in the week and day blocks only. The grand summary table starts
        ' directly with the label column.
        If Not isForGrandSummary Then
            strDateBuild.Append("<td align=""left"" class=""" & textClass & """>" & shopCode & "</td>")
            strHourGroupBuild.Append("<td align=""left"" class=""" & textClass & """>" & shopName & "</td>")

            strTotalPriceBuild.Append("<td></td>")
            strTotalBillBuild.Append("<td></td>")
            strTotalCustomerBuild.Append("<td></td>")
            strAvgPerBillBuild.Append("<td></td>")
            strAvgPerCustomerBuild.Append("<td></td>")
            strAvgCustBillBuild.Append("<td></td>")

        End If

        If Not isForGrandSummary Then
            strDateBuild.Append("<td align=""left"" class=""" & textClass & """>" & RetreiveLanguageText(dtSaleLangData, 5, langText, "วันที่") & "</td>")
            strHourGroupBuild.Append("<td align=""left"" class=""" & textClass & """>" & RetreiveLanguageText(dtSaleLangData, 6, langText, "เวลา") & "</td>")
        Else
            strDateBuild.Append("<td align=""left"" class=""" & textClass & """>" & "" & "</td>")
            strHourGroupBuild.Append("<td align=""left"" class=""" & textClass & """>" & "" & "</td>")
        End If

        'Col Total Price
        strTotalPriceBuild.Append("<td align=""left"" class=""" & textClass & """>" & RetreiveLanguageText(dtSaleLangData, 7, langText, "จำนวนเงิน") & "</td>")

        'Col Total Bill
        strTotalBillBuild.Append("<td align=""left"" class=""" & textClass & """>" & RetreiveLanguageText(dtSaleLangData, 8, langText, "จำนวนบิล(TC)") & "</td>")

        'Col Total Customer
        strTotalCustomerBuild.Append("<td align=""left"" class=""" & textClass & """>" & RetreiveLanguageText(dtSaleLangData, 9, langText, "จำนวนลูกค้า") & "</td>")

        'Col AvgPerBill
        strAvgPerBillBuild.Append("<td align=""left"" class=""" & textClass & """>" & RetreiveLanguageText(dtSaleLangData, 17, langText, "Avg. Check") & "</td>")

        'Col AvgPerCustomer
        strAvgPerCustomerBuild.Append("<td align=""left"" class=""" & textClass & """>" & RetreiveLanguageText(dtSaleLangData, 18, langText, "Avg. Spending/Head") & "</td>")

        'Col AvgCustBill
        strAvgCustBillBuild.Append("<td align=""left"" class=""" & textClass & """>" & RetreiveLanguageText(dtSaleLangData, 19, langText, "Avg. Spending/Bills") & "</td>")
    End Sub
#End Region

#Region "Gen Report By Product"

    ''' <summary>
    ''' Builds one block per shop. Three header rows are followed by one row per dtProduct row and a
    ''' gray Summary row. The header rows hold captions, then hour group names, then column labels.
    ''' Each product row has five descriptive cells and then a quantity and a sale price cell for
    ''' every day and hour group. The fifth descriptive cell shows the average price per unit over
    ''' the whole range.
    ''' </summary>
    Private Function GenHourGroupReportByProductByShopReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                              ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                              ByVal dtReport As DataTable,
                                              ByVal dtShopData As DataTable,
                                              ByVal dtProduct As DataTable,
                                              ByVal dtHourGroup As DataTable,
                                              ByVal startDate As Date,
                                              ByVal endDate As Date,
                                              ByVal viewOption As Integer,
                                              ByVal GrayBGColor As String,
                                              ByVal AdminBGColor As String,
                                              ByVal langID As Integer,
                                              ByVal langPath As String) As String
        Dim summaryText As String
        Dim textClass = "smallText"
        Fm.FormatParam(FormatObject, langID, objCnn)
        Dim ci = New System.Globalization.CultureInfo(FormatObject.CultureString)
        Dim dt As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(SALEREPORTBYHOURGROUP_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, langPath)

        Dim langText As String = "lang" & langID
        Dim sb As New StringBuilder

        ' dtProduct is not split by shop. Every shop block lists all product rows, and the ShopID
        ' term in the row filter picks that shop's values.
        For k As Integer = 0 To dtShopData.Rows.Count - 1
            If k > 0 Then
                sb.Append("<tr bgColor=""white""></tr>")
            End If

            Dim strTopBuild As New StringBuilder
            Dim strTopBuild_2 As New StringBuilder
            Dim strTopBuild_3 As New StringBuilder

            ' The code cell spans one column and the name cell two. With the two-column period
            ' cell that makes five, matching the five label cells in the third header row.
            strTopBuild.Append("<td align=""center"" class=""" & textClass & """>" & dtShopData.Rows(k)("ProductLevelCode") & "</td>")
            strTopBuild.Append("<td align=""center"" class=""" & textClass & """ colspan = ""2"">" & dtShopData.Rows(k)("ProductLevelName") & "</td>")

            ' viewOption 1 shows the start date, 2 shows its month and year, 3 shows start through
            ' end, and any other value leaves the caption blank.
            Dim periodText As String
            Select Case viewOption
                Case 1
                    periodText = startDate.ToString(FormatObject.DateFormat, ci)
                Case 2
                    periodText = startDate.ToString("MMMM yyyy", ci)
                Case 3
                    periodText = startDate.ToString(FormatObject.DateFormat, ci) & " - " & endDate.ToString(FormatObject.DateFormat, ci)
                Case Else
                    periodText = ""
            End Select
            strTopBuild.Append("<td align=""center"" class=""" & textClass & """ colspan = ""2"">" & periodText & "</td>")
            ' A blank five-column cell keeps the hour group names in the second header row above
            ' the day columns.
            strTopBuild_2.Append("<td align=""center"" class=""" & textClass & """ colspan = ""5"">" & "" & "</td>")

            strTopBuild_3.Append("<td align=""center"" class=""" & textClass & """>" & RetreiveLanguageText(dt, 10, langText, "กลุ่ม") & "</td>")
            strTopBuild_3.Append("<td align=""center"" class=""" & textClass & """>" & RetreiveLanguageText(dt, 11, langText, "หมวด") & "</td>")
            strTopBuild_3.Append("<td align=""center"" class=""" & textClass & """>" & RetreiveLanguageText(dt, 12, langText, "รหัสสินค้า") & "</td>")
            strTopBuild_3.Append("<td align=""center"" class=""" & textClass & """>" & RetreiveLanguageText(dt, 13, langText, "ชื่อสินค้า") & "</td>")
            strTopBuild_3.Append("<td align=""center"" class=""" & textClass & """>" & RetreiveLanguageText(dt, 14, langText, "ราคา") & "</td>")


            Dim i As Integer
            ' Each hour group takes two columns per day, quantity and sale price. Each date cell
            ' therefore spans two times the group count, for example 6 with 3 groups.
            Dim columnsPerHourGroup As Integer = 2
            Dim hourGroupCount As Integer = dtHourGroup.Rows.Count

            ' One entry is added per day and hour group, in the same nested order that the product
            ' rows later walk. Each entry starts at zero and is filled through the index counter.
            ' It is declared inside the shop loop, so totals do not carry over between shops.
            Dim grandHourGroupSummary As New List(Of HourGroupSaleSummary_Data)

            Dim selectedDate As Date = startDate
            ' This loop only builds headers and the empty summary entries. The product rows walk
            ' the same days again below.
            While selectedDate < endDate
                summaryText = selectedDate.ToString(FormatObject.DateFormat, ci)

                strTopBuild.Append("<td align=""center"" colspan=""" & columnsPerHourGroup * hourGroupCount & """ class=""" & textClass & """>" & summaryText & "</td>")
                For i = 0 To dtHourGroup.Rows.Count - 1
                    strTopBuild_2.Append("<td align=""center"" colspan=""" & columnsPerHourGroup & """ class=""" & textClass & """>" & dtHourGroup.Rows(i)("GroupName") & "</td>")

                    strTopBuild_3.Append("<td align=""center"" class=""" & textClass & """>" & RetreiveLanguageText(dt, 15, langText, "Qty.") & "</td>")
                    strTopBuild_3.Append("<td align=""center"" class=""" & textClass & """>" & RetreiveLanguageText(dt, 16, langText, "SalePrice") & "</td>")

                    grandHourGroupSummary.Add(HourGroupSaleSummary_Data.NewHourGroupSummary(selectedDate, dtHourGroup.Rows(i)("GroupID"), 0, 0))

                Next
                selectedDate = selectedDate.AddDays(1)
            End While

            summaryText = "<tr bgColor=""" & AdminBGColor & """ class = ""tdHeader"">" & strTopBuild.ToString & "</tr>"
            sb.Append(summaryText)

            summaryText = "<tr bgColor=""" & AdminBGColor & """ class = ""tdHeader"">" & strTopBuild_2.ToString & "</tr>"
            sb.Append(summaryText)

            summaryText = "<tr bgColor=""" & AdminBGColor & """ class = ""tdHeader"">" & strTopBuild_3.ToString & "</tr>"
            sb.Append(summaryText)

            For n As Integer = 0 To dtProduct.Rows.Count - 1
                ' Extra filter terms built from this product's non-null descriptive columns. A
                ' null column adds no term and so matches any value in dtReport.
                Dim sumBySetChildQuery As String = ""
                Dim strNameDeptBuild As New StringBuilder

                If IsDBNull(dtProduct.Rows(n)("ProductGroupName")) Then
                    summaryText = ""
                Else
                    summaryText = dtProduct.Rows(n)("ProductGroupName")
                    ' Each value goes through ReplaceSuitableStringForSQL before being placed
                    ' between single quotes in the DataTable.Select filter.
                    sumBySetChildQuery &= " AND ProductGroupName = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtProduct.Rows(n)("ProductGroupName")) & "' "
                End If
                strNameDeptBuild.Append("<td align=""left"" class=""" & textClass & """>" & summaryText & "</td>")

                If IsDBNull(dtProduct.Rows(n)("ProductDeptName")) Then
                    summaryText = ""
                Else
                    summaryText = dtProduct.Rows(n)("ProductDeptName")
                    sumBySetChildQuery &= " AND ProductDeptName = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtProduct.Rows(n)("ProductDeptName")) & "' "
                End If
                strNameDeptBuild.Append("<td align=""left"" class=""" & textClass & """>" & summaryText & "</td>")

                If IsDBNull(dtProduct.Rows(n)("ProductCode")) Then
                    summaryText = "-"
                Else
                    summaryText = dtProduct.Rows(n)("ProductCode")
                    sumBySetChildQuery &= " AND ProductCode = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtProduct.Rows(n)("ProductCode")) & "' "
                End If
                strNameDeptBuild.Append("<td align=""left"" class=""" & textClass & """>" & summaryText & "</td>")


                ' The product name is trimmed before being shown and matched. An empty name adds
                ' no filter term.
                If Not IsDBNull(dtProduct.Rows(n)("ProductName")) Then
                    summaryText = Trim(dtProduct.Rows(n)("ProductName"))
                    If summaryText <> "" Then
                        sumBySetChildQuery &= " AND ProductName = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(summaryText) & "' "
                    End If
                Else
                    summaryText = ""
                End If
                ' OtherFoodName is used as the displayed name and filter only when there is no
                ' usable product name.
                If summaryText = "" And Not IsDBNull(dtProduct.Rows(n)("OtherFoodName")) Then
                    summaryText = dtProduct.Rows(n)("OtherFoodName")
                    If summaryText <> "" Then
                        sumBySetChildQuery &= " AND OtherFoodName = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(summaryText) & "' "
                    End If
                End If

                ' A negative ProductSetType adds one asterisk and a cancelled order status adds
                ' two. The set-type check comes first, so a cancelled set line shows one asterisk.
                If dtProduct.Rows(n)("ProductSetType") < 0 Then
                    summaryText &= "*"
                ElseIf dtProduct.Rows(n)("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                    summaryText &= "**"
                End If

                strNameDeptBuild.Append("<td align=""left"" class=""" & textClass & """>" & summaryText & "</td>")

                Dim qtySum As Decimal = 0
                Dim priceSum As Decimal = 0

                Dim bodyStr_2 As New StringBuilder

                ' index is reset for each product, so the walk below lines up again with entry 0
                ' of grandHourGroupSummary.
                Dim index As Integer = 0

                selectedDate = startDate
                While selectedDate < endDate

                    For i = 0 To dtHourGroup.Rows.Count - 1
                        ' Besides shop, group and day, the filter also matches this product row's
                        ' OrderStatusID and ProductSetType. Cancelled lines and set lines of the
                        ' same product are therefore counted in their own rows.
                        Dim saleDateSearchText As String = "GroupID = " & dtHourGroup.Rows(i)("GroupID") & _
                                                " AND ShopID = " & dtShopData.Rows(k)("ProductLevelID") & _
                                                " AND " & "SaleDay = " & Microsoft.VisualBasic.Day(selectedDate) & _
                                                " AND SaleMonth = " & Microsoft.VisualBasic.Month(selectedDate) & _
                                                " AND SaleYear = " & selectedDate.Year & _
                                                " AND " & "OrderStatusID = " & dtProduct.Rows(n)("OrderStatusID") & _
                                                " AND ProductSetType = " & dtProduct.Rows(n)("ProductSetType") & sumBySetChildQuery

                        Dim foundRows() As DataRow
                        foundRows = dtReport.Select(saleDateSearchText)

                        Dim SummaryAmount As Decimal
                        Dim SummarySalePrice As Decimal
                        Dim SummaryTotalPrice As Decimal
                        ' Only the first matching row is read. Unlike the by-shop layout, Amount
                        ' and SalePrice are converted without a DBNull check.
                        If foundRows.Length = 0 Then
                            SummaryTotalPrice = 0
                            SummaryAmount = 0
                            SummarySalePrice = 0
                        Else
                            SummaryAmount = foundRows(0)("Amount")
                            SummarySalePrice = foundRows(0)("SalePrice")

                            ' The price used for the average is TotalPrice for set lines and
                            ' cancelled lines, and TotalRetailPrice for all other lines.
                            If dtProduct.Rows(n)("ProductSetType") < 0 Then
                                SummaryTotalPrice = foundRows(0)("TotalPrice")
                            ElseIf dtProduct.Rows(n)("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                                SummaryTotalPrice = foundRows(0)("TotalPrice")
                            Else
                                SummaryTotalPrice = foundRows(0)("TotalRetailPrice")
                            End If
                        End If

                        ' Zero values show as a dash rather than a formatted zero.
                        If SummaryAmount = 0 Then
                            summaryText = "-"
                        Else
                            summaryText = Format(SummaryAmount, FormatObject.QtyFormat)
                        End If
                        bodyStr_2.Append("<td align=""right"" class=""" & textClass & """>" & summaryText & "</td>")

                        If SummarySalePrice = 0 Then
                            summaryText = "-"
                        Else
                            summaryText = Format(SummarySalePrice, FormatObject.CurrencyFormat)
                        End If
                        bodyStr_2.Append("<td align=""right"" class=""" & textClass & """>" & summaryText & "</td>")

                        ' index must follow the header loop's day-then-group order. With 2 days
                        ' and 3 groups, entries 0 to 2 are the first day and entries 3 to 5 the
                        ' second, so index 4 is the second day's second group. The entry is a
                        ' class instance, so the With block updates the list entry itself.
                        Dim tempSummary As HourGroupSaleSummary_Data = grandHourGroupSummary(index)

                        With tempSummary
                            .TotalAmount += SummaryAmount
                            .TotalPrice += SummarySalePrice
                        End With
                        index += 1

                        qtySum += SummaryAmount
                        ' priceSum uses TotalPrice or TotalRetailPrice, chosen above, while the
                        ' grand row sums the SalePrice column as displayed.
                        priceSum += SummaryTotalPrice
                    Next
                    selectedDate = selectedDate.AddDays(1)
                End While

                ' The price column is the chosen price total divided by the total quantity over
                ' all days and groups. For example, a price total of 200 over 4 units shows 50.00,
                ' and a quantity of 0 shows a dash.
                If qtySum = 0 Then
                    summaryText = "-"
                Else
                    summaryText = Format((priceSum / qtySum), FormatObject.CurrencyFormat)
                End If
                strNameDeptBuild.Append("<td align=""center"" class=""" & textClass & """>" & summaryText & "</td>")

                summaryText = "<tr bgColor=""white"">" & strNameDeptBuild.ToString & bodyStr_2.ToString & "</tr>"
                sb.Append(summaryText)
            Next

            'Grand Sum
            Dim bodyStrByDep_3 As New StringBuilder
            ' The leading cells span 3 columns, then a "Summary : " cell and an empty cell, which
            ' makes five. That matches the five descriptive columns of the product rows, so the
            ' totals line up under the day and group columns.
            summaryText = ""
            bodyStrByDep_3.Append("<td align=""left"" colspan = ""3"" class=""" & textClass & """>" & summaryText & "</td>")
            summaryText = "Summary : "
            bodyStrByDep_3.Append("<td align=""right"" class=""" & textClass & """>" & summaryText & "</td>")
            bodyStrByDep_3.Append("<td align=""left"" class=""" & textClass & """></td>")

            Dim bodyStrByDep_4 As New StringBuilder

            ' The list is walked in the order it was built, giving one quantity cell and one sale
            ' price cell per day and hour group, the same order as the header rows.
            For Each summaryInfo As HourGroupSaleSummary_Data In grandHourGroupSummary
                If summaryInfo.TotalAmount = 0 Then
                    summaryText = "-"
                Else
                    summaryText = Format(summaryInfo.TotalAmount, FormatObject.QtyFormat)
                End If
                bodyStrByDep_4.Append("<td align=""right"" class=""" & textClass & """>" & summaryText & "</td>")

                If summaryInfo.TotalPrice = 0 Then
                    summaryText = "-"
                Else
                    summaryText = Format(summaryInfo.TotalPrice, FormatObject.CurrencyFormat)
                End If
                bodyStrByDep_4.Append("<td align=""right"" class=""" & textClass & """>" & summaryText & "</td>")

            Next


            ' The grand row uses GrayBGColor to set it apart from the white product rows.
            summaryText = "<tr bgColor=""" & GrayBGColor & """ >" & bodyStrByDep_3.ToString & bodyStrByDep_4.ToString & "</tr>"
            sb.Append(summaryText)
        Next

        sb.Append("</table>")

        Return sb.ToString
    End Function

#End Region

#Region "Utility"
    ''' <summary>
    ''' Widens a range to whole Monday-to-Sunday weeks. It returns the Monday on or before startDate
    ''' and the day after the Sunday on or after endDate. endDate is the last included day, and the
    ''' returned end is exclusive.
    ''' </summary>
    Friend Sub GetStartAndEndDateForWeeklyReport(ByVal startDate As Date, ByVal endDate As Date, ByRef returnStartDate As Date, ByRef returnEndDate As Date)
        Dim diffStartDate As Integer
        Dim diffEndDate As Integer

        ' DayOfWeek counts Sunday as 0, so Sunday must step back 6 days to reach its Monday. For
        ' any other day, 1 minus its number gives the step: a Wednesday (3) moves back 2 days.
        If startDate.DayOfWeek = DayOfWeek.Sunday Then
            diffStartDate = -6
        Else
            diffStartDate = 1 - startDate.DayOfWeek
        End If
        returnStartDate = startDate.AddDays(diffStartDate)

        ' A Sunday end is already the end of its week. Any other day moves forward 7 minus its
        ' number, so a Thursday (4) moves forward 3 days to Sunday.
        If endDate.DayOfWeek = DayOfWeek.Sunday Then
            diffEndDate = 0
        Else
            diffEndDate = 7 - endDate.DayOfWeek
        End If
        ' The added day makes the end exclusive, so the day loop can stop at that Monday.
        returnEndDate = endDate.AddDays(diffEndDate).AddDays(1)
    End Sub

#End Region

    ''' <summary>
    ''' Running quantity and price totals for one day and hour group in the product layout.
    ''' Instances are created with zero totals and updated through list position, not by matching
    ''' SaleDate or HourGroupID.
    ''' </summary>
    Friend Class HourGroupSaleSummary_Data
        Public SaleDate As Date
        Public HourGroupID As Integer
        Public TotalAmount As Decimal
        Public TotalPrice As Decimal

        Public Shared Function NewHourGroupSummary(ByVal saleDate As Date, _
                                              ByVal groupID As Integer, _
                                              ByVal amount As Decimal, _
                                              ByVal totalPrice As Decimal _
                                              ) As HourGroupSaleSummary_Data
            Dim returnObj As New HourGroupSaleSummary_Data
            returnObj.SaleDate = saleDate
            returnObj.HourGroupID = groupID
            returnObj.TotalAmount = amount
            returnObj.TotalPrice = totalPrice

            Return returnObj
        End Function

    End Class

    ''' <summary>
    ''' Running bill, customer and price totals for one (DayOfWeek, HourGroupID) key. Callers pass 0
    ''' for either key to merge entries, for example (0, GroupID) for per-group totals or (0, 0) for
    ''' one overall total.
    ''' </summary>
    Friend Class HourGroupSaleSummaryByWeek_Data
        Public DayOfWeek As Integer
        Public HourGroupID As Integer
        Public HourGroupName As String

        Public TotalBill As Integer
        Public TotalCustomer As Integer
        Public SalePrice As Decimal

        Public Shared Function NewHourGroupByWeekSummary(ByVal dayOfWeek As Integer, _
                                             ByVal groupID As Integer, _
                                             ByVal groupName As String, _
                                             ByVal totalBill As Integer, _
                                             ByVal totalCustomer As Integer, _
                                             ByVal salePrice As Decimal) _
                                               As HourGroupSaleSummaryByWeek_Data
            Dim returnObj As New HourGroupSaleSummaryByWeek_Data
            returnObj.DayOfWeek = dayOfWeek
            returnObj.HourGroupID = groupID
            returnObj.HourGroupName = groupName
            returnObj.TotalBill = totalBill
            returnObj.TotalCustomer = totalCustomer
            returnObj.SalePrice = salePrice

            Return returnObj
        End Function

        ''' <summary>
        ''' Adds the values to the first entry whose day and group match, or appends a new entry
        ''' when none matches. An existing entry keeps the name it was created with, so a later
        ''' groupName for the same key is ignored. The search is linear over the list.
        ''' </summary>
        Public Shared Sub UpdateOrInsertNewHourGroupByWeekSummary(ByRef summaryList As List(Of HourGroupSaleSummaryByWeek_Data),
                                                       ByVal dayOfWeek As Integer,
                                             ByVal groupID As Integer, _
                                             ByVal groupName As String, _
                                             ByVal totalBill As Integer, _
                                             ByVal totalCustomer As Integer, _
                                             ByVal salePrice As Decimal)
            Dim updated As Boolean = False

            For Each Summary As HourGroupSaleSummaryByWeek_Data In summaryList
                ' Both keys must match. The two conditions are combined with And, which evaluates
                ' both sides, and that is harmless here because both are plain comparisons.
                If Summary.DayOfWeek = dayOfWeek And Summary.HourGroupID = groupID Then
                    With Summary
                        .SalePrice += salePrice
                        .TotalBill += totalBill
                        .TotalCustomer += totalCustomer
                    End With
                    updated = True
                    Exit For
                End If
            Next

            ' The new entry starts with this call's values, so the first call for a key and later
            ' updates add up to the same total.
            If Not updated Then
                summaryList.Add(NewHourGroupByWeekSummary(dayOfWeek, groupID, groupName, totalBill, totalCustomer, salePrice))
            End If

        End Sub
    End Class

End Module
