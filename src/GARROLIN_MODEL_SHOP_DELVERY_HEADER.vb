''' <summary>
''' Groups RefId and Branch with an array of GARROLIN_MODEL_SHOP_DELIVERY_ITEMS lines.
''' </summary>
Public Class GARROLIN_MODEL_SHOP_DELVERY_HEADER
    Public Property RefId As String
    Public Property Branch As String
    Public Property Items As GARROLIN_MODEL_SHOP_DELIVERY_ITEMS()
End Class
