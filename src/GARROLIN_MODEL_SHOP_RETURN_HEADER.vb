''' <summary>
''' The strings RefId, SODocEntry, Branch and CardCode go with an array of
''' GARROLIN_MODEL_SHOP_RETURN_ITEMS lines.
''' </summary>
Public Class GARROLIN_MODEL_SHOP_RETURN_HEADER
    Public Property RefId As String
    Public Property SODocEntry As String
    Public Property Branch As String
    Public Property CardCode As String
    Public Property Items As GARROLIN_MODEL_SHOP_RETURN_ITEMS()

End Class
