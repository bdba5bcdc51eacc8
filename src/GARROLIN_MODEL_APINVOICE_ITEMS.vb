''' <summary>
''' Holds one line's data: codes and references are strings, Quantity, Price, DiscountPercent,
''' Amount and TaxAmount are Double, and Items holds a GARROLIN_MODEL_ARINVOICE_BATCHS array, which
''' stays Nothing until assigned.
''' </summary>
Public Class GARROLIN_MODEL_APINVOICE_ITEMS
    Public Property DocEntry As String
    Public Property LineNum As String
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
    Public Property Items As GARROLIN_MODEL_ARINVOICE_BATCHS()
End Class
