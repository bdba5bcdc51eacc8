''' <summary>
''' Holds one item line: an item code and its quantity, both strings.
''' </summary>
Public Class GARROLIN_MODEL_ITEMPROCESS_ITEMS

    Public Property ItemCode As String
    Public Property Quantity As String

End Class
