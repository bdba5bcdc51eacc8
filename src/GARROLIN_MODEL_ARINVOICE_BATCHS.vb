''' <summary>
''' Pairs a string BatchNo with a Double Quantity, and nothing checks either.
''' </summary>
Public Class GARROLIN_MODEL_ARINVOICE_BATCHS
    Public Property BatchNo As String
    Public Property Quantity As Double

End Class
