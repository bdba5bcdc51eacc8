''' <summary>
''' Groups an array of GARROLIN_MODEL_DISPATCH_ITEMS under a single string RefId.
''' </summary>
Public Class GARROLIN_MODEL_DISPATCH_HEADER
    Public Property RefId As String
    Public Property Items As GARROLIN_MODEL_DISPATCH_ITEMS()
End Class
