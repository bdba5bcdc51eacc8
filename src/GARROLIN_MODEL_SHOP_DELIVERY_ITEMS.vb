''' <summary>
''' All seven properties are strings, Quantity included, so callers must parse it before doing any
''' arithmetic.
''' </summary>
Public Class GARROLIN_MODEL_SHOP_DELIVERY_ITEMS
    Public Property DocEntry As String
    Public Property LineNum As String
    Public Property Shop As String
    Public Property CardCode As String
    Public Property ItemCode As String
    Public Property BatchNo As String
    Public Property Quantity As String
End Class
