''' <summary>
''' Checks how BackOfficeReport reads its language files and one credit card report setting. The
''' language tests load page 6 from the XML under Db.BackOfficePath and look up texts by ID and
''' language column. They expect the given default whenever the file, ID, column or value is absent.
''' The setting test writes ProgramPropertyValue rows and reads back the card holder column flag.
''' </summary>
Public Class LanguageAndSettingTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    <Fact>
    Public Sub GetLanguageDataTable_ReadsTheTextsOfThePageFromTheShippedFile()
        Dim dt As DataTable = BackOfficeReport.GetLanguageDataTable(Db.BackOfficePath, "", "6", 2)

        ' The page has 41 text rows; ID 34 in lang1 and ID 35 in lang2 serve as known texts.
        Assert.Equal(41, dt.Rows.Count)
        Assert.Equal("Product Code", BackOfficeReport.GetLanguageText(dt, 34, "lang1", "Default"))
        Assert.Equal("ชื่อสินค้า", BackOfficeReport.GetLanguageText(dt, 35, "lang2", "Default"))
    End Sub

    <Theory>
    <InlineData("Missing.xml", 34, "lang1")>
    <InlineData("Language09.xml", 999, "lang1")>
    <InlineData("Language09.xml", 34, "lang9")>
    <InlineData("Language09.xml", 1, "lang1")>
    Public Sub GetLanguageText_GivesTheDefaultForMissingFileTextColumnOrValue(ByVal fileName As String, ByVal textID As Integer, ByVal column As String)
        Dim dt As DataTable = BackOfficeReport.GetLanguageDataTable(Db.BackOfficePath, fileName, "6", 2)

        ' A missing file gives an empty table, so every lookup falls back to the default.
        Assert.Equal(If(fileName = "Missing.xml", 0, 41), dt.Rows.Count)
        Assert.Equal("Default", BackOfficeReport.GetLanguageText(dt, textID, column, "Default"))
    End Sub

    ''' <summary>setting Nothing saves no row of the setting; "NULL" saves one with a NULL text.</summary>
    <Theory>
    <InlineData("1,0", True)>
    <InlineData("0,1", False)>
    <InlineData("yes", False)>
    <InlineData("NULL", False)>
    <InlineData(Nothing, False)>
    Public Sub CreditCardReport_CardHolderColumnIsOnWhenTheFirstEntryIs1(ByVal setting As String, ByVal expected As Boolean)
        ' These rows belong to other program type and property pairs, so only program type 9,
        ' property 3 can decide the flag. The flag is on only when that row's first
        ' comma-separated entry is 1.
        Db.Insert("ProgramPropertyValue", "ProgramTypeID", 9, "PropertyID", 2, "PropertyTextValue", "1")
        Db.Insert("ProgramPropertyValue", "ProgramTypeID", 1, "PropertyID", 3, "PropertyTextValue", "1")
        If setting IsNot Nothing Then
            Db.Insert("ProgramPropertyValue", "ProgramTypeID", 9, "PropertyID", 3, "PropertyTextValue", If(setting = "NULL", DBNull.Value, setting))
        End If

        Assert.Equal(expected, BackOfficeReport.CreditCardReport_GetDisplayAdditionalColumn(DbUtil, Cnn).Column_CardHolderName)
    End Sub
End Class
