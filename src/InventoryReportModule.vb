' Builds the prefinish-by-material inventory report as one HTML fragment string.
' CreatePrefinishByMaterialReport loads the rows through ReportSQL and walks them once, writing
' one table row per data row. GeneratePrefinishByMaterialReportHeader opens a table and writes its
' header row, leaving the caller to append data rows and close the table. In plain mode a single
' table holds every material; in by-date mode each material gets its own caption, table and
' closing summary row. The order-amount flag is read once and passed to both methods, so header
' and data rows always have the same number of columns.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSBackOfficeReportFromFront.CommonAdminFunctionModule
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports POSBackOfficeReport.UserPrivilege
Imports pRoMiSeProgramProperty.pRoMiSePOSRegistry
Imports POSBackOfficeReport.ReportUtilModule

Module InventoryReportModule

    ''' <summary>
    ''' Returns the report HTML. GrayBGColor colours every data and summary cell, AdminBGColor only
    ''' the header cells, and LangID picks both the date culture and the label language.
    ''' </summary>
    Friend Function CreatePrefinishByMaterialReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, _
                                                ByVal LangID As Integer, ByVal startDate As Date, ByVal endDate As Date, _
                                                ByVal invID As Integer, ByVal materialGroupID As String, ByVal materialDeptID As String, ByVal materialCode As String, _
                                                ByVal isDisplayDetailByDate As Boolean, ByVal LangPath As String, ByVal StaffRoleID As Integer) As String
        Dim strStartDate As String = FormatDateForMySQL(startDate)
        Dim strEndDate As String = FormatDateForMySQL(endDate)
        ' Decided once per report. The header and the row code both branch on it, so the PAR, Diff
        ' and Diff % columns appear in both or in neither.
        Dim isDisplayOrderAmount As Boolean = ReportSQL.Inventory_IsPrefinishHasOrderAmount(dbUtil, objCnn)

        Dim dttPrefinishMaterial As DataTable = ReportSQL.Prefinish_ByMaterialReportData(dbUtil, objCnn, invID, materialGroupID, materialDeptID, materialCode, strStartDate, strEndDate, isDisplayOrderAmount, isDisplayDetailByDate)

        Dim strUserCulture As String = POSDBSQLFront.POSUtilSQL.GetCultureStringFromLanguage(dbUtil, objCnn, LangID)

        Dim formater As New System.Globalization.CultureInfo(strUserCulture)

        ' Label table for this report; langText is passed with each lookup together with a text id
        ' and a default label.
        Dim dttLanguage As DataTable = LangInfo(PREFINISH_REPORT_LANGID, 1, , LangPath)
        Dim langText As String = "lang" & LangID

        Dim strBuild As New System.Text.StringBuilder
        Dim strText As String
        Dim smallClass As String = "smallText"

        ' In plain mode the only table is opened here and closed after the loop; in by-date mode a
        ' table is opened per material inside the loop.
        If Not isDisplayDetailByDate Then
            GeneratePrefinishByMaterialReportHeader(strBuild, isDisplayOrderAmount, isDisplayDetailByDate, AdminBGColor, dttLanguage, langText)
        End If

        Dim currentMaterialID As Integer = -1
        Dim sumIndex As Integer = 0
        Dim showSumDif As Boolean = False
        Dim bgColor As String = GrayBGColor
        Dim totalQty As Decimal
        Dim totalOrderQty As Decimal
        Dim currDate As Date
        Dim prefinishSmallAmount As Decimal
        Dim orderSmallAmount As Decimal
        Dim diffAmount As Decimal

        ' Runs Rows.Count + 1 times on purpose. The extra pass at i = Rows.Count only writes the
        ' last material's summary and then exits at the check below, so nothing may read Rows(i)
        ' before that check.
        For i As Integer = 0 To dttPrefinishMaterial.Rows.Count

            If isDisplayDetailByDate = False Then
                showSumDif = False

            Else

                ' At i = 0 there is no earlier group to close.
                If i = 0 Then
                    showSumDif = False

                ElseIf i = dttPrefinishMaterial.Rows.Count Then
                    showSumDif = True

                ElseIf currentMaterialID <> dttPrefinishMaterial.Rows(i)("MaterialID") Then
                    showSumDif = True

                Else
                    showSumDif = False

                End If

            End If

            ' Closes the previous material's group. Rows(i - 1) is that group's last row, whose
            ' UnitSmallRatio was already forced to nonzero on the previous pass, so the divisions
            ' below cannot divide by zero.
            If showSumDif Then
                strBuild.Append("<tr>")
                strText = ""
                strBuild.Append("<td align=""center"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

                strText = BackOfficeReport.GetLanguageText(dttLanguage, 16, langText, "Summary")

                strBuild.Append("<td align=""right"" class=""" & smallClass & """ colspan=""2"" bgcolor=""" & bgColor & """>" & strText & "</td>")

                ' The totals are sums of raw small amounts, converted once with the last row's
                ' ratios. Example: totals of 300 and 200 with UnitLargeRatio 1 and UnitSmallRatio
                ' 1000 give 500 * 1 / 1000 = 0.5.
                diffAmount = (totalQty * dttPrefinishMaterial.Rows(i - 1)("UnitLargeRatio")) / dttPrefinishMaterial.Rows(i - 1)("UnitSmallRatio")
                strText = Format(diffAmount, FormatObject.MaterialQtyFormat)
                strBuild.Append("<td align=""right"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

                If isDisplayOrderAmount Then
                    diffAmount = (totalOrderQty * dttPrefinishMaterial.Rows(i - 1)("UnitLargeRatio")) / dttPrefinishMaterial.Rows(i - 1)("UnitSmallRatio")
                    strText = Format(diffAmount, FormatObject.MaterialQtyFormat)
                    strBuild.Append("<td align=""right"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

                    diffAmount = ((totalQty - totalOrderQty) * dttPrefinishMaterial.Rows(i - 1)("UnitLargeRatio")) / dttPrefinishMaterial.Rows(i - 1)("UnitSmallRatio")
                    strText = Format(diffAmount, FormatObject.MaterialQtyFormat)
                    strBuild.Append("<td align=""right"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

                    ' With no ordered amount, the percentage shows N/A instead of dividing by
                    ' zero.
                    If totalOrderQty = 0 Then
                        strText = "N/A"
                    Else
                        diffAmount = ((totalQty - totalOrderQty) / totalOrderQty) * 100
                        strText = Format(diffAmount, FormatObject.MaterialQtyFormat) & "%"
                    End If
                    strBuild.Append("<td align=""center"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")
                End If

                strText = System.Net.WebUtility.HtmlEncode(Convert.ToString(dttPrefinishMaterial.Rows(i - 1)("UnitLargeName")))
                strBuild.Append("<td align=""left"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

                strBuild.Append("</tr>")
                ' Closes the table opened for this material at the group start, so each material's
                ' table ends with its own summary.
                strBuild.Append("</table>")
                strBuild.Append("<br>")

            End If

            If i = dttPrefinishMaterial.Rows.Count Then
                Exit For
            End If

            ' Nulls are replaced inside the DataTable itself, so later reads on this pass and the
            ' summary's reads of Rows(i - 1) on the next pass see clean values.
            If IsDBNull(dttPrefinishMaterial.Rows(i)("MaterialCode")) Then dttPrefinishMaterial.Rows(i)("MaterialCode") = ""
            If IsDBNull(dttPrefinishMaterial.Rows(i)("MaterialName")) Then dttPrefinishMaterial.Rows(i)("MaterialName") = ""
            If IsDBNull(dttPrefinishMaterial.Rows(i)("UnitLargeName")) Then dttPrefinishMaterial.Rows(i)("UnitLargeName") = ""
            ' A zero small ratio becomes 1, so every conversion that divides by UnitSmallRatio
            ' stays defined. For example, 500 with large ratio 1 then shows as 500.
            If dttPrefinishMaterial.Rows(i)("UnitSmallRatio") = 0 Then dttPrefinishMaterial.Rows(i)("UnitSmallRatio") = 1

            If isDisplayDetailByDate = True Then

                ' A change of MaterialID starts a new group. This relies on the rows arriving
                ' grouped by material; a material that reappears later gets a second group.
                If currentMaterialID <> dttPrefinishMaterial.Rows(i)("MaterialID") Then
                    strText = System.Net.WebUtility.HtmlEncode(Convert.ToString(dttPrefinishMaterial.Rows(i)("MaterialCode"))) & " : " & System.Net.WebUtility.HtmlEncode(Convert.ToString(dttPrefinishMaterial.Rows(i)("MaterialName")))
                    strBuild.Append(strText)
                    strText = "<br>"
                    strBuild.Append(strText)
                    ' currentMaterialID starts at -1, so the first row always starts a new group.
                    currentMaterialID = dttPrefinishMaterial.Rows(i)("MaterialID")

                    ' Each group gets a fresh table, and the counters are reset so numbering and
                    ' totals restart for every material.
                    GeneratePrefinishByMaterialReportHeader(strBuild, isDisplayOrderAmount, isDisplayDetailByDate, AdminBGColor, dttLanguage, langText)

                    sumIndex = 0
                    totalQty = 0
                    totalOrderQty = 0
                End If
            End If

            strBuild.Append("<tr>")
            ' In plain mode sumIndex is never reset, so the numbers run 1..n across all materials.
            sumIndex = sumIndex + 1
            strText = sumIndex & "."
            strBuild.Append("<td align=""center"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

            ' The second column holds the material code in plain mode or the document date in
            ' by-date mode, matching the header's choice.
            If Not isDisplayDetailByDate Then
                strText = System.Net.WebUtility.HtmlEncode(Convert.ToString(dttPrefinishMaterial.Rows(i)("MaterialCode")))
                strBuild.Append("<td align=""left"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")
            Else
                currDate = dttPrefinishMaterial.Rows(i)("DocumentDate")
                ' The date is formatted with the user's culture, so month and day names follow
                ' LangID.
                strText = currDate.ToString(FormatObject.DateFormat, formater)
                strBuild.Append("<td align=""center"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

            End If

            strText = System.Net.WebUtility.HtmlEncode(Convert.ToString(dttPrefinishMaterial.Rows(i)("MaterialName")))
            strBuild.Append("<td align=""left"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

            If IsDBNull(dttPrefinishMaterial.Rows(i)("TotalSmallAmount")) Then dttPrefinishMaterial.Rows(i)("TotalSmallAmount") = 0
            ' A zero amount skips the ratio arithmetic and shows 0.
            If dttPrefinishMaterial.Rows(i)("TotalSmallAmount") = 0 Then
                diffAmount = 0
            Else
                ' Converts the small-unit amount for display. Example: 500 * UnitLargeRatio 1 /
                ' UnitSmallRatio 1000 = 0.5.
                diffAmount = (dttPrefinishMaterial.Rows(i)("TotalSmallAmount") * dttPrefinishMaterial.Rows(i)("UnitLargeRatio")) / dttPrefinishMaterial.Rows(i)("UnitSmallRatio")
            End If
            strText = Format(diffAmount, FormatObject.MaterialQtyFormat)
            strBuild.Append("<td align=""right"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

            ' The raw small amount is kept unconverted for the running total and for this row's
            ' difference and percentage.
            prefinishSmallAmount = dttPrefinishMaterial.Rows(i)("TotalSmallAmount")
            totalQty = totalQty + prefinishSmallAmount

            If isDisplayOrderAmount Then
                If IsDBNull(dttPrefinishMaterial.Rows(i)("TotalOrderSmallAmount")) Then dttPrefinishMaterial.Rows(i)("TotalOrderSmallAmount") = 0
                If dttPrefinishMaterial.Rows(i)("TotalOrderSmallAmount") = 0 Then
                    diffAmount = 0
                Else
                    diffAmount = (dttPrefinishMaterial.Rows(i)("TotalOrderSmallAmount") * dttPrefinishMaterial.Rows(i)("UnitLargeRatio")) / dttPrefinishMaterial.Rows(i)("UnitSmallRatio")
                End If
                strText = Format(diffAmount, FormatObject.MaterialQtyFormat)
                strBuild.Append("<td align=""right"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

                orderSmallAmount = dttPrefinishMaterial.Rows(i)("TotalOrderSmallAmount")

                totalOrderQty = totalOrderQty + orderSmallAmount

                ' Difference between prefinish and ordered amounts, converted with the same ratios
                ' as the amount columns. Example: (1200 - 1000) * 1 / 1000 = 0.2.
                diffAmount = ((prefinishSmallAmount - orderSmallAmount) * dttPrefinishMaterial.Rows(i)("UnitLargeRatio")) / dttPrefinishMaterial.Rows(i)("UnitSmallRatio")
                strText = Format(diffAmount, FormatObject.MaterialQtyFormat)
                strBuild.Append("<td align=""right"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

                If orderSmallAmount = 0 Then
                    strText = "N/A"
                Else
                    ' The percentage uses raw small amounts, because the ratios cancel out.
                    ' Example: (1200 - 1000) / 1000 * 100 = 20%.
                    diffAmount = ((prefinishSmallAmount - orderSmallAmount) / orderSmallAmount) * 100
                    strText = Format(diffAmount, FormatObject.MaterialQtyFormat) & "%"
                End If
                strBuild.Append("<td align=""center"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")


            End If

            strText = System.Net.WebUtility.HtmlEncode(Convert.ToString(dttPrefinishMaterial.Rows(i)("UnitLargeName")))
            strBuild.Append("<td align=""left"" class=""" & smallClass & """ bgcolor=""" & bgColor & """>" & strText & "</td>")

            strBuild.Append("</tr>")

        Next


        ' Only plain mode closes here, because by-date tables are closed by their summary rows.
        ' With no rows, by-date mode writes nothing and returns an empty string, while plain mode
        ' still returns a header-only table.
        If isDisplayDetailByDate = False Then
            strBuild.Append("</table>")
            strBuild.Append("<br>")
        End If

        Return strBuild.ToString

    End Function

    ''' <summary>
    ''' Opens a table and appends its header row to the caller's builder but leaves the table open;
    ''' the caller appends data rows and the closing tag.
    ''' </summary>
    Private Sub GeneratePrefinishByMaterialReportHeader(ByRef strBuild As System.Text.StringBuilder, _
                                                         ByVal displayOrderAmount As Boolean, ByVal isDisplayDetailByDate As Boolean, ByVal adminBGColor As String, _
                                                         ByVal dtLangData As DataTable, ByVal langText As String)

        Dim strText As String
        Dim smallClass As String = "smallTdHeader"

        Dim amountColWidth As Integer
        Dim unitColWidth As Integer
        ' With the three extra order columns, each amount column is narrowed from 20% to 10% and
        ' the unit column from 25% to 15%.
        If displayOrderAmount Then
            amountColWidth = 10
            unitColWidth = 15
        Else
            amountColWidth = 20
            unitColWidth = 25
        End If

        strBuild.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
        strBuild.Append("<tr>")

        ' Blank header cell above the running-number column.
        strBuild.Append("<th align=""center"" class=""" & smallClass & """ bgcolor=""" & adminBGColor & """ width=""3%""></th>")

        ' Must follow the same condition as the data rows, so the code or date column lines up.
        If Not isDisplayDetailByDate Then
            strText = BackOfficeReport.GetLanguageText(dtLangData, 8, langText, "Material Code")
            strBuild.Append("<th align=""center"" class=""" & smallClass & """ bgcolor=""" & adminBGColor & """ width=""10%"">" & strText & "</th>")

        Else
            strText = BackOfficeReport.GetLanguageText(dtLangData, 10, langText, "Prefinish Date")
            strBuild.Append("<th align=""center"" class=""" & smallClass & """ bgcolor=""" & adminBGColor & """ width=""12%"">" & strText & "</th>")

        End If

        strText = BackOfficeReport.GetLanguageText(dtLangData, 9, langText, "Material Name")
        strBuild.Append("<th align=""center"" class=""" & smallClass & """ bgcolor=""" & adminBGColor & """ >" & strText & "</th>")

        strText = BackOfficeReport.GetLanguageText(dtLangData, 11, langText, "Prefinish Amount")
        strBuild.Append("<th align=""center"" class=""" & smallClass & """ bgcolor=""" & adminBGColor & """ width=""" & amountColWidth & "%"">" & strText & "</th>")

        If displayOrderAmount Then
            strText = BackOfficeReport.GetLanguageText(dtLangData, 12, langText, "PAR")
            strBuild.Append("<th align=""center"" class=""" & smallClass & """ bgcolor=""" & adminBGColor & """ width=""" & amountColWidth & "%"">" & strText & "</th>")

            strText = BackOfficeReport.GetLanguageText(dtLangData, 13, langText, "Diff")
            strBuild.Append("<th align=""center"" class=""" & smallClass & """ bgcolor=""" & adminBGColor & """ width=""" & amountColWidth & "%"">" & strText & "</th>")

            strText = BackOfficeReport.GetLanguageText(dtLangData, 14, langText, "Diff %")
            strBuild.Append("<th align=""center"" class=""" & smallClass & """ bgcolor=""" & adminBGColor & """ width=""" & amountColWidth & "%"">" & strText & "</th>")

        End If

        strText = BackOfficeReport.GetLanguageText(dtLangData, 15, langText, "Unit Name")
        strBuild.Append("<th align=""center"" class=""" & smallClass & """ bgcolor=""" & adminBGColor & """ width=""" & unitColWidth & "%"">" & strText & "</th>")

        strBuild.Append("</tr>")

    End Sub

End Module
