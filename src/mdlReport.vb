' Declares integer enums that select how sale, redeemed-product and process-time reports are
' grouped or listed.
Imports pRoMiSeUtil


#Region "DB Control Section"

''' <summary>
''' Each member has an explicit integer, so stored or passed numbers keep their meaning if members
''' are reordered.
''' </summary>
Public Enum ViewSaleReportBy As Integer
    ByDay = 0
    ByMonth = 1
    ByYear = 2
    ByDateRange = 3
End Enum

Public Enum ViewRedeemProductType As Integer
    ListMemberDetailByProductAndDate = 0
    SummaryByMemberByProduct = 1
    SummaryByProduct = 2
    SummaryByProductPerShop = 3
End Enum

Public Enum ViewProcessTimeReportType As Integer
    QuickServiceProcessTime = 0
End Enum
#End Region
