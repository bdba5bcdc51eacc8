''' <summary>
''' Pairs a RefId with an Items array of POD lines, Nothing until set.
''' </summary>
Public Class GARROLIN_MODEL_POD_HEADER
    Public Property RefId As String

    Public Property Items() As GARROLIN_MODEL_POD_ITEMS()

End Class
