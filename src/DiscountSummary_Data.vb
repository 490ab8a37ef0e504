''' <summary>
''' Accumulates discount totals per PriceGroupID in a list, either creating a new entry or adding to
''' an existing one. NewDiscountSummary builds a single entry. AddUpdateDiscountSummaryInList calls
''' it only when no entry with the given ID exists yet.
''' </summary>
Class DiscountSummary_Data
    Public PriceGroupID As Integer
    Public PromotionName As String
    Public TotalDiscountPrice As Decimal

    Public Shared Function NewDiscountSummary(ByVal promoID As Integer, ByVal promoName As String, ByVal discountPrice As Decimal) As DiscountSummary_Data
        Dim tmpSummary As New DiscountSummary_Data
        With tmpSummary
            .PriceGroupID = promoID
            .PromotionName = promoName
            .TotalDiscountPrice = discountPrice
        End With

        Return tmpSummary
    End Function

    ''' <summary>
    ''' The first entry whose PriceGroupID equals promoID is changed in place, and promoName is
    ''' ignored for it. Example: adding (5, "A", 10) and then (5, "B", 2.5) leaves one entry with ID
    ''' 5, name "A" and total 12.5. The list is only appended to and is never replaced.
    ''' </summary>
    Public Shared Sub AddUpdateDiscountSummaryInList(ByRef summaryList As List(Of DiscountSummary_Data), ByVal promoID As Integer, ByVal promoName As String, ByVal discountPrice As Decimal)
        Dim alreadyAdd As Boolean = False
        For Each tmpSummary As DiscountSummary_Data In summaryList
            If tmpSummary.PriceGroupID = promoID Then
                With tmpSummary
                    .TotalDiscountPrice += discountPrice
                End With
                alreadyAdd = True
                Exit For
            End If
        Next

        If Not alreadyAdd Then summaryList.Add(NewDiscountSummary(promoID, promoName, discountPrice))
    End Sub

End Class
