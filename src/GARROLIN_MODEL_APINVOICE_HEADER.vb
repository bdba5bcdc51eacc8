''' <summary>
''' Holds one string, DocKey, and has no methods or logic.
''' </summary>
Public Class GARROLIN_MODEL_APINVOICE_HEADER
    Public Property DocKey As String

End Class
