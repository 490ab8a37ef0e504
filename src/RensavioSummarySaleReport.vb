' Builds three HTML sale reports from tables returned by ReportSQL: a daily summary by product
' group and department, a daily table split into two sections on SaleMode, and a per-transaction
' listing of discount amounts by product group. The two daily reports keep each group's sums in
' RensavioSaleGroupSummary_Data objects and write one row per day from startDate up to but not
' including endDate. They then write an all-dates row from the built-up sums, and they return <tr>
' rows only, while CreateOCEntReport returns a whole <table>. Each report calls Fm.FormatParam
' with FormatObject before it or the private helpers read any FormatObject format string.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeLanguage.pRoMiSeLanguage


Module RensavioSummarySaleReport

    ''' <summary>
    ''' ColumnType values matched against the rows ReportSQL returns in dtGroup and dt. The code
    ''' also uses OCENT_COLUMNTYPE_PROMOTION + 1, which is 3, as a third type without a constant of
    ''' its own. Rows of type 1 become the group columns, and types 2 and 3 each feed one optional
    ''' column.
    ''' </summary>
    Friend Const OCENT_COLUMNTYPE_PAYMENT As Integer = 1
    Friend Const OCENT_COLUMNTYPE_PROMOTION As Integer = 2

#Region "Member"
    ''' <summary>
    ''' Accumulator for one column group of a report. CurrentDatePrice holds only the current day's
    ''' value and is reset at the start of each day's group loop. TotalAmount and TotalPrice keep
    ''' adding across every day for the all-dates row. ProductDeptList is filled only by the Paste
    ''' report; the Cyteren report leaves it empty.
    ''' </summary>
    Friend Class RensavioSaleGroupSummary_Data
        Public ProductGroupID As Integer
        Public ProductGroupName As String
        ''' <summary>
        ''' When this list is empty, the group takes one data column. Otherwise each entry is one
        ''' column in list order, and the Paste report expects its -1 total entry to be last.
        ''' </summary>
        Public ProductDeptList As List(Of RensavioSaleDeptSummary_Data)
        Public TotalAmount As Decimal
        Public TotalPrice As Decimal
        ''' <summary>
        ''' Read by GetCompareSaleGroupStringValue when a ratio is wanted for a single day, so it
        ''' must be set for every group before that day's ratio cells are written.
        ''' </summary>
        Public CurrentDatePrice As Decimal

        ''' <summary>
        ''' Creates the list at once so callers can test ProductDeptList.Count without a null check,
        ''' and starts every sum at 0.
        ''' </summary>
        Public Shared Function NewSaleGroupSummary(ByVal groupID As Integer, ByVal groupName As String) As RensavioSaleGroupSummary_Data
            Dim newGroup As New RensavioSaleGroupSummary_Data()
            newGroup.ProductGroupID = groupID
            newGroup.ProductGroupName = groupName
            newGroup.ProductDeptList = New List(Of RensavioSaleDeptSummary_Data)
            newGroup.TotalAmount = 0
            newGroup.TotalPrice = 0
            newGroup.CurrentDatePrice = 0
            Return newGroup
        End Function

    End Class

    ''' <summary>
    ''' Per-department accumulator inside a group. TotalAmount and TotalPrice add up across all
    ''' dates. The entry with ProductDeptID -1 collects the group total, and ID 0 collects sales
    ''' that have no department mapping.
    ''' </summary>
    Friend Class RensavioSaleDeptSummary_Data
        Public ProductDeptID As Integer
        Public ProductDeptName As String
        Public TotalAmount As Decimal
        Public TotalPrice As Decimal

        ''' <summary>
        ''' Starts both sums at 0, so the first day's values can be added straight in.
        ''' </summary>
        Public Shared Function NewSaleDeptSummary(ByVal deptID As Integer, ByVal deptName As String) As RensavioSaleDeptSummary_Data
            Dim newSaleDept As New RensavioSaleDeptSummary_Data()
            newSaleDept.ProductDeptID = deptID
            newSaleDept.ProductDeptName = deptName
            newSaleDept.TotalAmount = 0
            newSaleDept.TotalPrice = 0
            Return newSaleDept
        End Function
    End Class
#End Region
    ''' <summary>
    ''' Builds the Paste summary as &lt;tr&gt; markup without the enclosing table: a two-row header,
    ''' one row per date and an all-dates row. Group columns come from dtGroup and dtDept, and each
    ''' day's values from dt and dtDeptSale. Service charge, VAT and receipt counts come from
    ''' dtServiceCharge, and the ratio columns from dtCompareSaleGroupColumn.
    ''' </summary>
    Friend Function CreateSummarySaleReport_PasteReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, _
                                                        ByVal AdminBGColor As String, ByVal LangID As Integer, _
                                                        ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal LangPath As String, ByVal StaffRoleID As Integer) As String

#Region "Prepare SQL Paramenter"
        Fm.FormatParam(FormatObject, LangID, objCnn)

        ' The culture is used only to format the date in the first cell of each day row; amounts
        ' use FormatObject's format strings.
        Dim provider As New System.Globalization.CultureInfo(FormatObject.CultureString)

        ' The colour variables below are used, in turn, for the plain group cells
        ' (smallTextBGColor), the receipt and cover cells (smallTextLGGreenColor), the total
        ' columns (smallTextLGColor) and the all-dates row (smallTextLGGray).
        Dim smallText As String = "smallText"
        Dim smallTextBGColor As String = "White"
        Dim smallTextLGGreenColor As String = "#f0d492"
        Dim smallTextLGColor As String = "#ccffff"
        Dim smallTextLGGray As String = "#ebebeb"

        Dim dt As DataTable
        Dim dtGroup As New DataTable
        Dim dtDept As New DataTable
        Dim dtDeptSale As New DataTable
        Dim dtServiceCharge As New DataTable
        Dim dtOtherIncomeType As New DataTable
        Dim dtOtherIncomeDetail As New DataTable
        Dim dtCompareSaleGroupColumn As New DataTable

        Dim dtLanguage As DataTable

        ' The dates go to ReportSQL as MySQL date strings, while the Date values themselves drive
        ' the day loop.
        Dim startDateSQL As String = FormatDateForMySQL(startDate)
        Dim endDateSQL As String = FormatDateForMySQL(endDate)

        Dim ocEntGroupList As RensavioSaleGroupSummary_Data
        Dim deptColSpan As String

        ' Page texts for RENSAVIOSUMMARYREPORT_LANGID. RetreiveLanguageText later looks up a text
        ' by its number in the LangField column and falls back to the English string given with
        ' it.
        dtLanguage = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(RENSAVIOSUMMARYREPORT_LANGID, TextType.PageText, -1, LangPath)

        ' Column name for the chosen language, for example "lang2" when LangID is 2.
        Dim LangField As String = "lang" + CStr(LangID)
