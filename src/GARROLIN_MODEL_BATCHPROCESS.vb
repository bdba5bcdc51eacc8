''' <summary>
''' Pairs a reference id with an array of batch lines. Each line's Quantity is a String, not a
''' number.
''' </summary>
Public Class GARROLIN_MODEL_BATCHPROCESS_HEADER
    Public Property RefId As String
    Public Property Items As GARROLIN_MODEL_BATCHPROCESS_ITEMS()
End Class
Public Class GARROLIN_MODEL_BATCHPROCESS_ITEMS
    Public Property DocEntry As String
    Public Property LineNum As String
    Public Property ItemCode As String
    Public Property BatchNo As String
    Public Property Quantity As String
End Class
