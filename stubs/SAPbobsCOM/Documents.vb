' Stand-in for the SAP Business One DI API (SAPbobsCOM): marketing and inventory documents, payments,
' pick lists and attachments, stored in the company database's tables.
Imports System.Reflection

Namespace SAPbobsCOM

    ''' <summary>
    ''' A collection whose own properties are its current line. It starts on line 0; SetCurrentLine and Add
    ''' keep the current line's values and bring another line's in.
    ''' </summary>
    Public MustInherit Class LineCollection
        Private ReadOnly saved As New List(Of LineCollection) From {Nothing}
        Private current As Integer
        Friend RowId As Object

        Public ReadOnly Property Count As Integer
            Get
                Return saved.Count
            End Get
        End Property

        Public Sub SetCurrentLine(ByVal LineNum As Integer)
            If LineNum < 0 OrElse LineNum >= saved.Count Then Throw New ArgumentOutOfRangeException("LineNum", "Line " & LineNum & " does not exist.")
            saved(current) = Snapshot()
            current = LineNum
            CopyFrom(saved(LineNum))
        End Sub

        Public Sub Add()
            saved(current) = Snapshot()
            saved.Add(Nothing)
            current = saved.Count - 1
            CopyFrom(Fresh())
        End Sub

        ''' <summary>Every line, the current one included.</summary>
        Friend Function Lines() As List(Of LineCollection)
            saved(current) = Snapshot()
            Return saved.ToList()
        End Function

        ''' <summary>The lines that something was set on.</summary>
        Friend Function Filled(Of T)() As List(Of T)
            Return Lines().Where(Function(l) Not l.IsBlank()).Cast(Of T)().ToList()
        End Function

        ''' <summary>Replaces the lines with stored rows, each keeping its rowid.</summary>
        Friend Sub LoadRows(ByVal rows As DataTable, ByVal map As Dictionary(Of String, String))
            saved.Clear()
            For Each row As DataRow In rows.Rows
                Dim line As LineCollection = Fresh()
                Mapper.Load(line, row, map)
                line.RowId = row("rowid")
                saved.Add(line)
            Next
            If saved.Count = 0 Then saved.Add(Fresh())
            current = 0
            CopyFrom(saved(0))
        End Sub

        Private Function Fresh() As LineCollection
            Return DirectCast(Activator.CreateInstance(Me.GetType(), True), LineCollection)
        End Function

        Private Function Snapshot() As LineCollection
            Return DirectCast(MemberwiseClone(), LineCollection)
        End Function

        Private Function LineFields() As FieldInfo()
            Return Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
        End Function

        Private Sub CopyFrom(ByVal source As LineCollection)
            For Each f As FieldInfo In LineFields()
                f.SetValue(Me, f.GetValue(source))
            Next
            RowId = source.RowId
        End Sub

        Friend Function IsBlank() As Boolean
            Dim empty As LineCollection = Fresh()
            For Each f As FieldInfo In LineFields()
                Dim v As Object = f.GetValue(Me)
                If TypeOf v Is UserFields Then
                    If DirectCast(v, UserFields).Fields.Values.Count > 0 Then Return False
                ElseIf TypeOf v Is LineCollection Then
                    If DirectCast(v, LineCollection).Lines().Any(Function(l) Not l.IsBlank()) Then Return False
                ElseIf Not Object.Equals(v, f.GetValue(empty)) Then
                    Return False
                End If
            Next
            Return True
        End Function
    End Class

    ''' <summary>Moves property values to and from table columns; a map renames properties whose column differs.</summary>
    Friend Module Mapper
        Private Function IsData(ByVal p As PropertyInfo) As Boolean
            Dim t As Type = p.PropertyType
            Return p.CanWrite AndAlso (t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Date))
        End Function

        Private Function Column(ByVal p As PropertyInfo, ByVal map As Dictionary(Of String, String)) As String
            Return If(map IsNot Nothing AndAlso map.ContainsKey(p.Name), map(p.Name), p.Name)
        End Function

        Friend Function Values(ByVal obj As Object, ByVal map As Dictionary(Of String, String), Optional ByVal user As UserFields = Nothing) As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each p As PropertyInfo In obj.GetType().GetProperties().Where(AddressOf IsData)
                Dim v As Object = p.GetValue(obj)
                If v Is Nothing OrElse (TypeOf v Is Date AndAlso CDate(v) = Date.MinValue) Then Continue For
                If TypeOf v Is BoAddressType Then
                    v = If(CType(v, BoAddressType) = BoAddressType.bo_ShipTo, "S", "B")
                ElseIf TypeOf v Is BoYesNoEnum Then
                    v = If(CType(v, BoYesNoEnum) = BoYesNoEnum.tYES, "Y", "N")
                ElseIf p.PropertyType.IsEnum Then
                    v = CInt(v)
                End If
                d(Column(p, map)) = v
            Next
            If user IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, Object) In user.Fields.Values
                    d(kv.Key) = kv.Value
                Next
            End If
            Return d
        End Function

        Friend Sub Load(ByVal obj As Object, ByVal row As DataRow, ByVal map As Dictionary(Of String, String))
            For Each p As PropertyInfo In obj.GetType().GetProperties().Where(AddressOf IsData)
                Dim c As String = Column(p, map)
                If Not row.Table.Columns.Contains(c) OrElse IsDBNull(row(c)) Then Continue For
                Dim v As Object = row(c)
                If p.PropertyType Is GetType(BoAddressType) Then
                    v = If(CStr(v) = "S", BoAddressType.bo_ShipTo, BoAddressType.bo_BillTo)
                ElseIf p.PropertyType.IsEnum Then
                    v = [Enum].ToObject(p.PropertyType, CInt(v))
                Else
                    v = CTypeDynamic(v, p.PropertyType)
                End If
                p.SetValue(obj, v)
            Next
        End Sub

        ''' <summary>Header and line tables of each document type.</summary>
        Friend ReadOnly DocTables As New Dictionary(Of Integer, String()) From {
            {13, {"OINV", "INV1"}}, {14, {"ORIN", "RIN1"}}, {15, {"ODLN", "DLN1"}}, {16, {"ORDN", "RDN1"}},
            {17, {"ORDR", "RDR1"}}, {18, {"OPCH", "PCH1"}}, {20, {"OPDN", "PDN1"}}, {59, {"OIGN", "IGN1"}},
            {60, {"OIGE", "IGE1"}}, {203, {"ODPI", "DPI1"}}, {234000031, {"ORRR", "RRR1"}}}

        Friend Function Tables(ByVal type As Integer) As String()
            If Not DocTables.ContainsKey(type) Then Throw New Exception("Object type " & type & " is not a document type.")
            Return DocTables(type)
        End Function

        Friend Sub CardMustExist(ByVal company As Company, ByVal CardCode As String)
            MustExist(company, "SELECT 1 FROM OCRD WHERE CardCode=@p0", "Business partner '" & CardCode & "' does not exist.", CardCode)
        End Sub

        Friend Function MustExist(ByVal company As Company, ByVal sql As String, ByVal message As String, ParamArray args() As Object) As DataTable
            Dim dt As DataTable = company.Query(sql, args)
            If dt.Rows.Count = 0 Then Throw New Exception(message)
            Return dt
        End Function
    End Module

    Public Class Documents
        Private ReadOnly company As Company
        Private Shared ReadOnly HeaderMap As New Dictionary(Of String, String) From {
            {"DocObjectCode", "ObjType"}, {"SalesPersonCode", "SlpCode"}, {"BPL_IDAssignedToInvoice", "BPLId"},
            {"DocCurrency", "DocCur"}, {"ContactPersonCode", "CntctCode"}, {"GroupNumber", "GroupNum"},
            {"TransportationCode", "TrnspCode"}, {"AttachmentEntry", "AtcEntry"}, {"Reference2", "Ref2"},
            {"DocumentSubType", "DocSubType"}, {"DownPaymentType", "DpmType"}}
        Private Shared ReadOnly LineMap As New Dictionary(Of String, String) From {
            {"WarehouseCode", "WhsCode"}, {"TaxTotal", "VatSum"}, {"DiscountPercent", "DiscPrcnt"}}

        Friend Sub New(ByVal company As Company, ByVal type As BoObjectTypes)
            Me.company = company
            DocObjectCode = type
        End Sub

        ''' <summary>The object type stored; GetBusinessObject's unless the caller sets another.</summary>
        Public Property DocObjectCode As BoObjectTypes
        Public Property DocEntry As Integer
        Public Property DocNum As Integer
        Public Property CardCode As String
        Public Property SalesPersonCode As Integer
        Public Property BPL_IDAssignedToInvoice As Integer
        Public Property Series As Integer
        Public Property DocDate As Date
        Public Property DocDueDate As Date
        Public Property TaxDate As Date
        Public Property DocCurrency As String
        Public Property NumAtCard As String
        Public Property ContactPersonCode As Integer
        Public Property GroupNumber As Integer
        Public Property ShipToCode As String
        Public Property PayToCode As String
        Public Property TransportationCode As Integer
        Public Property Comments As String
        Public Property AttachmentEntry As Integer
        Public Property Reference2 As String
        Public Property DocumentSubType As BoDocumentSubType
        Public Property DownPaymentType As DownPaymentTypeEnum = DownPaymentTypeEnum.dptInvoice
        Public Property DocTotal As Double
        Public ReadOnly Property UserFields As New UserFields
        Public ReadOnly Property Lines As New Document_Lines
        Public ReadOnly Property DownPaymentsToDraw As New DownPaymentsToDraw

        Public Function GetByKey(ByVal DocEntry As Integer) As Boolean
            Dim t() As String = Tables(DocObjectCode)
            Dim head As DataTable = company.Query("SELECT * FROM " & t(0) & " WHERE DocEntry=@p0", DocEntry)
            If head.Rows.Count = 0 Then Return False
            Mapper.Load(Me, head.Rows(0), HeaderMap)
            ' Only the header's plain properties and the lines are read back here. UserFields,
            ' each line's batch numbers and DownPaymentsToDraw keep whatever they held before,
            ' whereas SAP Business One fills them from the stored document.
            Lines.LoadRows(company.Query("SELECT rowid AS rowid,* FROM " & t(1) & " WHERE DocEntry=@p0 ORDER BY LineNum", DocEntry), LineMap)
            Return True
        End Function

        ''' <summary>
        ''' Stores the document with its lines, batches and down payments to draw; an A/R invoice also gets its tax
        ''' extension row (INV12). A line given only its total gets the unit price that makes that total. A line based
        ''' on another document's line takes its item, price, discount and its tax for the quantity taken. Refuses a
        ''' document without lines, an unknown business partner or item, and a base line that is not stored.
        ''' </summary>
        Public Function Add() As Integer
            Return company.Store(
                Sub()
                    Dim t() As String = Tables(DocObjectCode)
                    Dim filled As List(Of Document_Lines) = Lines.Filled(Of Document_Lines)()
                    If filled.Count = 0 Then Throw New Exception("The document has no lines.")
                    Dim stock As Boolean = DocObjectCode = BoObjectTypes.oInventoryGenEntry OrElse DocObjectCode = BoObjectTypes.oInventoryGenExit
                    If Not stock Then CardMustExist(company, CardCode)
                    Dim total As Double = 0
                    For Each l As Document_Lines In filled
                        If l.BaseType > 0 Then
                            ' The base line is only read. SAP Business One also lowers the base
                            ' line's open quantity and closes it once the whole quantity has been
                            ' copied.
                            Dim b As DataRow = MustExist(company, "SELECT * FROM " & Tables(l.BaseType)(1) & " WHERE DocEntry=@p0 AND LineNum=@p1",
                                "Base document line " & l.BaseType & "/" & l.BaseEntry & "/" & l.BaseLine & " does not exist.", l.BaseEntry, l.BaseLine).Rows(0)
                            l.ItemCode = b("ItemCode").ToString()
                            If l.WarehouseCode = "" Then l.WarehouseCode = b("WhsCode").ToString()
                            If l.TaxCode = "" Then l.TaxCode = b("TaxCode").ToString()
                            If l.Price = 0 AndAlso Not IsDBNull(b("Price")) Then l.Price = CDbl(b("Price"))
                            If l.DiscountPercent = 0 AndAlso Not IsDBNull(b("DiscPrcnt")) Then l.DiscountPercent = CDbl(b("DiscPrcnt"))
                            If l.TaxTotal = 0 AndAlso Not IsDBNull(b("VatSum")) AndAlso CDbl(b("Quantity")) <> 0 Then l.TaxTotal = Math.Round(CDbl(b("VatSum")) * l.Quantity / CDbl(b("Quantity")), 2)
                        End If
                        If l.Price = 0 AndAlso l.LineTotal <> 0 AndAlso l.Quantity <> 0 Then l.Price = Math.Round(l.LineTotal / l.Quantity / (1 - l.DiscountPercent / 100), 6)
                        MustExist(company, "SELECT 1 FROM OITM WHERE ItemCode=@p0", "Item '" & l.ItemCode & "' does not exist.", l.ItemCode)
                        If l.LineTotal = 0 Then l.LineTotal = Math.Round(l.Quantity * l.Price * (1 - l.DiscountPercent / 100), 2)
                        total += l.LineTotal + l.TaxTotal
                    Next
                    Dim draws As List(Of DownPaymentsToDraw) = DownPaymentsToDraw.Filled(Of DownPaymentsToDraw)()
                    For Each d As DownPaymentsToDraw In draws
                        MustExist(company, "SELECT 1 FROM ODPI WHERE DocEntry=@p0", "Down payment " & d.DocEntry & " does not exist.", d.DocEntry)
                    Next
                    DocEntry = company.NextKey(t(0), "DocEntry")
                    ' DocNum is simply the next number in the header table, whatever Series holds.
                    ' SAP Business One takes it from the document's numbering series instead.
                    DocNum = company.NextKey(t(0), "DocNum")
                    DocTotal = Math.Round(total, 2)
                    If DocDate = Date.MinValue Then DocDate = Date.Today
                    If DocDueDate = Date.MinValue Then DocDueDate = DocDate
                    If TaxDate = Date.MinValue Then TaxDate = DocDate
                    ' Only the document's own rows are written here. No warehouse stock quantities
                    ' and no journal entry are posted, unlike SAP Business One, which does both
                    ' when it adds an invoice, a delivery or a goods receipt or issue.
                    company.Insert(t(0), Values(Me, HeaderMap, UserFields))
                    If t(0) = "OINV" Then company.Insert("INV12", New Dictionary(Of String, Object) From {{"DocEntry", DocEntry}})
                    For i As Integer = 0 To filled.Count - 1
                        Dim line As Dictionary(Of String, Object) = Values(filled(i), LineMap, filled(i).UserFields)
                        line("DocEntry") = DocEntry
                        line("LineNum") = i
                        company.Insert(t(1), line)
                        For Each b As BatchNumbers In filled(i).BatchNumbers.Filled(Of BatchNumbers)()
                            company.Insert("IBT1", New Dictionary(Of String, Object) From {
                                {"ItemCode", If(b.ItemCode, filled(i).ItemCode)}, {"BatchNum", b.BatchNumber}, {"Quantity", b.Quantity},
                                {"WhsCode", filled(i).WarehouseCode}, {"BaseType", CInt(DocObjectCode)}, {"BaseEntry", DocEntry}, {"BaseLinNum", i}})
                        Next
                    Next
                    For i As Integer = 0 To draws.Count - 1
                        company.Insert(t(1).Substring(0, 3) & "9", New Dictionary(Of String, Object) From {
                            {"DocEntry", DocEntry}, {"LineNum", i}, {"BaseAbs", draws(i).DocEntry}, {"DrawnSum", draws(i).AmountToDraw}})
                    Next
                    company.Added(DocObjectCode, DocEntry)
                End Sub)
        End Function
    End Class

    Public Class Document_Lines
        Inherits LineCollection
        Public Property LineNum As Integer
        Public Property ItemCode As String
        Public Property WarehouseCode As String
        Public Property Quantity As Double
        Public Property Price As Double
        Public Property DiscountPercent As Double
        Public Property LineTotal As Double
        Public Property TaxCode As String
        Public Property TaxTotal As Double
        Public Property BaseType As Integer
        Public Property BaseEntry As Integer
        Public Property BaseLine As Integer
        Public ReadOnly Property UserFields As New UserFields
        Public ReadOnly Property BatchNumbers As New BatchNumbers
    End Class

    Public Class BatchNumbers
        Inherits LineCollection
        Public Property ItemCode As String
        Public Property BatchNumber As String
        Public Property Quantity As Double
    End Class

    Public Class DownPaymentsToDraw
        Inherits LineCollection
        Public Property DocEntry As Integer
        Public Property AmountToDraw As Double
    End Class

    Public Class Payments
        Private ReadOnly company As Company

        Friend Sub New(ByVal company As Company)
            Me.company = company
        End Sub

        Public Property CardCode As String
        Public Property BPLID As Integer
        Public Property Series As Integer
        Public Property CashSum As Double
        Public ReadOnly Property Invoices As New Payments_Invoices

        ''' <summary>Stores the payment with the documents it pays; each must be stored under its type. A line with no sum applied applies the document's total.</summary>
        Public Function Add() As Integer
            Return company.Store(
                Sub()
                    CardMustExist(company, CardCode)
                    Dim paid As List(Of Payments_Invoices) = Invoices.Filled(Of Payments_Invoices)()
                    For Each p As Payments_Invoices In paid
                        Dim docTotal As Object = MustExist(company, "SELECT DocTotal FROM " & Tables(p.InvoiceType)(0) & " WHERE DocEntry=@p0", "Document " & CInt(p.InvoiceType) & "/" & p.DocEntry & " to pay does not exist.", p.DocEntry).Rows(0)(0)
                        If p.SumApplied = 0 AndAlso Not IsDBNull(docTotal) Then p.SumApplied = CDbl(docTotal)
                    Next
                    Dim entry As Integer = company.NextKey("ORCT", "DocEntry")
                    ' DocNum is set equal to DocEntry and the Series value is only stored. SAP
                    ' Business One numbers the payment from its series and raises the paid amount
                    ' recorded on each document it pays, which this stub never does.
                    company.Insert("ORCT", New Dictionary(Of String, Object) From {
                        {"DocEntry", entry}, {"DocNum", entry}, {"CardCode", CardCode}, {"BPLId", BPLID}, {"Series", Series},
                        {"CashSum", CashSum}, {"DocDate", Date.Today}})
                    For i As Integer = 0 To paid.Count - 1
                        company.Insert("RCT2", New Dictionary(Of String, Object) From {
                            {"DocNum", entry}, {"InvoiceId", i}, {"DocEntry", paid(i).DocEntry}, {"InvType", CInt(paid(i).InvoiceType)}, {"SumApplied", paid(i).SumApplied}})
                    Next
                    company.Added(BoObjectTypes.oIncomingPayments, entry)
                End Sub)
        End Function
    End Class

    Public Class Payments_Invoices
        Inherits LineCollection
        Public Property DocEntry As Integer
        Public Property InvoiceType As BoRcptInvTypes = BoRcptInvTypes.it_Invoice
        Public Property SumApplied As Double
    End Class

    Public Class PickLists
        Private ReadOnly company As Company

        Friend Sub New(ByVal company As Company)
            Me.company = company
        End Sub

        Public Property PickDate As Date
        Public Property Remarks As String
        Public ReadOnly Property Lines As New PickLists_Lines

        ''' <summary>Stores the pick list; each line must release a stored order line.</summary>
        Public Function Add() As Integer
            Return company.Store(
                Sub()
                    Dim filled As List(Of PickLists_Lines) = Lines.Filled(Of PickLists_Lines)()
                    If filled.Count = 0 Then Throw New Exception("The pick list has no lines.")
                    For Each l As PickLists_Lines In filled
                        MustExist(company, "SELECT 1 FROM " & Tables(CInt(l.BaseObjectType))(1) & " WHERE DocEntry=@p0 AND LineNum=@p1",
                                  "Order line " & l.OrderEntry & "/" & l.OrderRowID & " does not exist.", l.OrderEntry, l.OrderRowID)
                    Next
                    Dim entry As Integer = company.NextKey("OPKL", "AbsEntry")
                    company.Insert("OPKL", New Dictionary(Of String, Object) From {{"AbsEntry", entry}, {"PickDate", PickDate}, {"Remarks", Remarks}})
                    For i As Integer = 0 To filled.Count - 1
                        company.Insert("PKL1", New Dictionary(Of String, Object) From {
                            {"AbsEntry", entry}, {"PickEntry", i}, {"BaseObject", filled(i).BaseObjectType}, {"OrderEntry", filled(i).OrderEntry},
                            {"OrderLine", filled(i).OrderRowID}, {"RelQtty", filled(i).ReleasedQuantity}})
                    Next
                    company.Added(BoObjectTypes.oPickLists, entry)
                End Sub)
        End Function
    End Class

    Public Class PickLists_Lines
        Inherits LineCollection
        Public Property BaseObjectType As String
        Public Property OrderEntry As Integer
        Public Property OrderRowID As Integer
        Public Property ReleasedQuantity As Double
    End Class

    Public Class Attachments2
        Private ReadOnly company As Company
        Private Shared ReadOnly LineMap As New Dictionary(Of String, String) From {
            {"SourcePath", "srcPath"}, {"FileExtension", "FileExt"}}

        Friend Sub New(ByVal company As Company)
            Me.company = company
        End Sub

        Public ReadOnly Property Lines As New Attachments2_Lines

        Public Function Add() As Integer
            Return company.Store(
                Sub()
                    Dim filled As List(Of Attachments2_Lines) = Lines.Filled(Of Attachments2_Lines)()
                    If filled.Count = 0 Then Throw New Exception("The attachment has no lines.")
                    ' Only ATC1 rows are written, and no file at SourcePath is read or copied. SAP
                    ' Business One copies each source file into the company's attachments folder
                    ' when it adds the entry.
                    Dim entry As Integer = company.NextKey("ATC1", "AbsEntry")
                    For i As Integer = 0 To filled.Count - 1
                        Dim line As Dictionary(Of String, Object) = Values(filled(i), LineMap, filled(i).UserFields)
                        line("AbsEntry") = entry
                        line("Line") = i + 1
                        company.Insert("ATC1", line)
                    Next
                    company.Added(BoObjectTypes.oAttachments2, entry)
                End Sub)
        End Function
    End Class

    Public Class Attachments2_Lines
        Inherits LineCollection
        Public Property SourcePath As String
        Public Property FileName As String
        Public Property FileExtension As String
        Public Property FreeText As String
        Public Property Override As BoYesNoEnum
        Public ReadOnly Property UserFields As New UserFields
    End Class

End Namespace
