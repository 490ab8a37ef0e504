Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

''' <summary>
''' One line of a report of the front, as the back office draws it.
''' </summary>
Public Class FrontReportForBackOffice_Data
    ''' <summary>
    ''' Of these kinds, the end-day report below builds only TextSingleColumn for titles, EmptyRow
    ''' for the gap before each section and LeftRemarkText for a label with its amount.
    ''' </summary>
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

    ''' <summary>
    ''' AddLine never sets IsHeader or IsUnderLine, so both stay False on the lines built here;
    ''' IsBold marks the titles and the Total Payment line.
    ''' </summary>
    Public IsHeader As Boolean
    Public IsBold As Boolean
    Public IsUnderLine As Boolean
    ''' <summary>
    ''' AddLine puts the label in LeftText and the formatted amount, or "", in RightText; CenterText
    ''' keeps its empty default on every line built here.
    ''' </summary>
    Public LeftText As String = ""
    Public CenterText As String = ""
    Public RightText As String = ""
    Public LineType As ReportLineType
End Class

''' <summary>
''' Builds the end-day session report as a flat list of lines owned by the caller; the three public
''' entry points differ only in which of the two sections they ask for.
''' </summary>
Module BackOfficeReportFromFront

    ''' <summary>
    ''' Asks for both sections, sale first and non-sale after.
    ''' </summary>
    Public Function Session_EndDaySessionReportList_CombineSaleAndNonSale(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal staffID As Integer, _
        ByVal langID As Integer, ByVal startSessionDate As String, ByVal endSessionDate As String, ByVal lines As List(Of FrontReportForBackOffice_Data), ByRef errMsg As String) As Boolean
        Return EndDaySessionReportList(dbUtil, objCnn, shopID, langID, startSessionDate, endSessionDate, True, True, lines, errMsg)
    End Function

    ''' <summary>
    ''' Only the non-sale section: opening amount, cash in and cash out.
    ''' </summary>
    Public Function Session_EndDaySessionReportList_NonSaleOnly(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal staffID As Integer, _
        ByVal langID As Integer, ByVal startSessionDate As String, ByVal endSessionDate As String, ByVal lines As List(Of FrontReportForBackOffice_Data), ByRef errMsg As String) As Boolean
        Return EndDaySessionReportList(dbUtil, objCnn, shopID, langID, startSessionDate, endSessionDate, False, True, lines, errMsg)
    End Function

    ''' <summary>
    ''' Only the sale section: receipt totals and the amount of each pay type.
    ''' </summary>
    Public Function Session_EndDaySessionReportList_SaleOnly(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal staffID As Integer, _
        ByVal langID As Integer, ByVal startSessionDate As String, ByVal endSessionDate As String, ByVal lines As List(Of FrontReportForBackOffice_Data), ByRef errMsg As String) As Boolean
        Return EndDaySessionReportList(dbUtil, objCnn, shopID, langID, startSessionDate, endSessionDate, True, False, lines, errMsg)
    End Function

    ''' <summary>
    ''' Adds the lines of the shop's sessions whose SessionDate is from startSessionDate up to, not
    ''' including, endSessionDate (MySQL date literals): a header with the shop and the dates, then
    ''' the sale lines (totals of the sold receipts and the amount of each pay type) and/or the
    ''' non-sale lines (opening amount, cash in and cash out). On an error the text goes to errMsg
    ''' and the result is False.
    ''' </summary>
    Private Function EndDaySessionReportList(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, _
        ByVal langID As Integer, ByVal startSessionDate As String, ByVal endSessionDate As String, ByVal withSale As Boolean, ByVal withNonSale As Boolean, _
        ByVal lines As List(Of FrontReportForBackOffice_Data), ByRef errMsg As String) As Boolean
        Dim strSQL As String
        Dim dtData As DataTable
        Try
            ' Runs before anything reads FormatObject: its CultureString builds the culture on the
            ' next line, and DateFormat and CurrencyFormat format the dates and amounts below.
            Fm.FormatParam(FormatObject, langID, objCnn)
            ' A culture name that .NET does not know makes this constructor throw, which the Catch
            ' turns into errMsg and False before any line is added.
            Dim objCultureInfo As New Globalization.CultureInfo(FormatObject.CultureString)

            ' The dates are pasted in as text, so each must already be a quoted MySQL date
            ' literal; only the shop is a parameter, which is why every query that appends this
            ' clause binds @ShopID. The range is half-open, so a session on the end date is left
            ' out.
            Dim strSessionWhere As String = " Where se.ShopID = @ShopID AND se.SessionDate >= " & startSessionDate & _
                " AND se.SessionDate < " & endSessionDate

            AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.TextSingleColumn, "End Day Session Report", "", True)
            ' A shop ID with no ProductLevel row only drops the shop line; the report goes on.
            dtData = dbUtil.List("Select ProductLevelCode, ProductLevelName From ProductLevel Where ProductLevelID = @ShopID", objCnn, "@ShopID", shopID)
            If dtData.Rows.Count > 0 Then
                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.TextSingleColumn, "Shop: " & dtData.Rows(0)("ProductLevelCode") & " " & dtData.Rows(0)("ProductLevelName"), "", True)
            End If
            ' The end date is not in the report, so the last day shown is the one before it.
            dtData = ReportSQL.ReturnDataValueFromMySQLDateText(dbUtil, objCnn, startSessionDate, endSessionDate)
            ' Rows(0) is read without a count check; if the date query gives no row or a value
            ' CDate cannot convert, the exception ends in the Catch with the first header lines
            ' already added.
            AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.TextSingleColumn, _
                "Session Date: " & CDate(dtData.Rows(0)("StartDate")).ToString(FormatObject.DateFormat, objCultureInfo) & " - " & _
                CDate(dtData.Rows(0)("EndDate")).AddDays(-1).ToString(FormatObject.DateFormat, objCultureInfo), "", True)

            If withSale = True Then
                ' An aggregate with no Group By returns exactly one row even when nothing matches,
                ' and IFNULL turns the empty sums into 0, so Rows(0) exists and MoneyText gets 0
                ' rather than DBNull. Only SALE receipts count, each tied to a session of the shop
                ' by SessionID, ComputerID and ShopID.
                strSQL = "Select IFNULL(Sum(ot.ReceiptSalePrice), 0) as ReceiptSalePrice, IFNULL(Sum(ot.ReceiptDiscount), 0) as ReceiptDiscount, " & _
                    "IFNULL(Sum(ot.ServiceCharge), 0) as ServiceCharge, IFNULL(Sum(ot.TransactionVAT), 0) as TransactionVAT, " & _
                    "IFNULL(Sum(ot.ReceiptPayPrice), 0) as ReceiptPayPrice " & _
                    "From SessionEnquiry se INNER JOIN OrderTransaction ot ON ot.SessionID = se.SessionID AND ot.ComputerID = se.ComputerID AND ot.ShopID = se.ShopID " & _
                    strSessionWhere & " AND ot.TransactionStatusID = " & POSDBSQLFront.TransactionStatus.SALE
                dtData = dbUtil.List(strSQL, objCnn, "@ShopID", shopID)

                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.EmptyRow, "", "", False)
                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.TextSingleColumn, "Sale", "", True)
                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.LeftRemarkText, "Total Sale", MoneyText(dtData.Rows(0)("ReceiptSalePrice"), objCultureInfo), False)
                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.LeftRemarkText, "Discount", MoneyText(dtData.Rows(0)("ReceiptDiscount"), objCultureInfo), False)
                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.LeftRemarkText, "Service Charge", MoneyText(dtData.Rows(0)("ServiceCharge"), objCultureInfo), False)
                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.LeftRemarkText, "VAT", MoneyText(dtData.Rows(0)("TransactionVAT"), objCultureInfo), False)
                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.LeftRemarkText, "Total Payment", MoneyText(dtData.Rows(0)("ReceiptPayPrice"), objCultureInfo), True)

                ' Unlike the totals, this grouped query gives no rows when no receipt in range was
                ' paid, leaving the Payment title alone. E.g. payments of 100 and 50 in one pay
                ' type and 200 in another give two lines, 150 and 200, ordered by PayTypeOrdering,
                ' then TypeID.
                strSQL = "Select pt.TypeID, pt.DisplayName, Sum(pd.Amount) as Amount " & _
                    "From SessionEnquiry se INNER JOIN OrderTransaction ot ON ot.SessionID = se.SessionID AND ot.ComputerID = se.ComputerID AND ot.ShopID = se.ShopID " & _
                    "INNER JOIN PayDetail pd ON ot.TransactionID = pd.TransactionID AND ot.ComputerID = pd.ComputerID " & _
                    "INNER JOIN PayType pt ON pd.PayTypeID = pt.TypeID " & _
                    strSessionWhere & " AND ot.TransactionStatusID = " & POSDBSQLFront.TransactionStatus.SALE & _
                    " Group By pt.TypeID, pt.DisplayName, pt.PayTypeOrdering Order By pt.PayTypeOrdering, pt.TypeID "
                dtData = dbUtil.List(strSQL, objCnn, "@ShopID", shopID)

                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.EmptyRow, "", "", False)
                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.TextSingleColumn, "Payment", "", True)
                For Each dr As DataRow In dtData.Rows
                    AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.LeftRemarkText, dr("DisplayName"), MoneyText(dr("Amount"), objCultureInfo), False)
                Next
            End If

            If withNonSale = True Then
                ' Summed over the sessions, not their receipts, so a session with no sale still
                ' adds its opening amount; IFNULL again keeps the one row at 0 when no session is
                ' in range.
                dtData = dbUtil.List("Select IFNULL(Sum(se.OpenSessionAmount), 0) as OpenSessionAmount From SessionEnquiry se " & strSessionWhere, objCnn, "@ShopID", shopID)

                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.EmptyRow, "", "", False)
                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.TextSingleColumn, "Non Sale", "", True)
                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.LeftRemarkText, "Open Session Amount", MoneyText(dtData.Rows(0)("OpenSessionAmount"), objCultureInfo), False)

                ' CashMovement is -1 for cash in and 1 for cash out.
                strSQL = "Select IFNULL(Sum(CASE WHEN co.CashMovement = -1 THEN co.TotalCashOutPrice END), 0) as CashIn, " & _
                    "IFNULL(Sum(CASE WHEN co.CashMovement = 1 THEN co.TotalCashOutPrice END), 0) as CashOut " & _
                    "From SessionEnquiry se INNER JOIN CashOutOrderTransaction co ON co.SessionID = se.SessionID AND co.ComputerID = se.ComputerID AND co.ShopID = se.ShopID " & _
                    strSessionWhere & " AND co.TransactionStatusID = " & BackOfficeClass.ReportTransactionStatus.Valid
                ' A CASE without ELSE yields NULL for the other movement, so each Sum counts only
                ' its own rows: a cash in of 500 and a cash out of 200 give CashIn 500 and CashOut
                ' 200, both positive. Only Valid rows count, so void and refund rows are left out.
                dtData = dbUtil.List(strSQL, objCnn, "@ShopID", shopID)

                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.LeftRemarkText, "Cash In", MoneyText(dtData.Rows(0)("CashIn"), objCultureInfo), False)
                AddLine(lines, FrontReportForBackOffice_Data.ReportLineType.LeftRemarkText, "Cash Out", MoneyText(dtData.Rows(0)("CashOut"), objCultureInfo), False)
            End If

            Return True
        Catch ex As Exception
            ' Lines added before the error stay in the list, so the caller gets a partial report
            ' together with False.
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' CDec converts the numeric cell, then CurrencyFormat is applied in the report's culture, so
    ''' digit grouping and the decimal mark follow that culture; a DBNull would throw, which the
    ''' IFNULL in the totals queries avoids.
    ''' </summary>
    Private Function MoneyText(ByVal value As Object, ByVal objCultureInfo As Globalization.CultureInfo) As String
        Return CDec(value).ToString(FormatObject.CurrencyFormat, objCultureInfo)
    End Function

    Private Sub AddLine(ByVal lines As List(Of FrontReportForBackOffice_Data), ByVal lineType As FrontReportForBackOffice_Data.ReportLineType, _
        ByVal leftText As String, ByVal rightText As String, ByVal isBold As Boolean)
        Dim data As New FrontReportForBackOffice_Data
        data.LineType = lineType
        data.LeftText = leftText
        data.RightText = rightText
        data.IsBold = isBold
        lines.Add(data)
    End Sub

End Module
