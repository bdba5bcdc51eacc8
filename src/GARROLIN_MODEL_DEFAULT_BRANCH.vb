''' <summary>
''' Maps a UserCode to a Branch, both plain Strings, with no logic.
''' </summary>
Public Class GARROLIN_MODEL_DEFAULT_BRANCH
    Public Property UserCode As String
    Public Property Branch As String
End Class
