''' <summary>
''' Each line carries only a Double Amount, which defaults to zero.
''' </summary>
Public Class GARROLIN_MODEL_ARDOWN_ITEMS
    Public Property Amount As Double
End Class
