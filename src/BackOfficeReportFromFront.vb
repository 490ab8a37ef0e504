Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

''' <summary>
''' One line of a report of the front, as the back office draws it.
''' </summary>
Public Class FrontReportForBackOffice_Data
    Public Enum ReportLineType As Integer
        TextSingleColumn = 0
        EmptyRow = 1
        InvisibleRow = 2
        TextMultipleColumn = 3
        TextThreeColumn = 4
        LeftText = 5
        LeftRemarkText = 6
        RightText = 7
        EmptyRow_NotInvisibleRow = 8
    End Enum

    Public IsHeader As Boolean
    Public IsBold As Boolean
    Public IsUnderLine As Boolean
    Public LeftText As String = ""
    Public CenterText As String = ""
    Public RightText As String = ""
    Public LineType As ReportLineType
End Class

Module BackOfficeReportFromFront

    Public Function Session_EndDaySessionReportList_CombineSaleAndNonSale(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal staffID As Integer, _
        ByVal langID As Integer, ByVal startSessionDate As String, ByVal endSessionDate As String, ByVal lines As List(Of FrontReportForBackOffice_Data), ByRef errMsg As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function Session_EndDaySessionReportList_NonSaleOnly(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal staffID As Integer, _
        ByVal langID As Integer, ByVal startSessionDate As String, ByVal endSessionDate As String, ByVal lines As List(Of FrontReportForBackOffice_Data), ByRef errMsg As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Function Session_EndDaySessionReportList_SaleOnly(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal staffID As Integer, _
        ByVal langID As Integer, ByVal startSessionDate As String, ByVal endSessionDate As String, ByVal lines As List(Of FrontReportForBackOffice_Data), ByRef errMsg As String) As Boolean
        Throw New NotImplementedException()
    End Function

End Module
