''' <summary>
''' Checks that GetDateFromStartEndMySQLDateString reads two quoted MySQL date literals back into
''' its ByRef dates, and that values that are no date give Nothing.
''' </summary>
Public Class DateRangeTests
    Inherits DatabaseTest

    Public Sub New(ByVal fixture As DatabaseFixture)
        MyBase.New(fixture)
    End Sub

    <Fact>
    Public Sub GetDateFromStartEndMySQLDateString_ReadsBothDates()
        Dim report As New BackOfficeReport()
        Dim startDate, endDate As Date
        report.GetDateFromStartEndMySQLDateString(Cnn, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(New Date(2024, 1, 31)), "'2024-02-05'", startDate, endDate)
        Assert.Equal(New Date(2024, 1, 31), startDate)
        Assert.Equal(New Date(2024, 2, 5), endDate)
    End Sub

    <Fact>
    Public Sub GetDateFromStartEndMySQLDateString_GivesNoDateForAValueThatIsNoDate()
        Dim report As New BackOfficeReport()
        ' Both dates start at today, so the test shows the method overwrites them rather than
        ' leaving them.
        Dim startDate As Date = Date.Today, endDate As Date = Date.Today
        report.GetDateFromStartEndMySQLDateString(Cnn, "NULL", "'no date'", startDate, endDate)
        Assert.Equal(Nothing, startDate)
        Assert.Equal(Nothing, endDate)
    End Sub
End Class
