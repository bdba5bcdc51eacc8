''' <summary>
''' Price is a Double, but IssueQuantity is kept as a string.
''' </summary>
Public Class GARROLIN_MODEL_STOCKCONVERSION_ISSUE_ITEMS
    Public Property ItemCode As String
    Public Property Warehouse As String
    Public Property Price As Double
    Public Property IssueQuantity As String
End Class
