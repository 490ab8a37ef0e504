' Builds the HTML table for a consolidated end-of-day session report.
' ConsolidateEndDaySessionReport picks one of three list functions from
' POSBackOfficeReportFromFront by report type and lets it fill a list of
' FrontReportForBackOffice_Data lines. If that function reports failure, the error text is
' returned instead of markup. Otherwise each line becomes one table row whose cells depend on its
' line type, with the bold and header flags mapped to CSS classes and the underline flag to <u>
' tags.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSBackOfficeReportFromFront
Imports POSBackOfficeReportFromFront.BackOfficeReportFromFront

Module SessionConsolidateReport

    Friend Function ConsolidateEndDaySessionReport( _
        ByVal dbUtil As CDBUtil, _
        ByVal objCnn As MySqlConnection, _
        ByVal GrayBGColor As String, _
        ByVal AdminBGColor As String, _
        ByVal shopID As Integer, _
        ByVal staffID As Integer, _
            ByVal langID As Integer, _
            ByVal consolidateReportType As Integer, _
        ByVal startSessionDate As String, _
        ByVal endSessionDate As String) As String

        Dim lstData As New List(Of FrontReportForBackOffice_Data)
        Dim Result As Boolean = False
        Dim strErr As String = ""

        ' 0 calls the CombineSaleAndNonSale list and 2 the NonSaleOnly list; every other value, 1
        ' included, calls the SaleOnly list. All three get the same shop, staff, language and
        ' session date range.
        Select Case consolidateReportType
            Case 0
                Result = Session_EndDaySessionReportList_CombineSaleAndNonSale(dbUtil, objCnn, shopID, staffID, langID, startSessionDate, endSessionDate, lstData, strErr)

            Case 2
                Result = Session_EndDaySessionReportList_NonSaleOnly(dbUtil, objCnn, shopID, staffID, langID, startSessionDate, endSessionDate, lstData, strErr)

            Case Else 'Case 1
                Result = Session_EndDaySessionReportList_SaleOnly(dbUtil, objCnn, shopID, staffID, langID, startSessionDate, endSessionDate, lstData, strErr)

        End Select


        ' Nothing is rendered on failure; strErr stays "" unless the list function sets it.
        If Result = False Then Return strErr


        Dim sb As New Text.StringBuilder

        sb.Append("<table>")

        For Each data As FrontReportForBackOffice_Data In lstData

            Dim bgColor As String
            ' Both branches pick white, so every row gets the same background whatever IsHeader
            ' says.
            If data.IsHeader = True Then
                bgColor = "white"
            Else
                bgColor = "white"
            End If

            Dim cssText As String
            ' Bold lines and header lines both use boldText; all other lines use smallText.
            If data.IsBold = True Then
                cssText = "boldText"
            Else
                If data.IsHeader = True Then
                    cssText = "boldText"
                Else
                    cssText = "smallText"
                End If
            End If

            ' All three texts are wrapped before the line type decides which of them are output,
            ' so underlining works for every layout.
            If data.IsUnderLine = True Then
                data.CenterText = "<u>" & data.CenterText & "</u>"
                data.LeftText = "<u>" & data.LeftText & "</u>"
                data.RightText = "<u>" & data.RightText & "</u>"
            End If


            sb.Append("<tr bgColor=""" & bgColor & """>")

            ' A row gets one or three cells depending on its type, and no colspan is set, so
            ' single-column rows do not stretch across the three-column rows.
            Select Case data.LineType
                Case FrontReportForBackOffice_Data.ReportLineType.TextSingleColumn
                    sb.Append("<td class=""" & cssText & """>" & data.LeftText & "</td>")

                Case FrontReportForBackOffice_Data.ReportLineType.EmptyRow
                    sb.Append("<td class=""" & cssText & """>&nbsp;</td>")

                ' The empty cell here shows no blank line, unlike EmptyRow's &nbsp;, which keeps a
                ' visible blank row.
                Case FrontReportForBackOffice_Data.ReportLineType.InvisibleRow
                    sb.Append("<td class=""" & cssText & """></td>")

                Case FrontReportForBackOffice_Data.ReportLineType.TextMultipleColumn
                    '(Left + Center + Right)
                    sb.Append("<td class=""" & cssText & """>" & data.LeftText & "</td>")
                    sb.Append("<td align=""center"" class=""" & cssText & """>" & data.CenterText & "</td>")
                    sb.Append("<td class=""" & cssText & """>" & data.RightText & "</td>")

                ' Rendered exactly like TextMultipleColumn.
                Case FrontReportForBackOffice_Data.ReportLineType.TextThreeColumn
                    '(Left + Center + Right)
                    sb.Append("<td class=""" & cssText & """>" & data.LeftText & "</td>")
                    sb.Append("<td align=""center"" class=""" & cssText & """>" & data.CenterText & "</td>")
                    sb.Append("<td class=""" & cssText & """>" & data.RightText & "</td>")

                Case FrontReportForBackOffice_Data.ReportLineType.LeftText
                    '(Left)
                    sb.Append("<td class=""" & cssText & """>" & data.LeftText & "</td>")
                    sb.Append("<td class=""" & cssText & """></td>")
                    sb.Append("<td class=""" & cssText & """></td>")

                Case FrontReportForBackOffice_Data.ReportLineType.LeftRemarkText
                    '(Left + Right)
                    sb.Append("<td class=""" & cssText & """>" & data.LeftText & "</td>")
                    sb.Append("<td class=""" & cssText & """></td>")
                    sb.Append("<td class=""" & cssText & """>" & data.RightText & "</td>")

                Case FrontReportForBackOffice_Data.ReportLineType.RightText
                    '(Right)
                    sb.Append("<td class=""" & cssText & """></td>")
                    sb.Append("<td class=""" & cssText & """></td>")
                    sb.Append("<td class=""" & cssText & """>" & data.RightText & "</td>")
                ' This type and any unlisted type still produce a <tr>, but one with no cells.
                Case FrontReportForBackOffice_Data.ReportLineType.EmptyRow_NotInvisibleRow

                Case Else
            End Select
            sb.Append("</tr>")
        Next
        sb.Append("</table>")

        Return sb.ToString
    End Function

End Module
