''' <summary>
''' String references and codes sit beside three separate Double values, BatchQuantity, Quantity and
''' InputQuantity, and nothing here relates them or checks them.
''' </summary>
Public Class GARROLIN_MODEL_SHOP_RETURN_ITEMS

    Public Property DODocEntry As String

    Public Property DOLineNum As String

    Public Property ItemCode As String

    Public Property BatchNo As String

    Public Property BatchQuantity As Double
    Public Property Quantity As Double

    Public Property InputQuantity As Double

    Public Property Shop As String
    Public Property Remark As String
    Public Property Status As String
End Class
