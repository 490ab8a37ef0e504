' Builds the HTML for two back-office history reports: open cash drawer events and member code
' changes. Each function reads display formats into FormatObject first, loads a DataTable through
' a query helper, then walks its rows in order and appends cells to a StringBuilder. Database text
' is HTML-encoded and dates are formatted with the FormatObject patterns. The cash drawer report
' returns bare table rows, while the member code report returns a whole table with a localized
' header row. On any error, both functions log the failing step through InsertErrorDetail and
' rethrow.
Imports System.Text
Imports POSMySQL

Module ReportHistoryOfFeatureOnComputer

    ''' <summary>
    ''' Returns only `&lt;tr&gt;` rows, one per record, with six cells each: row number, product
    ''' level, computer, staff, history time and note. There is no `&lt;table&gt;` tag or header, so
    ''' the caller must wrap the result in a table whose columns match. With zero rows the result is
    ''' an empty string.
    ''' </summary>
    Friend Function CreateOpenCashDrawerReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                               ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, _
                                               ByVal StartDate As String, ByVal EndDate As String, ByVal groupOfShopID As String, ByVal LangPath As String) As String

        ' FormatParam fills FormatObject, so it must run before the date formats below are read.
        Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim i As Integer
        Dim dt As DataTable
        Dim stb As StringBuilder

        Dim tdClass As String = "smallText"
        Dim stepStr As String = ""
        Dim tmpStr As String
        Dim Errmsg As String

        Try
            ' stepStr names the current step so that the Catch block can log where the failure
            ' happened.
            stepStr = "Get Open Cash Drawer Data From Database"
            ' StartDate and EndDate go to the query helper as the strings received. The member
            ' code report below instead converts DateTime values with FormatDateForMySQL.
            dt = CreateHistoryOfOpenCashDrawer(dbUtil, objCnn, groupOfShopID, StartDate, EndDate)

            stepStr = "Create Open Cash Drawer Report From DataTable"
            stb = New StringBuilder
            ' Rows are emitted in the order the DataTable holds them, and the first cell numbers
            ' them from 1.
            For i = 0 To dt.Rows.Count - 1
                stb = stb.Append("<tr>")
                stb = stb.Append("<td align=""left"" class=""" & tdClass & """>" & (i + 1).ToString & "</td>")

                ' Null columns are overwritten with empty strings in the DataTable itself, so CStr
                ' below always gets a string. For example, code P1 with a null name renders as "P1
                ' - ".
                If IsDBNull(dt.Rows(i)("ProductLevelCode")) Then dt.Rows(i)("ProductLevelCode") = ""
                If IsDBNull(dt.Rows(i)("ProductLevelName")) Then dt.Rows(i)("ProductLevelName") = ""
                tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("ProductLevelCode") & " - " & dt.Rows(i)("ProductLevelName")))
                stb = stb.Append("<td align=""left"" class=""" & tdClass & """>" & tmpStr & "</td>")

                If IsDBNull(dt.Rows(i)("ComputerName")) Then dt.Rows(i)("ComputerName") = ""
                tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("ComputerName")))
                stb = stb.Append("<td align=""left"" class=""" & tdClass & """>" & tmpStr & "</td>")

                If IsDBNull(dt.Rows(i)("StaffCode")) Then dt.Rows(i)("StaffCode") = ""
                If IsDBNull(dt.Rows(i)("StaffFirstName")) Then dt.Rows(i)("StaffFirstName") = ""
                If IsDBNull(dt.Rows(i)("StaffLastName")) Then dt.Rows(i)("StaffLastName") = ""
                ' Code, first name and last name are joined with " - " and two spaces. For
                ' example, S01, Ann, Lee gives "S01 - Ann  Lee", and a null code gives " - Ann
                ' Lee".
                tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("StaffCode") & " - " & dt.Rows(i)("StaffFirstName") & "  " & dt.Rows(i)("StaffLastName")))
                stb = stb.Append("<td align=""left"" class=""" & tdClass & """>" & tmpStr & "</td>")

                ' The date cell is not HTML-encoded, because its text comes from Format with the
                ' FullDateTimeFormat pattern rather than from stored text.
                If IsDBNull(dt.Rows(i)("HistoryDateTime")) Then
                    tmpStr = ""
                Else
                    tmpStr = Format(dt.Rows(i)("HistoryDateTime"), FormatObject.FullDateTimeFormat)
                End If
                stb = stb.Append("<td align=""center"" class=""" & tdClass & """>" & tmpStr & "</td>")

                If IsDBNull(dt.Rows(i)("HistoryNote")) Then dt.Rows(i)("HistoryNote") = ""
                ' The note cell uses class "text" instead of tdClass, so it is styled apart from
                ' the other cells.
                stb = stb.Append("<td align=""left"" class=""text"">" & System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("HistoryNote"))) & "</td>")
                stb = stb.Append("</tr>")
            Next

            ' The result is assigned only after every row is built. If any row throws, no partial
            ' HTML is returned.
            CreateOpenCashDrawerReport = stb.ToString

        Catch ex As Exception
            ' The message combines the step name with ex.ToString, which includes the exception
            ' type, message and stack trace.
            Errmsg = "Open Cash Drawer Report Error At Step : " & stepStr & " : " & ex.ToString
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, Errmsg)
            ' The exception is rethrown after logging, so the caller still sees the failure
            ' instead of an empty report.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' orderingType ORDER_BY_GROUP moves the Shop Code and Shop Name columns to the end of each
    ''' row; any other value puts them right after the row number. The header Select blocks and the
    ''' row Select blocks must keep the same cases, or cells will sit under the wrong headings.
    ''' </summary>
    Friend Function CreateHistoryOfChangeMemberCodeReport(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                               ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, _
                                               ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal memberGroupID As Integer, ByVal searchMemberCode As String, ByVal groupOfShopID As String, ByVal displayFrontFunctionID As String, ByVal orderingType As Integer, ByVal LangPath As String, ByVal reportID As String) As String

        ' Runs before any date is formatted, since the row loop reads FormatObject.DateFormat and
        ' FullDateTimeFormat.
        Fm.FormatParam(FormatObject, LangID, objCnn)
        Dim i As Integer
        Dim dt As DataTable
        Dim stb As StringBuilder

        Dim stepStr As String = ""
        Dim tmpStr As String
        Dim Errmsg As String
        ' Header texts are looked up by index in dtMessage, in the column named by langText.
        ' For example, LangID 2 reads column lang2.
        Dim dtMessage As DataTable = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(MEMBER_HISTORYCHANGEMEMBERCODE_LANGID, 1, -1, LangPath)
        Dim langText As String = "lang" & CStr(LangID)
        Try
            stepStr = "Get Change Member Code From Database"
            ' Both dates are converted to MySQL date strings before the query. The group, member
            ' code search, front function and ordering values are passed to the helper unchanged.
            dt = CreateHistoryOfChangeMembercode(dbUtil, objCnn, memberGroupID, searchMemberCode, groupOfShopID, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDate), pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDate), displayFrontFunctionID, orderingType)

            stepStr = "Create Change Member Code Report From DataTable"
            stb = New StringBuilder

            Dim tdClass As String = "smallTdHeader"
            ' Unlike the cash drawer report, this function builds the full table, including its
            ' header row.
            stb.Append("<table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"" width=""100%"">")
            stb.Append("<tr>")
            ' The blank header cell sits above the row number column.
            stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """></th>")

            Select Case orderingType
                ' ORDER_BY_GROUP is left empty on purpose, because those shop columns are added
                ' after History Date Time.
                Case BackOfficeClass.BackOfficeUtil.ReportByGroupOrderType.ORDER_BY_GROUP
                Case Else
                    ' Header texts use indexes 11 to 20 of dtMessage, each with an English text
                    ' passed alongside. The shop columns reuse 11 and 12 in either position.
                    tmpStr = RetreiveLanguageText(dtMessage, 11, langText, "Shop Code")
                    stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")

                    tmpStr = RetreiveLanguageText(dtMessage, 12, langText, "Shop Name")
                    stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")
            End Select

            tmpStr = RetreiveLanguageText(dtMessage, 13, langText, "Member Code")
            stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")
            tmpStr = RetreiveLanguageText(dtMessage, 14, langText, "Member Name")
            stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")
            tmpStr = RetreiveLanguageText(dtMessage, 15, langText, "Operation")
            stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")
            tmpStr = RetreiveLanguageText(dtMessage, 16, langText, "Old Member Code")
            stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")
            tmpStr = RetreiveLanguageText(dtMessage, 17, langText, "New Member Code")
            stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")
            tmpStr = RetreiveLanguageText(dtMessage, 18, langText, "Expire Date")
            stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")
            tmpStr = RetreiveLanguageText(dtMessage, 19, langText, "Remark")
            stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")
            tmpStr = RetreiveLanguageText(dtMessage, 20, langText, "History Date Time")
            stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")
            Select Case orderingType
                Case BackOfficeClass.BackOfficeUtil.ReportByGroupOrderType.ORDER_BY_GROUP
                    tmpStr = RetreiveLanguageText(dtMessage, 11, langText, "Shop Code")
                    stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")

                    tmpStr = RetreiveLanguageText(dtMessage, 12, langText, "Shop Name")
                    stb.Append("<th align=""center"" class=""" & tdClass & """ bgcolor=""" & AdminBGColor & """>" & tmpStr & "</th>")
                Case Else
            End Select

            ' Both orderings give 11 header cells: the blank cell, two shop columns and eight
            ' member columns. The row loop must produce the same count.
            stb.Append("</tr>")

            ' Header cells use smallTdHeader, and every data cell after this uses smallText.
            tdClass = "smallText"

            ' Each row writes its cells in the same order as the header row: number, optional shop
            ' columns, member columns, then the trailing shop columns under ORDER_BY_GROUP.
            For i = 0 To dt.Rows.Count - 1
                stb.Append("<tr>")
                stb.Append("<td align=""left"" class=""" & tdClass & """>" & (i + 1).ToString & "</td>")

                Select Case orderingType
                    Case BackOfficeClass.BackOfficeUtil.ReportByGroupOrderType.ORDER_BY_GROUP
                    Case Else
                        ' ProductLevelCode and ProductLevelName fill the Shop Code and Shop Name
                        ' columns.
                        tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("ProductLevelCode")))
                        stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")

                        tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("ProductLevelName")))
                        stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")
                End Select
                tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("MemberCode")))
                stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")
                ' The name is encoded before it is wrapped in the link, so characters in a
                ' member's name cannot change the anchor markup.
                tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("MemberFirstName") & "  " & dt.Rows(i)("MemberLastName")))
                ' Clicking the name opens member_stat.aspx for this row's MemberID in a 950 by 700
                ' popup window.
                tmpStr = "<a href=""JavaScript: newWindow = window.open( '../members/member_stat.aspx?MemberID=" & dt.Rows(i)("MemberID") & "', '', 'width=950,height=700,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & tmpStr & "</a>"
                stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")
                ' Only LangID equal to ENGLISH reads Description. Any other language reads
                ' Description_TH.
                If LangID = pRoMiSeLanguage.LanguageType.ENGLISH Then
                    tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("Description")))
                Else
                    tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("Description_TH")))
                End If
                stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")
                ' A null old or new code is stored back as an empty string, so the cell renders
                ' empty instead of CStr receiving DBNull.
                If IsDBNull(dt.Rows(i)("ChangeFromMemberCode")) Then dt.Rows(i)("ChangeFromMemberCode") = ""
                tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("ChangeFromMemberCode")))
                stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")
                If IsDBNull(dt.Rows(i)("ChangeToMemberCode")) Then dt.Rows(i)("ChangeToMemberCode") = ""
                tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("ChangeToMemberCode")))
                stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")
                ' The expire date uses the date-only DateFormat, while HistoryDateTime below uses
                ' FullDateTimeFormat.
                If IsDBNull(dt.Rows(i)("MemberExpireDate")) Then
                    tmpStr = ""
                Else
                    tmpStr = Format(dt.Rows(i)("MemberExpireDate"), FormatObject.DateFormat)
                End If
                stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")
                ' ChangeNote is checked for null into tmpStr without writing back to the row, so
                ' an empty cell results either way.
                If IsDBNull(dt.Rows(i)("ChangeNote")) Then
                    tmpStr = ""
                Else
                    tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("ChangeNote")))
                End If
                stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")
                If IsDBNull(dt.Rows(i)("HistoryDateTime")) Then
                    tmpStr = ""
                Else
                    tmpStr = Format(dt.Rows(i)("HistoryDateTime"), FormatObject.FullDateTimeFormat)
                End If
                stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")

                ' This block mirrors the header Select that follows History Date Time. It places
                ' the shop cells last only under ORDER_BY_GROUP.
                Select Case orderingType
                    Case BackOfficeClass.BackOfficeUtil.ReportByGroupOrderType.ORDER_BY_GROUP
                        tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("ProductLevelCode")))
                        stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")
                        tmpStr = System.Net.WebUtility.HtmlEncode(CStr(dt.Rows(i)("ProductLevelName")))
                        stb.Append("<td align=""left"" class=""" & tdClass & """ >" & tmpStr & "</td>")
                    Case Else
                End Select

                stb.Append("</tr>")
            Next

            ' The table is closed only after the loop. With zero rows the result is still a
            ' complete table holding just the header row.
            stb.Append("</table>")
            CreateHistoryOfChangeMemberCodeReport = stb.ToString

        Catch ex As Exception
            ' The logged message names this report and the step, and carries ex.ToString, matching
            ' the cash drawer report's log format.
            Errmsg = "History Of Change Member Code Report Error At Step : " & stepStr & " : " & ex.ToString
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, Errmsg)
            ' The exception is rethrown after logging, so the caller receives the error rather
            ' than a partial table.
            Throw ex
        End Try
    End Function

End Module
