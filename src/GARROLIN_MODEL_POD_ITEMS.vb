''' <summary>
''' Holds a DocKey with its PODDate, PODTime and PODRemark, each kept as unvalidated text.
''' </summary>
Public Class GARROLIN_MODEL_POD_ITEMS
    Public Property DocKey As String
    Public Property PODDate As String
    Public Property PODTime As String
    Public Property PODRemark As String
End Class
