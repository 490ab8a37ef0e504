' Builds an HTML fragment of table rows that, for each staff member and shop, shows bill counts,
' payment amounts, each one's share of the totals, and how many working sessions reached a minute
' threshold. The entry function fetches the report rows and fills the working-session table by
' reference, then passes both to the private generator. The generator makes two passes over the
' report rows: the first replaces nulls and sums the totals, and the second writes one row per
' record with percentages against those totals. A grand-total row follows when there are rows.
' Only a closing table tag is written here; no opening tag or header.
Imports MySql.Data.MySqlClient
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports POSDBSQLFront
Imports POSMySQL.POSControl
Imports ReportModule

Module TelralixPriceShift

    ''' <summary>
    ''' Returns the generated HTML. Any failure is logged through InsertErrorDetail with the current
    ''' step name and then rethrown.
    ''' </summary>
    Friend Function CreateTelralixPriceShiftReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, ByVal endDate As String, ByVal groupOfShopID As String, ByVal groupOfPaymentID As String, ByVal searchStaffCode As String, ByVal searchStaffFirstName As String, ByVal searchStaffLastName As String, ByVal LangPath As String, ByVal StaffRoleID As Integer) As String
        Dim dtReportData As DataTable
        ' Filled by the query call (ByRef) with the staff working sessions that the session counts read.
        Dim dtWorkingSession As New DataTable
        ' Holds the stage reached so the logged message shows whether the query or the HTML
        ' generation failed.
        Dim Step_ As String = ""
        Try
            Step_ = "Get Data From DB"

            dtReportData = ReportSQL.TelralixPriceShift_GetReportData(dbUtil, objCnn, groupOfShopID, groupOfPaymentID, startDate, endDate, searchStaffCode, searchStaffFirstName, searchStaffLastName, dtWorkingSession)

            Step_ = "Generate Price Shift Report"

            Return GenPriceShiftReportByTransaction(objCnn, GrayBGColor, AdminBGColor, dtReportData, dtWorkingSession, LangID, LangPath)

        Catch ex As Exception
            Dim ex_str As String
            ex_str = "Sale Report By HourGroup Error At Step : " & Step_ & " : " & ex.ToString
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, ex_str)
            Throw ex
        End Try


    End Function
    Private Function GenPriceShiftReportByTransaction(ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal dtReport As DataTable, ByVal dtWorkingSession As DataTable, ByVal LangID As Integer, ByVal LangPath As String) As String

        Dim ColSpan As Integer
        Dim PctTotalBill, SumPctTotalBill As Decimal
        Dim PctTotalAmount, SumPctTotalAmount As Decimal
        Dim TotalTran As Integer
        Dim TotalPayAmount As Decimal
        Dim StaffWorkingMinute As Integer
        Dim WorkingSessionRows() As DataRow
        Dim countHour4UpSession As Integer
        Dim TotalCountTrans4UpSession As Integer
        ' Runs before any cell is written because every number below is formatted with
        ' ReportUtilModule.FormatObject's QtyFormat or CurrencyFormat.
        ReportUtilModule.Fm.FormatParam(ReportUtilModule.FormatObject, LangID, objCnn)

        Dim dtTmpLangu As DataTable
        Dim SelLangID As String = "lang" & LangID

        Dim i, j As Integer
        Dim PayAmt As Decimal
        Dim BillCount As Integer
        Dim bgColorStyle, CellText As String
        ' A session counts only when TotalWorkingMinute is at least this value. For example, 540
        ' counts and 539 does not.
        Dim LimitMinute As Integer = 540


        ' Page texts for the price shift report. Entry 14 labels the total row, with the inline
        ' Thai text used as the fallback.
        dtTmpLangu = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(PRICESHIFT_LANGID, TextType.PageText, -1, LangPath)


        Dim sb As New System.Text.StringBuilder
        bgColorStyle = "smallText"
        TotalTran = 0
        TotalPayAmount = 0

        'dtReport จะต้องเอา StaffID group
        For i = 0 To dtReport.Rows.Count - 1
            ' Writes zeros back into the DataTable itself, so the sums here and the second pass
            ' both read numbers instead of DBNull.
            If IsDBNull(dtReport.Rows(i)("PayAmount")) Then dtReport.Rows(i)("PayAmount") = 0
            If IsDBNull(dtReport.Rows(i)("NoBill")) Then dtReport.Rows(i)("NoBill") = 0

            ' Totals must be complete before the second loop, because each row's percentage
            ' divides by them.
            TotalTran += dtReport.Rows(i)("NoBill")
            TotalPayAmount += dtReport.Rows(i)("PayAmount")

        Next

        SumPctTotalBill = 0
        SumPctTotalAmount = 0

        ' Second pass: one HTML row per report row, in the order the query returned them.
        For i = 0 To dtReport.Rows.Count - 1

            sb.Append("<tr bgColor=""white"">")
            bgColorStyle = "smallText"

            ' Blank text replaces nulls so the CStr and concatenations below never meet DBNull.
            If IsDBNull(dtReport.Rows(i)("StaffCode")) Then dtReport.Rows(i)("StaffCode") = ""
            If IsDBNull(dtReport.Rows(i)("StaffFirstName")) Then dtReport.Rows(i)("StaffFirstName") = ""
            If IsDBNull(dtReport.Rows(i)("StaffLastName")) Then dtReport.Rows(i)("StaffLastName") = ""
            If IsDBNull(dtReport.Rows(i)("ProductLevelCode")) Then dtReport.Rows(i)("ProductLevelCode") = ""
            If IsDBNull(dtReport.Rows(i)("ProductLevelName")) Then dtReport.Rows(i)("ProductLevelName") = ""

            'ลำดับ
            CellText = CStr(i + 1) & ")"
            ' Row number, one-based. For example, the first row shows "1)".
            sb.Append("<td align=""left"" class=""" & bgColorStyle & """>" & CellText & "</td>")

            CellText = CStr(dtReport.Rows(i)("StaffCode"))
            ' Text is trimmed and then HTML-encoded, so staff and shop names cannot break the
            ' markup.
            sb.Append("<td align=""left"" class=""" & bgColorStyle & """>" & System.Net.WebUtility.HtmlEncode(Trim(CellText)) & "</td>")

            CellText = CStr(dtReport.Rows(i)("StaffFirstName") & " " & dtReport.Rows(i)("StaffLastName"))
            sb.Append("<td align=""left"" class=""" & bgColorStyle & """>" & System.Net.WebUtility.HtmlEncode(Trim(CellText)) & "</td>")

            'Shop
            CellText = CStr(dtReport.Rows(i)("ProductLevelCode") & " " & dtReport.Rows(i)("ProductLevelName"))
            sb.Append("<td align=""left"" class=""" & bgColorStyle & """>" & System.Net.WebUtility.HtmlEncode(Trim(CellText)) & "</td>")

            '************** WorkingMinute, Count
            'ต้อง search จาก ShopID, StaffID จาก WorkingSession
            countHour4UpSession = 0
            ' Matches sessions whose ProductLevelID equals this row's ShopID and whose StaffID
            ' matches. The values are pasted into the filter expression as they are.
            WorkingSessionRows = dtWorkingSession.Select("ProductLevelID = " & dtReport.Rows(i)("ShopID") & " AND StaffID = " & dtReport.Rows(i)("StaffID"))
            For j = 0 To WorkingSessionRows.Length - 1
                ' A null duration becomes 0, so that session never reaches the limit.
                If IsDBNull(WorkingSessionRows(j)("TotalWorkingMinute")) Then WorkingSessionRows(j)("TotalWorkingMinute") = 0
                StaffWorkingMinute = WorkingSessionRows(j)("TotalWorkingMinute")
                If StaffWorkingMinute >= LimitMinute Then countHour4UpSession += 1
            Next

            sb.Append("<td align=""right"" class=""" & bgColorStyle & """>" & Format(countHour4UpSession, ReportUtilModule.FormatObject.QtyFormat) & "</td>")
            ' Accumulates the session counts for the total row. The local starts at the Integer
            ' default of 0.
            TotalCountTrans4UpSession += countHour4UpSession

            'TotalBill
            BillCount = dtReport.Rows(i)("NoBill")
            sb.Append("<td align=""right"" class=""" & bgColorStyle & """>" & Format(BillCount, ReportUtilModule.FormatObject.QtyFormat) & "</td>")

            ' Guards against division by zero when every bill count is zero. For example, 5 bills
            ' out of a total of 20 gives 25.
            If TotalTran <> 0 Then
                PctTotalBill = BillCount * 100 / TotalTran

            Else
                PctTotalBill = 0
            End If

            ' When TotalTran is nonzero, the row shares add up to about 100; otherwise each is 0
            ' and so is the sum.
            SumPctTotalBill += PctTotalBill
            sb.Append("<td align=""right"" class=""" & bgColorStyle & """>" & Format(PctTotalBill, ReportUtilModule.FormatObject.CurrencyFormat) & " %</td>")


            'TotalPayAmount

            PayAmt = dtReport.Rows(i)("PayAmount")

            sb.Append("<td align=""right"" class=""" & bgColorStyle & """>" & Format(PayAmt, ReportUtilModule.FormatObject.CurrencyFormat) & "</td>")

            If TotalPayAmount <> 0 Then

                ' Same share calculation for money. For example, 250 out of 1000 gives 25.
                PctTotalAmount = (PayAmt * 100) / TotalPayAmount

            Else
                PctTotalAmount = 0
            End If

            SumPctTotalAmount += PctTotalAmount

            sb.Append("<td align=""right"" class=""" & bgColorStyle & """>" & Format(PctTotalAmount, ReportUtilModule.FormatObject.CurrencyFormat) & " %</td>")

            sb.Append("</tr>")
        Next

        ' The total row is skipped for an empty result, leaving only the closing tag.
        If dtReport.Rows.Count > 0 Then

            ' Spans the number, code, name and shop columns so the totals line up under their data
            ' columns.
            ColSpan = 4


            sb.Append("<tr bgColor=""#ebebeb"">")

            CellText = ReportUtilModule.RetreiveLanguageText(dtTmpLangu, 14, SelLangID, "ยอดรวมของพนักงานร้าน") & " : "

            sb.Append("<td align=""right""  colspan=""" & ColSpan & """ class=""" & bgColorStyle & """>" & CellText & "</td>")

            sb.Append("<td align=""right"" class=""" & bgColorStyle & """>" & Format(TotalCountTrans4UpSession, ReportUtilModule.FormatObject.QtyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & bgColorStyle & """>" & Format(TotalTran, ReportUtilModule.FormatObject.QtyFormat) & "</td>")

            sb.Append("<td align=""right"" class=""" & bgColorStyle & """>" & Format(SumPctTotalBill, ReportUtilModule.FormatObject.CurrencyFormat) & " %</td>")

            sb.Append("<td align=""right"" class=""" & bgColorStyle & """>" & Format(TotalPayAmount, ReportUtilModule.FormatObject.CurrencyFormat) & "</td>")
            sb.Append("<td align=""right"" class=""" & bgColorStyle & """>" & Format(SumPctTotalAmount, ReportUtilModule.FormatObject.CurrencyFormat) & " %</td>")

            sb.Append("</tr>")

        End If

        ' Written even when there are no rows.
        sb.Append("</table>")

        Return sb.ToString

    End Function


End Module
