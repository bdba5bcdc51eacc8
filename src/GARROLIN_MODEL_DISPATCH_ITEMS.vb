''' <summary>
''' Holds one dispatch entry's schedule, pickup, transport, vehicle, rider and contact details, all
''' as unvalidated Strings.
''' </summary>
Public Class GARROLIN_MODEL_DISPATCH_ITEMS
    Public Property DocKey As String
    Public Property SODocEntry As String
    Public Property ScheduleTime As String
    Public Property PickupTime As String
    Public Property Transport As String
    Public Property VehicleNo As String
    Public Property Rider As String
    Public Property Contact As String
End Class
