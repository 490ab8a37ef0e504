''' <summary>
''' Holds integer constants and no logic: codes 1 to 3 pick one of three sales summary reports, and
''' column-type codes for each report sit in separate ranges (1–3, 11–12, 21), so no column code is
''' shared between reports.
''' </summary>
Public Class POSCustomReportType
    Public Const RENSAVIO_REPORT_SALESUMMARY_PASTE As Integer = 1
    Public Const RENSAVIO_REPORT_SALESUMMARY_CYTEREN As Integer = 2
    Public Const RENSAVIO_REPORT_SALESUMMARY_URBAN As Integer = 3
#Region "Report Type"
    Public Const RENSAVIO_PASTE_COLUMNTYPE_PRODUCTGROUP As Integer = 1
    Public Const RENSAVIO_PASTE_COLUMNTYPE_CREDITCARDTIP As Integer = 2
    Public Const RENSAVIO_PASTE_COLUMNTYPE_DEPOSITRECEIVE As Integer = 3

    Public Const RENSAVIO_CYTEREN_COLUMNTYPE_RETAIL_PRODUCTGROUP As Integer = 11
    Public Const RENSAVIO_CYTEREN_COLUMNTYPE_WINEBAR_PRODUCTGROUP As Integer = 12

    Public Const RENSAVIO_URBAN_COLUMNTYPE_PRODUCTGROUP_AFTERSERVICECHARGE As Integer = 21
#End Region
End Class
