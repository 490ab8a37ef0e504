''' <summary>
''' Tests the ReportShareSQL functions that list product filters: groups by shop, by master shop or
''' by ID, departments by group or ID, and products by department or ID. It also tests two
''' back-office settings read from ProgramPropertyValue. SaveProducts seeds one hierarchy that
''' includes deleted rows and orphans. Each test compares the comma-joined codes from Codes, so both
''' membership and row order are asserted. A shop linked through MasterShopLink is expected to
''' resolve to the groups of the shop whose MasterShop carries the same number.
''' </summary>
Public Class ProductFilterTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    ' Shop 1 is the master shop (MasterShop 5); shop 2 links to it; shop 3 stands alone; shop 4 links to no shop.
    Private Sub SaveProducts()
        Db.Insert("ProductLevel", "ProductLevelID", 1, "MasterShop", 5)
        Db.Insert("ProductLevel", "ProductLevelID", 2, "MasterShopLink", 5)
        Db.Insert("ProductLevel", "ProductLevelID", 3)
        Db.Insert("ProductLevel", "ProductLevelID", 4, "MasterShopLink", 9)
        ' Shop 4's link 9 matches no master shop, so the tests expect its own group G40 for it.
        Db.Insert("ProductGroup", "ProductGroupID", 40, "ProductGroupCode", "G40", "ProductLevelID", 4)
        Db.Insert("ProductGroup", "ProductGroupID", 10, "ProductGroupCode", "G10", "ProductLevelID", 1, "ProductGroupOrdering", 2)
        Db.Insert("ProductGroup", "ProductGroupID", 11, "ProductGroupCode", "G11", "ProductLevelID", 1, "ProductGroupOrdering", 1)
        ' The deleted rows G12, D111 and P1101 are expected only when the deleted argument is
        ' True.
        Db.Insert("ProductGroup", "ProductGroupID", 12, "ProductGroupCode", "G12", "ProductLevelID", 1, "Deleted", 1)
        Db.Insert("ProductGroup", "ProductGroupID", 30, "ProductGroupCode", "G30", "ProductLevelID", 3)
        Db.Insert("ProductDept", "ProductDeptID", 100, "ProductDeptCode", "D100", "ProductGroupID", 10)
        Db.Insert("ProductDept", "ProductDeptID", 110, "ProductDeptCode", "D110", "ProductGroupID", 11)
        Db.Insert("ProductDept", "ProductDeptID", 111, "ProductDeptCode", "D111", "ProductGroupID", 11, "Deleted", 1)
        ' Dept 999 hangs off group 77, which has no row, and product 9990 hangs off dept 999, so
        ' the list functions are expected to drop both.
        Db.Insert("ProductDept", "ProductDeptID", 999, "ProductDeptCode", "D999", "ProductGroupID", 77)
        Db.Insert("Products", "ProductID", 1000, "ProductCode", "P1000", "ProductDeptID", 100)
        Db.Insert("Products", "ProductID", 1100, "ProductCode", "P1100", "ProductDeptID", 110)
        Db.Insert("Products", "ProductID", 1101, "ProductCode", "P1101", "ProductDeptID", 110, "Deleted", 1)
        Db.Insert("Products", "ProductID", 9990, "ProductCode", "P9990", "ProductDeptID", 999)
    End Sub

    Private Shared Function Codes(ByVal dt As DataTable, ByVal column As String) As String
        ' Joins one column of every row with commas, keeping the row order of the result so the
        ' asserts can check it.
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(column))))
    End Function

    <Theory>
    <InlineData("2", False, "G11,G10")>
    <InlineData("2, 3", True, "G12,G11,G10,G30")>
    <InlineData("3;drop", False, "G30")>
    <InlineData("4", False, "G40")>
    <InlineData("", False, "G11,G10,G30,G40")>
    Public Sub ListProductGroupByGroupOfShop_ListsTheGroupsOfTheMasterShops(ByVal shops As String, ByVal deleted As Boolean, ByVal expected As String)
        SaveProducts()
        ' Shop 2 resolves to shop 1's groups, with G11 (ordering 1) before G10 (ordering 2). With
        ' deleted rows included, G12, which has no ordering set, comes first. "3;drop" is expected
        ' to give G30 alone. An empty list gives the live groups of shops 1, 3 and 4 in that
        ' order.
        Assert.Equal(expected, Codes(ReportShareSQL.ListProductGroupByGroupOfShop(DbUtil, Cnn, shops, deleted), "ProductGroupCode"))
    End Sub

    <Fact>
    Public Sub ListProductGroupByShop_ListsOneShopOrEveryShop()
        SaveProducts()
        ' Shop 2 again resolves to shop 1's groups, while 0 lists the groups of every shop.
        Assert.Equal("G11,G10", Codes(ReportShareSQL.ListProductGroupByShop(DbUtil, Cnn, 2, False), "ProductGroupCode"))
        Assert.Equal("G11,G10,G30,G40", Codes(ReportShareSQL.ListProductGroupByShop(DbUtil, Cnn, 0, False), "ProductGroupCode"))
    End Sub

    <Fact>
    Public Sub ListProductGroup_ListsChosenGroups()
        SaveProducts()
        Assert.Equal("G12,G10", Codes(ReportShareSQL.ListProductGroup(DbUtil, Cnn, "12,10", True), "ProductGroupCode"))
        ' Without deleted rows, G12 is dropped from the chosen IDs.
        Assert.Equal("G10", Codes(ReportShareSQL.ListProductGroup(DbUtil, Cnn, "12,10", False), "ProductGroupCode"))
    End Sub

    <Fact>
    Public Sub ListProductDeptByProductGroupAndListProductDept_KeepDeptsOfExistingGroups()
        SaveProducts()
        Assert.Equal("D110,D111", Codes(ReportShareSQL.ListProductDeptByProductGroup(DbUtil, Cnn, "11", True), "ProductDeptCode"))
        ' An empty group list takes every live dept whose group exists. D110 of G11 comes before
        ' D100 of G10, following the group ordering, and D999 is dropped because group 77 is
        ' missing.
        Assert.Equal("D110,D100", Codes(ReportShareSQL.ListProductDeptByProductGroup(DbUtil, Cnn, "", False), "ProductDeptCode"))
        ' Of the chosen IDs, 111 is deleted and 999 belongs to a missing group, so only D100
        ' remains.
        Assert.Equal("D100", Codes(ReportShareSQL.ListProductDept(DbUtil, Cnn, "100, 111, 999", False), "ProductDeptCode"))
        Assert.Equal("D110,D111,D100", Codes(ReportShareSQL.ListProductDept(DbUtil, Cnn, "", True), "ProductDeptCode"))
    End Sub

    <Fact>
    Public Sub ListProductByProductDeptAndListProduct_KeepProductsOfExistingDepts()
        SaveProducts()
        Assert.Equal("P1100,P1101", Codes(ReportShareSQL.ListProductByProductDept(DbUtil, Cnn, "110", True), "ProductCode"))
        ' Products follow the same rules through their dept and group. P1100 comes before P1000 as
        ' G11 precedes G10, and P9990 is dropped because its dept has no group.
        Assert.Equal("P1100,P1000", Codes(ReportShareSQL.ListProductByProductDept(DbUtil, Cnn, "", False), "ProductCode"))
        Assert.Equal("P1000", Codes(ReportShareSQL.ListProduct(DbUtil, Cnn, "1000,1101,9990", False), "ProductCode"))
        Assert.Equal("P1100,P1101,P1000", Codes(ReportShareSQL.ListProduct(DbUtil, Cnn, "", True), "ProductCode"))
    End Sub

    <Fact>
    Public Sub ReportSettings_ReadProgramPropertiesOfTheBackOffice()
        ' With no property rows, the test expects 0 and True. After the three inserts it expects 2
        ' and False.
        Assert.Equal(0, ReportShareSQL.BackOfficeReport_IsDisplayShopByMasterShop(DbUtil, Cnn))
        Assert.True(ReportShareSQL.BackOfficeReport_QA_UseAvgCostForAllColumn(DbUtil, Cnn))
        Db.Insert("ProgramPropertyValue", "ProgramTypeID", 9, "PropertyID", 1, "PropertyValue", 2)
        Db.Insert("ProgramPropertyValue", "ProgramTypeID", 9, "PropertyID", 2, "PropertyValue", 1)
        Db.Insert("ProgramPropertyValue", "ProgramTypeID", 2, "PropertyID", 2, "PropertyValue", 0)
        Assert.Equal(2, ReportShareSQL.BackOfficeReport_IsDisplayShopByMasterShop(DbUtil, Cnn))
        Assert.False(ReportShareSQL.BackOfficeReport_QA_UseAvgCostForAllColumn(DbUtil, Cnn))
    End Sub
End Class
