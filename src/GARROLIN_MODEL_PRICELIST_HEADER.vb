''' <summary>
''' Pairs a string RefId with an Items array of GARROLIN_MODEL_PRICELIST_ITEMS, which stays Nothing
''' until assigned.
''' </summary>
Public Class GARROLIN_MODEL_PRICELIST_HEADER
        Public Property RefId As String
        Public Property Items As GARROLIN_MODEL_PRICELIST_ITEMS()
End Class
