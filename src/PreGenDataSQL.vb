Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.PreGenDataSQL

    Public Class PreGenSQL

        Public Shared Sub PrepareSummaryDataForCreateSaleReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffRoleID As Integer, _
            ByVal summaryTypes As String, ByVal shopIDList As String, ByVal startDate As String, ByVal endDate As String)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
