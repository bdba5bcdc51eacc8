''' <summary>
''' Carries a single user id string and nothing else.
''' </summary>
Public Class GARROLIN_MODEL_RETRIVE_PASSWORD

    Public Property UserId As String
End Class
