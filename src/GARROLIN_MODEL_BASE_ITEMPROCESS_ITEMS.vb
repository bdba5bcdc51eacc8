''' <summary>
''' Points one item at a base document; only BaseLineId is an Integer.
''' </summary>
Public Class GARROLIN_MODEL_BASE_ITEMPROCESS_ITEMS
    Public Property ItemCode As String
    Public Property BaseDocEntry As String
    Public Property BaseLineId As Integer
    Public Property BaseObjectCode As String
End Class
