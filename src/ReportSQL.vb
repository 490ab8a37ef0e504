Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeLanguage
Imports pRoMiSeProgramProperty
Imports POSDBSQLFront
Imports PreGenDataSQL
Imports BackOfficeClass.BackOfficeUtil
Imports ReportModule
Imports POSBackOfficeReportFromFront

''' <summary>
''' Builds report queries for a MySQL point-of-sale back office by gluing filter fragments into SQL
''' text, then runs them through CDBUtil.List for result tables or CDBUtil.sqlExecute for statements
''' that build work tables, all on the caller's open MySqlConnection. Every method is Shared and
''' keeps no state between calls; shop, product, payment and group filters arrive as comma-separated
''' ID strings placed inside IN (...), and start and end dates arrive as ready SQL expressions
''' pasted in unchanged. Many reports return one main DataTable and pass side tables such as shops,
''' hour groups, column layouts or member details back through ByRef parameters for the caller to
''' combine. Some reports stage rows in work tables whose names carry a report ID or a
''' time-and-connection suffix, dropping any same-named table before creating it and reading the
''' final result from joins on those tables.
''' </summary>
Friend Class ReportSQL
    ''' <summary>
    ''' Returns summed hourly sales per shop, sale date and hour group. Each Summary_HourlyReport
    ''' row joins to every HourlyReport_GroupDetail row with the same Hourly value, so an hour
    ''' listed in two groups adds its totals to both groups. Shop rows come from ProductLevel
    ''' through sr.ShopID, and only DAILY_TRANSACTION summary rows are read. The shop list and the
    ''' hour-group list for laying out the report come back through dtShopData and dtHourGroup,
    ''' filled by HourGroup_SetShopAndHourGroupDataTable with the same filters.
    ''' </summary>
    Public Shared Function HourGroup_SummarySaleByShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfShopID As String, ByVal startDate As String, ByVal endDate As String, ByVal hourGroupID As Integer, ByRef dtShopData As DataTable, ByRef dtHourGroup As DataTable) As DataTable
        Dim strCon As String = ""
        ' Zero or a negative hourGroupID means every hour group; a positive one limits both the
        ' sales rows and the returned hour-group table to that single group.
        If hourGroupID > 0 Then
            strCon &= " AND h.GroupID = " & hourGroupID & " "
        End If
        ' An empty groupOfShopID leaves the shop unfiltered; otherwise the text is pasted inside
        ' IN (...), so it must be a list of numeric IDs such as "3, 7". The fragment uses the
        ' alias sr, so any query it is appended to must name the summary table sr.
        If groupOfShopID <> "" Then
            strCon &= " AND sr.ShopID IN (" & groupOfShopID & ") "
        End If
        ' The range is half-open: SaleDate must be on or after startDate and strictly before
        ' endDate, so passing the first day and the day after the last day covers the whole period
        ' exactly once. Both values are inserted as written and must already be valid SQL date
        ' expressions, quotes included.
        strCon = strCon & " AND sr.SaleDate >= " & startDate & " AND sr.SaleDate < " & endDate

        ' Grouping by the ProductLevel fields, the sale date with its day, month and year parts,
        ' and the hour-group fields gives one row per shop, day and hour group. Ordering by date,
        ' shop and then hs.Ordering lets the caller walk rows in the layout order of the groups
        ' without sorting again.
        Dim strSQL As String = "Select hs.GroupID, hs.GroupName, hs.Ordering, pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, sr.SaleDate, " & _
                " Day(sr.SaleDate) as SaleDay, Month(sr.SaleDate) as SaleMonth, Year(sr.SaleDate) as SaleYear, " & _
                "Sum(sr.TotalBill) as TotalBill, Sum(sr.TotalCustomer) as TotalCustomer, Sum(sr.ReceiptTotalAmount) as ReceiptTotalAmount, Sum(sr.TotalRetailPrice) as TotalRetailPrice, Sum(sr.TotalDiscount) as TotalDiscount, " & _
                "Sum(sr.SalePrice) as SalePrice, Sum(sr.Servicecharge) as ServiceCharge, " & _
                "Sum(sr.ServiceChargeVAT) as ServicechargeVAT, Sum(sr.TransactionExcludeVAT) as TransactionExcludeVAT, Sum(sr.OtherIncome) as OtherIncome, " & _
                "Sum(sr.OtherIncomeVAT) as OtherIncomeVAT, Sum(sr.ReceiptPayPrice) as ReceiptPayPrice " & _
                "From HourlyReport_GroupSetting hs, HourlyReport_GroupDetail h, Summary_HourlyReport sr, ProductLevel pl " & _
                "Where h.GroupID = hs.GroupID AND h.Hourly = sr.Hourly AND sr.ShopID = pl.ProductLevelID AND sr.DocType = " & ProcessSaleController.DocumentType.DAILY_TRANSACTION & " " & _
                " " & strCon & " " & _
                "Group By pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, sr.SaleDate, Day(sr.SaleDate), Month(sr.SaleDate), Year(sr.SaleDate),  hs.GroupID, hs.GroupName, hs.Ordering " & _
                "Order By SaleDate, ProductLevelCode, ProductLevelName, hs.Ordering, hs.GroupName  "
        ' Result rows follow the Order By above; nothing in this method changes them afterwards.
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn)

        dtShopData = New DataTable
        dtHourGroup = New DataTable
        ' The helper replaces both ByRef tables with fresh query results, so whatever the caller
        ' passed in is discarded and the side tables always match this call's shop and hour-group
        ' filters.
        HourGroup_SetShopAndHourGroupDataTable(dbUtil, objCnn, groupOfShopID, hourGroupID, dtShopData, dtHourGroup)

        Return dt
    End Function
    ''' <summary>
    ''' Hourly sales per product instead of per shop: the returned table holds one row per shop,
    ''' date, hour group and product line (product, VAT type, set type and order status),
    ''' dtProductData holds the distinct products sold so the caller can build product rows, and
    ''' dtShopData and dtHourGroup hold the layout lists. The filter text strCon is built once and
    ''' reused in both product queries.
    ''' </summary>
    Public Shared Function HourGroup_SummarySaleByProductByShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfShopID As String, ByVal startDate As String, ByVal endDate As String, ByVal hourGroupID As Integer, ByRef dtShopData As DataTable, ByRef dtHourGroup As DataTable, ByRef dtProductData As DataTable) As DataTable
        Dim strCon As String = ""
        If hourGroupID > 0 Then
            strCon &= " AND h.GroupID = " & hourGroupID & " "
        End If
        If groupOfShopID <> "" Then
            strCon &= " AND sr.ShopID IN (" & groupOfShopID & ") "
        End If
        strCon = strCon & " AND sr.SaleDate >= " & startDate & " AND sr.SaleDate < " & endDate

        ' Product group, department and product codes and names come from the summary table itself
        ' rather than from the product master, so the report shows them as stored in
        ' Summary_SaleHourlyProduct. Rows differing only in OrderStatusID or ProductSetType stay
        ' separate, which keeps different line kinds of one product apart.
        Dim strSQL As String = "Select hs.GroupID, hs.GroupName, hs.Ordering, pl.ProductLevelCode, pl.ProductLevelName, sr.ShopID, sr.SaleDate, " & _
                " Day(sr.SaleDate) as SaleDay, Month(sr.SaleDate) as SaleMonth, Year(sr.SaleDate) as SaleYear,  " & _
                "sr.ProductGroupCode, sr.ProductGroupName, sr.ProductDeptCode, sr.ProductDeptName, sr.ProductCode, sr.ProductName, " & _
                " sr.OtherFoodName, sr.VATType,  sr.GroupOrdering, sr.DeptOrdering, sr.ProductSetType, sr.OrderStatusID, " & _
                " Sum(sr.Amount) as Amount, Sum(sr.TotalPrice) as TotalPrice, Sum(sr.TotalRetailPrice) as TotalRetailPrice, Sum(sr.SalePrice) as SalePrice " & _
                "From HourlyReport_GroupSetting hs, HourlyReport_GroupDetail h, Summary_SaleHourlyProduct sr, ProductLevel pl " & _
                "Where h.GroupID = hs.GroupID AND h.Hourly = sr.Hourly AND sr.ShopID = pl.ProductLevelID AND sr.DocType = " & ProcessSaleController.DocumentType.DAILY_TRANSACTION & " " & _
                " " & strCon & " " & _
                "Group by pl.ProductLevelCode, pl.ProductLevelName, sr.ShopID, sr.SaleDate, hs.GroupID, hs.GroupName, hs.Ordering, " & _
                " sr.ProductGroupCode, sr.ProductGroupName, sr.ProductDeptCode, sr.ProductDeptName, sr.ProductCode, " & _
                " sr.ProductName, sr.OtherFoodName, sr.VATType, sr.ProductSetType, sr.OrderStatusID " & _
                "Order By SaleDate, ProductLevelCode, ProductLevelName, hs.Ordering, hs.GroupName, sr.GroupOrdering, sr.DeptOrdering, " & _
                " sr.ProductGroupCode, sr.ProductDeptCode, sr.ProductCode, sr.ProductSetType, sr.OrderStatusID "
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn)

        ' The distinct product list drops the ProductLevel join but keeps
        ' HourlyReport_GroupSetting and HourlyReport_GroupDetail, because strCon refers to the
        ' aliases h and sr; the shop, hour-group and date filters therefore apply exactly as in
        ' the main query. Ordering by group and department ordering first gives the caller the
        ' display sequence of product rows.
        strSQL = "Select Distinct sr.ProductGroupCode, sr.ProductGroupName, sr.ProductDeptCode, sr.ProductDeptName, sr.ProductCode, sr.ProductName, " & _
                " sr.OtherFoodName, sr.GroupOrdering, sr.DeptOrdering, sr.ProductSetType, sr.OrderStatusID " & _
                "From HourlyReport_GroupSetting hs, HourlyReport_GroupDetail h, Summary_SaleHourlyProduct sr " & _
                "Where h.GroupID = hs.GroupID AND h.Hourly = sr.Hourly AND sr.DocType = " & ProcessSaleController.DocumentType.DAILY_TRANSACTION & "  " & strCon & " " & _
                "Order By sr.GroupOrdering, sr.DeptOrdering, sr.ProductGroupCode, sr.ProductDeptCode, sr.ProductCode, sr.OtherFoodName, sr.ProductSetType, sr.OrderStatusID "
        ' Assigned straight to the ByRef parameter, so the caller receives a new table on every
        ' call.
        dtProductData = dbUtil.List(strSQL, objCnn)

        dtShopData = New DataTable
        dtHourGroup = New DataTable
        HourGroup_SetShopAndHourGroupDataTable(dbUtil, objCnn, groupOfShopID, hourGroupID, dtShopData, dtHourGroup)

        Return dt
    End Function

    ''' <summary>
    ''' Fills the two layout tables used by both hour-group reports. With hourGroupID above zero
    ''' only that group is returned; otherwise every group, ordered by Ordering then GroupID. With a
    ''' shop list the listed ProductLevel rows are returned whatever their IsShop or Deleted flags;
    ''' with an empty list only rows with IsShop = 1 and Deleted = 0 are returned, sorted by code
    ''' and name.
    ''' </summary>
    Private Shared Sub HourGroup_SetShopAndHourGroupDataTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfShopID As String, ByVal hourGroupID As Integer, ByRef dtShopData As DataTable, ByRef dtHourGroup As DataTable)
        Dim strSQL As String = "Select * From HourlyReport_GroupSetting "
        If hourGroupID > 0 Then
            strSQL &= " Where GroupID = " & hourGroupID
        End If
        ' Ordering plus GroupID gives a stable order even when two groups share the same Ordering
        ' value.
        strSQL &= " Order By Ordering, GroupID "
        dtHourGroup = dbUtil.List(strSQL, objCnn)

        strSQL = "Select * From ProductLevel "
        If groupOfShopID <> "" Then
            strSQL &= " Where ProductLevelID IN (" & groupOfShopID & ") "
        Else
            strSQL &= " Where IsShop = 1 AND Deleted = 0 "
        End If
        strSQL &= " Order By ProductLevelCode, ProductLevelName "
        dtShopData = dbUtil.List(strSQL, objCnn)
    End Sub

    ''' <summary>
    ''' Lists pay types flagged IsOtherReceipt, sorted by PayTypeOrdering with TypeID breaking ties,
    ''' for use as selectable payment options.
    ''' </summary>
    Public Shared Function GetOtherReceiptPayment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String = "Select TypeID, DisplayName From PayType Where IsOtherReceipt = 1 Order By PayTypeOrdering, TypeID "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns paid amount and bill count per shop and paying staff, and through
    ''' dtStaffWorkingSession the worked minutes per staff, shop and session date. Staff search text
    ''' is first resolved to a list of StaffIDs, and that same list then filters both the payment
    ''' query and the working-session query, so the two tables cover the same staff. The payment
    ''' type filter applies only to the payment query.
    ''' </summary>
    Public Shared Function TelralixPriceShift_GetReportData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                        ByVal groupOfShopID As String, ByVal groupOfPaymentID As String, _
                                                        ByVal startDate As String, ByVal endDate As String, _
                                                        ByVal searchStaffCode As String, ByVal searchStaffFirstName As String, _
                                                        ByVal searchStaffLastName As String, ByRef dtStaffWorkingSession As DataTable) As DataTable
        Dim dt As DataTable
        Dim i As Integer
        Dim searchStaffList As String
        ' The lookup starts when any of the three fields is non-empty, but each condition inside
        ' is added only when the trimmed value is non-empty, so fields holding only spaces add no
        ' condition and every staff row is matched.
        If searchStaffCode <> "" Or searchStaffFirstName <> "" Or _
            searchStaffLastName <> "" Then
            ' Starting the Where with 1=1 lets each optional condition begin with AND regardless
            ' of which ones are present.
            Dim strStaffSQL As String = "Select * From Staffs Where 1=1 "
            If Trim(searchStaffCode) <> "" Then
                ' Wildcards on both sides make this a substring match, so "12" finds StaffCode
                ' "A1234". The search text passes through ReplaceSuitableStringForSQL before it is
                ' placed between the quotes.
                strStaffSQL &= " AND StaffCode like '%" & ReplaceSuitableStringForSQL(searchStaffCode) & "%' "
            End If
            If Trim(searchStaffFirstName) <> "" Then
                strStaffSQL &= " AND StaffFirstName like '%" & ReplaceSuitableStringForSQL(searchStaffFirstName) & "%' "
            End If
            If Trim(searchStaffLastName) <> "" Then
                strStaffSQL &= " AND StaffLastName like '%" & ReplaceSuitableStringForSQL(searchStaffLastName) & "%' "
            End If
            dt = dbUtil.List(strStaffSQL, objCnn)
            ' When the search matches nobody the list becomes "-1" rather than empty, which keeps
            ' the IN filter in force below; an empty list would mean no staff filter at all and
            ' the report would show every staff member.
            If dt.Rows.Count = 0 Then
                searchStaffList = "-1"
            Else
                searchStaffList = ""
                For i = 0 To dt.Rows.Count - 1
                    searchStaffList = searchStaffList & dt.Rows(i)("StaffID") & ", "
                Next
                ' Each StaffID is followed by ", ", so the last two characters are cut off: IDs 4
                ' and 9 give "4, 9, " and Mid keeps "4, 9".
                searchStaffList = Mid(searchStaffList, 1, Len(searchStaffList) - 2)
            End If
        Else
            searchStaffList = ""
        End If

        Dim strCon2 As String = ""
        ' searchStaffList is empty only when no search field was given, so the staff filter is
        ' skipped exactly then.
        If searchStaffList <> "" Then
            strCon2 &= " AND ot.PaidStaffID IN (" & searchStaffList & ") "
        End If
        If groupOfShopID <> "" Then
            strCon2 &= " AND ot.ShopID IN (" & groupOfShopID & ") "
        End If
        If groupOfPaymentID <> "" Then
            ' The payment filter uses alias pd, the PayDetail table joined in the main query
            ' below.
            strCon2 &= " AND pd.PayTypeID IN (" & groupOfPaymentID & ") "
        End If
        strCon2 &= " AND ot.SaleDate >= " & startDate & " AND ot.SaleDate < " & endDate

        ' The join with PayDetail repeats a receipt once per payment row, so PayAmount sums every
        ' payment line while NoBill counts distinct TransactionID and ComputerID pairs; a receipt
        ' paid with cash and card adds both amounts but counts as one bill. Only rows with a
        ' nonzero ReceiptID and TransactionStatusID 11 are read, and each row is credited to the
        ' staff in PaidStaffID.
        Dim strSQL As String = "Select pl.ProductLevelCode, pl.ProductLevelName, ot.ShopID, s.StaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName, " & _
                " Sum(pd.Amount) as PayAmount, Count(Distinct ot.TransactionID, ot.ComputerID) as NoBill " & _
                "From OrderTransaction ot, PayDetail pd, Staffs s, ProductLevel pl " & _
                "Where ot.TransactionID = pd.TransactionID AND ot.ComputerID = pd.ComputerID AND ot.PaidStaffID = s.StaffID AND " & _
                " ot.ShopID = pl.ProductLevelID AND ot.ReceiptID <> 0 AND ot.TransactionStatusID = 11 " & _
                strCon2 & " " & _
                "Group by pl.ProductLevelCode, pl.ProductLevelName, ot.ShopID, s.StaffID, s.StaffCode, s.StaffFirstName, s.StaffLastName " & _
                "Order By ProductLevelCode, ProductLevelName, StaffCode, StaffFirstName, StaffLastName "
        dt = dbUtil.List(strSQL, objCnn)

        ' TimeStampDiff in minutes is summed per staff, shop and session date: sessions of 09:00
        ' to 12:30 and 13:00 to 17:00 give 210 + 240 = 450 minutes. This query uses the same date
        ' range as the payment query but filters on SessionDate.
        strSQL = "Select StaffID, ProductLevelID, SessionDate, Sum(TimeStampDiff(Minute, StartTime, EndTime)) as TotalWorkingMinute From StaffWorkingSession s " & _
            "Where SessionDate >= " & startDate & " AND SessionDate < " & endDate
        ' The working-session table reuses the resolved staff list, including the "-1" case, so it
        ' never lists staff absent from the payment search.
        If searchStaffList <> "" Then
            strSQL &= " AND StaffID IN (" & searchStaffList & ") "
        End If
        ' ProductLevelID in StaffWorkingSession is matched against the shop ID list, the same IDs
        ' that filter ot.ShopID above.
        If groupOfShopID <> "" Then
            strSQL &= " AND ProductLevelID IN (" & groupOfShopID & ") "
        End If
        strSQL &= " Group By StaffID, ProductLevelID, SessionDate " & _
            " Order By StaffID, ProductLevelID, SessionDate "
        dtStaffWorkingSession = dbUtil.List(strSQL, objCnn)

        Return dt
    End Function

    ''' <summary>
    ''' Lists member groups linked to at least one MEMBER-type promotion price group. A group linked
    ''' to several price groups would appear once per link without Distinct, so Distinct keeps one
    ''' row each; the columns are renamed GroupID and GroupName so member and staff lists share one
    ''' shape.
    ''' </summary>
    Public Shared Function LoadAllMemberGroupForPromotion(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String = "Select Distinct mg.MemberGroupID as GroupID, mg.MemberGroupName as GroupName " & _
            "From MemberGroup mg, PromotionPriceGroup pg, PromotionLink pl Where mg.Deleted = 0 AND mg.MemberGroupID = pl.LinkID AND pl.PriceGroupID = pg.PriceGroupID AND " & _
            "pg.TypeID = " & PromotionUsedType.MEMBER & " Order By GroupName "
        Return dbUtil.List(strSQL, objCnn)
    End Function
    ''' <summary>
    ''' Same shape as the member list but for staff roles linked to STAFF-type promotion price
    ''' groups. Roles with StaffRoleID 0 or 1 are always left out by the StaffRoleID &gt; 1
    ''' condition, and deleted roles are skipped.
    ''' </summary>
    Public Shared Function LoadAllStaffRoleForPromotion(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String = "Select Distinct sr.StaffRoleID as GroupID, sr.StaffRoleName as GroupName " & _
            "From StaffRole sr, PromotionPriceGroup pg, PromotionLink pl Where sr.Deleted = 0 AND sr.StaffRoleID > 1 AND sr.StaffRoleID = pl.LinkID AND pl.PriceGroupID = pg.PriceGroupID AND " & _
            " pg.TypeID = " & PromotionUsedType.STAFF & " Order By GroupName "
        Return dbUtil.List(strSQL, objCnn)
    End Function
    ''' <summary>
    ''' Lists promotion price groups of one type: STAFF when isListStaffPromotion is True, MEMBER
    ''' otherwise. onlyActivate adds Activated = 1, and deleted promotions are excluded unless
    ''' includeDeletePromotion is True.
    ''' </summary>
    Public Shared Function LoadAllMemberOrStaffPromotion(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal isListStaffPromotion As Boolean, ByVal onlyActivate As Boolean, ByVal includeDeletePromotion As Boolean) As DataTable
        Dim strCon As String = ""
        If onlyActivate Then
            strCon &= " AND Activated = 1 "
        End If
        If includeDeletePromotion = False Then
            strCon &= " AND Deleted = 0 "
        End If

        If isListStaffPromotion Then
            strCon &= " AND TypeID = " & PromotionUsedType.STAFF & " "
        Else
            strCon &= " AND TypeID = " & PromotionUsedType.MEMBER & " "
        End If
        ' The 0 = 0 base lets every collected condition start with AND; the type condition is
        ' always present, so at least one condition is appended.
        Dim strSQL As String = "Select * From PromotionPriceGroup " & _
            "Where 0 = 0 " & strCon & _
            "Order By PromotionPriceName, PriceGroupID "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns the distinct meal codes and names of non-deleted PMS meal mappings, for one
    ''' ProductLevel when shopID is above zero or across all of them otherwise.
    ''' </summary>
    Public Shared Function GetPMSMealCode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim strShopCon As String = ""
        If shopID > 0 Then
            strShopCon = " AND ProductLevelID = " & shopID & " "
        End If
        Dim strSQL As String = "Select Distinct MealCode, MealName From PMS_MappingMealCode Where Deleted = 0 " & strShopCon & " " & _
            "Order By MealCode "
        Dim dt As DataTable
        ' Any failure of the query, for example a database without PMS_MappingMealCode, is
        ' swallowed and an empty DataTable is returned; that table has no columns, so callers must
        ' not look up MealCode without checking.
        Try
            dt = dbUtil.List(strSQL, objCnn)
        Catch ex As Exception
            dt = New DataTable
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns the name of the Products column to show, "ProductName" or "ProductName1", chosen
    ''' from a FRONT_SALE_REALTIME program property and the report language. The result is a bare
    ''' column name with no alias, which ProductDetailInFlexibleSetReport prefixes with "p.".
    ''' </summary>
    Public Shared Function ProductNameForReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal LangID As Integer) As String
        Dim sqlStr As String = "Select * From ProgramProperty Where ProgramTypeID = " & ProgramTypeID.FRONT_SALE_REALTIME & " AND PropertyID = 8 AND KeyID = " & ProductNameSaleType.SALE_REALTIME & " "
        Dim dtProductNameProperty As DataTable = dbUtil.List(sqlStr, objCnn)
        Dim strProductName As String = "ProductName"
        If dtProductNameProperty.Rows.Count > 0 Then
            ' Only the first matching row is read. Value 99 gives ProductName1 for English and
            ' ProductName for any other language; value 98 reverses that. Any other value, or no
            ' row at all, keeps the default "ProductName": for example value 99 with
            ' LanguageType.ENGLISH returns "ProductName1".
            Select Case dtProductNameProperty.Rows(0).Item("PropertyValue")
                Case 99
                    If LangID = LanguageType.ENGLISH Then
                        strProductName = "ProductName1"
                    Else
                        strProductName = "ProductName"
                    End If
                Case 98
                    If LangID = LanguageType.ENGLISH Then
                        strProductName = "ProductName"
                    Else
                        strProductName = "ProductName1"
                    End If
            End Select
        End If

        Return strProductName
    End Function

    ''' <summary>
    ''' Reads PropertyID 16 of the FRONT_SALE_REALTIME program type from ProgramPropertyValue and
    ''' returns True only when the first row's PropertyValue equals 1; a missing row or any other
    ''' value returns False.
    ''' </summary>
    Public Shared Function IsDisplayPayTypeFromOriginalPayment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        Dim sqlStr As String = "Select * From ProgramPropertyValue Where ProgramTypeID = " & ProgramTypeID.FRONT_SALE_REALTIME & " AND PropertyID = 16 "
        Dim dtProgramPropertyForReport As DataTable = dbUtil.List(sqlStr, objCnn)
        If dtProgramPropertyForReport.Rows.Count > 0 Then
            If dtProgramPropertyForReport.Rows(0).Item("PropertyValue") = 1 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns product sales from Summary_ProductReport, either per product or, when
    ''' reportForByProductDept is True, per product department and sale date. Only rows with
    ''' TransactionStatus.SALE and DocumentType.DAILY_TRANSACTION are read. reportByAllShop and
    ''' isGroupBySaleDate decide whether rows are split by shop and by date in the product view;
    ''' dtShopData returns the shop list for the report layout.
    ''' </summary>
    Public Shared Function SaleByProduct_CreateSaleByProductReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                   ByVal groupOfShopID As String, _
                                                                   ByVal startDate As String, ByVal endDate As String, _
                                                                   ByVal groupOfProductGroupID As String, _
                                                                   ByVal groupOfProductDeptID As String, _
                                                                   ByVal groupOfProductID As String, _
                                                                   ByVal reportForByProductDept As Boolean, ByVal isGroupBySaleDate As Boolean, ByVal reportByAllShop As Boolean, ByRef dtShopData As DataTable) As DataTable
        Dim dt As DataTable
        Dim strSQL As String
        Dim strCon As String = ""

        ' Each filter fragment uses the aliases s, pg, pd and p, and both query branches below
        ' join tables under exactly those names, so strCon fits either branch.
        If groupOfShopID <> "" Then
            strCon = strCon & " AND s.ShopID IN (" & groupOfShopID & ") "
        End If
        If groupOfProductGroupID <> "" Then
            strCon &= " AND pg.ProductGroupID IN (" & groupOfProductGroupID & ") "
        End If
        If groupOfProductDeptID <> "" Then
            strCon &= " AND pd.ProductDeptID IN (" & groupOfProductDeptID & ") "
        End If
        ' The product ID filter is dropped in the department view, because that view has no
        ' per-product rows; group and department filters still apply there.
        If groupOfProductID <> "" And reportForByProductDept = False Then
            strCon = strCon & " AND p.ProductID IN (" & groupOfProductID & ") "
        End If

        ' Half-open date range as elsewhere: SaleDate from startDate up to but not including
        ' endDate.
        strCon &= " AND s.SaleDate >= " & startDate & " AND s.SaleDate < " & endDate & _
            " AND s.TransactionStatusID = " & TransactionStatus.SALE & _
            " AND  s.DocType = " & DocumentType.DAILY_TRANSACTION & " "

        Dim strCon1 As String
        Dim strCon2 As String
        If reportForByProductDept = False Then
            Dim strCon3 As String
            If reportByAllShop Then
                strCon3 = ", Min(s.SaleDate) as SaleDate "
                strCon1 = "pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, s.SaleDate, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, " & _
                " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, p.ProductID, p.ProductCode, p.ProductName, " & _
                " s.OrderStatusID, s.ProductSetType, pg.ProductGroupOrdering, pd.ProductDeptOrdering, p.ProductOrdering "
                strCon2 = "pl.ProductLevelCode, pl.ProductLevelName, pg.ProductGroupOrdering, pg.ProductGroupCode, pd.ProductDeptOrdering, pd.ProductDeptCode, " & _
                    " p.ProductOrdering, p.ProductCode, s.OrderStatusID, s.ProductSetType "
                ' For reportByAllShop the grouping still includes the ProductLevel fields but not
                ' the sale date, so each shop gets one row per product line for the whole period,
                ' and SaleDate reports the earliest day through Min(s.SaleDate). The final order
                ' starts with pg.ProductLevelID and then group and product ordering.
                strCon1 = "pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, " & _
                " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, p.ProductID, p.ProductCode, p.ProductName, " & _
                " s.OrderStatusID, s.ProductSetType, pg.ProductGroupOrdering, pd.ProductDeptOrdering, p.ProductOrdering "
                strCon2 = " pg.ProductLevelID, pg.ProductGroupOrdering, pg.ProductGroupCode, pd.ProductDeptOrdering, pd.ProductDeptCode, " & _
                    " p.ProductOrdering, p.ProductCode, s.OrderStatusID, s.ProductSetType, pl.ProductLevelCode, pl.ProductLevelName "
            Else
                ' With isGroupBySaleDate each shop and product line is split by day and SaleDate
                ' is a plain grouped column; rows are ordered by shop and product with the date
                ' last, so one product's days stay together.
                If isGroupBySaleDate Then
                    strCon3 = ", s.SaleDate"
                    strCon1 = "pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, s.SaleDate, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, " & _
                    " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, p.ProductID, p.ProductCode, p.ProductName, " & _
                    " s.OrderStatusID, s.ProductSetType, s.SaleDate, pg.ProductGroupOrdering, pd.ProductDeptOrdering, p.ProductOrdering  "
                    strCon2 = "pl.ProductLevelCode, pl.ProductLevelName, pg.ProductGroupOrdering, pg.ProductGroupCode, pd.ProductDeptOrdering, pd.ProductDeptCode, " & _
                        " p.ProductOrdering, p.ProductCode, s.OrderStatusID, s.ProductSetType, s.SaleDate "
                Else
                    ' Without date grouping the whole period collapses to one row per shop and
                    ' product line, and Min(s.SaleDate) fills the SaleDate column so the result
                    ' keeps the same columns in every case.
                    strCon3 = ", Min(s.SaleDate) as SaleDate "
                    strCon1 = "pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, " & _
                    " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, p.ProductID, p.ProductCode, p.ProductName, " & _
                    " s.OrderStatusID, s.ProductSetType, pg.ProductGroupOrdering, pd.ProductDeptOrdering, p.ProductOrdering  "
                    strCon2 = "pl.ProductLevelCode, pl.ProductLevelName, pg.ProductGroupOrdering, pg.ProductGroupCode, pd.ProductDeptOrdering, pd.ProductDeptCode, " & _
                        " p.ProductOrdering, p.ProductCode, s.OrderStatusID, s.ProductSetType "
                End If
            End If
            ' strCon3 adds the SaleDate column in whichever form the branch chose. Having
            ' Sum(s.Amount) <> 0 drops product lines whose quantities cancel out, for example 3
            ' sold and 3 returned, and the constant 0 as AlreadyProcess gives the returned table a
            ' column the caller can use to mark rows it has handled.
            strSQL = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName" & strCon3 & _
                ", pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, " & _
                " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, p.ProductID, p.ProductCode, p.ProductName, s.OrderStatusID, " & _
                "s.ProductSetType, Sum(s.TotalRetailPrice) as TotalRetailPrice, Sum(s.TotalPrice) as TotalPrice, Sum(s.SalePrice) as SalePrice, " & _
                "Sum(s.Amount) as Amount, 0 as AlreadyProcess " & _
                "From Summary_ProductReport s, ProductLevel pl, ProductGroup pg, ProductDept pd, Products p " & _
                "Where s.ShopID = pl.ProductLevelID AND s.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND " & _
                " pg.ProductGroupID = pd.ProductGroupID " & strCon & " " & _
                "Group By " & strCon1 & _
                "Having Sum(s.Amount) <> 0 " & _
                "Order By " & strCon2
            dt = dbUtil.List(strSQL, objCnn)
        Else
            ' The department view groups by sale date and department, with no shop or product
            ' fields, so sales of all selected shops are merged into one row per department, order
            ' status, set type and day.
            strCon1 = " s.SaleDate, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, " & _
                " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, " & _
                " s.OrderStatusID, s.ProductSetType, s.SaleDate, pg.ProductGroupOrdering, pd.ProductDeptOrdering "
            strCon2 = " pg.ProductGroupOrdering, pg.ProductGroupCode, pd.ProductDeptOrdering, pd.ProductDeptCode, " & _
                " s.OrderStatusID, s.ProductSetType, s.SaleDate "
            ' Unlike the product view this query has no Having clause, so department rows whose
            ' Amount sums to zero are still returned.
            strSQL = "Select s.SaleDate, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, " & _
                " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, s.OrderStatusID, " & _
                "s.ProductSetType, Sum(s.TotalRetailPrice) as TotalRetailPrice, Sum(s.TotalPrice) as TotalPrice, Sum(s.SalePrice) as SalePrice, " & _
                "Sum(s.Amount) as Amount " & _
                "From Summary_ProductReport s, ProductLevel pl, ProductGroup pg, ProductDept pd, Products p " & _
                "Where s.ShopID = pl.ProductLevelID AND s.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND " & _
                " pg.ProductGroupID = pd.ProductGroupID " & strCon & " " & _
                "Group By " & strCon1 & _
                "Order By " & strCon2
            dt = dbUtil.List(strSQL, objCnn)
        End If

        ' dtShopData mirrors the shop rules of HourGroup_SetShopAndHourGroupDataTable: listed
        ' ProductLevel rows when a shop list is given, otherwise active shops with IsShop = 1 and
        ' Deleted = 0, sorted by code and name.
        strSQL = "Select ProductLevelID, ProductLevelCode, ProductLevelName From ProductLevel "
        If groupOfShopID <> "" Then
            strSQL &= "Where ProductLevelID IN (" & groupOfShopID & ") "
        Else
            strSQL &= "Where IsShop = 1 AND Deleted = 0 "
        End If
        strSQL &= "Order By ProductLevelCode, ProductLevelName "
        dtShopData = dbUtil.List(strSQL, objCnn)

        Return dt
    End Function

    ''' <summary>
    ''' Lists member code changes recorded in HistoryOfChangeMemberCode within the date range, with
    ''' member, member group, shop, front function description, staff and computer details.
    ''' displayFrontFunction is pasted into IN (...) with no empty check, so it must hold at least
    ''' one FrontFunctionID. Staff and computer use outer joins, so a change with no matching staff
    ''' or computer is still listed with empty names.
    ''' </summary>
    Public Shared Function CreateHistoryOfChangeMembercode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                ByVal memberGroupID As Integer, _
                                                ByVal searchMemberCode As String, _
                                                ByVal groupOfShopID As String, _
                                                ByVal startDate As String, _
                                                ByVal endDate As String, _
                                                ByVal displayFrontFunction As String, _
                                                ByVal orderType As Integer) As DataTable

        Dim strCon As String = ""
        If groupOfShopID <> "" Then
            strCon = " AND h.ProductLevelID IN (" & groupOfShopID & ") "
        End If

        ' memberGroupID 0 or below means all member groups.
        If memberGroupID > 0 Then
            strCon = strCon & " AND m.MemberGroupID = " & memberGroupID & " "
        End If
        ' Matching is by prefix on either side of the change: "M00" finds a row changed from
        ' "M0012" or changed to "M0099". The same escaped text is used for both columns.
        If searchMemberCode <> "" Then
            strCon = strCon & " AND (h.ChangeFromMemberCode Like '" & ReplaceSuitableStringForSQL(searchMemberCode) & "%'" & _
                " OR  h.ChangeToMemberCode Like '" & ReplaceSuitableStringForSQL(searchMemberCode) & "%') "
        End If

        Dim orderCon As String
        ' ORDER_BY_GROUP sorts by member code and then time; every other orderType value sorts by
        ' shop ordering, shop code and name, then time.
        Select Case orderType
            Case ReportByGroupOrderType.ORDER_BY_GROUP
                orderCon = " MemberCode, HistoryDateTime, ProductLevelCode, ProductLevelName "
            Case Else
                orderCon = " ProductLevelOrder, ProductLevelCode, ProductLevelName, HistoryDateTime "
        End Select
        ' Inner joins to Members, MemberGroup, ProductLevel and FrontFunctionDescription mean a
        ' history row is dropped when any of those lookups has no match. Both Description and
        ' Description_TH are returned so the caller can pick the text by language.
        Dim strSQL As String = "Select m.MemberID, m.MemberCode, m.MemberFirstName, m.MemberLastName, mg.MemberGroupCode, mg.MemberGroupName, mg.MemberGroupID, " & _
            " pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, " & _
            " h.ChangeFromMemberCode, h.ChangeToMemberCode, h.MemberExpireDate, h.ChangePrice, " & _
            " s.StaffFirstName, s.StaffLastName, s.StaffCode, c.ComputerName, h.HistoryDateTime, h.ChangeNote, pl.ProductLevelOrder, " & _
            " f.Description, f.Description_TH " & _
            "From HistoryOfChangeMemberCode h INNER JOIN Members m ON h.MemberID = m.MemberID " & _
            " INNER JOIN MemberGroup mg ON m.MemberGroupID = mg.MemberGroupID " & _
            " INNER JOIN ProductLevel pl ON h.ProductLevelID = pl.ProductLevelID " & _
            " INNER JOIN FrontFunctionDescription f ON h.FrontFunctionID = f.FrontFunctionID " & _
            " LEFT OUTER JOIN Staffs s ON h.ChangeStaffID = s.StaffID " & _
            " LEFT OUTER JOIN ComputerName c ON h.ChangeFromComputerID = c.ComputerID " & _
            "Where h.FrontFunctionID IN (" & displayFrontFunction & ") " & _
            "AND h.HistoryDateTime >= " & startDate & " AND " & _
            " h.HistoryDateTime < " & endDate & strCon & " Order By " & orderCon
        ' The finished statement is handed to POSUtilSQL.InsertErrorDetail on the same connection
        ' before it is run.
        POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, strSQL)
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists cash drawer openings from HistoryOfFeatureOnComputer, taking only rows whose
    ''' FrontFunctionID equals FrontFunctionType.OPEN_CASHDRAWER within the half-open date range,
    ''' ordered by shop and then time.
    ''' </summary>
    Public Shared Function CreateHistoryOfOpenCashDrawer(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                    ByVal groupOfShopID As String, _
                                                    ByVal startDate As String, _
                                                    ByVal endDate As String) As DataTable
        Dim strCon As String
        ' An empty shop list becomes a single space, so no shop filter is added; otherwise only
        ' the listed ProductLevelIDs are kept.
        If groupOfShopID = "" Then
            strCon = " "
        Else
            strCon = " AND h.ProductLevelID IN (" & groupOfShopID & ") "
        End If

        Dim strSQL As String = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, s.StaffFirstName, s.StaffLastName, s.StaffCode, " & _
            " c.ComputerName, h.HistoryDateTime, h.HistoryNote, pl.ProductLevelOrder " & _
            "From HistoryOfFeatureOnComputer h INNER JOIN ProductLevel pl ON h.ProductLevelID = pl.ProductLevelID " & _
            " LEFT OUTER JOIN Staffs s ON h.StaffID = s.StaffID " & _
            " LEFT OUTER JOIN ComputerName c ON h.ComputerID = c.ComputerID " & _
            "Where h.FrontFunctionID = " & FrontFunctionType.OPEN_CASHDRAWER & _
            " AND h.HistoryDateTime >= " & startDate & " AND " & _
            " h.HistoryDateTime < " & endDate & strCon & " Order By ProductLevelOrder, ProductLevelCode, ProductLevelName, HistoryDateTime "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Has the server evaluate the two date expressions and returns them as one row with StartDate
    ''' and EndDate columns, so the caller sees the actual values the other report queries will
    ''' compare against.
    ''' </summary>
    Public Shared Function ReturnDataValueFromMySQLDateText(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                            ByVal startDate As String, ByVal endDate As String) As DataTable
        Dim strSQL As String = "Select " & startDate & " as StartDate, " & _
            endDate & " as EndDate "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns one prepaid card, identified by the pair CardID and ProductLevelID, with its owner's
    ''' member, group and address details. The card must be a PrepaidCardInfoType.MEMBER card; outer
    ''' joins keep the card row even when the member, group or province lookup finds nothing.
    ''' </summary>
    Public Shared Function Prepaid_GetPrepaidInfo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal cardID As Integer, ByVal cardProductLevelID As Integer, ByVal langID As Integer) As DataTable
        Dim strSQL As String = "Select pp.CardNo, pp.CardID, pp.ProductLevelID as CardProductLevelID, pp.MemberID, m.MemberCode, m.MemberFirstName, m.MemberLastName, " & _
            " mg.MemberGroupCode, mg.MemberGroupName, pp.CurrentAmountMoney, pp.ExpireDate, pp.UpdateDate, pp.CreateDate, m.MemberGender, " & _
            " m.MemberTelephone, m.MemberMobile, m.MemberBirthday, m.MemberExpiration as MemberExpireDate, m.MemberEmail, " & _
            " m.MemberAddress1, m.MemberAddress2, m.MemberCity, m.MemberZipCode, pv.ProvinceName " & _
            "From PrepaidCardInfo pp LEFT OUTER JOIN Members m ON pp.MemberID = m.MemberID " & _
            " LEFT OUTER JOIN MemberGroup mg ON mg.MemberGroupID = m.MemberGroupID " & _
            " LEFT OUTER JOIN Provinces pv ON m.MemberProvince = pv.ProvinceID AND pv.LangID = " & langID & _
            " Where pp.MemberOrStaff = " & PrepaidCardInfoType.MEMBER & " AND pp.CardID = " & cardID & _
            " AND pp.ProductLevelID = " & cardProductLevelID

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns every history row for one card, keyed by CardID and ProductLevelID, with the prepaid
    ''' type description, inserting shop and staff added through outer joins. Rows are sorted newest
    ''' first by InsertAtHQDateTime and then HistoryDateTime.
    ''' </summary>
    Public Shared Function Prepaid_GetPrepaidHistory(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal cardID As Integer, ByVal cardProductLevelID As Integer) As DataTable
        Dim strSQL As String = "Select ph.*, pt.Description as PrepaidTypeDescription, pl.ProductLevelCode, pl.ProductLevelName, " & _
            " s.StaffCode, s.StaffFirstName, s.StaffLastName " & _
            "From PrepaidCardHistory ph LEFT OUTER JOIN PrepaidType pt ON ph.PrepaidType = pt.PrepaidType " & _
            " LEFT OUTER JOIN ProductLevel pl ON pl.ProductLevelID = ph.InsertProductLevelID " & _
            " LEFT OUTER JOIN Staffs s ON s.StaffID = ph.StaffID " & _
            "Where ph.CardID = " & cardID & " AND ph.ProductLevelID = " & cardProductLevelID & " " & _
            "Order by InsertAtHQDateTime DESC, HistoryDateTime DESC "

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns member sales per product for receipts carrying a member discount, plus
    ''' dtMemberInfoAndPoint with member details and reward points and dtMemberTotalSale with each
    ''' member's total paid. Order lines are first copied into a work table named with reportID, the
    ''' distinct members into a second one, and every later query reads those tables; both are
    ''' dropped before returning. Two calls with the same reportID on one database share the same
    ''' table names.
    ''' </summary>
    Public Shared Function MemberSaleByProduct_CreateMemberSaleByProductReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                           ByVal groupOfMemberGroupID As String, ByVal startDate As String, ByVal endDate As String, _
                                                           ByVal groupOfShopID As String, _
                                                           ByVal groupOfProductGroupID As String, _
                                                           ByVal groupOfProductDeptID As String, _
                                                           ByVal groupOfProductID As String, _
                                                           ByVal langID As Integer, _
                                                           ByVal reportID As Integer, _
                                                           ByRef dtMemberInfoAndPoint As DataTable, ByRef dtMemberTotalSale As DataTable) As DataTable
        Dim strCon As String = ""
        If groupOfShopID <> "" Then
            strCon = strCon & " AND ot.ShopID IN (" & groupOfShopID & ") "
        End If
        If groupOfProductGroupID <> "" Then
            strCon &= " AND pg.ProductGroupID IN (" & groupOfProductGroupID & ") "
        End If
        If groupOfProductDeptID <> "" Then
            strCon &= " AND pd.ProductDeptID IN (" & groupOfProductDeptID & ") "
        End If
        If groupOfProductID <> "" Then
            strCon = strCon & " AND p.ProductID IN (" & groupOfProductID & ") "
        End If
        If groupOfMemberGroupID <> "" Then
            strCon = strCon & " AND m.MemberGroupID IN (" & groupOfMemberGroupID & ") "
        End If

        ' Only order lines whose OrderStatusID is NO_STATUS or CANCEL are staged.
        Dim strInList As String = OrderDetailStatus.NO_STATUS & ", " & OrderDetailStatus.CANCEL

        ' Dropping first removes a table left by an earlier run with the same reportID, so Create
        ' Table If Not Exists below always makes a fresh, empty table.
        Dim strSQL As String = "Drop Table If Exists OrderMemberForSaleByProduct" & reportID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' The work table keeps the shop, date, order line key, amount, status, set type, product
        ' and the member taken from OrderTransaction.MemberDiscountID.
        strSQL = "Create Table If Not Exists OrderMemberForSaleByProduct" & reportID & " (ShopID int NOT NULL, SaleDate date NULL, TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, Amount decimal(18,4), " & _
                " OrderStatusID tinyint NOT NULL, ProductSetType tinyint NOT NULL, ProductID int NOT NULL, MemberID int NOT NULL, MemberCode varchar(50), " & _
                " MemberGroupID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "ALTER TABLE OrderMemberForSaleByProduct" & reportID & " ADD INDEX TransactionIndex (TransactionID, ComputerID, OrderDetailID);"

        ' Staged rows are SALE transactions of DAILY_TRANSACTION type in the half-open date range
        ' with a nonzero MemberDiscountID that matches a member. strCon is appended here, so its
        ' aliases ot, pg, pd, p and m must all appear in this statement, which is why the product
        ' tables and Members are joined even though only od and m columns are copied.
        strSQL = "INSERT INTO OrderMemberForSaleByProduct" & reportID & "(ShopID, SaleDate, TransactionID, ComputerID, OrderDetailID, " & _
                " Amount, OrderStatusID, ProductSetType, ProductID, MemberID, MemberCode, MemberGroupID) " & _
                "Select ot.ShopID, ot.SaleDate, od.TransactionID, od.ComputerID, od.OrderDetailID, od.Amount, " & _
                " od.OrderStatusID, od.ProductSetType, od.ProductID, m.MemberID, m.MemberCode, " & _
                "m.MemberGroupID " & _
                "From OrderTransaction ot, OrderDetail od, ProductGroup pg, ProductDept pd, Products p, Members m " & _
                "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                " od.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND " & _
                " pg.ProductGroupID = pd.ProductGroupID AND ot.MemberDiscountID <> 0 AND ot.MemberDiscountID = m.MemberID AND " & _
                " ot.SaleDate >= " & startDate & " AND ot.SaleDate < " & endDate & " AND " & _
                " ot.TransactionStatusID = " & TransactionStatus.SALE & " AND od.OrderStatusID IN (" & strInList & ") AND " & _
                " ot.DocType = " & DocumentType.DAILY_TRANSACTION & " " & strCon & " "
        dbUtil.sqlExecute(strSQL, objCnn)

        ''''' Member Info
        strSQL = "Drop Table If Exists MemberForSaleByProduct" & reportID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        ' Fills the member work table with each distinct member from the staged lines; the two
        ' later member queries join only this table, so they cover exactly the members who appear
        ' in the report.
        strSQL = "Create Table If Not Exists MemberForSaleByProduct" & reportID & " (MemberID int NOT NULL, MemberCode varchar(50)); "
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "INSERT INTO MemberForSaleByProduct" & reportID & "(MemberID, MemberCode) " & _
            "Select Distinct MemberID, MemberCode From OrderMemberForSaleByProduct" & reportID & " "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Each staged line joins its OrderDiscountDetail rows by TransactionID, ComputerID and
        ' OrderDetailID, and SalePrice is summed from those rows, so a staged line without any
        ' discount detail row is left out. Having Sum(od.Amount) <> 0 drops product and member
        ' lines whose quantities net to zero.
        strSQL = "Select mg.MemberGroupID, mg.MemberGroupCode, mg.MemberGroupName, od.MemberID, od.MemberCode, pl.ProductLevelID, " & _
                " pl.ProductLevelCode, pl.ProductLevelName, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, " & _
                " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, p.ProductID, p.ProductCode, p.ProductName, od.OrderStatusID, od.ProductSetType, " & _
                " Sum(odd.SalePrice) as SalePrice, Sum(od.Amount) as Amount " & _
                "From OrderMemberForSaleByProduct" & reportID & " od, OrderDiscountDetail odd, ProductLevel pl, ProductGroup pg, ProductDept pd, Products p, " & _
                " MemberGroup mg " & _
                "Where od.OrderDetailID = odd.OrderDetailID AND od.TransactionID = odd.TransactionID AND od.ComputerID = odd.ComputerID AND " & _
                " od.ShopID = pl.ProductLevelID AND od.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND " & _
                " pg.ProductGroupID = pd.ProductGroupID ANd od.MemberGroupID = mg.MemberGroupID " & _
                "Group By od.MemberID, od.MemberCode, pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, " & _
                " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, p.ProductID, p.ProductCode, p.ProductName, od.OrderStatusID, od.ProductSetType, " & _
                " mg.MemberGroupID, mg.MemberGroupCode, mg.MemberGroupName Having Sum(od.Amount) <> 0 Order By ProductGroupCode, ProductGroupName, ProductDeptCode, ProductDeptName, ProductCode, p.ProductName, MemberGroupCode, MemberCode, " & _
                " ProductLevelCode, ProductLevelName "
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn)

        ' Member rows come with group, province in the report language and RewardPointSummary; the
        ' outer joins keep members with no point record, leaving TotalPoint and PointUpdateDate
        ' empty.
        strSQL = "Select m.*, mg.MemberGroupCode, mg.MemberGroupName, pv.ProvinceName, rs.TotalPoint, rs.UpdateDate as PointUpdateDate " & _
            "From MemberForSaleByProduct" & reportID & " ms INNER JOIN Members m ON ms.MemberID = m.MemberID " & _
            " INNER JOIN MemberGroup mg ON mg.MemberGroupID = m.MemberGroupID " & _
            " LEFT OUTER JOIN Provinces pv ON pv.ProvinceID = m.MemberProvince AND pv.LangID = " & langID & _
            "  LEFT OUTER JOIN RewardPointSummary rs ON rs.MemberID = m.MemberID " & _
            "Order By m.MemberCode "
        dtMemberInfoAndPoint = dbUtil.List(strSQL, objCnn)

        ' The total is the sum of ReceiptPayPrice over every SALE receipt with a nonzero ReceiptID
        ' whose MemberDiscountID is the member. This query has no date or shop condition, so it
        ' covers all such receipts of each listed member, not only those in the report range.
        strSQL = "Select ms.MemberCode, ms.MemberID, Sum(ot.ReceiptPayPrice) as TotalPayPrice " & _
            "From MemberForSaleByProduct" & reportID & " ms INNER JOIN OrderTransaction ot ON ms.MemberID = ot.MemberDiscountID " & _
            "Where ot.TransactionStatusID = " & TransactionStatus.SALE & " AND ot.ReceiptID <> 0 " & _
            "Group By ms.MemberCode, ms.MemberID Order By ms.MemberCode "
        dtMemberTotalSale = dbUtil.List(strSQL, objCnn)
        ''''' End of Member Info

        strSQL = "Drop Table If Exists MemberForSaleByProduct" & reportID & ";"
        ' Both work tables are dropped only here, at the end; if a query above throws, they stay
        ' in the database until the next run with the same reportID drops them.
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Drop Table If Exists OrderMemberForSaleByProduct" & reportID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        Return dt
    End Function

    ''' <summary>
    ''' Returns the same three result shapes as MemberSaleByProduct_CreateMemberSaleByProductReport
    ''' but runs the main product query directly against OrderTransaction, OrderDetail and
    ''' OrderDiscountDetail with strCon, instead of reading the staged lines. The member work table
    ''' is filled from the base tables with the same conditions, so the member lists agree with the
    ''' sales rows.
    ''' </summary>
    Public Shared Function MemberSaleByProduct_CreateMemberSaleByProductReportOld(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                      ByVal groupOfMemberGroupID As String, ByVal startDate As String, ByVal endDate As String, _
                                                      ByVal groupOfShopID As String, _
                                                      ByVal groupOfProductGroupID As String, _
                                                      ByVal groupOfProductDeptID As String, _
                                                      ByVal groupOfProductID As String, _
                                                      ByVal langID As Integer, _
                                                      ByVal reportID As Integer, _
                                                      ByRef dtMemberInfoAndPoint As DataTable, ByRef dtMemberTotalSale As DataTable) As DataTable
        Dim strCon As String = ""
        If groupOfShopID <> "" Then
            strCon = strCon & " AND ot.ShopID IN (" & groupOfShopID & ") "
        End If
        If groupOfProductGroupID <> "" Then
            strCon &= " AND pg.ProductGroupID IN (" & groupOfProductGroupID & ") "
        End If
        If groupOfProductDeptID <> "" Then
            strCon &= " AND pd.ProductDeptID IN (" & groupOfProductDeptID & ") "
        End If
        If groupOfProductID <> "" Then
            strCon = strCon & " AND p.ProductID IN (" & groupOfProductID & ") "
        End If
        If groupOfMemberGroupID <> "" Then
            strCon = strCon & " AND m.MemberGroupID IN (" & groupOfMemberGroupID & ") "
        End If

        Dim strInList As String = OrderDetailStatus.NO_STATUS & ", " & OrderDetailStatus.CANCEL

        Dim strSQL As String = "Drop Table If Exists OrderMemberForSaleByProduct" & reportID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' This work table holds fewer columns, with no status, set type, product or member group,
        ' and keeps SaleDate as an int column.
        strSQL = "Create Table If Not Exists OrderMemberForSaleByProduct" & reportID & " (ShopID int NOT NULL, SaleDate int NOT NULL, TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, Amount decimal(18,4), " & _
                " MemberID int NOT NULL, MemberCode varchar(50)); "
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "ALTER TABLE OrderMemberForSaleByProduct" & reportID & " ADD INDEX TransactionIndex (TransactionID, ComputerID, OrderDetailID);"

        strSQL = "INSERT INTO OrderMemberForSaleByProduct" & reportID & "(ShopID, SaleDate, TransactionID, ComputerID, OrderDetailID, " & _
                " Amount, MemberID, MemberCode) " & _
                "Select ot.ShopID, ot.SaleDate, od.TransactionID, od.ComputerID, od.OrderDetailID, od.Amount, " & _
                "m.MemberID, m.MemberCode " & _
                "From OrderTransaction ot, OrderDetail od, ProductGroup pg, ProductDept pd, Products p, Members m " & _
                "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                " od.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND " & _
                " pg.ProductGroupID = pd.ProductGroupID AND ot.MemberDiscountID <> 0 AND ot.MemberDiscountID = m.MemberID AND " & _
                " ot.SaleDate >= " & startDate & " AND ot.SaleDate < " & endDate & " AND " & _
                " ot.TransactionStatusID = " & TransactionStatus.SALE & " AND od.OrderStatusID IN (" & strInList & ") AND " & _
                " ot.DocType = " & DocumentType.DAILY_TRANSACTION & " " & strCon & " "
        dbUtil.sqlExecute(strSQL, objCnn)

        ''''' Member Info
        strSQL = "Drop Table If Exists MemberForSaleByProduct" & reportID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Create Table If Not Exists MemberForSaleByProduct" & reportID & " (MemberID int NOT NULL, MemberCode varchar(50)); "
        dbUtil.sqlExecute(strSQL, objCnn)
        ' The member list repeats the staging conditions and strCon against the base tables, so it
        ' selects the same members whose lines feed the product query below.
        strSQL = "INSERT INTO MemberForSaleByProduct" & reportID & "(MemberID, MemberCode) " & _
            "Select Distinct m.MemberID, m.MemberCode " & _
            "From OrderTransaction ot, OrderDetail od, ProductGroup pg, ProductDept pd, Products p, Members m " & _
                "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                " od.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND " & _
                " pg.ProductGroupID = pd.ProductGroupID AND ot.MemberDiscountID <> 0 AND ot.MemberDiscountID = m.MemberID AND " & _
                " ot.SaleDate >= " & startDate & " AND ot.SaleDate < " & endDate & " AND " & _
                " ot.TransactionStatusID = " & TransactionStatus.SALE & " AND od.OrderStatusID IN (" & strInList & ") AND " & _
                " ot.DocType = " & DocumentType.DAILY_TRANSACTION & " " & strCon & " "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Every condition of the staging step is repeated here, including strCon, so this query
        ' selects the same order lines; SalePrice again comes from OrderDiscountDetail and lines
        ' without a discount detail row drop out. Unlike the staged variant it returns
        ' MemberGroupCode but not MemberGroupName.
        strSQL = "Select mg.MemberGroupID, mg.MemberGroupCode, m.MemberID, m.MemberCode, pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, pg.ProductGroupID, " & _
                " pg.ProductGroupCode, pg.ProductGroupName, " & _
                " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, p.ProductID, p.ProductCode, p.ProductName, od.OrderStatusID, od.ProductSetType, " & _
                " Sum(odd.SalePrice) as SalePrice, Sum(od.Amount) as Amount " & _
                "From OrderTransaction ot, OrderDetail od, OrderDiscountDetail odd, ProductLevel pl, ProductGroup pg, ProductDept pd, Products p, " & _
                "Members m, MemberGroup mg " & _
                "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND od.OrderDetailID = odd.OrderDetailID AND " & _
                " od.TransactionID = odd.TransactionID AND od.ComputerID = odd.ComputerID AND " & _
                " ot.ShopID = pl.ProductLevelID AND od.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND " & _
                " pg.ProductGroupID = pd.ProductGroupID AND ot.MemberDiscountID <> 0 AND ot.MemberDiscountID = m.MemberID AND m.MemberGroupID = mg.MemberGroupID AND " & _
                " ot.SaleDate >= " & startDate & " AND ot.SaleDate < " & endDate & " AND " & _
                " ot.TransactionStatusID = " & TransactionStatus.SALE & " AND od.OrderStatusID IN (" & strInList & ") AND " & _
                " ot.DocType = " & DocumentType.DAILY_TRANSACTION & " " & strCon & " " & _
                "Group By  m.MemberID, m.MemberCode, pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, " & _
                " pd.ProductDeptID, pd.ProductDeptCode, pd.ProductDeptName, p.ProductID, p.ProductCode, p.ProductName, od.OrderStatusID, od.ProductSetType, " & _
                " mg.MemberGroupID, mg.MemberGroupCode Having Sum(od.Amount) <> 0 Order By ProductGroupCode, ProductGroupName, ProductDeptCode, ProductDeptName, ProductCode, p.ProductName, MemberGroupCode, MemberCode, " & _
                " ProductLevelCode, ProductLevelName "
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn)

        strSQL = "Select m.*, mg.MemberGroupCode, mg.MemberGroupName, pv.ProvinceName, rs.TotalPoint, rs.UpdateDate as PointUpdateDate " & _
            "From MemberForSaleByProduct" & reportID & " ms INNER JOIN Members m ON ms.MemberID = m.MemberID " & _
            " INNER JOIN MemberGroup mg ON mg.MemberGroupID = m.MemberGroupID " & _
            " LEFT OUTER JOIN Provinces pv ON pv.ProvinceID = m.MemberProvince AND pv.LangID = " & langID & _
            "  LEFT OUTER JOIN RewardPointSummary rs ON rs.MemberID = m.MemberID " & _
            "Order By m.MemberCode "
        ' Same member detail query as the staged variant, reading the member work table built
        ' above.
        dtMemberInfoAndPoint = dbUtil.List(strSQL, objCnn)

        strSQL = "Select ms.MemberCode, ms.MemberID, Sum(ot.ReceiptPayPrice) as TotalPayPrice " & _
            "From MemberForSaleByProduct" & reportID & " ms INNER JOIN OrderTransaction ot ON ms.MemberID = ot.MemberDiscountID " & _
            "Where ot.TransactionStatusID = " & TransactionStatus.SALE & " AND ot.ReceiptID <> 0 " & _
            "Group By ms.MemberCode, ms.MemberID Order By ms.MemberCode "
        dtMemberTotalSale = dbUtil.List(strSQL, objCnn)
        ''''' End of Member Info

        strSQL = "Drop Table If Exists MemberForSaleByProduct" & reportID & ";"
        ' Only the member work table is dropped here; the order line work table is dropped at the
        ' start of the next run with the same reportID.
        dbUtil.sqlExecute(strSQL, objCnn)

        Return dt
    End Function

    ''' <summary>
    ''' Returns member point redemptions in one of four shapes chosen by viewReportType; any other
    ''' value returns an empty DataTable with no columns. Every shape reads
    ''' RedeemPointOrderTransaction and RedeemPointOrderDetail with the same strCon filters and the
    ''' same product price lookup.
    ''' </summary>
    Public Shared Function MemberRedeemProduct_CreateMemberRedeemProductReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                              ByVal groupOfMemberGroupID As String, ByVal startDate As String, _
                                                              ByVal endDate As String, _
                                                              ByVal groupOfShopID As String, _
                                                              ByVal langID As Integer, _
                                                              ByVal viewReportType As ViewRedeemProductType, _
                                                              ByVal reportID As Integer) As DataTable
        Dim strCon As String = ""
        If groupOfShopID <> "" Then
            strCon = strCon & " AND ot.ShopID IN (" & groupOfShopID & ") "
        End If
        If groupOfMemberGroupID <> "" Then
            strCon = strCon & " AND m.MemberGroupID IN (" & groupOfMemberGroupID & ") "
        End If
        ' The SALE status condition is always added, so only completed redemption transactions are
        ' counted.
        strCon &= " AND ot.TransactionStatusID = " & TransactionStatus.SALE & " "
        ' The redeem dates are optional here: an empty startDate or endDate leaves that side of
        ' the range open, and with both empty all dates are read.
        If startDate <> "" Then
            strCon = strCon & " AND ot.RedeemDate >= " & startDate & " "
        End If
        If endDate <> "" Then
            strCon = strCon & " AND ot.RedeemDate < " & endDate & " "
        End If


        Select Case viewReportType
            Case ViewRedeemProductType.ListMemberDetailByProductAndDate
                ' One row per redeemed product line with date, member and shop. Products join only
                ' when od.ProductID is not zero, and the price comes from the product's main price
                ' for SaleMode 1 valid on the redeem date; an outer join keeps the line with an
                ' empty ProductPrice when no such price exists. Lines with IsCreateVoucherCoupon
                ' or IsForPayment set are excluded.
                Dim strSQL As String = "Select ot.RedeemDate, ot.MemberID, p.ProductCode, p.ProductName, pp.ProductPrice, od.TotalPoint, od.Amount, " & _
                    " m.MemberCode, m.MemberFirstName, m.MemberLastName, mg.MemberGroupCode, mg.MemberGroupName, pl.ProductLevelCode, pl.ProductLevelName " & _
                    "From RedeemPointOrderTransaction ot INNER JOIN RedeemPointOrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                    " INNER JOIN Members m ON ot.MemberID = m.MemberID " & _
                    " INNER JOIN MemberGroup mg ON mg.MemberGroupID = m.MemberGroupID " & _
                    " INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                    " INNER JOIN Products p ON od.ProductID = p.ProductID AND od.ProductID <> 0 " & _
                    " LEFT OUTER JOIN ProductPrice pp ON pp.ProductID = p.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = 1 AND  " & _
                    " pp.FromDate <= ot.RedeemDate AND pp.ToDate >= ot.RedeemDate " & _
                    "Where od.IsCreateVoucherCoupon = 0 AND ot.IsForPayment = 0  " & strCon & _
                    "Order By pl.ProductLevelCode, pl.ProductLevelName, ot.RedeemDate, MemberGroupCode, MemberCode, ProductCode "
                Return dbUtil.List(strSQL, objCnn)
            Case ViewRedeemProductType.SummaryByMemberByProduct
                ' Sums points and amounts per member and product across all shops. ProductPrice is
                ' part of the grouping, so a product redeemed while two different prices were
                ' valid appears on two rows.
                Dim strSQL As String = "Select ot.MemberID, p.ProductCode, p.ProductName, pp.ProductPrice, Sum(od.TotalPoint) as TotalPoint, Sum(od.Amount) as Amount, " & _
                    " m.MemberCode, m.MemberFirstName, m.MemberLastName, mg.MemberGroupCode, mg.MemberGroupName " & _
                    "From RedeemPointOrderTransaction ot INNER JOIN RedeemPointOrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                    " INNER JOIN Members m ON ot.MemberID = m.MemberID " & _
                    " INNER JOIN MemberGroup mg ON mg.MemberGroupID = m.MemberGroupID " & _
                    " INNER JOIN Products p ON od.ProductID = p.ProductID AND od.ProductID <> 0 " & _
                    " LEFT OUTER JOIN ProductPrice pp ON pp.ProductID = p.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = 1 AND  " & _
                    " pp.FromDate <= ot.RedeemDate AND pp.ToDate >= ot.RedeemDate " & _
                    "Where od.IsCreateVoucherCoupon = 0 AND ot.IsForPayment = 0  " & strCon & _
                    "Group By ot.MemberID, p.ProductCode, p.ProductName, pp.ProductPrice, m.MemberCode, m.MemberFirstName, m.MemberLastName, " & _
                    " mg.MemberGroupCode, mg.MemberGroupName Order By mg.MemberGroupCode, mg.MemberGroupName, m.MemberCode, m.MemberFirstName "
                Return dbUtil.List(strSQL, objCnn)
            Case ViewRedeemProductType.SummaryByProductPerShop
                ' Sums points and amounts per shop and product without member detail; Members is
                ' still joined, so a redemption whose member no longer exists is not counted.
                Dim strSQL As String = "Select p.ProductCode, p.ProductName, pp.ProductPrice, Sum(od.TotalPoint) as TotalPoint, Sum(od.Amount) as Amount, " & _
                    " pl.ProductLevelCode, pl.ProductLevelName " & _
                    "From RedeemPointOrderTransaction ot INNER JOIN RedeemPointOrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                    " INNER JOIN Members m ON ot.MemberID = m.MemberID " & _
                    " INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                    " INNER JOIN Products p ON od.ProductID = p.ProductID AND od.ProductID <> 0 " & _
                    " LEFT OUTER JOIN ProductPrice pp ON pp.ProductID = p.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = 1 AND  " & _
                    " pp.FromDate <= ot.RedeemDate AND pp.ToDate >= ot.RedeemDate " & _
                    "Where od.IsCreateVoucherCoupon = 0 AND ot.IsForPayment = 0  " & strCon & _
                    "Group By p.ProductCode, p.ProductName, pp.ProductPrice, pl.ProductLevelCode, pl.ProductLevelName " & _
                    "Order By pl.ProductLevelCode, pl.ProductLevelName, p.ProductCode, p.ProductName "
                Return dbUtil.List(strSQL, objCnn)
            Case ViewRedeemProductType.SummaryByProduct
                ' Sums points and amounts per product over all shops and members, ordered by
                ' product code and name.
                Dim strSQL As String = "Select p.ProductCode, p.ProductName, pp.ProductPrice, Sum(od.TotalPoint) as TotalPoint, Sum(od.Amount) as Amount " & _
                    "From RedeemPointOrderTransaction ot INNER JOIN RedeemPointOrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                    " INNER JOIN Members m ON ot.MemberID = m.MemberID " & _
                    " INNER JOIN Products p ON od.ProductID = p.ProductID AND od.ProductID <> 0 " & _
                    " LEFT OUTER JOIN ProductPrice pp ON pp.ProductID = p.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = 1 AND  " & _
                    " pp.FromDate <= ot.RedeemDate AND pp.ToDate >= ot.RedeemDate " & _
                    "Where od.IsCreateVoucherCoupon = 0 AND ot.IsForPayment = 0  " & strCon & _
                    "Group By p.ProductCode, p.ProductName, pp.ProductPrice " & _
                    "Order By p.ProductCode, p.ProductName "
                Return dbUtil.List(strSQL, objCnn)
            Case Else
                Return New DataTable
        End Select
    End Function

    ''' <summary>
    ''' Returns receipt timing from OrderTransactionTimeDetail. ViewSaleReportBy.ByDay gives one row
    ''' per receipt with its raw timestamps and three derived durations in seconds; any other value
    ''' gives per-shop, per-day sums of those durations plus a receipt count for averaging. Only
    ''' receipts with a nonzero ReceiptID in SALE, COMMIT or REFUND status are read.
    ''' </summary>
    Public Shared Function ReceiptProcessTime_CreateProcessTimeReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                              ByVal startDate As String, ByVal endDate As String, _
                                                              ByVal groupOfShopID As String, _
                                                              ByVal langID As Integer, _
                                                              ByVal viewSaleReportType As ViewSaleReportBy, _
                                                              ByVal reportID As Integer) As DataTable
        Dim strCon As String = ""
        If groupOfShopID <> "" Then
            strCon = strCon & " AND ot.ShopID IN (" & groupOfShopID & ") "
        End If
        ' The three statuses are joined with ", " into one IN list.
        Dim strTransIn As String = TransactionStatus.SALE & ", " & _
                TransactionStatus.COMMIT & ", " & _
                TransactionStatus.REFUND
        strCon = strCon & " AND ot.TransactionStatusID IN (" & strTransIn & ") "

        ' Empty dates leave that end of the SaleDate range open, as in the redemption report.
        If startDate <> "" Then
            strCon = strCon & " AND ot.SaleDate >= " & startDate & " "
        End If
        If endDate <> "" Then
            strCon = strCon & " AND ot.SaleDate < " & endDate & " "
        End If

        Dim strSQL As String
        Select Case viewSaleReportType
            Case ViewSaleReportBy.ByDay
                ' TotalBillTime runs from the first order to the last finished order, OrderTime
                ' from the first order to payment, ProcessTime from the first send to the kitchen
                ' display to the last finished order. An order at 12:00:00 paid at 12:25:30 gives
                ' OrderTime 1530. The document header is joined in LanguageType.THAI through the
                ' closing computer, and an outer join keeps receipts without a header.
                strSQL = "Select ot.TransactionID, ot.ComputerID, ot.ReceiptPayPrice, ot.TransactionStatusID, ot.ReceiptTotalAmount, dt.DocumentTypeHeader, " & _
                    " ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, ot.SaleDate, ot.ShopID, pl.ProductLevelCode, pl.ProductLevelName, ott.OpenTime, ott.PaidTime, " & _
                    " ott.FirstOrderTime, ott.FirstSendToKDSTime, ott.FirstFinishOrderTime, ott.LastFinishOrderTime, " & _
                    " TIMESTAMPDIFF(SECOND, ott.FirstOrderTime, ott.LastFinishOrderTime) as TotalBillTime, " & _
                    " TIMESTAMPDIFF(SECOND, ott.FirstOrderTime, ott.PaidTime) as OrderTime, " & _
                    " TIMESTAMPDIFF(SECOND, ott.FirstSendToKDSTime, ott.LastFinishOrderTime) as ProcessTime " & _
                    "From OrderTransaction ot INNER JOIN OrderTransactionTimeDetail ott ON ot.TransactionID = ott.TransactionID AND ot.ComputerID = ott.ComputerID " & _
                    " INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                    " LEFT OUTER JOIN DocumentType dt ON dt.DocumentTypeID = ot.DocType AND dt.LangID = " & LanguageType.THAI & " AND dt.ComputerID = ot.CloseComputerID " & _
                    "Where ot.ReceiptID <> 0 " & strCon & _
                    " Order By pl.ProductLevelCode, pl.ProductLevelName, dt.DocumentTypeHeader, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID "

            Case Else
                ' Each SUM skips receipts where one of its two timestamps is empty, while Count(*)
                ' counts every receipt, so dividing a sum by NoReceipt counts such receipts as
                ' zero time.
                strSQL = "Select ot.ShopID, pl.ProductLevelCode, pl.ProductLevelName, ot.SaleDate, " & _
                    " SUM(TIMESTAMPDIFF(SECOND, ott.FirstOrderTime, ott.LastFinishOrderTime)) as TotalBillTime, " & _
                    " SUM(TIMESTAMPDIFF(SECOND, ott.FirstOrderTime, ott.PaidTime)) as OrderTime, " & _
                    " SUM(TIMESTAMPDIFF(SECOND, ott.FirstSendToKDSTime, ott.LastFinishOrderTime)) as ProcessTime, " & _
                    " Count(*) as NoReceipt " & _
                    "From OrderTransaction ot INNER JOIN OrderTransactionTimeDetail ott ON ot.TransactionID = ott.TransactionID AND ot.ComputerID = ott.ComputerID " & _
                    " INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                    "Where ot.ReceiptID <> 0 " & strCon & _
                    " Group By ot.ShopID, pl.ProductLevelCode, pl.ProductLevelName, ot.SaleDate Order By ProductLevelCode, ProductLevelName, SaleDate "
        End Select

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns per-day sales by custom product column groups for the listed shops, with side tables
    ''' for the column layout, department detail, general receipt totals, other income and
    ''' comparison columns. groupOfShopID is pasted into IN (...) with no empty check, so it must
    ''' hold at least one shop ID. Only SALE transactions with a nonzero ReceiptID are summed.
    ''' </summary>
    Friend Shared Function Rensavio_Paste_SummarySaleReportByGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                     ByRef dtSaleGroupColumnData As DataTable, _
                                     ByRef dtSaleDeptColumnData As DataTable, _
                                     ByRef dtSaleDeptData As DataTable, _
                                     ByRef dtSummaryData As DataTable, _
                                     ByRef dtOtherIncomeType As DataTable, _
                                     ByRef dtOtherIncomeDetail As DataTable, ByRef dtCompareSaleGroupColumn As DataTable, _
                                     ByVal StartDate As String, ByVal EndDate As String, ByVal groupOfShopID As String, ByVal staffRoleID As Integer, ByVal LangID As Integer) As DataTable
        Dim strSQL As String
        Dim strOrderStatusIn As String = OrderDetailStatus.NO_STATUS & ", " & OrderDetailStatus.SERVICE_CHARGE
        ' Called first with the same staff role, order statuses, shops and dates, ahead of the
        ' queries below that read Summary_ProductReport.
        PreGenSQL.PrepareSummaryDataForCreateSaleReport(dbUtil, objCnn, staffRoleID, strOrderStatusIn, groupOfShopID, StartDate, EndDate)

        ' The literal ColumnType list is reused in both layout queries and in the final sales
        ' query, so all three work on the same set of column types.
        Dim strProductGroupColumnType As String = "2, 3, 1"
        strSQL = "Select * From CustomReport_MappingProductGroup Where ColumnType IN (" & strProductGroupColumnType & ") " & _
            "Order By ColumnType, Ordering "
        dtSaleGroupColumnData = dbUtil.List(strSQL, objCnn)
        ' Departments are listed only for mapped groups flagged DisplayProductDeptDetail = 1, in
        ' their Ordering sequence.
        strSQL = "Select pd.* From CustomReport_MappingProductGroup pg, CustomReport_MappingProductDept pd " & _
            "Where pg.ColumnType IN (" & strProductGroupColumnType & ") AND pg.NewProductGroupID = pd.NewProductGroupID AND " & _
            "pg.DisplayProductDeptDetail = 1 Order By pd.Ordering "
        dtSaleDeptColumnData = dbUtil.List(strSQL, objCnn)

        ' The comparison column layout is read whole, in Ordering sequence, with no filter.
        strSQL = "Select * From CustomReport_PasteCompareSaleGroupColumn Order By Ordering "
        dtCompareSaleGroupColumn = dbUtil.List(strSQL, objCnn)

        Dim strTransIn As String = TransactionStatus.SALE
        Dim strOrderStatusIn2 As String = "2, 1, 5"

        ' Get General Data for Report
        strSQL = "Select pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, ot.ShopID, ot.SaleDate, " & _
                " Year(ot.SaleDate) as SaleYear, Month(ot.SaleDate) as SaleMonth, Day(ot.SaleDate) as SaleDay, " & _
                "Sum(ot.ServiceCharge) as ServiceCharge, " & _
                " Sum(ot.ServiceChargeVAT) as ServiceChargeVAT, Sum(ot.TransactionVAT) as TransactionVAT, Sum(ot.TransactionExcludeVAT) as TransactionExcludeVAT, " & _
                " Sum(OtherIncome) as OtherIncome, Sum(OtherIncomeVAT) as OtherIncomeVAT, Sum(ReceiptSalePrice) as ReceiptSalePrice, Sum(ReceiptPayPrice) as ReceiptPayPrice, " & _
                " Sum(ReceiptDiscount) as ReceiptDiscount, Sum(ReceiptTotalAmount) as ReceiptTotalAmount, Count(*) as NoReceipt, Sum(NoCustomer) as NoCustomer " & _
                "From OrderTransaction ot, ProductLevel pl " & _
                "Where ShopID IN (" & groupOfShopID & ") AND TransactionStatusID IN (" & strTransIn & ") AND ReceiptID <> 0 AND ot.ShopID = pl.ProductLevelID AND " & _
                " ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " " & _
                "Group By pl.ProductLevelCode, pl.ProductLevelName, ot.ShopID, ot.SaleDate Order By ProductLevelCode, SaleDate "
        ' One row per shop and sale date with summed service charge, VAT, other income, sale, pay,
        ' discount and item totals, plus the receipt and customer counts.
        dtSummaryData = dbUtil.List(strSQL, objCnn)

        ' Other Income Detail
        strSQL = "Select oit.IncomeTypeID, oit.IncomeCode As IncomeName, Count(*) as NoRow " & _
                "From OrderTransaction ot, OrderTransactionOtherIncomeDetail oic, OtherIncomeType oit " & _
                "Where ot.TransactionID = oic.TransactionID AND ot.ComputerID = oic.ComputerID AND " & _
                "oic.IncomeTypeID = oit.IncomeTypeID AND " & _
                " oic.IncomeStatus = 1 AND ot.ShopID IN (" & groupOfShopID & ") AND ot.TransactionStatusID IN (" & strTransIn & ") AND " & _
                " ot.ReceiptID <> 0 AND ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " " & _
                "Group By oit.IncomeTypeID, oit.IncomeCode Order By oit.IncomeTypeID "
        ' The first query lists only income types that occur in the range, so the detail query is
        ' skipped when there are none.
        dtOtherIncomeType = dbUtil.List(strSQL, objCnn)
        If dtOtherIncomeType.Rows.Count = 0 Then
            ' With no income types dtOtherIncomeDetail is an empty DataTable with no columns, and
            ' the caller must check before reading income columns.
            dtOtherIncomeDetail = New DataTable
        Else
            ' Income and income VAT are summed per shop, day and income type, limited to
            ' OrderTransactionOtherIncomeDetail rows with IncomeStatus 1.
            strSQL = "Select pl.ProductLevelCode, pl.ProductLevelName, ot.ShopID, ot.SaleDate, Year(ot.SaleDate) as SaleYear, Month(ot.SaleDate) as SaleMonth, " & _
                " Day(ot.SaleDate) as SaleDay,oit.IncomeTypeID, oit.IncomeCode As IncomeName, " & _
                " Sum(oic.Income) as Income, Sum(oic.IncomeVAT) as IncomeVAT " & _
                "From OrderTransaction ot, OrderTransactionOtherIncomeDetail oic, OtherIncomeType oit, ProductLevel pl " & _
                "Where ot.TransactionID = oic.TransactionID AND ot.ComputerID = oic.ComputerID AND " & _
                "oic.IncomeTypeID = oit.IncomeTypeID AND " & _
                " oic.IncomeStatus = 1 AND ot.ShopID IN (" & groupOfShopID & ") AND ot.TransactionStatusID IN (" & strTransIn & ") AND " & _
                " ot.ReceiptID <> 0 AND ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND " & _
                "ot.ShopID = pl.ProductLevelID " & _
                "Group By pl.ProductLevelCode, pl.ProductLevelName, ot.ShopID, ot.SaleDate, oit.IncomeTypeID, oit.IncomeCode Order By ProductLevelCode, SaleDate, IncomeTypeID  "
            dtOtherIncomeDetail = dbUtil.List(strSQL, objCnn)
        End If

        ' Department detail covers only products whose department maps to a group with ColumnType
        ' 1 and DisplayProductDeptDetail = 1, through inner joins. A department with no
        ' NewProductDeptID mapping is reported as 0 by the IF, so its sales still show under the
        ' group.
        strSQL = "Select ot.ShopID, ot.SaleDate, Year(ot.SaleDate) as SaleYear, Month(ot.SaleDate) as SaleMonth, Day(ot.SaleDate) as SaleDay, " & _
            " mp.NewProductGroupID as NewProductGroupID, IF (pd.NewProductDeptID IS NULL, 0, pd.NewProductDeptID) as NewProductDeptID, " & _
            " ot.VATType, ot.VATPercent, " & _
            " Sum(Amount) as Amount, Sum(TotalRetailPrice) as TotalRetailPrice, Sum(SalePrice) as SalePrice " & _
            "From Summary_ProductReport ot INNER JOIN Products p ON ot.ProductID = p.ProductID " & _
            " INNER JOIN CustomReport_MappingProductGroupDetail pg ON p.ProductDeptID = pg.ProductDeptID " & _
            " INNER JOIN CustomReport_MappingProductGroup mp ON pg.NewProductGroupID = mp.NewProductGroupID AND " & _
            " mp.ColumnType = 1 AND mp.DisplayProductDeptDetail = 1 " & _
            " LEFT OUTER JOIN CustomReport_MappingProductDeptDetail pd ON pd.ProductDeptID = p.ProductDeptID " & _
            "Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID IN (" & groupOfShopID & ") AND " & _
            " ot.TransactionStatusID IN (" & strTransIn & ") AND ot.OrderStatusID IN (" & strOrderStatusIn2 & ") " & _
            "Group By ot.ShopID, ot.SaleDate, mp.NewProductGroupID, pd.NewProductDeptID, ot.VATType, ot.VATPercent Order By ShopID, SaleDate "
        dtSaleDeptData = dbUtil.List(strSQL, objCnn)

        ' The main result sums quantities and prices per shop, day, column type, mapped group, VAT
        ' type and VAT percent. The mp.ColumnType condition in Where keeps only products whose
        ' department maps to a group of the listed column types.
        strSQL = "Select ot.ShopID, ot.SaleDate, Year(ot.SaleDate) as SaleYear, Month(ot.SaleDate) as SaleMonth, Day(ot.SaleDate) as SaleDay, " & _
            " IF (mp.ColumnType IS NULL, 0, mp.ColumnType) as ColumnType, IF (pg.NewProductGroupID IS NULL, 0, pg.NewProductGroupID) as NewProductGroupID, " & _
            " ot.VATType, ot.VATPercent, " & _
            " Sum(Amount) as Amount, Sum(TotalRetailPrice) as TotalRetailPrice, Sum(SalePrice) as SalePrice " & _
            "From Summary_ProductReport ot LEFT OUTER JOIN Products p ON ot.ProductID = p.ProductID " & _
            " LEFT OUTER JOIN CustomReport_MappingProductGroupDetail pg ON p.ProductDeptID = pg.ProductDeptID " & _
            " LEFT OUTER JOIN CustomReport_MappingProductGroup mp ON pg.NewProductGroupID = mp.NewProductGroupID " & _
            "Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID IN (" & groupOfShopID & ") AND " & _
            " ot.TransactionStatusID IN (" & strTransIn & ") AND ot.OrderStatusID IN (" & strOrderStatusIn2 & ") AND mp.ColumnType IN (" & strProductGroupColumnType & ") " & _
            "Group By ot.ShopID, ot.SaleDate, mp.ColumnType, pg.NewProductGroupID, ot.VATType, ot.VATPercent Order By ShopID, SaleDate "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns per-day sales split by sale mode and by dine-in or take-away product groups for the
    ''' listed shops, with the group layout, receipt totals per sale mode and other income returned
    ''' through ByRef tables. The shop list is pasted into IN (...) without an empty check, so it
    ''' must hold at least one ID. Sales rows come from Export_Sale_OrderTransaction and
    ''' Export_Sale_OrderDetail.
    ''' </summary>
    Friend Shared Function Rensavio_Cyteren_SummarySaleReportByGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                     ByRef dtSaleGroupColumnData As DataTable, _
                                     ByRef dtSummaryDataBySaleMode As DataTable, _
                                     ByRef dtOtherIncomeType As DataTable, _
                                     ByRef dtOtherIncomeDetail As DataTable, _
                                     ByVal StartDate As String, ByVal EndDate As String, ByVal groupOfShopID As String, ByVal staffRoleID As Integer, ByVal LangID As Integer) As DataTable
        Dim strSQL As String
        ' Called first with PreGenSQL.SUMMARY_EXPORTSALE and the same shops and dates, ahead of
        ' the queries below.
        PreGenSQL.PrepareSummaryDataForCreateSaleReport(dbUtil, objCnn, staffRoleID, PreGenSQL.SUMMARY_EXPORTSALE, groupOfShopID, StartDate, EndDate)

        ' Only the FOOD_BY_DINE_IN and FOOD_BY_TAKE_AWAY column types are listed in the layout.
        Dim strProductGroupColumnType As String = ProductGroupColumnType.FOOD_BY_DINE_IN & ", " & _
                ProductGroupColumnType.FOOD_BY_TAKE_AWAY
        strSQL = "Select * From CustomReport_MappingProductGroup Where ColumnType IN (" & strProductGroupColumnType & ") " & _
            "Order By ColumnType, Ordering "
        dtSaleGroupColumnData = dbUtil.List(strSQL, objCnn)

        Dim strTransIn As String = TransactionStatus.SALE
        Dim strOrderStatusIn2 As String = "2, 1, 5"

        ' Get General Data for Report
        strSQL = "Select pl.ProductLevelCode as ShopCode, pl.ProductLevelName as ShopName, ot.ShopID, ot.SaleDate, " & _
                " Year(ot.SaleDate) as SaleYear, Month(ot.SaleDate) as SaleMonth, Day(ot.SaleDate) as SaleDay, ot.SaleMode, " & _
                "Sum(ot.ServiceCharge) as ServiceCharge, " & _
                " Sum(ot.ServiceChargeVAT) as ServiceChargeVAT, Sum(ot.TransactionVAT) as TransactionVAT, Sum(ot.TransactionExcludeVAT) as TransactionExcludeVAT, " & _
                " Sum(OtherIncome) as OtherIncome, Sum(OtherIncomeVAT) as OtherIncomeVAT, Sum(ReceiptSalePrice) as ReceiptSalePrice, Sum(ReceiptPayPrice) as ReceiptPayPrice, " & _
                " Sum(ReceiptDiscount) as ReceiptDiscount, Sum(ReceiptTotalAmount) as ReceiptTotalAmount, Count(*) as NoReceipt, Sum(NoCustomer) as NoCustomer " & _
                "From OrderTransaction ot, ProductLevel pl " & _
                "Where ShopID IN (" & groupOfShopID & ") AND TransactionStatusID IN (" & strTransIn & ") AND ReceiptID <> 0 AND ot.ShopID = pl.ProductLevelID AND " & _
                " ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " " & _
                "Group By pl.ProductLevelCode, pl.ProductLevelName, ot.ShopID, ot.SaleDate, ot.SaleMode Order By ProductLevelCode, SaleDate, SaleMode "
        ' Same receipt totals as the other group report, but with ot.SaleMode in the grouping and
        ' ordering, giving one row per shop, day and sale mode.
        dtSummaryDataBySaleMode = dbUtil.List(strSQL, objCnn)

        ' Other Income Detail
        strSQL = "Select oit.IncomeTypeID, oit.IncomeCode As IncomeName, Count(*) as NoRow " & _
                "From OrderTransaction ot, OrderTransactionOtherIncomeDetail oic, OtherIncomeType oit " & _
                "Where ot.TransactionID = oic.TransactionID AND ot.ComputerID = oic.ComputerID AND " & _
                "oic.IncomeTypeID = oit.IncomeTypeID AND " & _
                " oic.IncomeStatus = 1 AND ot.ShopID IN (" & groupOfShopID & ") AND ot.TransactionStatusID IN (" & strTransIn & ") AND " & _
                " ot.ReceiptID <> 0 AND ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " " & _
                "Group By oit.IncomeTypeID, oit.IncomeCode Order By oit.IncomeTypeID "
        dtOtherIncomeType = dbUtil.List(strSQL, objCnn)
        ' Income detail is queried only when at least one income type occurs; otherwise an empty
        ' DataTable with no columns is returned.
        If dtOtherIncomeType.Rows.Count = 0 Then
            dtOtherIncomeDetail = New DataTable
        Else
            strSQL = "Select pl.ProductLevelCode, pl.ProductLevelName, ot.ShopID, ot.SaleDate, Year(ot.SaleDate) as SaleYear, Month(ot.SaleDate) as SaleMonth, " & _
                " Day(ot.SaleDate) as SaleDay,oit.IncomeTypeID, oit.IncomeCode As IncomeName, " & _
                " Sum(oic.Income) as Income, Sum(oic.IncomeVAT) as IncomeVAT " & _
                "From OrderTransaction ot, OrderTransactionOtherIncomeDetail oic, OtherIncomeType oit, ProductLevel pl " & _
                "Where ot.TransactionID = oic.TransactionID AND ot.ComputerID = oic.ComputerID AND " & _
                "oic.IncomeTypeID = oit.IncomeTypeID AND " & _
                " oic.IncomeStatus = 1 AND ot.ShopID IN (" & groupOfShopID & ") AND ot.TransactionStatusID IN (" & strTransIn & ") AND " & _
                " ot.ReceiptID <> 0 AND ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND " & _
                "ot.ShopID = pl.ProductLevelID " & _
                "Group By pl.ProductLevelCode, pl.ProductLevelName, ot.ShopID, ot.SaleDate, oit.IncomeTypeID, oit.IncomeCode Order By ProductLevelCode, SaleDate, IncomeTypeID  "
            dtOtherIncomeDetail = dbUtil.List(strSQL, objCnn)
        End If


        Dim strCondJoin As String = " AND (((mp.ColumnType = " & ProductGroupColumnType.FOOD_BY_DINE_IN & " OR mp.ColumnType IS NULL) AND " & _
                  "  od.SaleMode = 2) " & _
                  " OR ((mp.ColumnType = " & ProductGroupColumnType.FOOD_BY_TAKE_AWAY & " OR mp.ColumnType IS NULL) AND " & _
                  "   od.SaleMode <> 2)) "

        strSQL = "Select od.ShopID, od.SaleDate, Year(od.SaleDate) as SaleYear, Month(od.SaleDate) as SaleMonth, Day(od.SaleDate) as SaleDay, " & _
            " IF (mp.ColumnType IS NULL, 0, mp.ColumnType) as ColumnType, IF (pg.NewProductGroupID IS NULL, 0, pg.NewProductGroupID) as NewProductGroupID, " & _
            " od.SaleMode, od.VATType, Count(Distinct od.TransactionID, od.ComputerID) as NoBill, " & _
            " Sum(Amount) as Amount, Sum(od.SalePriceBeforeVAT) as SalePriceBeforeVAT, Sum(od.SalePriceVAT) as SalePriceVAT, Sum(od.SalePrice) as SalePrice, " & _
            " Sum(DiscountPriceBeforeVAT) as DiscountPriceBeforeVAT, Sum(DiscountPriceVAT) as DiscountPriceVAT, Sum(DiscountPrice) as DiscountPrice, " & _
            " Sum(od.TotalRetailPriceBeforeVAT) as TotalRetailPriceBeforeVAT, Sum(od.TotalRetailPriceVAT) as TotalRetailPriceVAT, " & _
            " Sum(od.TotalRetailPrice) as TotalRetailPrice, Sum(od.ServiceChargeBeforeVAT) as ServiceChargeBeforeVAT, " & _
            " Sum(od.ServiceChargeVAT) as ServiceChargeVAT, Sum(od.ServiceCharge) as ServiceCharge  " & _
            "From Export_Sale_OrderDetail od LEFT OUTER JOIN Products p ON od.ProductID = p.ProductID " & _
            " LEFT OUTER JOIN CustomReport_MappingProductGroupDetail pg ON p.ProductDeptID = pg.ProductDeptID " & _
            " LEFT OUTER JOIN CustomReport_MappingProductGroup mp ON pg.NewProductGroupID = mp.NewProductGroupID AND " & _
            " mp.ColumnType IN (" & strProductGroupColumnType & ") Where od.SaleDate >= " & StartDate & " AND od.SaleDate < " & EndDate & " AND od.ShopID IN (" & groupOfShopID & ") AND " & _
            " od.OrderStatusID IN (" & strOrderStatusIn2 & ") " & strCondJoin & _
            "Group By od.ShopID, od.SaleDate, mp.ColumnType, pg.NewProductGroupID, od.VATType, od.SaleMode Order By ShopID, SaleDate "
        ' Two halves joined by UNION: lines with SaleMode 2 look up their department in the
        ' FOOD_BY_DINE_IN mapping, all other lines in the FOOD_BY_TAKE_AWAY mapping. Each mapping
        ' is pre-filtered in a derived table before the outer join, so an unmapped product stays
        ' in the result with ColumnType 0 and NewProductGroupID 0. SaleMode is selected, and the
        ' halves use SaleMode = 2 and SaleMode <> 2, so no row of one half can equal a row of the
        ' other and UNION removes nothing across them; the final Order By sorts the combined rows.
        strSQL = "Select od.ShopID, od.SaleDate, Year(od.SaleDate) as SaleYear, Month(od.SaleDate) as SaleMonth, Day(od.SaleDate) as SaleDay, " & _
            " IF (mp.ColumnType IS NULL, 0, mp.ColumnType) as ColumnType, IF (mp.NewProductGroupID IS NULL, 0, mp.NewProductGroupID) as NewProductGroupID, " & _
            " od.SaleMode, od.VATType, Count(Distinct od.TransactionID, od.ComputerID) as NoBill, " & _
            " Sum(od.Amount) as Amount, Sum(od.SalePriceBeforeVAT) as SalePriceBeforeVAT, Sum(od.SalePriceVAT) as SalePriceVAT, Sum(od.SalePrice) as SalePrice, " & _
            " Sum(od.DiscountPriceBeforeVAT) as DiscountPriceBeforeVAT, Sum(od.DiscountPriceVAT) as DiscountPriceVAT, Sum(od.DiscountPrice) as DiscountPrice, " & _
            " Sum(od.TotalRetailPriceBeforeVAT) as TotalRetailPriceBeforeVAT, Sum(od.TotalRetailPriceVAT) as TotalRetailPriceVAT, " & _
            " Sum(od.TotalRetailPrice) as TotalRetailPrice, Sum(od.ServiceChargeBeforeVAT) as ServiceChargeBeforeVAT, " & _
            " Sum(od.ServiceChargeVAT) as ServiceChargeVAT, Sum(od.ServiceCharge) as ServiceCharge  " & _
            "From Export_Sale_OrderTransaction ot INNER JOIN Export_Sale_OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
            " LEFT OUTER JOIN Products p ON od.ProductID = p.ProductID " & _
            " LEFT OUTER JOIN (Select mp.ColumnType, mp.NewProductGroupID, pg.ProductDeptID  " & _
            "      From CustomReport_MappingProductGroupDetail pg, CustomReport_MappingProductGroup mp  " & _
            "      Where pg.NewProductGroupID = mp.NewProductGroupID AND mp.ColumnType IN (" & ProductGroupColumnType.FOOD_BY_DINE_IN & ")) mp  " & _
            "ON mp.ProductDeptID = p.ProductDeptID Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID IN (" & groupOfShopID & ") AND " & _
            " ot.TransactionStatusID IN (" & strTransIn & ") AND od.OrderStatusID IN (" & strOrderStatusIn2 & ") AND " & _
            " od.SaleMode = 2" & _
            " Group By od.ShopID, od.SaleDate, mp.ColumnType, mp.NewProductGroupID, od.VATType, od.SaleMode " & _
            " UNION Select od.ShopID, od.SaleDate, Year(od.SaleDate) as SaleYear, Month(od.SaleDate) as SaleMonth, Day(od.SaleDate) as SaleDay, " & _
            " IF (mp.ColumnType IS NULL, 0, mp.ColumnType) as ColumnType, IF (mp.NewProductGroupID IS NULL, 0, mp.NewProductGroupID) as NewProductGroupID, " & _
            " od.SaleMode, od.VATType, Count(Distinct od.TransactionID, od.ComputerID) as NoBill, " & _
            " Sum(od.Amount) as Amount, Sum(od.SalePriceBeforeVAT) as SalePriceBeforeVAT, Sum(od.SalePriceVAT) as SalePriceVAT, Sum(od.SalePrice) as SalePrice, " & _
            " Sum(od.DiscountPriceBeforeVAT) as DiscountPriceBeforeVAT, Sum(od.DiscountPriceVAT) as DiscountPriceVAT, Sum(od.DiscountPrice) as DiscountPrice, " & _
            " Sum(od.TotalRetailPriceBeforeVAT) as TotalRetailPriceBeforeVAT, Sum(od.TotalRetailPriceVAT) as TotalRetailPriceVAT, " & _
            " Sum(od.TotalRetailPrice) as TotalRetailPrice, Sum(od.ServiceChargeBeforeVAT) as ServiceChargeBeforeVAT, " & _
            " Sum(od.ServiceChargeVAT) as ServiceChargeVAT, Sum(od.ServiceCharge) as ServiceCharge  " & _
            "From Export_Sale_OrderTransaction ot INNER JOIN Export_Sale_OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
            " LEFT OUTER JOIN Products p ON od.ProductID = p.ProductID " & _
            " LEFT OUTER JOIN (Select mp.ColumnType, mp.NewProductGroupID, pg.ProductDeptID  " & _
            "      From CustomReport_MappingProductGroupDetail pg, CustomReport_MappingProductGroup mp  " & _
            "      Where pg.NewProductGroupID = mp.NewProductGroupID AND mp.ColumnType IN (" & ProductGroupColumnType.FOOD_BY_TAKE_AWAY & ")) mp  " & _
            "ON mp.ProductDeptID = p.ProductDeptID " & _
            "Where ot.SaleDate >= " & StartDate & " AND ot.SaleDate < " & EndDate & " AND ot.ShopID IN (" & groupOfShopID & ") AND " & _
            " ot.TransactionStatusID IN (" & strTransIn & ") AND od.OrderStatusID IN (" & strOrderStatusIn2 & ") AND " & _
            " od.SaleMode <> 2" & _
            " Group By od.ShopID, od.SaleDate, mp.ColumnType, mp.NewProductGroupID, od.VATType, od.SaleMode Order By ShopID, SaleDate "
        ' NoBill in each row counts distinct TransactionID and ComputerID pairs within that group,
        ' so one bill spread over two groups is counted in both.
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns one row per receipt and voucher type paid by voucher, for SALE and REFUND_VOID
    ''' transactions in the date range, with the summed promotion discount tied to that voucher.
    ''' </summary>
    Public Shared Function IxlaZo_Redeem_GetReportData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                         ByVal groupOfShopID As String, ByVal groupOfIxlaZoVoucherTypeID As String, _
                                                         ByVal startDate As String, ByVal endDate As String, ByVal langID As Integer) As DataTable
        Dim strSQL As String
        Dim strCon As String = ""
        If groupOfShopID <> "" Then
            strCon &= " AND ot.ShopID IN (" & groupOfShopID & ") "
        End If
        If groupOfIxlaZoVoucherTypeID <> "" Then
            strCon &= " AND pv.VoucherTypeID IN (" & groupOfIxlaZoVoucherTypeID & ") "
        End If
        strCon &= " AND ot.SaleDate >= " & startDate & " AND ot.SaleDate < " & endDate
        Dim strTransIn As String = TransactionStatus.SALE & ", " & TransactionStatus.REFUND_VOID
        ' DocumentType is matched through the closing computer for DAILY_TRANSACTION receipts and
        ' through the shop for other document types, as an outer join so a missing header keeps
        ' the row. Discount rows match on voucher type as LinkID and VoucherID; because that join
        ' is outer, a voucher without discount rows still yields DiscountCount 1 and an empty
        ' DiscountPrice.
        strSQL = "Select ot.TransactionID, ot.ComputerID, pl.ProductLevelCode, pl.ProductLevelName, ot.ShopID, ot.DocType, " & _
                " dt.DocumentTypeHeader, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, " & _
                " ot.SaleDate, ot.TransactionStatusID, ot.ReceiptSalePrice, pv.ReferenceNo, vd.VoucherTypeName, pv.VoucherTypeID, " & _
                " Sum(opd.DiscountPrice) as DiscountPrice, Count(*) as DiscountCount " & _
                "From OrderTransaction ot LEFT OUTER JOIN DocumentType dt ON ot.DocType = dt.DocumentTypeID AND dt.LangID = " & langID & " AND " & _
                " ((ot.DocType = " & DocumentType.DAILY_TRANSACTION & " AND ot.CloseComputerID = dt.ComputerID) OR " & _
                " (ot.DocType <> " & DocumentType.DAILY_TRANSACTION & " AND ot.ShopID = dt.ShopID)) " & _
                " INNER JOIN PayByVoucher pv ON ot.TransactionID = pv.TransactionID AND ot.ComputerID = pv.ComputerID " & _
                " INNER JOIN VoucherDetail vd ON pv.VoucherTypeID = vd.VoucherTypeID " & _
                " INNER JOIN ProductLevel pl ON ot.ShopID = pl.ProductLevelID " & _
                " LEFT OUTER JOIN OrderPromotionDiscountDetail opd ON pv.TransactionID = opd.TransactionID AND pv.ComputerID = opd.ComputerID AND " & _
                " pv.VoucherTypeID = opd.LinkID AND pv.VoucherID = opd.VoucherID " & _
                "Where ot.TransactionStatusID IN (" & strTransIn & ") " & strCon & " " & _
                "Group By ot.TransactionID, ot.ComputerID, pl.ProductLevelCode, pl.ProductLevelName, ot.ShopID, ot.DocType, dt.DocumentTypeHeader, " & _
                " ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, " & _
                " ot.SaleDate, ot.TransactionStatusID, ot.ReceiptSalePrice, pv.ReferenceNo, vd.VoucherTypeName, pv.VoucherTypeID " & _
                " Order By ProductLevelCode, ProductLevelName, VoucherTypeName, SaleDate, DocumentTypeHeader, ReceiptYear, ReceiptMonth, ReceiptID "

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns voucher-star payments from EDC, either per payment row when displayByReceipt is True
    ''' or summed per shop, or per shop and day, from Summary_PaymentReport. dtBZBPayType always
    ''' lists the pay types that occur so the caller can build columns. The shop list is pasted into
    ''' IN (...) without an empty check, so it must hold at least one ID.
    ''' </summary>
    Public Shared Function IxlaZo_SaleReport_GetReportData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                             ByVal groupOfShopID As String, ByVal startDate As String, _
                                                             ByVal endDate As String, ByVal langID As Integer, _
                                                             ByVal displayByReceipt As Boolean, ByVal isGroupByShop As Boolean, _
                                                             ByRef dtBZBPayType As DataTable) As DataTable

        ' Called first with staff role 1, PreGenSQL.SUMMARY_PAYMENT and the same shops and dates,
        ' ahead of the queries that read Summary_PaymentReport.
        PreGenSQL.PrepareSummaryDataForCreateSaleReport(dbUtil, objCnn, 1, PreGenSQL.SUMMARY_PAYMENT, groupOfShopID, startDate, endDate)

        Dim strSQL As String
        ' A pay type is listed when it appears as either PayTypeID or OriginalPayTypeID of a
        ' summary row with IsFromEDC equal to PayPropertyType.VOUCHER_STARS; Distinct keeps one
        ' row per type.
        strSQL = "Select Distinct pt.TypeID as PayTypeID, pt.DisplayName as PayTypeName " & _
            "From Summary_PaymentReport s, PayType pt " & _
            "Where s.ShopID IN (" & groupOfShopID & ") AND s.SaleDate >= " & startDate & " AND " & _
            "s.SaleDate < " & endDate & " AND " & _
            " (s.PayTypeID = pt.TypeID OR s.OriginalPayTypeID = pt.TypeID) AND s.IsFromEDC = " & PayPropertyType.VOUCHER_STARS & _
            " Order By PayTypeID "
        dtBZBPayType = dbUtil.List(strSQL, objCnn)

        Dim strTransIn As String
        If displayByReceipt Then
            strTransIn = TransactionStatus.SALE & ", " & _
                    TransactionStatus.REFUND_VOID & ", " & _
                    TransactionStatus.COMMIT & ", " & _
                    TransactionStatus.REFUND & ", " & _
                    TransactionStatus.REFUND_INVENTORY & ", " & _
                    TransactionStatus.REFUND_CANCEL_RECEIPT
            ' Per-payment rows take receipts in SALE or REFUND_VOID status only.
            strTransIn = TransactionStatus.SALE & ", " & TransactionStatus.REFUND_VOID
            ' One row per PayDetail line with IsFromEDC equal to VOUCHER_STARS. CardHolderName is
            ' returned as BZBSTransactionID and SmartCardType as OriginalPayTypeID, and
            ' IsAlreadyProcess starts at 0 for the caller to mark rows. The document header is
            ' joined with LangID 2, through the closing computer for daily transactions and
            ' through the shop otherwise.
            strSQL = "Select ot.TransactionID, ot.ComputerID, pl.ProductLevelCode, pl.ProductLevelName, ot.SaleDate, ot.DocType, " & _
                " dt.DocumentTypeHeader, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, ot.ShopID,  " & _
                " pd.PayTypeID, pd.CardHolderName as BZBSTransactionID, pd.SmartCardType as OriginalPayTypeID, pd.Amount as PayPrice, 0 as IsAlreadyProcess " & _
                "From OrderTransaction ot INNER JOIN PayDetail pd ON ot.TransactionID = pd.TransactionID AND ot.ComputerID = pd.ComputerID " & _
                " INNER JOIN ProductLevel pl ON pl.ProductLevelID = ot.ShopID " & _
                " LEFT OUTER JOIN DocumentType dt ON dt.DocumentTypeID = ot.DocType AND dt.LangID = 2 AND " & _
                " ((dt.ComputerID = ot.CloseComputerID AND ot.DocType = " & DocumentType.DAILY_TRANSACTION & ") OR " & _
                " (dt.ShopID = ot.ShopID AND ot.DocType <> " & DocumentType.DAILY_TRANSACTION & ")) " & _
                "Where ot.ShopID IN (" & groupOfShopID & ") AND ot.SaleDate >= " & startDate & " AND ot.SaleDate < " & endDate & " AND " & _
                " pd.IsFromEDC = " & PayPropertyType.VOUCHER_STARS & " AND ot.TransactionStatusID IN (" & strTransIn & ") AND " & _
                " ot.ReceiptID <> 0 " & _
                " Order By ProductLevelCode, SaleDate, DocumentTypeHeader, ReceiptYear, ReceiptMonth, ReceiptID "
            Return dbUtil.List(strSQL, objCnn)
        Else
            If isGroupByShop Then
                ' Summary by shop: one row per shop, PayTypeID and OriginalPayTypeID for the whole
                ' range, with TotalPay summed as PayPrice.
                strSQL = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, s.PayTypeID, s.OriginalPayTypeID, Sum(s.TotalPay) as PayPrice, " & _
                " 0 as IsAlreadyProcess " & _
                "From Summary_PaymentReport s, ProductLevel pl " & _
                "Where s.ShopID = pl.ProductLevelID AND s.ShopID IN (" & groupOfShopID & ") AND " & _
                " s.SaleDate >= " & startDate & " AND s.SaleDate < " & endDate & " AND s.IsFromEDC = " & PayPropertyType.VOUCHER_STARS & " " & _
                "Group By pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, s.PayTypeID, s.OriginalPayTypeID " & _
                " Order By ProductLevelCode, PayTypeID "
            Else
                ' Summary by day: the same sums split by SaleDate, with day, month and year parts
                ' returned for the caller's layout.
                strSQL = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, s.SaleDate, Day(s.SaleDate) as SaleDay, Month(s.SaleDate) as SaleMonth, " & _
                " Year(s.SaleDate) as SaleYear, s.PayTypeID, s.OriginalPayTypeID, Sum(s.TotalPay) as PayPrice, 0 as IsAlreadyProcess " & _
                "From Summary_PaymentReport s, ProductLevel pl " & _
                "Where s.ShopID = pl.ProductLevelID AND s.ShopID IN (" & groupOfShopID & ") AND " & _
                " s.SaleDate >= " & startDate & " AND s.SaleDate < " & endDate & " AND s.IsFromEDC = " & PayPropertyType.VOUCHER_STARS & " " & _
                "Group By pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName, s.SaleDate, Day(s.SaleDate), Month(s.SaleDate), Year(s.SaleDate), " & _
                " s.PayTypeID, s.OriginalPayTypeID " & _
                " Order By ProductLevelCode, SaleDate, PayTypeID "
            End If

            Return dbUtil.List(strSQL, objCnn)
        End If
    End Function

    ''' <summary>
    ''' Returns component products sold inside flexible product sets, and through dtFlexibleProduct
    ''' the totals of the flexible products themselves, optionally split by shop and by sale mode.
    ''' Both queries share the same column, join and order fragments, so their rows line up for the
    ''' caller. The shop list is pasted into IN (...) without an empty check, so it must hold at
    ''' least one ID.
    ''' </summary>
    Public Shared Function ProductDetailInFlexibleSetReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfShopID As String, _
                                                            ByVal startDate As String, ByVal endDate As String, _
                                                            ByVal displayByShop As Boolean, ByVal displayBySaleMode As Boolean, _
                                                            ByVal langID As Integer, ByRef dtFlexibleProduct As DataTable) As DataTable
        ' Called first with staff role 1, PreGenSQL.SUMMARY_FLEXIBLEPRODUCT and the same shops and
        ' dates, ahead of the queries on Summary_FlexibleProductDetail and
        ' Summary_ProductInFlexible.
        PreGenSQL.PrepareSummaryDataForCreateSaleReport(dbUtil, objCnn, 1, PreGenSQL.SUMMARY_FLEXIBLEPRODUCT, groupOfShopID, startDate, endDate)
        Dim storeFields1, storeFields2, productNameField, productNameSelect, displayJoinCon, strSQL, modeJoinCon, modeFieldCon, saleModeOrderCon As String
        storeFields1 = "" : storeFields2 = "" : displayJoinCon = "" : strSQL = ""
        modeJoinCon = "" : modeFieldCon = "" : saleModeOrderCon = ""
        ' displayByShop adds the shop code and name to the select and group lists, the
        ' ProductLevel join and its condition, and puts the shop first in the ordering.
        If displayByShop Then
            storeFields1 &= ", pl.ProductLevelCode, pl.ProductLevelName "
            storeFields2 &= ", pl.ProductLevelCode, pl.ProductLevelName "
            displayJoinCon &= " AND s.ShopID = pl.ProductLevelID "
            modeFieldCon &= " ProductLevelCode, ProductLevelName, "
            modeJoinCon &= ", ProductLevel pl "
        End If
        ' displayBySaleMode adds the SaleMode fields and join and appends SaleMode to the end of
        ' the ordering.
        If displayBySaleMode Then
            storeFields1 &= ", s.SaleMode, sm.SaleModeName, sm.PositionPrefix,sm.PrefixText "
            storeFields2 &= ", s.SaleMode, sm.SaleModeName, sm.PositionPrefix,sm.PrefixText "
            displayJoinCon &= " AND s.SaleMode = sm.SaleModeID "
            saleModeOrderCon &= ", SaleMode "
            modeJoinCon &= ", SaleMode sm "
        End If
        ' The product name column is picked by ProductNameForReport, which runs its own property
        ' query, and is always read from Products under alias p.
        productNameField = "p." & ProductNameForReport(dbUtil, objCnn, langID)
        If displayBySaleMode Then
            ' With sale modes shown, SaleMode 1 keeps the plain name; other modes add PrefixText
            ' before the name when PositionPrefix is 0 and after it otherwise. A prefix "T-" on
            ' "Soup" gives "T-Soup" with PositionPrefix 0 and "SoupT-" otherwise.
            productNameSelect = "IF(s.SaleMode = 1," & productNameField & ",IF(sm.PositionPrefix = 0 ,CONCAT(sm.PrefixText," & productNameField & "), CONCAT(" & productNameField & ",sm.PrefixText))) "
        Else
            productNameSelect = productNameField
        End If

        Dim strTransIn As String = TransactionStatus.SALE & ", " & TransactionStatus.REFUND_VOID
        ' Grouping uses the name column itself while the select uses the prefixed expression; the
        ' sale mode fields are in the grouping whenever the prefix is used, so each group has one
        ' displayed name. Only SALE and REFUND_VOID flexible transactions are counted.
        strSQL = "Select s.FlexibleProductID, p.ProductCode as FlexibleProductCode, " & productNameSelect & " as FlexibleProductName, " & _
                " s.FlexibleOrderStatusID, Sum(s.FlexibleAmount) as FlexibleAmount, Sum(s.FlexibleTotalPrice) as FlexibleTotalPrice, " & _
                " Sum(s.FlexibleSalePrice) as FlexibleSalePrice, Sum(s.FlexibleTotalRetailPrice) as FlexibleTotalRetailPrice " & storeFields1 & _
                "From Summary_FlexibleProductDetail s, Products p " & modeJoinCon & _
                "Where s.SaleDate >= " & startDate & " AND s.SaleDate < " & endDate & " AND s.ShopID IN (" & groupOfShopID & ") AND " & _
                " p.ProductID = s.FlexibleProductID AND s.FlexibleTransactionStatusID IN (" & strTransIn & ") " & displayJoinCon & _
                "Group By s.FlexibleProductID, p.ProductCode, " & productNameField & ", s.FlexibleOrderStatusID " & storeFields2 & _
                "Order By " & modeFieldCon & " FlexibleProductCode, FlexibleProductName " & saleModeOrderCon
        dtFlexibleProduct = dbUtil.List(strSQL, objCnn)

        ' Component rows sum quantities and prices per flexible product and component product, so
        ' the same product inside two different flexible sets stays on separate rows.
        strSQL = "Select s.FlexibleProductID, s.ProductID, p.ProductCode, " & productNameSelect & " as ProductName, " & _
                " s.FlexibleOrderStatusID, Sum(s.Amount) as Amount, Sum(s.TotalPrice) as TotalPrice, Sum(s.TotalRetailPrice) as TotalRetailPrice, " & _
                " Sum(s.SalePrice) as SalePrice " & storeFields1 & _
                "From Summary_ProductInFlexible s, Products p " & modeJoinCon & _
                "Where s.SaleDate >= " & startDate & " AND s.SaleDate < " & endDate & " AND s.ShopID IN (" & groupOfShopID & ") AND " & _
                " p.ProductID = s.ProductID AND s.FlexibleTransactionStatusID IN (" & strTransIn & ") " & displayJoinCon & _
                "Group By s.FlexibleProductID, s.ProductID, p.ProductCode, " & productNameField & ", s.FlexibleOrderStatusID " & storeFields2 & _
                "Order By " & modeFieldCon & " FlexibleProductID, ProductCode, ProductName " & saleModeOrderCon

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists ValueDesign log entries for the listed shops, function types and date range, joined to
    ''' the matching receipt when one exists. groupOfShopID and groupOfFunctionType are pasted into
    ''' IN (...) without an empty check, so each must hold at least one value.
    ''' </summary>
    Public Shared Function ValueDesign_Log_GetReportData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                         ByVal groupOfShopID As String, _
                                                         ByVal startDate As String, ByVal endDate As String, ByVal langID As Integer, _
                                                         ByVal groupOfFunctionType As String, ByVal searchCardNo As String) As DataTable
        Dim strCon As String = ""
        If searchCardNo <> "" Then
            Dim splitCardNo() As String
            ' Card numbers are split on commas and each becomes a quoted, escaped literal: "A1,B2"
            ' gives "'A1', 'B2'" after the last ", " is cut. Entries are not trimmed, so a space
            ' after a comma becomes part of the searched card number.
            splitCardNo = Split(searchCardNo, ",")
            Dim strCardNo As String = ""
            For i = 0 To splitCardNo.Length - 1
                strCardNo = strCardNo & "'" & ReplaceSuitableStringForSQL(splitCardNo(i)) & "', "
            Next
            If strCardNo <> "" Then
                strCon = " AND vl.CardID IN (" & Mid(strCardNo, 1, Len(strCardNo) - 2) & ") "
            End If
        Else
            strCon = ""
        End If
        ' OrderTransaction is joined as an outer join, so log rows with no matching transaction
        ' still appear with empty receipt fields. The document header uses LangID 1, matched
        ' through the closing computer for daily transactions and through the shop otherwise.
        Dim strSQL As String = "Select vl.CardID, vl.SaleDate, vl.UpdateDate, pl.ProductLevelCode, pl.ProductLevelName, " & _
            "vl.Amount, vl.BonusAmount, dt.DocumentTypeHeader, " & _
            " ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, ot.TransactionStatusID, ot.ReceiptPayPrice, ot.ReceiptSalePrice, " & _
            " vl.TransactionID, vl.ComputerID, ot.ShopID, vl.FunctionType, vf.Description " & _
            "From ValueDesign_LogInfo vl INNER JOIN ValueDesign_FunctionType vf ON vl.FunctionType = vf.FunctionType " & _
            " INNER JOIN ProductLevel pl ON pl.ProductLevelID = vl.ShopID " & _
            " LEFT OUTER JOIN OrderTransaction ot ON vl.TransactionID = ot.TransactionID AND vl.ComputerID = ot.ComputerID " & _
            " LEFT OUTER JOIN DocumentType dt ON dt.DocumentTypeID = ot.DocType AND dt.LangID = 1 AND " & _
            " ((dt.ComputerID = ot.CloseComputerID AND ot.DocType = " & DocumentType.DAILY_TRANSACTION & ") OR" & _
            " (dt.ShopID = ot.ShopID AND ot.DocType <> " & DocumentType.DAILY_TRANSACTION & ")) " & _
            "Where vl.SaleDate >= " & startDate & " AND vl.SaleDate < " & endDate & " AND vl.ShopID IN (" & groupOfShopID & ") AND " & _
            " vl.FunctionType IN (" & groupOfFunctionType & ") " & strCon & _
            "Order By vl.CardID, vl.SaleDate, vl.UpdateDate "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns promotion discount amounts per product group for receipts linked to OC Ent groups,
    ''' by payment type or by discount price group, per receipt or per day. Matching receipts are
    ''' staged in one work table, expanded to order lines with their product group in a second, and
    ''' the final query sums discounts from OrderPromotionDiscountDetail; both work tables are
    ''' dropped at the end. If neither group list is given, nothing is staged and the result is
    ''' empty.
    ''' </summary>
    Public Shared Function Rensavio_OCEnt_GetReportData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                       ByVal groupOfShopID As String, _
                                                       ByVal startDate As String, ByVal endDate As String, ByVal langID As Integer, _
                                                       ByVal displayByReceipt As Boolean, ByVal isGroupByShop As Boolean, _
                                                       ByVal ocEntGroupID_Payment As String, ByVal ocEntGroupID_Discount As String, ByRef dtProductGroupColumn As DataTable) As DataTable
        Dim strSQL As String
        ' The suffix joins the current time, formatted with Format, and the connection's
        ' ServerThread, so two reports running on different connections at the same moment build
        ' differently named work tables.
        Dim strID As String = "_" & Format(Now, "ddMMyyyHHmmss")
        strID &= "_" & objCnn.ServerThread

        ' Get Data for OC Ent Transaction
        Dim strTransIn As String = TransactionStatus.SALE & ", " & TransactionStatus.REFUND_VOID
        ' Order lines are expanded only for the literal OrderStatusID values in this list.
        Dim strOrderStatusIn As String = "1, 2, 5"
        strSQL = "Drop Table If Exists OCEntSelectTransaction" & strID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        ' One staged row per receipt and link, holding the receipt header, the link ID and name, a
        ' remark, the OC Ent group and whether the link came from a payment or a discount.
        strSQL = "Create Table If Not Exists OCEntSelectTransaction" & strID & " (ShopID int NOT NULL, SaleDate date NULL, TransactionID int NOT NULL, ComputerID int NOT NULL, " & _
            "DocumentTypeHeader varchar(50), ReceiptYear int,  ReceiptMonth int, ReceiptID int, LinkID int, LinkName varchar(200) NULL, Remark varchar(200) NULL, " & _
            "OCEntGroupID int, ColumnType tinyint); "
        dbUtil.sqlExecute(strSQL, objCnn)
        ' The index on TransactionID and ComputerID serves the join to OrderDetail in the
        ' expansion step.
        strSQL = "ALTER TABLE OCEntSelectTransaction" & strID & " ADD INDEX TransactionIndex (TransactionID, ComputerID);"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Payment links are staged only when ocEntGroupID_Payment is non-empty.
        If ocEntGroupID_Payment <> "" Then
            strSQL = "INSERT INTO OCEntSelectTransaction" & strID & "(ShopID, SaleDate, TransactionID, ComputerID, DocumentTypeHeader, " & _
                "ReceiptYear, ReceiptMonth, ReceiptID, LinkID, LinkName, Remark, OCEntGroupID, ColumnType) " & _
                "Select ot.ShopID, ot.SaleDate, ot.TransactionID, ot.ComputerID, dt.DocumentTypeHeader, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, " & _
                " pd.PayTypeID, pt.DisplayName, pd.PaidByName, c.GroupID, " & CommonProgramManagement.OCEntGroupTabType.PAYMENT & _
                " From OrderTransaction ot, DocumentType dt, PayDetail pd, PayType pt, CustomReport_OCEntGroupLink c " & _
                "Where ot.TransactionID = pd.TransactionID AND ot.ComputerID = pd.ComputerID AND pd.PayTypeID = c.LinkID AND " & _
                " dt.DocumentTypeID = ot.DocType AND dt.LangID = 1 AND " & _
                " ((ot.DocType = " & DocumentType.DAILY_TRANSACTION & " AND ot.CloseComputerID = dt.ComputerID AND dt.ShopID = 0) OR  " & _
                " (ot.DocType <> " & DocumentType.DAILY_TRANSACTION & " AND ot.ShopID = dt.ShopID AND dt.ComputerID = 0)) AND " & _
                " pd.PayTypeID = pt.TypeID AND ot.SaleDate >= " & startDate & " AND ot.SaleDate < " & endDate & " AND " & _
                " ot.ShopID IN (" & groupOfShopID & ") AND ot.TransactionStatusID IN (" & strTransIn & ") AND " & _
                " c.GroupID IN (" & ocEntGroupID_Payment & ") "
            ' A PayDetail line matches a group link when either its PayTypeID or its SmartCardType
            ' equals the link ID, and LinkName comes from the pay type named by the link. Distinct
            ' keeps one row when several payment lines of a receipt match the same link. The
            ' header join requires dt.ShopID = 0 for daily transactions and dt.ComputerID = 0
            ' otherwise, and receipts without a header are not staged.
            strSQL = "INSERT INTO OCEntSelectTransaction" & strID & "(ShopID, SaleDate, TransactionID, ComputerID, DocumentTypeHeader, " & _
                "ReceiptYear, ReceiptMonth, ReceiptID, LinkID, LinkName, Remark, OCEntGroupID, ColumnType) " & _
                "Select Distinct ot.ShopID, ot.SaleDate, ot.TransactionID, ot.ComputerID, dt.DocumentTypeHeader, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, " & _
                " c.LinkID, pt.DisplayName, pd.PaidByName, c.GroupID, " & CommonProgramManagement.OCEntGroupTabType.PAYMENT & _
                " From OrderTransaction ot, DocumentType dt, PayDetail pd, PayType pt, CustomReport_OCEntGroupLink c " & _
                "Where ot.TransactionID = pd.TransactionID AND ot.ComputerID = pd.ComputerID AND " & _
                " (pd.PayTypeID = c.LinkID OR pd.SmartCardType = c.LinkID) AND " & _
                " dt.DocumentTypeID = ot.DocType AND dt.LangID = 1 AND " & _
                " ((ot.DocType = " & DocumentType.DAILY_TRANSACTION & " AND ot.CloseComputerID = dt.ComputerID AND dt.ShopID = 0) OR  " & _
                " (ot.DocType <> " & DocumentType.DAILY_TRANSACTION & " AND ot.ShopID = dt.ShopID AND dt.ComputerID = 0)) AND " & _
                " c.LinkID = pt.TypeID AND ot.SaleDate >= " & startDate & " AND ot.SaleDate < " & endDate & " AND " & _
                " ot.ShopID IN (" & groupOfShopID & ") AND ot.TransactionStatusID IN (" & strTransIn & ") AND " & _
                " c.GroupID IN (" & ocEntGroupID_Payment & ") "
            dbUtil.sqlExecute(strSQL, objCnn)
        End If

        ' Discount links are staged only when ocEntGroupID_Discount is non-empty.
        If ocEntGroupID_Discount <> "" Then
            ' A voucher in PayByVoucher matches a group link through its PriceGroupID, the
            ' promotion name becomes LinkName and the voucher ReferenceNo the remark; rows are
            ' tagged with the DISCOUNT column type.
            strSQL = "INSERT INTO OCEntSelectTransaction" & strID & "(ShopID, SaleDate, TransactionID, ComputerID, DocumentTypeHeader, " & _
                "ReceiptYear, ReceiptMonth, ReceiptID, LinkID, LinkName, Remark, OCEntGroupID, ColumnType) " & _
                "Select ot.ShopID, ot.SaleDate, ot.TransactionID, ot.ComputerID, dt.DocumentTypeHeader, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, " & _
                " pv.PriceGroupID, pg.PromotionPriceName, pv.ReferenceNo, c.GroupID, " & CommonProgramManagement.OCEntGroupTabType.DISCOUNT & _
                " From OrderTransaction ot, DocumentType dt, PayByVoucher pv, PromotionPriceGroup pg, CustomReport_OCEntGroupLink c " & _
                "Where ot.TransactionID = pv.TransactionID AND ot.ComputerID = pv.ComputerID AND pv.PriceGroupID = c.LinkID AND " & _
                " dt.DocumentTypeID = ot.DocType AND dt.LangID = 1 AND " & _
                " ((ot.DocType = " & DocumentType.DAILY_TRANSACTION & " AND ot.CloseComputerID = dt.ComputerID AND dt.ShopID = 0) OR  " & _
                " (ot.DocType <> " & DocumentType.DAILY_TRANSACTION & " AND ot.ShopID = dt.ShopID AND dt.ComputerID = 0)) AND " & _
                " pv.PriceGroupID = pg.PriceGroupID AND ot.SaleDate >= " & startDate & " AND ot.SaleDate < " & endDate & " AND " & _
                " ot.ShopID IN (" & groupOfShopID & ") AND ot.TransactionStatusID IN (" & strTransIn & ") AND " & _
                " c.GroupID IN (" & ocEntGroupID_Discount & ") "
            dbUtil.sqlExecute(strSQL, objCnn)
        End If


        strSQL = "Drop Table If Exists OCEntOrderDetailByProductGroup" & strID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        ' The second work table repeats the staged receipt columns and adds OrderDetailID,
        ' ProductID and the product group of each order line.
        strSQL = "Create Table If Not Exists OCEntOrderDetailByProductGroup" & strID & " (ShopID int NOT NULL, SaleDate date NULL, TransactionID int NOT NULL, ComputerID int NOT NULL, " & _
            " DocumentTypeHeader varchar(50), ReceiptYear int,  ReceiptMonth int, ReceiptID int, LinkID int, LinkName varchar(200) NULL, Remark varchar(200) NULL, " & _
            "OCEntGroupID int, ColumnType tinyint, " & _
            " OrderDetailID int, ProductID int, ProductGroupID int); "
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "ALTER TABLE OCEntOrderDetailByProductGroup" & strID & " ADD INDEX TransactionIndex (TransactionID, ComputerID, OrderDetailID);"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Every order line in the allowed statuses is attached to its staged receipt. A line with
        ' ProductID 0 takes OtherProductGroupID; any other line takes the group of its product's
        ' department through outer joins. A receipt staged under two links is expanded once for
        ' each.
        strSQL = "INSERT INTO OCEntOrderDetailByProductGroup" & strID & "(ShopID, SaleDate, TransactionID, ComputerID, DocumentTypeHeader, " & _
            "ReceiptYear, ReceiptMonth, ReceiptID, LinkID, LinkName, Remark, OCEntGroupID, ColumnType, OrderDetailID, ProductID, ProductGroupID) " & _
            "Select ot.ShopID, ot.SaleDate, ot.TransactionID, ot.ComputerID, ot.DocumentTypeHeader, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, ot.LinkID, " & _
            " ot.LinkName, ot.Remark, ot.OCEntGroupID, ot.ColumnType, od.OrderDetailID, od.ProductID, " & _
            " IF (od.ProductID = 0, od.OtherProductGroupID, pd.ProductGroupID) as ProductGroupID " & _
            "From OCEntSelectTransaction" & strID & " ot INNER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID ANd ot.ComputerID = od.ComputerID " & _
            " LEFT OUTER JOIN Products p ON (od.ProductID = p.ProductID AND od.ProductID <> 0) " & _
            " LEFT OUTER JOIN ProductDept pd ON (od.ProductID <> 0 AND p.ProductDeptID = pd.ProductDeptID) " & _
            "Where od.OrderStatusID IN (" & strOrderStatusIn & ") "
        dbUtil.sqlExecute(strSQL, objCnn)


        ' Lists the distinct product groups that occur, ordered by ProductLevelID, group ordering
        ' and code, so the caller can build one column per group.
        strSQL = "Select Distinct pg.ProductGroupID, pg.ProductGroupCode, pg.ProductGroupName, pg.ProductLevelID, pg.ProductGroupOrdering " & _
            "From OCEntOrderDetailByProductGroup" & strID & " od, ProductGroup pg " & _
            "Where od.ProductGroupID = pg.ProductGroupID " & _
            "Order By ProductLevelID, ProductGroupOrdering, ProductGroupCode "
        dtProductGroupColumn = dbUtil.List(strSQL, objCnn)

        If displayByReceipt Then
            ' Per receipt, discount lines are summed per product group. For DISCOUNT links only
            ' promotion discount rows whose PriceGroupID equals the link count; for PAYMENT links
            ' every promotion discount row of the order line counts. Order lines with no discount
            ' row drop out of the inner join.
            strSQL = "Select pl.ProductLevelCode, pl.ProductLevelName, od.ShopID, od.SaleDate, " & _
                " od.TransactionID, od.ComputerID, od.DocumentTypeHeader, od.ReceiptYear, od.ReceiptMonth, od.ReceiptID, od.LinkID, od.LinkName, " & _
                " od.Remark, od.OCEntGroupID, cg.GroupName, od.ColumnType, od.ProductGroupID, Sum(op.DiscountPrice) as DiscountPrice, 0 as IsAlreadyProcess " & _
                "From OCEntOrderDetailByProductGroup" & strID & " od, OrderPromotionDiscountDetail op, ProductLevel pl, CustomReport_OCEntGroup cg " & _
                "Where od.OrderDetailID = op.OrderDetailID AND od.ComputerID = op.ComputerID AND od.TransactionID = op.TransactionID AND " & _
                " od.ShopID = pl.ProductLevelID AND cg.GroupID = od.OCEntGroupID AND " & _
                " ((op.PriceGroupID = od.LinkID AND od.ColumnType = " & CommonProgramManagement.OCEntGroupTabType.DISCOUNT & ") OR " & _
                "(od.ColumnType = " & CommonProgramManagement.OCEntGroupTabType.PAYMENT & "))" & _
                "Group By pl.ProductLevelCode, pl.ProductLevelName, od.ShopID, od.SaleDate, " & _
                " od.TransactionID, od.ComputerID, od.DocumentTypeHeader, od.ReceiptYear, od.ReceiptMonth, od.ReceiptID, od.LinkID, od.LinkName, " & _
                " od.Remark, od.OCEntGroupID, cg.GroupName, od.ColumnType, od.ProductGroupID " & _
                "Order By ProductLevelCode, ProductLevelName, OCEntGroupID, LinkID, LinkName, SaleDate, ReceiptYear, ReceiptMonth, ReceiptID "
        Else
            ' Per day the same sums are grouped by shop, date, link, group and product group, with
            ' the receipt fields left out.
            strSQL = "Select pl.ProductLevelCode, pl.ProductLevelName, od.ShopID, od.SaleDate, " & _
                " Year(od.SaleDate) as SaleYear, Month(od.SaleDate) as SaleMonth, Day(od.SaleDate) as SaleDay, od.LinkID, od.LinkName, " & _
                " od.OCEntGroupID, cg.GroupName, od.ColumnType, od.ProductGroupID, Sum(op.DiscountPrice) as DiscountPrice, 0 as IsAlreadyProcess " & _
                "From OCEntOrderDetailByProductGroup" & strID & " od, OrderPromotionDiscountDetail op, ProductLevel pl, CustomReport_OCEntGroup cg " & _
                "Where od.OrderDetailID = op.OrderDetailID AND od.ComputerID = op.ComputerID AND od.TransactionID = op.TransactionID AND " & _
                " od.ShopID = pl.ProductLevelID AND cg.GroupID = od.OCEntGroupID AND " & _
                " ((op.PriceGroupID = od.LinkID AND od.ColumnType = " & CommonProgramManagement.OCEntGroupTabType.DISCOUNT & ") OR " & _
                "(od.ColumnType = " & CommonProgramManagement.OCEntGroupTabType.PAYMENT & "))" & _
                "Group By pl.ProductLevelCode, pl.ProductLevelName, od.ShopID, od.SaleDate, Year(od.SaleDate), Month(od.SaleDate), Day(od.SaleDate), " & _
                " od.LinkID, od.LinkName, od.OCEntGroupID, cg.GroupName, od.ColumnType, od.ProductGroupID " & _
                "Order By ProductLevelCode, ProductLevelName, OCEntGroupID, LinkID, LinkName, SaleDate "
        End If
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn)

        ' Both work tables are dropped after the result is read; an exception above leaves them in
        ' place under their time-stamped names.
        strSQL = "Drop Table If Exists OCEntSelectTransaction" & strID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Drop Table If Exists OCEntOrderDetailByProductGroup" & strID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        Return dt
    End Function

    ''' <summary>
    ''' Lists prepaid card refunds of the listed shops with card, staff, member, refund document
    ''' header and the receipt of the top-up being refunded. Only refunds with nonzero receipt year,
    ''' month and ID are read, and transStatus is pasted into IN (...), so it must hold at least one
    ''' status. The end date is inclusive here (RefundDate &lt;= endDate), unlike most reports
    ''' above.
    ''' </summary>
    Public Shared Function Prepaid_Refund_GetReportData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                        ByVal startDate As String, ByVal endDate As String, _
                                                        ByVal groupOfShopID As String, _
                                                        ByVal transStatus As String, ByVal searchPrepaidCardNo As String, ByVal orderBy As Integer) As DataTable
        Dim strCon As String
        ' Card numbers become an exact-match IN list of quoted, escaped values, built and trimmed
        ' as in ValueDesign_Log_GetReportData.
        If searchPrepaidCardNo <> "" Then
            Dim splitCardNo() As String
            splitCardNo = Split(searchPrepaidCardNo, ",")
            Dim strCardNo As String = ""
            For i = 0 To splitCardNo.Length - 1
                strCardNo = strCardNo & "'" & ReplaceSuitableStringForSQL(splitCardNo(i)) & "', "
            Next
            strCon = " AND pp.CardNo IN (" & Mid(strCardNo, 1, Len(strCardNo) - 2) & ")"
        Else
            strCon = " "
        End If

        Dim strOrderBy As String
        ' PREPAIDTOPUPREFUND_ORDERBY_DATE sorts by refund date first; any other value sorts by
        ' card number first, then date.
        If orderBy = PREPAIDTOPUPREFUND_ORDERBY_DATE Then
            strOrderBy = " RefundDate, ProductLevelName, ReceiptYear, ReceiptMonth, ReceiptID"
        Else
            strOrderBy = " CardNo, RefundDate, ProductLevelName, ReceiptYear, ReceiptMonth, ReceiptID"
        End If
        ' The refund joins its top-up detail and top-up receipt by transaction, computer, card and
        ' card shop; inner joins mean a refund with no matching top-up or receipt is not listed.
        ' dt describes the top-up receipt through its closing computer, dt2 the refund document
        ' through the refund shop, both with LangID 2.
        Dim strSQL As String = "Select rf.*, pl.ProductLevelCode, pl.ProductLevelName, s.StaffCode, s.StaffFirstName, s.StaffLastName, " & _
            " m.MemberCode, m.MemberFirstName, m.MemberLastName, dt.DocumentTypeHeader as TransReceiptHeader, ot.ReceiptYear as TransReceiptYear, " & _
            " ot.ReceiptMonth as TransReceiptMonth, ot.ReceiptID as TransReceiptID, ot.ShopID as ReceiptShopID, " & _
            " ot.TransactionID as ReceiptTransactionID, ot.ComputerID as ReceiptComputerID, " & _
            " dt2.DocumentTypeHeader as RefundReceiptHeader, " & _
            " ptd.TotalTopupAmount, pp.CardNo, pp.CurrentAmountMoney, ot.TransactionStatusID " & _
            "From PrepaidCardRefundDetail rf INNER JOIN ProductLevel pl ON rf.ShopID = pl.ProductLevelID " & _
            " INNER JOIN Staffs s ON rf.RefundStaffID = s.StaffID " & _
            " INNER JOIN PrepaidCardInfo pp ON pp.CardID = rf.CardID AND pp.ProductLevelID = rf.CardProductLevelID " & _
            " INNER JOIN PrepaidCardTopupDetail ptd ON rf.RefundFromTransactionID = ptd.TransactionID AND  " & _
            "  rf.RefundFromComputerID = ptd.ComputerID AND rf.CardID = ptd.CardID AND rf.CardProductLevelID = ptd.CardProductLevelID " & _
            " INNER JOIN OrderTransaction ot ON rf.RefundFromTransactionID = ot.TransactionID AND rf.RefundFromComputerID = ot.ComputerID " & _
            " LEFT OUTER JOIN DocumentType dt ON dt.DocumentTypeID = ot.DocType AND dt.ComputerID = ot.CloseComputerID " & _
            "ANd dt.ShopID = 0 AND dt.LangID = 2 " & _
            " LEFT OUTER JOIN DocumentType dt2 ON dt2.DocumentTypeID = rf.DocType AND dt2.ComputerID = 0 " & _
            "ANd dt2.ShopID = rf.ShopID AND dt2.LangID = 2 " & _
            " LEFT OUTER JOIN Members m ON rf.MemberID = m.MemberID " & _
            "Where rf.ShopID IN (" & groupOfShopID & ") AND rf.ReceiptYear <> 0 AND rf.ReceiptMonth <> 0 " & _
            "ANd rf.ReceiptID <> 0 AND " & _
            " rf.RefundStatus IN (" & transStatus & ") AND rf.RefundDate >= " & startDate & " AND " & _
            "rf.RefundDate <= " & endDate & strCon & _
            " Order by " & strOrderBy
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Lists prepaid card top-ups of the listed shops with card, member and receipt header, for
    ''' top-ups whose receipt has nonzero year, month and ID. The end date is inclusive, and
    ''' transStatus must hold at least one status because it is pasted into IN (...).
    ''' </summary>
    Public Shared Function Prepaid_Topup_GetReportData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                       ByVal startDate As String, ByVal endDate As String, _
                                                       ByVal groupOfShopID As String, _
                                                       ByVal transStatus As String, ByVal searchPrepaidCardNo As String, ByVal orderBy As Integer) As DataTable
        Dim strCon As String
        If searchPrepaidCardNo <> "" Then
            Dim splitCardNo() As String
            splitCardNo = Split(searchPrepaidCardNo, ",")
            Dim strCardNo As String = ""
            For i = 0 To splitCardNo.Length - 1
                strCardNo = strCardNo & "^" & ReplaceSuitableStringForSQL(splitCardNo(i)) & "|"
            Next
            ' Card numbers become a regular expression of prefix matches: "A1,B2" builds
            ' "^A1|^B2|" and Mid cuts the last "|", giving "^A1|^B2", which matches any card
            ' number starting with A1 or B2. Entries are not trimmed, and only
            ' ReplaceSuitableStringForSQL is applied, so characters with a regular expression
            ' meaning keep that meaning.
            strCon = " AND pp.CardNo REGEXP '" & Mid(strCardNo, 1, Len(strCardNo) - 1) & "'"
        Else
            strCon = " "
        End If

        Dim strOrderBy As String
        If orderBy = PREPAIDTOPUPREFUND_ORDERBY_DATE Then
            strOrderBy = " TopupDate, ProductLevelName, ReceiptYear, ReceiptMonth, ReceiptID"
        Else
            strOrderBy = " CardNo, TopupDate, ProductLevelName, ReceiptYear, ReceiptMonth, ReceiptID"
        End If
        ' Top-ups join their receipt by TransactionID and ComputerID; the document header comes
        ' through the closing computer with LangID 2, and an outer join keeps top-ups without a
        ' header.
        Dim strSQL As String = "Select ptd.*, pl.ProductLevelCode, pl.ProductLevelName, m.MemberCode, m.MemberFirstName, m.MemberLastName, " & _
            " dt.DocumentTypeHeader as ReceiptHeader, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, ot.ShopID , " & _
            " ot.TransactionID, ot.ComputerID, pp.CardNo, pp.CurrentAmountMoney, ot.TransactionStatusID " & _
            "From PrepaidCardTopupDetail ptd INNER JOIN ProductLevel pl ON ptd.ShopID = pl.ProductLevelID " & _
            " INNER JOIN PrepaidCardInfo pp ON pp.CardID = ptd.CardID AND pp.ProductLevelID = ptd.CardProductLevelID " & _
            " INNER JOIN OrderTransaction ot ON ptd.TransactionID = ot.TransactionID AND ptd.ComputerID = ot.ComputerID " & _
            " LEFT OUTER JOIN DocumentType dt ON dt.DocumentTypeID = ot.DocType AND dt.ComputerID = ot.CloseComputerID " & _
            "ANd dt.ShopID = 0 AND dt.LangID = 2 " & _
            " LEFT OUTER JOIN Members m ON ptd.MemberID = m.MemberID " & _
            "Where ptd.ShopID IN (" & groupOfShopID & ") AND " & _
            "ot.ReceiptYear <> 0 AND ot.ReceiptMonth <> 0 AND " & _
            "ot.ReceiptID <> 0 AND " & _
            " ptd.TransactionStatusID IN (" & transStatus & ") AND ptd.TopupDate >= " & startDate & " AND " & _
            "ptd.TopupDate <= " & endDate & strCon & _
            " Order by " & strOrderBy
        Return dbUtil.List(strSQL, objCnn)
    End Function


    ''' <summary>
    ''' Returns per card and prepaid type the number and sum of history entries in the date range,
    ''' for cards with MemberOrStaff 0, plus dtPrepaidType listing every prepaid type for column
    ''' headings. The end date is inclusive. Filters on card number prefix, member group and current
    ''' balance narrow the cards.
    ''' </summary>
    Public Shared Function Prepaid_SummaryHistory_GetReportData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                       ByVal memberGroupID As Integer, _
                                                       ByVal startDate As String, ByVal endDate As String, _
                                                        ByVal searchPrepaidCardNo As String, _
                                                        ByVal currentAmountFrom As Decimal, _
                                                        ByVal currentAmountTo As Decimal, _
                                                        ByVal includeZeroAmount As Boolean, _
                                                        ByVal orderBy As Integer, ByRef dtPrepaidType As DataTable) As DataTable
        Dim splitCardNo() As String
        Dim i As Integer
        Dim strOrderBy As String
        Dim strCon As String = ""

        If searchPrepaidCardNo <> "" Then
            ' Card numbers become prefix regular expressions joined by "|", as in
            ' Prepaid_Topup_GetReportData.
            splitCardNo = Split(searchPrepaidCardNo, ",")
            Dim strCardNo As String = ""
            For i = 0 To splitCardNo.Length - 1
                strCardNo = strCardNo & "^" & ReplaceSuitableStringForSQL(splitCardNo(i)) & "|"
            Next
            strCon = " AND pp.CardNo REGEXP '" & Mid(strCardNo, 1, Len(strCardNo) - 1) & "'"
        End If
        ' The member group condition tests m, which is outer-joined, so cards without a member
        ' fail it and are left out when memberGroupID is above zero.
        If memberGroupID > 0 Then
            strCon = strCon & " AND m.MemberGroupID = " & memberGroupID & " "
        End If
        ' includeZeroAmount False keeps only cards with a balance above zero; with True, zero and
        ' negative balances stay unless the bounds below exclude them.
        If includeZeroAmount = False Then
            strCon = strCon & " AND pp.CurrentAmountMoney > 0 "
        End If

        ' A bound of zero or less means no bound on that side: From 100 and To 0 keeps balances of
        ' 100 and above, From 100 and To 500 keeps 100 to 500 inclusive.
        If currentAmountFrom > 0 Then
            strCon = strCon & " AND pp.CurrentAmountMoney >= " & currentAmountFrom & " "
        End If
        If currentAmountTo > 0 Then
            strCon = strCon & " AND pp.CurrentAmountMoney <= " & currentAmountTo & " "
        End If

        ' PREPAIDSUMMARYHISTORY_ORDERBY_CARDNO sorts by card number; any other value puts the
        ' highest current balance first. PrepaidType stays last in both so one card's type rows
        ' remain together.
        If orderBy = PREPAIDSUMMARYHISTORY_ORDERBY_CARDNO Then
            strOrderBy = " CardNo, CardID, CardProductLevelID, PrepaidType "
        Else
            strOrderBy = " CurrentAmountMoney DESC, CardNo, CardID, CardProductLevelID, PrepaidType "
        End If

        ' The prepaid type list is unfiltered, so it can include types that have no rows in the
        ' summary.
        Dim strSQL As String = "Select * From PrepaidType Order By PrepaidType "
        dtPrepaidType = dbUtil.List(strSQL, objCnn)

        ' Count(*) and Sum(Amount) are taken per card and PrepaidType, and the constant 0 as
        ' AlreadyProcess gives the caller a column to mark rows it has handled.
        strSQL = "Select pp.CardNo, pp.CardID, pp.ProductLevelID as CardProductLevelID, pp.MemberID, m.MemberCode, m.MemberFirstName, m.MemberLastName, " & _
            " mg.MemberGroupCode, mg.MemberGroupName, pp.CurrentAmountMoney, ph.PrepaidType, Count(*) as NoByPrepaidType, Sum(Amount) as TotalAmount, " & _
            " 0 as AlreadyProcess " & _
            "From PrepaidCardHistory ph INNER JOIN PrepaidCardInfo pp ON pp.CardID = ph.CardID AND pp.ProductLevelID = ph.ProductLevelID " & _
            " LEFT OUTER JOIN Members m ON pp.MemberID = m.MemberID " & _
            " LEFT OUTER JOIN MemberGroup mg ON mg.MemberGroupID = m.MemberGroupID " & _
            "Where ph.PrepaidDate >= " & startDate & " AND ph.PrepaidDate <= " & endDate & " AND pp.MemberOrStaff = 0 " & _
            strCon & _
            "Group By  pp.CardNo, pp.CardID, pp.ProductLevelID, pp.MemberID, m.MemberCode, m.MemberFirstName, m.MemberLastName, " & _
            " mg.MemberGroupCode, mg.MemberGroupName, pp.CurrentAmountMoney, ph.PrepaidType  Order by " & strOrderBy
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns the current balance, expiry and update date of cards with MemberOrStaff 0 with their
    ''' member and group, using the same card number, member group and balance filters as
    ''' Prepaid_SummaryHistory_GetReportData but without any date range.
    ''' </summary>
    Public Shared Function Prepaid_CurrentInfo_GetReportData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                   ByVal memberGroupID As Integer, _
                                                    ByVal searchPrepaidCardNo As String, _
                                                    ByVal currentAmountFrom As Decimal, _
                                                    ByVal currentAmountTo As Decimal, _
                                                    ByVal includeZeroAmount As Boolean, _
                                                    ByVal orderBy As Integer) As DataTable
        Dim splitCardNo() As String
        Dim i As Integer
        Dim strOrderBy As String
        Dim strCon As String = ""

        If searchPrepaidCardNo <> "" Then
            splitCardNo = Split(searchPrepaidCardNo, ",")
            Dim strCardNo As String = ""
            For i = 0 To splitCardNo.Length - 1
                strCardNo = strCardNo & "^" & ReplaceSuitableStringForSQL(splitCardNo(i)) & "|"
            Next
            strCon = " AND pp.CardNo REGEXP '" & Mid(strCardNo, 1, Len(strCardNo) - 1) & "'"
        End If
        If memberGroupID > 0 Then
            strCon = strCon & " AND m.MemberGroupID = " & memberGroupID & " "
        End If
        If includeZeroAmount = False Then
            strCon = strCon & " AND pp.CurrentAmountMoney > 0 "
        End If
        If currentAmountFrom > 0 Then
            strCon = strCon & " AND pp.CurrentAmountMoney >= " & currentAmountFrom & " "
        End If
        If currentAmountTo > 0 Then
            strCon = strCon & " AND pp.CurrentAmountMoney <= " & currentAmountTo & " "
        End If

        ' ReportByGroupOrderType.ORDER_BY_SHOP sorts by card number; any other value sorts by
        ' highest current balance first.
        If orderBy = ReportByGroupOrderType.ORDER_BY_SHOP Then
            strOrderBy = " CardNo, CardID, CardProductLevelID "
        Else
            strOrderBy = " CurrentAmountMoney DESC, CardNo, CardID, CardProductLevelID "
        End If

        ' Outer joins keep cards with no member or group; those rows have empty member fields
        ' unless a member group filter is set.
        Dim strSQL As String = "Select pp.CardNo, pp.CardID, pp.ProductLevelID as CardProductLevelID, pp.MemberID, m.MemberCode, m.MemberFirstName, m.MemberLastName, " & _
            " mg.MemberGroupCode, mg.MemberGroupName, pp.CurrentAmountMoney, pp.ExpireDate, pp.UpdateDate " & _
            "From PrepaidCardInfo pp LEFT OUTER JOIN Members m ON pp.MemberID = m.MemberID " & _
            " LEFT OUTER JOIN MemberGroup mg ON mg.MemberGroupID = m.MemberGroupID " & _
            "Where pp.MemberOrStaff = 0 " & strCon & _
            " Order by " & strOrderBy
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns True only when a DocumentTypeProperty row exists for DocumentType.PRE_FINISH, that
    ''' row set has a HasOrderAmountDocumentForPrefinish column and the first row's value is 1.
    ''' </summary>
    Public Shared Function Inventory_IsPrefinishHasOrderAmount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        Dim strSQL As String = "Select * From DocumentTypeProperty Where DocumentTypeID = " & DocumentType.PRE_FINISH
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn)
        If dt.Rows.Count = 0 Then
            Return False
        End If
        ' The column check lets the method run against a database whose DocumentTypeProperty has
        ' no such column, returning False instead of failing on the lookup.
        If dt.Columns.Contains("HasOrderAmountDocumentForPrefinish") = False Then
            Return False
        End If
        If dt.Rows(0).Item("HasOrderAmountDocumentForPrefinish") = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns pre-finish material totals for one inventory, optionally beside order-amount totals
    ''' and split by document date. Materials and their display units are staged first, then summed
    ''' document quantities per material, then the result joins both; all work tables are dropped at
    ''' the end. Quantities are summed in small units, and the staged unit ratios are returned for
    ''' the caller to convert.
    ''' </summary>
    Public Shared Function Prefinish_ByMaterialReportData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                ByVal invID As Integer, ByVal materialGroupID As String, _
                                                        ByVal materialDeptID As String, ByVal groupOfMaterialCode As String, _
                                                        ByVal startDate As String, ByVal endDate As String, _
                                                        ByVal displayOrderAmountPrefinish As Boolean, _
                                                        ByVal isDisplayByDate As Boolean) As DataTable

        ' The suffix joins the current time and the connection's ServerThread, so concurrent
        ' reports on different connections build separate work tables.
        Dim reportID As String = "_" & Format(Now, "ddMMyyHHmmss")
        reportID &= "_" & objCnn.ServerThread

        ' ORDER_AMOUNT_PRE_FINISH documents are read as well only when displayOrderAmountPrefinish
        ' is True.
        Dim strDocTypeIn As String = DocumentType.PRE_FINISH
        If displayOrderAmountPrefinish Then
            strDocTypeIn = strDocTypeIn & ", " & DocumentType.ORDER_AMOUNT_PRE_FINISH
        End If

        Dim strCon As String = ""
        ' Both an empty string and "0" mean all material groups; the same holds for departments
        ' below.
        If materialGroupID <> "" And materialGroupID <> "0" Then
            strCon = strCon & " AND md.MaterialGroupID IN (" & materialGroupID & ") "
        End If
        If materialDeptID <> "" And materialDeptID <> "0" Then
            strCon = strCon & " AND md.MaterialDeptID IN (" & materialDeptID & ") "
        End If
        ' Material codes are trimmed, escaped and quoted into an exact-match IN list: " M1, M2"
        ' gives "'M1', 'M2'". strCon uses aliases m and md, so every query it is appended to must
        ' name Materials m and MaterialDept md, as the three queries below do.
        If groupOfMaterialCode <> "" Then
            Dim splitMaterialCode() As String
            splitMaterialCode = Split(groupOfMaterialCode, ",")
            Dim strMaterialCode As String = ""
            For i = 0 To splitMaterialCode.Length - 1
                strMaterialCode = strMaterialCode & "'" & ReplaceSuitableStringForSQL(Trim(splitMaterialCode(i))) & "', "
            Next
            strCon = strCon & " AND m.MaterialCode IN (" & Mid(strMaterialCode, 1, Len(strMaterialCode) - 2) & ") "
        End If

        Dim strSQL As String = "Drop Table If Exists PrefinishSelectMaterial" & reportID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        ' One row per selected material with the large and small unit names and ratios used for
        ' display.
        strSQL = "Create Table If Not Exists PrefinishSelectMaterial" & reportID & " (MaterialID int NOT NULL, UnitLargeID int, UnitSmallID int, UnitLargeName varchar(100), UnitSmallName varchar(100), " & _
                " UnitLargeRatio decimal(18,4), UnitSmallRatio decimal(18,4)); "
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "ALTER TABLE PrefinishSelectMaterial" & reportID & " ADD INDEX MaterialIndex(MaterialID);"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' First pass: each material's default unit from setting group 1 for
        ' ORDER_AMOUNT_PRE_FINISH, with only non-deleted unit ratios.
        strSQL = "INSERT INTO PrefinishSelectMaterial" & reportID & "(MaterialID, UnitLargeID, UnitSmallID, UnitLargeName, UnitSmallName, UnitLargeRatio, UnitSmallRatio) " & _
                "Select m.MaterialID, ul.UnitLargeID, us.UnitSmallID, ul.UnitLargeName, us.UnitSmallName, ur.UnitLargeRatio, ur.UnitSmallRatio " & _
                "From Materials m, MaterialDept md, MaterialDocumentTypeUnitSetting mu, UnitSmall us, UnitLarge ul, UnitRatio ur " & _
                "Where m.MaterialDeptID = md.MaterialDeptID AND mu.MaterialID = m.MaterialID AND mu.SettingGroupID = 1 AND " & _
                " mu.DocumentTypeID = " & DocumentType.ORDER_AMOUNT_PRE_FINISH & " AND mu.SelectUnitLargeID = ul.UnitLargeID AND " & _
                " mu.UnitSmallID = us.UnitSmallID AND ur.Deleted = 0 AND ur.UnitSmallID = us.UnitSmallID AND ur.UnitLargeID = ul.UnitLargeID AND " & _
                " mu.IsDefault = 1 " & strCon
        dbUtil.sqlExecute(strSQL, objCnn)


        ' Second pass, for materials the first pass did not add (ps.MaterialID IS NULL): the
        ' non-deleted unit ratio of the material's own small unit whose large and small ratios are
        ' both 1. Running this after the first pass gives the document setting priority over the
        ' 1:1 ratio.
        strSQL = "INSERT INTO PrefinishSelectMaterial" & reportID & "(MaterialID, UnitLargeID, UnitSmallID, UnitLargeName, UnitSmallName, UnitLargeRatio, UnitSmallRatio) " & _
                "Select m.MaterialID, ul.UnitLargeID, us.UnitSmallID, ul.UnitLargeName, us.UnitSmallName, ur.UnitLargeRatio, ur.UnitSmallRatio " & _
                "From Materials m INNER JOIN MaterialDept md ON m.MaterialDeptID = md.MaterialDeptID " & _
                " INNER JOIN UnitSmall us ON m.UnitSmallID = us.UnitSmallID " & _
                " INNER JOIN UnitRatio ur ON ur.UnitSmallID = us.UnitSmallID " & _
                " INNER JOIN UnitLarge ul ON ur.UnitLargeID = ul.UnitLargeID " & _
                " LEFT OUTER JOIN PrefinishSelectMaterial" & reportID & " ps ON m.MaterialID = ps.MaterialID " & _
                "Where ur.Deleted = 0 AND ur.UnitSmallRatio = 1 AND ur.UnitLargeRatio =1 AND ps.MaterialID IS NULL " & strCon
        dbUtil.sqlExecute(strSQL, objCnn)


        strSQL = "Drop Table If Exists PrefinishByMaterial" & reportID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        ' One row per shop, date, document type and material with the total small-unit quantity.
        strSQL = "Create Table If Not Exists PrefinishByMaterial" & reportID & " (ShopID int NOT NULL, DocumentDate date NULL, DocumentTypeID int NOT NULL, MaterialID int NOT NULL, " & _
            " TotalSmallAmount decimal(18,4) NOT NULL DEFAULT '0'); "
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "ALTER TABLE PrefinishByMaterial" & reportID & " ADD INDEX InvIndex (ShopID, DocumentDate, DocumentTypeID, MaterialID);"
        dbUtil.sqlExecute(strSQL, objCnn)

        Dim strDate1, strDate2 As String
        ' Without date display the rows are grouped across dates and keep the latest date through
        ' Max; with it the date is part of the grouping and each day is kept.
        If isDisplayByDate = False Then
            strDate1 = ", Max(d.DocumentDate) as DocumentDate "
            strDate2 = " "
        Else
            strDate1 = ", d.DocumentDate "
            strDate2 = ", d.DocumentDate "
        End If

        ' Only documents of the chosen inventory (ProductLevelID equal to invID), in the half-open
        ' date range, of the selected document types and with DocumentStatus.SALE are summed.
        ' DocDetail joins Document on both DocumentID and ShopID, and dd.ProductID is matched to
        ' MaterialID.
        strSQL = "INSERT INTO PrefinishByMaterial" & reportID & "(ShopID, DocumentDate, DocumentTypeID, MaterialID, TotalSmallAmount) " & _
                "Select d.ProductLevelID" & strDate1 & ", d.DocumentTypeID, m.MaterialID, SUM(dd.UnitSmallAmount) as TotalSmallAmount " & _
                "From Document d, DocDetail dd, Materials m, MaterialDept md " & _
                "Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND dd.ProductID = m.MaterialID AND m.MaterialDeptID = md.MaterialDeptID AND " & _
                " d.ProductLevelID = " & invID & " AND d.DocumentDate >= " & startDate & " AND d.DocumentDate < " & endDate & " AND " & _
                " d.DocumentTypeID IN (" & strDocTypeIn & ") AND " & _
                " d.DocumentStatus = " & DocumentStatus.SALE & " " & strCon & " " & _
                "Group By d.ProductLevelID, d.DocumentTypeID, m.MaterialID " & strDate2
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Without order amounts the result reads pre-finish rows directly; with them a full
        ' material list is built so materials that have only one of the two document types still
        ' appear.
        If displayOrderAmountPrefinish = False Then
            Dim strDateField As String
            If isDisplayByDate Then
                strDate1 = ", p.DocumentDate "
                strDate2 = ", p.DocumentDate "
                strDateField = ", DocumentDate "
            Else
                strDate1 = ""
                strDate2 = ""
                strDateField = ""
            End If
            ' Pre-finish quantities are summed per material and unit fields, split by date when
            ' requested, and materials missing from PrefinishSelectMaterial drop out of the inner
            ' join.
            strSQL = "Select m.MaterialID, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                " mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, pm.UnitLargeName, pm.UnitSmallName, pm.UnitLargeRatio, pm.UnitSmallRatio, " & _
                " Sum(p.TotalSmallAmount) as TotalSmallAmount " & strDate1 & _
                "From PrefinishByMaterial" & reportID & " p, Materials m, MaterialDept md, MaterialGroup mg, PrefinishSelectMaterial" & reportID & " pm " & _
                "Where p.MaterialID = m.MaterialID AND m.MaterialDeptID = md.MaterialDeptID AND md.MaterialGroupID = mg.MaterialGroupID AND " & _
                " p.MaterialID = pm.MaterialID AND p.DocumentTypeID = " & DocumentType.PRE_FINISH & " " & _
                "Group By m.MaterialID, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                " mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, pm.UnitLargeName, pm.UnitSmallName, pm.UnitLargeRatio, pm.UnitSmallRatio " & strDate2 & _
                " Order By MaterialGroupCode, MaterialGroupName, MaterialDeptCode, MaterialDeptName, MaterialCode, MaterialName " & strDateField
        Else
            strSQL = "Drop Table If Exists PrefinishAllMaterial" & reportID & ";"
            dbUtil.sqlExecute(strSQL, objCnn)
            ' Without date display the driving list holds each distinct material; with it each
            ' distinct material and date pair.
            If isDisplayByDate = False Then
                strSQL = "Create Table If Not Exists PrefinishAllMaterial" & reportID & " (MaterialID int NOT NULL); "
                dbUtil.sqlExecute(strSQL, objCnn)
                strSQL = "ALTER TABLE PrefinishAllMaterial" & reportID & " ADD INDEX MaterialIndex(MaterialID);"
                dbUtil.sqlExecute(strSQL, objCnn)
                strSQL = "INSERT INTO PrefinishAllMaterial" & reportID & "(MaterialID) " & _
                "Select Distinct MaterialID From PrefinishByMaterial" & reportID
                dbUtil.sqlExecute(strSQL, objCnn)
            Else
                strSQL = "Create Table If Not Exists PrefinishAllMaterial" & reportID & " (MaterialID int NOT NULL, DocumentDate date); "
                dbUtil.sqlExecute(strSQL, objCnn)
                strSQL = "ALTER TABLE PrefinishAllMaterial" & reportID & " ADD INDEX MaterialIndex(MaterialID,DocumentDate);"
                dbUtil.sqlExecute(strSQL, objCnn)
                strSQL = "INSERT INTO PrefinishAllMaterial" & reportID & "(MaterialID, DocumentDate) " & _
                "Select Distinct MaterialID, DocumentDate From PrefinishByMaterial" & reportID
                dbUtil.sqlExecute(strSQL, objCnn)
            End If

            Dim strDateField, strJoinOnTerm1, strJoinOnTerm2 As String

            ' With date display the two outer joins also match on DocumentDate, so each day's
            ' pre-finish and order quantities land on the same row.
            If isDisplayByDate Then
                strDate1 = ", pa.DocumentDate "
                strDate2 = ", pa.DocumentDate "
                strDateField = ", DocumentDate "
                strJoinOnTerm1 = " AND pa.DocumentDate = pp1.DocumentDate "
                strJoinOnTerm2 = " AND pa.DocumentDate = pp2.DocumentDate "
            Else
                strDate1 = ""
                strDate2 = ""
                strDateField = ""
                strJoinOnTerm1 = ""
                strJoinOnTerm2 = ""
            End If
            ' Each listed material joins pre-finish rows as pp1 and order-amount rows as pp2
            ' through outer joins, so a material with pre-finish 10 and no order document gives
            ' TotalSmallAmount 10 and an empty TotalOrderSmallAmount. Without date display each
            ' material has one pp1 row and one pp2 row at most, so the sums are not multiplied by
            ' the join.
            strSQL = "Select m.MaterialID, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                " mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, pm.UnitLargeName, pm.UnitSmallName, pm.UnitLargeRatio, pm.UnitSmallRatio, " & _
                " Sum(pp1.TotalSmallAmount) as TotalSmallAmount, Sum(pp2.TotalSmallAmount) as TotalOrderSmallAmount " & strDate1 & _
                "From PrefinishAllMaterial" & reportID & " pa INNER JOIN Materials m ON pa.MaterialID = m.MaterialID " & _
                " INNER JOIN MaterialDept md ON m.MaterialDeptID = md.MaterialDeptID " & _
                " INNER JOIN MaterialGroup mg ON md.MaterialGroupID = mg.MaterialGroupID " & _
                " INNER JOIN PrefinishSelectMaterial" & reportID & " pm ON pa.MaterialID = pm.MaterialID " & _
                " LEFT OUTER JOIN PrefinishByMaterial" & reportID & " pp1 ON pp1.MaterialID = pa.MaterialID AND " & _
                " pp1.DocumentTypeID = " & DocumentType.PRE_FINISH & strJoinOnTerm1 & _
                " LEFT OUTER JOIN PrefinishByMaterial" & reportID & " pp2 ON pp2.MaterialID = pa.MaterialID AND " & _
                " pp2.DocumentTypeID = " & DocumentType.ORDER_AMOUNT_PRE_FINISH & strJoinOnTerm2 & _
                " Where 1=1 " & _
                "Group By m.MaterialID, m.MaterialCode, m.MaterialName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                " mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, pm.UnitLargeName, pm.UnitSmallName, pm.UnitLargeRatio, pm.UnitSmallRatio " & strDate2 & _
                " Order By MaterialGroupCode, MaterialGroupName, MaterialDeptCode, MaterialDeptName, MaterialCode, MaterialName " & strDateField
        End If
        Dim dt As DataTable = dbUtil.List(strSQL, objCnn)

        ' All three work tables are dropped; If Exists covers PrefinishAllMaterial, which is
        ' created only when order amounts are shown.
        strSQL = "Drop Table If Exists PrefinishSelectMaterial" & reportID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Drop Table If Exists PrefinishByMaterial" & reportID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        strSQL = "Drop Table If Exists PrefinishAllMaterial" & reportID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        Return dt
    End Function
End Class
