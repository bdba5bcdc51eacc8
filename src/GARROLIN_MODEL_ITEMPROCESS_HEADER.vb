''' <summary>
''' Pairs a reference id with an array of item-process line objects.
''' </summary>
Public Class GARROLIN_MODEL_ITEMPROCESS_HEADER

    Public Property RefId As String
    Public Property Items() As GARROLIN_MODEL_ITEMPROCESS_ITEMS()

End Class
