' Helpers shared by the report code: fixed report language IDs, shared formatting objects, a
' lookup that takes translated text from a report language table with a fallback, and a reader
' that turns the stored credit card column setting into a
' Report_CreditCard_DisplayAdditionalColumn. That reader gets its raw text from
' ReportShareSQL.BackOfficeReport_CreditCard_DisplayColumnFromStringValue.
Option Explicit On
Option Strict On

Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL

Module ReportUtilModule

    ''' <summary>
    ''' Members of a Module are in scope across the project, so these constants are used by name
    ''' without the module prefix.
    ''' </summary>
    Public Const SALEREPORT_LANGID As Integer = 6
    Public Const CASHINOUTREPORT_LANGID As Integer = 100
    Public Const MEMBERSTAFFDISCOUNTREPORT_LANGID As Integer = 101
    Public Const SALEREPORTBYHOURGROUP_LANGID As Integer = 102
    Public Const PRICESHIFT_LANGID As Integer = 103
    Public Const PMSMEALCODESALEREPORT_LANGID As Integer = 104
    Public Const SALEBYPRODUCTGROUPNEW_LANGID As Integer = 105
    Public Const MEMBERSALEBYPRODUCT_LANGID As Integer = 106
    Public Const REDEEMPRODUCTREPORT_LANGID As Integer = 107
    Public Const RECEIPTPROCESSTIME_LANGID As Integer = 108
    Public Const RENSAVIOSUMMARYREPORT_LANGID As Integer = 109
    Public Const BZB_REDEEM_LANGID As Integer = 200
    Public Const BZB_SALEREPORT_LANGID As Integer = 201
    Public Const GH_SALEREPORTBYPRODUCT_LANGID As Integer = 202
    Public Const PRODUCTINFLEXIBLE_LANGID As Integer = 203
    Public Const VD_LOGREPORT_LANGID As Integer = 204
    Public Const RENSAVIO_OCENTREPORT_LANGID As Integer = 205
    Public Const PREPAID_TOPUPREFUND_LANGID As Integer = 206
    Public Const PREPAID_SUMMARYHISTORY_LANGID As Integer = 207
    Public Const PREPAID_MEMBERINFO_LANGID As Integer = 208
    Public Const MEMBER_HISTORYCHANGEMEMBERCODE_LANGID As Integer = 209
    Public Const PREFINISH_REPORT_LANGID As Integer = 210

    Public Fm As New UtilityFunction
    ''' <summary>
    ''' Created when the module is first used and shared by every caller from then on.
    ''' </summary>
    Public FormatObject As New FormatClass

    Public Function RetreiveLanguageText(ByVal dtReportLang As DataTable, ByVal textID As Integer, _
        ByVal langColumnName As String, ByVal defaultText As String) As String
        ' A Nothing table is swapped for an empty one, so it ends the same way as an empty table,
        ' with defaultText.
        If dtReportLang Is Nothing Then dtReportLang = New DataTable
        If dtReportLang.Rows.Count = 0 Then Return defaultText
        ' textID is matched as a quoted literal, e.g. 12 gives the filter TextID = '12'.
        Dim textFilter As String = "TextID = '" & textID & "'"
        Dim foundRows As DataRow()

        Try
            ' Only the first matching row is read. Any failure, such as an unknown column name or
            ' a DBNull value that CStr cannot convert, returns defaultText instead of throwing.
            foundRows = dtReportLang.Select(textFilter)
            If foundRows.Length = 0 Then
                Return defaultText
            End If
            Try
                Return CStr(foundRows(0).Item(langColumnName))
            Catch ex As Exception
                Return defaultText
            End Try
        Catch ex As Exception
            Return defaultText
        End Try
    End Function

    Public Function GetLanguageText(ByVal dtReportLang As DataTable, ByVal textID As Integer, ByVal langColumnName As String, ByVal defaultText As String) As String
        ' A second name for RetreiveLanguageText; both return identical results.
        Return RetreiveLanguageText(dtReportLang, textID, langColumnName, defaultText)
    End Function

    Public Function GetCreditCardDisplayColumnFromStringValue(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Report_CreditCard_DisplayAdditionalColumn
        Dim result As New Report_CreditCard_DisplayAdditionalColumn

        ' The stored text is comma separated, with one position per optional column; only the
        ' first position is read here.
        Dim sColumn As String = ReportShareSQL.BackOfficeReport_CreditCard_DisplayColumnFromStringValue(dbUtil, objCnn)

        ' Split of an empty string still yields one empty element, so the length test passes and
        ' IsNumeric fails, leaving the flag False.
        Dim asColumn() As String = Split(sColumn, ",")
        If asColumn.Length >= 1 Then
            If IsNumeric(asColumn(0)) Then
                ' Only a first value that converts to 1 turns the column on: "1,0" gives True,
                ' while "2" or "0,1" give False.
                If CInt(asColumn(0)) = 1 Then result.Column_CardHolderName = True Else result.Column_CardHolderName = False
            Else
                result.Column_CardHolderName = False
            End If
        End If

        Return result
    End Function

End Module
