Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.POSCalculateTransactionTime

    Public Module POSCalculateTransactionTime

        ''' <summary>
        ''' Adds one OrderTransactionTimeDetail row for each receipt of the shops in groupOfShopID
        ''' (a comma-separated list, "" for all) and the sale dates from startDate up to, but not
        ''' including, endDate (MySQL date literals, "" for no bound) that has no row yet. The bill
        ''' keeps its open and paid times; the order lines give the first order and send-to-KDS
        ''' times and the first and last finish times.
        ''' </summary>
        Public Sub CheckAndCalculateTransactionProcessTimeForShopNotCalculateYet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
            ByVal groupOfShopID As String, ByVal startDate As String, ByVal endDate As String, ByVal reportID As String)
            Dim strCon As String = ""
            If groupOfShopID <> "" Then
                strCon = strCon & " AND ot.ShopID IN (" & groupOfShopID & ") "
            End If
            If startDate <> "" Then
                strCon = strCon & " AND ot.SaleDate >= " & startDate & " "
            End If
            If endDate <> "" Then
                strCon = strCon & " AND ot.SaleDate < " & endDate & " "
            End If

            Dim strSQL As String = "Insert Into OrderTransactionTimeDetail (TransactionID, ComputerID, OpenTime, PaidTime, " & _
                " FirstOrderTime, FirstSendToKDSTime, FirstFinishOrderTime, LastFinishOrderTime) " & _
                "Select ot.TransactionID, ot.ComputerID, ot.OpenTime, ot.PaidTime, " & _
                " MIN(od.OrderTime), MIN(od.SendToKDSTime), MIN(od.FinishOrderTime), MAX(od.FinishOrderTime) " & _
                "From OrderTransaction ot LEFT OUTER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                "Where ot.ReceiptID <> 0 " & strCon & _
                " AND NOT EXISTS (Select ott.TransactionID From OrderTransactionTimeDetail ott " & _
                "  Where ott.TransactionID = ot.TransactionID AND ott.ComputerID = ot.ComputerID) " & _
                "Group By ot.TransactionID, ot.ComputerID, ot.OpenTime, ot.PaidTime"
            dbUtil.sqlExecute(strSQL, objCnn)
        End Sub

    End Module

End Namespace
