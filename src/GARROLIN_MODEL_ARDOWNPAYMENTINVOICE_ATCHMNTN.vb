''' <summary>
''' Seven string properties describe one attachment, such as FileName, Extension and SourcePath, and
''' nothing here checks them.
''' </summary>
Public Class GARROLIN_MODEL_ARDOWNPAYMENTINVOICE_ATCHMNTN
    Public Property AttachmentEntry As String
    Public Property LineId As String
    Public Property FileName As String
    Public Property Extension As String
    Public Property SourcePath As String
    Public Property AttachmentType As String
    Public Property AttachmentRemarks As String
End Class
