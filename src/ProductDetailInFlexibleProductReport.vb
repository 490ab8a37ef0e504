' Builds an HTML report of flexible (set) products sold between two dates and returns it as one
' string. A single data call returns the component sales and also fills a separate table of set
' totals. A detail table then shows, for each set, a gray set row, a white row for each component
' product matched from the component table, and a gray total row. A summary table lists the set
' totals again, one row per set. Column titles come from a report-page language table read by row
' position, and extra labels come from a product-in-flexible language table, each read in the
' column named after the language id.
Imports System.Text
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeProgramProperty.pRoMiSeProgramProperty
Imports POSMySQL.POSControl
Imports POSMySQL.POSDBUtil
Imports ReportModule.ReportUtilModule
Imports BackOfficeClass.Report.ReportSQL

Module ProductDetailInFlexibleProductReport

    ''' <summary>
    ''' Returns table markup only, with the two color arguments written verbatim into bgcolor
    ''' attributes. The date, shop-group and display flags are passed to the data call. The two
    ''' display flags also decide how component rows are matched to each set.
    ''' </summary>
    Friend Function CreateProductDetailInFlexibleSetReport( _
                                                        ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                        ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                                        ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, _
                                                        ByVal groupOfShopID As String, _
                                                        ByVal isDisplayByShop As Boolean, ByVal isDisplayBySaleMode As Boolean, ByVal LangPath As String, _
                                                        ByVal reportID As Integer _
                                                        ) As String

        ' The dates are turned into MySQL-formatted strings here, so the data call receives text
        ' rather than Date values.
        Dim startDateStr As String = FormatDateForMySQL(startDate)
        Dim endDateStr As String = FormatDateForMySQL(endDate)
        Dim tblProductData As New DataTable
        Dim tblSellData As DataTable
        Dim tblLanguage As DataTable

        Dim currentLang As String
        Dim cellText As String

        Dim productCode As String
        Dim lastProductAmount As Decimal
        Dim flexibleRetailPrice As Decimal
        Dim priceDiff As Decimal

        Dim strSelectFilter As String
        Dim colspanVal As Integer

        Dim _Color As String
        Dim _SetProductName As String

        ' tblProductData is created empty and is filled only by this call, which receives the same
        ' table object. The returned component table must share FlexibleProductID,
        ' FlexibleOrderStatusID and, when the flags are on, SaleMode and ProductLevelCode with it,
        ' because the per-set filter below matches on exactly those columns.
        tblSellData = ProductDetailInFlexibleSetReport(dbUtil, objCnn, groupOfShopID, startDateStr, endDateStr, isDisplayByShop, isDisplayBySaleMode, LangID, tblProductData)


        ' TextID 8 of this table labels the per-set total row, and TextID 9 titles the summary table.
        tblLanguage = LangInfo(PRODUCTINFLEXIBLE_LANGID, 1, -1, LangPath)

        ' Header titles are read from this table by fixed row positions 33 to 40, so its row order
        ' decides which caption lands on which column.
        Dim tblReportHeader As DataTable = LangInfo(PageID.ReportPage, TextType.PageText, -1, LangPath)

        ' The language column name is built from the id, so LangID 2 reads column "lang2" of both
        ' language tables.
        currentLang = "lang" & LangID

        Dim strReport As New System.Text.StringBuilder


        Dim headerClass As String = "smallTdHeader"
        ' Both header class variables hold the same class, so every header cell is styled alike.
        Dim headerHasColorClass As String = headerClass


        '**** <FlexibleProduct Detail> ****
        '**** Start header ****
        strReport.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
        strReport.Append("<tr>")
        ' The blank first header cell sits above the margin cell that each body row starts with,
        ' keeping eight cells in every row of this table.
        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """></th>")

        strReport.Append("<th align=""center"" class=""" & headerHasColorClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(33)(currentLang) & "</th>") 'Product Code
        strReport.Append("<th align=""center"" class=""" & headerHasColorClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(34)(currentLang) & "</th>") 'Product Name

        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(36)(currentLang) & "</th>") 'AmountPerUnit

        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(37)(currentLang) & "</th>") 'Amount

        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(38)(currentLang) & "</th>") 'Total Retail Price

        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(39)(currentLang) & "</th>") 'Diff
        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(40)(currentLang) & "</th>") 'Sale Price

        strReport.Append("</tr>")
        '**** End header ****



        '**** Start Detail ****
        Dim cellClass As String = "smallText"
        ' Each pass writes one block of rows for the set: its own row, one row per matching
        ' component, then a total row.
        For i As Integer = 0 To tblProductData.Rows.Count - 1
            _Color = GrayBGColor 'Set gray to all header
            strReport.Append("<tr>")

            strReport.Append("<td></td>") 'Give some margin to Set Product

            '**** Set Product's information ****
            cellText = System.Net.WebUtility.HtmlEncode(tblProductData.Rows(i)("FlexibleProductCode"))
            strReport.Append("<td align=""left"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'FlexibleProductCode

            cellText = System.Net.WebUtility.HtmlEncode(tblProductData.Rows(i)("FlexibleProductName"))
            strReport.Append("<td align=""left"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'FlexibleProductName
            ' A zero set amount would make the per-unit division fail, so the per-unit price is
            ' shown as 0 instead. For example, a total retail price of 300 over an amount of 3
            ' gives 100 per unit.
            If tblProductData.Rows(i)("FlexibleAmount") = 0 Then
                flexibleRetailPrice = 0
            Else
                flexibleRetailPrice = tblProductData.Rows(i)("FlexibleTotalRetailPrice") / tblProductData.Rows(i)("FlexibleAmount")
            End If
            cellText = Format(flexibleRetailPrice, FormatObject.CurrencyFormat)
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Amount per unti

            cellText = Format(tblProductData.Rows(i)("FlexibleAmount"), FormatObject.QtyFormat)
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Amount


            cellText = Format(tblProductData.Rows(i)("FlexibleTotalRetailPrice"), FormatObject.CurrencyFormat)
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'TotalRetailPrice

            ' The difference is retail minus sale price, so retail 300 and sale 250 show 50, and a
            ' sale above retail shows a negative value.
            priceDiff = tblProductData.Rows(i)("FlexibleTotalRetailPrice") - tblProductData.Rows(i)("FlexibleSalePrice")

            cellText = Format(priceDiff, FormatObject.CurrencyFormat)
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Diff

            cellText = Format(tblProductData.Rows(i)("FlexibleSalePrice"), FormatObject.CurrencyFormat)
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'SalePrice
            '**** Set Product's information ****

            strReport.Append("</tr>")

            ' Filter for DataTable.Select. FlexibleProductID, FlexibleOrderStatusID and SaleMode are
            ' appended unquoted, so they are expected to be numeric; the shop code is quoted.
            strSelectFilter = "FlexibleProductID = " & tblProductData.Rows(i)("FlexibleProductID")
            strSelectFilter &= " AND FlexibleOrderStatusID = " & tblProductData.Rows(i)("FlexibleOrderStatusID")
            ' Sale mode and shop narrow the match only when the report is split by them. Otherwise
            ' every component row with the same set id and order status falls under this set row.
            If isDisplayBySaleMode = True Then strSelectFilter &= " AND SaleMode = " & tblProductData.Rows(i)("SaleMode")
            If isDisplayByShop = True Then strSelectFilter &= " AND ProductLevelCode = '" & ReplaceSuitableStringForSQL(tblProductData.Rows(i)("ProductLevelCode")) & "'"
            '*** Sold Product in SetProduct's information ****
            Dim dtrSellSetProduct() As DataRow = tblSellData.Select(strSelectFilter)

            ' Reset for each set, so the total row counts only this set's components.
            lastProductAmount = 0 'Sum of this set's component amounts
            _Color = "white" 'Sold product have white background

            For j As Integer = 0 To dtrSellSetProduct.Length - 1
                strReport.Append("<tr>")
                strReport.Append("<td></td>") 'Give some margin to each sold product

                cellText = System.Net.WebUtility.HtmlEncode(dtrSellSetProduct(j)("ProductCode"))
                strReport.Append("<td align=""left"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'ProductCode

                ' The two leading spaces indent component names under the set name.
                ' Convert.ToString turns a DBNull name into an empty string before encoding.
                cellText = "  " & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtrSellSetProduct(j)("ProductName")))
                strReport.Append("<td align=""left"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'ProductName

                ' Component rows leave the price columns blank because prices are reported only at
                ' set level.
                cellText = ""
                strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Amount per unti

                ' A null amount is written back into the row of tblSellData as 0. Both the
                ' formatting and the running sum below then get a number, and the change stays in
                ' that table.
                If IsDBNull(dtrSellSetProduct(j)("Amount")) Then dtrSellSetProduct(j)("Amount") = 0
                cellText = Format(dtrSellSetProduct(j)("Amount"), FormatObject.QtyFormat)
                strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Amount

                cellText = ""
                strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'TotalRetailPrice

                cellText = ""
                strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Diff

                cellText = ""
                strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'SalePrice

                strReport.Append("</tr>")

                ' For example, components with amounts 2 and 1 give a total of 3. This total comes
                ' from the component rows and is separate from the set's own FlexibleAmount shown
                ' above.
                lastProductAmount += dtrSellSetProduct(j)("Amount") 'Add up Amount
            Next

            '**** Last total Product's information ****
            _Color = GrayBGColor 'Set gray to all header
            ' Gray is set on the row itself as well as on each of its cells.
            strReport.Append("<tr bgcolor= """ & GrayBGColor & """ >")

            strReport.Append("<td></td>") 'Give some margin to Set Product

            ' Spanning the code and name columns keeps the total row at the same eight columns
            ' as the header.
            colspanVal = 2
            ' The label from TextID 8 is followed by the encoded set name, giving text such as
            ' "Total Product In" plus the set's name.
            cellText = GetLanguageText(tblLanguage, 8, currentLang, "Total Product In") & " " & System.Net.WebUtility.HtmlEncode(Convert.ToString(tblProductData.Rows(i)("FlexibleProductName")))
            strReport.Append("<td align=""right"" colspan=""" & colspanVal & """ class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'FlexibleProductCode  | FlexibleProductName

            cellText = ""
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Amount per unit

            cellText = Format(lastProductAmount, FormatObject.QtyFormat)
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Amount

            cellText = ""
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Total Retail Price

            cellText = ""
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Diff

            cellText = ""
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'SalePrice

            strReport.Append("</tr>")
            '**** Last total Product's information ****

        Next
        '*** End Detail ****

        strReport.Append("</table>")
        '**** <FlexibleProduct Detail> ****


        '**** <FlexibleProduct Summary> ****
        strReport.Append("<br>")
        ' The summary table reuses the same rows of tblProductData in the same order. It has no
        ' margin or per-unit column, which leaves six columns.
        headerClass = "smallTdHeader"
        headerHasColorClass = headerClass

        '**** Start header ****
        strReport.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" >")

        strReport.Append("<tr>")
        ' The title spans the six column headers written on the next header row.
        colspanVal = 6
        _SetProductName = GetLanguageText(tblLanguage, 9, currentLang, "Product Set Summary")
        strReport.Append("<th align=""center"" colspan=""" & colspanVal & """ class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & _SetProductName & "</th>") 'Set Poduct
        strReport.Append("</tr>")


        strReport.Append("<tr>")
        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(33)(currentLang) & "</th>") 'Product Code
        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(34)(currentLang) & "</th>") 'Product Name

        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(37)(currentLang) & "</th>") 'Amount
        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(38)(currentLang) & "</th>") 'Total Retail Price

        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(39)(currentLang) & "</th>") 'Diff 
        strReport.Append("<th align=""center"" class=""" & headerClass & """ bgcolor=""" & AdminBGColor & """>" & tblReportHeader.Rows(40)(currentLang) & "</th>") 'SalePrice
        strReport.Append("</tr>")
        '**** End header ****


        '**** Start Detail ****
        cellClass = "smallText"
        ' One white row per set, holding the same set-level values as the gray set rows of the
        ' detail table.
        For i As Integer = 0 To tblProductData.Rows.Count - 1
            _Color = "white"

            strReport.Append("<tr>")

            '**** Product's information ****
            productCode = System.Net.WebUtility.HtmlEncode(tblProductData.Rows(i)("FlexibleProductCode"))
            strReport.Append("<td align=""left"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & productCode & "</td>") 'FlexibleProductCode

            _SetProductName = System.Net.WebUtility.HtmlEncode(tblProductData.Rows(i)("FlexibleProductName"))
            strReport.Append("<td align=""left"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & _SetProductName & "</td>") 'FlexibleProductName

            cellText = Format(tblProductData.Rows(i)("FlexibleAmount"), FormatObject.QtyFormat)
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Amount

            cellText = Format(tblProductData.Rows(i)("FlexibleTotalRetailPrice"), FormatObject.CurrencyFormat)
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'TotalRetailPrice

            ' Computed the same way as in the detail table, so both tables show equal differences
            ' for a set.
            priceDiff = tblProductData.Rows(i)("FlexibleTotalRetailPrice") - tblProductData.Rows(i)("FlexibleSalePrice")

            cellText = Format(priceDiff, FormatObject.CurrencyFormat)
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'Diff

            cellText = Format(tblProductData.Rows(i)("FlexibleSalePrice"), FormatObject.CurrencyFormat)
            strReport.Append("<td align=""right"" class=""" & cellClass & """ bgcolor=""" & _Color & """>" & cellText & "</td>") 'SalePrice

            strReport.Append("</tr>")
            '**** Product's information ****

        Next
        '*** End Detail ****


        '**** End <FlexibleProduct Summary>
        strReport.Append("</table>")


        ' Both tables are returned together in one string, with a line break between them.
        Return strReport.ToString
    End Function

End Module
