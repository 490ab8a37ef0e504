''' <summary>
''' Tests the prefinish report by material and the shared listing helpers for material groups,
''' departments, inventories and document templates, against a database filled per test.
''' SaveMaterialsAndDocuments builds the material tree, the units and four documents in shop 3. Run
''' calls PrefinishReport_ByMaterial over Day1 through the day after Day2, with or without a group,
''' a material code and per-date splitting. The tests then look for exact HTML fragments, using
''' Cells to join the expected right-aligned cells. HasOrderAmountDocumentForPrefinish in
''' DocumentTypeProperty adds the PAR columns, which compare the prefinish amounts with the order
''' amount document of the same material.
''' </summary>
Public Class PrefinishReportTests
    Inherits DatabaseTest

    Private ReadOnly Report As New BackOfficeReport()
    Private ReadOnly Day1 As New Date(2024, 3, 10)
    Private ReadOnly Day2 As New Date(2024, 3, 20)
    ''' <summary>
    ''' Document type IDs come from the front-end sale controller, so the saved documents and unit
    ''' setting match the report's type filters.
    ''' </summary>
    Private Const PREFINISH As Integer = POSDBSQLFront.ProcessSaleController.DocumentType.PRE_FINISH
    Private Const ORDER_AMOUNT As Integer = POSDBSQLFront.ProcessSaleController.DocumentType.ORDER_AMOUNT_PRE_FINISH

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    Private Sub SaveMaterial(ByVal id As Integer, ByVal code As String, ByVal name As String, ByVal deptID As Integer, ByVal unitSmallID As Integer, ByVal deleted As Integer)
        Db.Insert("Materials", "MaterialID", id, "MaterialCode", code, "MaterialName", name, "MaterialDeptID", deptID, "UnitSmallID", unitSmallID, _
                  "MaterialTypeID", 2, "Deleted", deleted)
    End Sub

    ''' <summary>
    ''' The ParamArray holds pairs of material ID and small-unit amount. An odd count throws when it
    ''' reads index i + 1.
    ''' </summary>
    Private Sub SaveDocument(ByVal docID As Integer, ByVal docDate As Date, ByVal docType As Integer, ByVal status As Integer, ByVal ParamArray materialAmounts() As Object)
        Db.Insert("Document", "DocumentID", docID, "ShopID", 3, "DocumentDate", docDate, "DocumentStatus", status, "DocumentTypeID", docType, "ProductLevelID", 3)
        For i As Integer = 0 To materialAmounts.Length - 1 Step 2
            Db.Insert("DocDetail", "DocumentID", docID, "ShopID", 3, "ProductID", materialAmounts(i), "UnitSmallAmount", materialAmounts(i + 1))
        Next
    End Sub

    ' Flour is counted in grams and shown in kg (its prefinish unit setting); Sugar has only a 1:1 ratio.
    Private Sub SaveMaterialsAndDocuments()
        ' Group 2 is deleted, and Salt sits in its department, so the report never shows Salt.
        Db.Insert("MaterialGroup", "MaterialGroupID", 1, "MaterialGroupCode", "G1", "MaterialGroupName", "Dry")
        Db.Insert("MaterialGroup", "MaterialGroupID", 2, "MaterialGroupCode", "G2", "MaterialGroupName", "Old", "Deleted", 1)
        Db.Insert("MaterialDept", "MaterialDeptID", 1, "MaterialDeptCode", "D1", "MaterialDeptName", "Baking", "MaterialGroupID", 1)
        Db.Insert("MaterialDept", "MaterialDeptID", 2, "MaterialDeptCode", "D2", "MaterialDeptName", "Gone", "MaterialGroupID", 2)
        SaveMaterial(100, "M100", "Flour", 1, 1, 0)
        SaveMaterial(101, "M101", "Sugar", 1, 2, 0)
        SaveMaterial(102, "M102", "Salt", 2, 2, 0)
        Db.Insert("UnitSmall", "UnitSmallID", 1, "UnitSmallName", "g")
        Db.Insert("UnitSmall", "UnitSmallID", 2, "UnitSmallName", "pc")
        Db.Insert("UnitLarge", "UnitLargeID", 1, "UnitLargeName", "kg")
        Db.Insert("UnitLarge", "UnitLargeID", 2, "UnitLargeName", "box")
        ' 1 kg is 1000 g. The order-amount unit setting makes Flour show in kg, while Sugar's 1:1
        ' ratio shows it in box.
        Db.Insert("UnitRatio", "UnitSmallID", 1, "UnitLargeID", 1, "UnitLargeRatio", 1, "UnitSmallRatio", 1000)
        Db.Insert("UnitRatio", "UnitSmallID", 2, "UnitLargeID", 2, "UnitLargeRatio", 1, "UnitSmallRatio", 1)
        Db.Insert("MaterialDocumentTypeUnitSetting", "DocumentTypeID", ORDER_AMOUNT, "SettingGroupID", 1, "MaterialID", 100, _
                  "SelectUnitLargeID", 1, "UnitSmallID", 1, "IsDefault", 1)
        ' The expected Flour total of 2 kg is (500 + 1500) / 1000, so the status-1 document 4 with
        ' 7000 g is left out. Document 3 supplies the 2.5 kg and 4 box order amounts.
        SaveDocument(1, Day1, PREFINISH, 2, 100, 500D, 101, 4D)
        SaveDocument(2, Day2, PREFINISH, 2, 100, 1500D)
        SaveDocument(3, Day1, ORDER_AMOUNT, 2, 100, 2500D, 101, 4D)
        SaveDocument(4, Day1, PREFINISH, 1, 100, 7000D)
    End Sub

    Private Function Run(ByVal byDate As Boolean, Optional ByVal groupID As String = "", Optional ByVal materialCode As String = "") As String
        ' The end date is a day past Day2 so that document 2, dated Day2, falls inside the range.
        ' Shop 3 matches SaveDocument.
        Return Report.PrefinishReport_ByMaterial(Cnn, "gray", "admin", 1, Day1, Day2.AddDays(1), 3, groupID, "", materialCode, byDate, Db.LangPath, 1)
    End Function

    Private Shared Function Cells(ByVal ParamArray texts() As String) As String
        ' The strings are joined with the closing and opening tags of a right-aligned cell, so the
        ' expected values must sit in consecutive cells.
        Return String.Join("</td><td align=""right"" class=""smallText"" bgcolor=""gray"">", texts)
    End Function

    <Fact>
    Public Sub ByMaterial_SumsEachMaterialInItsUnit()
        SaveMaterialsAndDocuments()
        Dim html As String = Run(False)

        Assert.Contains(">1.</td><td align=""left"" class=""smallText"" bgcolor=""gray"">M100</td><td align=""left"" class=""smallText"" bgcolor=""gray"">Flour</td>" & _
                        "<td align=""right"" class=""smallText"" bgcolor=""gray"">2</td><td align=""left"" class=""smallText"" bgcolor=""gray"">kg<", html)
        Assert.Contains(">Sugar</td><td align=""right"" class=""smallText"" bgcolor=""gray"">4</td><td align=""left"" class=""smallText"" bgcolor=""gray"">box<", html)
        Assert.DoesNotContain(">PAR<", html)
        Assert.DoesNotContain("Salt", html)
    End Sub

    <Fact>
    Public Sub ByMaterialWithPar_ShowsTheOrderAmountAndDifference()
        SaveMaterialsAndDocuments()
        Db.Insert("DocumentTypeProperty", "DocumentTypeID", PREFINISH, "HasOrderAmountDocumentForPrefinish", 1)
        Dim html As String = Run(False)

        Assert.Contains(">PAR<", html)
        ' Flour's difference is 2 - 2.5 = -0.5, which is -20 % of the 2.5 order amount. Sugar's 4
        ' against 4 gives 0 %.
        Assert.Contains(">Flour</td><td align=""right"" class=""smallText"" bgcolor=""gray"">" & Cells("2", "2.5", "-0.5") & _
                        "</td><td align=""center"" class=""smallText"" bgcolor=""gray"">-20%<", html)
        Assert.Contains(">Sugar</td><td align=""right"" class=""smallText"" bgcolor=""gray"">" & Cells("4", "4", "0") & _
                        "</td><td align=""center"" class=""smallText"" bgcolor=""gray"">0%<", html)
    End Sub

    <Fact>
    Public Sub ByMaterialByDate_GivesATableAMaterialWithItsSummary()
        SaveMaterialsAndDocuments()
        Db.Insert("DocumentTypeProperty", "DocumentTypeID", PREFINISH, "HasOrderAmountDocumentForPrefinish", 1)
        ' With byDate each material gets its own table, headed by code and name.
        Dim html As String = Run(True)

        Assert.StartsWith("M100 : Flour<br><table", html)
        ' On the 10th the 500 g of document 1 (0.5 kg) meets the whole 2.5 kg order, giving -2. On
        ' the 20th there is no order amount, so the percentage shows N/A.
        Assert.Contains(">10/03/2024</td><td align=""left"" class=""smallText"" bgcolor=""gray"">Flour</td><td align=""right"" class=""smallText"" bgcolor=""gray"">" & _
                        Cells("0.5", "2.5", "-2"), html)
        Assert.Contains(">20/03/2024</td><td align=""left"" class=""smallText"" bgcolor=""gray"">Flour</td><td align=""right"" class=""smallText"" bgcolor=""gray"">" & _
                        Cells("1.5", "0", "1.5") & "</td><td align=""center"" class=""smallText"" bgcolor=""gray"">N/A<", html)
        Assert.Contains(">Summary</td><td align=""right"" class=""smallText"" bgcolor=""gray"">" & Cells("2", "2.5", "-0.5") & _
                        "</td><td align=""center"" class=""smallText"" bgcolor=""gray"">-20%</td><td align=""left"" class=""smallText"" bgcolor=""gray"">kg</td></tr></table><br>M101 : Sugar<br>", html)
        Assert.EndsWith("</tr></table><br>", html)
    End Sub

    <Theory>
    <InlineData(True, "", "M999")>
    <InlineData(False, "2", "")>
    Public Sub ByMaterial_NothingSelected_GivesNoRows(ByVal byDate As Boolean, ByVal groupID As String, ByVal materialCode As String)
        SaveMaterialsAndDocuments()
        Dim html As String = Run(byDate, groupID, materialCode)

        ' By date, a code with no match gives an empty string. Without dates, the deleted group 2
        ' still gives the header table but no data cells.
        If byDate Then
            Assert.Equal("", html)
        Else
            Assert.DoesNotContain("<td", html)
            Assert.EndsWith("</tr></table><br>", html)
        End If
    End Sub

    <Fact>
    Public Sub ListPrefinishMaterialGroupAndDept_HideDeletedUnlessAsked()
        SaveMaterialsAndDocuments()
        ' Joins one column of every returned row with commas, keeping the query's row order.
        Dim names = Function(dt As DataTable, col As String) String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(col))))

        Assert.Equal("Dry", names(ReportShareSQL.ListPrefinishMaterialGroup(DbUtil, Cnn, "", False), "MaterialGroupName"))
        Assert.Equal("Dry,Old", names(ReportShareSQL.ListPrefinishMaterialGroup(DbUtil, Cnn, "", True), "MaterialGroupName"))
        ' The expected Old shows that the group ID list "2;x" selects group 2 only.
        Assert.Equal("Old", names(ReportShareSQL.ListPrefinishMaterialGroup(DbUtil, Cnn, "2;x", True), "MaterialGroupName"))
        Db.Execute("UPDATE Materials SET Deleted = 1 WHERE MaterialID = 102")
        Assert.Equal("Baking", names(ReportShareSQL.ListPrefinishMaterialDept(DbUtil, Cnn, 0, "", False), "MaterialDeptName"))
        Assert.Equal("Baking,Gone", names(ReportShareSQL.ListPrefinishMaterialDept(DbUtil, Cnn, 0, "", True), "MaterialDeptName"))
        Assert.Equal("Gone", names(ReportShareSQL.ListPrefinishMaterialDept(DbUtil, Cnn, 2, "1,2", True), "MaterialDeptName"))
    End Sub

    <Fact>
    Public Sub TemplateCodeInDocumentNumber_FollowsTheSettingAndTheTemplate()
        ' With no ProgramProperty row the template code is off. The row for program type 2, key 1
        ' and property 25 turns it on.
        Assert.False(ReportShareSQL.Inventory_DisplayTemplateCodeInDocumentNumber(DbUtil, Cnn))
        Db.Insert("ProgramProperty", "ProgramTypeID", 2, "KeyID", 1, "PropertyID", 25, "PropertyValue", 1)
        Assert.True(ReportShareSQL.Inventory_DisplayTemplateCodeInDocumentNumber(DbUtil, Cnn))

        Db.Insert("Document", "DocumentID", 1, "ShopID", 3, "FromTemplateID", 5, "FromTemplateShopID", 3)
        Db.Insert("Document", "DocumentID", 2, "ShopID", 3, "FromTemplateID", 6, "FromTemplateShopID", 3)
        Db.Insert("DocumentTemplate", "TemplateID", 5, "TemplateShopID", 3, "TemplateCode", "TPL-A")
        Db.Insert("DocumentTemplate", "TemplateID", 6, "TemplateShopID", 3)
        ' Document 2's template has no code and shop 4 has no document 1, and both give an empty
        ' string.
        Assert.Equal("TPL-A", ReportShareSQL.Inventory_GetTemplateCodeFromDocument(DbUtil, Cnn, 1, 3))
        Assert.Equal("", ReportShareSQL.Inventory_GetTemplateCodeFromDocument(DbUtil, Cnn, 2, 3))
        Assert.Equal("", ReportShareSQL.Inventory_GetTemplateCodeFromDocument(DbUtil, Cnn, 1, 4))
    End Sub

    <Fact>
    Public Sub ListInventory_GivesTheInventoriesOfTheStaffRole()
        ' Staff 8 has role 4, which reaches levels 3 and 5. Level 5 is deleted and level 6 belongs
        ' to role 9, so only Kitchen is expected.
        Db.Insert("Staffs", "StaffID", 8, "StaffRoleID", 4)
        Db.Insert("StaffRoleAccess", "StaffRoleID", 4, "ProductLevelID", 3)
        Db.Insert("StaffRoleAccess", "StaffRoleID", 4, "ProductLevelID", 5)
        Db.Insert("StaffRoleAccess", "StaffRoleID", 9, "ProductLevelID", 6)
        Db.Insert("ProductLevel", "ProductLevelID", 3, "ProductLevelCode", "I3", "ProductLevelName", "Kitchen")
        Db.Insert("ProductLevel", "ProductLevelID", 5, "ProductLevelCode", "I5", "ProductLevelName", "Closed", "Deleted", 1)
        Db.Insert("ProductLevel", "ProductLevelID", 6, "ProductLevelCode", "I6", "ProductLevelName", "Bar")
        Db.Insert("FrontFunctionDescription", "FrontFunctionID", 1, "FrontFunctionGroupID", 11, "DisplayInReport", 1)

        Dim dt As DataTable = ReportShareSQL.ListInventory(DbUtil, Cnn, 8)

        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("Kitchen", dt.Rows(0)("ProductLevelName"))
    End Sub
End Class
