' Defines the sales-order payload as plain property bags: a header with document, party, amount
' and address fields, plus arrays of line items and attachments. Nothing here validates or
' computes anything. The header's amounts are strings, while line quantities, prices and amounts
' are Double, so this code does not tie the header totals numerically to the lines. Item BaseRef,
' BaseEntry and BaseLine hold their references as strings.
Imports SAP_Sales_Portal_LicenceClassLibrary
Imports System.Web
Imports System.Web.Http.Cors


''' <summary>
''' One sales-order line. BatchQuantity and DeliveryQuantity sit beside Quantity as independent
''' Double values, and nothing here enforces a relation between them.
''' </summary>
Public Class GARROLIN_MODEL_SALESORDER_ITEMS_RALLEVIO
    Public Property ItemCode As String
    Public Property Quantity As Double
    Public Property BatchNo As String
    Public Property BatchQuantity As Double
    Public Property DeliveryQuantity As Double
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
    Public Property Schemeid As String
End Class
''' <summary>
''' Same fields as GARROLIN_MODEL_APINVOICE_ATCHMNTN but a separate type, so change both to keep
''' them aligned.
''' </summary>
Public Class GARROLIN_MODEL_SALESORDER_ATCHMNTN_RALLEVIO
    Public Property AttachmentEntry As String
    Public Property LineId As String
    Public Property FileName As String
    Public Property Extension As String
    Public Property SourcePath As String
    Public Property AttachmentType As String
    Public Property AttachmentRemarks As String
End Class
''' <summary>
''' Header for one sales order. Items and Attachments are arrays that stay Nothing until they are
''' assigned, so check them before iterating.
''' </summary>
Public Class GARROLIN_MODEL_SALESORDER_HEADER_RALLEVIO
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
    ''' TotalBeforeDiscount through GrossAmount are strings, unlike the Double amounts on the items.
    ''' </summary>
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
    Public Property Items() As GARROLIN_MODEL_SALESORDER_ITEMS_RALLEVIO()
    Public Property Attachments() As GARROLIN_MODEL_SALESORDER_ATCHMNTN_RALLEVIO()
End Class
