''' <summary>
''' Carries one flag, off by default, for showing a card holder name column.
''' </summary>
Public Class Report_CreditCard_DisplayAdditionalColumn
    Public Column_CardHolderName As Boolean = False
End Class