#End Region
        ' Holds the step text for the error message, which is still empty if the query fails. It
        ' is later reused as scratch for the group-total label and the average cells.
        Dim strSelect As String = ""

        Try

            ' After this call the code reads dtGroup, dtDept, dtDeptSale, dtServiceCharge and
            ' dtCompareSaleGroupColumn, and uses the returned table as dt, the per-date group
            ' rows.
            dt = ReportSQL.Rensavio_Paste_SummarySaleReportByGroup(dbUtil, objCnn, dtGroup, dtDept, dtDeptSale, dtServiceCharge, dtOtherIncomeType, dtOtherIncomeDetail, dtCompareSaleGroupColumn, _
                                                                  startDateSQL, endDateSQL, groupOfShopID, StaffRoleID, LangID)

        Catch ex As Exception
            Dim msg As String = "Summary Sale Report For Paste Error At Step : " & strSelect & " : " & ex.ToString
            ' The error is logged through InsertErrorDetail before the exception is thrown again,
            ' so the caller still sees the failure.
            InsertErrorDetail(dbUtil, objCnn, msg)
            Throw ex
        End Try

        ' Ordered list of group columns: the payment groups in dtGroup order, then the No Mapping
        ' group when needed. The header, every day row, the all-dates row and the ratio lookups
        ' all walk this same list, which keeps their columns aligned.
        Dim newGroupList As New List(Of RensavioSaleGroupSummary_Data)
        Dim tmpArray As DataRow()
        Dim groupSummary As RensavioSaleGroupSummary_Data
        Dim i, j As Integer

        tmpArray = dtGroup.Select("ColumnType = " & OCENT_COLUMNTYPE_PAYMENT)
        For i = 0 To tmpArray.Length - 1

            ' Each ColumnType 1 row gives one group. With three such rows, the report gets three
            ' group column blocks in that order.
            groupSummary = RensavioSaleGroupSummary_Data.NewSaleGroupSummary(CInt(tmpArray(i)("NewProductGroupID")), CStr(tmpArray(i)("NewProductGroupName")))

            ' Departments are listed only for groups whose DisplayProductDeptDetail is 1. Any
            ' other value leaves ProductDeptList empty, so the group shows one summed column.
            If tmpArray(i)("DisplayProductDeptDetail") = 1 Then
                Dim tmpDeptArray As DataRow()

                ' Department columns follow the order of dtDept's rows for this group.
                tmpDeptArray = dtDept.Select("NewProductGroupID = " & tmpArray(i)("NewProductGroupID"))
                For j = 0 To tmpDeptArray.Length - 1
                    groupSummary.ProductDeptList.Add(RensavioSaleDeptSummary_Data.NewSaleDeptSummary(CInt(tmpDeptArray(j)("NewProductDeptID")), CStr(tmpDeptArray(j)("NewProductDeptName"))))
                Next

                ' Find Not Mapping Products
                tmpDeptArray = dtDeptSale.Select("NewProductGroupID = " & tmpArray(i)("NewProductGroupID") & " AND NewProductDeptID = 0 AND (SalePrice <> 0 OR TotalRetailPrice <> 0)")

                ' The dept entry with ID 0 is added only when dtDeptSale has rows of this group
                ' with department 0 and a non-zero SalePrice or TotalRetailPrice. The day loop
                ' then selects NewProductDeptID = 0 for it.
                If tmpDeptArray.Length <> 0 Then
                    groupSummary.ProductDeptList.Add(RensavioSaleDeptSummary_Data.NewSaleDeptSummary(0, "No Mapping"))
                End If

                ' The -1 entry is added last and must stay last. In the date loop, dept
                ' entries before it build newDeptQty and newDeptPrice, and reaching -1 writes
                ' those sums as the group total. It is added whenever the group has a dept
                ' entry, so that a group with one dept counts in the totals too.
                If groupSummary.ProductDeptList.Count > 0 Then
                    strSelect = RetreiveLanguageText(dtLanguage, 6, LangField, "Total") & " " & groupSummary.ProductGroupName
                    groupSummary.ProductDeptList.Add(RensavioSaleDeptSummary_Data.NewSaleDeptSummary(-1, strSelect))
                End If
            End If

            newGroupList.Add(groupSummary)

        Next

        ' A group-level No Mapping column with ID 0 is added only when dt holds rows without a
        ' group that have a non-zero SalePrice or TotalRetailPrice. It has no departments, so the
        ' day loop sums its rows as NewProductGroupID = 0.
        tmpArray = dt.Select("NewProductGroupID = 0 AND (SalePrice <> 0 OR TotalRetailPrice <> 0) ")

        If tmpArray.Length <> 0 Then
            groupSummary = RensavioSaleGroupSummary_Data.NewSaleGroupSummary(0, "No Mapping")
            newGroupList.Add(groupSummary)
        End If


        Dim ocEntGroup As RensavioSaleGroupSummary_Data

        ' Only the first ColumnType 2 row is used. When none exists, the placeholder has ID 0.
        ' Every place that writes this column (the header, the day rows and the all-dates row)
        ' checks ProductGroupID <> 0, so those checks must stay in step.
        tmpArray = dtGroup.Select("ColumnType = " & OCENT_COLUMNTYPE_PROMOTION)

        If tmpArray.Length = 0 Then
            ocEntGroup = RensavioSaleGroupSummary_Data.NewSaleGroupSummary(0, "")
        Else
            ocEntGroup = RensavioSaleGroupSummary_Data.NewSaleGroupSummary(CInt(tmpArray(0)("NewProductGroupID")), CStr(tmpArray(0)("NewProductGroupName")))
        End If

        ' The & operator binds more loosely than +, so this filter reads "ColumnType = 3". As with
        ' ocEntGroup, ID 0 hides the column.
        tmpArray = dtGroup.Select("ColumnType = " & OCENT_COLUMNTYPE_PROMOTION + 1)
        If tmpArray.Length = 0 Then
            ocEntGroupList = RensavioSaleGroupSummary_Data.NewSaleGroupSummary(0, "")
        Else
            ocEntGroupList = RensavioSaleGroupSummary_Data.NewSaleGroupSummary(CInt(tmpArray(0)("NewProductGroupID")), CStr(tmpArray(0)("NewProductGroupName")))
        End If

        ' tmpHTML becomes the first header row, with group names spanning their departments, and
        ' trAllDate the second row, with department names and labels. Both must gain matching
        ' columns for each group.
        Dim strHTML As New System.Text.StringBuilder()
        Dim tmpHTML As String = ""
        Dim trAllDate As String = "<tr>"

        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 1, LangField, "Date") & "</td>"
        trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"

        For Each groupSummary In newGroupList

            If groupSummary.ProductDeptList.Count > 0 Then
                ' The colspan counts every dept entry including the -1 total, so two departments
                ' plus the total give 3.
                deptColSpan = CStr(groupSummary.ProductDeptList.Count)
                For Each deptSummary As RensavioSaleDeptSummary_Data In groupSummary.ProductDeptList
                    trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & System.Net.WebUtility.HtmlEncode(deptSummary.ProductDeptName) & "</td>"
                Next

            Else
                ' A group without departments writes colspan "0" and one blank cell in the second
                ' row, matching the single value cell each day row gives it.
                deptColSpan = "0"
                trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"

            End If

            tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" colspan=""" & deptColSpan & """ bgcolor=""" & AdminBGColor & """>" & System.Net.WebUtility.HtmlEncode(groupSummary.ProductGroupName) & "</td>"

        Next

        ' The fixed columns follow in this order: Total Revenue, Service Charge, the optional
        ' ColumnType 2 column, VAT, the optional ColumnType 3 column and Total Sale. Each day row
        ' and the all-dates row write their cells in the same order.
        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 2, LangField, "Total Revenue") & "</td>"
        trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"

        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 3, LangField, "Service Charge") & "</td>"
        trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"

        If ocEntGroup.ProductGroupID <> 0 Then
            tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & System.Net.WebUtility.HtmlEncode(ocEntGroup.ProductGroupName) & "</td>"
            trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"
        End If

        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 4, LangField, "VAT") & "</td>"
        trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"

        If ocEntGroupList.ProductGroupID <> 0 Then
            tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & System.Net.WebUtility.HtmlEncode(ocEntGroupList.ProductGroupName) & "</td>"
            trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"
        End If

        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 5, LangField, "Total Sale") & "</td>"
        trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"

        ' Each row of dtCompareSaleGroupColumn adds one ratio column, both here and in every data
        ' row. A DBNull DisplayName is overwritten with "" in the table itself.
        For i = 0 To dtCompareSaleGroupColumn.Rows.Count - 1

            If IsDBNull(dtCompareSaleGroupColumn.Rows(i)("DisplayName")) Then

                dtCompareSaleGroupColumn.Rows(i)("DisplayName") = ""

            End If

            tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & System.Net.WebUtility.HtmlEncode(CStr(dtCompareSaleGroupColumn.Rows(i)("DisplayName"))) & "</td>"
            trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"

        Next

        ' Sale Analysis spans the Check and Cover labels, and a blank cell spans Average Check and
        ' Average Cover, so the second row ends with four labels under two top cells.
        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" colspan=""2"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 7, LangField, "Sale Analysis") & "</td>"
        trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 8, LangField, "Check") & "</td>"
        trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 9, LangField, "Cover") & "</td>"
        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" colspan=""2"" bgcolor=""" & AdminBGColor & """></td>"

        trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 10, LangField, "Average Check") & "</td>"
        trAllDate = trAllDate & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 11, LangField, "Average Cover") & "</td>"

        tmpHTML = tmpHTML & "</tr>"

        strHTML.Append(tmpHTML)
        strHTML.Append(trAllDate)

        ' Grand totals for the all-dates row. grandTotalSaleWithoutCS sums the Total Revenue
        ' cells, GrandTotalCS the service charge cells, GrandTotalVAT the VAT cells and
        ' grandTotalSale the Total Sale cells.
        Dim grandTotalSaleWithoutCS As Decimal = 0
        Dim GrandTotalCS As Decimal = 0
        Dim GrandTotalVAT As Decimal = 0
        Dim grandTotalSale As Decimal = 0

        Dim totalVAT As Decimal = 0

        Dim totalNetSale As Decimal = 0

        Dim dayTotalSale As Decimal = 0
        Dim totalQty As Decimal = 0
        Dim ocEntAmount As Decimal = 0
        Dim totalSummaryGroupPriceExCS As Decimal = 0
        Dim currentDateRowArray As DataRow()
        Dim totalNoReceipt As Integer
        Dim totalNoCustomer As Integer
        Dim grandTotalNoReceipt As Integer = 0
        Dim grandTotalNoCustomer As Integer = 0

        Dim strCriteria As String

        ' endDate is excluded, so from the 1st to the 4th the loop writes rows for the 1st, 2nd
        ' and 3rd. If startDate is not before endDate, no day rows are written, and the all-dates
        ' row shows zeros and "-".
        Dim saleDate As Date = startDate
        Do While saleDate < endDate
            tmpHTML = "<tr>"

            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextBGColor & """>" & saleDate.ToString(FormatObject.DateFormat, provider) & "</td>"

            ' totalSaleByDate first sums this day's group columns, which become the Total Revenue
            ' cell. After that it is reused as scratch for the other columns.
            Dim totalSaleByDate As Decimal = 0
            ' dayTotalSale builds the row's Total Sale. It adds, in order, sales excluding
            ' service charge, service charge, the ColumnType 2 column, VAT and the ColumnType
            ' 3 column.
            dayTotalSale = 0
            totalVAT = 0
            ' Each group writes either one cell from dt or one cell per dept entry from
            ' dtDeptSale. In both cases it sets CurrentDatePrice for today's ratio columns.
            For Each groupSummary In newGroupList
                groupSummary.CurrentDatePrice = 0
                totalQty = 0
                totalSummaryGroupPriceExCS = 0
                If groupSummary.ProductDeptList.Count = 0 Then

                    ' A group without departments takes the dt rows of this date and group that
                    ' have ColumnType 1 or 0.
                    strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month & " AND SaleYear = " & saleDate.Year & " AND ColumnType IN (" & OCENT_COLUMNTYPE_PAYMENT & ",0)  AND NewProductGroupID = " & groupSummary.ProductGroupID
                    currentDateRowArray = dt.Select(strCriteria)

                    ' The helper returns the rounded price and quantity through its ByRef
                    ' arguments. With no matching rows, both are 0 and the cell shows a zero
                    ' amount.
                    Paste_SummaryPriceAndAmountFromSummarySaleGroupDataRow(currentDateRowArray, totalSummaryGroupPriceExCS, totalQty, OCENT_COLUMNTYPE_PAYMENT)
                    tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextBGColor & """>" & Format(totalSummaryGroupPriceExCS, FormatObject.CurrencyFormat) & "</td>"
                    groupSummary.CurrentDatePrice = totalSummaryGroupPriceExCS
                    groupSummary.TotalAmount = groupSummary.TotalAmount + totalQty
                    groupSummary.TotalPrice = groupSummary.TotalPrice + totalSummaryGroupPriceExCS

                    totalSaleByDate = totalSaleByDate + totalSummaryGroupPriceExCS

                Else

                    Dim deptSummary As RensavioSaleDeptSummary_Data
                    Dim newDeptPrice As Decimal = 0
                    Dim newDeptQty As Decimal = 0

                    ' The outer i is free here because the group loop is a For Each. The index
                    ' walks the dept entries in order, so the -1 entry is reached after all real
                    ' departments.
                    For i = 0 To groupSummary.ProductDeptList.Count - 1
                        deptSummary = groupSummary.ProductDeptList(i)
                        If deptSummary.ProductDeptID <> -1 Then

                            ' Selection is by date, group and department ID, so the No Mapping
                            ' entry with ID 0 picks up the group's rows with department 0.
                            strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month & " AND SaleYear = " & saleDate.Year & " AND NewProductGroupID = " & groupSummary.ProductGroupID & " AND NewProductDeptID = " & deptSummary.ProductDeptID
                            tmpArray = dtDeptSale.Select(strCriteria)

                            Paste_SummaryPriceAndAmountFromSummarySaleGroupDataRow(tmpArray, totalSummaryGroupPriceExCS, totalQty, OCENT_COLUMNTYPE_PAYMENT)

                            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextBGColor & """>" & Format(totalSummaryGroupPriceExCS, FormatObject.CurrencyFormat) & "</td>"
                            deptSummary.TotalAmount = deptSummary.TotalAmount + totalQty
                            deptSummary.TotalPrice = deptSummary.TotalPrice + totalSummaryGroupPriceExCS

                            newDeptQty = newDeptQty + totalQty
                            newDeptPrice = newDeptPrice + totalSummaryGroupPriceExCS

                        Else

                            ' The running sums are rounded with the qty and currency formats
                            ' before use. For departments of 120.50 and 79.50, the total cell
                            ' shows 200.00, and both the group's CurrentDatePrice and the Total
                            ' Revenue sum get 200.00.
                            newDeptQty = CDec(Format(newDeptQty, FormatObject.QtyFormat))
                            newDeptPrice = CDec(Format(newDeptPrice, FormatObject.CurrencyFormat))

                            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextBGColor & """>" & Format(newDeptPrice, FormatObject.CurrencyFormat) & "</td>"

                            ' The -1 entry's own TotalPrice builds the group total that is shown
                            ' under it in the all-dates row.
                            deptSummary.TotalAmount = deptSummary.TotalAmount + newDeptQty
                            deptSummary.TotalPrice = deptSummary.TotalPrice + newDeptPrice

                            groupSummary.CurrentDatePrice = newDeptPrice
                            groupSummary.TotalAmount = groupSummary.TotalAmount + newDeptQty
                            groupSummary.TotalPrice = groupSummary.TotalPrice + newDeptPrice
                            totalSaleByDate = totalSaleByDate + newDeptPrice

                        End If

                    Next

                End If

            Next

            ' Total Revenue for the day is the sum of all group cells, without service charge.
            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalSaleByDate, FormatObject.CurrencyFormat) & "</td>"

            grandTotalSaleWithoutCS = grandTotalSaleWithoutCS + totalSaleByDate
            dayTotalSale = dayTotalSale + totalSaleByDate

            '' Get current Date record
            strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month & " AND SaleYear = " & saleDate.Year
            ' The rows for the date, one a shop, supply the sums of ServiceCharge, TransactionVAT,
            ' NoReceipt and NoCustomer. currentDateRowArray is read again for VAT and for the
            ' receipt and customer counts further down, so it must not be reassigned until then.
            ' The lookups in between use tmpArray. With no row for the date, all four values are
            ' 0.
            currentDateRowArray = dtServiceCharge.Select(strCriteria)

            ' A date with no dtServiceCharge rows gives a service charge of 0.
            If currentDateRowArray.Length = 0 Then
                totalSaleByDate = 0
            Else
                totalSaleByDate = currentDateRowArray.Sum(Function(row) CDec(row("ServiceCharge")))
            End If

            ' Rounding to the currency format before adding means the day cell and the grand total
            ' are built from the same shown value.
            totalSaleByDate = CDec(Format(totalSaleByDate, FormatObject.CurrencyFormat))

            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalSaleByDate, FormatObject.CurrencyFormat) & "</td>"

            GrandTotalCS = GrandTotalCS + totalSaleByDate
            dayTotalSale = dayTotalSale + totalSaleByDate

            '' Find OCEnt Data
            If ocEntGroup.ProductGroupID <> 0 Then

                ' The day's ColumnType 2 rows are priced with OCENT_COLUMNTYPE_PROMOTION, which
                ' takes the non-ColumnType-3 path in the helper.
                strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month & " AND SaleYear = " & saleDate.Year & " AND ColumnType = " & OCENT_COLUMNTYPE_PROMOTION & " "
                tmpArray = dt.Select(strCriteria)
                ' totalSaleByDate is reused as scratch here for the price, whatever its name
                ' says. The amount goes into ocEntAmount.
                Paste_SummaryPriceAndAmountFromSummarySaleGroupDataRow(tmpArray, totalSaleByDate, ocEntAmount, OCENT_COLUMNTYPE_PROMOTION)

                tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalSaleByDate, FormatObject.CurrencyFormat) & "</td>"

                ocEntGroup.TotalAmount = ocEntGroup.TotalAmount + ocEntAmount
                ocEntGroup.TotalPrice = ocEntGroup.TotalPrice + totalSaleByDate
                dayTotalSale = dayTotalSale + totalSaleByDate
            End If


            ' VAT comes from the same dtServiceCharge rows that were selected for service charge.
            If currentDateRowArray.Length = 0 Then
                totalVAT = 0
            Else
                totalVAT = currentDateRowArray.Sum(Function(row) CDec(row("TransactionVAT")))
            End If

            ' When the ColumnType 3 column is shown, the VAT of its rows is taken off the day's
            ' TransactionVAT sum. With TransactionVAT of 70.00 and 7.00 from those rows, the VAT
            ' cell shows 63.00.
            If ocEntGroupList.ProductGroupID <> 0 Then
                strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month & " AND SaleYear = " & saleDate.Year & " AND ColumnType = " & OCENT_COLUMNTYPE_PROMOTION + 1 & "  "
                tmpArray = dt.Select(strCriteria)

                ' totalSaleByDate is overwritten with that VAT, and it is overwritten again below
                ' with the column's price.
                Paste_GetSaleVATFromSummarySaleGroupDataRow(tmpArray, totalSaleByDate)
                totalVAT = totalVAT - totalSaleByDate
            End If

            totalVAT = CDec(Format(totalVAT, FormatObject.CurrencyFormat))

            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalVAT, FormatObject.CurrencyFormat) & "</td>"

            GrandTotalVAT = GrandTotalVAT + totalVAT
            dayTotalSale = dayTotalSale + totalVAT

            '' Find OCEnt Data
            If ocEntGroupList.ProductGroupID <> 0 Then

                strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month & " AND SaleYear = " & saleDate.Year & " AND ColumnType = " & OCENT_COLUMNTYPE_PROMOTION + 1 & "  "
                tmpArray = dt.Select(strCriteria)
                ' Passing the ColumnType 3 value makes the helper add VAT to VATType 2 rows
                ' instead of taking it out of VATType 1 rows.
                Paste_SummaryPriceAndAmountFromSummarySaleGroupDataRow(tmpArray, totalSaleByDate, ocEntAmount, OCENT_COLUMNTYPE_PROMOTION + 1)

                tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalSaleByDate, FormatObject.CurrencyFormat) & "</td>"

                ocEntGroupList.TotalAmount = ocEntGroupList.TotalAmount + ocEntAmount
                ocEntGroupList.TotalPrice = ocEntGroupList.TotalPrice + totalSaleByDate

                dayTotalSale = dayTotalSale + totalSaleByDate

            End If

            ' Total Sale is the sum built up in dayTotalSale. For revenue of 1000.00, service
            ' charge of 100.00 and VAT of 70.00, with both optional columns hidden, it is 1170.00.
            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(dayTotalSale, FormatObject.CurrencyFormat) & "</td>"

            grandTotalSale = grandTotalSale + dayTotalSale

            ' Ratio cells use CurrentDatePrice, so they must be written after the same day's group
            ' loop has set it for every group.
            For Each compareColumn As DataRow In dtCompareSaleGroupColumn.Rows

                tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextBGColor & """>" & GetCompareSaleGroupStringValue(CInt(compareColumn("MappingProductGroupID")), CInt(compareColumn("CompareWithMappingProductGroupID")), newGroupList, True) & "</td>"

            Next

            ''Get No Receipt to calculate Cover and Check
            If currentDateRowArray.Length = 0 Then
                ' NoReceipt and NoCustomer are summed over the date's dtServiceCharge rows into
                ' Integer counts, which also build the range totals.
                totalNoReceipt = 0
            Else
                totalNoReceipt = currentDateRowArray.Sum(Function(row) CDec(row("NoReceipt")))
            End If
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & Format(totalNoReceipt, FormatObject.QtyFormat) & "</td>"
            grandTotalNoReceipt = grandTotalNoReceipt + totalNoReceipt

            If currentDateRowArray.Length = 0 Then
                totalNoCustomer = 0
            Else
                totalNoCustomer = currentDateRowArray.Sum(Function(row) CDec(row("NoCustomer")))
            End If
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & Format(totalNoCustomer, FormatObject.QtyFormat) & "</td>"
            grandTotalNoCustomer = grandTotalNoCustomer + totalNoCustomer

            'Calculate Check and Cover
            totalNetSale = dayTotalSale - totalVAT

            ' Averages use Total Sale less VAT. With Total Sale of 1170.00, VAT of 70.00 and 40
            ' receipts, Average Check is 1100.00 / 40 = 27.50. A zero count shows "-" instead of
            ' dividing.
            If totalNoReceipt = 0 Then
                strSelect = "-"
            Else
                totalSaleByDate = totalNetSale / totalNoReceipt
                strSelect = Format(totalSaleByDate, FormatObject.CurrencyFormat)
            End If
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & strSelect & "</td>"

            If totalNoCustomer = 0 Then
                strSelect = "-"
            Else
                totalSaleByDate = totalNetSale / totalNoCustomer
                strSelect = Format(totalSaleByDate, FormatObject.CurrencyFormat)
            End If
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & strSelect & "</td>"

            tmpHTML = tmpHTML & "</tr>"

            strHTML.Append(tmpHTML)

            ' AddDays keeps any time of day in startDate, so the loop compares full date and time
            ' values with endDate.
            saleDate = saleDate.AddDays(1)
        Loop

        '' All Date record
        tmpHTML = "<tr>"

        ' The all-dates row repeats the header's column layout, with the date cell left blank.
        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & smallTextLGGray & """></td>"

        For Each groupSummary In newGroupList

            ' Groups without departments show their TotalPrice. Groups with departments show each
            ' entry's TotalPrice, and the -1 entry gives the group total.
            If groupSummary.ProductDeptList.Count = 0 Then
                tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(groupSummary.TotalPrice, FormatObject.CurrencyFormat) & "</td>"
            End If

            If groupSummary.ProductDeptList.Count > 0 Then

                For Each deptSummary As RensavioSaleDeptSummary_Data In groupSummary.ProductDeptList
                    tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(deptSummary.TotalPrice, FormatObject.CurrencyFormat) & "</td>"
                Next

            End If

        Next

        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalSaleWithoutCS, FormatObject.CurrencyFormat) & "</td>"

        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(GrandTotalCS, FormatObject.CurrencyFormat) & "</td>"

        If ocEntGroup.ProductGroupID <> 0 Then
            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(ocEntGroup.TotalPrice, FormatObject.CurrencyFormat) & "</td>"
        End If

        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(GrandTotalVAT, FormatObject.CurrencyFormat) & "</td>"

        If ocEntGroupList.ProductGroupID <> 0 Then
            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(ocEntGroupList.TotalPrice, FormatObject.CurrencyFormat) & "</td>"
        End If

        ' grandTotalSale is the sum of the daily Total Sale cells, not a recomputation from the
        ' other grand totals.
        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalSale, FormatObject.CurrencyFormat) & "</td>"

        For Each compareColumn As DataRow In dtCompareSaleGroupColumn.Rows
            ' Passing False makes the ratio use each group's TotalPrice over all dates, so it is a
            ' ratio of totals, not an average of the daily ratios.
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & GetCompareSaleGroupStringValue(CInt(compareColumn("MappingProductGroupID")), CInt(compareColumn("CompareWithMappingProductGroupID")), newGroupList, False) & "</td>"
        Next

        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalNoReceipt, FormatObject.QtyFormat) & "</td>"
        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalNoCustomer, FormatObject.QtyFormat) & "</td>"

        ' Net sale over the whole range. With a grand Total Sale of 3510.00, VAT of 210.00 and 120
        ' receipts, Average Check is 3300.00 / 120 = 27.50.
        totalNetSale = grandTotalSale - GrandTotalVAT

        Dim averageValue As Decimal
        If grandTotalNoReceipt = 0 Then
            strSelect = "-"
        Else
            averageValue = totalNetSale / grandTotalNoReceipt
            strSelect = Format(averageValue, FormatObject.CurrencyFormat)
        End If
        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & strSelect & "</td>"

        If grandTotalNoCustomer = 0 Then
            strSelect = "-"
        Else
            averageValue = totalNetSale / grandTotalNoCustomer
            strSelect = Format(averageValue, FormatObject.CurrencyFormat)
        End If
        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & strSelect & "</td>"

        tmpHTML = tmpHTML & "</tr>"

        strHTML.Append(tmpHTML)

        Return strHTML.ToString()
    End Function

    ''' <summary>
    ''' Sums Amount and a per-row price over the given rows and returns both rounded: price with the
    ''' currency format and amount with the qty format. For the ColumnType 3 value, VATType 2 rows
    ''' have CalculateProductVATWithDecimalPosition's result added to SalePrice. For any other
    ''' value, VATType 1 rows use CalculateProductPriceExcludeVATWithDecimalPosition's result. All
    ''' other rows use SalePrice as it is, and an empty array returns 0 and 0.
    ''' </summary>
    Private Sub Paste_SummaryPriceAndAmountFromSummarySaleGroupDataRow(ByVal rData() As DataRow, ByRef price As Decimal, ByRef amount As Decimal, ByVal columnType As Integer)
        Dim salePrice As Decimal
        price = 0
        amount = 0
        Dim i As Integer

        For i = 0 To rData.Length - 1
            ' DBNull Amount and SalePrice are written back as 0 in the source table, so the row
            ' keeps 0 for any later select over it.
            If IsDBNull(rData(i)("Amount")) Then
                rData(i)("Amount") = 0
            End If
            ' Sums are built from unrounded values and rounded only once at the end, so per-row
            ' fractions are not lost before rounding.
            amount = amount + rData(i)("Amount")

            If IsDBNull(rData(i)("SalePrice")) Then
                rData(i)("SalePrice") = 0
            End If

            If columnType = OCENT_COLUMNTYPE_PROMOTION + 1 Then

                ' VATType and VATPercent are read without a DBNull check, so every row that
                ' reaches here needs both set.
                If rData(i)("VATType") = 2 Then

                    salePrice = rData(i)("SalePrice") + CalculateProductVATWithDecimalPosition(CDec(rData(i)("SalePrice")), CDec(rData(i)("VATPercent")), 4)

                Else

                    salePrice = rData(i)("SalePrice")

                End If

            Else
                If rData(i)("VATType") = 1 Then
                    salePrice = CalculateProductPriceExcludeVATWithDecimalPosition(CDec(rData(i)("SalePrice")), CDec(rData(i)("VATPercent")), 4)
                Else
                    salePrice = rData(i)("SalePrice")
                End If

            End If

            price = price + salePrice
        Next

        amount = CDec(Format(amount, FormatObject.QtyFormat))
        price = CDec(Format(price, FormatObject.CurrencyFormat))
    End Sub

    ''' <summary>
    ''' Returns the VAT of the given rows. For VATType 2 that is the result of
    ''' CalculateProductVATWithDecimalPosition, for VATType 1 it is SalePrice less its price
    ''' excluding VAT, and for any other type it is 0. The sum is rounded with the currency format,
    ''' and an empty array gives 0.
    ''' </summary>
    Private Sub Paste_GetSaleVATFromSummarySaleGroupDataRow(ByVal rData() As DataRow, ByRef saleVAT As Decimal)
        Dim salePriceVAT As Decimal
        saleVAT = 0
        Dim i As Integer

        For i = 0 To rData.Length - 1
            If IsDBNull(rData(i)("SalePrice")) Then
                rData(i)("SalePrice") = 0
            End If

            If rData(i)("VATType") = 2 Then
                salePriceVAT = CalculateProductVATWithDecimalPosition(CDec(rData(i)("SalePrice")), CDec(rData(i)("VATPercent")), 4)
            ElseIf rData(i)("VATType") = 1 Then

                ' For a SalePrice of 107.00 whose price excluding VAT comes back as 100.00, the
                ' VAT added to the sum is 7.00.
                salePriceVAT = CDec(rData(i)("SalePrice") - CalculateProductPriceExcludeVATWithDecimalPosition(CDec(rData(i)("SalePrice")), CDec(rData(i)("VATPercent")), 4))
            Else
                salePriceVAT = 0
            End If

            saleVAT = saleVAT + salePriceVAT
        Next

        saleVAT = CDec(Format(saleVAT, FormatObject.CurrencyFormat))
    End Sub

    ''' <summary>
    ''' Returns the first group's value divided by the compare group's value, formatted with the
    ''' currency format, so 300.00 against 1200.00 gives 0.25. If the compare group is not in the
    ''' list or its value is 0, it returns "-". A first group that is not in the list counts as 0.
    ''' </summary>
    Private Function GetCompareSaleGroupStringValue(ByVal saleGroupID As Integer, ByVal compareWithSaleGroupID As Integer, ByVal saleGroupList As List(Of RensavioSaleGroupSummary_Data), ByVal isUseCurrentDate As Boolean) As String
        Dim saleGroupValue As Decimal = 0
        Dim compareSaleGroupValue As Decimal = 0
        Dim ratio As Decimal
        Dim i As Integer

        ' Both IDs are matched in one pass. If an ID occurs more than once in the list, the last
        ' match wins.
        For i = 0 To saleGroupList.Count - 1
            If saleGroupList(i).ProductGroupID = saleGroupID Then
                If isUseCurrentDate Then
                    saleGroupValue = saleGroupList(i).CurrentDatePrice
                Else
                    saleGroupValue = saleGroupList(i).TotalPrice
                End If

            End If

            If saleGroupList(i).ProductGroupID = compareWithSaleGroupID Then
                If isUseCurrentDate Then
                    compareSaleGroupValue = saleGroupList(i).CurrentDatePrice
                Else
                    compareSaleGroupValue = saleGroupList(i).TotalPrice
                End If
            End If
        Next

        If compareSaleGroupValue = 0 Then
            GetCompareSaleGroupStringValue = "-"
        Else
            ratio = saleGroupValue / compareSaleGroupValue
            GetCompareSaleGroupStringValue = Format(ratio, FormatObject.CurrencyFormat)
        End If

    End Function

    ''' <summary>
    ''' Builds the Cyteren summary as &lt;tr&gt; markup: a two-row header, one row per date and an
    ''' all-dates row. The columns form two sections, one for retail column type groups with
    ''' SaleMode 2 and one for wine-bar column type groups with any other SaleMode. Each section
    ''' shows quantity and amount per group, its own totals and its own receipt and customer counts.
    ''' The last column adds up the Total of both sections.
    ''' </summary>
    Friend Function CreateSummarySaleReport_CyterenReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, _
                                                         ByVal AdminBGColor As String, ByVal LangID As Integer, _
                                                         ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, ByVal LangPath As String, ByVal StaffRoleID As Integer) As String

#Region "Prepare SQL Paramenter"
        Fm.FormatParam(FormatObject, LangID, objCnn)

        Dim provider As New System.Globalization.CultureInfo(FormatObject.CultureString)

        Dim smallText As String = "smallText"
        Dim smallTextBGColor As String = "White"
        Dim smallTextLGGreenColor As String = "#f0d492"
        Dim smallTextLGColor As String = "#ccffff"
        Dim smallTextLGGray As String = "#ebebeb"

        Dim dt As New DataTable
        Dim dtTmpSummarySale As DataTable
        Dim dtSummaryBySaleMode As New DataTable
        Dim dtOtherIncomeType As New DataTable
        Dim dtOtherIncomeDetail As New DataTable

        Dim startDateSQL As String = FormatDateForMySQL(startDate)
        Dim endDateSQL As String = FormatDateForMySQL(endDate)

        Dim dtLanguage As DataTable
        dtLanguage = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(RENSAVIOSUMMARYREPORT_LANGID, TextType.PageText, -1, LangPath)
        Dim groupSummary As RensavioSaleGroupSummary_Data
        Dim groupInfo As RensavioSaleGroupSummary_Data
        Dim LangField As String = "lang" + CStr(LangID)
#End Region
        Dim strSelect As String = ""

        Try

            ' After this call, dt supplies the group lists, the returned table the per-date sale
            ' rows, and dtSummaryBySaleMode the receipt and customer counts.
            dtTmpSummarySale = ReportSQL.Rensavio_Cyteren_SummarySaleReportByGroup(dbUtil, objCnn, dt, dtSummaryBySaleMode, dtOtherIncomeType, dtOtherIncomeDetail, _
                                                                               startDateSQL, endDateSQL, groupOfShopID, StaffRoleID, LangID)

        Catch ex As Exception
            Dim msg As String = "Summary Sale Report For Cyteren Error At Step : " & strSelect & " : " & ex.ToString
            InsertErrorDetail(dbUtil, objCnn, msg)
            Throw ex
        End Try

        Dim newGroupList As New List(Of RensavioSaleGroupSummary_Data)
        Dim tmpArray As DataRow()

        ' Retail groups come from dt in row order and set the column order of the first section.
        tmpArray = dt.Select("ColumnType = " & POSCustomReportType.RENSAVIO_CYTEREN_COLUMNTYPE_RETAIL_PRODUCTGROUP)

        For i As Integer = 0 To tmpArray.Length - 1

            groupSummary = RensavioSaleGroupSummary_Data.NewSaleGroupSummary(CInt(tmpArray(i)("NewProductGroupID")), CStr(tmpArray(i)("NewProductGroupName")))
            newGroupList.Add(groupSummary)
        Next

        ' A No Mapping group with ID 0 is added to the first section when SaleMode 2 rows exist
        ' outside the retail column type with a non-zero SalePrice or TotalRetailPrice.
        tmpArray = dtTmpSummarySale.Select("ColumnType <> " & POSCustomReportType.RENSAVIO_CYTEREN_COLUMNTYPE_RETAIL_PRODUCTGROUP & " AND (SalePrice <> 0 OR TotalRetailPrice <> 0) AND SaleMode = " & 2)


        If tmpArray.Length <> 0 Then
            groupSummary = RensavioSaleGroupSummary_Data.NewSaleGroupSummary(0, "No Mapping")
            newGroupList.Add(groupSummary)
        End If

        Dim newExclusiveGroupList As New List(Of RensavioSaleGroupSummary_Data)

        ' Wine-bar groups form the second section, in dt's row order.
        tmpArray = dt.Select("ColumnType = " & POSCustomReportType.RENSAVIO_CYTEREN_COLUMNTYPE_WINEBAR_PRODUCTGROUP)

        For i As Integer = 0 To tmpArray.Length - 1

            groupSummary = RensavioSaleGroupSummary_Data.NewSaleGroupSummary(CInt(tmpArray(i)("NewProductGroupID")), CStr(tmpArray(i)("NewProductGroupName")))
            newExclusiveGroupList.Add(groupSummary)
        Next

        ' The second section's No Mapping group covers rows with a SaleMode other than 2, outside
        ' the wine-bar column type, that have a non-zero price.
        tmpArray = dtTmpSummarySale.Select("ColumnType <> " & POSCustomReportType.RENSAVIO_CYTEREN_COLUMNTYPE_WINEBAR_PRODUCTGROUP & " AND (SalePrice <> 0 OR TotalRetailPrice <> 0) AND SaleMode <> " & 2)


        If tmpArray.Length <> 0 Then
            groupSummary = RensavioSaleGroupSummary_Data.NewSaleGroupSummary(0, "No Mapping")
            newExclusiveGroupList.Add(groupSummary)
        End If

        Dim strHTML As New System.Text.StringBuilder()

        Dim tmpHTML As String = ""
        Dim labelRow As String = "<tr>"

        ' In this report tmpHTML is appended first, so it is the top row. It holds blank spans
        ' for the first section. The labels are in labelRow.
        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """></td>"

        ' labelRow is the second header row. It must list one label per data cell, in the order
        ' the day rows write them.
        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 1, LangField, "Date") & "</td>"

        Dim wineBarColSpan As String
        Dim bgColor, bgColorByDate As String
        bgColor = AdminBGColor

        ' Each first-section group has two cells, QTY then amount, so its top cell spans 2.
        For Each groupInfo In newGroupList


            tmpHTML = tmpHTML & "<td align=""center"" colspan=""2"" class=""smallTdHeader"" bgcolor=""" & bgColor & """></td>"

            labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColor & """>" & RetreiveLanguageText(dtLanguage, 12, LangField, "QTY") & "</td>"
            labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColor & """>" & System.Net.WebUtility.HtmlEncode(groupInfo.ProductGroupName) & "</td>"

        Next


        ' The top row spans 3 over Sub Total, VAT and Total, then 2 over Check and Average Check
        ' and 2 over Cover and Average Cover.
        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" colspan=""3"" bgcolor=""" & bgColor & """></td>"

        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColor & """>" & RetreiveLanguageText(dtLanguage, 13, LangField, "Sub Total") & "</td>"
        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColor & """>" & RetreiveLanguageText(dtLanguage, 14, LangField, "VAT") & "</td>"
        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColor & """>" & RetreiveLanguageText(dtLanguage, 15, LangField, "Total") & "</td>"

        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" colspan=""2"" bgcolor=""" & bgColor & """></td>"

        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColor & """>" & RetreiveLanguageText(dtLanguage, 8, LangField, "Check") & "</td>"
        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColor & """>" & RetreiveLanguageText(dtLanguage, 10, LangField, "Average Check") & "</td>"

        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" colspan=""2"" bgcolor=""" & bgColor & """></td>"

        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColor & """>" & RetreiveLanguageText(dtLanguage, 9, LangField, "Cover") & "</td>"
        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColor & """>" & RetreiveLanguageText(dtLanguage, 11, LangField, "Average Cover") & "</td>"

        bgColorByDate = AdminBGColor
        ' wineBarColSpan counts the columns under the wine-bar heading so its colspan covers them
        ' all: two per group, then Sub Total, ServiceCharge, VAT and Total, then Check,
        ' Average Check, Cover and Average Cover. That gives 2n + 8, so two groups give 12.
        ' Each increment below is paired with the header cells next to it. Adding or removing
        ' a cell without changing the count shifts every later column.
        wineBarColSpan = CStr(newExclusiveGroupList.Count * 2)
        For Each groupInfo In newExclusiveGroupList

            labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColorByDate & """>" & RetreiveLanguageText(dtLanguage, 12, LangField, "QTY") & "</td>"
            labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColorByDate & """>" & System.Net.WebUtility.HtmlEncode(groupInfo.ProductGroupName) & "</td>"

        Next
        wineBarColSpan = CStr(CDbl(wineBarColSpan) + 1)

        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColorByDate & """>" & RetreiveLanguageText(dtLanguage, 13, LangField, "Sub Total") & "</td>"
        wineBarColSpan = CStr(CDbl(wineBarColSpan) + 1)

        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColorByDate & """>" & RetreiveLanguageText(dtLanguage, 16, LangField, "ServiceCharge") & "</td>"
        wineBarColSpan = CStr(CDbl(wineBarColSpan) + 1)

        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColorByDate & """>" & RetreiveLanguageText(dtLanguage, 14, LangField, "VAT") & "</td>"
        wineBarColSpan = CStr(CDbl(wineBarColSpan) + 1)

        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColorByDate & """>" & RetreiveLanguageText(dtLanguage, 15, LangField, "Total") & "</td>"
        wineBarColSpan = CStr(CDbl(wineBarColSpan) + 2)


        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColorByDate & """>" & RetreiveLanguageText(dtLanguage, 8, LangField, "Check") & "</td>"

        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColorByDate & """>" & RetreiveLanguageText(dtLanguage, 10, LangField, "Average Check") & "</td>"
        wineBarColSpan = CStr(CDbl(wineBarColSpan) + 2)

        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColorByDate & """>" & RetreiveLanguageText(dtLanguage, 9, LangField, "Cover") & "</td>"

        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & bgColorByDate & """>" & RetreiveLanguageText(dtLanguage, 11, LangField, "Average Cover") & "</td>"

        ' The wine-bar heading sits in the top row after the first section's blank spans and
        ' covers the whole second section.
        tmpHTML = tmpHTML & "<td align=""center"" colspan=""" & wineBarColSpan & """ class=""smallTdHeader"" bgcolor=""" & bgColorByDate & """>" & RetreiveLanguageText(dtLanguage, 17, LangField, "WINE BAR (EXCLUSIVE OF SVC &VAT )") & "</td>"

        ' A blank top cell stands over the Grand Total label, which is the last column of every
        ' row.
        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader""  bgcolor=""" & AdminBGColor & """></td>"

        labelRow = labelRow & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & RetreiveLanguageText(dtLanguage, 18, LangField, "Grand Total") & "</td>"

        tmpHTML = tmpHTML & "</tr>"

        strHTML.Append(tmpHTML)
        strHTML.Append(labelRow)

        ' Grand totals per section for the all-dates row. The Payment names belong to the first
        ' section and the Exclusive names to the second.
        Dim grandTotalSale As Decimal = 0
        Dim grandTotalPayment As Decimal = 0
        Dim grandTotalPaymentVAT As Decimal = 0
        Dim grandTotalPaymentAmount As Decimal = 0

        Dim grandTotalExclusivePayment As Decimal = 0
        Dim grandTotalExclusiveServiceCharge As Decimal = 0
        Dim grandTotalExclusiveVAT As Decimal = 0
        Dim grandTotalExclusiveAmount As Decimal = 0

        Dim totalSaleByDate As Decimal = 0
        Dim totalPayment As Decimal = 0
        Dim totalPaymentVAT As Decimal = 0
        Dim totalPaymentAmount As Decimal = 0

        Dim totalExclusivePayment As Decimal = 0
        Dim totalExclusiveServiceCharge As Decimal = 0
        Dim totalExclusiveVAT As Decimal = 0
        Dim totalExclusiveAmount As Decimal = 0

        Dim totalSale As Decimal = 0
        Dim totalQty As Decimal = 0
        Dim totalCS As Decimal = 0
        Dim totalVAT As Decimal = 0
        Dim totalNetSale As Decimal = 0

        Dim totalNoReceiptOfExclusiveGroup As Integer = 0
        Dim totalNoCustomerOfExclusiveGroup As Integer = 0
        Dim totalNoReceiptOfNormalGroup As Integer = 0
        Dim totalNoCustomerOfNormalGroup As Integer = 0
        Dim grandTotalNoReceiptOfExclusiveGroup As Integer = 0
        Dim grandTotalNoCustomerOfExclusiveGroup As Integer = 0
        Dim grandTotalNoReceiptOfNormalGroup As Integer = 0
        Dim grandTotalNoCustomerOfNormalGroup As Integer = 0

        Dim strCriteria As String

        Dim saleDate As Date = startDate
        ' As in the Paste report, endDate is excluded and one row is written per day.
        Do While saleDate < endDate
            tmpHTML = "<tr>"
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextBGColor & """>" & saleDate.ToString(FormatObject.DateFormat, provider) & "</td>"
            totalSaleByDate = 0
            totalPayment = 0
            totalPaymentVAT = 0
            totalPaymentAmount = 0

            For Each groupSummary In newGroupList

                groupSummary.CurrentDatePrice = 0
                totalSale = 0
                totalQty = 0
                totalVAT = 0


                ' A group with ID 0 takes every SaleMode 2 row of the date outside the retail
                ' column type. Other groups take their own group's retail rows with SaleMode 2.
                If groupSummary.ProductGroupID <> 0 Then
                    strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month _
                                    & " AND SaleYear = " & saleDate.Year & " AND ColumnType = " & POSCustomReportType.RENSAVIO_CYTEREN_COLUMNTYPE_RETAIL_PRODUCTGROUP _
                                    & " AND NewProductGroupID = " & groupSummary.ProductGroupID & " AND  SaleMode = " & 2

                Else

                    strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month _
                                    & " AND SaleYear = " & saleDate.Year & " AND ColumnType <> " & POSCustomReportType.RENSAVIO_CYTEREN_COLUMNTYPE_RETAIL_PRODUCTGROUP _
                                    & " AND SaleMode = " & 2
                End If
                tmpArray = dtTmpSummarySale.Select(strCriteria)

                ' The helper returns, through its ByRef arguments, the price before VAT, the
                ' quantity, the service charge before VAT, and the VAT of sale and service charge
                ' together.
                Cyteren_SummaryPriceAndAmountFromSummarySaleGroupDataRow(tmpArray, totalSale, totalQty, totalCS, totalVAT, 11)
                tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextBGColor & """>" & Format(totalQty, FormatObject.QtyFormat) & "</td>"
                tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextBGColor & """>" & Format(totalSale, FormatObject.CurrencyFormat) & "</td>"
                groupSummary.CurrentDatePrice = totalSale
                groupSummary.TotalAmount = groupSummary.TotalAmount + totalQty
                groupSummary.TotalPrice = groupSummary.TotalPrice + totalSale
                ' The first section adds group prices and their VAT only. With groups of 500.00
                ' and 300.00 and VAT of 56.00, Sub Total is 800.00, VAT is 56.00 and Total is
                ' 856.00.
                totalPayment = totalPayment + totalSale
                totalPaymentVAT = totalPaymentVAT + totalVAT

            Next

            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalPayment, FormatObject.CurrencyFormat) & "</td>"
            grandTotalPayment = grandTotalPayment + totalPayment
            totalPaymentAmount = totalPaymentAmount + totalPayment

            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalPaymentVAT, FormatObject.CurrencyFormat) & "</td>"
            grandTotalPaymentVAT = grandTotalPaymentVAT + totalPaymentVAT
            totalPaymentAmount = totalPaymentAmount + totalPaymentVAT

            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalPaymentAmount, FormatObject.CurrencyFormat) & "</td>"
            grandTotalPaymentAmount = grandTotalPaymentAmount + totalPaymentAmount
            ' totalSaleByDate collects the Total of both sections for the day's Grand Total cell.
            totalSaleByDate = totalSaleByDate + totalPaymentAmount

            ' dtSummaryBySaleMode holds receipt and customer counts per date and SaleMode.
            ' Every matching row is added, because one date may have several rows.
            strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month & " AND SaleYear = " & saleDate.Year & " AND SaleMode = " & 2

            tmpArray = dtSummaryBySaleMode.Select(strCriteria)

            totalNoReceiptOfNormalGroup = 0
            totalNoCustomerOfNormalGroup = 0

            ' Net sale for the averages is Total less VAT, which equals the Sub Total. With 800.00
            ' over 20 receipts, Average Check is 40.00, and a zero count shows "-".
            totalNetSale = totalPaymentAmount - totalPaymentVAT

            For i As Integer = 0 To tmpArray.Length - 1

                totalNoReceiptOfNormalGroup = totalNoReceiptOfNormalGroup + tmpArray(i)("NoReceipt")
                totalNoCustomerOfNormalGroup = totalNoCustomerOfNormalGroup + tmpArray(i)("NoCustomer")

            Next

            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & Format(totalNoReceiptOfNormalGroup, FormatObject.QtyFormat) & "</td>"

            If totalNoReceiptOfNormalGroup = 0 Then
                strSelect = "-"
            Else
                totalSale = totalNetSale / totalNoReceiptOfNormalGroup
                strSelect = Format(totalSale, FormatObject.CurrencyFormat)
            End If
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & strSelect & "</td>"

            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & Format(totalNoCustomerOfNormalGroup, FormatObject.QtyFormat) & "</td>"

            If totalNoCustomerOfNormalGroup = 0 Then
                strSelect = "-"
            Else
                totalSale = totalNetSale / totalNoCustomerOfNormalGroup
                strSelect = Format(totalSale, FormatObject.CurrencyFormat)
            End If

            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & strSelect & "</td>"


            grandTotalNoReceiptOfNormalGroup = grandTotalNoReceiptOfNormalGroup + totalNoReceiptOfNormalGroup
            grandTotalNoCustomerOfNormalGroup = grandTotalNoCustomerOfNormalGroup + totalNoCustomerOfNormalGroup

            ' The second section's day sums are reset before its group loop. Its No Mapping group,
            ' when present, is handled by the ID 0 branch below.
            totalExclusivePayment = 0
            totalExclusiveServiceCharge = 0
            totalExclusiveVAT = 0
            totalExclusiveAmount = 0
            For Each groupSummary In newExclusiveGroupList

                groupSummary.CurrentDatePrice = 0
                totalSale = 0
                totalQty = 0
                totalVAT = 0


                ' Selection mirrors the first section, using the wine-bar column type and any
                ' SaleMode other than 2.
                If groupSummary.ProductGroupID <> 0 Then
                    strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month _
                                    & " AND SaleYear = " & saleDate.Year & " AND ColumnType = " & POSCustomReportType.RENSAVIO_CYTEREN_COLUMNTYPE_WINEBAR_PRODUCTGROUP _
                                    & " AND NewProductGroupID = " & groupSummary.ProductGroupID & " AND  SaleMode <> " & 2

                Else

                    strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month _
                                    & " AND SaleYear = " & saleDate.Year & " AND ColumnType <> " & POSCustomReportType.RENSAVIO_CYTEREN_COLUMNTYPE_WINEBAR_PRODUCTGROUP _
                                    & " AND SaleMode <> " & 2
                End If
                tmpArray = dtTmpSummarySale.Select(strCriteria)

                Cyteren_SummaryPriceAndAmountFromSummarySaleGroupDataRow(tmpArray, totalSale, totalQty, totalCS, totalVAT, 11)
                tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextBGColor & """>" & Format(totalQty, FormatObject.QtyFormat) & "</td>"
                tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextBGColor & """>" & Format(totalSale, FormatObject.CurrencyFormat) & "</td>"

                groupSummary.CurrentDatePrice = totalSale
                groupSummary.TotalAmount = groupSummary.TotalAmount + totalQty
                groupSummary.TotalPrice = groupSummary.TotalPrice + totalSale
                totalExclusivePayment = totalExclusivePayment + totalSale
                ' Unlike the first section, service charge is added here, so Total is Sub Total
                ' plus service charge plus VAT. For 400.00, 40.00 and 30.80, the Total is 470.80.
                totalExclusiveServiceCharge = totalExclusiveServiceCharge + totalCS
                totalExclusiveVAT = totalExclusiveVAT + totalVAT

            Next

            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalExclusivePayment, FormatObject.CurrencyFormat) & "</td>"
            grandTotalExclusivePayment = grandTotalExclusivePayment + totalExclusivePayment
            totalExclusiveAmount = totalExclusiveAmount + totalExclusivePayment

            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalExclusiveServiceCharge, FormatObject.CurrencyFormat) & "</td>"
            grandTotalExclusiveServiceCharge = grandTotalExclusiveServiceCharge + totalExclusiveServiceCharge
            totalExclusiveAmount = totalExclusiveAmount + totalExclusiveServiceCharge

            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalExclusiveVAT, FormatObject.CurrencyFormat) & "</td>"
            grandTotalExclusiveVAT = grandTotalExclusiveVAT + totalExclusiveVAT
            totalExclusiveAmount = totalExclusiveAmount + totalExclusiveVAT

            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGColor & """>" & Format(totalExclusiveAmount, FormatObject.CurrencyFormat) & "</td>"
            grandTotalExclusiveAmount = grandTotalExclusiveAmount + totalExclusiveAmount
            totalSaleByDate = totalSaleByDate + totalExclusiveAmount

            strCriteria = "SaleDay = " & saleDate.Day & " AND SaleMonth = " & saleDate.Month & " AND SaleYear = " & saleDate.Year & " AND SaleMode <> " & 2
            ' The second section's counts come from dtSummaryBySaleMode rows with a SaleMode other
            ' than 2, summed the same way.
            tmpArray = dtSummaryBySaleMode.Select(strCriteria)

            totalNoReceiptOfExclusiveGroup = 0
            totalNoCustomerOfExclusiveGroup = 0
            ' Net sale here is Total less VAT, so it keeps the service charge: 470.80 less 30.80
            ' gives 440.00, and over 11 receipts Average Check is 40.00.
            totalNetSale = totalExclusiveAmount - totalExclusiveVAT

            For i As Integer = 0 To tmpArray.Length - 1
                totalNoReceiptOfExclusiveGroup = totalNoReceiptOfExclusiveGroup + tmpArray(i)("NoReceipt")
                totalNoCustomerOfExclusiveGroup = totalNoCustomerOfExclusiveGroup + tmpArray(i)("NoCustomer")

            Next

            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & Format(totalNoReceiptOfExclusiveGroup, FormatObject.QtyFormat) & "</td>"

            If totalNoReceiptOfExclusiveGroup = 0 Then
                strSelect = "-"
            Else
                totalSale = totalNetSale / totalNoReceiptOfExclusiveGroup
                strSelect = Format(totalSale, FormatObject.CurrencyFormat)
            End If
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & strSelect & "</td>"
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & Format(totalNoCustomerOfExclusiveGroup, FormatObject.QtyFormat) & "</td>"

            If totalNoCustomerOfExclusiveGroup = 0 Then
                strSelect = "-"
            Else
                totalSale = totalNetSale / totalNoCustomerOfExclusiveGroup
                strSelect = Format(totalSale, FormatObject.CurrencyFormat)
            End If
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGreenColor & """>" & strSelect & "</td>"

            grandTotalNoReceiptOfExclusiveGroup = grandTotalNoReceiptOfExclusiveGroup + totalNoReceiptOfExclusiveGroup
            grandTotalNoCustomerOfExclusiveGroup = grandTotalNoCustomerOfExclusiveGroup + totalNoCustomerOfExclusiveGroup

            ' The day's Grand Total is the first section's Total plus the second's, for example
            ' 856.00 + 470.80 = 1326.80.
            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextBGColor & """>" & Format(totalSaleByDate, FormatObject.CurrencyFormat) & "</td>"
            grandTotalSale = grandTotalSale + totalSaleByDate

            tmpHTML = tmpHTML & "</tr>"

            strHTML.Append(tmpHTML)

            saleDate = saleDate.AddDays(1)
        Loop

        '' All Date record
        tmpHTML = "<tr>"
        ' The all-dates row writes the same columns as a day row, using each group's TotalAmount
        ' and TotalPrice and the section grand totals.
        tmpHTML = tmpHTML & "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & smallTextLGGray & """></td>"

        For Each groupSummary In newGroupList
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(groupSummary.TotalAmount, FormatObject.QtyFormat) & "</td>"
            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(groupSummary.TotalPrice, FormatObject.CurrencyFormat) & "</td>"
        Next

        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalPayment, FormatObject.CurrencyFormat) & "</td>"

        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalPaymentVAT, FormatObject.CurrencyFormat) & "</td>"

        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalPaymentAmount, FormatObject.CurrencyFormat) & "</td>"

        ' Averages over the range divide the range's net sale by the summed counts rather than
        ' averaging the daily averages.
        totalNetSale = grandTotalPaymentAmount - grandTotalPaymentVAT

        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalNoReceiptOfNormalGroup, FormatObject.QtyFormat) & "</td>"
        If grandTotalNoReceiptOfNormalGroup = 0 Then
            strSelect = "-"
        Else
            totalSale = totalNetSale / grandTotalNoReceiptOfNormalGroup
            strSelect = Format(totalSale, FormatObject.CurrencyFormat)
        End If
        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & strSelect & "</td>"

        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalNoCustomerOfNormalGroup, FormatObject.QtyFormat) & "</td>"
        If grandTotalNoCustomerOfNormalGroup = 0 Then
            strSelect = "-"
        Else
            totalSale = totalNetSale / grandTotalNoCustomerOfNormalGroup
            strSelect = Format(totalSale, FormatObject.CurrencyFormat)
        End If
        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & strSelect & "</td>"

        For Each groupSummary In newExclusiveGroupList
            tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(groupSummary.TotalAmount, FormatObject.QtyFormat) & "</td>"
            tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(groupSummary.TotalPrice, FormatObject.CurrencyFormat) & "</td>"
        Next

        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalExclusivePayment, FormatObject.CurrencyFormat) & "</td>"

        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalExclusiveServiceCharge, FormatObject.CurrencyFormat) & "</td>"

        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalExclusiveVAT, FormatObject.CurrencyFormat) & "</td>"

        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalExclusiveAmount, FormatObject.CurrencyFormat) & "</td>"

        totalNetSale = grandTotalExclusiveAmount - grandTotalExclusiveVAT

        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalNoReceiptOfExclusiveGroup, FormatObject.QtyFormat) & "</td>"
        If grandTotalNoReceiptOfExclusiveGroup = 0 Then
            strSelect = "-"
        Else
            totalSale = totalNetSale / grandTotalNoReceiptOfExclusiveGroup
            strSelect = Format(totalSale, FormatObject.CurrencyFormat)
        End If
        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & strSelect & "</td>"

        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalNoCustomerOfExclusiveGroup, FormatObject.QtyFormat) & "</td>"
        If grandTotalNoCustomerOfExclusiveGroup = 0 Then
            strSelect = "-"
        Else
            totalSale = totalNetSale / grandTotalNoCustomerOfExclusiveGroup
            strSelect = Format(totalSale, FormatObject.CurrencyFormat)
        End If
        tmpHTML = tmpHTML & "<td align=""center"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & strSelect & "</td>"

        tmpHTML = tmpHTML & "<td align=""right"" class=""" & smallText & """ bgcolor=""" & smallTextLGGray & """>" & Format(grandTotalSale, FormatObject.CurrencyFormat) & "</td>"

        tmpHTML = tmpHTML & "</tr>"

        strHTML.Append(tmpHTML)

        Return strHTML.ToString()
    End Function

    ''' <summary>
    ''' Sums over the given rows: Amount into amount, SalePriceBeforeVAT into price,
    ''' ServiceChargeBeforeVAT into serviceCharge, and SalePriceVAT plus ServiceChargeVAT into vat.
    ''' DBNull cells are first written back as 0. Only amount and price are rounded, with the qty
    ''' and currency formats, while serviceCharge and vat are returned as summed. An empty array
    ''' returns four zeros.
    ''' </summary>
    Private Sub Cyteren_SummaryPriceAndAmountFromSummarySaleGroupDataRow(ByVal rData() As DataRow, _
                                                                        ByRef price As Decimal, ByRef amount As Decimal, ByRef serviceCharge As Decimal, _
                                                                        ByRef vat As Decimal, ByVal columnType As Integer)
        Dim i As Integer

        serviceCharge = 0
        price = 0
        amount = 0
        vat = 0

        For i = 0 To rData.Length - 1

            If IsDBNull(rData(i)("Amount")) Then
                rData(i)("Amount") = 0
            End If
            amount = amount + rData(i)("Amount")

            If IsDBNull(rData(i)("SalePriceBeforeVAT")) Then
                rData(i)("SalePriceBeforeVAT") = 0
            End If

            If IsDBNull(rData(i)("SalePriceVAT")) Then
                rData(i)("SalePriceVAT") = 0
            End If

            If IsDBNull(rData(i)("ServiceChargeBeforeVAT")) Then
                rData(i)("ServiceChargeBeforeVAT") = 0
            End If

            If IsDBNull(rData(i)("ServiceChargeVAT")) Then
                rData(i)("ServiceChargeVAT") = 0
            End If

            price = price + rData(i)("SalePriceBeforeVAT")
            serviceCharge = serviceCharge + rData(i)("ServiceChargeBeforeVAT")
            ' vat adds sale VAT and service charge VAT, so a section's VAT cell includes the VAT
            ' on service charge.
            vat = vat + (rData(i)("SalePriceVAT") _
                    + rData(i)("ServiceChargeVAT"))

        Next

        amount = CDec(Format(amount, FormatObject.QtyFormat))
        price = CDec(Format(price, FormatObject.CurrencyFormat))
    End Sub

    ''' <summary>
    ''' Builds a full HTML table of discount amounts. The header has Date, Receipt and Remark, one
    ''' column per product group, and Total. Each run of rows sharing OCEntGroupID and LinkID gets a
    ''' heading, one line per transaction with DiscountPrice summed per product group, and a Total
    ''' line. A Grand Summary line closes the table when there is data, and ocEntGroupID with
    ''' ocEntColumnType chooses the groups sent to ReportSQL.
    ''' </summary>
    Friend Function CreateOCEntReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal GrayBGColor As String, _
                                      ByVal AdminBGColor As String, ByVal LangID As Integer, _
                                      ByVal startDate As Date, ByVal endDate As Date, ByVal groupOfShopID As String, _
                                      ByVal isDailyReport As Boolean, ByVal isMonthlyReport As Boolean, ByVal isDateRangeReport As Boolean, _
                                      ByVal ocEntGroupID() As Integer, _
                                      ByVal ocEntColumnType() As Integer, _
                                      ByVal LangPath As String, _
                                      ByVal StaffRoleID As Integer) As String

        Dim strHTML As New System.Text.StringBuilder()

#Region "Prepare SQL Paramenter"
        Fm.FormatParam(FormatObject, LangID, objCnn)

        Dim startDateSQL As String = FormatDateForMySQL(startDate)
        Dim endDateSQL As String = FormatDateForMySQL(endDate)
        ' groupOfShopID is a comma-separated list, so a single entry, even an empty string, counts
        ' as one shop.
        Dim shopID() As String = Split(groupOfShopID, ",")
        Dim isIncludeOCEntDetail As Boolean
        Dim isDisplayByReceipt As Boolean

        Dim ProductGroupList As DataTable
        Dim i, j, k, iCount As Integer
        Dim strShowGroupCriteria As String
#End Region

        ' One shop leaves the OCEnt detail out of the query, and several shops include it.
        If shopID.Length = 1 Then
            isIncludeOCEntDetail = False
            If isDailyReport Then
                isDisplayByReceipt = True
            Else
                isDisplayByReceipt = False
            End If

        Else
            isIncludeOCEntDetail = True
            isDisplayByReceipt = False
        End If
        ' From here on isDisplayByReceipt is True whatever the branch above chose. Receipt and
        ' Remark columns are always written, and rows are grouped per transaction.
        isDisplayByReceipt = True


        Dim paymentGroupIDList As String
        Dim discountGroupIDList As String

        paymentGroupIDList = ""
        discountGroupIDList = ""

        ' ocEntColumnType and ocEntGroupID are read by the same index and must be the same
        ' length. Type 1 IDs go to paymentGroupIDList and all other types to
        ' discountGroupIDList. IDs 4, 7 and 9 become "4, 7, 9" once the trailing separator is cut
        ' below.
        For i = 0 To ocEntColumnType.Length - 1

            If ocEntColumnType(i) = BackOfficeClass.BackOfficeUtil.CommonProgramManagement.OCEntGroupTabType.PAYMENT Then

                paymentGroupIDList = paymentGroupIDList & CStr(ocEntGroupID(i)) & ", "

            Else
                discountGroupIDList = discountGroupIDList & CStr(ocEntGroupID(i)) & ", "
            End If

        Next

        ' Cutting the last two characters removes the trailing ", ", and a list with no IDs stays
        ' empty.
        If paymentGroupIDList <> "" Then
            paymentGroupIDList = Mid(paymentGroupIDList, 1, Len(paymentGroupIDList) - 2)
        End If
        If discountGroupIDList <> "" Then
            discountGroupIDList = Mid(discountGroupIDList, 1, Len(discountGroupIDList) - 2)
        End If

        ProductGroupList = New DataTable

        Dim ocEntDataTable As DataTable
        ' isDisplayByReceipt, isIncludeOCEntDetail and the two ID lists shape the query.
        ' ProductGroupList is passed in new, and its rows afterwards define the product group
        ' columns. The returned table supplies the lines.
        ocEntDataTable = ReportSQL.Rensavio_OCEnt_GetReportData(dbUtil, objCnn, groupOfShopID, startDateSQL, endDateSQL, LangID, isDisplayByReceipt, isIncludeOCEntDetail, paymentGroupIDList, discountGroupIDList, ProductGroupList)

        ' The date culture here comes from GetCultureStringFromLanguage, not from
        ' FormatObject.CultureString as in the other two reports.
        Dim provider As New System.Globalization.CultureInfo(GetCultureStringFromLanguage(dbUtil, objCnn, LangID))
        Dim dtLanguage As DataTable
        dtLanguage = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(RENSAVIO_OCENTREPORT_LANGID, 1, -1, LangPath)
        Dim LangField As String = "lang" + CStr(LangID)


        Dim smallTextTDClass As String = "smallTdHeader"
        Dim headerText As String
        Dim saleDate As Date

        ' Unlike the two summary reports, this one writes the <table> element itself.
        strHTML.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
        strHTML.Append("<tr>")

        ' Header texts come from the OCEnt page texts by number through
        ' BackOfficeReport.GetLanguageText, with English fallbacks.
        headerText = BackOfficeReport.GetLanguageText(dtLanguage, 4, LangField, "Date")
        strHTML.Append("<th align=""center"" class=""" & smallTextTDClass & """ bgcolor=""" & AdminBGColor & """ >" & headerText & "</th>")

        If isDisplayByReceipt = True Then

            headerText = BackOfficeReport.GetLanguageText(dtLanguage, 5, LangField, "Reciept#")
            strHTML.Append("<th align=""center"" class=""" & smallTextTDClass & """ bgcolor=""" & AdminBGColor & """ >" & headerText & "</th>")

            headerText = BackOfficeReport.GetLanguageText(dtLanguage, 9, LangField, "Remark")
            strHTML.Append("<th align=""center"" class=""" & smallTextTDClass & """ bgcolor=""" & AdminBGColor & """ >" & headerText & "</th>")

        End If

        ' One column per ProductGroupList row, in its order. The line loop and both total rows
        ' walk the same rows by index j.
        For i = 0 To ProductGroupList.Rows.Count - 1
            headerText = System.Net.WebUtility.HtmlEncode(CStr(ProductGroupList.Rows(i)("ProductGroupName")))
            strHTML.Append("<th align=""center"" class=""" & smallTextTDClass & """ bgcolor=""" & AdminBGColor & """ >" & headerText & "</th>")
        Next

        headerText = BackOfficeReport.GetLanguageText(dtLanguage, 6, LangField, "Total")
        strHTML.Append("<th align=""center"" class=""" & smallTextTDClass & """ bgcolor=""" & AdminBGColor & """ >" & headerText & "</th>")
        strHTML.Append("</tr>")

        Dim grandTotal() As Decimal
        Dim sectionTotal() As Decimal
        ' ReDim with n gives n + 1 slots: 0 to n - 1 for the product group columns and the last
        ' for the Total column. With 3 groups, index 3 holds the Total.
        ReDim grandTotal(ProductGroupList.Rows.Count)
        ReDim sectionTotal(ProductGroupList.Rows.Count)

        For i = 0 To grandTotal.Length - 1
            grandTotal(i) = 0
            sectionTotal(i) = 0
        Next

        'Start Fill Report Data
        Dim totalPerDate As Decimal
        Dim valueText As String
        Dim sumDiscount As Decimal
        Dim linkID As Integer
        Dim currentOCEntGroupID As Integer
        Dim isLastGroup As Boolean
        Dim arrOCEntProductDetail As DataRow()


        ' Body cells switch to the smallText class. With no rows, the table has only its header.
        If ocEntDataTable.Rows.Count > 0 Then
            smallTextTDClass = "smallText"
            ' The loop runs one past the last row, to Rows.Count, so that this extra pass can
            ' write the last section's Total line.
            For i = 0 To ocEntDataTable.Rows.Count

                ' At i = 0 there is no earlier section to close. Otherwise a section ends when the
                ' rows are used up, or when this row's OCEntGroupID or LinkID differs from the
                ' previous row's, which are held in currentOCEntGroupID and linkID.
                If i = 0 Then
                    isLastGroup = False

                ElseIf (i = ocEntDataTable.Rows.Count) Then
                    isLastGroup = True
                Else
                    ' Sections are runs of consecutive rows, so a pair that comes back later,
                    ' after another pair, opens a second section for it.
                    If (ocEntDataTable.Rows(i)("OCEntGroupID") <> currentOCEntGroupID) Or (ocEntDataTable.Rows(i)("LinkID") <> linkID) Then
                        isLastGroup = True
                    Else
                        isLastGroup = False
                    End If

                End If

                If isLastGroup Then

                    If isDisplayByReceipt Then
                        iCount = 3
                    Else
                        iCount = 1
                    End If

                    ' The Total label spans the Date, Receipt and Remark columns (3 columns) when
                    ' receipts are shown, and 1 column otherwise.
                    strHTML.Append("<tr bgColor=""" & GrayBGColor & """>")
                    headerText = BackOfficeReport.GetLanguageText(dtLanguage, 6, LangField, "Total") & "  "
                    strHTML.Append("<td align=""right"" class=""" & smallTextTDClass & """ colspan=""" & CStr(iCount) & """>" & headerText & "</td>")

                    For j = 0 To ProductGroupList.Rows.Count - 1

                        ' A zero section total shows "-", while the Total column always shows a
                        ' formatted number.
                        If sectionTotal(j) <> 0 Then
                            valueText = Format(sectionTotal(j), FormatObject.CurrencyFormat)
                        Else
                            valueText = "-"
                        End If

                        strHTML.Append("<td align=""right"" class=""" & smallTextTDClass & """ >" & valueText & "</td>")

                    Next

                    valueText = Format(sectionTotal(sectionTotal.Length - 1), FormatObject.CurrencyFormat)
                    strHTML.Append("<td align=""right"" class=""" & smallTextTDClass & """ >" & valueText & "</td>")
                    strHTML.Append("</tr>")

                    ' Section totals are added into grandTotal and cleared, so the Grand
                    ' Summary row is the sum of all sections.
                    For j = 0 To sectionTotal.Length - 1
                        grandTotal(j) += sectionTotal(j)
                        sectionTotal(j) = 0
                    Next
                End If

                ' The extra pass at i = Rows.Count stops here, after closing the last section.
                If i <> ocEntDataTable.Rows.Count Then

                    ' The heading spans every column: 3 leading columns, plus one per product
                    ' group, plus Total. With four groups that is 3 + 4 + 1 = 8.
                    If (ocEntDataTable.Rows(i)("OCEntGroupID") <> currentOCEntGroupID) Or (ocEntDataTable.Rows(i)("LinkID") <> linkID) Then
                        ' start new group
                        strHTML.Append("<tr bgColor= ""white"" >")
                        If isDisplayByReceipt Then
                            iCount = 3
                        Else
                            iCount = 1
                        End If

                        iCount = iCount + (ProductGroupList.Rows.Count + 1)

                        headerText = System.Net.WebUtility.HtmlEncode(CStr(ocEntDataTable.Rows(i)("GroupName") & " : " & ocEntDataTable.Rows(i)("LinkName")))
                        strHTML.Append("<td align=""left"" class=""" & smallTextTDClass & """ colspan=""" & CStr(iCount) & """>" & headerText & "</td>")
                        strHTML.Append("</tr>")

                    End If

                    ' Recorded for every row, including rows skipped below, so the next row is
                    ' compared with this one.
                    currentOCEntGroupID = CInt(ocEntDataTable.Rows(i)("OCEntGroupID"))
                    linkID = CInt(ocEntDataTable.Rows(i)("LinkID"))

                    ' Rows already counted into an earlier line are marked IsAlreadyProcess = 1
                    ' and write nothing. The first unmarked row of a transaction writes the line
                    ' for the whole transaction.
                    If ocEntDataTable.Rows(i)("IsAlreadyProcess") = 0 Then

                        strHTML.Append("<tr bgColor= ""white"" >")
                        saleDate = CDate(ocEntDataTable.Rows(i)("SaleDate"))
                        valueText = saleDate.ToString(FormatObject.DateFormat, provider)
                        strHTML.Append("<td align=""left"" class=""" & smallTextTDClass & """ >" & valueText & "</td>")


                        If isDisplayByReceipt Then

                            If IsDBNull(ocEntDataTable.Rows(i)("DocumentTypeHeader")) Then
                                ocEntDataTable.Rows(i)("DocumentTypeHeader") = ""
                            End If

                            ' GetReceiptHeader builds the receipt number from the document header,
                            ' receipt year, month and ID, and it is HTML encoded before it goes
                            ' inside the link.
                            valueText = System.Net.WebUtility.HtmlEncode(GetReceiptHeader(CStr(ocEntDataTable.Rows(i)("DocumentTypeHeader")), CInt(ocEntDataTable.Rows(i)("ReceiptYear")), CInt(ocEntDataTable.Rows(i)("ReceiptMonth")), CStr(ocEntDataTable.Rows(i)("ReceiptID"))))
                            ' The link opens BillDetails.aspx in a new window for this row's
                            ' ComputerID, ShopID and TransactionID.
                            valueText = "<a class=""" & smallTextTDClass & """ href=""JavaScript: newWindow = window.open( '../Reports/BillDetails.aspx?ComputerID=" & ocEntDataTable.Rows(i)("ComputerID") & "&ShopID=" & ocEntDataTable.Rows(i)("ShopID") & "&TransactionID=" & ocEntDataTable.Rows(i)("TransactionID") & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & valueText & "</a>"
                            strHTML.Append("<td align=""left"" class=""" & smallTextTDClass & """ >" & valueText & "</td>")

                            If IsDBNull(ocEntDataTable.Rows(i)("Remark")) Then
                                ocEntDataTable.Rows(i)("Remark") = ""
                            End If

                            valueText = System.Net.WebUtility.HtmlEncode(CStr(ocEntDataTable.Rows(i)("Remark")))
                            strHTML.Append("<td align=""left"" class=""" & smallTextTDClass & """ >" & valueText & "</td>")
                        End If

                        totalPerDate = 0


                        For j = 0 To ProductGroupList.Rows.Count - 1

                            If isDisplayByReceipt Then
                                ' With receipts shown, a line gathers the rows of its transaction
                                ' on the same computer, one product group at a time.
                                strShowGroupCriteria = "TransactionID = " & ocEntDataTable.Rows(i)("TransactionID") & " AND ComputerID = " & ocEntDataTable.Rows(i)("ComputerID") & " "
                            Else
                                strShowGroupCriteria = "ProductLevelID = " & ocEntDataTable.Rows(i)("ProductLevelID") & " AND SaleDay = " & ocEntDataTable.Rows(i)("SaleDay") & " AND " _
                                                    & " SaleMonth = " & ocEntDataTable.Rows(i)("SaleMonth") & " AND SaleYear = " & ocEntDataTable.Rows(i)("SaleYear") & " "
                            End If

                            ' IsAlreadyProcess = 0 keeps rows already counted out of this line.
                            ' The filter runs over the whole table, not only the current section.
                            strShowGroupCriteria = strShowGroupCriteria & " AND ProductGroupID = " & ProductGroupList.Rows(j)("ProductGroupID") & " AND IsAlreadyProcess = 0 "

                            arrOCEntProductDetail = ocEntDataTable.Select(strShowGroupCriteria)


                            If arrOCEntProductDetail.Length <> 0 Then

                                sumDiscount = 0

                                ' Each matched row is marked as processed, so it is not summed
                                ' again and does not start a line of its own when the outer loop
                                ' reaches it.
                                For k = 0 To arrOCEntProductDetail.Length - 1
                                    sumDiscount = sumDiscount + arrOCEntProductDetail(k)("DiscountPrice")
                                    arrOCEntProductDetail(k)("IsAlreadyProcess") = 1
                                Next

                                valueText = Format(sumDiscount, FormatObject.CurrencyFormat)
                                ' Each group's sum goes into the line total and into the section
                                ' total for that group's column. Lines of 12.00 and 8.00 in one
                                ' group give a section cell of 20.00.
                                totalPerDate += sumDiscount
                                sectionTotal(j) += sumDiscount
                            Else
                                ' A group with no rows for this line leaves an empty cell rather
                                ' than "-".
                                valueText = ""
                            End If

                            strHTML.Append("<td align=""right"" class=""" & smallTextTDClass & """ >" & valueText & "</td>")

                        Next

                        valueText = Format(totalPerDate, FormatObject.CurrencyFormat)
                        strHTML.Append("<td align=""right"" class=""" & smallTextTDClass & """ >" & valueText & "</td>")
                        ' The last slot of sectionTotal collects the line totals for the
                        ' section's Total column.
                        sectionTotal(sectionTotal.Length - 1) += totalPerDate


                        strHTML.Append("</tr>")

                    End If
                End If

            Next
        End If


        ' The Grand Summary shows the sum of every section, built up as each section's totals were
        ' cleared. As in the section lines, zero group totals show "-".
        If ocEntDataTable.Rows.Count > 0 Then

            If isDisplayByReceipt Then
                iCount = 3
            Else
                iCount = 1
            End If

            strHTML.Append("<tr bgColor=""" & GrayBGColor & """>")
            headerText = BackOfficeReport.GetLanguageText(dtLanguage, 8, LangField, "Grand Summary") & "  "
            strHTML.Append("<td align=""right"" class=""" & smallTextTDClass & """ colspan=""" & CStr(iCount) & """>" & headerText & "</td>")

            For j = 0 To ProductGroupList.Rows.Count - 1

                If grandTotal(j) <> 0 Then
                    valueText = Format(grandTotal(j), FormatObject.CurrencyFormat)
                Else
                    valueText = "-"
                End If

                strHTML.Append("<td align=""right"" class=""" & smallTextTDClass & """ >" & valueText & "</td>")

            Next

            valueText = Format(grandTotal(grandTotal.Length - 1), FormatObject.CurrencyFormat)
            strHTML.Append("<td align=""right"" class=""" & smallTextTDClass & """ >" & valueText & "</td>")
            strHTML.Append("</tr>")

        End If

        strHTML.Append("</table>")


        Return strHTML.ToString()

    End Function

End Module
