''' <summary>
''' Attachment record with the same properties as the invoice attachment class, all Strings with no
''' validation.
''' </summary>
Public Class GARROLIN_MODEL_SALESORDER_ATCHMNTN
    Public Property AttachmentEntry As String
    Public Property LineId As String
    Public Property FileName As String
    Public Property Extension As String
    Public Property SourcePath As String
    Public Property AttachmentType As String
    Public Property AttachmentRemarks As String
End Class
