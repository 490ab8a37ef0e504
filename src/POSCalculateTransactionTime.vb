Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.POSCalculateTransactionTime

    Public Module POSCalculateTransactionTime

        Public Sub CheckAndCalculateTransactionProcessTimeForShopNotCalculateYet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
            ByVal groupOfShopID As String, ByVal startDate As String, ByVal endDate As String, ByVal reportID As String)
            Throw New NotImplementedException()
        End Sub

    End Module

End Namespace
