''' <summary>
''' Gathers a down payment invoice header in which every field, including the discount, tax and
''' gross amounts, is a String, so nothing here checks that they are numeric or agree with the
''' lines. Items and Attachments are separate arrays of line and attachment models, and each is
''' Nothing until assigned.
''' </summary>
Public Class GARROLIN_MODEL_ARDOWNPAYMENTINVOICE_HEADER
    Public Property RefId As String
    Public Property Branch As String
    Public Property CardCode As String
    Public Property Currency As String
    Public Property DocumentSeries As String
    Public Property ContactPerson As String
    Public Property TaxBeforeDiscount As String
    Public Property DiscountPer As String
    Public Property DiscountAmount As String
    Public Property TaxAmount As String
    Public Property GrossAmount As String
    Public Property SalesExecutive As String
    Public Property PaymentTerm As String
    Public Property BillToAddress As String
    Public Property ShipToAddress As String
    Public Property ShippingType As String
    Public Property Remarks As String
    Public Property Items() As GARROLIN_MODEL_ARDOWNPAYMENTINVOICE_ITEMS()
    Public Property Attachments() As GARROLIN_MODEL_ARDOWNPAYMENTINVOICE_ATCHMNTN()

End Class
