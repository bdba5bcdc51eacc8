''' <summary>
''' Groups a credit memo's header strings with an Items array of line models, which stays Nothing
''' until set.
''' </summary>
Public Class GARROLIN_MODEL_ARCREDIT_MEMO_HEADER
    Public Property RefId As String
    Public Property Branch As String
    Public Property CardCode As String
    Public Property DocumentSeries As String
    Public Property Items() As GARROLIN_MODEL_ARCREDIT_MEMO_ITEMS()
End Class
