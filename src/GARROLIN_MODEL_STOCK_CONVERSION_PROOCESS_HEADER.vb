''' <summary>
''' Pairs the strings RefId and Type with an array of GARROLIN_MODEL_STOCK_CONVERSION_PROCESS_ITEMS.
''' </summary>
Public Class GARROLIN_MODEL_STOCK_CONVERSION_PROOCESS_HEADER
    Public Property RefId As String
    Public Property Type As String
    Public Property Items As GARROLIN_MODEL_STOCK_CONVERSION_PROCESS_ITEMS()
End Class
