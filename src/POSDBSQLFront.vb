Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.POSDBSQLFront

    ''' <summary>
    ''' Each helper runs its own MySqlCommand on the caller's open connection, passing values as
    ''' parameters rather than pasting them into the SQL.
    ''' </summary>
    Public Module POSUtilSQL

        ''' <summary>
        ''' Writes the text to the ErrorDetail table. It is called from error handlers, so a
        ''' failure here is swallowed.
        ''' </summary>
        Public Sub InsertErrorDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal errorText As String)
            Try
                ' NOW() stamps the row with the database server's time, not this machine's.
                Using cmd As New MySqlCommand("Insert Into ErrorDetail (ErrorDateTime, ErrorText) Values (NOW(), @ErrorText)", objCnn)
                    cmd.Parameters.AddWithValue("@ErrorText", errorText)
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' The .NET culture name of the language from the Languages table, en-US when it has none.
        ''' </summary>
        Public Function GetCultureStringFromLanguage(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal langID As Integer) As String
            Using cmd As New MySqlCommand("Select CultureString From Languages Where LangID = @LangID", objCnn)
                cmd.Parameters.AddWithValue("@LangID", langID)
                Dim value As Object = cmd.ExecuteScalar()
                ' Nothing means no matching LangID, DBNull a NULL CultureString, "" an empty one;
                ' all three fall back to en-US.
                If value Is Nothing OrElse IsDBNull(value) OrElse CStr(value) = "" Then Return "en-US"
                Return CStr(value)
            End Using
        End Function

        Public Function IsFieldNameExist(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal tableName As String, ByVal fieldName As String) As Boolean
            ' Both sides are lower-cased, so the match ignores case whatever the server's
            ' name-case setting; DATABASE() limits it to the schema the connection is using.
            Using cmd As New MySqlCommand("Select Count(*) From information_schema.COLUMNS Where TABLE_SCHEMA = DATABASE() " & _
                                          "AND LOWER(TABLE_NAME) = LOWER(@TableName) AND LOWER(COLUMN_NAME) = LOWER(@FieldName)", objCnn)
                cmd.Parameters.AddWithValue("@TableName", tableName)
                cmd.Parameters.AddWithValue("@FieldName", fieldName)
                ' Count(*) comes back as a 64-bit integer, which CInt narrows; any count above
                ' zero means the column exists.
                Return CInt(cmd.ExecuteScalar()) > 0
            End Using
        End Function

        Public Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Date
            Using cmd As New MySqlCommand("Select NOW()", objCnn)
                ' Reads the database server's clock, which may differ from this machine's.
                Return CDate(cmd.ExecuteScalar())
            End Using
        End Function

    End Module

    Public Module ProcessSaleController
        ''' <summary>
        ''' DocumentType.DocumentTypeID, OrderTransaction.DocType and Document.DocumentTypeID.
        ''' </summary>
        Public Enum DocumentType As Integer
            DAILY_TRANSACTION = 1
            PRE_FINISH = 12
            ORDER_AMOUNT_PRE_FINISH = 26
        End Enum
    End Module

    ''' <summary>
    ''' OrderTransaction.TransactionStatusID.
    ''' </summary>
    Public Enum TransactionStatus As Integer
        ''' <summary>
        ''' SALE is the only status the end-day totals and payment lines count; the payment summary
        ''' takes SALE and REFUND_VOID.
        ''' </summary>
        SALE = 2
        COMMIT = 4
        REFUND = 5
        REFUND_VOID = 6
        REFUND_CANCEL_RECEIPT = 8
        REFUND_INVENTORY = 9
    End Enum

    ''' <summary>
    ''' Document.DocumentStatus.
    ''' </summary>
    Public Enum DocumentStatus As Integer
        ''' <summary>
        ''' Shares the value 2 with TransactionStatus.SALE but is a value of
        ''' Document.DocumentStatus, a different column.
        ''' </summary>
        SALE = 2
    End Enum

    ''' <summary>
    ''' OrderDetail.OrderStatusID.
    ''' </summary>
    Public Enum OrderDetailStatus As Integer
        NO_STATUS = 1
        SERVICE_CHARGE = 4
        CANCEL = 5
    End Enum

    ''' <summary>
    ''' PromotionPriceGroup.TypeID and OrderPromotionDiscountDetail.TypeID of member and staff
    ''' promotions.
    ''' </summary>
    Public Enum PromotionUsedType As Integer
        MEMBER = 1
        STAFF = 3
    End Enum

    ''' <summary>
    ''' PayDetail.IsFromEDC.
    ''' </summary>
    Public Enum PayPropertyType As Integer
        VOUCHER_STARS = 5
    End Enum

    ''' <summary>
    ''' PrepaidCardInfo.MemberOrStaff.
    ''' </summary>
    Public Enum PrepaidCardInfoType As Integer
        MEMBER = 0
    End Enum

    ''' <summary>
    ''' HistoryOfFeatureOnComputer.FrontFunctionID.
    ''' </summary>
    Public Enum FrontFunctionType As Integer
        OPEN_CASHDRAWER = 1
    End Enum

End Namespace
