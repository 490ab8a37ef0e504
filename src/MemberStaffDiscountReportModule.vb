Imports System.Text
Imports System.Globalization
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Module MemberStaffDiscountReportModule
    ''' <summary>
    ''' Builds the member or staff discount report as HTML table rows. It first assembles one WHERE
    ''' fragment from the shop, person, price-group and nonzero-discount filters. It then picks one
    ''' of four queries: by bill or by product, each for members or for staff. The result goes to
    ''' the matching Gen function, which writes the rows. StartDate and EndDate are pasted into the
    ''' SQL unchanged, so the caller must pass them already written as SQL date expressions. The
    ''' range is half-open: it includes StartDate and excludes EndDate.
    ''' </summary>
    Friend Function CreateMemberStaffDiscountReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                             ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, _
                                             ByVal ReportByBill As Boolean, ByVal ReportByProduct As Boolean, ByVal displayProductByDate As Boolean, _
                                             ByVal forMemberDiscount As Boolean, _
                                             ByVal viewMemberGroupID As Integer, ByVal memberOrStaffCode As String, ByVal memberOrStaffFirstName As String, ByVal memberOrStaffLastName As String, _
                                             ByVal groupOfPromotionID As String, ByVal StartDate As String, ByVal EndDate As String, _
                                             ByVal shopID As Integer, ByVal LangPath As String, ByVal StaffRoleID As Integer) As String
        ' Every filter below is appended as " AND ...", so criteria can follow the date range in
        ' any WHERE clause of this function. When it is empty, only the dates and the later fixed
        ' conditions apply.
        Dim criteria As String = ""
        Dim sql As String
        Dim dtDiscountData As DataTable
        Dim dateOrderString As String
        Dim selectDateField As String
        Dim groupDateField As String

        ' A nonzero shopID limits the report to that one shop. Zero means every shop that
        ' StaffRoleID can reach through GetProductLevelAccess.
        If shopID <> 0 Then
            criteria = criteria & " AND ot.ShopID = " & shopID & " "
        Else
            Dim objCategory As New BackOfficeClass.Configuration.CCategory

            Dim dt As DataTable
            ' The ProductLevelID of each returned row becomes a shop ID. This works because every
            ' query here joins ot.ShopID to ProductLevel.ProductLevelID.
            dt = objCategory.GetProductLevelAccess(-999, StaffRoleID, objCnn)

            Dim sShopList As String
            sShopList = ""
            For i As Integer = 0 To dt.Rows.Count - 1
                sShopList &= dt.Rows(i).Item("ProductLevelID") & ", "
            Next 'i
            ' With no accessible shops the list becomes "-1", so the clause reads "IN (-1)" and is
            ' never the invalid "IN ()".
            If sShopList = "" Then
                sShopList = "-1"
            Else
                ' Mid drops the trailing ", " left by the loop. For example, IDs 3 and 7 build "3,
                ' 7, ", which becomes "3, 7".
                sShopList = Mid(sShopList, 1, Len(sShopList) - 2)
            End If
            criteria &= " AND ot.ShopID IN (" & sShopList & ") "
        End If

        ' The same parameters serve both modes. viewMemberGroupID is matched against MemberGroupID
        ' for members and against StaffRoleID for staff, and zero means no group filter. The
        ' TypeID condition keeps only promotion lines of the matching used-type.
        If forMemberDiscount Then
            criteria = criteria & " AND ot.MemberDiscountID <> 0 AND op.TypeID = " & POSDBSQLFront.PromotionUsedType.MEMBER
            If viewMemberGroupID <> 0 Then criteria = criteria & " AND m.MemberGroupID = " & viewMemberGroupID
            If memberOrStaffCode <> "" Then
                ' Code and name filters are prefix matches: the escaped text is followed by '%'.
                ' An empty string skips the filter.
                criteria = criteria & " AND m.MemberCode Like '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(memberOrStaffCode) & "%' "
            End If
            If memberOrStaffFirstName <> "" Then
                criteria = criteria & " AND m.MemberFirstName Like '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(memberOrStaffFirstName) & "%' "
            End If
            If memberOrStaffLastName <> "" Then
                criteria = criteria & " AND m.MemberLastName Like '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(memberOrStaffLastName) & "%' "
            End If
        Else
            ' This is the staff counterpart of the member block above. A transaction must carry a
            ' staff discount, and only promotion lines of the staff type count.
            criteria = criteria & " AND ot.StaffDiscountID <> 0 AND op.TypeID = " & POSDBSQLFront.PromotionUsedType.STAFF
            If viewMemberGroupID <> 0 Then criteria = criteria & " AND s.StaffRoleID = " & viewMemberGroupID
            If memberOrStaffCode <> "" Then
                criteria = criteria & " AND s.StaffCode Like '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(memberOrStaffCode) & "%' "
            End If
            If memberOrStaffFirstName <> "" Then
                criteria = criteria & " AND s.StaffFirstName Like '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(memberOrStaffFirstName) & "%' "
            End If
            If memberOrStaffLastName <> "" Then
                criteria = criteria & " AND s.StaffLastName Like '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(memberOrStaffLastName) & "%' "
            End If
        End If

        ' Only comma-separated parts that parse as integers reach the IN list. For example, "4,
        ' x,9" becomes "IN (4, 9)". If no part parses, "IN (-1)" is used, so the clause stays
        ' valid.
        If groupOfPromotionID <> "" Then
            Dim safeGroupIDs As New List(Of String)
            For Each groupID As String In groupOfPromotionID.Split(","c)
                Dim parsedGroupID As Integer
                If Integer.TryParse(Trim(groupID), parsedGroupID) Then safeGroupIDs.Add(parsedGroupID.ToString)
            Next
            If safeGroupIDs.Count = 0 Then safeGroupIDs.Add("-1")
            criteria = criteria & " AND pg.PriceGroupID IN (" & String.Join(", ", safeGroupIDs) & ") "
        End If
        ' Promotion lines with a zero discount are excluded from all four queries, so a receipt or
        ' product appears only when some discount was actually applied.
        criteria &= " AND op.DiscountPrice <> 0 "

        ' stepString names the stage that was running. If anything throws, the Catch block writes
        ' it into the error log.
        Dim stepString As String = ""
        Try
            If ReportByBill Then
                stepString = "Get Data From DB"
                ' The by-bill query accepts only sale transactions and order lines whose
                ' OrderStatusID is 1 or 5. The by-product query does not filter OrderStatusID; it
                ' groups by it instead.
                Dim criteria2 As String = " AND ot.TransactionStatusID = " & POSDBSQLFront.TransactionStatus.SALE & " AND od.OrderStatusID IN (1,5) "
                If forMemberDiscount Then
                    ' Grouping by the transaction and receipt columns yields one row per receipt,
                    ' with DiscountPrice summed over that receipt's promotion lines. The ORDER BY
                    ' puts all rows of one member together, which the by-transaction writer needs
                    ' to detect member changes.
                    sql = "Select pl.ProductLevelCode, pl.ProductLevelName, pg.PromotionPriceName, ot.SaleDate, dt.DocumentTypeHeader, ot.ReceiptYear, " & _
                          " ot.ReceiptMonth, ot.ReceiptID, mg.MemberGroupCode as GroupCode, mg.MemberGroupName as GroupName, " & _
                          " m.MemberID, m.MemberCode, m.MemberFirstName as FirstName, m.MemberLastName as LastName, " & _
                          " ot.TransactionID, ot.ComputerID, ot.ReceiptPayPrice, ot.ReceiptDiscount, ot.ShopID, m.MemberID, pg.PriceGroupID, " & _
                          " Sum(op.DiscountPrice) as DiscountPrice " & _
                          "From OrderTransaction ot " & _
                          "INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                          " INNER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                          " INNER JOIN OrderPromotionDiscountDetail op ON od.TransactionID = op.TransactionID AND od.ComputerID = op.ComputerID AND od.OrderDetailID = op.OrderDetailID " & _
                          " INNER JOIN PromotionPriceGroup pg ON pg.PriceGroupID = ot.MemberPriceGroupID " & _
                          " INNER JOIN Members m ON ot.MemberDiscountID = m.MemberID " & _
                          " INNER JOIN MemberGroup mg ON mg.MemberGroupID = m.MemberGroupID " & _
                          " LEFT OUTER JOIN DocumentType dt ON dt.DocumentTypeID = ot.DocType AND dt.ComputerID = ot.CloseComputerID AND dt.ShopID = 0 AND dt.LangID = 1 " & _
                          "Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & criteria & criteria2 & _
                          "Group By pl.ProductLevelCode, pl.ProductLevelName, pg.PromotionPriceName, ot.SaleDate, dt.DocumentTypeHeader, ot.ReceiptYear, " & _
                          " ot.ReceiptMonth, ot.ReceiptID, mg.MemberGroupCode, mg.MemberGroupName, m.MemberID, m.MemberCode, m.MemberFirstName, m.MemberLastName, " & _
                          " ot.TransactionID, ot.ComputerID, ot.ReceiptPayPrice, ot.ReceiptDiscount, ot.ShopID, m.MemberID, pg.PriceGroupID " & _
                          "Order By GroupCode, MemberCode, MemberID, ProductLevelCode, ProductLevelName, PromotionPriceName, PriceGroupID, " & _
                          " SaleDate, ReceiptYear, ReceiptMonth, ReceiptID "
                Else
                    ' The staff query returns the same column layout as the member one. GroupCode
                    ' is a constant '', so ordering by it has no effect and rows are ordered by
                    ' staff code and ID first. The staff role name fills GroupName.
                    sql = "Select pl.ProductLevelCode, pl.ProductLevelName, pg.PromotionPriceName, ot.SaleDate, dt.DocumentTypeHeader, ot.ReceiptYear, " & _
                          " ot.ReceiptMonth, ot.ReceiptID, '' as GroupCode, sr.StaffRoleName as GroupName, " & _
                          " s.StaffID, s.StaffCode, s.StaffFirstName as FirstName, s.StaffLastName as LastName, " & _
                          " ot.TransactionID, ot.ComputerID, ot.ReceiptPayPrice, ot.ReceiptDiscount, ot.ShopID, s.StaffID, pg.PriceGroupID, " & _
                          " Sum(op.DiscountPrice) as DiscountPrice " & _
                          "From OrderTransaction ot " & _
                          "INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                          " INNER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                          " INNER JOIN OrderPromotionDiscountDetail op ON od.TransactionID = op.TransactionID AND od.ComputerID = op.ComputerID AND od.OrderDetailID = op.OrderDetailID " & _
                          " INNER JOIN PromotionPriceGroup pg ON pg.PriceGroupID = ot.StaffPriceGroupID " & _
                          " INNER JOIN Staffs s ON ot.StaffDiscountID = s.StaffID " & _
                          " INNER JOIN StaffRole sr ON sr.StaffRoleID = s.StaffRoleID " & _
                          " LEFT OUTER JOIN DocumentType dt ON dt.DocumentTypeID = ot.DocType AND dt.ComputerID = ot.CloseComputerID AND dt.ShopID = 0 AND dt.LangID = 1 " & _
                          "Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & criteria & criteria2 & _
                          "Group By pl.ProductLevelCode, pl.ProductLevelName, pg.PromotionPriceName, ot.SaleDate, dt.DocumentTypeHeader, ot.ReceiptYear, " & _
                          " ot.ReceiptMonth, ot.ReceiptID, sr.StaffRoleName, s.StaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, " & _
                          " ot.TransactionID, ot.ComputerID, ot.ReceiptPayPrice, ot.ReceiptDiscount, ot.ShopID, s.StaffID, pg.PriceGroupID " & _
                          "Order By GroupCode, StaffCode, StaffID, ProductLevelCode, ProductLevelName, PromotionPriceName, PriceGroupID, " & _
                          " SaleDate, ReceiptYear, ReceiptMonth, ReceiptID "
                End If

                ' The selected query runs on objCnn, and its DataTable is handed straight to the
                ' by-transaction writer.
                dtDiscountData = dbUtil.List(sql, objCnn)
                Return GenMemberStaffDiscountReportByTransaction(GrayBGColor, AdminBGColor, shopID, forMemberDiscount, dtDiscountData, LangID, LangPath, objCnn)
            Else
                stepString = "Get Data From DB"
                Dim criteria2 As String = " AND ot.TransactionStatusID = " & POSDBSQLFront.TransactionStatus.SALE & " "
                dateOrderString = ""
                selectDateField = ""
                groupDateField = ""
                ' SaleDate is added to the SELECT, GROUP BY and ORDER BY together, so they stay
                ' consistent. With the flag off, one product sold on several days collapses into a
                ' single row.
                If displayProductByDate Then
                    selectDateField = ", ot.SaleDate "
                    groupDateField = ", ot.SaleDate "
                    dateOrderString = ", SaleDate "
                End If
                If forMemberDiscount Then
                    ' Rows are split by product, price group, set type, price, retail price and
                    ' order status. The same product sold at two prices, or with two statuses,
                    ' therefore gives two rows. For ProductID 0, IF() shows "-" as the code and
                    ' OtherFoodName as the name.
                    sql = "Select pl.ProductLevelCode, pl.ProductLevelName, pg.PromotionPriceName, mg.MemberGroupCode as GroupCode, mg.MemberGroupName as GroupName, " & _
                          " m.MemberID, m.MemberCode, m.MemberFirstName as FirstName, m.MemberLastName as LastName, " & _
                          " pg.PriceGroupID, od.ProductID, od.ProductSetType, od.Price, od.RetailPrice, od.OrderStatusID, " & _
                          " IF (od.ProductID=0,'-',p.ProductCode) as ProductCode, IF (od.ProductID = 0, od.OtherFoodName, p.ProductName) as ProductName, " & _
                          " Sum(od.Amount) as Amount, Sum(op.DiscountPrice) as DiscountPrice " & selectDateField & _
                          "From OrderTransaction ot " & _
                          "INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                          " INNER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                          " INNER JOIN OrderPromotionDiscountDetail op ON od.TransactionID = op.TransactionID AND od.ComputerID = op.ComputerID AND od.OrderDetailID = op.OrderDetailID " & _
                          " INNER JOIN Members m ON ot.MemberDiscountID = m.MemberID " & _
                          " INNER JOIN MemberGroup mg ON mg.MemberGroupID = m.MemberGroupID " & _
                          " INNER JOIN PromotionPriceGroup pg ON pg.PriceGroupID = ot.MemberPriceGroupID " & _
                          " LEFT OUTER JOIN Products p ON od.ProductID = p.ProductID " & _
                          "Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & criteria & criteria2 & _
                          " Group By pl.ProductLevelCode, pl.ProductLevelName, pg.PromotionPriceName, mg.MemberGroupCode, mg.MemberGroupName, " & _
                          " m.MemberID, m.MemberCode, m.MemberFirstName, m.MemberLastName, od.ProductID, od.OtherFoodName, p.ProductCode, p.ProductName, " & _
                          " pg.PriceGroupId, od.ProductSetType, od.Price, od.RetailPrice, od.OrderStatusID " & groupDateField & " Order By " & _
                          "GroupCode, MemberCode, MemberID, ProductLevelCode, ProductLevelName, PromotionPriceName, PriceGroupID " & dateOrderString & _
                          ",  ProductCode, ProductName, ProductSetType "
                Else
                    ' This is the staff version of the product query. It differs only in the
                    ' Staffs and StaffRole joins and the StaffPriceGroupID price group.
                    sql = "Select pl.ProductLevelCode, pl.ProductLevelName, pg.PromotionPriceName, '' as GroupCode, sr.StaffRoleName as GroupName, " & _
                          " s.StaffId, s.StaffCode, s.StaffFirstName as FirstName, s.StaffLastName as LastName, " & _
                          " pg.PriceGroupID, od.ProductID, od.ProductSetType, od.Price, od.RetailPrice, od.OrderStatusID, " & _
                          " IF (od.ProductID=0,'-',p.ProductCode) as ProductCode, IF (od.ProductID = 0, od.OtherFoodName, p.ProductName) as ProductName, " & _
                          " Sum(od.Amount) as Amount, Sum(op.DiscountPrice) as DiscountPrice " & selectDateField & _
                          "From OrderTransaction ot " & _
                          "INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                          " INNER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                          " INNER JOIN OrderPromotionDiscountDetail op ON od.TransactionID = op.TransactionID AND od.ComputerID = op.ComputerID AND od.OrderDetailID = op.OrderDetailID " & _
                          " INNER JOIN Staffs s ON ot.StaffDiscountID = s.StaffID " & _
                          " INNER JOIN StaffRole sr ON sr.StaffRoleID = s.StaffRoleID " & _
                          " INNER JOIN PromotionPriceGroup pg ON pg.PriceGroupID = ot.StaffPriceGroupID " & _
                          " LEFT OUTER JOIN Products p ON od.ProductID = p.ProductID " & _
                          "Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & criteria & criteria2 & _
                          " Group By pl.ProductLevelCode, pl.ProductLevelName, pg.PromotionPriceName, sr.StaffRoleName, " & _
                          " s.StaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, od.ProductID, od.OtherFoodName, p.ProductCode, p.ProductName, " & _
                          " pg.PriceGroupID, od.ProductSetType, od.Price, od.RetailPrice, od.OrderStatusID " & groupDateField & " Order By " & _
                          "GroupCode, StaffCode, StaffID, ProductLevelCode, ProductLevelName, PromotionPriceName, PriceGroupID " & dateOrderString & _
                          ",  ProductCode, ProductName, ProductSetType "
                End If

                dtDiscountData = dbUtil.List(sql, objCnn)

                ' After a successful fetch, the product query text is escaped and written through
                ' InsertErrorDetail. This happens only in this branch; the by-bill branch does not
                ' record its query.
                sql = pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(sql)
                POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, sql)

                Return GenMemberStaffDiscountReportByProduct(GrayBGColor, AdminBGColor, shopID, forMemberDiscount, displayProductByDate, dtDiscountData, LangID, LangPath, objCnn)
            End If

        Catch ex As Exception
            ' The logged text combines the stage name with the full exception text. The exception
            ' is then rethrown, so the caller still sees the failure.
            sql = "MemberDiscount Report Error At Step : " & stepString & " : " & ex.ToString
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, sql)
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Writes one row per receipt, plus a summary row per promotion each time the member or staff
    ''' ID changes, plus a final "Summary By Promotion" block. Rows must arrive grouped by person
    ''' ID, as the caller's ORDER BY gives. The output opens no table and ends with
    ''' "&lt;/table&gt;", so the caller must write the opening tag and header row. Each detail row
    ''' has seven cells. Summary rows span the first five cells, then hold the discount and an empty
    ''' cell.
    ''' </summary>
    Private Function GenMemberStaffDiscountReportByTransaction(ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal shopID As Integer, _
                                                   ByVal isForMemberDiscount As Boolean, _
                                                   ByVal dtDiscountData As DataTable, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySqlConnection) As String
        Dim header As String
        Dim breakMember As Boolean
        Dim total As Decimal
        Dim str As String
        ' spanCount counts the leading cells in a detail row: code, name, promotion, date and
        ' receipt. Summary labels span these cells so their totals line up under the discount
        ' column.
        Dim spanCount As Integer = 5
        Dim receiptNo As String
        Dim strClass As String
        Dim ld As DataTable

        ' FormatParam runs with FormatObject and LangID before CultureString is read. Every
        ' currency and date format below comes from FormatObject, applied through ci.
        ReportUtilModule.Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim ci As New CultureInfo(FormatObject.CultureString)

        'Language
        ld = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(pRoMiSeLanguage.pRoMiSeLanguage.PageID.ReportPage, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, LangPath)

        Dim langSummaryByPromotion As DataTable
        ' This second language table supplies the "Summary By Promotion" heading. ld supplies the
        ' per-member "Summary" label.
        langSummaryByPromotion = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(MEMBERSTAFFDISCOUNTREPORT_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, LangPath)

        ' Language tables are read by column name, so LangID 2 selects column "lang2".
        Dim currentLang As String = "lang" & LangID

        strClass = "smallText"

        Dim sb As New StringBuilder
        ' The three old values hold the previous row's member, promotion group and date. A cell is
        ' printed only when its value differs from the previous row, so repeated codes, names,
        ' promotions and dates show as blanks.
        Dim oldDate As Date = Date.MinValue
        Dim oldPromotionGroup As Integer = -1
        Dim oldMemberID As Integer = -1
        ' arrSummaryForDate collects per-promotion totals for the person now being written.
        ' arrSummaryForMemberPromotion collects report-wide totals from each finished person's
        ' list.
        Dim arrSummaryForMemberPromotion As New List(Of DiscountSummary_Data)
        Dim arrSummaryForDate As New List(Of DiscountSummary_Data)

        ' The loop runs one step past the last row. That extra pass forces a final break, so the
        ' last person's summaries and the report-wide block are written before Exit For.
        For ri As Integer = 0 To dtDiscountData.Rows.Count
            ' The first row starts the first person, so there is nothing to summarise yet.
            If ri = 0 Then
                breakMember = False
            Else
                If ri = dtDiscountData.Rows.Count Then
                    breakMember = True
                Else
                    If isForMemberDiscount Then
                        ' A break happens only when the person ID changes. Rows of one person must
                        ' therefore be adjacent, or that person gets several summary blocks.
                        If oldMemberID <> dtDiscountData.Rows(ri).Item("MemberID") Then
                            breakMember = True
                        Else
                            breakMember = False
                        End If
                    Else
                        If oldMemberID <> dtDiscountData.Rows(ri).Item("StaffID") Then
                            breakMember = True
                        Else
                            breakMember = False
                        End If
                    End If
                End If
            End If

            ' Each finished person gets one grey summary row per price group seen in their rows.
            If breakMember Then
                For Each dis As DiscountSummary_Data In arrSummaryForDate

                    sb.Append("<tr bgColor=""#ebebeb"">")
                    sb.Append("<td align=""right""  colspan=""" & spanCount & """ class=""" & strClass & """>" & RetreiveLanguageText(ld, 97, currentLang, "Summary") & " " & _
                                dis.PromotionName & "</td>")
                    sb.Append("<td align=""right"" class=""" & strClass & """>" & dis.TotalDiscountPrice.ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    sb.Append("<td align=""left"" class=""" & strClass & """></td>")
                    sb.Append("</tr>")

                    ' Each person's totals are passed on to the report-wide list before that
                    ' person's list is replaced.
                    DiscountSummary_Data.AddUpdateDiscountSummaryInList(arrSummaryForMemberPromotion, dis.PriceGroupID, dis.PromotionName, dis.TotalDiscountPrice)
                Next

                ' Resetting the old values to -1 and MinValue makes the next person's first row
                ' print every header cell, even if its promotion or date equals the last row's.
                oldMemberID = -1
                oldPromotionGroup = -1
                oldDate = Date.MinValue
                ' A fresh list is assigned, so the entries just added to
                ' arrSummaryForMemberPromotion come from the finished person only.
                arrSummaryForDate = New List(Of DiscountSummary_Data)
            End If

            ' On the extra pass there is no data row to write: only the report-wide block is
            ' added, and then the loop ends.
            If ri = dtDiscountData.Rows.Count Then
                ' The heading appears only when some totals exist. With zero rows, the function
                ' returns just "</table>".
                If arrSummaryForMemberPromotion.Count > 0 Then
                    sb.Append("<tr bgColor=""" & AdminBGColor & """>")
                    sb.Append("<td align=""right""  colspan=""" & spanCount & """ class=""tdHeader"" >" & RetreiveLanguageText(langSummaryByPromotion, 6, currentLang, "Summary By Promotion") & " </td>")
                    sb.Append("<td align=""left"" class=""" & strClass & """></td>")
                    sb.Append("<td align=""left"" class=""" & strClass & """></td>")
                    sb.Append("</tr>")
                End If

                For Each dis As DiscountSummary_Data In arrSummaryForMemberPromotion
                    sb.Append("<tr bgColor=""#ebebeb"">")
                    sb.Append("<td align=""right""  colspan=""" & spanCount & """ class=""" & strClass & """>" & dis.PromotionName & "</td>")
                    sb.Append("<td align=""right"" class=""" & strClass & """>" & dis.TotalDiscountPrice.ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    sb.Append("<td align=""left"" class=""" & strClass & """></td>")
                    sb.Append("</tr>")
                Next

                Exit For
            End If

            sb.Append("<tr bgColor=""white"">")
            strClass = "smallText"

            If isForMemberDiscount Then
                ' The code cell is filled only on a person's first row. This relies on oldMemberID
                ' holding the previous row's ID, or -1 after a break.
                If oldMemberID <> dtDiscountData.Rows(ri).Item("MemberID") Then
                    header = dtDiscountData.Rows(ri).Item("MemberCode")
                Else
                    header = ""
                End If
            Else
                If oldMemberID <> dtDiscountData.Rows(ri).Item("StaffID") Then
                    header = dtDiscountData.Rows(ri).Item("StaffCode")
                Else
                    header = ""
                End If
            End If

            sb.Append("<td align=""left"" class=""" & strClass & """>" & Trim(header) & "</td>")

            If isForMemberDiscount Then
                If oldMemberID <> dtDiscountData.Rows(ri).Item("MemberID") Then
                    ' The name cell follows the same rule: FirstName and LastName joined by a
                    ' space and trimmed.
                    header = dtDiscountData.Rows(ri).Item("FirstName") & " " & dtDiscountData.Rows(ri).Item("LastName")
                Else
                    header = ""
                End If
            Else
                If oldMemberID <> dtDiscountData.Rows(ri).Item("StaffID") Then
                    header = dtDiscountData.Rows(ri).Item("FirstName") & " " & dtDiscountData.Rows(ri).Item("LastName")
                Else
                    header = ""
                End If
            End If

            sb.Append("<td align=""left"" class=""" & strClass & """>" & Trim(header) & "</td>")

            If IsDBNull(dtDiscountData.Rows(ri).Item("PromotionPriceName")) Then dtDiscountData.Rows(ri).Item("PromotionPriceName") = ""
            ' The promotion name is printed when PriceGroupID differs from the previous row.
            ' Consecutive receipts in the same price group leave it blank.
            If oldPromotionGroup <> dtDiscountData.Rows(ri).Item("PriceGroupID") Then
                header = dtDiscountData.Rows(ri).Item("PromotionPriceName")
            Else
                header = ""
            End If
            sb.Append("<td align=""left"" class=""" & strClass & """>" & Trim(header) & "</td>")

            ' The full date appears only on the first receipt of each sale date within a person's
            ' block.
            If oldDate <> dtDiscountData.Rows(ri).Item("SaleDate") Then
                header = Format(dtDiscountData.Rows(ri).Item("SaleDate"), FormatObject.FullDateFormat)
            Else
                header = ""
            End If
            sb.Append("<td align=""left"" class=""" & strClass & """>" & header & "</td>")

            ' DocumentType is left-joined, so receipts without a matching type arrive with DBNull.
            ' That is replaced with "" before the receipt header is built.
            If IsDBNull(dtDiscountData.Rows(ri).Item("DocumentTypeHeader")) Then dtDiscountData.Rows(ri).Item("DocumentTypeHeader") = ""
            ' The receipt number shown is built by GetReceiptHeader from the document header,
            ' receipt year, receipt month and receipt ID.
            receiptNo = pRoMiSeUtil.pRoMiSeUtil.GetReceiptHeader(dtDiscountData.Rows(ri).Item("DocumentTypeHeader"), dtDiscountData.Rows(ri).Item("ReceiptYear"), dtDiscountData.Rows(ri).Item("ReceiptMonth"), dtDiscountData.Rows(ri).Item("ReceiptID"))
            ' The link opens BillDetails.aspx in a new window. ComputerID and TransactionID are
            ' passed together because the queries join transactions on that pair, and ShopID is
            ' passed with them.
            str = "<a class=""smallText"" href=""JavaScript: newWindow = window.open('BillDetails.aspx?ComputerID=" & dtDiscountData.Rows(ri).Item("ComputerID").ToString & "&ShopID=" & dtDiscountData.Rows(ri).Item("ShopID") & "&TransactionID=" & dtDiscountData.Rows(ri).Item("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & receiptNo & "</a>"
            sb.Append("<td align=""left"" class=""" & strClass & """>" & str & "</td>")

            ' DiscountPrice here is the sum of the receipt's discounted lines from the query. It
            ' goes both into the cell and into the current person's per-promotion total.
            total = dtDiscountData.Rows(ri).Item("DiscountPrice")
            sb.Append("<td align=""right"" class=""" & strClass & """>" & total.ToString(FormatObject.CurrencyFormat, ci) & "</td>")
            DiscountSummary_Data.AddUpdateDiscountSummaryInList(arrSummaryForDate, dtDiscountData.Rows(ri).Item("PriceGroupID"), dtDiscountData.Rows(ri).Item("PromotionPriceName"), total)

            ' ReceiptPayPrice is the amount paid for the whole receipt. It is shown for reference
            ' and does not enter any summary.
            total = dtDiscountData.Rows(ri).Item("ReceiptPayPrice")
            sb.Append("<td align=""right"" class=""" & strClass & """>" & total.ToString(FormatObject.CurrencyFormat, ci) & "</td>")

            ' The old values are updated only after the whole row is written, so every comparison
            ' above sees the previous row.
            oldDate = dtDiscountData.Rows(ri).Item("SaleDate")
            oldPromotionGroup = dtDiscountData.Rows(ri).Item("PriceGroupID")
            If isForMemberDiscount Then
                oldMemberID = dtDiscountData.Rows(ri).Item("MemberID")
            Else
                oldMemberID = dtDiscountData.Rows(ri).Item("StaffID")
            End If
        Next

        ' Only the closing tag is written here; the opening table tag comes from whoever calls
        ' this function.
        sb.Append("</table>")

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Writes one row per grouped product line. The row-skipping, per-person summaries and final
    ''' "Summary By Promotion" block work as in the by-transaction writer. The columns differ:
    ''' product code, product name, unit price, quantity, line total and discount, plus an optional
    ''' sale date. Rows must be grouped by person ID, and the output ends with "&lt;/table&gt;" and
    ''' has no opening tag.
    ''' </summary>
    Private Function GenMemberStaffDiscountReportByProduct(ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal shopID As Integer, _
                                                   ByVal isForMemberDiscount As Boolean, ByVal displaySaleDate As Boolean, _
                                                   ByVal dtDiscountData As DataTable, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySqlConnection) As String
        Dim header As String
        Dim breakMember As Boolean
        Dim subSpanCount As Integer
        Dim strClass As String
        Dim ld As DataTable
        Dim calTotalPrice As Decimal
        Dim calPrice As Decimal
        Dim calAmount As Decimal

        ReportUtilModule.Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim ci As New CultureInfo(FormatObject.CultureString)

        'Language
        ld = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(pRoMiSeLanguage.pRoMiSeLanguage.PageID.ReportPage, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, LangPath)

        Dim langSummaryByPromotion As DataTable
        langSummaryByPromotion = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(MEMBERSTAFFDISCOUNTREPORT_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, LangPath)

        Dim currentLang As String = "lang" & LangID

        strClass = "smallText"
        ' subSpanCount counts the cells before the discount column: code, name, promotion,
        ' optional date, product code, product name, price, amount and total. That is 9 with the
        ' date and 8 without it.
        If displaySaleDate Then
            subSpanCount = 9
        Else
            subSpanCount = 8
        End If

        Dim sb As New StringBuilder
        ' oldDate starts at Date's default value. It changes only inside the displaySaleDate
        ' branch, and a person break resets it.
        Dim oldDate As Date
        Dim oldPromotionGroup As Integer = -1
        Dim oldMemberID As Integer = -1
        Dim arrSummaryForMemberPromotion As New List(Of DiscountSummary_Data)
        Dim arrSummaryForDate As New List(Of DiscountSummary_Data)

        ' As in the by-transaction writer, the extra pass at Rows.Count flushes the last person
        ' and writes the report-wide totals.
        For ri As Integer = 0 To dtDiscountData.Rows.Count
            If ri = 0 Then
                breakMember = False
            Else
                If ri = dtDiscountData.Rows.Count Then
                    breakMember = True
                Else
                    If isForMemberDiscount Then
                        ' A change of MemberID or StaffID closes the previous person's block, so
                        ' rows must be grouped by person.
                        If oldMemberID <> dtDiscountData.Rows(ri).Item("MemberID") Then
                            breakMember = True
                        Else
                            breakMember = False
                        End If
                    Else
                        If oldMemberID <> dtDiscountData.Rows(ri).Item("StaffID") Then
                            breakMember = True
                        Else
                            breakMember = False
                        End If
                    End If
                End If
            End If

            ' Summary rows here have no trailing empty cell, because product rows end with the
            ' discount column.
            If breakMember Then
                For Each dis As DiscountSummary_Data In arrSummaryForDate

                    sb.Append("<tr bgColor=""#ebebeb"">")
                    sb.Append("<td align=""right""  colspan=""" & subSpanCount & """ class=""" & strClass & """>" & RetreiveLanguageText(ld, 97, currentLang, "Summary") & " " & _
                                dis.PromotionName & "</td>")
                    sb.Append("<td align=""right"" class=""" & strClass & """>" & dis.TotalDiscountPrice.ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    sb.Append("</tr>")

                    DiscountSummary_Data.AddUpdateDiscountSummaryInList(arrSummaryForMemberPromotion, dis.PriceGroupID, dis.PromotionName, dis.TotalDiscountPrice)
                Next

                ' After a break, every header cell is printed again for the next person's first
                ' row.
                oldMemberID = -1
                oldPromotionGroup = -1
                oldDate = Date.MinValue
                arrSummaryForDate = New List(Of DiscountSummary_Data)
            End If

            ' With no rows at all, only "</table>" is returned, since the summary list stays
            ' empty.
            If ri = dtDiscountData.Rows.Count Then
                If arrSummaryForMemberPromotion.Count > 0 Then
                    sb.Append("<tr bgColor=""" & AdminBGColor & """>")
                    sb.Append("<td align=""right""  colspan=""" & subSpanCount & """ class=""tdHeader"" >" & RetreiveLanguageText(langSummaryByPromotion, 6, currentLang, "Summary By Promotion") & " </td>")
                    sb.Append("<td align=""left"" class=""" & strClass & """></td>")
                    sb.Append("</tr>")
                End If

                For Each dis As DiscountSummary_Data In arrSummaryForMemberPromotion
                    sb.Append("<tr bgColor=""#ebebeb"">")
                    sb.Append("<td align=""right""  colspan=""" & subSpanCount & """ class=""" & strClass & """>" & dis.PromotionName & "</td>")
                    sb.Append("<td align=""right"" class=""" & strClass & """>" & dis.TotalDiscountPrice.ToString(FormatObject.CurrencyFormat, ci) & "</td>")
                    sb.Append("</tr>")
                Next

                Exit For
            End If

            sb.Append("<tr bgColor=""white"">")
            strClass = "smallText"

            If isForMemberDiscount Then
                ' The person's code and name appear only on their first product row.
                If oldMemberID <> dtDiscountData.Rows(ri).Item("MemberID") Then
                    header = dtDiscountData.Rows(ri).Item("MemberCode")
                Else
                    header = ""
                End If
            Else
                If oldMemberID <> dtDiscountData.Rows(ri).Item("StaffID") Then
                    header = dtDiscountData.Rows(ri).Item("StaffCode")
                Else
                    header = ""
                End If
            End If
            sb.Append("<td align=""left"" class=""" & strClass & """>" & Trim(header) & "</td>")

            If isForMemberDiscount Then
                If oldMemberID <> dtDiscountData.Rows(ri).Item("MemberID") Then
                    header = dtDiscountData.Rows(ri).Item("FirstName") & " " & dtDiscountData.Rows(ri).Item("LastName")
                Else
                    header = ""
                End If
            Else
                If oldMemberID <> dtDiscountData.Rows(ri).Item("StaffID") Then
                    header = dtDiscountData.Rows(ri).Item("FirstName") & " " & dtDiscountData.Rows(ri).Item("LastName")
                Else
                    header = ""
                End If
            End If
            sb.Append("<td align=""left"" class=""" & strClass & """>" & Trim(header) & "</td>")

            If IsDBNull(dtDiscountData.Rows(ri).Item("PromotionPriceName")) Then dtDiscountData.Rows(ri).Item("PromotionPriceName") = ""
            If oldPromotionGroup <> dtDiscountData.Rows(ri).Item("PriceGroupID") Then
                header = dtDiscountData.Rows(ri).Item("PromotionPriceName")
            Else
                header = ""
            End If
            sb.Append("<td align=""left"" class=""" & strClass & """>" & Trim(header) & "</td>")

            ' The date cell exists only when displaySaleDate is set. This matches the extra
            ' SaleDate column the caller adds to the query in that case.
            If displaySaleDate Then
                If oldDate <> dtDiscountData.Rows(ri).Item("SaleDate") Then
                    ' oldDate is updated here, not at the end of the row, so the next row is
                    ' compared against this row's date.
                    oldDate = dtDiscountData.Rows(ri).Item("SaleDate")
                    header = oldDate.ToString(FormatObject.DateFormat, ci)
                Else
                    header = ""
                End If
                sb.Append("<td align=""left"" class=""" & strClass & """>" & header & "</td>")
            End If

            ' A DBNull product code is written back as "" before it is shown. For ProductID 0, the
            ' query already supplies "-".
            If IsDBNull(dtDiscountData.Rows(ri).Item("ProductCode")) Then dtDiscountData.Rows(ri).Item("ProductCode") = ""
            sb.Append("<td align=""left"" class=""" & strClass & """>" & dtDiscountData.Rows(ri).Item("ProductCode") & "</td>")

            header = dtDiscountData.Rows(ri).Item("ProductName")
            ' A negative ProductSetType adds "*" to the name. Otherwise a CANCEL order status adds
            ' "**". A line can carry only one of these marks.
            If dtDiscountData.Rows(ri).Item("ProductSetType") < 0 Then
                header &= "*"
            ElseIf dtDiscountData.Rows(ri).Item("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                header &= "**"
            End If
            sb.Append("<td align=""left"" class=""" & strClass & """>" & header & "</td>")

            ' Negative set types and canceled lines are priced with Price; all other lines use
            ' RetailPrice.
            If dtDiscountData.Rows(ri).Item("ProductSetType") < 0 Then
                calPrice = dtDiscountData.Rows(ri).Item("Price")
            Else
                If dtDiscountData.Rows(ri).Item("OrderStatusID") = POSDBSQLFront.OrderDetailStatus.CANCEL Then
                    calPrice = dtDiscountData.Rows(ri).Item("Price")
                Else
                    calPrice = dtDiscountData.Rows(ri).Item("RetailPrice")
                End If
            End If
            sb.Append("<td align=""right"" class=""" & strClass & """>" & calPrice.ToString(FormatObject.CurrencyFormat, ci) & "</td>")

            ' Amount is the summed quantity from the query, written with the quantity format.
            calAmount = CDec(dtDiscountData.Rows(ri).Item("Amount"))
            sb.Append("<td align=""right"" class=""" & strClass & """>" & calAmount.ToString(FormatObject.QtyFormat, ci) & "</td>")

            ' The line total is quantity times the chosen unit price. For example, Amount 3 and
            ' calPrice 25 give 75.
            calTotalPrice = CDec(dtDiscountData.Rows(ri).Item("Amount") * calPrice)
            sb.Append("<td align=""right"" class=""" & strClass & """>" & calTotalPrice.ToString(FormatObject.CurrencyFormat, ci) & "</td>")


            ' calPrice is reused to hold the summed discount, which is both shown and added to the
            ' current person's per-promotion total.
            calPrice = dtDiscountData.Rows(ri).Item("DiscountPrice")
            sb.Append("<td align=""right"" class=""" & strClass & """>" & calPrice.ToString(FormatObject.CurrencyFormat, ci) & "</td>")
            DiscountSummary_Data.AddUpdateDiscountSummaryInList(arrSummaryForDate, dtDiscountData.Rows(ri).Item("PriceGroupID"), dtDiscountData.Rows(ri).Item("PromotionPriceName"), calPrice)

            oldPromotionGroup = dtDiscountData.Rows(ri).Item("PriceGroupID")
            If isForMemberDiscount Then
                oldMemberID = dtDiscountData.Rows(ri).Item("MemberID")
            Else
                oldMemberID = dtDiscountData.Rows(ri).Item("StaffID")
            End If
        Next

        ' The function returns just the rows and this closing tag.
        sb.Append("</table>")

        Return sb.ToString

    End Function



    ''' <summary>
    ''' Lists every sale receipt from members whose discount was used more than useIn1DayMoreThan
    ''' times in one shop on one day. A temporary table holds the qualifying (ShopID, SaleDate,
    ''' MemberID) triples, and a join to it brings back each of their receipts. The temporary table
    ''' is dropped after the fetch and again if any step fails. StartDate and EndDate are pasted
    ''' into the SQL unchanged, as a half-open range.
    ''' </summary>
    Friend Function CreateMemberUseIn1DayReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                             ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, _
                                             ByVal viewMemberGroupID As Integer, ByVal memberCode As String, ByVal memberFirstName As String, ByVal memberLastName As String, _
                                             ByVal useIn1DayMoreThan As Integer, ByVal StartDate As String, ByVal EndDate As String, _
                                             ByVal shopID As Integer, ByVal LangPath As String, ByVal StaffRoleID As Integer) As String
        Dim criteria As String = ""
        Dim sql As String
        Dim strRunningID As String

        Dim criteria2 As String
        Dim dtMemberUseData As DataTable
        ' The table name gets a suffix built from the current time down to milliseconds, giving
        ' each run its own table.
        strRunningID = Format(Now, "ddMMyyyy_HHmmssfff")

        ' Shop access is resolved as in CreateMemberStaffDiscountReport. A nonzero shopID picks
        ' one shop, and zero expands to the shops StaffRoleID can reach, or "-1" when there are
        ' none.
        If shopID <> 0 Then
            criteria = criteria & " AND ot.ShopID = " & shopID & " "
        Else
            Dim objCategory As New BackOfficeClass.Configuration.CCategory

            Dim dt As DataTable
            dt = objCategory.GetProductLevelAccess(-999, StaffRoleID, objCnn)

            Dim sShopList As String
            sShopList = ""
            For i As Integer = 0 To dt.Rows.Count - 1
                sShopList &= dt.Rows(i).Item("ProductLevelID") & ", "
            Next 'i
            If sShopList = "" Then
                sShopList = "-1"
            Else
                sShopList = Mid(sShopList, 1, Len(sShopList) - 2)
            End If
            criteria &= " AND ot.ShopID IN (" & sShopList & ") "
        End If

        ' Only transactions carrying a member discount are counted. The group, code and name
        ' filters match as in the discount report, using prefix LIKE.
        criteria = criteria & " AND ot.MemberDiscountID <> 0 "
        If viewMemberGroupID <> 0 Then criteria = criteria & " AND m.MemberGroupID = " & viewMemberGroupID
        If memberCode <> "" Then
            criteria = criteria & " AND m.MemberCode Like '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(memberCode) & "%' "
        End If
        If memberFirstName <> "" Then
            criteria = criteria & " AND m.MemberFirstName Like '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(memberFirstName) & "%' "
        End If
        If memberLastName <> "" Then
            criteria = criteria & " AND m.MemberLastName Like '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(memberLastName) & "%' "
        End If

        ' criteria2 is used in both the count query and the detail query. criteria is used only in
        ' the count query.
        criteria2 = " AND ot.TransactionStatusID = " & POSDBSQLFront.TransactionStatus.SALE & " "

        Dim stepString As String = ""
        Try
            ' The first stage name covers dropping, creating and filling the temporary table.
            stepString = "Create Temp Table For MemberUseIn1Day"

            'Drop session ID table
            sql = "Drop Table If Exists MemberUseIn1Day" & strRunningID & ";"
            ' Dropping first means a leftover table with the same name cannot add old rows to this
            ' run.
            dbUtil.sqlExecute(sql, objCnn)
            ' The index covers exactly the three columns the detail query joins on.
            sql = "Create Table If Not Exists MemberUseIn1Day" & strRunningID & " (ShopID int NOT NULL, SaleDate date NULL, MemberID int NOT NULL, NoOfUse int NOT NULL, " & _
                   " INDEX MemberUseIndex(ShopID, SaleDate, MemberID)); "
            dbUtil.sqlExecute(sql, objCnn)

            ' Sale receipts with a nonzero ReceiptID are counted per shop, day and member, and
            ' only groups above the threshold are kept. For example, with useIn1DayMoreThan = 2, a
            ' member needs at least three receipts in one shop on one day.
            sql = "INSERT INTO MemberUseIn1Day" & strRunningID & "(ShopID, SaleDate, MemberID, NoOfUse) " & _
                  "Select ot.ShopID, ot.SaleDate, m.MemberID, Count(*) From OrderTransaction ot, Members m " & _
                  "Where ot.MemberDiscountID = m.MemberID AND ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND  ot.ReceiptID <> 0 " & _
                  criteria2 & criteria & _
                  " Group By ot.ShopID, ot.SaleDate, m.MemberID Having Count(*) > " & useIn1DayMoreThan
            dbUtil.sqlExecute(sql, objCnn)

            stepString = "Get Data From DB"
            ' The detail query's WHERE has no criteria. The shop and member filters reach it only
            ' through the inner join to the temporary table, which was filled using criteria. The
            ' ORDER BY puts each member's receipts together by date, which the writer's break
            ' logic depends on.
            sql = "Select pl.ProductLevelCode, pl.ProductLevelName, ot.SaleDate, dt.DocumentTypeHeader, ot.ReceiptYear, " & _
                  " ot.ReceiptMonth, ot.ReceiptID, mg.MemberGroupCode as MemberGroupCode, mg.MemberGroupName as MemberGroupName, " & _
                  " m.MemberID, m.MemberCode, m.MemberFirstName, m.MemberLastName, ot.OpenTime, ot.PaidTime, ot.SaleMode, s.SaleModeName, s.PrefixQueue, " & _
                  " ot.TransactionID, ot.ComputerID, ot.ReceiptPayPrice, ot.ReceiptDiscount, ot.ShopID, m.MemberID, t.TableNumber, t.TableName, " & _
                  " ps.StaffCode as PaidStaffCode, ps.StaffFirstName as PaidStaffFirstName, ps.StaffLastName as PaidStaffLastName " & _
                  "From OrderTransaction ot " & _
                  "INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                  " INNER JOIN Members m ON ot.MemberDiscountID = m.MemberID " & _
                  " INNER JOIN MemberGroup mg ON mg.MemberGroupID = m.MemberGroupID " & _
                  " INNER JOIN MemberUseIn1Day" & strRunningID & " mu ON ot.SaleDate = mu.SaleDate AND ot.ShopID = mu.ShopID AND ot.MemberDiscountID = mu.MemberID " & _
                  " INNER JOIN SaleMode s ON ot.SaleMode = s.SaleModeID " & _
                  " LEFT OUTER JOIN DocumentType dt ON dt.DocumentTypeID = ot.DocType AND dt.ComputerID = ot.CloseComputerID AND dt.ShopID = 0 AND dt.LangID = 1 " & _
                  " LEFT OUTER JOIN TableNo t ON ot.TableID = t.TableID AND ot.TableID <> 0 " & _
                  " LEFT OUTER JOIN Staffs ps ON ot.PaidStaffID = ps.StaffID " & _
                  "Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ReceiptID <> 0 " & criteria2 & _
                  "Order By ProductLevelCode, ProductLevelName, MemberGroupCode, MemberCode, MemberFirstName, MemberLastName, " & _
                  "SaleDate, PaidTime "

            ' The detail rows are fully loaded into a DataTable before the temporary table is
            ' dropped.
            dtMemberUseData = dbUtil.List(sql, objCnn)

            'Drop session ID table
            sql = "Drop Table If Exists MemberUseIn1Day" & strRunningID & ";"
            dbUtil.sqlExecute(sql, objCnn)

            ' The fetched rows are written as HTML rows by GenMemberUseIn1DayReport.
            Return GenMemberUseIn1DayReport(GrayBGColor, AdminBGColor, shopID, dtMemberUseData, LangID, LangPath, objCnn)
        Catch ex As Exception
            ' The failure is logged with its stage and the temporary table is dropped before the
            ' exception is rethrown. A failed run therefore does not leave the table behind.
            sql = "Member Use In 1 Day Report Error At Step : " & stepString & " : " & ex.ToString
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, sql)
            dbUtil.sqlExecute("Drop Table If Exists MemberUseIn1Day" & strRunningID & ";", objCnn)
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Writes one row per receipt, and a subtotal row each time the member or sale date changes.
    ''' The subtotal holds the receipt count and the summed receipt price, discount and paid amount.
    ''' There is no grand total. The output ends with "&lt;/table&gt;" and opens no table, so the
    ''' caller supplies the opening tag and header.
    ''' </summary>
    Private Function GenMemberUseIn1DayReport(ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal shopID As Integer, _
                                                   ByVal dtMemberUseData As DataTable, ByVal LangID As Integer, ByVal LangPath As String, ByVal objCnn As MySqlConnection) As String

        Dim header As String
        Dim breakMemberDay As Boolean
        Dim NoOfTimeUse As Integer
        Dim str As String
        Dim receiptNo As String
        Dim dateTimeValue As DateTime
        Dim subSpanCount As Integer
        Dim receiptPrice As Decimal
        Dim memberDiscount As Decimal
        Dim receiptPayPrice As Decimal
        Dim subTotalPrice As Decimal
        Dim subTotalDiscount As Decimal
        Dim subTotalPayPrice As Decimal
        Dim strClass As String
        Dim ls As DataTable

        ReportUtilModule.Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim ci As New CultureInfo(FormatObject.CultureString)

        'Language
        ls = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(MEMBERSTAFFDISCOUNTREPORT_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, LangPath)
        Dim currentLang As String = "lang" & LangID

        ' Detail rows have twelve cells. The subtotal label spans the first six, so the count
        ' lands in the seventh, under the paid time. The three sums then line up under price,
        ' discount and paid amount, followed by two empty cells.
        subSpanCount = 6
        strClass = "smallText"

        Dim sb As New StringBuilder
        ' The counter and three subtotals build up over one member-day and are cleared after each
        ' subtotal row.
        Dim oldDate As Date = Date.MinValue
        Dim oldMemberID As Integer = -1
        NoOfTimeUse = 0
        subTotalPrice = 0
        subTotalDiscount = 0
        subTotalPayPrice = 0

        ' The loop again runs one step past the last row, so the extra pass writes the last
        ' member-day's subtotal.
        For ri As Integer = 0 To dtMemberUseData.Rows.Count
            If ri = 0 Then
                breakMemberDay = False
            Else
                If ri = dtMemberUseData.Rows.Count Then
                    breakMemberDay = True
                Else
                    ' A subtotal is written when the member changes or the sale date changes. Rows
                    ' must therefore be grouped by member and then date, as the detail query
                    ' orders them.
                    If oldMemberID <> dtMemberUseData.Rows(ri).Item("MemberID") Then
                        breakMemberDay = True
                    ElseIf oldDate <> dtMemberUseData.Rows(ri).Item("SaleDate") Then
                        breakMemberDay = True
                    Else
                        breakMemberDay = False
                    End If
                End If
            End If

            ' The subtotal row is written before the next receipt, so it closes the block that
            ' just ended.
            If breakMemberDay Then
                sb.Append("<tr bgColor=""#ebebeb"">")
                str = RetreiveLanguageText(ls, 15, currentLang, "Summary :")
                sb.Append("<td align=""right""  colspan=""" & subSpanCount & """ class=""" & strClass & """>" & str & "</td>")

                ' NoOfTimeUse is the number of receipts written since the last break.
                str = NoOfTimeUse.ToString(FormatObject.QtyFormat, ci)
                sb.Append("<td align=""center"" class=""" & strClass & """>" & str & "</td>")

                str = subTotalPrice.ToString(FormatObject.CurrencyFormat, ci)
                sb.Append("<td align=""right"" class=""" & strClass & """>" & str & "</td>")

                str = subTotalDiscount.ToString(FormatObject.CurrencyFormat, ci)
                sb.Append("<td align=""right"" class=""" & strClass & """>" & str & "</td>")

                str = subTotalPayPrice.ToString(FormatObject.CurrencyFormat, ci)
                sb.Append("<td align=""right"" class=""" & strClass & """>" & str & "</td>")

                str = ""
                sb.Append("<td align=""left"" class=""" & strClass & """>" & str & "</td>")

                sb.Append("<td align=""left"" class=""" & strClass & """>" & str & "</td>")

                sb.Append("</tr>")

                ' The counters restart for the next member-day.
                NoOfTimeUse = 0
                subTotalPrice = 0
                subTotalDiscount = 0
                subTotalPayPrice = 0

                ' Only oldDate is reset. On a new day for the same member, the code and name stay
                ' blank, but the date is printed again.
                oldDate = Date.MinValue
            End If

            ' The extra pass ends here, after the final subtotal.
            If ri = dtMemberUseData.Rows.Count Then Exit For

            sb.Append("<tr bgColor=""white"">")
            strClass = "smallText"

            ' The member code and name are printed only when MemberID differs from the previous
            ' row.
            If oldMemberID <> dtMemberUseData.Rows(ri).Item("MemberID") Then
                header = dtMemberUseData.Rows(ri).Item("MemberCode")
            Else
                header = ""
            End If
            sb.Append("<td align=""left"" class=""" & strClass & """>" & Trim(header) & "</td>")

            If oldMemberID <> dtMemberUseData.Rows(ri).Item("MemberID") Then
                header = dtMemberUseData.Rows(ri).Item("MemberFirstName") & " " & dtMemberUseData.Rows(ri).Item("MemberLastName")
            Else
                header = ""
            End If
            sb.Append("<td align=""left"" class=""" & strClass & """>" & Trim(header) & "</td>")


            ' The date is printed on the first receipt after a date change or a break, because a
            ' break resets oldDate.
            If oldDate <> dtMemberUseData.Rows(ri).Item("SaleDate") Then
                header = Format(dtMemberUseData.Rows(ri).Item("SaleDate"), FormatObject.FullDateFormat)
            Else
                header = ""
            End If
            sb.Append("<td align=""left"" class=""" & strClass & """>" & header & "</td>")


            ' The DocumentType join is left outer, so a DBNull header is replaced with "" before
            ' the receipt header is built.
            If IsDBNull(dtMemberUseData.Rows(ri).Item("DocumentTypeHeader")) Then dtMemberUseData.Rows(ri).Item("DocumentTypeHeader") = ""
            receiptNo = pRoMiSeUtil.pRoMiSeUtil.GetReceiptHeader(dtMemberUseData.Rows(ri).Item("DocumentTypeHeader"), dtMemberUseData.Rows(ri).Item("ReceiptYear"), dtMemberUseData.Rows(ri).Item("ReceiptMonth"), dtMemberUseData.Rows(ri).Item("ReceiptID"))
            ' The link opens BillDetails.aspx for this transaction, using its ComputerID, ShopID
            ' and TransactionID.
            str = "<a class=""smallText"" href=""JavaScript: newWindow = window.open('BillDetails.aspx?ComputerID=" & dtMemberUseData.Rows(ri).Item("ComputerID").ToString & "&ShopID=" & dtMemberUseData.Rows(ri).Item("ShopID") & "&TransactionID=" & dtMemberUseData.Rows(ri).Item("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & receiptNo & "</a>"
            sb.Append("<td align=""left"" class=""" & strClass & """>" & str & "</td>")


            ' Sale mode 1 shows the table name, which is "" when the optional TableNo join found
            ' nothing. Any other sale mode shows its SaleModeName.
            Select Case dtMemberUseData.Rows(ri).Item("SaleMode")
                Case 1
                    If IsDBNull(dtMemberUseData.Rows(ri).Item("TableName")) Then dtMemberUseData.Rows(ri).Item("TableName") = ""
                    str = dtMemberUseData.Rows(ri).Item("TableName")
                Case Else
                    If IsDBNull(dtMemberUseData.Rows(ri).Item("SaleModeName")) Then dtMemberUseData.Rows(ri).Item("SaleModeName") = ""
                    str = dtMemberUseData.Rows(ri).Item("SaleModeName")
            End Select
            sb.Append("<td align=""center"" class=""" & strClass & """>" & str & "</td>")


            ' Missing open or paid times give empty cells rather than a formatting error.
            If Not IsDBNull(dtMemberUseData.Rows(ri).Item("OpenTime")) Then
                dateTimeValue = dtMemberUseData.Rows(ri).Item("OpenTime")
                str = dateTimeValue.ToString(FormatObject.TimeFormat, ci)
            Else
                str = ""
            End If
            sb.Append("<td align=""center"" class=""" & strClass & """>" & str & "</td>")


            If Not IsDBNull(dtMemberUseData.Rows(ri).Item("PaidTime")) Then
                dateTimeValue = dtMemberUseData.Rows(ri).Item("PaidTime")
                str = dateTimeValue.ToString(FormatObject.TimeFormat, ci)
            Else
                str = ""
            End If
            sb.Append("<td align=""center"" class=""" & strClass & """>" & str & "</td>")


            ' The receipt price is rebuilt as paid amount plus discount. For example, 90 paid and
            ' 10 discount show 100.
            receiptPrice = CDec(dtMemberUseData.Rows(ri).Item("ReceiptPayPrice") + dtMemberUseData.Rows(ri).Item("ReceiptDiscount"))
            sb.Append("<td align=""right"" class=""" & strClass & """>" & receiptPrice.ToString(FormatObject.CurrencyFormat, ci) & "</td>")

            ' This column shows the receipt-level discount, ReceiptDiscount.
            memberDiscount = CDec(dtMemberUseData.Rows(ri).Item("ReceiptDiscount"))
            sb.Append("<td align=""right"" class=""" & strClass & """>" & memberDiscount.ToString(FormatObject.CurrencyFormat, ci) & "</td>")

            receiptPayPrice = CDec(dtMemberUseData.Rows(ri).Item("ReceiptPayPrice"))
            sb.Append("<td align=""right"" class=""" & strClass & """>" & receiptPayPrice.ToString(FormatObject.CurrencyFormat, ci) & "</td>")

            ' An empty cell comes before the paying staff code.
            str = ""
            sb.Append("<td align=""left"" class=""" & strClass & """>" & str & "</td>")

            ' Staffs is left-joined on PaidStaffID, so a missing staff record shows as an empty
            ' code.
            If IsDBNull(dtMemberUseData.Rows(ri).Item("PaidStaffCode")) Then dtMemberUseData.Rows(ri).Item("PaidStaffCode") = ""
            str = dtMemberUseData.Rows(ri).Item("PaidStaffCode")
            sb.Append("<td align=""left"" class=""" & strClass & """>" & str & "</td>")

            ' Each written receipt counts as one use in the current member-day.
            NoOfTimeUse = NoOfTimeUse + 1

            ' The subtotals add the same three amounts shown in this row's cells. The three summed
            ' columns therefore match the subtotal row.
            subTotalPrice = subTotalPrice + (dtMemberUseData.Rows(ri).Item("ReceiptPayPrice") + dtMemberUseData.Rows(ri).Item("ReceiptDiscount"))
            subTotalDiscount = subTotalDiscount + dtMemberUseData.Rows(ri).Item("ReceiptDiscount")
            subTotalPayPrice = subTotalPayPrice + dtMemberUseData.Rows(ri).Item("ReceiptPayPrice")

            ' The date and member ID are saved last, so the next row's break and header checks
            ' compare against this row.
            oldDate = dtMemberUseData.Rows(ri).Item("SaleDate")
            oldMemberID = dtMemberUseData.Rows(ri).Item("MemberID")
        Next 'ri

        ' Only the closing tag is added; the caller supplies the opening table tag and header row.
        sb.Append("</table>")

        Return sb.ToString

    End Function

End Module
