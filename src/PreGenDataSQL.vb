Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSDBSQLFront

Namespace Global.PreGenDataSQL

    ''' <summary>
    ''' Rebuilds pre-computed report tables from the sale tables; each summary code present runs its
    ''' own delete-then-insert block, in the order of the blocks below, on the caller's connection.
    ''' </summary>
    Public Class PreGenSQL

        ''' <summary>
        ''' Codes of the summaryTypes list, each naming the pre-generated tables that the caller
        ''' reads next. The Rensavio Paste report passes "NO_STATUS, SERVICE_CHARGE", which holds
        ''' the product code 1.
        ''' </summary>
        Public Const SUMMARY_PRODUCT As String = "1"
        ''' <summary>
        ''' Codes are matched as exact text after trimming, so "03" does not select the payment
        ''' tables.
        ''' </summary>
        Public Const SUMMARY_PAYMENT As String = "3"
        Public Const SUMMARY_EXPORTSALE As String = "19"
        Public Const SUMMARY_FLEXIBLEPRODUCT As String = "20"

        ''' <summary>
        ''' Refreshes, for the shops of shopIDList (SQL text, e.g. "1, 2"; empty for every shop) and
        ''' the sale dates from startDate up to but not including endDate (MySQL date literals), the
        ''' rows of the tables that summaryTypes names: the rows of that range are deleted, then
        ''' computed again from OrderTransaction, OrderDetail and PayDetail, so a second run gives
        ''' the same rows.
        ''' </summary>
        Public Shared Sub PrepareSummaryDataForCreateSaleReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffRoleID As Integer, _
            ByVal summaryTypes As String, ByVal shopIDList As String, ByVal startDate As String, ByVal endDate As String)
            Dim codes As New List(Of String)
            ' Splitting on commas and trimming makes "1, 3" and "1,3" select the same blocks; an
            ' empty summaryTypes yields one empty code, which matches none, so nothing is deleted
            ' or inserted.
            For Each code As String In summaryTypes.Split(","c)
                codes.Add(code.Trim())
            Next
            ' otCon is for queries that alias OrderTransaction as ot, sumCon for the unaliased
            ' summary tables; both dates are required and pasted in, and each string ends with a
            ' space so the next clause can follow. With shopIDList "1, 2" and literals S and E,
            ' otCon reads "ot.ShopID IN (1, 2) AND ot.SaleDate >= S AND ot.SaleDate < E ".
            Dim otCon As String = If(shopIDList = "", "", "ot.ShopID IN (" & shopIDList & ") AND ") & "ot.SaleDate >= " & startDate & " AND ot.SaleDate < " & endDate & " "
            Dim sumCon As String = If(shopIDList = "", "", "ShopID IN (" & shopIDList & ") AND ") & "SaleDate >= " & startDate & " AND SaleDate < " & endDate & " "
            Dim strSQL As String

            If codes.Contains(SUMMARY_PRODUCT) Then
                dbUtil.sqlExecute("Delete From Summary_ProductReport Where " & sumCon, objCnn)
                ' One row per shop, day, product and each distinct status, doc type, order status,
                ' set type and VAT setting, so rows of different statuses never merge; e.g. 3 and
                ' 2 of one product sold on one day with identical values in these columns give one
                ' row with Amount 5.
                strSQL = "Insert Into Summary_ProductReport (ShopID, SaleDate, ProductID, TransactionStatusID, DocType, OrderStatusID, ProductSetType, " & _
                    " VATType, VATPercent, Amount, TotalPrice, TotalRetailPrice, SalePrice) " & _
                    "Select ot.ShopID, ot.SaleDate, od.ProductID, ot.TransactionStatusID, ot.DocType, od.OrderStatusID, od.ProductSetType, " & _
                    " od.VATType, od.VATPercent, Sum(od.Amount), Sum(od.TotalPrice), Sum(od.TotalRetailPrice), Sum(od.SalePrice) " & _
                    "From OrderTransaction ot INNER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                    "Where " & otCon & _
                    "Group By ot.ShopID, ot.SaleDate, od.ProductID, ot.TransactionStatusID, ot.DocType, od.OrderStatusID, od.ProductSetType, " & _
                    " od.VATType, od.VATPercent "
                dbUtil.sqlExecute(strSQL, objCnn)
            End If

            If codes.Contains(SUMMARY_PAYMENT) Then
                ' The table has no status column, so it takes the receipts that the report's
                ' by-receipt view lists.
                dbUtil.sqlExecute("Delete From Summary_PaymentReport Where " & sumCon, objCnn)
                ' Only receipts with status SALE or REFUND_VOID and a ReceiptID other than 0
                ' count; the pay detail's SmartCardType is stored as OriginalPayTypeID.
                strSQL = "Insert Into Summary_PaymentReport (ShopID, SaleDate, PayTypeID, OriginalPayTypeID, IsFromEDC, TotalPay) " & _
                    "Select ot.ShopID, ot.SaleDate, pd.PayTypeID, pd.SmartCardType, pd.IsFromEDC, Sum(pd.Amount) " & _
                    "From OrderTransaction ot INNER JOIN PayDetail pd ON ot.TransactionID = pd.TransactionID AND ot.ComputerID = pd.ComputerID " & _
                    "Where " & otCon & " AND ot.TransactionStatusID IN (@Sale, @RefundVoid) AND ot.ReceiptID <> 0 " & _
                    "Group By ot.ShopID, ot.SaleDate, pd.PayTypeID, pd.SmartCardType, pd.IsFromEDC "
                ' The two statuses go in as Integer parameters; the shop and date range still
                ' arrive as text through otCon.
                Using cmd As New MySqlCommand(strSQL, objCnn)
                    cmd.Parameters.AddWithValue("@Sale", CInt(TransactionStatus.SALE))
                    cmd.Parameters.AddWithValue("@RefundVoid", CInt(TransactionStatus.REFUND_VOID))
                    cmd.ExecuteNonQuery()
                End Using
            End If

            If codes.Contains(SUMMARY_EXPORTSALE) Then
                ' Both export tables are cleared for the range before either is filled, and both
                ' then take rows one for one, without grouping.
                dbUtil.sqlExecute("Delete From Export_Sale_OrderTransaction Where " & sumCon, objCnn)
                dbUtil.sqlExecute("Delete From Export_Sale_OrderDetail Where " & sumCon, objCnn)
                strSQL = "Insert Into Export_Sale_OrderTransaction (TransactionID, ComputerID, ShopID, SaleDate, TransactionStatusID) " & _
                    "Select ot.TransactionID, ot.ComputerID, ot.ShopID, ot.SaleDate, ot.TransactionStatusID " & _
                    "From OrderTransaction ot Where " & otCon
                dbUtil.sqlExecute(strSQL, objCnn)
                ' The detail rows take ShopID and SaleDate from their receipt, which is why
                ' OrderDetail is joined to OrderTransaction, and why sumCon can clear them by shop
                ' and date on a rerun.
                strSQL = "Insert Into Export_Sale_OrderDetail (TransactionID, ComputerID, ShopID, SaleDate, ProductID, OrderStatusID, SaleMode, VATType, Amount, " & _
                    " SalePrice, SalePriceBeforeVAT, SalePriceVAT, DiscountPrice, DiscountPriceBeforeVAT, DiscountPriceVAT, " & _
                    " TotalRetailPrice, TotalRetailPriceBeforeVAT, TotalRetailPriceVAT, ServiceCharge, ServiceChargeBeforeVAT, ServiceChargeVAT) " & _
                    "Select od.TransactionID, od.ComputerID, ot.ShopID, ot.SaleDate, od.ProductID, od.OrderStatusID, od.SaleMode, od.VATType, od.Amount, " & _
                    " od.SalePrice, od.SalePriceBeforeVAT, od.SalePriceVAT, od.DiscountPrice, od.DiscountPriceBeforeVAT, od.DiscountPriceVAT, " & _
                    " od.TotalRetailPrice, od.TotalRetailPriceBeforeVAT, od.TotalRetailPriceVAT, od.ServiceCharge, od.ServiceChargeBeforeVAT, od.ServiceChargeVAT " & _
                    "From OrderTransaction ot INNER JOIN OrderDetail od ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                    "Where " & otCon
                dbUtil.sqlExecute(strSQL, objCnn)
            End If

            If codes.Contains(SUMMARY_FLEXIBLEPRODUCT) Then
                ' A set line is a line that other lines of its receipt name in ParentOrderDetailID.
                Dim setJoin As String = "From OrderTransaction ot INNER JOIN OrderDetail fd ON ot.TransactionID = fd.TransactionID AND ot.ComputerID = fd.ComputerID "
                dbUtil.sqlExecute("Delete From Summary_FlexibleProductDetail Where " & sumCon, objCnn)
                dbUtil.sqlExecute("Delete From Summary_ProductInFlexible Where " & sumCon, objCnn)
                ' Exists keeps only lines named as a parent by some line, and being a test rather
                ' than a join it counts each set line once however many children it has.
                strSQL = "Insert Into Summary_FlexibleProductDetail (ShopID, SaleDate, SaleMode, FlexibleProductID, FlexibleOrderStatusID, FlexibleTransactionStatusID, " & _
                    " FlexibleAmount, FlexibleTotalPrice, FlexibleSalePrice, FlexibleTotalRetailPrice) " & _
                    "Select ot.ShopID, ot.SaleDate, fd.SaleMode, fd.ProductID, fd.OrderStatusID, ot.TransactionStatusID, " & _
                    " Sum(fd.Amount), Sum(fd.TotalPrice), Sum(fd.SalePrice), Sum(fd.TotalRetailPrice) " & setJoin & _
                    "Where " & otCon & " AND Exists (Select * From OrderDetail od Where od.TransactionID = fd.TransactionID AND " & _
                    " od.ComputerID = fd.ComputerID AND od.ParentOrderDetailID = fd.OrderDetailID) " & _
                    "Group By ot.ShopID, ot.SaleDate, fd.SaleMode, fd.ProductID, fd.OrderStatusID, ot.TransactionStatusID "
                dbUtil.sqlExecute(strSQL, objCnn)
                ' Joins each set line to its children, so there is one source row per child,
                ' grouped by set product and child product; the statuses stored are the set
                ' line's, not the child's. E.g. two sets of product S, each with one child C of
                ' Amount 1, on one day with the same sale mode and statuses give one row S, C with
                ' Amount 2.
                strSQL = "Insert Into Summary_ProductInFlexible (ShopID, SaleDate, SaleMode, FlexibleProductID, ProductID, FlexibleOrderStatusID, FlexibleTransactionStatusID, " & _
                    " Amount, TotalPrice, TotalRetailPrice, SalePrice) " & _
                    "Select ot.ShopID, ot.SaleDate, fd.SaleMode, fd.ProductID, od.ProductID, fd.OrderStatusID, ot.TransactionStatusID, " & _
                    " Sum(od.Amount), Sum(od.TotalPrice), Sum(od.TotalRetailPrice), Sum(od.SalePrice) " & setJoin & _
                    " INNER JOIN OrderDetail od ON od.TransactionID = fd.TransactionID AND od.ComputerID = fd.ComputerID AND od.ParentOrderDetailID = fd.OrderDetailID " & _
                    "Where " & otCon & _
                    "Group By ot.ShopID, ot.SaleDate, fd.SaleMode, fd.ProductID, od.ProductID, fd.OrderStatusID, ot.TransactionStatusID "
                dbUtil.sqlExecute(strSQL, objCnn)
            End If
        End Sub

    End Class

End Namespace
