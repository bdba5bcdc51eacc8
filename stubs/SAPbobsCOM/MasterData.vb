' Stand-in for the SAP Business One DI API (SAPbobsCOM): business partners, items with their price lists,
' and user-defined objects through CompanyService / GeneralService, stored in the company database.

Namespace SAPbobsCOM

    Public Class BusinessPartners
        Private ReadOnly company As Company
        Private rowId As Object
        Private Shared ReadOnly Map As New Dictionary(Of String, String) From {{"ShipToDefault", "ShipToDef"}, {"BilltoDefault", "BillToDef"}}
        Private Shared ReadOnly AddressMap As New Dictionary(Of String, String) From {
            {"AddressType", "AdresType"}, {"AddressName", "Address"}, {"AddressName2", "Address2"}, {"AddressName3", "Address3"},
            {"BuildingFloorRoom", "Building"}, {"GlobalLocationNumber", "GlblLocNum"}, {"GSTIN", "GSTRegnNo"}, {"GstType", "GSTType"}}

        Friend Sub New(ByVal company As Company)
            Me.company = company
        End Sub

        Public Property CardCode As String
        Public Property ShipToDefault As String
        Public Property BilltoDefault As String
        Public ReadOnly Property Addresses As New BPAddresses

        ''' <summary>Reads the business partner from OCRD with its addresses from CRD1.</summary>
        Public Function GetByKey(ByVal CardCode As String) As Boolean
            ' Only CardCode, ShipToDefault, BilltoDefault and the addresses are filled here, while
            ' the DI API's BusinessPartners object loads every field of the business partner, such
            ' as CardName.
            Dim dt As DataTable = company.Query("SELECT rowid AS rowid,* FROM OCRD WHERE CardCode=@p0", CardCode)
            If dt.Rows.Count = 0 Then Return False
            Mapper.Load(Me, dt.Rows(0), Map)
            rowId = dt.Rows(0)("rowid")
            Addresses.LoadRows(company.Query("SELECT rowid AS rowid,* FROM CRD1 WHERE CardCode=@p0 ORDER BY LineNum", CardCode), AddressMap)
            Return True
        End Function

        Public Function Update() As Integer
            Return company.Store(
                Sub()
                    If rowId Is Nothing Then Throw New Exception("Business partner '" & CardCode & "' is not read.")
                    company.Update("OCRD", rowId, Values(Me, Map))
                    SaveAddresses()
                End Sub)
        End Function

        Public Function Add() As Integer
            Return company.Store(
                Sub()
                    If company.Query("SELECT 1 FROM OCRD WHERE CardCode=@p0", CardCode).Rows.Count > 0 Then Throw New Exception("Business partner '" & CardCode & "' already exists.")
                    company.Insert("OCRD", Values(Me, Map))
                    SaveAddresses()
                    company.Added(BoObjectTypes.oBusinessPartners, CardCode)
                End Sub)
        End Function

        Private Sub SaveAddresses()
            For Each a As BPAddresses In Addresses.Filled(Of BPAddresses)()
                Dim v As Dictionary(Of String, Object) = Values(a, AddressMap)
                If a.RowId IsNot Nothing Then
                    company.Update("CRD1", a.RowId, v)
                Else
                    v("CardCode") = CardCode
                    v("LineNum") = company.Query("SELECT IFNULL(MAX(LineNum),-1)+1 FROM CRD1 WHERE CardCode=@p0", CardCode).Rows(0)(0)
                    company.Insert("CRD1", v)
                End If
            Next
        End Sub
    End Class

    Public Class BPAddresses
        Inherits LineCollection
        Public Property AddressType As BoAddressType
        Public Property AddressName As String
        Public Property AddressName2 As String
        Public Property AddressName3 As String
        Public Property Street As String
        Public Property StreetNo As String
        Public Property City As String
        Public Property Block As String
        Public Property TaxOffice As String
        Public Property County As String
        Public Property ZipCode As String
        Public Property Country As String
        Public Property State As String
        Public Property BuildingFloorRoom As String
        Public Property GlobalLocationNumber As String
        Public Property GSTIN As String
        Public Property GstType As BoGSTRegnTypeEnum
    End Class

    Public Class Items
        Private ReadOnly company As Company
        Private Shared ReadOnly PriceMap As New Dictionary(Of String, String)

        Friend Sub New(ByVal company As Company)
            Me.company = company
        End Sub

        Public Property ItemCode As String
        Public ReadOnly Property PriceList As New Items_Prices

        ''' <summary>Reads the item from OITM with its price lists from ITM1, in price-list order.</summary>
        Public Function GetByKey(ByVal ItemCode As String) As Boolean
            ' Only the item's existence is checked, and then its code and price rows are kept,
            ' while the DI API's Items.GetByKey loads the whole item record, such as ItemName.
            If company.Query("SELECT 1 FROM OITM WHERE ItemCode=@p0", ItemCode).Rows.Count = 0 Then Return False
            Me.ItemCode = ItemCode
            PriceList.LoadRows(company.Query("SELECT rowid AS rowid,* FROM ITM1 WHERE ItemCode=@p0 ORDER BY PriceList", ItemCode), PriceMap)
            Return True
        End Function

        Public Function Update() As Integer
            Return company.Store(
                Sub()
                    ' Only price rows that were read from ITM1 are written, and unlike the DI
                    ' API's Items.Update, no field of the item itself is saved.
                    For Each p As Items_Prices In PriceList.Filled(Of Items_Prices)()
                        If p.RowId IsNot Nothing Then company.Update("ITM1", p.RowId, Values(p, PriceMap, p.UserFields))
                    Next
                End Sub)
        End Function
    End Class

    Public Class Items_Prices
        Inherits LineCollection
        Public Property PriceList As Integer
        Public Property Price As Double
        Public ReadOnly Property UserFields As New UserFields
    End Class

    Public Class CompanyService
        Private ReadOnly company As Company

        Friend Sub New(ByVal company As Company)
            Me.company = company
        End Sub

        ''' <summary>The service of a user-defined object registered in OUDO.</summary>
        Public Function GetGeneralService(ByVal code As String) As GeneralService
            Dim dt As DataTable = MustExist(company, "SELECT TableName, TYPE FROM OUDO WHERE Code=@p0", "User-defined object '" & code & "' does not exist.", code)
            Return New GeneralService(company, "@" & dt.Rows(0)("TableName").ToString(), CInt(dt.Rows(0)("TYPE")) = 3)
        End Function
    End Class

    ''' <summary>
    ''' A user-defined object: a document object is keyed by DocEntry, a master-data object by Code; child rows
    ''' carry the key and a LineId. Failures throw, as the DI API does.
    ''' </summary>
    Public Class GeneralService
        Private ReadOnly company As Company
        Friend ReadOnly Table As String
        Friend ReadOnly Key As String

        Friend Sub New(ByVal company As Company, ByVal table As String, ByVal document As Boolean)
            Me.company = company
            Me.Table = table
            Key = If(document, "DocEntry", "Code")
        End Sub

        Public Function GetDataInterface(ByVal kind As GeneralServiceDataInterfaces) As Object
            If kind = GeneralServiceDataInterfaces.gsGeneralDataParams Then Return New GeneralDataParams
            Return New GeneralData(Me)
        End Function

        Public Function Add(ByVal data As GeneralData) As GeneralDataParams
            Dim result As New GeneralDataParams
            Run(Sub()
                    If Key = "DocEntry" Then
                        data.Values("DocEntry") = company.NextKey(Table, "DocEntry")
                        data.Values("DocNum") = company.NextKey(Table, "DocNum")
                    ElseIf company.Query("SELECT 1 FROM """ & Table & """ WHERE Code=@p0", data.GetProperty("Code")).Rows.Count > 0 Then
                        Throw New Exception("Code '" & data.GetProperty("Code").ToString() & "' already exists in " & Table & ".")
                    End If
                    company.Insert(Table, data.Values)
                    SaveChildren(data)
                    result.SetProperty(Key, data.Values(Key))
                End Sub)
            Return result
        End Function

        Public Sub Update(ByVal data As GeneralData)
            Run(Sub()
                    company.Update(Table, data.RowId, data.Values.Where(Function(kv) kv.Key <> Key).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value))
                    SaveChildren(data)
                End Sub)
        End Sub

        Public Function GetByParams(ByVal params As GeneralDataParams) As GeneralData
            Dim dt As DataTable = MustExist(company, "SELECT rowid AS rowid,* FROM """ & Table & """ WHERE " & Key & "=@p0",
                "No matching records found in " & Table & " for " & Key & " " & params.GetProperty(Key).ToString() & ".", params.GetProperty(Key))
            Dim data As New GeneralData(Me)
            For Each c As DataColumn In dt.Columns
                If c.ColumnName <> "rowid" Then data.Values(c.ColumnName) = dt.Rows(0)(c)
            Next
            data.RowId = dt.Rows(0)("rowid")
            Return data
        End Function

        ''' <summary>Rows read from the table are updated, new rows are added after the last LineId.</summary>
        Private Sub SaveChildren(ByVal data As GeneralData)
            For Each child As KeyValuePair(Of String, GeneralDataCollection) In data.Children
                Dim childTable As String = "@" & child.Key
                For Each row As GeneralData In child.Value.Rows
                    If row.RowId IsNot Nothing Then
                        company.Update(childTable, row.RowId, row.Values)
                    Else
                        row.Values(Key) = data.Values(Key)
                        row.Values("LineId") = company.Query("SELECT IFNULL(MAX(LineId),0)+1 FROM """ & childTable & """ WHERE " & Key & "=@p0", data.Values(Key)).Rows(0)(0)
                        company.Insert(childTable, row.Values)
                    End If
                Next
            Next
        End Sub

        Friend Function Children(ByVal data As GeneralData, ByVal name As String) As GeneralDataCollection
            Dim rows As New GeneralDataCollection(Me)
            If data.RowId IsNot Nothing Then
                Dim dt As DataTable = company.Query("SELECT rowid AS rowid,* FROM ""@" & name & """ WHERE " & Key & "=@p0 ORDER BY LineId", data.Values(Key))
                For Each r As DataRow In dt.Rows
                    Dim row As New GeneralData(Me)
                    For Each c As DataColumn In dt.Columns
                        If c.ColumnName <> "rowid" Then row.Values(c.ColumnName) = r(c)
                    Next
                    row.RowId = r("rowid")
                    rows.Rows.Add(row)
                Next
            End If
            Return rows
        End Function

        Private Sub Run(ByVal work As Action)
            If company.Store(work) <> 0 Then Throw New Exception(company.GetLastErrorDescription())
        End Sub
    End Class

    Public Class GeneralData
        Inherits GeneralDataParams
        Private ReadOnly service As GeneralService
        Friend ReadOnly Children As New Dictionary(Of String, GeneralDataCollection)(StringComparer.OrdinalIgnoreCase)
        Friend RowId As Object

        Friend Sub New(ByVal service As GeneralService)
            Me.service = service
        End Sub

        ''' <summary>The rows of a child table; those of a stored object are read on first use.</summary>
        Public Function Child(ByVal name As String) As GeneralDataCollection
            If Not Children.ContainsKey(name) Then Children(name) = service.Children(Me, name)
            Return Children(name)
        End Function
    End Class

    Public Class GeneralDataCollection
        Private ReadOnly service As GeneralService
        Friend ReadOnly Rows As New List(Of GeneralData)

        Friend Sub New(ByVal service As GeneralService)
            Me.service = service
        End Sub

        Public Function Add() As GeneralData
            Dim row As New GeneralData(service)
            Rows.Add(row)
            Return row
        End Function
    End Class

    ''' <summary>Named values; GeneralData keeps its columns the same way.</summary>
    Public Class GeneralDataParams
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub SetProperty(ByVal name As String, ByVal value As Object)
            Values(name) = value
        End Sub

        Public Function GetProperty(ByVal name As String) As Object
            If Not Values.ContainsKey(name) Then Throw New Exception("Property '" & name & "' is not set.")
            Return Values(name)
        End Function
    End Class

End Namespace
