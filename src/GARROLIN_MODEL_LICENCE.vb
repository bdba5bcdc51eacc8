''' <summary>
''' Holds licence fields (hardware key, entity, validity limit, modules and creation date), all as
''' plain strings.
''' </summary>
Public Class GARROLIN_MODEL_LICENCE

    Public Property HardwareKey As String
    Public Property Entity As String
    Public Property ValidTill As String
    Public Property Modules As String
    Public Property CreateDate As String

End Class
