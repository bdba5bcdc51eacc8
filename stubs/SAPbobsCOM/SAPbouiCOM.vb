' Stand-in for the SAP Business One UI API (SAPbouiCOM): the types the project declares, with no members.

Namespace SAPbouiCOM
    Public Class Application
    End Class
    Public Class Form
    End Class
    Public Class ComboBox
    End Class
    Public Class ProgressBar
    End Class
    Public Class EditText
    End Class
    Public Class Button
    End Class
End Namespace
