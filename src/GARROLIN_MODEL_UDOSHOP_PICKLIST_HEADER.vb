''' <summary>
''' Carries a RefId, an ActionType and an Items array of pick list lines.
''' </summary>
Public Class GARROLIN_MODEL_UDOSHOP_PICKLIST_HEADER
    Public Property RefId As String
    Public Property ActionType As String
    Public Property Items() As GARROLIN_MODEL_UDOSHOP_PICKLIS_ITEMS()

End Class
