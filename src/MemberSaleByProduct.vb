' Builds the HTML rows of a member-sales-by-product report from one query result plus two member
' lookup tables, and returns them as a string. Rows are walked in the order the query returns
' them. A product header is written whenever product, order status or set type changes. Each row
' is one member line, and a subtotal row is written when the member group or product changes.
' Running state (previous IDs, cached member fields, group and product quantities) carries from
' row to row, so rows sharing a ProductID and MemberGroupID must be adjacent or their totals
' split. Any exception is logged and rethrown.
Imports POSBackOfficeReportFromFront.PosBackOfficeReportFromFrontModule.ReportClass
Imports BackOfficeClass.BackOfficeClassModule
Imports POSDBSQLFront
Imports POSDBSQLFront.POSUtilSQL
Imports POSMySQL.POSControl

Module MemberSaleByProduct
    ''' <summary>
    ''' reportID goes through CInt, so a non-numeric value raises inside the Try and is logged like
    ''' a query failure. LangID only becomes the "lang" column key used by the text lookups.
    ''' </summary>
    Friend Function CreateMemberSaleByProductReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal LangID As Integer, ByVal startDate As String, ByVal endDate As String, ByVal groupOfMemberGroupID As String, ByVal groupOfViewShopID As String, ByVal groupOfProductGroupID As String, ByVal groupOfProductDeptID As String, ByVal groupOfProduct As String, ByVal LangPath As String, ByVal reportID As String) As String
        Dim productColumnCount As Integer
        Dim firstColSpan As Integer
        Dim productColSpanMaster As Integer
        Dim rowClass As String = "smallText"
        Dim stepString As String = ""

        Dim earningSalesDt As New DataTable
        Dim memberInfoDt As New DataTable
        Dim totalPayPriceDt As New DataTable
        Dim productGroupLangDt As DataTable
        Dim reportLangDt As DataTable

        Dim cellText As String = ""
        Dim headerText As String = ""
        Dim memberCode As String = ""
        Dim memberID As Integer = -1
        Dim productID As Integer = -1
        Dim orderStatusID As Integer = -1
        Dim productSetType As Integer = -99
        Dim memberGroupID As Integer

        Dim productQuantity As Decimal = 0
        Dim groupQuantity As Decimal = 0

        Dim totalPoint As String = ""
        Dim totalEarningPrice As String = ""
        Dim birthDay As String = ""
        Dim memberExpiryDate As String = ""
        Dim name As String = ""
        Dim productName As String = ""
        Dim address As String = ""
        Dim mail As String = ""
        Dim telephoneNo As String = ""
        Dim newGroupIndex As Boolean = False
        Dim newProductIndex As Boolean = False
        Dim memberGroupName As String = ""
        Dim memberGroupText As String = ""

        stepString = "Get Data From DB"
        Try
            ' memberInfoDt and totalPayPriceDt are handed to the query call and are later searched
            ' by MemberID for each member's details and totals.
            earningSalesDt = ReportSQL.MemberSaleByProduct_CreateMemberSaleByProductReport(dbUtil, objCnn, groupOfMemberGroupID, startDate, endDate, groupOfViewShopID, groupOfProductGroupID, groupOfProductDeptID, groupOfProduct, LangID, CInt(reportID), memberInfoDt, totalPayPriceDt)

            productGroupLangDt = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(SALEBYPRODUCTGROUPNEW_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, LangPath)
            reportLangDt = pRoMiSeLanguage.pRoMiSeLanguage.LangInfo(MEMBERSALEBYPRODUCT_LANGID, pRoMiSeLanguage.pRoMiSeLanguage.TextType.PageText, -1, LangPath)

            Dim LanguageString As String = "lang" & CStr(LangID)

            rowClass = "smallText"
            memberGroupName = ""
            memberCode = ""
            name = ""
            address = ""
            mail = ""
            telephoneNo = ""
            totalPoint = ""
            totalEarningPrice = ""
            memberExpiryDate = ""
            birthDay = ""
            productName = ""
            memberGroupText = ""

            memberID = -1
            orderStatusID = -1
            productSetType = -99
            productID = -1

            Dim sb As New System.Text.StringBuilder

            rowClass = "smallText"
            ' Every data row has 12 cells. A product header is 1 cell plus a colspan of 11. A
            ' subtotal row is a colspan of 4, one quantity cell and a colspan of 7, which also
            ' makes 12.
            productColumnCount = 11
            firstColSpan = 4
            productColSpanMaster = 7

            ' The loop runs one pass past the last row. On that pass no row is read, and both
            ' summary rows are forced so the final group and product get closed. With an empty
            ' table, index 0 equals Rows.Count, but the first branch wins, so only the closing tag
            ' is written.
            For index As Integer = 0 To earningSalesDt.Rows.Count

                ' The first row has no previous group or product to close, and memberGroupID has
                ' not been set yet.
                If index = 0 Then
                    newProductIndex = False
                    newGroupIndex = False
                ElseIf index = earningSalesDt.Rows.Count Then
                    newProductIndex = True
                    newGroupIndex = True
                Else
                    newProductIndex = False
                    newGroupIndex = False
                    ' productID and memberGroupID still hold the previous row's values. A new
                    ' product closes both the group and the product. A change of member group
                    ' alone closes only the group subtotal.
                    If productID <> earningSalesDt.Rows(index)("ProductID") Then
                        newProductIndex = True
                        newGroupIndex = True
                    End If
                    If memberGroupID <> earningSalesDt.Rows(index)("MemberGroupID") Then
                        newGroupIndex = True
                    End If
                End If

                ' The label uses memberGroupText from the previous row, so it names the group
                ' being closed, not the one starting.
                If newGroupIndex Then
                    sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                    cellText = System.Net.WebUtility.HtmlEncode(memberGroupText)
                    sb.Append("<td colspan = " & firstColSpan & " align=""right"" class=""" & rowClass & """>" & cellText & "</td>")
                    sb.Append("<td align=""center"" class=""" & rowClass & """>" & Format(groupQuantity, FormatObject.QtyFormat) & "</td>")
                    sb.Append("<td colspan = " & productColSpanMaster & " class=""" & rowClass & """></td>")
                    sb.Append("</tr>")
                    ' The group total is folded into productQuantity before the product check below,
                    ' so the product summary includes the group just closed. Example: groups of 3
                    ' and 5 give a product summary of 8.
                    productQuantity += groupQuantity
                    groupQuantity = 0
                End If

                ' Written after the group row, so a product change shows the last group subtotal
                ' and then the product total. The label is text 13 from the product-group language
                ' table, with "Summary" as the fallback.
                If newProductIndex Then
                    sb.Append("<tr bgColor=""" & GrayBGColor & """ >")
                    cellText = ReportUtilModule.RetreiveLanguageText(productGroupLangDt, 13, LanguageString, "Summary")
                    sb.Append("<td colspan = " & firstColSpan & " align=""right"" class=""" & rowClass & """>" & cellText & "</td>")
                    sb.Append("<td align=""center"" class=""" & rowClass & """>" & Format(productQuantity, FormatObject.QtyFormat) & "</td>")
                    sb.Append("<td colspan = " & productColSpanMaster & " class=""" & rowClass & """></td>")
                    sb.Append("</tr>")
                    productQuantity = 0
                End If

                If index <> earningSalesDt.Rows.Count Then

                    ' The header depends on order status and set type as well as product. A
                    ' product whose rows switch between a cancelled and a normal status gets a
                    ' fresh header and column headings. Its quantities still go into the same
                    ' group and product totals, because those only reset on ProductID or
                    ' MemberGroupID changes.
                    If (productID <> earningSalesDt.Rows(index)("ProductID")) Or (orderStatusID <> earningSalesDt.Rows(index)("OrderStatusID")) Or (productSetType <> earningSalesDt.Rows(index)("ProductSetType")) Then
                        headerText = "<tr bgColor=""" & AdminBGColor & """ class=""tdHeader"" >"
                        headerText &= "<td align=""center"">" & GetLanguageText(reportLangDt, 14, LanguageString, "รายการ :") & "</td>"
                        productName = earningSalesDt.Rows(index)("ProductCode") & " : " & earningSalesDt.Rows(index)("ProductName")
                        ' Cancelled lines get "* " in front of the name. Any other line with a
                        ' negative ProductSetType gets "**" with no space. Cancellation is checked
                        ' first, so a cancelled line never gets both.
                        Select Case earningSalesDt.Rows(index)("OrderStatusID")
                            Case OrderDetailStatus.CANCEL
                                productName = "* " & productName
                            Case Else
                                If earningSalesDt.Rows(index)("ProductSetType") < 0 Then
                                    productName = "**" & productName
                                End If
                        End Select

                        cellText = "          " & System.Net.WebUtility.HtmlEncode(productName)
                        headerText = headerText & "<td colspan = " & productColumnCount & " align=""left"" class=""" & rowClass & """>" & cellText & "</td>"
                        sb.Append(headerText)

                        ' The order of these 12 headings must match the order of the data cells
                        ' appended further down. Text IDs 13 and 15 sit between 8 and 9, so the
                        ' IDs are not in column order.
                        headerText = "<tr>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 3, LanguageString, "กลุ่มสมาชิก") & "</td>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 4, LanguageString, "รหัสสมาชิก") & "</td>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 5, LanguageString, "ชื่อ-นามสกุล") & "</td>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 6, LanguageString, "สาขา") & "</td>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 7, LanguageString, "จำนวนที่สั่ง (QTY)") & "</td>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 8, LanguageString, "จำนวนแต้มสะสม ณ ปัจจุบัน") & "</td>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 13, LanguageString, "ยอดซื้อรวมทั้งหมด") & "</td>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 15, LanguageString, "วันเกิด") & "</td>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 9, LanguageString, "วันหมดอายุสมาชิก") & "</td>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 10, LanguageString, "ที่อยู่") & "</td>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 11, LanguageString, "E mail") & "</td>"
                        headerText &= "<td align=""center"" class=""smallTdHeader"" bgcolor=""" & AdminBGColor & """>" & GetLanguageText(reportLangDt, 12, LanguageString, "เบอร์โทรศัทพ์") & "</td>"
                        headerText &= "</tr>"
                        sb.Append(headerText)
                    End If

                    'ข้อมูลของสมาชิก (Row)
                    If memberID <> earningSalesDt.Rows(index)("MemberID") Then
                        ' The filter is built by concatenating the row's MemberID, so it relies on
                        ' that value being numeric. Only the first match of each lookup is used.
                        Dim memberInfoRow As DataRow() = memberInfoDt.Select("MemberID = " & earningSalesDt.Rows(index)("MemberID"))
                        Dim earningSaleRow As DataRow() = totalPayPriceDt.Select("MemberID = " & earningSalesDt.Rows(index)("MemberID"))
                        memberGroupName = ""
                        memberCode = ""
                        name = ""
                        address = ""
                        mail = ""
                        telephoneNo = ""
                        totalPoint = ""
                        totalEarningPrice = ""
                        memberExpiryDate = ""
                        birthDay = ""

                        ' Without a match in memberInfoDt, every member field stays empty and the
                        ' row is still written.
                        If memberInfoRow.Length <> 0 Then
                            ' DBNull values are replaced in the memberInfoDt row itself, so the
                            ' string concatenations and comparisons below never meet DBNull. A
                            ' later lookup of the same member finds the cleaned values. MemberCode
                            ' gets no such replacement.
                            If IsDBNull(memberInfoRow(0)("MemberGroupName")) Then memberInfoRow(0)("MemberGroupName") = ""
                            If IsDBNull(memberInfoRow(0)("MemberFirstName")) Then memberInfoRow(0)("MemberFirstName") = ""
                            If IsDBNull(memberInfoRow(0)("MemberLastName")) Then memberInfoRow(0)("MemberLastName") = ""
                            If IsDBNull(memberInfoRow(0)("MemberAddress1")) Then memberInfoRow(0)("MemberAddress1") = ""
                            If IsDBNull(memberInfoRow(0)("MemberAddress2")) Then memberInfoRow(0)("MemberAddress2") = ""
                            If IsDBNull(memberInfoRow(0)("MemberCity")) Then memberInfoRow(0)("MemberCity") = ""
                            If IsDBNull(memberInfoRow(0)("MemberZipCode")) Then memberInfoRow(0)("MemberZipCode") = ""
                            If IsDBNull(memberInfoRow(0)("ProvinceName")) Then memberInfoRow(0)("ProvinceName") = ""
                            If IsDBNull(memberInfoRow(0)("MemberTelephone")) Then memberInfoRow(0)("MemberTelephone") = ""
                            If IsDBNull(memberInfoRow(0)("MemberMobile")) Then memberInfoRow(0)("MemberMobile") = ""
                            If IsDBNull(memberInfoRow(0)("MemberEmail")) Then memberInfoRow(0)("MemberEmail") = ""
                            If IsDBNull(memberInfoRow(0)("TotalPoint")) Then memberInfoRow(0)("TotalPoint") = 0

                            memberGroupName = memberInfoRow(0)("MemberGroupName")
                            memberCode = memberInfoRow(0)("MemberCode")
                            name = Trim(memberInfoRow(0)("MemberFirstName") & " " & memberInfoRow(0)("MemberLastName"))
                            ' Trim only removes outer spaces, so an empty part leaves a double
                            ' space inside. Example: Address2 empty gives "12 Main  City Province
                            ' 10110".
                            address = Trim((memberInfoRow(0)("MemberAddress1") & " " & memberInfoRow(0)("MemberAddress2")) & " " & memberInfoRow(0)("MemberCity") & " " & memberInfoRow(0)("ProvinceName") & " " & memberInfoRow(0)("MemberZipCode"))
                            mail = memberInfoRow(0)("MemberEmail")
                            ' Mobile comes first, then the land line after ", ", and the result
                            ' gets a leading apostrophe when non-empty. Example: mobile "081" and
                            ' telephone "02" give "'081, 02". Only the mobile is shown if the
                            ' telephone is empty.
                            telephoneNo = Trim(memberInfoRow(0)("MemberMobile"))
                            If memberInfoRow(0)("MemberTelephone") <> "" Then
                                If telephoneNo <> "" Then telephoneNo &= ", "
                                telephoneNo &= Trim(memberInfoRow(0)("MemberTelephone"))
                            End If
                            If telephoneNo <> "" Then telephoneNo = "'" & telephoneNo

                            ' Missing dates stay empty strings. Present ones are cast to Date and
                            ' formatted with FullDateFormat.
                            If IsDBNull(memberInfoRow(0)("MemberExpiration")) Then
                                memberExpiryDate = ""
                            Else
                                Dim expiredDate As Date = memberInfoRow(0)("MemberExpiration")
                                memberExpiryDate = Format(expiredDate, FormatObject.FullDateFormat)
                            End If
                            If IsDBNull(memberInfoRow(0)("MemberBirthDay")) Then
                                birthDay = ""
                            Else
                                Dim bDay As Date = memberInfoRow(0)("MemberBirthDay")
                                birthDay = Format(bDay, FormatObject.FullDateFormat)
                            End If
                            ' A null TotalPoint was replaced with 0 above, so a member with no
                            ' points shows a formatted zero rather than an empty cell.
                            totalPoint = Format(memberInfoRow(0)("TotalPoint"), FormatObject.QtyFormat)
                        End If
                        ' The purchase total comes from its own table. A member absent from it
                        ' shows an empty cell, while one with a null total shows a formatted 0.
                        If earningSaleRow.Length <> 0 Then
                            If IsDBNull(earningSaleRow(0)("TotalPayPrice")) Then earningSaleRow(0)("TotalPayPrice") = 0

                            totalEarningPrice = Format(earningSaleRow(0)("TotalPayPrice"), FormatObject.CurrencyFormat)
                        End If

                        memberID = earningSalesDt.Rows(index)("MemberID")
                    End If

                    sb.Append("<tr bgColor=""white"">")
                    sb.Append("<td align=""left"" class=""" & rowClass & """>" & System.Net.WebUtility.HtmlEncode(memberGroupName) & "</td>")
                    sb.Append("<td align=""left"" class=""" & rowClass & """>" & System.Net.WebUtility.HtmlEncode(memberCode) & "</td>")
                    sb.Append("<td align=""left"" class=""" & rowClass & """>" & System.Net.WebUtility.HtmlEncode(name) & "</td>")

                    ' Null level code and name become "", so the cell shows " : " rather than
                    ' failing on concatenation.
                    If IsDBNull(earningSalesDt.Rows(index)("ProductLevelCode")) Then earningSalesDt.Rows(index)("ProductLevelCode") = ""
                    If IsDBNull(earningSalesDt.Rows(index)("ProductLevelName")) Then earningSalesDt.Rows(index)("ProductLevelName") = ""
                    cellText = System.Net.WebUtility.HtmlEncode(earningSalesDt.Rows(index)("ProductLevelCode") & " : " & earningSalesDt.Rows(index)("ProductLevelName"))
                    sb.Append("<td align=""left"" class=""" & rowClass & """>" & cellText & "</td>")

                    ' The 0 is written back into the row, so both the cell below and the running
                    ' groupQuantity sum read 0 for a DBNull amount.
                    If IsDBNull(earningSalesDt.Rows(index)("Amount")) Then earningSalesDt.Rows(index)("Amount") = 0
                    cellText = Format(earningSalesDt.Rows(index)("Amount"), FormatObject.QtyFormat)

                    sb.Append("<td align=""center"" class=""" & rowClass & """>" & cellText & "</td>")
                    sb.Append("<td align=""center"" class=""" & rowClass & """>" & totalPoint & "</td>")
                    sb.Append("<td align=""center"" class=""" & rowClass & """>" & totalEarningPrice & "</td>")

                    sb.Append("<td align=""center"" class=""" & rowClass & """>" & birthDay & "</td>")
                    sb.Append("<td align=""center"" class=""" & rowClass & """>" & memberExpiryDate & "</td>")
                    sb.Append("<td align=""left"" class=""" & rowClass & """>" & System.Net.WebUtility.HtmlEncode(address) & "</td>")
                    sb.Append("<td align=""left"" class=""" & rowClass & """>" & System.Net.WebUtility.HtmlEncode(mail) & "</td>")
                    sb.Append("<td align=""left"" class=""" & rowClass & """>" & System.Net.WebUtility.HtmlEncode(telephoneNo) & "</td>")

                    sb.Append("</tr>")

                    'Row สรุปของสินค้า
                    groupQuantity = groupQuantity + earningSalesDt.Rows(index)("Amount")
                    ' These assignments become the "previous row" values that the next pass
                    ' compares against to decide headers, summaries and member lookups.
                    memberID = earningSalesDt.Rows(index)("MemberID")
                    productID = earningSalesDt.Rows(index)("ProductID")
                    orderStatusID = earningSalesDt.Rows(index)("OrderStatusID")
                    productSetType = earningSalesDt.Rows(index)("ProductSetType")
                    memberGroupID = earningSalesDt.Rows(index)("MemberGroupID")

                    ' The label comes from this query row, not from memberInfoDt. It is kept until
                    ' the next group change writes the subtotal.
                    memberGroupText = earningSalesDt.Rows(index)("MemberGroupCode") & " : " & earningSalesDt.Rows(index)("MemberGroupName")
                End If
            Next index

            ' Only the closing table tag is appended here. The returned string has no opening
            ' table tag.
            sb.Append("</table>")

            Return sb.ToString

        Catch ex As Exception
            ' stepString is set only once before the Try, so every logged error carries that same
            ' step text whatever actually failed. The full exception text, including its stack
            ' trace, is stored.
            Dim ErrorText As String = "Member Sale By Product Report Error At Step : " & stepString & " : " & ex.ToString
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, ErrorText)
            Throw ex
        End Try
    End Function
End Module
