''' <summary>
''' Groups an array of GARROLIN_MODEL_SHOP_ARINVOICE_ITEMS under a RefId and a Branch string.
''' </summary>
Public Class GARROLIN_MODEL_SHOP_ARINVOICE_HEADER
    Public Property RefId As String
    Public Property Branch As String
    Public Property Items As GARROLIN_MODEL_SHOP_ARINVOICE_ITEMS()
End Class
