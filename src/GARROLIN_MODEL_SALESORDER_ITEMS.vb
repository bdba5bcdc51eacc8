''' <summary>
''' Describes one sales order line. Quantity, price, discount percent, amount and tax amount are
''' Doubles, while item, warehouse, tax code, base references, scheme and pack size are strings.
''' </summary>
Public Class GARROLIN_MODEL_SALESORDER_ITEMS

    Public Property ItemCode As String
    Public Property Quantity As Double
    Public Property Warehouse As String
    Public Property Price As Double
    Public Property DiscountPercent As Double
    Public Property Amount As Double
    Public Property TaxCode As String
    Public Property BaseRef As String
    Public Property BaseEntry As String
    Public Property BaseLine As String
    Public Property TaxAmount As Double
    Public Property Scheme As String
    Public Property PackSize As String

End Class
