''' <summary>
''' Nests HEADER, which holds a RefId and an array of DETAILS user ids; the following top-level
''' class repeats the single UserId field of DETAILS.
''' </summary>
Public Class GARROLIN_MODEL_ACTIVESESSION

    Public Class HEADER
        Public Property RefId As String
        Public Property Detail() As DETAILS()
    End Class
    Public Class DETAILS
        Public Property UserId As String
    End Class
End Class
Public Class GARROLIN_MODEL_ACTIVESESSIONDETAILS
    Public Property UserId As String
End Class
