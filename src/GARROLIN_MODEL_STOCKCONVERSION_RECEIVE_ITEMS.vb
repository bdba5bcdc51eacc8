''' <summary>
''' Has the same shape as the issue line, and ReceptQuantity is also kept as a string.
''' </summary>
Public Class GARROLIN_MODEL_STOCKCONVERSION_RECEIVE_ITEMS
    Public Property ItemCode As String
    Public Property Warehouse As String
    Public Property Price As Double
    Public Property ReceptQuantity As String
End Class
