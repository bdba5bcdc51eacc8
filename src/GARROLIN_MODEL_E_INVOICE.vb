''' <summary>
''' Holds one string DocEntry and nothing else, and its format is unchecked.
''' </summary>
Public Class GARROLIN_MODEL_E_INVOICE

    Public Property DocEntry As String

End Class
