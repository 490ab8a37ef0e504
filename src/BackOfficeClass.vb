Imports MySql.Data.MySqlClient

Namespace Global.BackOfficeClass

    ''' <summary>
    ''' The viewOption of the cash in/out report: a line a receipt (all, by month, by year, by
    ''' date), monthly sums, or, for any other value, daily sums.
    ''' </summary>
    Public Enum ViewCashInOutByType As Integer
        ByAll = 0
        ByMonth = 1
        ByYear = 2
        ByDate = 3
        ByMonthSummary = 4
    End Enum

    ''' <summary>
    ''' The viewCashInOutType of the cash in/out report; any other value shows both.
    ''' </summary>
    Public Enum ViewCashInOutTypeValue As Integer
        CashIn = 1
        CashOut = 2
    End Enum

    ''' <summary>
    ''' CashOutOrderTransaction.TransactionStatusID.
    ''' </summary>
    Public Enum ReportTransactionStatus As Integer
        Valid = 2
        Void = 3
        Refund = 4
    End Enum

    Namespace Configuration

        Public Class CCategory

            ''' <summary>
            ''' The shops (ProductLevelID) that the staff role may see, from StaffRoleAccess;
            ''' productLevelID -999 means any shop, another value keeps that shop alone.
            ''' </summary>
            Public Function GetProductLevelAccess(ByVal productLevelID As Integer, ByVal staffRoleID As Integer, ByVal objCnn As MySqlConnection) As DataTable
                Dim sql As String = "Select pl.ProductLevelID, pl.ProductLevelCode, pl.ProductLevelName " & _
                    "From StaffRoleAccess sa INNER JOIN ProductLevel pl ON sa.ProductLevelID = pl.ProductLevelID " & _
                    "Where sa.StaffRoleID = @StaffRoleID AND pl.Deleted = 0 AND (@ProductLevelID = -999 OR pl.ProductLevelID = @ProductLevelID) " & _
                    "Order By pl.ProductLevelCode"
                Return New POSMySQL.POSControl.CDBUtil().List(sql, objCnn, "@StaffRoleID", staffRoleID, "@ProductLevelID", productLevelID)
            End Function

        End Class

    End Namespace

    Namespace BackOfficeUtil

        Public Class CommonProgramManagement
            ''' <summary>
            ''' The ColumnType of the OC/Ent work tables: a payment or a discount group.
            ''' </summary>
            Public Enum OCEntGroupTabType As Integer
                PAYMENT = 1
                DISCOUNT = 2
            End Enum
        End Class

        ''' <summary>
        ''' CustomReport_MappingProductGroup.ColumnType of the Cyteren report.
        ''' </summary>
        Public Enum ProductGroupColumnType As Integer
            FOOD_BY_DINE_IN = 11
            FOOD_BY_TAKE_AWAY = 12
        End Enum

        Public Enum ReportByGroupOrderType As Integer
            ORDER_BY_SHOP = 0
            ORDER_BY_GROUP = 1
        End Enum

    End Namespace

End Namespace
