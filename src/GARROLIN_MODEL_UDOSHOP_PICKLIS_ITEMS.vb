''' <summary>
''' Holds one pick list line with Trey, Shop and sales order references; every field, even Quantity,
''' LineId and ExpiryDate, is a String, so this model does no parsing or validation.
''' </summary>
Public Class GARROLIN_MODEL_UDOSHOP_PICKLIS_ITEMS
    Public Property Trey As String
    Public Property Shop As String
    Public Property SalesOrderDocEntry As String
    Public Property LineId As String
    Public Property SalesOrderNo As String
    Public Property ItemCode As String
    Public Property ItemName As String
    Public Property UOM As String
    Public Property Quantity As String
    Public Property SelectedBatchNo As String
    Public Property ExpiryDate As String
    Public Property Remark As String

End Class
