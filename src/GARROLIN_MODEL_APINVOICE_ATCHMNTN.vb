''' <summary>
''' Holds one attachment record's identifiers, file name, extension, source path, type and remarks,
''' every field as a string.
''' </summary>
Public Class GARROLIN_MODEL_APINVOICE_ATCHMNTN
    Public Property AttachmentEntry As String
    Public Property LineId As String
    Public Property FileName As String
    Public Property Extension As String
    Public Property SourcePath As String
    Public Property AttachmentType As String
    Public Property AttachmentRemarks As String
End Class
