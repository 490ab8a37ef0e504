''' <summary>
''' Holds two document-type codes (12, 26) and one document-status code (2).
''' </summary>
Class POSReportInventory
    Public Const DOCUMENTTYPE_PREFINISH As Integer = 12
    Public Const DOCUMENTTYPE_PREFINISH_ORDERAMOUNT As Integer = 26
    Public Const DOCUMENTSTATUS_APPROVE As Integer = 2

End Class
