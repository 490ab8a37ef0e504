Imports System.Globalization
Imports MySql.Data.MySqlClient

Namespace Global.pRoMiSeUtil

    Public Module pRoMiSeUtil

        ''' <summary>
        ''' A quoted MySQL date literal of the day, such as '2024-01-31'.
        ''' </summary>
        Public Function FormatDateForMySQL(ByVal d As Date) As String
            Return "'" & d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' Escapes text that the caller puts between single quotes in SQL or in a DataTable filter.
        ''' </summary>
        Public Function ReplaceSuitableStringForSQL(ByVal s As String) As String
            If s Is Nothing Then Return ""
            Return s.Replace("\", "\\").Replace("'", "''")
        End Function

        ''' <summary>
        ''' The printed receipt number: the document header, the year and month in four digits,
        ''' then the receipt number, such as RC2401/00012.
        ''' </summary>
        Public Function GetReceiptHeader(ByVal docHeader As String, ByVal receiptYear As Integer, ByVal receiptMonth As Integer, ByVal receiptID As Integer) As String
            Return docHeader & (receiptYear Mod 100).ToString("00") & receiptMonth.ToString("00") & "/" & receiptID.ToString("00000")
        End Function

        Public Function FormatDateTimeForDisplay(ByVal d As Date, ByVal format As String, ByVal cultureName As String) As String
            Return d.ToString(format, New CultureInfo(cultureName))
        End Function

        ''' <summary>
        ''' The VAT on a price that excludes VAT.
        ''' </summary>
        Public Function CalculateProductVATWithDecimalPosition(ByVal price As Decimal, ByVal vatPercent As Decimal, ByVal decimals As Integer) As Decimal
            Return Math.Round(price * vatPercent / 100D, decimals, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>
        ''' The part of a price that includes VAT left after taking the VAT out.
        ''' </summary>
        Public Function CalculateProductPriceExcludeVATWithDecimalPosition(ByVal price As Decimal, ByVal vatPercent As Decimal, ByVal decimals As Integer) As Decimal
            Return Math.Round(price * 100D / (100D + vatPercent), decimals, MidpointRounding.AwayFromZero)
        End Function

    End Module

    ''' <summary>
    ''' The display formats of one language. The defaults stand until FormatParam reads the database.
    ''' </summary>
    Public Class FormatClass
        Public CurrencyFormat As String = "#,##0.00"
        Public QtyFormat As String = "#,##0.##"
        Public PercentFormat As String = "0.00"
        Public MaterialQtyFormat As String = "#,##0.####"
        Public DateFormat As String = "dd/MM/yyyy"
        Public FullDateFormat As String = "d MMMM yyyy"
        Public TimeFormat As String = "HH:mm"
        Public ShortDateTime As String = "dd/MM/yyyy HH:mm"
        Public FullDateTimeFormat As String = "d MMMM yyyy HH:mm:ss"
        Public CultureString As String = "en-US"
    End Class

    Public Class UtilityFunction

        ''' <summary>
        ''' Reads the formats of the language from the Languages table into fmt, and returns the table
        ''' read, empty when the language has no row. A language with no row, or a format left empty,
        ''' keeps what fmt holds.
        ''' </summary>
        Public Function FormatParam(ByVal fmt As FormatClass, ByVal langID As Integer, ByVal objCnn As MySqlConnection) As DataTable
            Dim dt As DataTable = New POSMySQL.POSControl.CDBUtil().List("Select * From Languages Where LangID = @LangID", objCnn, "@LangID", langID)
            If dt.Rows.Count = 0 Then Return dt

            Dim row As DataRow = dt.Rows(0)
            fmt.CurrencyFormat = ValueOrDefault(row, "CurrencyFormat", fmt.CurrencyFormat)
            fmt.QtyFormat = ValueOrDefault(row, "QtyFormat", fmt.QtyFormat)
            fmt.PercentFormat = ValueOrDefault(row, "PercentFormat", fmt.PercentFormat)
            fmt.MaterialQtyFormat = ValueOrDefault(row, "MaterialQtyFormat", fmt.MaterialQtyFormat)
            fmt.DateFormat = ValueOrDefault(row, "DateFormat", fmt.DateFormat)
            fmt.FullDateFormat = ValueOrDefault(row, "FullDateFormat", fmt.FullDateFormat)
            fmt.TimeFormat = ValueOrDefault(row, "TimeFormat", fmt.TimeFormat)
            fmt.ShortDateTime = ValueOrDefault(row, "ShortDateTime", fmt.ShortDateTime)
            fmt.FullDateTimeFormat = ValueOrDefault(row, "FullDateTimeFormat", fmt.FullDateTimeFormat)
            fmt.CultureString = ValueOrDefault(row, "CultureString", fmt.CultureString)
            Return dt
        End Function

        Private Shared Function ValueOrDefault(ByVal row As DataRow, ByVal column As String, ByVal defaultValue As String) As String
            If IsDBNull(row(column)) OrElse CStr(row(column)) = "" Then Return defaultValue
            Return CStr(row(column))
        End Function

    End Class

    ''' <summary>
    ''' The PrepaidCardHistory.PrepaidType codes, the same as the rows of the PrepaidType table.
    ''' The top-up and refund reports also filter PrepaidCardTopupDetail.TransactionStatusID and
    ''' PrepaidCardRefundDetail.RefundStatus on Topup: a counted top-up or refund row holds 1.
    ''' </summary>
    Public Enum PrepaidType As Integer
        Topup = 1
        Refund = 2
        Transaction = 3
        TopupRealSales = 4
        ConvertFromPoint = 5
        UpdatePointLastAmount = 6
    End Enum

End Namespace
