''' <summary>
''' Holds one sales order's header as a flat set of properties: a reference id, dates, customer and
''' branch codes, totals, discount, tax, terms, addresses and shipping details. Every scalar header
''' field is a String, so dates and amounts are held as text rather than as numeric or date values.
''' Line items and attachments hang off the header as two arrays of separate model classes. Each
''' array stays Nothing until it is assigned.
''' </summary>
Public Class GARROLIN_MODEL_SALESORDER_HEADER

    Public Property RefId As String

    Public Property DocumentDate As String
    Public Property DeliveryDate As String
    Public Property ReferenceNo As String
    Public Property Branch As String
    Public Property CardCode As String
    Public Property Currency As String
    Public Property DocumentSeries As String
    Public Property ContactPerson As String
    Public Property TotalBeforeDiscount As String
    Public Property DiscountPercent As String
    Public Property DiscountAmount As String
    Public Property TaxAmount As String
    Public Property GrossAmount As String
    Public Property SalesExecutive As String
    Public Property CreditLimit As String
    Public Property ImportSelected As String
    Public Property TransporterSelected As String
    Public Property PaymentTerm As String
    Public Property BillToAddress As String
    Public Property ShipToAddress As String
    Public Property ShippingType As String
    Public Property Remarks As String
    Public Property DeliveryTerms As String
    Public Property Transporter As String
    Public Property TransporterMode As String
    Public Property Destination As String
    Public Property Items() As GARROLIN_MODEL_SALESORDER_ITEMS()
    Public Property Attachments() As GARROLIN_MODEL_SALESORDER_ATCHMNTN()

End Class
