' Builds SQL text and runs it through CDBUtil.List on the caller's MySqlConnection, returning
' DataTables of product groups, departments, products, promotions, member data, prefinish
' materials and back-office report settings. Most list methods follow one pattern. An optional
' comma-separated ID list is cleaned by SafeIDList and becomes an IN filter. A display-deleted
' flag either adds a Deleted = 0 filter or leaves deleted rows in. ListProductGroupByShop hands
' its shop ID to ListProductGroupByGroupOfShop, which first maps each chosen shop to its master
' shop. The setting readers share one ProgramPropertyValue query and turn a missing row into a
' fixed default.
Option Explicit On

Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil
Imports pRoMiSeLanguage.LanguageClass
Imports POSDBSQLFront.POSUtilSQL
Imports pRoMiSeProgramProperty

''' <summary>
''' All members are Shared and the class holds no fields, so no instance is needed and nothing is
''' kept between calls; each call uses the CDBUtil and connection it is given.
''' </summary>
Public Class ReportShareSQL

    'Keeps only the characters of a comma separated list of numeric IDs
    Private Shared Function SafeIDList(ByVal idList As String) As String
        ' Walks the input once and copies digits, commas, spaces and hyphens in their original
        ' order, dropping every other character, so "12, 7;x" becomes "12, 7"; input with none of
        ' those characters comes back empty.
        Dim sb As New System.Text.StringBuilder
        For Each ch As Char In idList
            If (ch >= "0"c AndAlso ch <= "9"c) OrElse ch = ","c OrElse ch = " "c OrElse ch = "-"c Then sb.Append(ch)
        Next
        Return sb.ToString
    End Function

    Public Shared Function ListProductGroupByShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal shopID As Integer, ByVal displayDeletedGroup As Boolean) As DataTable
        Dim sGroupOfShopID As String
        ' Shop ID 0 becomes an empty list, which makes the callee skip the master-shop lookup and
        ' list the groups of every shop; any other ID is passed on as a one-item list, e.g. 4
        ' becomes "4".
        If shopID = 0 Then sGroupOfShopID = "" Else sGroupOfShopID = CStr(shopID)

        Return ListProductGroupByGroupOfShop(dbUtil, objCnn, sGroupOfShopID, displayDeletedGroup)
    End Function

    'Purpose: List Product Group by Group of Shop
    '     Ex. Shop A (MasterShop = 1, MasterShopLink = 2), Shop B (MasterShop = 0, MasterShopLink = 0)
    '         => List Product Group of Shop which is MasterShop = Shop A and Shop B (In this example, Shop A and Shop B belong to same MasterShop)
    Public Shared Function ListProductGroupByGroupOfShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal groupOfShopID As String, ByVal displayDeletedGroup As Boolean) As DataTable
        Dim result As DataTable
        Dim i As Integer

        Dim sAppend As String = " "
        Dim sDeleted As String
        Dim sShopID As String
        Dim sql As String
        ' With an empty list the lookup is skipped and sAppend stays blank, so no shop filter is
        ' added.
        If groupOfShopID <> "" Then
            ' The cleaned text is used both in the lookup query and as the fallback filter further
            ' down.
            groupOfShopID = SafeIDList(groupOfShopID)
            ' The first half of the UNION takes shops linked to a master (MasterShopLink <> 0) and
            ' joins to the ProductLevel row whose MasterShop equals that link, reporting its ID as
            ' MasterShopID, or NULL when none matches. The second half reports each unlinked shop
            ' as its own master.
            sql = "Select pl.ProductLevelID, pl.MasterShop, pl.MasterShopLink, pl2.ProductLevelID as MasterShopID " & _
                    "From ProductLevel pl LEFT OUTER JOIN ProductLevel pl2 ON pl.MasterShopLink = pl2.MasterShop " & _
                    "Where pl.ProductLevelID IN (" & groupOfShopID & ") AND pl.MasterShopLink <> 0 " & _
                    " UNION " & _
                    "Select pl.ProductLevelID, pl.MasterShop, pl.MasterShopLink, pl.ProductLevelID as MasterShopID " & _
                    "From ProductLevel pl " & _
                    "Where pl.ProductLevelID IN (" & groupOfShopID & ") AND pl.MasterShopLink = 0 "

            ' If several ProductLevel rows carry the same MasterShop value, a linked shop yields
            ' one row per match, and each of those IDs goes into the filter; a repeated ID in an
            ' IN list does no harm.
            result = dbUtil.List(sql, objCnn)

            'Collecting Group of Shop ID Again
            sShopID = ""
            ' Example: input "3, 5", where shop 3 has MasterShopLink 2, shop 7 has MasterShop 2
            ' and shop 5 has no link, gives MasterShopID 7 and 5. sShopID becomes "7, 5, ", so the
            ' groups are read from shops 7 and 5 rather than from 3.
            For i = 0 To result.Rows.Count - 1
                ' A linked shop whose master row was not found keeps its own ID, so it still takes
                ' part in the filter.
                If IsDBNull(result.Rows(i).Item("MasterShopID")) = True Then
                    sShopID = sShopID & result.Rows(i).Item("ProductLevelID") & ", "
                Else
                    sShopID = sShopID & result.Rows(i).Item("MasterShopID") & ", "
                End If
            Next
            ' Mid removes the trailing ", " left by the loop. If the lookup returned no rows, the
            ' cleaned input list is used unchanged.
            If sShopID <> "" Then
                sShopID = Mid(sShopID, 1, Len(sShopID) - 2)
            Else
                sShopID = groupOfShopID
            End If

            sAppend = sAppend & " AND ProductLevelID IN (" & sShopID & ") "
        End If

        ' True adds no Deleted condition at all; False keeps only groups with Deleted = 0.
        If displayDeletedGroup = True Then
            sDeleted = " "
        Else
            sDeleted = " AND Deleted = 0 "
        End If

        ' Where 1=1 lets each optional filter be appended with a leading AND, whichever of them
        ' are present. Rows are grouped by shop, then follow each shop's group ordering, with the
        ' code breaking ties.
        sql = "Select * " & _
                "From ProductGroup " & _
                "Where 1=1 " & sDeleted & sAppend & _
                " Order By ProductLevelID, ProductGroupOrdering, ProductGroupCode "
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListProductGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal groupID As String, ByVal displayDeletedGroup As Boolean) As DataTable
        Dim sAppend As String = " "
        Dim sDeleted As String
        ' Here the IDs are ProductGroupIDs themselves and there is no master-shop mapping; an
        ' empty string lists the groups of every shop.
        If groupID <> "" Then
            sAppend = sAppend & " AND ProductGroupID IN (" & SafeIDList(groupID) & ") "
        End If

        If displayDeletedGroup = True Then
            sDeleted = " "
        Else
            sDeleted = " AND Deleted = 0 "
        End If

        ' Same ordering as ListProductGroupByGroupOfShop, so both lists show groups in the same
        ' order.
        Dim sql As String = "Select * " & _
                "From ProductGroup " & _
                "Where 1=1 " & sDeleted & sAppend & _
                " Order By ProductLevelID, ProductGroupOrdering, ProductGroupCode "
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListProductDeptByProductGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal groupID As String, ByVal displayDeletedDept As Boolean) As DataTable
        Dim sAppend As String = ""
        Dim sDeleted As String
        If groupID <> "" Then
            ' groupID holds ProductGroupIDs, so this lists the departments of those groups; an
            ' empty string lists departments of all groups.
            sAppend = sAppend & " AND pd.ProductGroupID IN (" & SafeIDList(groupID) & ") "
        End If

        If displayDeletedDept = True Then
            sDeleted = " "
        Else
            ' Only the department's own Deleted flag is tested, so a live department under a
            ' deleted group is still listed.
            sDeleted = " AND pd.Deleted = 0 "
        End If

        ' The inner join with ProductGroup drops any department whose group row is missing. It
        ' also supplies the sort keys, so departments follow their groups' ordering before their
        ' own.
        Dim sql As String = "Select pd.* " & _
                "From ProductDept pd, ProductGroup pg " & _
                "Where pg.ProductGroupID = pd.ProductGroupID " & sDeleted & sAppend & _
                " Order By pg.ProductGroupOrdering, pg.ProductGroupCode, pd.ProductDeptOrdering, pd.ProductDeptCode "
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListProductDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal deptID As String, ByVal displayDeletedDept As Boolean) As DataTable
        Dim sAppend As String = ""
        Dim sDeleted As String
        If deptID <> "" Then
            ' Same query as ListProductDeptByProductGroup; only the filtered column differs, here
            ' the departments' own IDs.
            sAppend = sAppend & " AND pd.ProductDeptID IN (" & SafeIDList(deptID) & ") "
        End If

        If displayDeletedDept = True Then
            sDeleted = " "
        Else
            sDeleted = " AND pd.Deleted = 0 "
        End If

        Dim sql As String = "Select pd.* " & _
                "From ProductDept pd, ProductGroup pg " & _
                "Where pg.ProductGroupID = pd.ProductGroupID " & sDeleted & sAppend & _
                " Order By pg.ProductGroupOrdering, pg.ProductGroupCode, pd.ProductDeptOrdering, pd.ProductDeptCode "
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListProductByProductDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal deptID As String, ByVal displayDeletedProduct As Boolean) As DataTable
        Dim sAppend As String = ""
        Dim sDeleted As String
        If deptID <> "" Then
            ' deptID holds ProductDeptIDs; an empty string returns the products of every
            ' department.
            sAppend = sAppend & " AND p.ProductDeptID IN (" & SafeIDList(deptID) & ") "
        End If

        If displayDeletedProduct = True Then
            ' An empty string instead of a space has the same effect: no Deleted condition.
            sDeleted = ""
        Else
            sDeleted = " AND p.Deleted = 0 "
        End If

        ' A product is listed only if its department and that department's group both exist.
        ' Sorting goes by group, then department, then product ordering and code. The Deleted
        ' filter applies to the product alone.
        Dim sql As String = "Select p.* " & _
                "From Products p, ProductDept pd, ProductGroup pg " & _
                "Where pg.ProductGroupID = pd.ProductGroupID AND pd.ProductDeptID = p.ProductDeptID " & sDeleted & sAppend & _
                " Order By pg.ProductGroupOrdering, pg.ProductGroupCode, pd.ProductDeptOrdering, pd.ProductDeptCode, p.ProductOrdering, p.ProductCode "
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListProduct(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal productID As String, ByVal displayDeletedProduct As Boolean) As DataTable
        Dim sAppend As String = ""
        Dim sDeleted As String
        If productID <> "" Then
            ' productID holds ProductIDs. The join and ordering match ListProductByProductDept, so
            ' a named product whose department or group row is missing is still not returned.
            sAppend = sAppend & " AND p.ProductID IN (" & SafeIDList(productID) & ") "
        End If

        If displayDeletedProduct = True Then
            sDeleted = " "
        Else
            sDeleted = " AND p.Deleted =  0 "
        End If

        Dim sql As String = "Select p.* " & _
                "From Products p, ProductDept pd, ProductGroup pg " & _
                "Where pg.ProductGroupID = pd.ProductGroupID AND pd.ProductDeptID = p.ProductDeptID " & sDeleted & sAppend & _
                " Order By pg.ProductGroupOrdering, pg.ProductGroupCode, pd.ProductDeptOrdering, pd.ProductDeptCode, p.ProductOrdering, p.ProductCode "
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListPromotionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal displayOnlyNotExpire As Boolean, ByVal showNotActivated As Boolean, ByVal showDeleted As Boolean) As DataTable
        ' The five promotion type values are joined with ", " into one IN list, so promotions of
        ' any other TypeID never appear.
        Dim sTypeID As String = _
            CInt(PromotionPriceType.PricePromotion) & ", " & _
            CInt(PromotionPriceType.SpecialPrice) & ", " & _
            CInt(PromotionPriceType.Bundle) & ", " & _
            CInt(PromotionPriceType.memberPrice) & ", " & _
            CInt(PromotionPriceType.ComboPromotion)

        Dim sAppend As String = ""
        ' showNotActivated only matters while deleted rows are hidden. (showDeleted False,
        ' showNotActivated False) adds Deleted = 0 and Activated = 1. (False, True) adds only
        ' Deleted = 0. With showDeleted True, neither flag is filtered.
        If showDeleted = False Then
            sAppend = sAppend & " AND Deleted = 0 "
            If showNotActivated = False Then
                'Active Promotion
                sAppend = sAppend & " AND Activated = 1 "
            End If
        End If

        If displayOnlyNotExpire = True Then
            ' The cut-off comes from the database server's clock, not the local machine's. A NULL
            ' PriceToDate counts as open-ended and is kept, as is any promotion whose PriceToDate
            ' is at or after that moment.
            Dim serverNow As Date = POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(dbUtil, objCnn)
            Dim sNow As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(serverNow)
            sAppend = sAppend & " AND (PriceToDate IS NULL OR PriceToDate >= " & sNow & ") "
        End If

        ' Sorted by name only, so promotions of all five types are mixed in one list.
        Dim sql As String = "Select * " & _
            "From PromotionPriceGroup " & _
            "Where TypeID IN (" & sTypeID & ") " & sAppend & _
            " Order By PromotionPriceName "
        Return dbUtil.List(sql, objCnn)
    End Function
    Public Shared Function ListMemberGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Returns only the ID, code and name of groups not marked deleted; there is no option to
        ' include deleted groups.
        Dim sql As String = "Select MemberGroupID, MemberGroupCode, MemberGroupName From MemberGroup Where Deleted = 0 Order By MemberGroupCode, MemberGroupName "

        Return dbUtil.List(sql, objCnn)
    End Function

    '---------------------------------------------------------------------
    'For Report
    Private Shared Function BackOfficeReport_GetProgramPropertyValue(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal backOfficeReportPropertyID As Integer) As DataTable
        ' The report settings are all stored under this one program type; the caller chooses the
        ' setting through backOfficeReportPropertyID.
        Const MODULE_BACKOFFICEREPORT As Integer = 9

        Dim sql As String = "Select PropertyValue, PropertyTextValue, PropertyDateValue From ProgramPropertyValue Where ProgramTypeid = " & MODULE_BACKOFFICEREPORT & _
                        " AND PropertyID = " & backOfficeReportPropertyID

        ' Every matching row is returned. The readers below look only at the first row and treat
        ' an empty table as the setting being absent.
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function BackOfficeReport_IsDisplayShopByMasterShop(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim dt As DataTable = BackOfficeReport_GetProgramPropertyValue(dbUtil, objCnn, 1)

        ' No stored row gives 0; otherwise the stored PropertyValue is converted with CInt, so
        ' callers get whatever integer was saved, not only 0 or 1.
        If dt.Rows.Count = 0 Then Return 0
        Return CInt(dt.Rows(0).Item("PropertyValue"))

    End Function

    Public Shared Function BackOfficeReport_QA_UseAvgCostForAllColumn(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        Dim dt As DataTable = BackOfficeReport_GetProgramPropertyValue(dbUtil, objCnn, 2)

        ' An absent setting defaults to True.
        If dt.Rows.Count = 0 Then Return True

        'If Sold Avg COst then return Avg Cost is (First Avg Cost, and next have to Sold Average Cost)
        If dt.Rows(0).Item("PropertyValue") = 1 Then
            Return False
        End If


        ' Reached for every stored value other than 1, including 0; the comparison above is late
        ' bound, which works because this file does not turn Option Strict on.
        Return True

    End Function

    Public Shared Function BackOfficeReport_CreditCard_DisplayColumnFromStringValue(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As String
        Dim dt As DataTable = BackOfficeReport_GetProgramPropertyValue(dbUtil, objCnn, 3)

        ' A missing row and a NULL PropertyTextValue both give "".
        ' GetCreditCardDisplayColumnFromStringValue in ReportUtilModule reads "" as the card
        ' holder name column being off.
        If dt.Rows.Count = 0 Then Return ""
        If IsDBNull(dt.Rows(0).Item("PropertyTextValue")) = True Then Return ""

        Return CStr(dt.Rows(0).Item("PropertyTextValue"))
    End Function

    Public Shared Function Inventory_DisplayTemplateCodeInDocumentNumber(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        ' Reads an Inventory module setting through ProgramPropertyFunction rather than the local
        ' query helper; any nonzero value turns the option on.
        Dim propertyValue As Integer = ProgramPropertyFunction.GetProgramPropertyValueInDB(dbUtil, objCnn, pRoMiSeLanguage.LanguageClass.ProgramTypeClass.CProgramModuleID.Inventory, _
            1, 25, 0)
        If propertyValue = 0 Then Return False

        Return True
    End Function

    Public Shared Function Inventory_GetTemplateCodeFromDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal docID As Integer, ByVal docShopID As Integer) As String
        ' A document is keyed by DocumentID plus ShopID, and a template by TemplateID plus
        ' TemplateShopID, so both pairs must match for the join to find the template. No matching
        ' row, or a NULL code, yields "".
        Dim sql As String = "Select dp.TemplateCode " & _
                    "From Document d, DocumentTemplate dp " & _
                    "Where d.DocumentID = " & docID & " AND d.ShopID = " & docShopID & _
                        " AND d.FromTemplateID = dp.TemplateID AND  d.FromTemplateShopID = dp.TemplateShopID "
        Dim dt As DataTable = dbUtil.List(sql, objCnn)
        If dt.Rows.Count = 0 Then Return ""
        If IsDBNull(dt.Rows(0).Item("TemplateCode")) = True Then Return ""

        Return CStr(dt.Rows(0).Item("TemplateCode"))

    End Function

    Public Shared Function ListIxlaZoPromotion(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' Voucher types are picked by RequireReferenceNo equal to the integer value of
        ' ReferenceNoType.IxlaZo; deleted vouchers are left out, and the list is sorted by
        ' VoucherTypeName.
        Dim sql As String = "Select * From VoucherDetail Where Deleted = 0 AND RequireReferenceNo = " & CInt(ReferenceNoType.IxlaZo) & _
                            " Order By VoucherTypeName "
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListValueDesignFunctionTypeForReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim sql As String = "Select * From ValueDesign_FunctionType Where DisplayInReport = 1 Order By FunctionType "
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function Rensavio_ListOCEntGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' No Deleted filter is applied; every row is returned.
        Dim sql As String = "Select * From CustomReport_OCEntGroup Order By GroupID "
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function SystemHasRewardPointSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        Dim result As DataTable
        Dim sql As String = "Select * From RewardPointSetting Where Deleted = 0 "
        result = dbUtil.List(sql, objCnn)

        ' True once at least one non-deleted RewardPointSetting row exists; the rows themselves
        ' are discarded.
        If result.Rows.Count = 0 Then Return False
        Return True

    End Function

    Public Shared Function GetMemberRewardPointSummary(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal memberID As Integer) As DataTable
        ' Returns every summary row stored for the member, which may be none.
        Dim sql As String = "Select * From RewardPointsummary Where MemberID = " & memberID
        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function ListHistoryOfChangeMemberCode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal memberID As Integer) As DataTable
        ' Ascending HistoryDateTime puts the oldest change first.
        Dim sql As String = "Select * From HistoryOfChangeMemberCode Where MemberID = " & memberID & _
            " Order By HistoryDateTime "

        Return dbUtil.List(sql, objCnn)
    End Function

    Public Shared Function GetFrontFunctionForHistoryMemberCode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        ' The fixed group ID 11, together with DisplayInReport = 1, picks which front functions
        ' are returned, sorted by FrontFunctionID.
        Dim sql As String = "Select * From FrontFunctionDescription Where FrontFunctionGroupID = 11 AND DisplayInReport = 1 Order By FrontFunctionID "
        Return dbUtil.List(sql, objCnn)

    End Function

    Public Shared Function ListInventory(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer) As DataTable
        ' Joins the staff member's role to StaffRoleAccess and on to ProductLevel, keeping only
        ' levels not marked deleted. An unknown staff ID, or a role with no access rows, gives an
        ' empty table.
        Dim sql As String = "Select pl.* From Staffs s INNER JOIN StaffRoleAccess sa ON sa.StaffRoleID = s.StaffRoleID INNER JOIN ProductLevel pl ON pl.ProductLevelID = sa.ProductLevelID " & _
            "Where s.StaffID = @StaffID AND pl.Deleted = 0 Order By pl.ProductLevelCode "
        ' The staff ID is passed as the @StaffID parameter of this CDBUtil.List overload instead
        ' of being joined into the SQL text.
        Return dbUtil.List(sql, objCnn, "@StaffID", staffID)
    End Function

    'Purpose: List Prefinish Material Group
    Public Shared Function ListPrefinishMaterialGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal groupID As String, ByVal displayDeletedGroup As Boolean) As DataTable
        Dim sAppend As String = " "
        Dim sDeleted As String
        If groupID <> "" Then
            ' groupID holds MaterialGroupIDs; an empty string lists every group that qualifies.
            sAppend = sAppend & " AND mg.MaterialGroupID IN (" & SafeIDList(groupID) & ") "
        End If

        If displayDeletedGroup = True Then
            sDeleted = " "
        Else
            ' With deleted rows hidden, the group, the department and the material must all be
            ' live, so a group qualifies only through a live department holding a live material of
            ' type 2.
            sDeleted = " AND mg.Deleted = 0 AND md.Deleted = 0 AND m.Deleted = 0 "
        End If

        ' The join yields one row per matching material, and Distinct folds these back to one row
        ' per group. Groups with no material of MaterialTypeID 2 never appear, whatever the flags.
        Dim sql As String = "Select Distinct mg.* " & _
                "From MaterialGroup mg, MaterialDept md, Materials m " & _
                "Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID AND m.MaterialTypeID = 2 " & sDeleted & sAppend & _
                " Order By MaterialGroupCode, MaterialGroupName "
        Return dbUtil.List(sql, objCnn)
    End Function


    'Purpose: List Prefinish Material Dept
    Public Shared Function ListPrefinishMaterialDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal groupID As Integer, ByVal deptID As String, ByVal displayDeletedDept As Boolean) As DataTable
        Dim sAppend As String = " "
        Dim sDeleted As String
        ' groupID 0 means no group filter and an empty deptID means no department filter; both can
        ' apply together, e.g. group 4 with "10, 11" lists only those of departments 10 and 11
        ' that belong to group 4.
        If groupID <> 0 Then
            sAppend = sAppend & " AND md.MaterialGroupID = " & groupID & " "
        End If
        If deptID <> "" Then
            sAppend = sAppend & " AND md.MaterialDeptID IN (" & SafeIDList(deptID) & ") "
        End If

        If displayDeletedDept = True Then
            sDeleted = " "
        Else
            ' MaterialGroup is not joined here, so the group's own Deleted flag plays no part.
            sDeleted = " AND md.Deleted = 0 AND m.Deleted = 0 "
        End If

        ' Distinct collapses the one-row-per-material join to one row per department holding at
        ' least one material of type 2.
        Dim sql As String = "Select Distinct md.* " & _
                "From MaterialDept md, Materials m " & _
                "Where md.MaterialDeptID = m.MaterialDeptID AND m.MaterialTypeID = 2 " & sDeleted & sAppend & _
                " Order By MaterialDeptCode, MaterialDeptName "
        Return dbUtil.List(sql, objCnn)
    End Function

End Class
