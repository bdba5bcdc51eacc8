''' <summary>
''' Groups a reference id with an array of assignment item rows.
''' </summary>
Public Class GARROLIN_MODEL_UDOCART_ASSIGNMENT_HEADER

    Public Property RefId As String
    Public Property Items() As GARROLIN_MODEL_UDOCART_ASSIGNMENT_ITEMS()

End Class
