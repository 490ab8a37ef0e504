' Builds the HTML body of a receipt process time report from timing rows read from the database.
' The public entry first prepares per-transaction timing data for the shop group and date range,
' then fetches one DataTable. It passes that table to one of two renderers: one row per bill when
' the report is viewed by day, or one row per sale date otherwise. Both renderers append a header
' row and data rows to a StringBuilder, keep running sums of seconds, and hand those sums and a
' count to a shared summary routine that prints averages. Durations are shown as minutes and
' seconds by one helper, and each error is logged with a step label and then rethrown.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSCalculateTransactionTime
Imports pRoMiSeLanguage.pRoMiSeLanguage


Module ReceiptProcessTimeReportModule

    ''' <summary>
    ''' Only the QuickServiceProcessTime report type produces output. Any other viewReportType falls
    ''' into the empty Case Else, and the function returns the empty string set below. reportID goes
    ''' as text to the time calculation but through CInt for the query, so it must be convertible to
    ''' an integer.
    ''' </summary>
    Friend Function CreateReceiptProcessTimeReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                       ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                       ByVal LangID As Integer, ByVal startDate As String, ByVal endDate As String, _
                                       ByVal groupOfShopID As String, ByVal viewDateType As ViewSaleReportBy, ByVal viewReportType As ViewProcessTimeReportType, _
                                       ByVal LangPath As String, ByVal reportID As String) As String
        ' Display Receipt Process Time Report   
        Fm.FormatParam(FormatObject, LangID, objCnn)
        ' FormatObject is passed to the call above before anything is formatted. Both renderers
        ' and the summary later read its QtyFormat, CurrencyFormat, TimeFormat, DateFormat and
        ' CultureString, so that call should stay first.
        Dim dtReport As New DataTable
        CreateReceiptProcessTimeReport = ""

        ' stepStr is set before each stage, so the logged error names the stage that was running
        ' when the exception occurred.
        Dim stepStr As String = ""
        Try
            Select Case viewReportType
                Case ViewProcessTimeReportType.QuickServiceProcessTime
                    stepStr = "Check and Prepare Data In OrderTransactionTimeDetail"
                    ' This step runs before the query, which reads the data it prepares for the
                    ' same shop group, date range and reportID.
                    POSCalculateTransactionTime.POSCalculateTransactionTime.CheckAndCalculateTransactionProcessTimeForShopNotCalculateYet(dbUtil, objCnn, groupOfShopID, startDate, endDate, reportID)

                    stepStr = "Get Data From DB"
                    ' viewDateType goes to both the query and the Select below, so the columns
                    ' dtReport holds match the renderer chosen for the same value.
                    dtReport = ReportSQL.ReceiptProcessTime_CreateProcessTimeReport(dbUtil, objCnn, startDate, endDate, groupOfShopID, LangID, viewDateType, CInt(reportID))

                    stepStr = "Create Receipt Process Time Report : "
                    'Display Report
                    Select Case viewDateType
                        ' ByDay yields the per-receipt listing; every other ViewSaleReportBy value
                        ' goes to the per-date summary.
                        Case ViewSaleReportBy.ByDay
                            'Receipt Base
                            CreateReceiptProcessTimeReport = DisplayQuickServiceProcessTimeReport_ByBill(dbUtil, objCnn, GrayBGColor, AdminBGColor, _
                                                                                       LangID, LangPath, dtReport)
                        Case Else
                            'Summary By Day 
                            CreateReceiptProcessTimeReport = DisplayQuickServiceProcessTimeReport_ByDate(dbUtil, objCnn, GrayBGColor, AdminBGColor, _
                                                                                       LangID, LangPath, dtReport)
                    End Select

                Case Else
            End Select
        Catch ex As Exception
            ' ex.ToString carries the exception type, message and stack trace, so the stored text
            ' keeps the full trace from where the failure happened.
            Dim errStr As String = "Receipt Process Time Report Error At Step : " & stepStr & " : " & ex.ToString
            InsertErrorDetail(dbUtil, objCnn, errStr)
            ' The exception is rethrown after logging, so the caller still sees the failure and
            ' gets no partial HTML.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Renders one row per receipt with ten columns: linked receipt number, item quantity, net
    ''' price, four clock times and three durations. Each caption is looked up by numeric ID in the
    ''' column named for LangID, with a literal passed alongside the ID. The three duration sums and
    ''' the row count go to the summary, which also prints the formula panel for this view.
    ''' </summary>
    Private Function DisplayQuickServiceProcessTimeReport_ByBill(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                       ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                       ByVal LangID As Integer, ByVal LangPath As String, ByVal dtReport As DataTable) As String
        ' Display Receipt Process Time Report  By Bill 

        Dim dtProcessTimeLangData As DataTable
        Dim stepStr As String = ""
        Try
            ' Loaded once per call and shared with ConvertSecondsToTime and the summary routine,
            ' which look up further caption IDs in the same table.
            dtProcessTimeLangData = LangInfo(RECEIPTPROCESSTIME_LANGID, TextType.PageText, -1, LangPath)

            ' rowQty starts at 0 (the VB default) and ends equal to dtReport.Rows.Count, since it
            ' is incremented once per loop pass.
            Dim rowQty As Integer
            ' Selects the caption column; for example, LangID 2 reads column "lang2".
            Dim langText As String = "lang" & CStr(LangID)

            Dim outputString As New System.Text.StringBuilder
            Dim cssClass As String

            Dim displayReceiptHeader As String
            Dim displayStr As String
            Dim displayVoidStatus As String

            ' Receipt Detail
            cssClass = "smallText"
            '  Set Table Header
            Dim TR As String = "<tr>"
            ' Column order here must match the order of the cells appended per row in the loop
            ' below.
            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 1, langText, "เลขที่บิล") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 2, langText, "จำนวนสินค้า") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 3, langText, "ราคาสุทธิ") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 4, langText, "First Order Time") & "</td>"


            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 5, langText, "Paid Time") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 6, langText, "Send To KDS Time") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 7, langText, "Last Finish Order Time") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 8, langText, "Total Bill Time") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 9, langText, "Order Time") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 10, langText, "Process Time") & "</td>"
            TR = TR & "</tr>"
            ' The output starts with this header row. No opening table tag is written in this
            ' function, while the end of the loop appends </table>.
            outputString.Append(TR)

            ' The totals add only values that are not DBNull, but rowQty counts every row, so rows
            ' with null durations still enter the divisor. For example, TotalBillTime values 100,
            ' DBNull and 200 sum to 300 over 3 rows, giving an average of 100 seconds, shown as
            ' 01:40.
            Dim totalBillTime As Integer = 0
            Dim totalOrderTime As Integer = 0
            Dim totalProcessTime As Integer = 0

            For i As Integer = 0 To dtReport.Rows.Count - 1
                outputString.Append("<tr bgColor=""white"">")
                ' REFUND or REFUND_CANCEL_RECEIPT gets red text here and the displayVoidStatus
                ' suffix below. Both checks must use the same status list.
                Select Case dtReport.Rows(i).Item("TransactionStatusID")
                    Case POSDBSQLFront.TransactionStatus.REFUND, POSDBSQLFront.TransactionStatus.REFUND_CANCEL_RECEIPT
                        cssClass = "smallRedText"
                    Case Else
                        cssClass = "smallText"
                End Select

                'Set Receipt Header 
                If IsDBNull(dtReport.Rows(i).Item("DocumentTypeHeader")) Then dtReport.Rows(i).Item("DocumentTypeHeader") = ""
                ' A DBNull header is replaced with "" inside dtReport itself, so the caller's
                ' table is changed before CStr reads it. GetReceiptHeader receives the header,
                ' year, month and receipt ID.
                displayReceiptHeader = GetReceiptHeader(CStr(dtReport.Rows(i).Item("DocumentTypeHeader")), CInt(dtReport.Rows(i).Item("ReceiptYear")), _
                                                        CInt(dtReport.Rows(i).Item("ReceiptMonth")), CStr(dtReport.Rows(i).Item("ReceiptID")))

                Select Case dtReport.Rows(i).Item("TransactionStatusID")
                    Case POSDBSQLFront.TransactionStatus.REFUND, POSDBSQLFront.TransactionStatus.REFUND_CANCEL_RECEIPT
                        displayVoidStatus = " (" & GetLanguageText(dtProcessTimeLangData, 16, langText, "ยกเลิก") & ") "
                    Case Else
                        displayVoidStatus = ""
                End Select
                ' The anchor always carries class smallText, even in a refund row. The void suffix
                ' sits outside the anchor, in the cell styled by cssClass. The popup URL passes
                ' ComputerID, ShopID and TransactionID to BillDetails.aspx.
                displayStr = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtReport.Rows(i).Item("ComputerID") & "&ShopID=" & _
    dtReport.Rows(i).Item("ShopID") & "&TransactionID=" & dtReport.Rows(i).Item("TransactionID") & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & displayReceiptHeader & "</a>" & displayVoidStatus
                outputString.Append("<td align=""left"" class=""" & cssClass & """>" & displayStr & "</td>")

                ' The item quantity uses QtyFormat and the price below uses CurrencyFormat, both
                ' from FormatObject.
                displayStr = Format(dtReport.Rows(i).Item("ReceiptTotalAmount"), FormatObject.QtyFormat)
                outputString.Append("<td align=""right"" class=""" & cssClass & """>" & displayStr & "</td>")

                displayStr = Format(dtReport.Rows(i).Item("ReceiptPayPrice"), FormatObject.CurrencyFormat)
                outputString.Append("<td align=""right"" class=""" & cssClass & """>" & displayStr & "</td>")

                ' Each clock column shows an empty cell when the value is DBNull and otherwise
                ' uses TimeFormat.
                If IsDBNull(dtReport.Rows(i).Item("FirstOrderTime")) Then
                    displayStr = ""
                Else
                    displayStr = Format(dtReport.Rows(i).Item("FirstOrderTime"), FormatObject.TimeFormat)
                End If
                outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")

                If IsDBNull(dtReport.Rows(i).Item("PaidTime")) Then
                    displayStr = ""
                Else
                    displayStr = Format(dtReport.Rows(i).Item("PaidTIme"), FormatObject.TimeFormat)
                End If
                outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")

                If IsDBNull(dtReport.Rows(i).Item("FirstSendToKDSTime")) Then
                    displayStr = ""
                Else
                    displayStr = Format(dtReport.Rows(i).Item("FirstSendToKDSTime"), FormatObject.TimeFormat)
                End If
                outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")

                If IsDBNull(dtReport.Rows(i).Item("LastFinishOrderTime")) Then
                    displayStr = ""
                Else
                    displayStr = Format(dtReport.Rows(i).Item("LastFinishOrderTime"), FormatObject.TimeFormat)
                End If
                outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")

                If IsDBNull(dtReport.Rows(i).Item("TotalBillTime")) Then
                    displayStr = ""
                Else
                    ' The cell shows the mm:ss text, while the running total adds the raw seconds
                    ' so the summary can average them.
                    displayStr = ConvertSecondsToTime(CInt(dtReport.Rows(i).Item("TotalBillTime")), dtProcessTimeLangData, langText)
                    totalBillTime += CInt(dtReport.Rows(i).Item("TotalBillTime"))


                End If
                outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")

                If IsDBNull(dtReport.Rows(i).Item("OrderTime")) Then
                    displayStr = ""
                Else
                    displayStr = ConvertSecondsToTime(CInt(dtReport.Rows(i).Item("OrderTime")), dtProcessTimeLangData, langText)
                    totalOrderTime += CInt(dtReport.Rows(i).Item("OrderTime"))
                End If
                outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")

                If IsDBNull(dtReport.Rows(i).Item("ProcessTime")) Then
                    displayStr = ""
                Else
                    displayStr = ConvertSecondsToTime(CInt(dtReport.Rows(i).Item("ProcessTime")), dtProcessTimeLangData, langText)
                    totalProcessTime += CInt(dtReport.Rows(i).Item("ProcessTime"))
                End If
                outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")

                outputString.Append("</tr>")

                ' Every row is counted, including REFUND and REFUND_CANCEL_RECEIPT rows, so they
                ' share in the summary averages.
                rowQty += 1

            Next

            ' Closes the data table before the summary block, which opens its own tables.
            outputString.Append("</table>")

            ' With no rows the summary is skipped, so the result is just the header row and
            ' </table>.
            If dtReport.Rows.Count <> 0 Then
                ' True turns on the formula panel that explains how the three durations are
                ' derived.
                DisplaySummaryQuickServiceProcessTime(dbUtil, objCnn, GrayBGColor, AdminBGColor, _
                                                      dtProcessTimeLangData, langText, rowQty, _
                                                      totalBillTime, totalOrderTime, totalProcessTime, True, outputString)
            End If

            DisplayQuickServiceProcessTimeReport_ByBill = outputString.ToString
        Catch ex As Exception
            Dim errStr As String = "Receipt Process Time Report Error At Step : " & stepStr & " : " & ex.ToString
            InsertErrorDetail(dbUtil, objCnn, errStr)
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' Renders one row per SaleDate with the receipt count and per-day averages of three durations.
    ''' Each duration column holds summed seconds for that day, divided here by NoReceipt. Raw sums
    ''' and receipt counts accumulate so the summary can give one overall average. This view passes
    ''' False, so no formula panel is printed.
    ''' </summary>
    Private Function DisplayQuickServiceProcessTimeReport_ByDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                       ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                       ByVal LangID As Integer, ByVal LangPath As String, ByVal dtReport As DataTable) As String
        ' Display Receipt Process Time Report  By Date 

        Dim dtProcessTimeLangData As DataTable
        Dim stepStr As String = ""
        Try
            dtProcessTimeLangData = LangInfo(RECEIPTPROCESSTIME_LANGID, TextType.PageText, -1, LangPath)

            Dim langText As String = "lang" & CStr(LangID)

            Dim outputString As New System.Text.StringBuilder
            ' No refund styling applies in this view; every cell uses smallText.
            Dim cssClass As String = "smallText"

            Dim displayStr As String
            Dim aveValue As Integer
            Dim noReceipt As Integer

            Dim displayDate As Date
            Dim displayDateStr As String

            '  Set Table Header
            Dim TR As String = "<tr>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 17, langText, "วันที่") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 18, langText, "จำนวนใบเสร็จ") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 8, langText, "Total Bill Time") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 9, langText, "Order Time") & "</td>"

            TR = TR & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & _
                                                   GetLanguageText(dtProcessTimeLangData, 10, langText, "Process Time") & "</td>"
            TR = TR & "</tr>"
            outputString.Append(TR)

            Dim totalBill As Integer = 0
            Dim totalBillTime As Integer = 0
            Dim totalOrderTime As Integer = 0
            Dim totalProcessTime As Integer = 0

            cssClass = "smallText"
            For i As Integer = 0 To dtReport.Rows.Count - 1
                outputString.Append("<tr bgColor=""white"">")
                ' SaleDate must convert with CDate. It is displayed with FormatObject.DateFormat
                ' and CultureString.
                displayDate = CDate(dtReport.Rows(i).Item("SaleDate"))
                displayDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForDisplay(displayDate, FormatObject.DateFormat, FormatObject.CultureString)
                outputString.Append("<td align=""left"" class=""" & cssClass & """>" & displayDateStr & "</td>")

                ' A NoReceipt of 0 leaves the three duration cells blank and adds nothing to the
                ' time sums, which also avoids dividing by zero.
                noReceipt = CInt(dtReport.Rows(i).Item("NoReceipt"))
                displayStr = Format(dtReport.Rows(i).Item("NoReceipt"), FormatObject.QtyFormat)
                outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")

                If IsDBNull(dtReport.Rows(i).Item("TotalBillTime")) Then
                    displayStr = ""
                Else
                    If noReceipt = 0 Then
                        displayStr = ""
                    Else
                        ' Dividing the summed seconds by the receipt count gives a Decimal, and CInt
                        ' rounds half to even. For example, 125 seconds over 2 receipts is 62.5, which
                        ' becomes 62 and shows as "01:02".
                        aveValue = CInt(dtReport.Rows(i).Item("TotalBillTime") / noReceipt)
                        displayStr = ConvertSecondsToTime(aveValue, dtProcessTimeLangData, langText)
                        ' The raw daily sum is added, not the daily average, so the summary gives
                        ' a receipt-weighted mean. For example, a day with 600 seconds over 3
                        ' receipts and a day with 300 seconds over 1 total 900 over 4 receipts,
                        ' which is 225 seconds (03:45), not the 250 seconds a mean of the daily
                        ' averages would give.
                        totalBillTime += CInt(dtReport.Rows(i).Item("TotalBillTime"))
                    End If
                End If
                outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")

                If IsDBNull(dtReport.Rows(i).Item("OrderTime")) Then
                    displayStr = ""
                Else
                    If noReceipt = 0 Then
                        displayStr = ""
                    Else
                        aveValue = CInt(dtReport.Rows(i).Item("OrderTime") / noReceipt)
                        displayStr = ConvertSecondsToTime(aveValue, dtProcessTimeLangData, langText)
                        totalOrderTime += CInt(dtReport.Rows(i).Item("OrderTime"))
                    End If
                End If
                outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")

                If IsDBNull(dtReport.Rows(i).Item("ProcessTime")) Then
                    displayStr = ""
                Else
                    If noReceipt = 0 Then
                        displayStr = ""
                    Else
                        aveValue = CInt(dtReport.Rows(i).Item("ProcessTime") / noReceipt)
                        displayStr = ConvertSecondsToTime(aveValue, dtProcessTimeLangData, langText)
                        totalProcessTime += CInt(dtReport.Rows(i).Item("ProcessTime"))
                    End If
                End If
                outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")

                outputString.Append("</tr>")

                ' Receipts are counted even on days whose duration values were DBNull, so those
                ' receipts still enter the summary divisor.
                totalBill += noReceipt

            Next

            outputString.Append("</table>")

            If dtReport.Rows.Count <> 0 Then
                ' totalBill can be 0 here even when rows exist, because only the row count is
                ' checked; the summary then prints "-".
                DisplaySummaryQuickServiceProcessTime(dbUtil, objCnn, GrayBGColor, AdminBGColor, _
                                                      dtProcessTimeLangData, langText, totalBill, _
                                                      totalBillTime, totalOrderTime, totalProcessTime, False, outputString)
            End If



            DisplayQuickServiceProcessTimeReport_ByDate = outputString.ToString
        Catch ex As Exception
            Dim errStr As String = "Receipt Process Time Report Error At Step : " & stepStr & " : " & ex.ToString
            InsertErrorDetail(dbUtil, objCnn, errStr)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Appends to the caller's builder an outer layout table with a spacer cell, a bordered table
    ''' of three averages, and, when displayDescription is True, a formula panel. Each average is
    ''' CInt(total / count), rounded half to even as in the per-date view. A count of 0 prints "-".
    ''' The count is all rows in the per-bill view and summed receipts in the per-date view.
    ''' </summary>
    Private Sub DisplaySummaryQuickServiceProcessTime(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                            ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                            ByVal dtProcessTimeLangData As DataTable, ByVal langText As String, ByVal totalBill As Integer, _
                            ByVal totalBillTime As Integer, ByVal totalOrderTime As Integer, ByVal totalProcessTime As Integer, _
                            ByVal displayDescription As Boolean, ByRef outputString As System.Text.StringBuilder)
        Dim displayStr As String
        Dim cssClass As String = "smallText"
        ' Spans the label and value columns of the averages table so the heading sits across both.
        Dim colspan As Integer = 2

        Dim aveValue As Integer

        outputString.Append("<br><table><tr>")
        outputString.Append("<td  width=""10%""></td>")
        outputString.Append("<td valign=""Top"">")
        ' Average
        outputString.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")
        outputString.Append("<tr bgColor=""" & AdminBGColor & """>")
        ' The heading joins caption 13, then the count formatted with QtyFormat, then caption 14,
        ' with the count and caption 14 in parentheses.
        displayStr = GetLanguageText(dtProcessTimeLangData, 13, langText, "สรุปเวลาเฉลี่ย") & "(" & Format(totalBill, FormatObject.QtyFormat) & " " & GetLanguageText(dtProcessTimeLangData, 14, langText, "บิล") & ") "
        outputString.Append("<td colspan=""" & CStr(colspan) & """ align=""center"" class=""tdHeader"">" & displayStr & "</td>")

        outputString.Append("</tr>")

        outputString.Append("<tr bgColor=""white"">")
        displayStr = GetLanguageText(dtProcessTimeLangData, 8, langText, "Total Bill Time")
        outputString.Append("<td align=""left"" class=""" & cssClass & """>" & displayStr & "</td>")

        If totalBill = 0 Then
            displayStr = "-"
        Else
            ' For example, 3725 seconds over 2 bills is 1862.5, which CInt turns into 1862, shown
            ' as 31:02.
            aveValue = CInt(totalBillTime / totalBill)
            displayStr = ConvertSecondsToTime(aveValue, dtProcessTimeLangData, langText)
        End If

        outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")
        outputString.Append("</tr>")

        outputString.Append("<tr bgColor=""white"">")
        displayStr = GetLanguageText(dtProcessTimeLangData, 9, langText, "Order Time")
        outputString.Append("<td align=""left"" class=""" & cssClass & """>" & displayStr & "</td>")

        If totalBill = 0 Then
            displayStr = "-"
        Else
            aveValue = CInt(totalOrderTime / totalBill)
            displayStr = ConvertSecondsToTime(aveValue, dtProcessTimeLangData, langText)
        End If

        outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")
        outputString.Append("</tr>")

        outputString.Append("<tr bgColor=""white"">")
        displayStr = GetLanguageText(dtProcessTimeLangData, 10, langText, "Process Time")
        outputString.Append("<td align=""left"" class=""" & cssClass & """>" & displayStr & "</td>")

        If totalBill = 0 Then
            displayStr = "-"
        Else
            aveValue = CInt(totalProcessTime / totalBill)
            displayStr = ConvertSecondsToTime(aveValue, dtProcessTimeLangData, langText)
        End If

        outputString.Append("<td align=""center"" class=""" & cssClass & """>" & displayStr & "</td>")
        outputString.Append("</tr>")

        outputString.Append("</table>")

        outputString.Append("</td>")
        ' The formula panel uses GrayBGColor and the same caption IDs as the column headers, so
        ' each formula uses the same text as the matching column headers.
        If displayDescription = True Then
            ' Description
            outputString.Append("<td  width=""30%""></td>")
            outputString.Append("<td valign=""Bottom"">")
            outputString.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">")
            outputString.Append("<tr bgColor=""" & GrayBGColor & """>")
            ' Total Bill Time is described as the last finish order time minus the first order
            ' time.
            displayStr = GetLanguageText(dtProcessTimeLangData, 8, langText, "Total Bill Time") & " = " & GetLanguageText(dtProcessTimeLangData, 7, langText, "Last Finish Order Time") & " - " & GetLanguageText(dtProcessTimeLangData, 4, langText, "First Order Time")
            outputString.Append("<td align=""left"" class=""" & cssClass & """>" & displayStr & "</td>")
            outputString.Append("</tr>")

            outputString.Append("<tr bgColor=""" & GrayBGColor & """>")
            ' Order Time is described as the paid time minus the first order time.
            displayStr = GetLanguageText(dtProcessTimeLangData, 9, langText, "Order Time") & " = " & GetLanguageText(dtProcessTimeLangData, 5, langText, "Paid Time") & " - " & GetLanguageText(dtProcessTimeLangData, 4, langText, "First Order Time")
            outputString.Append("<td align=""left"" class=""" & cssClass & """>" & displayStr & "</td>")
            outputString.Append("</tr>")

            outputString.Append("<tr bgColor=""" & GrayBGColor & """>")
            ' Process Time is described as the last finish order time minus the send-to-KDS time.
            displayStr = GetLanguageText(dtProcessTimeLangData, 10, langText, "Process Time") & " = " & GetLanguageText(dtProcessTimeLangData, 7, langText, "Last Finish Order Time") & " - " & GetLanguageText(dtProcessTimeLangData, 6, langText, "Send To KDS Time")
            outputString.Append("<td align=""left"" class=""" & cssClass & """>" & displayStr & "</td>")
            outputString.Append("</tr>")

            outputString.Append("</table>")
            outputString.Append("</td>")
        End If

        ' Closes the outer layout row and table opened at the start of this routine.
        outputString.Append("</tr></table>")
    End Sub

    ''' <summary>
    ''' The returned value is the zero-padded minutes:seconds string set by the final assignment.
    ''' Minutes are not capped at 59, so 3725 seconds gives minute 62 and second 5, shown as
    ''' "62:05".
    ''' </summary>
    Private Function ConvertSecondsToTime(ByVal secondTime As Integer, ByVal dtProcessTimeLangData As DataTable, ByVal langText As String) As String
        Dim minute, second As Integer
        ' Integer division \ truncates toward zero and Mod keeps the sign of the dividend, so a
        ' negative input makes both parts negative.
        minute = secondTime \ 60
        second = secondTime Mod 60

        ConvertSecondsToTime = ""
        If minute <> 0 Then ConvertSecondsToTime = ConvertSecondsToTime & CStr(minute) & " " & GetLanguageText(dtProcessTimeLangData, 11, langText, "นาที") & " "
        If second <> 0 Then ConvertSecondsToTime = ConvertSecondsToTime & CStr(second) & " " & GetLanguageText(dtProcessTimeLangData, 12, langText, "วินาที")
        ' Format with "00" pads single digits, so 65 seconds becomes "01:05" and 0 becomes
        ' "00:00".
        ConvertSecondsToTime = Format(minute, "00") & ":" & Format(second, "00")
    End Function
End Module
