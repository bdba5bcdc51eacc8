''' <summary>
''' Pairs a RefId with an Items array of stock item-process lines.
''' </summary>
Public Class GARROLIN_MODEL_STOCK_ITEMPROCESS_HEADER
    Public Property RefId As String
    Public Property Items() As GARROLIN_MODEL_STOCK_ITEMPROCESS_ITEMS()

End Class
