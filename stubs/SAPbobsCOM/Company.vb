' Stand-in for the SAP Business One DI API (SAPbobsCOM): the company connection, recordsets and enums.
' It keeps what the project stores in the company database, reached through System.Data.SqlClient.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace SAPbobsCOM

    Public Enum BoObjectTypes
        oBusinessPartners = 2
        oItems = 4
        oInvoices = 13
        oCreditNotes = 14
        oDeliveryNotes = 15
        oReturns = 16
        oOrders = 17
        oPurchaseInvoices = 18
        oPurchaseDeliveryNotes = 20
        oIncomingPayments = 24
        oInventoryGenEntry = 59
        oInventoryGenExit = 60
        oPickLists = 156
        oDownPayments = 203
        oAttachments2 = 221
        BoRecordset = 300
    End Enum

    Public Enum BoWfTransOpt
        wf_RollBack = 0
        wf_Commit = 1
    End Enum

    Public Enum BoDataServerTypes
        dst_MSSQL2016 = 10
        dst_MSSQL2017 = 11
        dst_MSSQL2019 = 15
        dst_HANADB = 9
    End Enum

    Public Enum BoYesNoEnum
        tNO = 0
        tYES = 1
    End Enum

    Public Enum BoAddressType
        bo_ShipTo = 0
        bo_BillTo = 1
    End Enum

    Public Enum BoGSTRegnTypeEnum
        gstRegularTDSISD = 1
    End Enum

    Public Enum BoDocumentSubType
        bod_None = 0
        bod_GSTTaxInvoice = 1
    End Enum

    Public Enum DownPaymentTypeEnum
        dptRequest = 0
        dptInvoice = 1
    End Enum

    ' Invoice types of a payment carry the object type of the document paid.
    Public Enum BoRcptInvTypes
        it_Invoice = 13
        it_DownPayment = 203
    End Enum

    Public Enum GeneralServiceDataInterfaces
        gsGeneralData = 0
        gsGeneralDataParams = 1
    End Enum

    ''' <summary>Declared by the project, never used.</summary>
    Public Class SBObob
    End Class

    Public Class Company
        Public Property Server As String
        Public Property CompanyDB As String
        Public Property DbUserName As String
        Public Property DbPassword As String
        Public Property UserName As String
        Public Property Password As String
        Public Property DbServerType As BoDataServerTypes

        Private con As SqlConnection
        Private ReadOnly undo As New List(Of SqlCommand)
        Private trans As Boolean
        Private lastCode As Integer
        Private lastMessage As String = ""
        Friend NewObjectKey As String = ""
        Friend NewObjectType As String = ""

        ' Mono has no COM: Marshal.ReleaseComObject refuses managed objects, so it answers 0 for this library's own.
        Shared Sub New()
            Dim target As MethodInfo = GetType(Marshal).GetMethod("ReleaseComObject", New Type() {GetType(Object)})
            Dim prefix As MethodInfo = GetType(Company).GetMethod("ReleasePrefix", BindingFlags.NonPublic Or BindingFlags.Static)
            Call New HarmonyLib.Harmony("SAPbobsCOM.StandIn").Patch(target, New HarmonyLib.HarmonyMethod(prefix))
        End Sub

        Private Shared Function ReleasePrefix(o As Object, ByRef __result As Integer) As Boolean
            If o IsNot Nothing AndAlso o.GetType().Assembly Is GetType(Company).Assembly Then
                __result = 0
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Only Server, CompanyDB, DbUserName and DbPassword are read. UserName, Password and
        ''' DbServerType are ignored, so no Business One user is checked, unlike the DI API, where
        ''' Connect logs that user in and fails on a wrong password.
        ''' </summary>
        Public Function Connect() As Integer
            Try
                Dim builder As New SqlConnectionStringBuilder
                builder.DataSource = Server
                builder.InitialCatalog = CompanyDB
                builder.UserID = DbUserName
                builder.Password = DbPassword
                con = New SqlConnection(builder.ConnectionString)
                con.Open()
                Return 0
            Catch ex As Exception
                con = Nothing
                Return Fail(-111, ex.Message)
            End Try
        End Function

        Public ReadOnly Property Connected As Boolean
            Get
                Return con IsNot Nothing
            End Get
        End Property

        ''' <summary>Disconnecting with a transaction open rolls it back.</summary>
        Public Sub Disconnect()
            If trans Then EndTransaction(BoWfTransOpt.wf_RollBack)
            If con IsNot Nothing Then con.Close()
            con = Nothing
        End Sub

        Public ReadOnly Property InTransaction As Boolean
            Get
                Return trans
            End Get
        End Property

        ''' <summary>
        ''' No database transaction is opened. Each Add or Update is written at once, and a rollback
        ''' replays the recorded undo commands. In the DI API, changes made inside a transaction
        ''' stay uncommitted until EndTransaction.
        ''' </summary>
        Public Sub StartTransaction()
            trans = True
            undo.Clear()
        End Sub

        ''' <summary>A rollback undoes everything stored since the start.</summary>
        Public Sub EndTransaction(ByVal opt As BoWfTransOpt)
            If opt = BoWfTransOpt.wf_RollBack Then RollBackTo(0)
            undo.Clear()
            trans = False
        End Sub

        Private Sub RollBackTo(ByVal mark As Integer)
            For i As Integer = undo.Count - 1 To mark Step -1
                undo(i).Connection = con
                undo(i).ExecuteNonQuery()
                undo.RemoveAt(i)
            Next
        End Sub

        ''' <summary>
        ''' Runs one Add or Update as a whole: on an error what it stored is undone and the error is kept for GetLastError.
        ''' </summary>
        Friend Function Store(ByVal work As Action) As Integer
            Dim mark As Integer = undo.Count
            Try
                work()
                Return 0
            Catch ex As Exception
                RollBackTo(mark)
                Return Fail(-10, ex.Message)
            Finally
                If Not trans Then undo.Clear()
            End Try
        End Function

        Public Function GetBusinessObject(ByVal type As BoObjectTypes) As Object
            Select Case type
                Case BoObjectTypes.BoRecordset : Return New Recordset(Me)
                Case BoObjectTypes.oBusinessPartners : Return New BusinessPartners(Me)
                Case BoObjectTypes.oItems : Return New Items(Me)
                Case BoObjectTypes.oIncomingPayments : Return New Payments(Me)
                Case BoObjectTypes.oPickLists : Return New PickLists(Me)
                Case BoObjectTypes.oAttachments2 : Return New Attachments2(Me)
                Case Else : Return New Documents(Me, type)
            End Select
        End Function

        Public Function GetCompanyService() As CompanyService
            Return New CompanyService(Me)
        End Function

        Public Function GetLastErrorDescription() As String
            Return lastMessage
        End Function

        Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
            errCode = lastCode
            errMsg = lastMessage
        End Sub

        Public Function GetNewObjectKey() As String
            Return NewObjectKey
        End Function

        Public Function GetNewObjectType() As String
            Return NewObjectType
        End Function

        ''' <summary>Records a failed call for GetLastError and answers its code.</summary>
        Friend Function Fail(ByVal code As Integer, ByVal message As String) As Integer
            lastCode = code
            lastMessage = message
            Return code
        End Function

        Friend Sub Added(ByVal type As BoObjectTypes, ByVal key As Object)
            NewObjectType = CInt(type).ToString()
            NewObjectKey = key.ToString()
            lastCode = 0
            lastMessage = ""
        End Sub

        Private Function Command(ByVal sql As String, ByVal args() As Object) As SqlCommand
            If con Is Nothing Then Throw New InvalidOperationException("The company is not connected.")
            Dim cmd As New SqlCommand(sql, con)
            For i As Integer = 0 To args.Length - 1
                Dim v As Object = args(i)
                If TypeOf v Is Date Then v = CDate(v).ToString("yyyy-MM-dd")
                cmd.Parameters.AddWithValue("@p" & i, If(v, DBNull.Value))
            Next
            Return cmd
        End Function

        Friend Function Query(ByVal sql As String, ParamArray args() As Object) As DataTable
            Dim dt As New DataTable
            Using da As New SqlDataAdapter(Command(sql, args))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Friend Function NextKey(ByVal table As String, ByVal column As String) As Integer
            Return CInt(Query("SELECT IFNULL(MAX(" & column & "),0)+1 FROM """ & table & """").Rows(0)(0))
        End Function

        ''' <summary>Inserts one row and keeps its removal for an undo.</summary>
        Friend Sub Insert(ByVal table As String, ByVal values As Dictionary(Of String, Object))
            Dim cols As String = String.Join(",", values.Keys.Select(Function(k) """" & k & """"))
            Dim marks As String = String.Join(",", Enumerable.Range(0, values.Count).Select(Function(i) "@p" & i))
            Dim rowid As Object = Query("INSERT INTO """ & table & """(" & cols & ") VALUES(" & marks & "); SELECT last_insert_rowid()", values.Values.ToArray()).Rows(0)(0)
            undo.Add(Command("DELETE FROM """ & table & """ WHERE rowid=@p0", {rowid}))
        End Sub

        ''' <summary>Updates the row with this rowid and keeps its old values for an undo.</summary>
        Friend Sub Update(ByVal table As String, ByVal rowid As Object, ByVal values As Dictionary(Of String, Object))
            If values.Count = 0 Then Return
            Dim sets As String = String.Join(",", values.Keys.Select(Function(k, i) """" & k & """=@p" & (i + 1)))
            Dim sql As String = "UPDATE """ & table & """ SET " & sets & " WHERE rowid=@p0"
            Dim old As DataRow = Query("SELECT * FROM """ & table & """ WHERE rowid=@p0", rowid).Rows(0)
            undo.Add(Command(sql, {rowid}.Concat(values.Keys.Select(Function(k) old(k))).ToArray()))
            Command(sql, {rowid}.Concat(values.Values).ToArray()).ExecuteNonQuery()
        End Sub
    End Class

    ''' <summary>The rows of a query; Fields reads the current row.</summary>
    Public Class Recordset
        Private ReadOnly company As Company
        Friend Table As New DataTable
        Friend Position As Integer

        Friend Sub New(ByVal company As Company)
            Me.company = company
            Fields = New Fields(Me)
        End Sub

        Public ReadOnly Property Fields As Fields

        Public Sub DoQuery(ByVal sql As String)
            Table = company.Query(sql)
            Position = 0
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return Table.Rows.Count
            End Get
        End Property

        Public ReadOnly Property EoF As Boolean
            Get
                Return Position >= Table.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            If Position < Table.Rows.Count Then Position += 1
        End Sub

        Public Sub MoveFirst()
            Position = 0
        End Sub
    End Class

    ''' <summary>The fields of a recordset's current row, or the user fields of an object.</summary>
    Public Class Fields
        Friend ReadOnly Source As Recordset
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(Optional ByVal source As Recordset = Nothing)
            Me.Source = source
        End Sub

        Public Function Item(ByVal index As Object) As Field
            If Source IsNot Nothing Then
                Dim cols As DataColumnCollection = Source.Table.Columns
                Dim col As DataColumn = If(TypeOf index Is String, cols(CStr(index)), If(CInt(index) < cols.Count, cols(CInt(index)), Nothing))
                If col Is Nothing Then Throw New ArgumentException("Field not found: " & index.ToString())
                Return New Field(Me, col.ColumnName)
            End If
            ' Without a recordset, any field name is accepted and an unset one reads as "", unlike
            ' the DI API, which rejects a user field that is not defined.
            Return New Field(Me, CStr(index))
        End Function
    End Class

    Public Class Field
        Private ReadOnly owner As Fields
        Private ReadOnly name As String

        Friend Sub New(ByVal owner As Fields, ByVal name As String)
            Me.owner = owner
            Me.name = name
        End Sub

        ''' <summary>A recordset gives the current row's value, with a type default for NULL and past the end.</summary>
        Public Property Value As Object
            Get
                If owner.Source Is Nothing Then Return If(owner.Values.ContainsKey(name), owner.Values(name), "")
                Dim rs As Recordset = owner.Source
                Dim v As Object = If(rs.EoF, DBNull.Value, rs.Table.Rows(rs.Position)(name))
                If Not IsDBNull(v) Then Return v
                Dim type As Type = rs.Table.Columns(name).DataType
                Return If(type Is GetType(String), "", Activator.CreateInstance(type))
            End Get
            Set(value As Object)
                owner.Values(name) = value
            End Set
        End Property
    End Class

    Public Class UserFields
        Public ReadOnly Property Fields As New Fields()
    End Class

End Namespace
