''' <summary>
''' Plain auto-property models that describe an invoice as a tree. The header holds arrays of line
''' items and attachments, and each line item holds its own array of
''' GARROLIN_MODEL_ARINVOICE_BATCHS. No class here validates or computes anything, so totals, dates
''' and codes stay exactly as the caller assigns them. Header amounts are String while line amounts
''' are Double, so any arithmetic across the two levels needs an explicit conversion.
''' </summary>
Public Class GARROLIN_MODEL_ARINVOICE_HEADER
    Public Property RefId As String
    Public Property DocumentDate As String
    Public Property DeliveryDate As String
    Public Property ReferenceNo As String
    Public Property Branch As String
    Public Property CardCode As String
    Public Property Currency As String
    Public Property DocumentSeries As String
    Public Property ContactPerson As String
    ''' <summary>
    ''' Every header total, percentage and limit below is typed String, unlike the Double amounts on
    ''' the line class, so parsing is left to whoever reads them.
    ''' </summary>
    Public Property TotalBeforeDiscount As String
    Public Property DiscountPercent As String
    Public Property AdvancePayment As String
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
    ''' <summary>
    ''' Array properties stay Nothing until assigned, so readers must check them before iterating.
    ''' </summary>
    Public Property Items As GARROLIN_MODEL_ARINVOICE_ITEMS()
    Public Property Attachments As GARROLIN_MODEL_ARINVOICE_ATCHMNTN()
End Class

Public Class GARROLIN_MODEL_ARINVOICE_ITEMS
    Public Property DocEntry As String
    Public Property LineNum As String
    Public Property ItemCode As String
    Public Property Quantity As Double
    Public Property Warehouse As String
    Public Property Price As Double
    Public Property DiscountPercent As Double
    Public Property Amount As Double
    Public Property TaxCode As String
    Public Property BaseRef As String
    Public Property BaseEntry As String
    Public Property BaseLine As String
    Public Property TaxAmount As Double
    Public Property Scheme As String
    Public Property Items As GARROLIN_MODEL_ARINVOICE_BATCHS()
End Class

Public Class GARROLIN_MODEL_ARINVOICE_ATCHMNTN
    Public Property AttachmentEntry As String
    Public Property LineId As String
    Public Property FileName As String
    Public Property Extension As String
    Public Property SourcePath As String
    Public Property AttachmentType As String
    Public Property AttachmentRemarks As String
End Class
