''' <summary>
''' Carries one credit memo line with no logic: Quantity, Price, DiscountPercent, Amount and
''' TaxAmount are Doubles, while the codes and the four Base reference fields stay unchecked
''' Strings.
''' </summary>
Public Class GARROLIN_MODEL_ARCREDIT_MEMO_ITEMS
    Public Property ItemCode As String
    Public Property Quantity As Double
    Public Property Warehouse As String
    Public Property Price As Double
    Public Property DiscountPercent As Double
    Public Property Amount As Double
    Public Property TaxCode As String
    Public Property BaseType As String
    Public Property BaseRef As String
    Public Property BaseEntry As String
    Public Property BaseLine As String
    Public Property TaxAmount As Double
    Public Property Scheme As String
End Class
