''' <summary>
''' NewPrice is a Double, but EffectiveDate stays a string and is not parsed here.
''' </summary>
Public Class GARROLIN_MODEL_PRICELIST_ITEMS
        Public Property PriceListNumber As String
        Public Property ItemCode As String
    Public Property NewPrice As Double
    Public Property Remark As String
    Public Property EffectiveDate As String
End Class
