''' <summary>
''' Each role-delete line identifies one menu by MenuCode alone.
''' </summary>
Public Class GARROLIN_MODEL_ROLEDELETE_ITEMS
    Public Property MenuCode As String
End Class
