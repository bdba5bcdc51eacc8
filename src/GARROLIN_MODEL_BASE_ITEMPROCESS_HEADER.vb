''' <summary>
''' Pairs a RefId with an Items array of base item-process lines.
''' </summary>
Public Class GARROLIN_MODEL_BASE_ITEMPROCESS_HEADER
    Public Property RefId As String
    Public Property Items() As GARROLIN_MODEL_BASE_ITEMPROCESS_ITEMS()

End Class
