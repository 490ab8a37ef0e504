' Builds three HTML report tables as strings from DataTables fetched by shop list and date range:
' a redeemed-voucher listing with group subtotals and a grand total, a sale summary that spreads
' payments into one column per pay type, and a per-record log listing. Each function follows the
' same order: convert the dates to MySQL strings, fetch the rows, resolve a CultureInfo and a
' language table for LangID, emit the header row, then append body rows and any totals to one
' StringBuilder. Receipt numbers become links that open BillDetails.aspx in a pop-up window, keyed
' by ComputerID, ShopID and TransactionID. Text taken from row data is HTML-encoded before it goes
' into a cell.
Imports System.Text
Imports System.Globalization
Imports System.Net
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL
Imports POSBackOfficeReport.BackOfficeReport


''' <summary>
''' All members are Friend, so only code in the same assembly can call these report builders.
''' </summary>
Module IxlaZoValueDesignReportModule
    ''' <summary>
    ''' Lists redeemed voucher rows and writes a subtotal row whenever the voucher type or the shop
    ''' changes, then one grand-total row. Grouping follows the order in which rows arrive, so rows
    ''' of one shop and voucher type must be adjacent; otherwise the same group is split into
    ''' several subtotal rows.
    ''' </summary>
    Friend Function CreateIxlaZoPromotionReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal groupOfVoucherTypeID As String, ByVal LangPath As String, ByVal reportID As Integer) As String
        ' The whole table, from the opening tag to the closing tag, is built in this one
        ' StringBuilder and returned as a single string.
        Dim strLineTemplate As New StringBuilder

        ' Sub total
        Dim SalePriceSubTotalPerShop As Decimal
        ' Running sums of DiscountPrice and ReceiptSalePrice for the current group. Each time a
        ' subtotal row is written they are added to the grand totals and then zeroed.
        Dim DiscountSubTotalPerShop As Decimal

        ' Grand total
        Dim SumCounterGrandTotal As Integer
        ' Grand totals are fed only from subtotals, so they always equal the sum of the printed
        ' subtotal rows.
        Dim SumDiscountGrandTotal As Decimal
        Dim SumTotalAmountGrandTotal As Decimal

        ' Set on each pass to say whether the group that just ended needs its subtotal row before
        ' the current row is printed.
        Dim blnIsInsertSubTotal As Boolean

        ' Keys of the previously printed row. They start at -1, but the first pass never compares
        ' them because index 0 is handled on its own.
        Dim intTempShopID As Integer
        Dim intTempVoucherTypeID As Integer

        ' Voucher type name of the last printed row. It labels the subtotal that closes that row's
        ' group.
        Dim strPromoNameForPrint As String

        Dim RowsColspanForSubTotal As Integer

        Dim CellStyleClass As String
        Dim CellHeaderStyleClass As String

        Dim strFullHeader As String

        Dim strLine As String
        Dim strCellStyle As String

        Dim strTempDate As String
        Dim langText As String

        Dim dtmReportDate As Date
        Dim cultureTempDate As CultureInfo

        ' Number of detail rows in the current group. It is shown in the subtotal row and reset to
        ' 0 after it.
        Dim lngDisplayCounter As Integer

        Dim tblReportData As DataTable
        Dim tblLanguage As DataTable

        Dim strCulture As String

        Dim intRowIndex As Integer

        ' Both dates are converted once to MySQL-formatted strings, which are then passed to the
        ' data query.
        Dim StartDateMysqlFormat As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
        Dim EndDateMysqlFormat As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate)


        CellHeaderStyleClass = "smallTdHeader"
        CellStyleClass = "smallText"

        Fm.FormatParam(FormatObject, LangID, objCnn)

        intTempShopID = -1
        intTempVoucherTypeID = -1

        ' The returned DataTable drives every body row. Its rows need the columns read below:
        ' ShopID, VoucherTypeID, VoucherTypeName, ProductLevelCode, ProductLevelName, SaleDate,
        ' the receipt fields, ReferenceNo, DiscountPrice and ReceiptSalePrice.
        tblReportData = IxlaZo_Redeem_GetReportData(dbUtil, objCnn, groupOfShopID, groupOfVoucherTypeID, StartDateMysqlFormat, EndDateMysqlFormat, LangID)

        ' The culture name looked up for LangID is used only to format SaleDate, so dates follow
        ' the report language.
        strCulture = GetCultureStringFromLanguage(dbUtil, objCnn, LangID)
        cultureTempDate = New CultureInfo(strCulture)


        tblLanguage = LangInfo(BZB_REDEEM_LANGID, 1, -1, LangPath)
        ' Column name passed to every GetLanguageText call. For example, LangID 2 gives "lang2".
        langText = "lang" & LangID

        ' The header row has eight cells, and the subtotal and grand-total rows must also add up
        ' to eight columns.
        strLineTemplate.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")

        strLineTemplate.Append("<tr>")
        strFullHeader = GetLanguageText(tblLanguage, 7, langText, "ShopName")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 8, langText, "VoucherTypeName")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 9, langText, "SaleDate")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 10, langText, "ReceiptNo")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 11, langText, "Reference")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")

        ' This column shows the second part of ReferenceNo, not the row's TransactionID field. The
        ' Reference column before it shows the first part.
        strFullHeader = GetLanguageText(tblLanguage, 17, langText, "POS TransactionID")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 12, langText, "Discount")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 13, langText, "Total Price")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strLineTemplate.Append("</tr>")

        ' Build sub total for each shop

        SumTotalAmountGrandTotal = 0

        SumDiscountGrandTotal = 0

        SalePriceSubTotalPerShop = 0
        DiscountSubTotalPerShop = 0

        RowsColspanForSubTotal = 7
        strPromoNameForPrint = ""
        CellStyleClass = "smallText"
        ' With no data rows, only the header row and the closing table tag are produced, and no
        ' total rows.
        If tblReportData.Rows.Count > 0 Then

            ' The loop runs one index past the last row (0 To Count) so the final group's subtotal
            ' can be written on that extra pass. Example: voucher types A, A, B give passes 0 to
            ' 3. Pass 2 sees the type change and closes A, and pass 3 closes B and then exits.
            For intRowIndex = 0 To tblReportData.Rows.Count

                ' The first row never gets a subtotal in front of it, because no group has been
                ' opened yet.
                If intRowIndex = 0 Then
                    blnIsInsertSubTotal = False
                ElseIf intRowIndex = tblReportData.Rows.Count Then
                    blnIsInsertSubTotal = True
                ElseIf tblReportData.Rows(intRowIndex)("VoucherTypeID") <> intTempVoucherTypeID Then
                    blnIsInsertSubTotal = True
                ElseIf tblReportData.Rows(intRowIndex)("ShopID") <> intTempShopID Then
                    blnIsInsertSubTotal = True
                Else
                    blnIsInsertSubTotal = False
                End If


                ' Check for display sub total
                If blnIsInsertSubTotal Then

                    ' Colspan 5 covers the shop, voucher type, sale date, receipt and reference
                    ' columns. The remaining three cells hold the count, discount and sale price,
                    ' which makes up the eight header columns.
                    RowsColspanForSubTotal = 5

                    strLineTemplate.Append("<tr bgColor=""" & GrayBGColor & """>")

                    ' The label uses the previous row's voucher type, which is HTML-encoded. The
                    ' grand total's language entry is 15 and this one is 14.
                    strTempDate = GetLanguageText(tblLanguage, 14, langText, "Summary for") & " " & WebUtility.HtmlEncode(strPromoNameForPrint) & "  "

                    strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ colspan=""" & RowsColspanForSubTotal & """>" & strTempDate & "</td>")
                    strTempDate = Format(lngDisplayCounter, FormatObject.QtyFormat)
                    strLineTemplate.Append("<td align=""center"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")
                    strTempDate = Format(DiscountSubTotalPerShop, FormatObject.CurrencyFormat)
                    strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")
                    strTempDate = Format(SalePriceSubTotalPerShop, FormatObject.CurrencyFormat)
                    strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

                    strLineTemplate.Append("</tr>")

                    ' Add to grand total
                    SumCounterGrandTotal = SumCounterGrandTotal + lngDisplayCounter
                    ' These sums must be added before the reset below, or the closed group would
                    ' be lost from the grand total.
                    SumDiscountGrandTotal = SumDiscountGrandTotal + DiscountSubTotalPerShop
                    SumTotalAmountGrandTotal = SumTotalAmountGrandTotal + SalePriceSubTotalPerShop

                    ' Reset display counter
                    lngDisplayCounter = 0

                    ' Zeroing here starts the next group at the current row, whose amounts are
                    ' added further down in this same pass.
                    DiscountSubTotalPerShop = 0
                    SalePriceSubTotalPerShop = 0

                End If

                ' On the extra pass only the last subtotal is flushed. Leaving here avoids reading
                ' Rows(Count), which is past the end of the table.
                If intRowIndex = tblReportData.Rows.Count Then
                    Exit For
                End If

                strLine = "<tr bgColor= ""white"" >"
                strLineTemplate.Append(strLine)

                ' The shop cell joins code and name with a dash. For example, code 001 and name
                ' Main give "001-Main".
                strTempDate = tblReportData.Rows(intRowIndex)("ProductLevelCode") & "-" & tblReportData.Rows(intRowIndex)("ProductLevelName")
                strLineTemplate.Append("<td align=""left"" class=""" & CellStyleClass & """ >" & WebUtility.HtmlEncode(strTempDate) & "</td>")

                strCellStyle = "<td align=""left"" class=""" & CellStyleClass & """ >"
                strLineTemplate.Append(strCellStyle & WebUtility.HtmlEncode(Convert.ToString(tblReportData.Rows(intRowIndex)("VoucherTypeName"))) & "</td>")

                ' SaleDate is assigned to a Date and printed with the full date format under the
                ' report culture.
                dtmReportDate = tblReportData.Rows(intRowIndex)("SaleDate")
                strTempDate = dtmReportDate.ToString(FormatObject.FullDateFormat, cultureTempDate)
                strLineTemplate.Append("<td align=""center"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

                ' A DBNull header is replaced inside the DataTable row itself so that
                ' GetReceiptHeader receives a string. The change stays in tblReportData.
                If IsDBNull(tblReportData.Rows(intRowIndex)("DocumentTypeHeader")) Then
                    tblReportData.Rows(intRowIndex)("DocumentTypeHeader") = ""
                End If

                strTempDate = GetReceiptHeader(tblReportData.Rows(intRowIndex)("DocumentTypeHeader"), tblReportData.Rows(intRowIndex)("ReceiptYear"), tblReportData.Rows(intRowIndex)("ReceiptMonth"), tblReportData.Rows(intRowIndex)("ReceiptID"))

                ' The visible receipt number is HTML-encoded. The link passes ComputerID, ShopID
                ' and TransactionID to BillDetails.aspx in a 750x600 pop-up.
                strTempDate = "<a class=""" & CellStyleClass & """ href=""JavaScript: newWindow = window.open( '../Reports/BillDetails.aspx?ComputerID=" & tblReportData.Rows(intRowIndex)("ComputerID") & "&ShopID=" & tblReportData.Rows(intRowIndex)("ShopID") & "&TransactionID=" & tblReportData.Rows(intRowIndex)("TransactionID") & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & WebUtility.HtmlEncode(strTempDate) & "</a>"

                strLineTemplate.Append("<td align=""left"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

                ' A null ReferenceNo becomes an empty string in the row, so the split below gets
                ' one empty part and both reference cells come out blank.
                If IsDBNull(tblReportData.Rows(intRowIndex)("ReferenceNo")) Then
                    tblReportData.Rows(intRowIndex)("ReferenceNo") = ""
                End If

                strTempDate = tblReportData.Rows(intRowIndex)("ReferenceNo")

                Dim referenceParts() As String
                ' ReferenceNo holds two values separated by a pipe. For example, "R12|T99" puts
                ' "R12" in the Reference column and "T99" in the POS TransactionID column.
                referenceParts = Split(strTempDate, "|")

                strTempDate = referenceParts(0)
                strLineTemplate.Append("<td align=""center"" class=""" & CellStyleClass & """ >" & WebUtility.HtmlEncode(strTempDate) & "</td>")
                ' Without a pipe, Split returns a single element, so the second column is left
                ' empty instead of indexing past the array.
                If referenceParts.Length > 1 Then
                    strTempDate = referenceParts(1)
                Else
                    strTempDate = ""
                End If
                strLineTemplate.Append("<td align=""center"" class=""" & CellStyleClass & """ >" & WebUtility.HtmlEncode(strTempDate) & "</td>")

                ' A null discount is stored as 0 in the row, so both the currency formatting and
                ' the subtotal sum below work on a number.
                If IsDBNull(tblReportData.Rows(intRowIndex)("DiscountPrice")) Then
                    tblReportData.Rows(intRowIndex)("DiscountPrice") = 0
                End If
                strTempDate = Format(tblReportData.Rows(intRowIndex)("DiscountPrice"), FormatObject.CurrencyFormat)
                strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

                strTempDate = Format(tblReportData.Rows(intRowIndex)("ReceiptSalePrice"), FormatObject.CurrencyFormat)
                strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

                ' Each printed detail row counts once toward its group's count.
                lngDisplayCounter = lngDisplayCounter + 1

                DiscountSubTotalPerShop = DiscountSubTotalPerShop + tblReportData.Rows(intRowIndex)("DiscountPrice")
                SalePriceSubTotalPerShop = SalePriceSubTotalPerShop + tblReportData.Rows(intRowIndex)("ReceiptSalePrice")

                ' The group keys are stored only after the row is printed, so the next pass
                ' compares its row against this one.
                intTempVoucherTypeID = tblReportData.Rows(intRowIndex)("VoucherTypeID")
                strPromoNameForPrint = tblReportData.Rows(intRowIndex)("VoucherTypeName")
                intTempShopID = tblReportData.Rows(intRowIndex)("ShopID")

                strLineTemplate.Append("</tr>")

            Next

            ' Display Grand total
            If tblReportData.Rows.Count > 0 Then

                ' The grand-total row reuses the five-column label span, so its three value cells
                ' line up under the same columns as the subtotals.
                RowsColspanForSubTotal = 5

                strLineTemplate.Append("<tr bgColor=""" & GrayBGColor & """>")

                strTempDate = GetLanguageText(tblLanguage, 15, langText, "Summary All") & "  "
                strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ colspan=""" & RowsColspanForSubTotal & """>" & strTempDate & "</td>")
                strTempDate = Format(SumCounterGrandTotal, FormatObject.QtyFormat)
                strLineTemplate.Append("<td align=""center"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")
                strTempDate = Format(SumDiscountGrandTotal, FormatObject.CurrencyFormat)
                strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")
                strTempDate = Format(SumTotalAmountGrandTotal, FormatObject.CurrencyFormat)
                strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

                strLineTemplate.Append("</tr>")

            End If

        End If ' If tblReportData.Rows.Count > 0 Then
        ' The table is closed in every case, including when there is no data.
        strLineTemplate.Append("</table>")


        Return strLineTemplate.ToString
    End Function

    ''' <summary>
    ''' Shows payments with one currency column per pay type and a row total. A row is one receipt,
    ''' one shop or one sale day, depending on the shop count and the flags. The final summary row
    ''' holds per-pay-type totals, which link to a voucher detail page. The value passed in
    ''' isDisplayByReceipt can be overridden before it is used.
    ''' </summary>
    Friend Function CreateIxlaZoSaleReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal isDailyReport As Boolean, ByVal isMonthlyReport As Boolean, ByVal isDateRangeReport As Boolean, ByVal isDisplayByReceipt As Boolean, ByVal LangPath As String, ByVal reportID As Integer) As String
        Dim strLineTemplate As New StringBuilder

        ' Sub total
        Dim TotalPaymentSubTotalPerShop As Decimal

        Dim RowsColspanForSubTotal As Integer

        Dim CellStyleClass As String
        Dim CellHeaderStyleClass As String

        Dim strFullHeader As String

        Dim strCellStyle As String

        Dim strTempDate As String
        Dim langText As String

        Dim dtmReportDate As Date
        Dim cultureTempDate As CultureInfo

        ' Indexes pay types. The same index picks the header column, the body cell and the
        ' grand-total slot, which keeps those three aligned.
        Dim PayTypeCounter As Integer
        Dim DataCounter As Integer
        ' Walks the rows matched by one Select call while their payments are summed and marked.
        Dim SubDataCounter As Integer

        ' Supplies the pay-type columns. Its rows are read after the data call, and their order
        ' sets the column order.
        Dim tblPayType As DataTable
        Dim tblMainData As DataTable
        Dim tblLanguage As DataTable

        Dim strCulture As String

        Dim selectString As String
        ' Rows of the current output row's group that share one pay type and are not yet
        ' processed.
        Dim tempRowsSubData() As DataRow


        ' Sum of PayPrice for one pay type within one output row.
        Dim rowPayTotalPayment As Decimal
        ' Grand totals per pay type, plus one extra last slot for the sum of all row totals.
        Dim rowPayTotalPaymentAllShop() As Decimal

        Dim StartDateMysqlFormat As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
        Dim EndDateMysqlFormat As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate)

        CellHeaderStyleClass = "smallTdHeader"
        CellStyleClass = "smallText"


        Fm.FormatParam(FormatObject, LangID, objCnn)

        Dim groupOfShopStringSplit() As String
        Dim isGroupByShop As Boolean

        ' The shop list is comma-separated. Its element count decides the layout.
        groupOfShopStringSplit = Split(groupOfShopID, ",")
        ' With one shop, rows are grouped by sale day, unless it is a daily report, which forces
        ' one row per receipt. For example, shop list "3" with isDailyReport set gives receipt
        ' rows.
        If groupOfShopStringSplit.Length = 1 Then
            isGroupByShop = False
            If isDailyReport Then
                isDisplayByReceipt = True
            End If
        Else
            ' With more than one shop, for example "3,5", the report always shows one row per
            ' shop. Per-receipt display is switched off whatever was passed in.
            isGroupByShop = True
            isDisplayByReceipt = False
        End If


        ' A fresh empty table is handed to the data call. The header loop and both total loops
        ' read its rows afterwards.
        tblPayType = New DataTable
        ' The returned rows carry PayTypeID, PayPrice and an IsAlreadyProcess flag, plus the
        ' grouping keys used in the Select filters below.
        tblMainData = IxlaZo_SaleReport_GetReportData(dbUtil, objCnn, groupOfShopID, StartDateMysqlFormat, EndDateMysqlFormat, LangID, isDisplayByReceipt, isGroupByShop, tblPayType)

        strCulture = GetCultureStringFromLanguage(dbUtil, objCnn, LangID)
        cultureTempDate = New CultureInfo(strCulture)

        tblLanguage = LangInfo(BZB_SALEREPORT_LANGID, 1, -1, LangPath)
        langText = "lang" & LangID


        '---- Header creation date
        strLineTemplate.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
        strLineTemplate.Append("<tr>")

        ' The leading columns depend on the mode: three receipt columns, or a single shop or sale
        ' date column. The summary row's colspan of 3 or 1 must match these counts.
        If isDisplayByReceipt Then
            strFullHeader = GetLanguageText(tblLanguage, 5, langText, "SaleDate")
            strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
            strFullHeader = GetLanguageText(tblLanguage, 7, langText, "ReceiptNo")
            strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
            strFullHeader = GetLanguageText(tblLanguage, 10, langText, "Ixlazos TransactionID")
            strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        Else
            If isGroupByShop Then
                strFullHeader = GetLanguageText(tblLanguage, 6, langText, "ShopName")
                strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
            Else
                strFullHeader = GetLanguageText(tblLanguage, 5, langText, "SaleDate")
                strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
            End If
        End If

        ' Pay type names come from data and are HTML-encoded before they are used as headers.
        For PayTypeCounter = 0 To tblPayType.Rows.Count - 1
            strFullHeader = WebUtility.HtmlEncode(Convert.ToString(tblPayType.Rows(PayTypeCounter).Item("PayTypeName")))
            strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        Next

        strFullHeader = GetLanguageText(tblLanguage, 8, langText, "Total Payment")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strLineTemplate.Append("</tr>")

        '-----------------------------------

        'Initialize Data
        ReDim rowPayTotalPaymentAllShop(tblPayType.Rows.Count)
        ' The ReDim above uses Count as the upper bound, so the array has Count+1 slots. With 3
        ' pay types, slots 0 to 2 hold each type's total and slot 3 holds the total of all rows.
        ' This loop zeroes every slot.
        For PayTypeCounter = 0 To rowPayTotalPaymentAllShop.Length - 1
            rowPayTotalPaymentAllShop(PayTypeCounter) = 0
        Next


        CellStyleClass = "smallText"
        ' A data row starts an output row only while its IsAlreadyProcess is still 0. For each pay
        ' type, the rows of the same group are summed and marked as 1, so later rows of that group
        ' are skipped. Example: transaction 10 with Cash 100 and Card 50 prints one row with Cash
        ' 100, Card 50 and total 150, and its second data row is then skipped.
        For DataCounter = 0 To tblMainData.Rows.Count - 1
            'Select just 1 time for each transaction
            If tblMainData.Rows(DataCounter).Item("IsAlreadyProcess") = 0 Then

                strLineTemplate.Append("<tr bgColor= ""white"" >")

                If isDisplayByReceipt Then
                    dtmReportDate = tblMainData.Rows(DataCounter).Item("SaleDate")
                    ' Receipt and day rows use the short DateFormat, while the other two reports
                    ' use FullDateFormat.
                    strTempDate = dtmReportDate.ToString(FormatObject.DateFormat, cultureTempDate)
                    strLineTemplate.Append("<td align=""left"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

                    If IsDBNull(tblMainData.Rows(DataCounter).Item("DocumentTypeHeader")) Then
                        tblMainData.Rows(DataCounter).Item("DocumentTypeHeader") = ""
                    End If
                    strTempDate = GetReceiptHeader(tblMainData.Rows(DataCounter).Item("DocumentTypeHeader"), tblMainData.Rows(DataCounter).Item("ReceiptYear"), tblMainData.Rows(DataCounter).Item("ReceiptMonth"), tblMainData.Rows(DataCounter).Item("ReceiptID"))

                    strTempDate = "<a class=""" & CellStyleClass & """ href=""JavaScript: newWindow = window.open( '../Reports/BillDetails.aspx?ComputerID=" & tblMainData.Rows(DataCounter).Item("ComputerID") & "&ShopID=" & tblMainData.Rows(DataCounter).Item("ShopID") & "&TransactionID=" & tblMainData.Rows(DataCounter).Item("TransactionID") & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & WebUtility.HtmlEncode(strTempDate) & "</a>"
                    strLineTemplate.Append("<td align=""left"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")
                    ' A null BZBSTransactionID is stored as an empty string so it can be assigned
                    ' to a String and encoded.
                    If IsDBNull(tblMainData.Rows(DataCounter).Item("BZBSTransactionID")) Then
                        tblMainData.Rows(DataCounter).Item("BZBSTransactionID") = ""
                    End If
                    strTempDate = tblMainData.Rows(DataCounter).Item("BZBSTransactionID")
                    strLineTemplate.Append("<td align=""left"" class=""" & CellStyleClass & """ >" & WebUtility.HtmlEncode(strTempDate) & "</td>")
                Else
                    If isGroupByShop Then
                        ' In shop mode, the first cell shows only ProductLevelName, without the
                        ' code used in the other reports.
                        strTempDate = tblMainData.Rows(DataCounter).Item("ProductLevelName")
                        strLineTemplate.Append("<td align=""left"" class=""" & CellStyleClass & """ >" & WebUtility.HtmlEncode(strTempDate) & "</td>")
                    Else
                        dtmReportDate = tblMainData.Rows(DataCounter).Item("SaleDate")
                        strTempDate = dtmReportDate.ToString(FormatObject.DateFormat, cultureTempDate)
                        strLineTemplate.Append("<td align=""left"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")
                    End If
                End If


                ' The row total restarts for every output row. It is filled only from the pay-type
                ' cells below.
                TotalPaymentSubTotalPerShop = 0

                For PayTypeCounter = 0 To tblPayType.Rows.Count - 1

                    ' 1. add select string
                    If isDisplayByReceipt Then
                        ' In receipt mode, the group is one transaction on one computer.
                        selectString = "TransactionID = " & tblMainData.Rows(DataCounter).Item("TransactionID") & " AND ComputerID = " & tblMainData.Rows(DataCounter).Item("ComputerID") & " "
                    Else
                        If isGroupByShop Then
                            ' In shop mode, the group is every row of that ProductLevelID across
                            ' the whole date range.
                            selectString = "ProductLevelID = " & tblMainData.Rows(DataCounter).Item("ProductLevelID") & " "
                        Else
                            ' In single-shop mode, the group is one shop on one calendar day,
                            ' matched on separate day, month and year fields.
                            selectString = "ProductLevelID = " & tblMainData.Rows(DataCounter).Item("ProductLevelID") & " AND SaleDay = " & tblMainData.Rows(DataCounter).Item("SaleDay") & " AND " _
                                  & " SaleMonth = " & tblMainData.Rows(DataCounter).Item("SaleMonth") & " AND SaleYear = " & tblMainData.Rows(DataCounter).Item("SaleYear") & " "
                        End If
                    End If

                    ' Filtering on IsAlreadyProcess = 0 keeps rows already summed by an earlier
                    ' output row from being counted twice.
                    selectString &= " AND PayTypeID = " & tblPayType.Rows(PayTypeCounter).Item("PayTypeID") & " AND IsAlreadyProcess = 0 "


                    ' DataTable.Select evaluates the filter as a DataColumn expression over
                    ' tblMainData and returns the matching rows.
                    tempRowsSubData = tblMainData.Select(selectString)
                    If tempRowsSubData.Length <> 0 Then
                        'Sum  payment in the same receiptType

                        rowPayTotalPayment = 0

                        ' Each matched row adds its PayPrice and is marked with 1. The current row
                        ' is marked too when its pay type matches, which is what stops the outer
                        ' loop from printing it again.
                        For SubDataCounter = 0 To tempRowsSubData.Length - 1
                            rowPayTotalPayment = rowPayTotalPayment + tempRowsSubData(SubDataCounter).Item("PayPrice")
                            tempRowsSubData(SubDataCounter).Item("IsAlreadyProcess") = 1
                        Next

                        strTempDate = Format(rowPayTotalPayment, FormatObject.CurrencyFormat)
                        TotalPaymentSubTotalPerShop = TotalPaymentSubTotalPerShop + rowPayTotalPayment
                        rowPayTotalPaymentAllShop(PayTypeCounter) += rowPayTotalPayment
                    Else
                        ' A pay type with no matching rows shows "-" and adds nothing to the
                        ' totals.
                        strTempDate = "-"
                    End If

                    strCellStyle = "<td align=""right"" class=""" & CellStyleClass & """ >"
                    strLineTemplate.Append(strCellStyle & strTempDate & "</td>")

                Next

                strTempDate = Format(TotalPaymentSubTotalPerShop, FormatObject.CurrencyFormat)
                strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")
                ' The row total goes into the array's last slot, which sits past all pay-type
                ' slots.
                rowPayTotalPaymentAllShop(rowPayTotalPaymentAllShop.Length - 1) += TotalPaymentSubTotalPerShop

                strLineTemplate.Append("</tr>")

            End If

        Next

        ' Display Grand total
        If tblMainData.Rows.Count > 0 Then

            If isDisplayByReceipt Then
                ' Colspan 3 covers SaleDate, ReceiptNo and the transaction ID column in receipt
                ' mode. Otherwise it spans the single shop or date column.
                RowsColspanForSubTotal = 3
            Else
                RowsColspanForSubTotal = 1
            End If

            strLineTemplate.Append("<tr bgColor=""" & GrayBGColor & """>")

            strTempDate = GetLanguageText(tblLanguage, 9, langText, "Summary") & "  "
            strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ colspan=""" & RowsColspanForSubTotal & """>" & strTempDate & "</td>")
            For PayTypeCounter = 0 To tblPayType.Rows.Count - 1
                ' Only non-zero pay-type totals get a link. A zero total shows "-".
                If Not rowPayTotalPaymentAllShop(PayTypeCounter) = 0 Then
                    ' The link opens coupon_voucher.aspx with ViewOption=0, the PayTypeID, the
                    ' URL-encoded shop list and both dates. Single quotes in the dates are escaped
                    ' so they stay inside the JavaScript string literal.
                    strTempDate = Format(rowPayTotalPaymentAllShop(PayTypeCounter), FormatObject.CurrencyFormat)
                    strTempDate = "<a class=""" & CellStyleClass & """ href=""JavaScript: newWindow = window.open( '../Reports/coupon_voucher.aspx?" _
                        & "ViewOption=0&PayTypeID=" & tblPayType.Rows(PayTypeCounter).Item("PayTypeID") & "&ShopID=" & WebUtility.UrlEncode(groupOfShopID) & "&StartDate=" & StartDateMysqlFormat.Replace("'", "\'") & "&EndDate=" & EndDateMysqlFormat.Replace("'", "\'") & "', '', 'width=600,height=530,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & strTempDate & "</a>"
                Else
                    strTempDate = "-"
                End If
                strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")
            Next
            ' The last slot holds the sum of every printed row total.
            strTempDate = Format(rowPayTotalPaymentAllShop(rowPayTotalPaymentAllShop.Length - 1), FormatObject.CurrencyFormat)
            strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

            strLineTemplate.Append("</tr>")

        End If

        ' With no data, the table holds only the header row.
        strLineTemplate.Append("</table>")

        Return strLineTemplate.ToString
    End Function

    ''' <summary>
    ''' Lists log records one row per record, with no grouping or totals. The data is filtered by
    ''' shops, dates, function types and a card number search.
    ''' </summary>
    Friend Function CreateValueDesignLogReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal groupOfFunctionType As String, ByVal searchCardNo As String, ByVal LangPath As String, ByVal reportID As Integer) As String
        Dim strLineTemplate As New StringBuilder


        Dim CellStyleClass As String
        Dim CellHeaderStyleClass As String

        Dim strFullHeader As String

        Dim strLine As String

        Dim strTempDate As String
        Dim langText As String

        Dim dtmReportDate As Date
        Dim cultureTempDate As CultureInfo

        Dim lngDisplayCounter As Integer

        Dim tblReportData As DataTable
        Dim tblLanguage As DataTable

        Dim strCulture As String


        Dim StartDateMysqlFormat As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate)
        Dim EndDateMysqlFormat As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate)


        CellHeaderStyleClass = "smallTdHeader"
        CellStyleClass = "smallText"

        Fm.FormatParam(FormatObject, LangID, objCnn)

        ' The function-type list and searchCardNo are passed straight to the query together with
        ' the shop list and dates.
        tblReportData = ValueDesign_Log_GetReportData(dbUtil, objCnn, groupOfShopID, StartDateMysqlFormat, EndDateMysqlFormat, LangID, groupOfFunctionType, searchCardNo)

        strCulture = GetCultureStringFromLanguage(dbUtil, objCnn, LangID)
        cultureTempDate = New CultureInfo(strCulture)

        ' This report uses its own language table, so its entry numbers differ from the other two
        ' reports.
        tblLanguage = LangInfo(VD_LOGREPORT_LANGID, 1, -1, LangPath)
        langText = "lang" & LangID

        strLineTemplate.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
        strLineTemplate.Append("<tr>")
        strFullHeader = GetLanguageText(tblLanguage, 5, langText, "Card No.")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 6, langText, "Function Type")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 7, langText, "Shop Name")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 10, langText, "Sale Date")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 8, langText, "Amount")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 14, langText, "Bonus Amount")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 9, langText, "Receipt No.")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strFullHeader = GetLanguageText(tblLanguage, 11, langText, "Log Time")
        strLineTemplate.Append("<th align=""center"" class=""" & CellHeaderStyleClass & """ bgcolor=""" & AdminBGColor & """ >" & strFullHeader & "</th>")
        strLineTemplate.Append("</tr>")

        CellStyleClass = "smallText"
        ' With no records, only the header row and the closing tag are produced.
        If tblReportData.Rows.Count > 0 Then
            For lngDisplayCounter = 0 To tblReportData.Rows.Count - 1
                strLine = "<tr bgColor= ""white"" >"
                strLineTemplate.Append(strLine)

                ' CardID and Description are assigned to a String and HTML-encoded.
                strTempDate = tblReportData.Rows(lngDisplayCounter)("CardID")
                strLineTemplate.Append("<td align=""left"" class=""" & CellStyleClass & """ >" & WebUtility.HtmlEncode(strTempDate) & "</td>")
                strTempDate = tblReportData.Rows(lngDisplayCounter)("Description")
                strLineTemplate.Append("<td align=""center"" class=""" & CellStyleClass & """ >" & WebUtility.HtmlEncode(strTempDate) & "</td>")

                strTempDate = tblReportData.Rows(lngDisplayCounter)("ProductLevelCode") & "-" & tblReportData.Rows(lngDisplayCounter)("ProductLevelName")
                strLineTemplate.Append("<td align=""left"" class=""" & CellStyleClass & """ >" & WebUtility.HtmlEncode(strTempDate) & "</td>")

                dtmReportDate = tblReportData.Rows(lngDisplayCounter)("SaleDate")
                strTempDate = dtmReportDate.ToString(FormatObject.FullDateFormat, cultureTempDate)
                strLineTemplate.Append("<td align=""center"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

                ' Amount is formatted as currency only when it parses as a number. For example,
                ' "12.5" is shown in currency format, while a non-numeric value is shown as
                ' stored.
                strTempDate = tblReportData.Rows(lngDisplayCounter)("Amount")
                If IsNumeric(strTempDate) Then
                    strTempDate = Format(CDec(strTempDate), FormatObject.CurrencyFormat)
                End If

                strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

                ' BonusAmount follows the same rule as Amount.
                strTempDate = tblReportData.Rows(lngDisplayCounter)("BonusAmount")
                If IsNumeric(strTempDate) Then
                    strTempDate = Format(CDec(strTempDate), FormatObject.CurrencyFormat)
                End If
                strLineTemplate.Append("<td align=""right"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

                ' A null ReceiptID is stored as 0 in the row, so the comparison below treats it
                ' like a missing receipt.
                If IsDBNull(tblReportData.Rows(lngDisplayCounter)("ReceiptID")) Then
                    tblReportData.Rows(lngDisplayCounter)("ReceiptID") = 0
                End If
                ' Without a receipt, the cell shows plain reference text instead of a link. For
                ' example, TransactionID 55 on ComputerID 3 gives "(Ref :55/ 3) ".
                If tblReportData.Rows(lngDisplayCounter)("ReceiptID") = 0 Then
                    strTempDate = "(Ref :" & tblReportData.Rows(lngDisplayCounter)("TransactionID") & "/ " & tblReportData.Rows(lngDisplayCounter)("ComputerID") & ") "
                Else
                    ' The receipt header is built only when a receipt exists, and a null
                    ' DocumentTypeHeader becomes an empty string first.
                    If IsDBNull(tblReportData.Rows(lngDisplayCounter)("DocumentTypeHeader")) Then
                        tblReportData.Rows(lngDisplayCounter)("DocumentTypeHeader") = ""
                    End If
                    strTempDate = GetReceiptHeader(tblReportData.Rows(lngDisplayCounter)("DocumentTypeHeader"), tblReportData.Rows(lngDisplayCounter)("ReceiptYear"), tblReportData.Rows(lngDisplayCounter)("ReceiptMonth"), tblReportData.Rows(lngDisplayCounter)("ReceiptID"))
                    strTempDate = "<a class=""" & CellStyleClass & """ href=""JavaScript: newWindow = window.open( '../Reports/BillDetails.aspx?ComputerID=" & tblReportData.Rows(lngDisplayCounter)("ComputerID") & "&ShopID=" & tblReportData.Rows(lngDisplayCounter)("ShopID") & "&TransactionID=" & tblReportData.Rows(lngDisplayCounter)("TransactionID") & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & WebUtility.HtmlEncode(strTempDate) & "</a>"

                End If
                strLineTemplate.Append("<td align=""left"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")

                ' UpdateDate is the log time and is printed with the full date-time format, while
                ' SaleDate above shows the date only.
                dtmReportDate = tblReportData.Rows(lngDisplayCounter)("UpdateDate")
                strTempDate = dtmReportDate.ToString(FormatObject.FullDateTimeFormat, cultureTempDate)
                strLineTemplate.Append("<td align=""left"" class=""" & CellStyleClass & """ >" & strTempDate & "</td>")
                strLineTemplate.Append("</tr>")
            Next
        End If

        strLineTemplate.Append("</table>")


        Return strLineTemplate.ToString
    End Function

End Module
