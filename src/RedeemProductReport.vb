' Builds an HTML table of member product redemptions for a date range, selected member groups and
' shops. CreateRedeemProductReport fetches the rows into a DataTable and passes them to
' DisplayRedeemProductByProductAndMemberDetailReport, which writes the markup. The
' ViewRedeemProductType value travels through both steps: it shapes the query and decides which
' leading columns and what summary span the renderer uses. Both functions share FormatObject for
' date, quantity and currency formats. Any failure is logged through InsertErrorDetail with the
' step name and then rethrown.
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSUtilSQL
Imports MySql.Data.MySqlClient


Module RedeemProductReport
    ''' <summary>
    ''' Runs in two steps, query then render, and records in currentStep which one is active so a
    ''' logged error names the failing stage; the caller gets the HTML string.
    ''' </summary>
    Friend Function CreateRedeemProductReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, ByVal endDate As String, ByVal groupOfMemberGroupID As String, ByVal groupOfViewShopID As String, ByVal viewReportType As ViewRedeemProductType, ByVal LangPath As String, ByVal reportID As String) As String
        ' Runs before any step so that the renderer's Format calls read DateFormat, QtyFormat and
        ' CurrencyFormat from FormatObject already set for LangID.
        Fm.FormatParam(FormatObject, LangID, objCnn)

        Dim dtReport As New DataTable
        Dim textReturn As String

        Dim currentStep As String = ""
        Try
            currentStep = "Get Data From DB"
            ' Receives every filter unchanged, including viewReportType, so the returned columns
            ' match the layout the renderer picks for the same view type.
            dtReport = MemberRedeemProduct_CreateMemberRedeemProductReport(dbUtil, objCnn, groupOfMemberGroupID, startDate, endDate, groupOfViewShopID, LangID, viewReportType, reportID)

            currentStep = "Create Reddm Report : "
            ' The DataTable is passed by reference, and the renderer writes empty strings over
            ' DBNull text cells in it.
            textReturn = DisplayRedeemProductByProductAndMemberDetailReport(dbUtil, objCnn, GrayBGColor, AdminBGColor, LangID, LangPath, dtReport, viewReportType)

        Catch ex As Exception
            ' The full exception text, stack included, goes into the stored message after the step
            ' label.
            Dim strError As String = "Redeem Product Report Error At Step : " & currentStep & " : " & ex.ToString

            InsertErrorDetail(dbUtil, objCnn, strError)
            Throw ex
        End Try

        Return textReturn
    End Function

    ''' <summary>
    ''' Writes a header row, one row per DataTable row and a summary row, all into one
    ''' StringBuilder. The set of leading columns depends on viewType, while the six product,
    ''' quantity, point and price columns are always written.
    ''' </summary>
    Private Function DisplayRedeemProductByProductAndMemberDetailReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal LangPath As String, ByVal dtReport As DataTable, ByVal viewType As ViewRedeemProductType) As String
        Fm.FormatParam(FormatObject, LangID, objCnn)

        Dim currentStep As String = ""
        Dim textReturn As System.Text.StringBuilder

        Try


            ' Loads the page text table once; each header label is then looked up in it by a
            ' numeric text ID together with a literal label.
            Dim dtLayoutName As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(REDEEMPRODUCTREPORT_LANGID, TextType.PageText, -1, LangPath)

            ' Picks the language column by number; for example LangID 2 reads column "lang2".
            Dim langField As String = "lang" & LangID
            Dim fieldClass As String = "smallText"
            ' Counts the columns before Total Point so the summary label spans them and the point
            ' total lands under that column. ListMemberDetailByProductAndDate has shop, date,
            ' three member columns, product code, name and quantity, which is 8; SummaryByProduct
            ' has only product code, name and quantity, which is 3.
            Dim colspanSummary As Integer
            Dim strHeader As String
            Dim countRow As Integer
            ' priceCard is the unit price of the current row and priceSum its line total;
            ' totalPoint and totalCardPrice accumulate over all rows.
            Dim priceCard, priceSum, totalPoint, totalCardPrice As Decimal

            textReturn = New System.Text.StringBuilder

            Dim fieldText As String


            fieldClass = "smallText"

            'หาจำนวน Column
            Select Case viewType
                Case ViewRedeemProductType.ListMemberDetailByProductAndDate
                    colspanSummary = 8
                Case ViewRedeemProductType.SummaryByMemberByProduct
                    colspanSummary = 6
                Case ViewRedeemProductType.SummaryByProductPerShop
                    colspanSummary = 4
                Case ViewRedeemProductType.SummaryByProduct
                    colspanSummary = 3
            End Select

            'แสดงหัวตารางตามรูปแบบ viewType
            If viewType = ViewRedeemProductType.ListMemberDetailByProductAndDate Then
            Else
            End If

            ' Header cells are added in the same order as the data cells below, so each Select
            ' Case here must match its counterpart in the row loop.
            strHeader = "<tr>"
            'Header 
            Select Case viewType
                Case ViewRedeemProductType.ListMemberDetailByProductAndDate
                    '1. Shop Branch
                    strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 9, langField, "ร้าน") & "</td>"
                    '2. Redeem Date
                    strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 10, langField, "วันที่แลก") & "</td>"
                Case ViewRedeemProductType.SummaryByProductPerShop
                    '1. Shop Branch
                    strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 9, langField, "ร้าน") & "</td>"
            End Select

            ' Member columns appear only in the two views that list members; product-level views
            ' skip them.
            Select Case viewType
                Case ViewRedeemProductType.ListMemberDetailByProductAndDate, ViewRedeemProductType.SummaryByMemberByProduct
                    '3. Member Group Name
                    strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 18, langField, "กลุ่มสมาชิก") & "</td>"
                    '4. Member Code
                    strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 11, langField, "รหัสสมาชิก") & "</td>"
                    '5. Member Name
                    strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 12, langField, "ชื่อ-นามสกุล") & "</td>"
            End Select

            '6. Product Code
            strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 19, langField, "รหัสสินค้า") & "</td>"
            '7. Product Name
            strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 13, langField, "สินค้า") & "</td>"
            '8. Quantity
            strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 14, langField, "จำนวน") & "</td>"
            '9. Total Point
            strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 15, langField, "จำนวนแต้มที่ใช้") & "</td>"
            '10. Price per Unit
            strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 16, langField, "ราคา/หน่วย") & "</td>"
            '11. Price 
            strHeader = strHeader & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(dtLayoutName, 17, langField, "ราคารวม") & "</td>"

            ' The header row is finished before any data row is appended.
            strHeader = strHeader & "</tr>"

            textReturn.Append(strHeader)


            'Clear Sum
            totalPoint = 0
            ' Both totals start at zero, so an empty DataTable still produces a summary row
            ' showing zero points and zero price.
            totalCardPrice = 0

            ' Walks rows in the order the query returned them, with no grouping or sorting here.
            For countRow = 0 To dtReport.Rows.Count - 1
                'แสดงข้อมูลรายละเอียดแต่ละรายการ
                textReturn.Append("<tr bgColor=""white"">")

                Select Case viewType
                    ' Only these two views start with the shop column.
                    ' ListMemberDetailByProductAndDate also adds the redeem date.
                    Case ViewRedeemProductType.ListMemberDetailByProductAndDate
                        '1. Shop Branch
                        If IsDBNull(dtReport.Rows(countRow).Item("ProductLevelCode")) Then dtReport.Rows(countRow).Item("ProductLevelCode") = "" 'Save
                        ' Null shop code and name are written back into the table as empty
                        ' strings, so the joined text becomes " : " rather than raising a DBNull
                        ' conversion error.
                        If IsDBNull(dtReport.Rows(countRow).Item("ProductLevelName")) Then dtReport.Rows(countRow).Item("ProductLevelName") = "" 'Save
                        fieldText = dtReport.Rows(countRow).Item("ProductLevelCode") & " : " & dtReport.Rows(countRow).Item("ProductLevelName")
                        textReturn.Append("<td align=""center"" class=""" & fieldClass & """>" & System.Net.WebUtility.HtmlEncode(fieldText) & "</td>")

                        '2. Redeem Date
                        fieldText = Format(dtReport.Rows(countRow).Item("RedeemDate"), FormatObject.DateFormat)
                        ' The date is formatted with the language-specific DateFormat and is not
                        ' HTML-encoded, unlike the text columns.
                        textReturn.Append("<td align=""center"" class=""" & fieldClass & """>" & fieldText & "</td>")

                    Case ViewRedeemProductType.SummaryByProductPerShop
                        '1. Shop Branch
                        If IsDBNull(dtReport.Rows(countRow).Item("ProductLevelCode")) Then dtReport.Rows(countRow).Item("ProductLevelCode") = "" 'Save
                        If IsDBNull(dtReport.Rows(countRow).Item("ProductLevelName")) Then dtReport.Rows(countRow).Item("ProductLevelName") = "" 'Save
                        fieldText = dtReport.Rows(countRow).Item("ProductLevelCode") & " : " & dtReport.Rows(countRow).Item("ProductLevelName")
                        textReturn.Append("<td align=""center"" class=""" & fieldClass & """>" & System.Net.WebUtility.HtmlEncode(fieldText) & "</td>")

                End Select

                ' Must stay in step with the header Select Case on member columns, or cells shift
                ' under the wrong headings.
                Select Case viewType
                    Case ViewRedeemProductType.ListMemberDetailByProductAndDate, ViewRedeemProductType.SummaryByMemberByProduct
                        '3. Member Group Name
                        If IsDBNull(dtReport.Rows(countRow).Item("MemberGroupName")) Then dtReport.Rows(countRow).Item("MemberGroupName") = "" 'Save
                        fieldText = dtReport.Rows(countRow).Item("MemberGroupName")
                        textReturn.Append("<td align=""left"" class=""" & fieldClass & """>" & System.Net.WebUtility.HtmlEncode(fieldText) & "</td>")

                        '4. Member Code
                        textReturn.Append("<td align=""left"" class=""" & fieldClass & """>" & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtReport.Rows(countRow).Item("MemberCode"))) & "</td>")

                        '5. Member Name
                        If IsDBNull(dtReport.Rows(countRow).Item("MemberFirstName")) Then dtReport.Rows(countRow).Item("MemberFirstName") = "" 'Save
                        ' First and last name are joined with two spaces after nulls are replaced
                        ' by empty strings, so a member with only a first name shows trailing
                        ' spaces.
                        If IsDBNull(dtReport.Rows(countRow).Item("MemberLastName")) Then dtReport.Rows(countRow).Item("MemberLastName") = "" 'Save
                        ' The same joined text is then HTML-encoded before output.
                        fieldText = dtReport.Rows(countRow).Item("MemberFirstName") & "  " & dtReport.Rows(countRow).Item("MemberLastName")
                        textReturn.Append("<td align=""left"" class=""" & fieldClass & """>" & System.Net.WebUtility.HtmlEncode(fieldText) & "</td>")
                End Select

                '6. Product Code
                If IsDBNull(dtReport.Rows(countRow).Item("ProductCode")) Then dtReport.Rows(countRow).Item("ProductCode") = "" 'Save
                ' Convert.ToString turns the value into text before encoding, so numeric product
                ' codes are also written safely.
                textReturn.Append("<td align=""left"" class=""" & fieldClass & """>" & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtReport.Rows(countRow).Item("ProductCode"))) & "</td>")
                '7. Product Name
                If IsDBNull(dtReport.Rows(countRow).Item("ProductName")) Then dtReport.Rows(countRow).Item("ProductName") = "" 'Save
                textReturn.Append("<td align=""left"" class=""" & fieldClass & """>" & System.Net.WebUtility.HtmlEncode(Convert.ToString(dtReport.Rows(countRow).Item("ProductName"))) & "</td>")
                '8. Quantity
                fieldText = Format(dtReport.Rows(countRow).Item("Amount"), FormatObject.QtyFormat)
                ' Quantity uses QtyFormat and is not summed; only points and prices get totals.
                textReturn.Append("<td align=""center"" class=""" & fieldClass & """>" & fieldText & "</td>")
                '9. Total Point
                fieldText = Format(dtReport.Rows(countRow).Item("TotalPoint"), FormatObject.QtyFormat)
                textReturn.Append("<td align=""center"" class=""" & fieldClass & """>" & fieldText & "</td>")
                '10. Price per Unit

                If IsDBNull(dtReport.Rows(countRow).Item("ProductPrice")) Then
                    ' A missing unit price counts as zero, so that row adds nothing to the price
                    ' total but still adds its points.
                    priceCard = 0
                Else
                    ' The database value is converted implicitly to Decimal.
                    priceCard = dtReport.Rows(countRow).Item("ProductPrice")
                End If

                ' The unit price is right-aligned with CurrencyFormat, like the line total beside
                ' it.
                textReturn.Append("<td align=""right"" class=""" & fieldClass & """>" & Format(priceCard, FormatObject.CurrencyFormat) & "</td>")
                '11. Price
                priceSum = priceCard * dtReport.Rows(countRow).Item("Amount")
                ' The line total is unit price times Amount; for example a price of 25.50 with
                ' Amount 3 gives 76.50.
                textReturn.Append("<td align=""right"" class=""" & fieldClass & """>" & Format(priceSum, FormatObject.CurrencyFormat) & "</td>")

                'Sum Value 
                totalPoint = totalPoint + dtReport.Rows(countRow).Item("TotalPoint")
                ' Points are taken from TotalPoint as stored, not multiplied by Amount, while the
                ' price total adds the computed line totals.
                totalCardPrice = totalCardPrice + priceSum

            Next

            'Summary
            textReturn.Append("<tr bgColor=""" & GrayBGColor & """>")
            ' The summary label is looked up with text ID 20.
            fieldText = GetLanguageText(dtLayoutName, 20, langField, "Summary")
            ' The colspan value comes from the view type set earlier, which aligns the next cell
            ' under Total Point.
            textReturn.Append("<td align=""right"" class=""" & fieldClass & """  colspan=" & colspanSummary & " >" & fieldText & "</td>")

            ' The point total uses the same QtyFormat as the per-row point cells.
            fieldText = Format(totalPoint, FormatObject.QtyFormat)
            textReturn.Append("<td align=""center"" class=""" & fieldClass & """>" & fieldText & "</td>")

            'Sum Price Unit
            textReturn.Append("<td align=""right"" class=""" & fieldClass & """></td>")

            ' The price total sits under the line-total column, after the empty cell left under
            ' unit price.
            fieldText = Format(totalCardPrice, FormatObject.CurrencyFormat)
            textReturn.Append("<td align=""right"" class=""" & fieldClass & """>" & fieldText & "</td>")

            textReturn.Append("</table>")

        Catch ex As Exception

            Dim strError As String = "Redeem Product Report Error At Step : " & currentStep & " : " & ex.ToString

            InsertErrorDetail(dbUtil, objCnn, strError)
            Throw ex

        End Try

        ' The built string is returned only after the loop and summary succeed; errors are logged
        ' and rethrown above.
        Return textReturn.ToString

    End Function


End Module
