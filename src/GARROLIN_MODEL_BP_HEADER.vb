''' <summary>
''' Pairs a BPCode and a Defalult string with an array of GARROLIN_MODEL_BP_ADDRESS records.
''' </summary>
Public Class GARROLIN_MODEL_BP_HEADER
    Public Property BPCode As String
    Public Property Defalult As String
    Public Property Addresses() As GARROLIN_MODEL_BP_ADDRESS()
End Class
