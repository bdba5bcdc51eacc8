''' <summary>
''' Holds only a string ItemCode, with no other data or logic.
''' </summary>
Public Class GARROLIN_MODEL_STOCK_CONVERSION_PROCESS_ITEMS
    Public Property ItemCode As String
End Class
