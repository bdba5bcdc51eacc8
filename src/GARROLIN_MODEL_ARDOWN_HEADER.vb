''' <summary>
''' Holds a down payment header of String fields, including Docdate as text, with an Items array of
''' amount-only lines.
''' </summary>
Public Class GARROLIN_MODEL_ARDOWN_HEADER
    Public Property Dealer As String
    Public Property Docdate As String
    Public Property PayType As String
    Public Property CustRefNo As String
    Public Property BankCode As String
    Public Property ACNumber As String
    Public Property CustBankAddr As String
    Public Property Items() As GARROLIN_MODEL_ARDOWN_ITEMS()

End Class
