''' <summary>
''' Role code and name pairs, grouped under a header that carries a reference id and an Items array.
''' </summary>
Public Class GARROLIN_MODEL_ROLEMASTER_ITEMS
    Public Property RoleCode As String
    Public Property RoleName As String
End Class
Public Class GARROLIN_MODEL_ROLEMASTER_HEADER
    Public Property RefId As String
    Public Property Items As GARROLIN_MODEL_ROLEMASTER_ITEMS()
End Class
