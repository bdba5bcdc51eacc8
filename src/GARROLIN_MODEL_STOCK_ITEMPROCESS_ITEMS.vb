''' <summary>
''' Each line holds an ItemCode and a String Type, neither validated.
''' </summary>
Public Class GARROLIN_MODEL_STOCK_ITEMPROCESS_ITEMS
    Public Property ItemCode As String
    Public Property Type As String

End Class
