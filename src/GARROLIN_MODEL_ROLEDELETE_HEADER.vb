''' <summary>
''' Names a role by RoleCode and lists its menu lines in Items.
''' </summary>
Public Class GARROLIN_MODEL_ROLEDELETE_HEADER
    Public Property RefId As String
    Public Property RoleCode As String
    Public Property Items() As GARROLIN_MODEL_ROLEDELETE_ITEMS()

End Class
