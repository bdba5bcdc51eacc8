''' <summary>
''' Holds three string keys, SODocEntry, DODocKey and CardCode, with no logic.
''' </summary>
Public Class GARROLIN_MODEL_SHOP_ARINVOICE_ITEMS
    Public Property SODocEntry As String
    Public Property DODocKey As String
    Public Property CardCode As String
End Class
