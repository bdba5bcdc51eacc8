''' <summary>
''' Per-user code, role and ChangePassword values as Strings, grouped under a header with a
''' reference id and an Items array.
''' </summary>
Public Class GARROLIN_MODEL_USERMASTER_ITEMS
    Public Property UserCode As String
    Public Property Role As String
    Public Property ChangePassword As String
End Class
Public Class GARROLIN_MODEL_USERMASTER_HEADER
    Public Property RefId As String
    Public Property Items As GARROLIN_MODEL_USERMASTER_ITEMS()
End Class
