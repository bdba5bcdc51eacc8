''' <summary>
''' RefId and Remark head two arrays, ReceiptItems and IssueItems, and each array has its own line
''' type.
''' </summary>
Public Class GARROLIN_MODEL_STOCKCONVERSION_HEADER
    Public Property RefId As String
    Public Property Remark As String
    Public Property ReceiptItems As GARROLIN_MODEL_STOCKCONVERSION_RECEIVE_ITEMS()
    Public Property IssueItems As GARROLIN_MODEL_STOCKCONVERSION_ISSUE_ITEMS()
End Class
