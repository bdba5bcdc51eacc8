''' <summary>
''' Names a role by RoleCode with an Items array of menu details.
''' </summary>
Public Class GARROLIN_MODEL_ROLEDETAILS_HEADER
    Public Property RefId As String
    Public Property RoleCode As String
    Public Property Items() As GARROLIN_MODEL_ROLEDETAILS_ITEMS()

End Class
