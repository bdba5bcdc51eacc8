''' <summary>
''' Holds one down-payment invoice line as auto-properties: quantity, price, discount, amount and
''' tax amount are Double, and the codes are String.
''' </summary>
Public Class GARROLIN_MODEL_ARDOWNPAYMENTINVOICE_ITEMS
    Public Property ItemCode As String
    Public Property Quantity As Double
    Public Property Warehouse As String
    Public Property Price As Double
    Public Property DiscountPer As Double
    Public Property Amount As Double
    Public Property TaxCode As String
    Public Property TaxAmount As Double
    Public Property Scheme As String
End Class
