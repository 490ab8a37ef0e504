' Builds HTML table rows for sale-by-product reports from MySQL sale data.
' CreateSaleReportByProductReport prepares summary data first, then runs the report query, which
' also fills the shop table. It hands both tables to one of four generators, chosen by the
' by-department, all-shop and noodle flags. Each generator walks the ordered report rows once,
' plus one extra pass past the last row. On each pass it compares the row's group, department and
' product keys with the previous row's to decide when to write summary rows and new headers,
' rolling totals upward level by level. The all-shop generator keeps per-shop totals in lists of
' ByProductAllShopSummary_Data, merged by shop ID through AddOrUpdateAllShopSummary.
Imports System.Globalization

Module SaleByProductAndGroup
    ''' <summary>
    ''' Values for the percentage-column option. The generators only ever test for inequality with
    ''' DISPLAYPERCENTAGECOLUMN_NO, so any value other than 0, not just 1, turns on the Menu Mix and
    ''' Sale Mix share columns.
    ''' </summary>
    Friend Const DISPLAYPERCENTAGECOLUMN_NO As Integer = 0
    Friend Const DISPLAYPERCENTAGECOLUMN_YES As Integer = 1

    ''' <summary>
    ''' Entry point that returns the report body as an HTML string. It runs three steps in a fixed
    ''' order and records each step's name in errPosition, so a failure log says where it stopped.
    ''' The department flag is tested first and wins over the all-shop and noodle flags. The noodle
    ''' layout is reached only when the report is neither by department nor for all shops. Any
    ''' exception is logged with the step name and then thrown again, so the caller still receives
    ''' it.
    ''' </summary>
    Friend Function CreateSaleReportByProductReport( _
                                                ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                ByVal GrayBGColor As String, _
                                                ByVal AdminBGColor As String, _
                                                ByVal LangID As Integer, _
                                                ByVal startDate As String, _
                                                ByVal endDate As String, _
                                                ByVal groupOfShopID As String, _
                                                ByVal groupOfProductGroupID As String, _
                                                ByVal groupOfProductDeptID As String, _
                                                ByVal groupOfProduct As String, _
                                                ByVal reportForByProductDept As Boolean, _
                                                ByVal reportForAllShop As Boolean, _
                                                ByVal isGroupByDateforReportByProduct As Boolean, _
                                                ByVal displayPercentageColumnTypeForByProductReport As Integer, _
                                                ByVal displayForNoodle As Boolean, _
                                                ByVal LangPath As String _
                                            ) As String
        Dim dtReport As New DataTable
        Dim dtShopData As New DataTable
        ' Holds the name of the step now running; the catch block puts it in the logged message.
        Dim errPosition As String = ""
        Try
            errPosition = "Check And Prepare Data From PreGen Data"
            ' Runs before the report query, over the same shop group and date range that the query
            ' receives.
            PreGenDataSQL.PreGenSQL.PrepareSummaryDataForCreateSaleReport(dbUtil, objCnn, 1, PreGenDataSQL.PreGenSQL.SUMMARY_PRODUCT, groupOfShopID, startDate, endDate)

            errPosition = "Get Data From DB"
            ' Every generator finds group, department and product breaks by comparing a row with
            ' the one before it. The rows of one key must therefore be adjacent in dtReport, and
            ' the order the query returns decides how blocks and summaries are formed.
            dtReport = ReportSQL.SaleByProduct_CreateSaleByProductReport(dbUtil, objCnn, groupOfShopID, startDate, endDate, groupOfProductGroupID, _
                                                        groupOfProductDeptID, groupOfProduct, reportForByProductDept, isGroupByDateforReportByProduct, reportForAllShop, dtShopData)

            errPosition = "Generate Sale By Product"
            ' The query call replaces dtShopData (ByRef) with the shop rows that the generators
            ' read.
            If reportForByProductDept = False Then
                If reportForAllShop = True Then
                    ' The all-shop layout receives no date-grouping flag; it always prints one
                    ' line per product key, with a column set for each shop.
                    Return GenSaleReportByProductForAllShop(objCnn, GrayBGColor, AdminBGColor, dtReport, dtShopData, displayPercentageColumnTypeForByProductReport, LangID, LangPath)
                Else
                    If displayForNoodle = False Then
                        Return GenSaleReportByProduct(objCnn, GrayBGColor, AdminBGColor, dtReport, dtShopData, isGroupByDateforReportByProduct, displayPercentageColumnTypeForByProductReport, LangID, LangPath)
                    Else
                        Return GenSaleReportByProduct_ForNoodle(objCnn, GrayBGColor, AdminBGColor, dtReport, dtShopData, LangID, LangPath)
                    End If
                End If
            Else
                Return GenSaleReportByProductDept(objCnn, GrayBGColor, AdminBGColor, dtReport, dtShopData, reportForAllShop, LangID, LangPath)
            End If

        Catch ex As Exception
            ' ex.ToString carries the exception type, message and stack trace, so the logged text
            ' has full detail next to the step name.
            Dim errStr As String = "Sale Report By Product Error At Step : " & errPosition & " : " & ex.ToString
            ' Logged through the same connection used for the report, before the exception leaves
            ' this method.
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, errStr)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Single-shop product report. Each pass first closes the levels that ended with the previous
    ''' row, in the order product, department, group and grand total, then opens headers for levels
    ''' that start at this row, then writes the detail row and adds it to the product totals. Totals
    ''' cascade product to department to group to grand total, each set being reset right after it
    ''' is added upward. With percentages on, a group's quantity and net-sale totals are taken as
    ''' soon as the group starts, so every row can show its share of the group.
    ''' </summary>
    Private Function GenSaleReportByProduct( _
                                        ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                        ByVal GrayBGColor As String, _
                                        ByVal AdminBGColor As String, _
                                        ByVal dtReport As DataTable, _
                                        ByVal dtShopData As DataTable, _
                                        ByVal isGroupBySaleDate As Boolean, _
                                        ByVal displayPercentageColumnType As Integer, _
                                        ByVal LangID As Integer, _
                                        ByVal LangPath As String _
                                    ) As String
        ' This call comes before every read of FormatObject below, including CultureString on the
        ' next line and all the Format$ patterns.
        Fm.FormatParam(FormatObject, LangID, objCnn)
        ' Culture used only to turn SaleDate into text with FormatObject.DateFormat, so dates
        ' follow the report language rather than the server's culture.
        Dim newCIForDateFormat As New CultureInfo(FormatObject.CultureString)

        ' Get Language Information
        Dim dtLangBO As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(SALEBYPRODUCTGROUPNEW_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, LangPath)

        ' Column key for the language-text lookups; for example, LangID 2 gives "lang2".
        Dim strLanguageCode As String = "lang" & LangID

        Dim sb As New System.Text.StringBuilder()
        Dim styleName As String = "smallText"
        Dim groupName As String
        Dim groupCodeAndName As String = ""
        Dim deptName As String = ""
        Dim prodCodeAndName As String = ""
        ' Sentinel previous-row keys. The first row is compared against these, and since it is
        ' expected to differ, it opens group, department and product headers. The first pass
        ' forces all summary flags off, so nothing is summarised before any row has been added.
        Dim pID As Integer = -1
        Dim setT As Integer = -99
        Dim oStatus As Integer = -1
        Dim cgID As Integer = -1
        Dim cdID As Integer = -1
        Dim i As Integer
        Dim j As Integer
        Dim checkRow() As DataRow
        Dim addGroupSummaryHeader As Boolean
        Dim addDeptSummaryHeader As Boolean
        Dim addReportSummaryHeader As Boolean
        Dim addGrandSummaryHeader As Boolean
        Dim amountOfOneByProduct As Decimal
        Dim RVPOfOneByProduct As Decimal
        Dim costOfOneByProduct As Decimal
        Dim salePriceOfOneByProduct As Decimal
        Dim totalAmountOfSummaryGroup As Decimal
        Dim totalRVPOfSummaryGroup As Decimal
        Dim totalCostOfSummaryGroup As Decimal
        Dim totalSalePriceOfSummaryGroup As Decimal
        Dim totalAmountOfSummaryShop As Decimal
        Dim totalRVPOfSummaryShop As Decimal
        Dim totalCostOfSummaryShop As Decimal
        Dim totalSalePriceOfSummaryShop As Decimal
        Dim totalAmountOfGrandTotal As Decimal
        Dim totalRVPOfGrandTotal As Decimal
        Dim totalCostOfGrandTotal As Decimal
        Dim totalSalePriceOfGrandTotal As Decimal
        Dim amountOfTotalSaleProduct As Decimal
        Dim salePriceOfTotalSaleProduct As Decimal
        Dim RVPOfTotalSaleProduct As Decimal
        Dim costOfTotalSaleProduct As Decimal
        Dim aPercentageOfSummaryGroup As Decimal
        Dim aPercentageOfSummaryReportType As Decimal
        Dim aPercentage As Decimal
        Dim avgPricePerUnit As Decimal
        Dim discountValue As Decimal
        Dim retailPrice As Decimal
        Dim saleDateStr As String
        styleName = "smallText"
        ' Detail and summary rows both have 6 cells without percentages: a label, date or product
        ' cell and the values, with summary labels spanning the first 2. Percentages add 2 cells,
        ' so header cells span 8.
        Dim colspanInColumnHeader As Integer = 4 + 2
        Dim colspanForSummary As Integer = 2
        If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
            'Add ColSpan For Display % of Total Amount and Total Price
            colspanInColumnHeader = colspanInColumnHeader + 2
        End If
        ' Runs one pass past the last row (i = Rows.Count) so that the closing summaries of the
        ' final product, department, group and grand total get written. That pass exits before any
        ' row would be read at that index.
        For i = 0 To dtReport.Rows.Count
            ' No summaries on the first pass, since no row has been added yet.
            If i = 0 Then
                addGroupSummaryHeader = False
                addDeptSummaryHeader = False
                addReportSummaryHeader = False
                addGrandSummaryHeader = False
            ElseIf i = dtReport.Rows.Count Then
                addGroupSummaryHeader = True
                addDeptSummaryHeader = True
                addReportSummaryHeader = True
                addGrandSummaryHeader = True
            Else
                ' A product block is keyed by ProductID, OrderStatusID and ProductSetType
                ' together. The same product therefore forms separate blocks, and separate
                ' summaries, for cancelled lines and for each set type.
                If pID <> dtReport.Rows(i).Item("ProductID") _
                    Or oStatus <> dtReport.Rows(i).Item("OrderStatusID") _
                    Or setT <> dtReport.Rows(i).Item("ProductSetType") Then
                    addGroupSummaryHeader = True
                Else
                    addGroupSummaryHeader = False
                End If
                If cdID <> dtReport.Rows(i).Item("ProductDeptID") Then
                    addDeptSummaryHeader = True
                Else
                    addDeptSummaryHeader = False
                End If
                If cgID <> dtReport.Rows(i).Item("ProductGroupID") Then
                    addReportSummaryHeader = True
                Else
                    addReportSummaryHeader = False
                End If

                ' A grand summary is only wanted once, on the extra pass.
                addGrandSummaryHeader = False
            End If

            ' Closes the previous product block. The per-product summary row is written only when
            ' rows are grouped by sale date, but the block's totals move up to the department
            ' level in both cases.
            If addGroupSummaryHeader = True Then
                If isGroupBySaleDate = True Then
                    sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                    ' Text 13 from the language table, with "Summary" used when no translation is
                    ' found.
                    groupName = RetreiveLanguageText(dtLangBO, 13, strLanguageCode, "Summary")

                    sb.Append("<td colspan = " & colspanForSummary & " align=""right"" class=""" & styleName & """>" & groupName & "</td>")
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(amountOfOneByProduct, FormatObject.QtyFormat) & "</td>")
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(RVPOfOneByProduct, FormatObject.CurrencyFormat) & "</td>")
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(costOfOneByProduct, FormatObject.CurrencyFormat) & "</td>")
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(salePriceOfOneByProduct, FormatObject.CurrencyFormat) & "</td>")
                    If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                        ' A zero group total gives 0% instead of a division by zero. For example,
                        ' 2 of a group's 5 units gives 0.4, which PercentFormat then renders.
                        If amountOfTotalSaleProduct = 0 Then
                            aPercentage = 0
                        Else
                            aPercentage = amountOfOneByProduct / amountOfTotalSaleProduct
                        End If
                        sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")

                        If salePriceOfTotalSaleProduct = 0 Then
                            aPercentage = 0
                        Else
                            aPercentage = salePriceOfOneByProduct / salePriceOfTotalSaleProduct
                        End If
                        sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")
                    End If

                    sb.Append("</tr>")
                End If
                ' The product totals are added to the department totals before being zeroed;
                ' zeroing first would drop this product from the department summary.
                totalAmountOfSummaryGroup = totalAmountOfSummaryGroup + amountOfOneByProduct
                totalRVPOfSummaryGroup = totalRVPOfSummaryGroup + RVPOfOneByProduct
                totalCostOfSummaryGroup = totalCostOfSummaryGroup + costOfOneByProduct
                totalSalePriceOfSummaryGroup = totalSalePriceOfSummaryGroup + salePriceOfOneByProduct
                amountOfOneByProduct = 0
                RVPOfOneByProduct = 0
                costOfOneByProduct = 0
                salePriceOfOneByProduct = 0
            End If

            ' Department summary for the block just closed. The share denominators still hold the
            ' totals of the group these rows belong to, because a new group's totals are computed
            ' only after every summary for this pass has been written.
            If addDeptSummaryHeader = True Then
                sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                ' deptName still holds the name of the department being closed; the new
                ' department's name is read further down in this pass.
                groupName = RetreiveLanguageText(dtLangBO, 15, strLanguageCode, "Summary Dept :") & " " & deptName
                sb.Append("<td colspan = " & colspanForSummary & " align=""right"" class=""" & styleName & """>" & groupName & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalAmountOfSummaryGroup, FormatObject.QtyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalRVPOfSummaryGroup, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalCostOfSummaryGroup, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalSalePriceOfSummaryGroup, FormatObject.CurrencyFormat) & "</td>")
                If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                    If amountOfTotalSaleProduct = 0 Then
                        aPercentage = 0
                    Else
                        aPercentage = totalAmountOfSummaryGroup / amountOfTotalSaleProduct
                    End If
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")

                    If salePriceOfTotalSaleProduct = 0 Then
                        aPercentage = 0
                    Else
                        aPercentage = totalSalePriceOfSummaryGroup / salePriceOfTotalSaleProduct
                    End If
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")
                End If
                sb.Append("</tr>")

                ' Department totals fold into the group-level totals, which the names here call
                ' Shop, before they are reset.
                totalAmountOfSummaryShop = totalAmountOfSummaryShop + totalAmountOfSummaryGroup
                totalRVPOfSummaryShop = totalRVPOfSummaryShop + totalRVPOfSummaryGroup
                totalCostOfSummaryShop = totalCostOfSummaryShop + totalCostOfSummaryGroup
                totalSalePriceOfSummaryShop = totalSalePriceOfSummaryShop + totalSalePriceOfSummaryGroup
                ' The group-level share cells are built from running sums of per-row shares. The
                ' quantity shares summed in aPercentageOfSummaryGroup and the sale shares summed
                ' in aPercentageOfSummaryReportType are added into RVPOfTotalSaleProduct and
                ' costOfTotalSaleProduct, which the group summary row prints.
                RVPOfTotalSaleProduct = RVPOfTotalSaleProduct + aPercentageOfSummaryGroup
                costOfTotalSaleProduct = costOfTotalSaleProduct + aPercentageOfSummaryReportType

                totalAmountOfSummaryGroup = 0
                totalRVPOfSummaryGroup = 0
                totalCostOfSummaryGroup = 0
                totalSalePriceOfSummaryGroup = 0
                aPercentageOfSummaryGroup = 0
                aPercentageOfSummaryReportType = 0
            End If

            ' Group summary for the group just closed, labelled with the previous group's code and
            ' name. Its totals then move into the grand total and are reset for the next group.
            If addReportSummaryHeader = True Then
                sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                groupName = RetreiveLanguageText(dtLangBO, 14, strLanguageCode, "Summary Group :") & " " & groupCodeAndName
                sb.Append("<td colspan = " & colspanForSummary & " align=""right"" class=""" & styleName & """>" & groupName & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalAmountOfSummaryShop, FormatObject.QtyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalRVPOfSummaryShop, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalCostOfSummaryShop, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalSalePriceOfSummaryShop, FormatObject.CurrencyFormat) & "</td>")
                If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                    ' These cells print the summed per-row shares gathered through the department
                    ' summaries. For example, department shares of 0.4 and 0.6 give 1.0.
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(RVPOfTotalSaleProduct, FormatObject.PercentFormat) & "</td>")
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(costOfTotalSaleProduct, FormatObject.PercentFormat) & "</td>")
                End If
                sb.Append("</tr>")

                totalAmountOfGrandTotal = totalAmountOfGrandTotal + totalAmountOfSummaryShop
                totalRVPOfGrandTotal = totalRVPOfGrandTotal + totalRVPOfSummaryShop
                totalCostOfGrandTotal = totalCostOfGrandTotal + totalCostOfSummaryShop
                totalSalePriceOfGrandTotal = totalSalePriceOfGrandTotal + totalSalePriceOfSummaryShop
                totalAmountOfSummaryShop = 0
                totalRVPOfSummaryShop = 0
                totalCostOfSummaryShop = 0
                totalSalePriceOfSummaryShop = 0
            End If

            ' Reached only on the extra pass. The share cells are left empty because shares are
            ' computed only against per-group totals.
            If addGrandSummaryHeader = True Then
                sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                groupName = RetreiveLanguageText(dtLangBO, 27, strLanguageCode, "Grand Summary :")
                sb.Append("<td colspan = " & colspanForSummary & " align=""right"" class=""" & styleName & """>" & groupName & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalAmountOfGrandTotal, FormatObject.QtyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalRVPOfGrandTotal, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalCostOfGrandTotal, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalSalePriceOfGrandTotal, FormatObject.CurrencyFormat) & "</td>")
                If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                    sb.Append("<td align=""right"" class=""" & styleName & """></td>")
                    sb.Append("<td align=""right"" class=""" & styleName & """></td>")
                End If
                sb.Append("</tr>")

                ' Reset after printing, so the grand total covers exactly the rows of this call.
                totalAmountOfGrandTotal = 0
                totalRVPOfGrandTotal = 0
                totalCostOfGrandTotal = 0
                totalSalePriceOfGrandTotal = 0

            End If

            ' The extra pass ends here, after its summaries, since there is no row at index
            ' Rows.Count to read.
            If i = dtReport.Rows.Count Then
                Exit For
            End If

            ' A new group starts: write its header across every column and, with percentages on,
            ' sum Amount and SalePrice over every dtReport row of this group, found via Select, so
            ' each row can show its share.
            If cgID <> dtReport.Rows(i).Item("ProductGroupID") Then
                groupCodeAndName = dtReport.Rows(i).Item("ProductGroupCode") & " : " & dtReport.Rows(i).Item("ProductGroupName")
                sb.Append("<tr bgColor=""" & AdminBGColor & """ class=""tdHeader"" >")
                sb.Append("<td colspan = " & colspanInColumnHeader & " align=""left"" class=""" & styleName & """>" & groupCodeAndName & "</td>")

                If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                    ' For example, group rows with Amount 2 and 3 and SalePrice 100 and 150 give
                    ' totals of 5 and 250, so the first row shows 40% for both shares.
                    Dim filterStr As String = "ProductGroupID = " & dtReport.Rows(i).Item("ProductGroupID")
                    checkRow = dtReport.Select(filterStr)

                    ' RVPOfTotalSaleProduct and costOfTotalSaleProduct are zeroed here too,
                    ' because within a group they collect the summed shares printed in the group
                    ' summary.
                    amountOfTotalSaleProduct = 0
                    salePriceOfTotalSaleProduct = 0
                    RVPOfTotalSaleProduct = 0
                    costOfTotalSaleProduct = 0
                    For j = 0 To checkRow.Length - 1
                        amountOfTotalSaleProduct = amountOfTotalSaleProduct + checkRow(j).Item("Amount")
                        salePriceOfTotalSaleProduct = salePriceOfTotalSaleProduct + checkRow(j).Item("SalePrice")
                    Next
                End If      'End If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then

            End If  'End If cgID <> dtReport.Rows(i).Item("ProductGroupID") Then

            ' The department header is indented with four spaces to sit under the group header.
            If cdID <> dtReport.Rows(i).Item("ProductDeptID") Then
                sb.Append("<tr bgColor=""" & AdminBGColor & """ class=""tdHeader"" >")
                deptName = dtReport.Rows(i).Item("ProductDeptCode") & " : " & dtReport.Rows(i).Item("ProductDeptName")
                groupName = "    " & deptName
                sb.Append("<td colspan = " & colspanInColumnHeader & " align=""left"" class=""" & styleName & """>" & groupName & "</td>")

            End If

            ' When grouping by date, each product block gets its own header row and the detail
            ' rows show only the sale date. Otherwise the product name goes into the detail row
            ' itself.
            If isGroupBySaleDate = True Then
                If (pID <> dtReport.Rows(i).Item("ProductID")) Or oStatus <> dtReport.Rows(i).Item("OrderStatusID") Or setT <> dtReport.Rows(i).Item("ProductSetType") Then
                    sb.Append("<tr bgColor=""" & AdminBGColor & """ class=""tdHeader"" >")
                    prodCodeAndName = dtReport.Rows(i).Item("ProductCode") & " : " & dtReport.Rows(i).Item("ProductName")
                    ' Cancelled lines are prefixed with "* " and lines with a negative
                    ' ProductSetType with "**". A cancelled line gets only "* ", even when its set
                    ' type is negative.
                    If dtReport.Rows(i).Item("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                        prodCodeAndName = "* " & prodCodeAndName
                    ElseIf dtReport.Rows(i).Item("ProductSetType") < 0 Then
                        prodCodeAndName = "**" & prodCodeAndName
                    End If

                    groupName = "          " & prodCodeAndName
                    sb.Append("<td colspan = " & colspanInColumnHeader & " align=""left"" class=""" & styleName & """>" & groupName & "</td>")

                End If
            End If

            ' Retail value: cancelled lines and lines with ProductSetType of 0 or more use
            ' TotalRetailPrice, and the remaining lines, with a negative set type, use TotalPrice.
            If dtReport.Rows(i).Item("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                retailPrice = CDec(dtReport.Rows(i).Item("TotalRetailPrice"))
            Else
                If dtReport.Rows(i).Item("ProductSetType") >= 0 Then
                    retailPrice = CDec(dtReport.Rows(i).Item("TotalRetailPrice"))
                Else
                    retailPrice = CDec(dtReport.Rows(i).Item("TotalPrice"))
                End If
            End If
            ' The average unit price is retail divided by Amount; for example, 120 / 3 = 40. A
            ' zero Amount gives 0 instead of a division error.
            If dtReport.Rows(i).Item("Amount") = 0 Then
                avgPricePerUnit = 0
            Else
                avgPricePerUnit = CDec(retailPrice / dtReport.Rows(i).Item("Amount"))
            End If
            ' Discount is retail less net sale; for example, 120 - 100 = 20. This discount is what
            ' the cost totals accumulate.
            discountValue = CDec(retailPrice - dtReport.Rows(i).Item("SalePrice"))

            sb.Append("<tr bgColor=""white"">")

            If isGroupBySaleDate = True Then
                ' SaleDate is assigned straight to a Date, so this layout expects a date value in
                ' that column for every row.
                Dim saleDate As Date = dtReport.Rows(i).Item("SaleDate")
                saleDateStr = saleDate.ToString(FormatObject.DateFormat, newCIForDateFormat)
                sb.Append("<td align=""center"" class=""" & styleName & """>" & saleDateStr & "</td>")
            Else
                prodCodeAndName = dtReport.Rows(i).Item("ProductCode") & " : " & dtReport.Rows(i).Item("ProductName")
                Select Case dtReport.Rows(i).Item("OrderStatusID")
                    Case POSDBSQLFront.OrderDetailStatus.CANCEL
                        prodCodeAndName = "* " & prodCodeAndName
                    Case Else
                        If dtReport.Rows(i).Item("ProductSetType") < 0 Then
                            prodCodeAndName = "**" & prodCodeAndName
                        End If
                End Select
                groupName = "          " & prodCodeAndName
                sb.Append("<td align=""left"" class=""" & styleName & """>" & groupName & "</td>")
            End If

            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(avgPricePerUnit, FormatObject.CurrencyFormat) & "</td>")

            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(dtReport.Rows(i).Item("Amount"), FormatObject.QtyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(retailPrice, FormatObject.CurrencyFormat) & "</td>")

            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(discountValue, FormatObject.CurrencyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(dtReport.Rows(i).Item("SalePrice"), FormatObject.CurrencyFormat) & "</td>")

            If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                If amountOfTotalSaleProduct = 0 Then
                    aPercentage = 0
                Else
                    ' The row's share of its group quantity; for example, 3 of 5 units gives 0.6.
                    ' It is also added to the running sum that feeds the department and group
                    ' share cells.
                    aPercentage = dtReport.Rows(i).Item("Amount") / amountOfTotalSaleProduct
                End If
                aPercentageOfSummaryGroup = aPercentageOfSummaryGroup + aPercentage
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")

                If salePriceOfTotalSaleProduct = 0 Then
                    aPercentage = 0
                Else
                    aPercentage = dtReport.Rows(i).Item("SalePrice") / salePriceOfTotalSaleProduct
                End If
                ' The sale share is summed the same way; for example, 150 of 250 gives 0.6.
                aPercentageOfSummaryReportType = aPercentageOfSummaryReportType + aPercentage
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")

            End If

            sb.Append("</tr>")

            ' Detail values feed the product totals only after the row is written. The product's
            ' summary is written on a later pass, once that pass sees the key change.
            amountOfOneByProduct = amountOfOneByProduct + dtReport.Rows(i).Item("Amount")
            RVPOfOneByProduct = RVPOfOneByProduct + retailPrice
            costOfOneByProduct = costOfOneByProduct + discountValue
            salePriceOfOneByProduct = salePriceOfOneByProduct + dtReport.Rows(i).Item("SalePrice")

            ' Remember this row's keys; the next pass compares against them to detect breaks.
            cgID = dtReport.Rows(i).Item("ProductGroupID")
            cdID = dtReport.Rows(i).Item("ProductDeptID")
            pID = dtReport.Rows(i).Item("ProductID")
            oStatus = dtReport.Rows(i).Item("OrderStatusID")
            setT = dtReport.Rows(i).Item("ProductSetType")
        Next

        ' Only the closing tag is appended here; the returned text begins directly with rows.
        sb.Append("</table>")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' All-shop product report: one line per product key, with Qty and Net Price cells for each
    ''' shop in dtShopData followed by an All Shop set. It writes two header rows first, then loops
    ''' like the single-shop report, but each total is a list of per-shop entries. Product lines add
    ''' into SummaryTotalGroup, department summaries fold that list into SummaryTotalReportType, and
    ''' group summaries fold that into totalGrandTotal. Each printed line gathers its shop cells by
    ''' selecting matching rows and marking them in AlreadyProcess, so later rows with the same key
    ''' are skipped.
    ''' </summary>
    Private Function GenSaleReportByProductForAllShop( _
                                            ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                            ByVal GrayBGColor As String, _
                                            ByVal AdminBGColor As String, _
                                            ByVal dtReport As DataTable, _
                                            ByVal dtShopData As DataTable, _
                                            ByVal displayPercentageColumnType As Integer, _
                                            ByVal LangID As Integer, _
                                            ByVal LangPath As String _
                                    ) As String
        Fm.FormatParam(FormatObject, LangID, objCnn)

        ' Get Language Information
        Dim dtLangBO As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(SALEBYPRODUCTGROUPNEW_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, LangPath)

        Dim strLanguageCode As String = "lang" & LangID

        Dim sb As New System.Text.StringBuilder()
        Dim strGroupNetPrice As System.Text.StringBuilder
        Dim styleName As String = "smallText"
        Dim cellText As String
        Dim groupCodeAndName As String = ""
        Dim deptName As String = ""
        Dim prodCodeAndName As String = ""
        Dim pID As Integer = -1
        Dim setT As Integer = -99
        Dim oStatus As Integer = -1
        Dim cgID As Integer = -1
        Dim cdID As Integer = -1
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim checkRow() As DataRow
        Dim summaryBranchTotal As ByProductAllShopSummary_Data

        styleName = "smallText"
        ' Columns: product and average price, 2 per shop and 2 for All Shop, with percentages
        ' adding 2 more per shop and for All Shop. For example, 3 shops give 2 + 6 + 2 = 10
        ' columns, or 10 + 8 = 18 with percentages.
        Dim colspanForGroupHeader As Integer = 2 + dtShopData.Rows.Count * 2 + 2
        Dim colspanForSummary As Integer = 2
        ' Span of each shop's name cell in the first header row: Qty and Net Price, plus Menu Mix
        ' and Sale Mix when percentages are on.
        Dim colspanInColumnHeader As Integer = 2
        If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
            colspanForGroupHeader = colspanForGroupHeader + (dtShopData.Rows.Count * 2 + 2)
            'Set colspanInColumnHeader for Header Column for Shop: add 2 more header for percentage
            colspanInColumnHeader = colspanInColumnHeader + 2
        End If

        ' Two header rows: the first carries the shop names, each spanning its columns, and the
        ' second the captions beneath them.
        Dim sbColumnHeader1 As String = "<tr>"
        Dim sbColumnHeader2 As String = "<tr>"
        ' The two empty cells sit over the Product and Avg. Price/Unit captions of the second row.
        sbColumnHeader1 = sbColumnHeader1 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"
        sbColumnHeader1 = sbColumnHeader1 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"
        sbColumnHeader2 = sbColumnHeader2 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & BackOfficeReport.GetLanguageText(dtLangBO, 7, strLanguageCode, "Product") & "</td>"
        sbColumnHeader2 = sbColumnHeader2 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & BackOfficeReport.GetLanguageText(dtLangBO, 26, strLanguageCode, "Avg. Price/Unit") & "</td>"

        For i = 0 To dtShopData.Rows.Count - 1
            ' The shop caption comes from ProductLevelName, and the same shop is later matched
            ' through ProductLevelID.
            Dim shopName As String = dtShopData.Rows(i).Item("ProductLevelName")
            sbColumnHeader1 = sbColumnHeader1 & "<td align=""center"" colspan= """ & colspanInColumnHeader & """ class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & shopName & "</td>"
            sbColumnHeader2 = sbColumnHeader2 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & BackOfficeReport.GetLanguageText(dtLangBO, 9, strLanguageCode, "Qty.") & "</td>"
            sbColumnHeader2 = sbColumnHeader2 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & BackOfficeReport.GetLanguageText(dtLangBO, 12, strLanguageCode, "Net Price") & "</td>"
            If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                sbColumnHeader2 = sbColumnHeader2 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & BackOfficeReport.GetLanguageText(dtLangBO, 28, strLanguageCode, "Menu Mix") & "</td>"
                sbColumnHeader2 = sbColumnHeader2 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & BackOfficeReport.GetLanguageText(dtLangBO, 29, strLanguageCode, "Sale Mix") & "</td>"
            End If
        Next
        '2019-03-26: Add All Shop after Report Data for all Shop
        If dtShopData.Rows.Count > 0 Then
            ' The All Shop header set is added only when there is at least one shop, matching the
            ' product lines, which add All Shop cells under the same condition.
            Dim shopName As String = BackOfficeReport.GetLanguageText(dtLangBO, 19, strLanguageCode, "All Shop")
            sbColumnHeader1 = sbColumnHeader1 & "<td align=""center"" colspan= """ & colspanInColumnHeader & """ class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & shopName & "</td>"
            sbColumnHeader2 = sbColumnHeader2 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & BackOfficeReport.GetLanguageText(dtLangBO, 9, strLanguageCode, "Qty.") & "</td>"
            sbColumnHeader2 = sbColumnHeader2 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & BackOfficeReport.GetLanguageText(dtLangBO, 12, strLanguageCode, "Net Price") & "</td>"
            If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                sbColumnHeader2 = sbColumnHeader2 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & BackOfficeReport.GetLanguageText(dtLangBO, 28, strLanguageCode, "Menu Mix") & "</td>"
                sbColumnHeader2 = sbColumnHeader2 & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & BackOfficeReport.GetLanguageText(dtLangBO, 29, strLanguageCode, "Sale Mix") & "</td>"
            End If
        End If

        sbColumnHeader1 = sbColumnHeader1 & "</tr>"
        sbColumnHeader2 = sbColumnHeader2 & "</tr>"
        sb.Append(sbColumnHeader1)
        sb.Append(sbColumnHeader2)

        Dim totalAmountBranch As New List(Of ByProductAllShopSummary_Data)  'Total sale of each shop for the current Group
        Dim SummaryTotalReportType As New List(Of ByProductAllShopSummary_Data) 'Current total sale column for the current Group
        Dim SummaryTotalGroup As New List(Of ByProductAllShopSummary_Data)  'Current total sale column for the current Dept
        Dim totalGrandTotal As New List(Of ByProductAllShopSummary_Data)    'Current total sale column for the Grand Summary
        Dim addDeptSummaryHeader As Boolean
        Dim addReportSummaryHeader As Boolean
        Dim addGrandSummaryHeader As Boolean
        Dim aPercentage As Decimal
        Dim avgPricePerUnit As Decimal
        Dim amountOfOneByProduct As Decimal
        Dim RVPOfOneByProduct As Decimal
        Dim salePriceOfOneByProduct As Decimal
        Dim amountOfTotalSaleProduct As Decimal
        Dim salePriceOfTotalSaleProduct As Decimal
        Dim retailPrice As Decimal
        ' Same extra pass as the single-shop report. There is no product-level summary flag,
        ' because each product key prints as a single line.
        For i = 0 To dtReport.Rows.Count
            If i = 0 Then
                addDeptSummaryHeader = False
                addReportSummaryHeader = False
                addGrandSummaryHeader = False
            ElseIf i = dtReport.Rows.Count Then
                addDeptSummaryHeader = True
                addReportSummaryHeader = True
                addGrandSummaryHeader = True
            Else
                If cdID <> dtReport.Rows(i).Item("ProductDeptID") Then
                    addDeptSummaryHeader = True
                Else
                    addDeptSummaryHeader = False
                End If
                If cgID <> dtReport.Rows(i).Item("ProductGroupID") Then
                    addReportSummaryHeader = True
                Else
                    addReportSummaryHeader = False
                End If

                addGrandSummaryHeader = False
            End If

            ' Department summary. It prints the entries of SummaryTotalGroup in the order they
            ' were added, which is dtShopData order and then All Shop, so the cells line up under
            ' the headers. Shares use the group totals in totalAmountBranch at the same index,
            ' which still belong to this department's group because new group totals are built
            ' later in the pass.
            If addDeptSummaryHeader = True Then
                sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                ' deptName still names the department being closed, since the new name is read
                ' only further down.
                cellText = RetreiveLanguageText(dtLangBO, 15, strLanguageCode, "Summary Dept :") & " " & deptName
                sb.Append("<td colspan = " & colspanForSummary & " align=""right"" class=""" & styleName & """>" & cellText & "</td>")

                For j = 0 To SummaryTotalGroup.Count - 1
                    summaryBranchTotal = SummaryTotalGroup(j)
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(summaryBranchTotal.TotalAmount, FormatObject.QtyFormat) & "</td>")
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(summaryBranchTotal.TotalSalePrice, FormatObject.CurrencyFormat) & "</td>")
                    If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                        ' The index j pairs a department entry with the group total at the same
                        ' position, so both lists must have been built in the same shop order.
                        If totalAmountBranch(j).TotalAmount = 0 Then
                            aPercentage = 0
                        Else
                            aPercentage = summaryBranchTotal.TotalAmount / totalAmountBranch(j).TotalAmount
                        End If
                        sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")

                        If totalAmountBranch(j).TotalSalePrice = 0 Then
                            aPercentage = 0
                        Else
                            aPercentage = summaryBranchTotal.TotalSalePrice / totalAmountBranch(j).TotalSalePrice
                        End If
                        sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")
                    End If
                    ' Each shop's department total is merged by shop ID into the group-level list,
                    ' including the All Shop entry with ID 0.
                    ByProductAllShopSummary_Data.AddOrUpdateAllShopSummary(SummaryTotalReportType, summaryBranchTotal.ShopID, summaryBranchTotal.ShopName, summaryBranchTotal.TotalAmount, summaryBranchTotal.TotalSalePrice)
                Next
                sb.Append("</tr>")

                ' A fresh list lets the next department start from zero, while the group-level
                ' list keeps the folded values.
                SummaryTotalGroup = New List(Of ByProductAllShopSummary_Data)
            End If

            ' Group summary, labelled with the previous group's code and name. Its entries are
            ' already per shop, because department summaries folded them in by shop ID.
            If addReportSummaryHeader = True Then
                sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                cellText = RetreiveLanguageText(dtLangBO, 14, strLanguageCode, "Summary Group :") & " " & groupCodeAndName
                sb.Append("<td colspan = " & colspanForSummary & " align=""right"" class=""" & styleName & """>" & cellText & "</td>")

                For j = 0 To SummaryTotalReportType.Count - 1
                    summaryBranchTotal = SummaryTotalReportType(j)
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(summaryBranchTotal.TotalAmount, FormatObject.QtyFormat) & "</td>")
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(summaryBranchTotal.TotalSalePrice, FormatObject.CurrencyFormat) & "</td>")

                    If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                        If totalAmountBranch(j).TotalAmount = 0 Then
                            aPercentage = 0
                        Else
                            aPercentage = summaryBranchTotal.TotalAmount / totalAmountBranch(j).TotalAmount
                        End If
                        sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")

                        If totalAmountBranch(j).TotalSalePrice = 0 Then
                            aPercentage = 0
                        Else
                            aPercentage = summaryBranchTotal.TotalSalePrice / totalAmountBranch(j).TotalSalePrice
                        End If
                        sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")
                    End If

                    ' Merged by shop ID into the grand-total list before the group list is
                    ' replaced.
                    ByProductAllShopSummary_Data.AddOrUpdateAllShopSummary(totalGrandTotal, summaryBranchTotal.ShopID, summaryBranchTotal.ShopName, summaryBranchTotal.TotalAmount, summaryBranchTotal.TotalSalePrice)

                Next
                sb.Append("</tr>")

                ' Replaced so that the next group's summary counts only its own departments.
                SummaryTotalReportType = New List(Of ByProductAllShopSummary_Data)
            End If

            If addGrandSummaryHeader = True Then
                sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                cellText = RetreiveLanguageText(dtLangBO, 27, strLanguageCode, "Grand Summary :")
                sb.Append("<td colspan = " & colspanForSummary & " align=""right"" class=""" & styleName & """>" & cellText & "</td>")

                ' totalGrandTotal holds one entry per shop plus All Shop, in the order first
                ' added. Share cells stay empty at this level because shares exist only against
                ' group totals.
                For Each totalData As ByProductAllShopSummary_Data In totalGrandTotal
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalData.TotalAmount, FormatObject.QtyFormat) & "</td>")
                    sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalData.TotalSalePrice, FormatObject.CurrencyFormat) & "</td>")

                    If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                        sb.Append("<td align=""right"" class=""" & styleName & """></td>")
                        sb.Append("<td align=""right"" class=""" & styleName & """></td>")
                    End If
                Next
                sb.Append("</tr>")
                ' Cleared after printing, like the other lists, so the grand total covers only
                ' this call.
                totalGrandTotal = New List(Of ByProductAllShopSummary_Data)
            End If

            If i = dtReport.Rows.Count Then
                Exit For
            End If

            ' New group header spanning every column. With percentages on, totalAmountBranch is
            ' rebuilt for this group: one entry per shop with its summed Amount and SalePrice,
            ' then an All Shop entry with the sum over shops. Later code reads the list by shop
            ' index j and takes its last entry as All Shop, so positions must follow dtShopData
            ' row order.
            If cgID <> dtReport.Rows(i).Item("ProductGroupID") Then
                groupCodeAndName = dtReport.Rows(i).Item("ProductGroupCode") & " : " & dtReport.Rows(i).Item("ProductGroupName")
                sb.Append("<tr bgColor=""" & AdminBGColor & """ class=""tdHeader"" >")
                sb.Append("<td colspan = " & colspanForGroupHeader & " align=""left"" class=""" & styleName & """>" & groupCodeAndName & "</td>")

                If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                    totalAmountBranch = New List(Of ByProductAllShopSummary_Data)
                    ' For example, if shop A's rows sum to 5 units and 250 and shop B's to 3 units
                    ' and 90, the list becomes A(5, 250), B(3, 90), All Shop(8, 340).
                    For j = 0 To dtShopData.Rows.Count - 1
                        amountOfTotalSaleProduct = 0
                        salePriceOfTotalSaleProduct = 0
                        ' This reuses cellText as the Select filter: the current shop's rows in
                        ' the current group.
                        cellText = "ProductLevelID = " & dtShopData.Rows(j).Item("ProductLevelID") & " AND " & " ProductGroupID = " & dtReport.Rows(i).Item("ProductGroupID")
                        ' Select returns every row of this shop in the current group, across all
                        ' products, order statuses and set types.
                        checkRow = dtReport.Select(cellText)
                        For k = 0 To checkRow.Length - 1
                            amountOfTotalSaleProduct = amountOfTotalSaleProduct + checkRow(k).Item("Amount")
                            salePriceOfTotalSaleProduct = salePriceOfTotalSaleProduct + checkRow(k).Item("SalePrice")
                        Next
                        'Add Data to store the Summary for this group
                        ByProductAllShopSummary_Data.AddOrUpdateAllShopSummary(totalAmountBranch, dtShopData.Rows(j).Item("ProductLevelID"), dtShopData.Rows(j).Item("ProductLevelName"), amountOfTotalSaleProduct, salePriceOfTotalSaleProduct)
                    Next
                    If dtShopData.Rows.Count > 0 Then
                        'For Grand Total All Shop
                        amountOfTotalSaleProduct = 0
                        salePriceOfTotalSaleProduct = 0
                        ' The All Shop totals are the sum of the per-shop entries just built, so
                        ' they match the sum of the shop columns.
                        For k = 0 To totalAmountBranch.Count - 1
                            amountOfTotalSaleProduct = amountOfTotalSaleProduct + totalAmountBranch(k).TotalAmount
                            salePriceOfTotalSaleProduct = salePriceOfTotalSaleProduct + totalAmountBranch(k).TotalSalePrice
                        Next
                        ' Shop ID 0 marks the All Shop entry. Entries merge by ID, so shops are
                        ' expected to use other ProductLevelIDs to keep separate positions.
                        ByProductAllShopSummary_Data.AddOrUpdateAllShopSummary(totalAmountBranch, 0, "All Shop", amountOfTotalSaleProduct, salePriceOfTotalSaleProduct)
                    End If  'End If dtShopData.Rows.Count > 0 Then
                End If      'End If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then

            End If  'End If cgID <> dtReport.Rows(i).Item("ProductGroupID") Then

            ' The department header only needs the department to change; it spans all columns,
            ' including the shop sets.
            If cdID <> dtReport.Rows(i).Item("ProductDeptID") Then
                sb.Append("<tr bgColor=""" & AdminBGColor & """ class=""tdHeader"" >")
                deptName = dtReport.Rows(i).Item("ProductDeptCode") & " : " & dtReport.Rows(i).Item("ProductDeptName")
                cellText = "    " & deptName
                sb.Append("<td colspan = " & colspanForGroupHeader & " align=""left"" class=""" & styleName & """>" & cellText & "</td>")
            End If

            ' A product line is written when ProductID or OrderStatusID changes, or when only
            ' ProductSetType changes and this row has not yet been taken by an earlier line. A
            ' printed line collects the matching row of every shop and sets their AlreadyProcess
            ' to 1, so those rows do not print again wherever they fall later. VB's And and Or
            ' evaluate both sides, so AlreadyProcess is read on every row.
            If (pID <> dtReport.Rows(i).Item("ProductID")) Or oStatus <> dtReport.Rows(i).Item("OrderStatusID") Or (setT <> dtReport.Rows(i).Item("ProductSetType") And dtReport.Rows(i).Item("AlreadyProcess") = 0) Then
                sb.Append("<tr bgColor=""white"" >")
                ' Same prefixes as the single-shop report: "* " for cancelled, "**" for a negative
                ' set type.
                prodCodeAndName = dtReport.Rows(i).Item("ProductCode") & " : " & dtReport.Rows(i).Item("ProductName")
                If dtReport.Rows(i).Item("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                    prodCodeAndName = "* " & prodCodeAndName
                ElseIf dtReport.Rows(i).Item("ProductSetType") < 0 Then
                    prodCodeAndName = "**" & prodCodeAndName
                End If
                cellText = "          " & prodCodeAndName
                sb.Append("<td align=""left"" class=""" & styleName & """>" & cellText & "</td>")
                ' Per-product totals across shops are reset for each printed line.
                ' strGroupNetPrice holds the shop cells until the loop ends, so the average price,
                ' which needs those totals, can be written before them.
                amountOfOneByProduct = 0
                RVPOfOneByProduct = 0
                salePriceOfOneByProduct = 0
                strGroupNetPrice = New System.Text.StringBuilder()
                For j = 0 To dtShopData.Rows.Count - 1
                    ' Filter for this shop's row with the same product key; the IDs are joined
                    ' into the expression as numbers.
                    cellText = "ProductLevelID = " & dtShopData.Rows(j).Item("ProductLevelID") & " AND " & _
                                 "OrderStatusID = " & dtReport.Rows(i).Item("OrderStatusID") & _
                                 " AND ProductSetType = " & dtReport.Rows(i).Item("ProductSetType") & " AND " & _
                                 " ProductID = " & dtReport.Rows(i).Item("ProductID")
                    checkRow = dtReport.Select(cellText)
                    ' Only the first match is used. A shop with no row gets zero cells and a zero
                    ' entry, so every shop keeps its column and its position in SummaryTotalGroup.
                    If checkRow.Length > 0 Then
                        ' Marks the row as taken; see the print condition above.
                        checkRow(0).Item("AlreadyProcess") = 1
                        If checkRow(0).Item("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                            ' The retail rule is the same as in the single-shop report:
                            ' TotalRetailPrice for cancelled lines or a set type of 0 or more,
                            ' TotalPrice otherwise.
                            retailPrice = checkRow(0).Item("TotalRetailPrice")
                        Else
                            If checkRow(0).Item("ProductSetType") >= 0 Then
                                retailPrice = checkRow(0).Item("TotalRetailPrice")
                            Else
                                retailPrice = checkRow(0).Item("TotalPrice")
                            End If
                        End If

                        ' These three sums make the All Shop cells and the average price for this
                        ' line.
                        amountOfOneByProduct = amountOfOneByProduct + checkRow(0).Item("Amount")
                        RVPOfOneByProduct = RVPOfOneByProduct + retailPrice
                        salePriceOfOneByProduct = salePriceOfOneByProduct + checkRow(0).Item("SalePrice")

                        strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(checkRow(0).Item("Amount"), FormatObject.QtyFormat) & "</td>")
                        strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(checkRow(0).Item("SalePrice"), FormatObject.CurrencyFormat) & "</td>")

                        If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                            ' Shares are taken against this shop's group totals at index j; for
                            ' example, 2 units of shop A's 5 give 40%.
                            If totalAmountBranch(j).TotalAmount = 0 Then
                                aPercentage = 0
                            Else
                                aPercentage = checkRow(0).Item("Amount") / totalAmountBranch(j).TotalAmount
                            End If
                            strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")

                            If totalAmountBranch(j).TotalSalePrice = 0 Then
                                aPercentage = 0
                            Else
                                aPercentage = checkRow(0).Item("SalePrice") / totalAmountBranch(j).TotalSalePrice
                            End If
                            strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")
                        End If

                        'Update List for Dept Summary
                        ByProductAllShopSummary_Data.AddOrUpdateAllShopSummary(SummaryTotalGroup, dtShopData.Rows(j).Item("ProductLevelID"), dtShopData.Rows(j).Item("ProductLevelName") _
                                                                               , checkRow(0).Item("Amount"), checkRow(0).Item("SalePrice"))

                    Else
                        ' Zero cells keep the shop's columns aligned under its header when the
                        ' product has no sale in that shop.
                        strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(0, FormatObject.QtyFormat) & "</td>")
                        strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(0, FormatObject.CurrencyFormat) & "</td>")
                        If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                            aPercentage = 0
                            strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")
                            strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")
                        End If

                        'Update List for Dept Summary
                        ByProductAllShopSummary_Data.AddOrUpdateAllShopSummary(SummaryTotalGroup, dtShopData.Rows(j).Item("ProductLevelID"), dtShopData.Rows(j).Item("ProductLevelName"), 0, 0)
                    End If
                Next
                ' All Shop cells for this product: the sums across shops, with shares taken
                ' against the last totalAmountBranch entry, which is the group's All Shop total.
                If dtShopData.Rows.Count > 0 Then
                    'Display Total of All Shop for the current Prod
                    strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(amountOfOneByProduct, FormatObject.QtyFormat) & "</td>")
                    ' For example, 2 units at 100 in shop A plus 1 unit at 40 in shop B give an
                    ' All Shop cell of 3 units and 140.
                    strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(salePriceOfOneByProduct, FormatObject.CurrencyFormat) & "</td>")
                    If displayPercentageColumnType <> DISPLAYPERCENTAGECOLUMN_NO Then
                        If totalAmountBranch(totalAmountBranch.Count - 1).TotalAmount = 0 Then
                            aPercentage = 0
                        Else
                            aPercentage = amountOfOneByProduct / totalAmountBranch(totalAmountBranch.Count - 1).TotalAmount
                        End If
                        strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")

                        If totalAmountBranch(totalAmountBranch.Count - 1).TotalSalePrice = 0 Then
                            aPercentage = 0
                        Else
                            aPercentage = salePriceOfOneByProduct / totalAmountBranch(totalAmountBranch.Count - 1).TotalSalePrice
                        End If
                        strGroupNetPrice.Append("<td align=""right"" class=""" & styleName & """>" & Format$(aPercentage, FormatObject.PercentFormat) & "</td>")
                    End If

                    'Add Summary for Grand Total All Shop to the last ByProductAllShopSummary_Data
                    ByProductAllShopSummary_Data.AddOrUpdateAllShopSummary(SummaryTotalGroup, 0, "All Shop", amountOfOneByProduct, salePriceOfOneByProduct)
                End If
                'Display Avg. Price/Unit for the current Prod
                If amountOfOneByProduct = 0 Then
                    avgPricePerUnit = 0
                Else
                    ' The average unit price across all shops is summed retail over summed
                    ' quantity; for example, retail 400 over 8 units gives 50.
                    avgPricePerUnit = RVPOfOneByProduct / amountOfOneByProduct
                End If
                ' Written before the buffered shop cells so it falls under the Avg. Price/Unit
                ' header.
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(avgPricePerUnit, FormatObject.CurrencyFormat) & "</td>")

                sb.Append(strGroupNetPrice.ToString)
                sb.Append("</tr>")
            End If
            ' Remember this row's keys for break detection on the next pass, whether or not a line
            ' was printed for it.
            cgID = dtReport.Rows(i).Item("ProductGroupID")
            cdID = dtReport.Rows(i).Item("ProductDeptID")
            pID = dtReport.Rows(i).Item("ProductID")
            oStatus = dtReport.Rows(i).Item("OrderStatusID")
            setT = dtReport.Rows(i).Item("ProductSetType")
        Next

        sb.Append("</table>")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Department report with dated detail rows and no share or per-shop columns. A department
    ''' block is keyed by ProductDeptID, OrderStatusID and ProductSetType, so cancelled and negative
    ''' set-type lines form their own blocks, each with a header and a summary. Group summaries add
    ''' up those blocks.
    ''' </summary>
    Private Function GenSaleReportByProductDept( _
                                        ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                        ByVal GrayBGColor As String, _
                                        ByVal AdminBGColor As String, _
                                        ByVal dtReport As DataTable, _
                                        ByVal dtShopData As DataTable, _
                                        ByVal reportByAllShop As Boolean, _
                                        ByVal LangID As Integer, _
                                        ByVal LangPath As String _
                                    ) As String
        Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim newCIForDateFormat As New CultureInfo(FormatObject.CultureString)

        ' Get Language Information
        Dim dtLangBO As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(SALEBYPRODUCTGROUPNEW_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, LangPath)

        Dim strLanguageCode As String = "lang" & LangID

        Dim sb As New System.Text.StringBuilder()
        Dim styleName As String = "smallText"
        Dim groupName As String
        Dim groupCodeAndName As String = ""
        Dim deptName As String = ""
        Dim setT As Integer = -99
        Dim oStatus As Integer = -1
        Dim cgID As Integer = -1
        Dim cdID As Integer = -1
        Dim i As Integer
        Dim addDeptSummaryHeader As Boolean
        Dim addReportSummaryHeader As Boolean
        Dim amountOfOneByProduct As Decimal
        Dim RVPOfOneByProduct As Decimal
        Dim costOfOneByProduct As Decimal
        Dim salePriceOfOneByProduct As Decimal
        Dim totalAmountOfSummaryGroup As Decimal
        Dim totalRVPOfSummaryGroup As Decimal
        Dim totalCostOfSummaryGroup As Decimal
        Dim totalSalePriceOfSummaryGroup As Decimal
        Dim retailPrice As Decimal
        Dim discountValue As Decimal
        Dim saleDateStr As String
        styleName = "smallText"
        ' Five columns: date, quantity, retail, discount and net sale. The summary label takes
        ' only the date column.
        Dim colspanInColumnHeader As Integer = 4 + 1
        Dim colspanForSummary As Integer = 1
        ' One extra pass past the last row writes the final department and group summaries and
        ' then exits before any row is read.
        For i = 0 To dtReport.Rows.Count
            If i = 0 Then
                addDeptSummaryHeader = False
                addReportSummaryHeader = False
            ElseIf i = dtReport.Rows.Count Then
                addDeptSummaryHeader = True
                addReportSummaryHeader = True
            Else
                ' ProductID is not part of the key, so all products of one department, status and
                ' set type share a block.
                If cdID <> dtReport.Rows(i).Item("ProductDeptID") _
                    Or oStatus <> dtReport.Rows(i).Item("OrderStatusID") _
                    Or setT <> dtReport.Rows(i).Item("ProductSetType") Then
                    addDeptSummaryHeader = True
                Else
                    addDeptSummaryHeader = False
                End If
                If cgID <> dtReport.Rows(i).Item("ProductGroupID") Then
                    addReportSummaryHeader = True
                Else
                    addReportSummaryHeader = False
                End If
            End If

            ' Closes the previous block under the previous deptName, then adds its totals into the
            ' group totals before zeroing them.
            If addDeptSummaryHeader = True Then
                sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                groupName = RetreiveLanguageText(dtLangBO, 15, strLanguageCode, "Summary Dept :") & " " & deptName
                sb.Append("<td colspan = " & colspanForSummary & " align=""right"" class=""" & styleName & """>" & groupName & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(amountOfOneByProduct, FormatObject.QtyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(RVPOfOneByProduct, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(costOfOneByProduct, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(salePriceOfOneByProduct, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("</tr>")

                totalAmountOfSummaryGroup = totalAmountOfSummaryGroup + amountOfOneByProduct
                totalRVPOfSummaryGroup = totalRVPOfSummaryGroup + RVPOfOneByProduct
                totalCostOfSummaryGroup = totalCostOfSummaryGroup + costOfOneByProduct
                totalSalePriceOfSummaryGroup = totalSalePriceOfSummaryGroup + salePriceOfOneByProduct

                amountOfOneByProduct = 0
                RVPOfOneByProduct = 0
                costOfOneByProduct = 0
                salePriceOfOneByProduct = 0
            End If

            ' Group summary labelled with the previous group's code and name; it prints the block
            ' totals summed since the last group break, then resets them.
            If addReportSummaryHeader = True Then
                sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                groupName = RetreiveLanguageText(dtLangBO, 14, strLanguageCode, "Summary Group :") & " " & groupCodeAndName
                sb.Append("<td colspan = " & colspanForSummary & " align=""right"" class=""" & styleName & """>" & groupName & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalAmountOfSummaryGroup, FormatObject.QtyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalRVPOfSummaryGroup, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalCostOfSummaryGroup, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(totalSalePriceOfSummaryGroup, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("</tr>")

                totalAmountOfSummaryGroup = 0
                totalRVPOfSummaryGroup = 0
                totalCostOfSummaryGroup = 0
                totalSalePriceOfSummaryGroup = 0
            End If

            If i = dtReport.Rows.Count Then
                Exit For
            End If

            ' The group header is written after the summaries of this pass, so it follows the
            ' previous group's closing rows.
            If cgID <> dtReport.Rows(i).Item("ProductGroupID") Then
                groupCodeAndName = dtReport.Rows(i).Item("ProductGroupCode") & " : " & dtReport.Rows(i).Item("ProductGroupName")
                sb.Append("<tr bgColor=""" & AdminBGColor & """ class=""tdHeader"" >")
                sb.Append("<td colspan = " & colspanInColumnHeader & " align=""left"" class=""" & styleName & """>" & groupCodeAndName & "</td>")

            End If

            ' Header for each new block, indented two spaces; "* " marks cancelled lines and "**"
            ' a negative set type, with cancel taking precedence.
            If (cdID <> dtReport.Rows(i).Item("ProductDeptID")) Or oStatus <> dtReport.Rows(i).Item("OrderStatusID") _
                Or setT <> dtReport.Rows(i).Item("ProductSetType") Then
                sb.Append("<tr bgColor=""" & AdminBGColor & """ class=""tdHeader"" >")
                deptName = dtReport.Rows(i).Item("ProductDeptCode") & " : " & dtReport.Rows(i).Item("ProductDeptName")
                If dtReport.Rows(i).Item("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                    deptName = "* " & deptName
                ElseIf dtReport.Rows(i).Item("ProductSetType") < 0 Then
                    deptName = "**" & deptName
                End If

                groupName = "  " & deptName
                sb.Append("<td colspan = " & colspanInColumnHeader & " align=""left"" class=""" & styleName & """>" & groupName & "</td>")
            End If

            ' Retail value follows the same rule as the product reports: TotalRetailPrice unless
            ' the line is not cancelled and has a negative set type, which uses TotalPrice.
            If dtReport.Rows(i).Item("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                retailPrice = CDec(dtReport.Rows(i).Item("TotalRetailPrice"))
            Else
                If dtReport.Rows(i).Item("ProductSetType") >= 0 Then
                    retailPrice = CDec(dtReport.Rows(i).Item("TotalRetailPrice"))
                Else
                    retailPrice = CDec(dtReport.Rows(i).Item("TotalPrice"))
                End If
            End If
            ' Discount is retail less net sale; for example, 80 - 70 = 10.
            discountValue = CDec(retailPrice - dtReport.Rows(i).Item("SalePrice"))

            sb.Append("<tr bgColor=""white"">")
            ' Every row is dated here, so SaleDate must hold a date value.
            Dim saleDate As Date = dtReport.Rows(i).Item("SaleDate")
            saleDateStr = saleDate.ToString(FormatObject.DateFormat, newCIForDateFormat)
            sb.Append("<td align=""center"" class=""" & styleName & """>" & saleDateStr & "</td>")

            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(dtReport.Rows(i).Item("Amount"), FormatObject.QtyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(retailPrice, FormatObject.CurrencyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(discountValue, FormatObject.CurrencyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(dtReport.Rows(i).Item("SalePrice"), FormatObject.CurrencyFormat) & "</td>")
            sb.Append("</tr>")

            ' Row values feed the block totals after the row is written; the block summary prints
            ' when a later pass sees the key change.
            amountOfOneByProduct = amountOfOneByProduct + dtReport.Rows(i).Item("Amount")
            RVPOfOneByProduct = RVPOfOneByProduct + retailPrice
            costOfOneByProduct = costOfOneByProduct + discountValue
            salePriceOfOneByProduct = salePriceOfOneByProduct + dtReport.Rows(i).Item("SalePrice")

            cgID = dtReport.Rows(i).Item("ProductGroupID")
            cdID = dtReport.Rows(i).Item("ProductDeptID")
            oStatus = dtReport.Rows(i).Item("OrderStatusID")
            setT = dtReport.Rows(i).Item("ProductSetType")
        Next

        sb.Append("</table>")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Flat layout in which every detail row repeats its group, department and product names,
    ''' followed by date, average price, quantity, retail, discount and net sale. Only group
    ''' summaries and one final Summary row are printed. Row values go into the ...ByGroup set,
    ''' which is folded into ...ByDept when the product key changes, then into ...ByProduct when the
    ''' department changes. The ...ByProduct set is printed at each group summary and then added
    ''' into ...ByReportType for the final row.
    ''' </summary>
    Private Function GenSaleReportByProduct_ForNoodle( _
                                                       ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                       ByVal GrayBGColor As String, _
                                                       ByVal AdminBGColor As String, _
                                                       ByVal dtReport As DataTable, _
                                                       ByVal dtShopData As DataTable, _
                                                       ByVal LangID As Integer, _
                                                       ByVal LangPath As String _
                                                 ) As String
        Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim newCIForDateFormat As New CultureInfo(FormatObject.CultureString)

        ' Get Language Information
        Dim dtLangBO As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(SALEBYPRODUCTGROUPNEW_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, LangPath)

        Dim strLanguageCode As String = "lang" & LangID

        Dim sb As New System.Text.StringBuilder()
        Dim styleName As String = "smallText"
        Dim groupName As String
        Dim groupCodeAndName As String = ""
        Dim deptName As String = ""
        Dim prodCodeAndName As String = ""
        Dim pID As Integer = -1
        Dim setT As Integer = -99
        Dim oStatus As Integer = -1
        Dim cgID As Integer = -1
        Dim cdID As Integer = -1
        Dim i As Integer
        Dim addGroupSummaryHeader As Boolean
        Dim addDeptSummaryHeader As Boolean
        Dim addReportSummaryHeader As Boolean
        Dim amountOfOneByProduct As Decimal
        Dim salePriceOfOneByProduct As Decimal
        Dim RVPOfOneByProduct As Decimal
        Dim costOfOneByProduct As Decimal
        Dim amountOfOneByGroup As Decimal
        Dim salePriceOfOneByGroup As Decimal
        Dim RVPOfOneByGroup As Decimal
        Dim costOfOneByGroup As Decimal
        Dim amountOfOneByDept As Decimal
        Dim salePriceOfOneByDept As Decimal
        Dim RVPOfOneByDept As Decimal
        Dim costOfOneByDept As Decimal
        Dim amountOfOneByReportType As Decimal = 0
        Dim RVPOfOneByReportType As Decimal = 0
        Dim costOfOneByReportType As Decimal = 0
        Dim salePriceOfOneByReportType As Decimal = 0
        Dim retailPrice As Decimal
        Dim discountValue As Decimal
        Dim saleDateStr As String
        Dim avgPricePerUnit As Decimal
        styleName = "smallText"
        ' Nine columns: group, department, product, date, average price, quantity, retail,
        ' discount and net sale. Summary labels span the first five.
        Dim colspanInColumnHeader As Integer = 4 + 5
        Dim colspanForSummary As Integer = 5
        ' One extra pass past the last row flushes every accumulator level and prints the last
        ' group summary before exiting.
        For i = 0 To dtReport.Rows.Count
            If i = 0 Then
                addGroupSummaryHeader = False
                addDeptSummaryHeader = False
                addReportSummaryHeader = False
            ElseIf i = dtReport.Rows.Count Then
                addGroupSummaryHeader = True
                addDeptSummaryHeader = True
                addReportSummaryHeader = True
            Else
                ' The product key is ProductID, OrderStatusID and ProductSetType, the same as in
                ' the single-shop report.
                If pID <> dtReport.Rows(i).Item("ProductID") _
                   Or oStatus <> dtReport.Rows(i).Item("OrderStatusID") _
                   Or setT <> dtReport.Rows(i).Item("ProductSetType") Then
                    addGroupSummaryHeader = True
                Else
                    addGroupSummaryHeader = False
                End If

                If cdID <> dtReport.Rows(i).Item("ProductDeptID") Then
                    addDeptSummaryHeader = True
                Else
                    addDeptSummaryHeader = False
                End If
                If cgID <> dtReport.Rows(i).Item("ProductGroupID") Then
                    addReportSummaryHeader = True
                Else
                    addReportSummaryHeader = False
                End If

            End If
            ' These folds run in order within one pass, so on the extra pass the last product's
            ' values reach the department set, then the group-level set, before it is printed. For
            ' example, a final row of 3 units moves to ...ByDept, then to ...ByProduct, and then
            ' appears in the group summary.
            If addGroupSummaryHeader = True Then
                amountOfOneByDept = amountOfOneByDept + amountOfOneByGroup
                RVPOfOneByDept = RVPOfOneByDept + RVPOfOneByGroup
                costOfOneByDept = costOfOneByDept + costOfOneByGroup
                salePriceOfOneByDept = salePriceOfOneByDept + salePriceOfOneByGroup

                amountOfOneByGroup = 0
                RVPOfOneByGroup = 0
                costOfOneByGroup = 0
                salePriceOfOneByGroup = 0
            End If

            ' Department totals fold into the set that the group summary prints, then reset.
            If addDeptSummaryHeader = True Then
                amountOfOneByProduct = amountOfOneByProduct + amountOfOneByDept
                RVPOfOneByProduct = RVPOfOneByProduct + RVPOfOneByDept
                costOfOneByProduct = costOfOneByProduct + costOfOneByDept
                salePriceOfOneByProduct = salePriceOfOneByProduct + salePriceOfOneByDept

                amountOfOneByDept = 0
                RVPOfOneByDept = 0
                costOfOneByDept = 0
                salePriceOfOneByDept = 0
            End If

            ' Group summary under the previous group's code and name. Its totals then feed the
            ' final Summary row and are reset.
            If addReportSummaryHeader = True Then
                sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                groupName = RetreiveLanguageText(dtLangBO, 14, strLanguageCode, "Summary Group :") & " " & groupCodeAndName
                sb.Append("<td colspan = " & colspanForSummary & " align=""right"" class=""" & styleName & """>" & groupName & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(amountOfOneByProduct, FormatObject.QtyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(RVPOfOneByProduct, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(costOfOneByProduct, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(salePriceOfOneByProduct, FormatObject.CurrencyFormat) & "</td>")
                sb.Append("</tr>")

                amountOfOneByReportType = amountOfOneByReportType + amountOfOneByProduct
                RVPOfOneByReportType = RVPOfOneByReportType + RVPOfOneByProduct
                costOfOneByReportType = costOfOneByReportType + costOfOneByProduct
                salePriceOfOneByReportType = salePriceOfOneByReportType + salePriceOfOneByProduct
                amountOfOneByProduct = 0
                RVPOfOneByProduct = 0
                costOfOneByProduct = 0
                salePriceOfOneByProduct = 0
            End If

            ' The extra pass stops here, once every level has been folded and printed.
            If i = dtReport.Rows.Count Then
                Exit For
            End If

            If cgID <> dtReport.Rows(i).Item("ProductGroupID") Then
                groupCodeAndName = dtReport.Rows(i).Item("ProductGroupCode") & " : " & dtReport.Rows(i).Item("ProductGroupName")
                sb.Append("<tr bgColor=""" & AdminBGColor & """ class=""tdHeader"" >")
                sb.Append("<td colspan = " & colspanInColumnHeader & " align=""left"" class=""" & styleName & """>" & groupCodeAndName & "</td>")
            End If

            ' Names are refreshed only on key changes but written on every row, so each detail row
            ' carries its full group, department and product path.
            If (cdID <> dtReport.Rows(i).Item("ProductDeptID")) Then
                deptName = dtReport.Rows(i).Item("ProductDeptCode") & " : " & dtReport.Rows(i).Item("ProductDeptName")
            End If
            If (pID <> dtReport.Rows(i).Item("ProductID")) Or oStatus <> dtReport.Rows(i).Item("OrderStatusID") Or (setT <> dtReport.Rows(i).Item("ProductSetType")) Then
                prodCodeAndName = dtReport.Rows(i).Item("ProductCode") & " : " & dtReport.Rows(i).Item("ProductName")
                If dtReport.Rows(i).Item("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                    prodCodeAndName = "* " & prodCodeAndName
                ElseIf dtReport.Rows(i).Item("ProductSetType") < 0 Then
                    prodCodeAndName = "**" & prodCodeAndName
                End If
            End If

            ' Retail value uses the same rule as the other layouts: TotalPrice only for a line
            ' that is not cancelled and has a negative set type.
            If dtReport.Rows(i).Item("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                retailPrice = CDec(dtReport.Rows(i).Item("TotalRetailPrice"))
            Else
                If dtReport.Rows(i).Item("ProductSetType") >= 0 Then
                    retailPrice = CDec(dtReport.Rows(i).Item("TotalRetailPrice"))
                Else
                    retailPrice = CDec(dtReport.Rows(i).Item("TotalPrice"))
                End If
            End If
            ' The average unit price is retail over Amount; for example, 90 / 3 = 30, with 0 for a
            ' zero Amount.
            If dtReport.Rows(i).Item("Amount") = 0 Then
                avgPricePerUnit = 0
            Else
                avgPricePerUnit = CDec(retailPrice / dtReport.Rows(i).Item("Amount"))
            End If
            discountValue = CDec(retailPrice - dtReport.Rows(i).Item("SalePrice"))

            sb.Append("<tr bgColor=""white"">")

            sb.Append("<td align=""left"" class=""" & styleName & """>" & groupCodeAndName & "</td>")
            sb.Append("<td align=""left"" class=""" & styleName & """>" & deptName & "</td>")
            sb.Append("<td align=""left"" class=""" & styleName & """>" & prodCodeAndName & "</td>")
            Dim saleDate As Date = dtReport.Rows(i).Item("SaleDate")
            saleDateStr = saleDate.ToString(FormatObject.DateFormat, newCIForDateFormat)
            sb.Append("<td align=""center"" class=""" & styleName & """>" & saleDateStr & "</td>")
            'Avg. Price/Unit as in Report By Product: the value is the Unit Price
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(avgPricePerUnit, FormatObject.CurrencyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(dtReport.Rows(i).Item("Amount"), FormatObject.QtyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(retailPrice, FormatObject.CurrencyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(discountValue, FormatObject.CurrencyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(dtReport.Rows(i).Item("SalePrice"), FormatObject.CurrencyFormat) & "</td>")
            sb.Append("</tr>")

            ' Row values enter at the lowest accumulator level and reach the printed totals only
            ' through the folds at the top of later passes.
            amountOfOneByGroup = amountOfOneByGroup + dtReport.Rows(i).Item("Amount")
            RVPOfOneByGroup = RVPOfOneByGroup + retailPrice
            costOfOneByGroup = costOfOneByGroup + discountValue
            salePriceOfOneByGroup = salePriceOfOneByGroup + dtReport.Rows(i).Item("SalePrice")

            cgID = dtReport.Rows(i).Item("ProductGroupID")
            cdID = dtReport.Rows(i).Item("ProductDeptID")
            pID = dtReport.Rows(i).Item("ProductID")
            oStatus = dtReport.Rows(i).Item("OrderStatusID")
            setT = dtReport.Rows(i).Item("ProductSetType")
        Next
        ' Final Summary row, written only when there were rows; it shows the sum of every group
        ' summary.
        If dtReport.Rows.Count > 0 Then
            sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
            ' Text 23 from the language table, with "Summary" as the fallback.
            groupName = RetreiveLanguageText(dtLangBO, 23, strLanguageCode, "Summary")
            sb.Append("<td colspan = " & colspanForSummary & " align=""right"" class=""" & styleName & """>" & groupName & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(amountOfOneByReportType, FormatObject.QtyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(RVPOfOneByReportType, FormatObject.CurrencyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(costOfOneByReportType, FormatObject.CurrencyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & styleName & """>" & Format$(salePriceOfOneByReportType, FormatObject.CurrencyFormat) & "</td>")
            sb.Append("</tr>")
        End If
        sb.Append("</table>")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' One shop's running quantity and net-sale totals. The all-shop report keeps lists of these,
    ''' one entry per ShopID, and uses ID 0 for the All Shop column.
    ''' </summary>
    Friend Class ByProductAllShopSummary_Data
        Public ShopID As Integer
        Public ShopName As String
        Public TotalAmount As Decimal
        Public TotalSalePrice As Decimal
        'Add new total data if the data of the Shop does not exist in the class list. Otherwise update this record
        Public Shared Sub AddOrUpdateAllShopSummary(ByRef summaryList As List(Of ByProductAllShopSummary_Data), ByVal shopID As Integer, ByVal shopName As String _
                                               , ByVal totalAmount As Decimal, ByVal salePrice As Decimal)
            ' Searches linearly by ShopID. The first match gets both amounts added; otherwise a
            ' new entry is appended at the end, so list order is the order in which shops were
            ' first added. For an existing entry, the passed shopName is ignored. The list's
            ' contents change but the list itself is never replaced.
            Dim isFound As Boolean
            For Each totalData As ByProductAllShopSummary_Data In summaryList
                If totalData.ShopID = shopID Then
                    'This shop exists, update TotalAmount and TotalSalePrice fields
                    With totalData
                        .TotalAmount += totalAmount
                    End With
                    With totalData
                        .TotalSalePrice += salePrice
                    End With
                    ' Stops at the first match, so only one entry per ShopID is ever updated.
                    isFound = True
                    Exit For
                End If
            Next
            If isFound = False Then
                'The total data of this shop does not exist, add a new total data
                summaryList.Add(NewAllShopSummary(shopID, shopName, totalAmount, salePrice))
            End If
        End Sub
        'Create a new shop total data for all shop.
        Public Shared Function NewAllShopSummary(ByVal shopID As Integer, ByVal shopName As String _
                                                , ByVal totalAmount As Decimal, ByVal salePrice As Decimal) As ByProductAllShopSummary_Data
            ' The given values become the entry's starting totals; later calls add to them through
            ' AddOrUpdateAllShopSummary.
            Dim newShopSummary As New ByProductAllShopSummary_Data
            newShopSummary.ShopID = shopID
            newShopSummary.ShopName = shopName
            newShopSummary.TotalAmount = totalAmount
            newShopSummary.TotalSalePrice = salePrice
            Return newShopSummary
        End Function
    End Class
End Module
