''' <summary>
''' Describes one menu per line; Access is free String text and is not validated here.
''' </summary>
Public Class GARROLIN_MODEL_ROLEDETAILS_ITEMS
    Public Property MenuCode As String
    Public Property MenuName As String
    Public Property Access As String

End Class
