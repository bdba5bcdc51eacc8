''' <summary>
''' Holds only a string DocEntry, and nothing checks its format.
''' </summary>
Public Class GARROLIN_MODEL_EWAYBILL

    Public Property DocEntry As String

End Class
