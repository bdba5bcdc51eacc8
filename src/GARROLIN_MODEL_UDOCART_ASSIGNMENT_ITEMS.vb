''' <summary>
''' Holds one assignment row tying a sales order's doc entry, number and date to a customer,
''' TreyColorCode, TreyNo, branch, status and PortalYN, all as strings.
''' </summary>
Public Class GARROLIN_MODEL_UDOCART_ASSIGNMENT_ITEMS

    Public Property SalesOrderDocEntry As String
    Public Property SalesOrderNo As String
    Public Property SalesOrderDate As String
    Public Property CardCode As String
    Public Property CardName As String
    Public Property TreyColorCode As String
    Public Property TreyNo As String
    Public Property Remarks As String
    Public Property Branch As String
    Public Property Status As String
    Public Property PortalYN As String
End Class
