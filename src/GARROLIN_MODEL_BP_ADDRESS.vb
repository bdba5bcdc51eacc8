''' <summary>
''' Holds one address record as plain properties with no logic: its line id and type, postal parts
''' such as street, city, zip code and country, and the GLN, GSTN and GSTType fields, all text
''' except LineId.
''' </summary>
Public Class GARROLIN_MODEL_BP_ADDRESS
    Public Property LineId As Integer
    Public Property AddressType As String
    Public Property AddressId As String
    Public Property AddressLine2 As String
    Public Property AddressLine3 As String
    Public Property Street As String
    Public Property StreetNo As String
    Public Property City As String
    Public Property Block As String
    Public Property TaxOffice As String
    Public Property District As String
    Public Property ZipCode As String
    Public Property Country As String
    Public Property State As String
    Public Property Building As String
    Public Property GLN As String
    Public Property GSTN As String
    Public Property GSTType As String
End Class
