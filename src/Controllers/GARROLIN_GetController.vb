Imports System.Web.Http
Imports System.Web
Imports System.Net
Imports System.Net.Http
Imports System.Data
Imports System.Data.SqlClient
Imports SAPbobsCOM
Imports System
Imports Newtonsoft.Json
Namespace Controllers
''' <summary>
''' Read-only endpoints for the sales portal. Every action follows the same order: authenticate,
''' build a stored-procedure command, run it through Process_API with Entity, and return the
''' resulting table. Parameters are bound by name from the query string. Simple-typed parameters
''' have no defaults, so Web API selects an action only when every one of them is present.
''' </summary>
Public Class GARROLIN_GetController
    Inherits ApiController

    ''' <summary>
    ''' Field initializers like this one run when Web API builds the controller. Web API creates a
    ''' new controller instance for each request, so every field below starts each request in its
    ''' initial state, and nothing stored here carries from one call to the next.
    ''' </summary>
    Private G_DI_Company As SAPbobsCOM.Company = Nothing
    Dim rSet As SAPbobsCOM.Recordset
    ''' <summary>
    ''' Every action declares its own local dtTable that hides this field, so the field is never the
    ''' table that gets returned.
    ''' </summary>
    Dim dtTable As New DataTable
    ''' <summary>
    ''' Every action passes dtError to Authenticate. When Authenticate returns False, dtError
    ''' becomes the response body unchanged. No action in this class writes to it, so its columns
    ''' and rows are whatever Authenticate leaves in it.
    ''' </summary>
    Dim dtError As New DataTable
    Dim NewCol As DataColumn
    Dim NewRow As DataRow
    Dim ColCount As Integer
    ''' <summary>
    ''' As a field initializer, this creates one DBAccess_SQLServer for each controller instance,
    ''' which means one per request.
    ''' </summary>
    Dim DBSQL As New DBAccess_SQLServer
    ''' <summary>
    ''' UserId, CardCode and Entity all start as empty strings on each instance. Every action passes
    ''' them to Authenticate first and reads them only afterwards. The values an action binds or
    ''' forwards are therefore the ones they hold once Authenticate has returned True.
    ''' </summary>
    Dim UserId As String = ""
    Dim CardCode As String = ""
    Dim UserCode As String = ""
    ''' <summary>
    ''' Every action forwards Entity to Process_API together with the command. No action reads
    ''' Entity from the query string or changes it between the Authenticate call and the Process_API
    ''' call.
    ''' </summary>
    Dim Entity As String = ""
    Dim erMsg As String = ""


    ''' <summary>
    ''' Every route in this controller is a fixed text under Api/ with no route placeholders. All
    ''' inputs therefore reach the actions as query-string values bound by parameter name, and each
    ''' route leads to a single action.
    ''' </summary>
    <Route("Api/Get_Dropdown_Packaging")>
    <HttpGet>
    Public Function Get_Dropdown_Packaging() As HttpResponseMessage
        ' Authentication must run before any command is built. On failure the body is dtError but
        ' the status is still 200 OK, so clients tell an error from data by the table's content,
        ' not by the HTTP status.
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        ' This local hides the dtTable field; the same pattern repeats in every action below.
        Dim dtTable As DataTable
        ' The command is never given a connection, transaction or timeout in any action. It
        ' carries only a procedure name, a command type and parameters when it is handed on.
        Dim command As SqlCommand
        ' The command is built without a connection. Process_API receives it together with Entity,
        ' so the command must be fully prepared before that call.
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_Packaging")
        ' With CommandType.StoredProcedure, the constructor text is sent as a procedure name
        ' rather than as SQL. The string must match the database object's name exactly, and a
        ' mismatch shows up only when the command is run.
        command.CommandType = CommandType.StoredProcedure
        ' Entity is the field passed to Authenticate above, not a value from the request.
        dtTable = Process_API(command, Entity)
        ' When the client negotiates JSON, Web API's default formatter (Json.NET) writes a
        ' DataTable as an array of objects, one per row, keyed by column name. A table with no
        ' rows becomes an empty array.
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_Branches")>
    <HttpGet>
    Public Function Get_Dropdown_Branches() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_Branches")
        ' @UserId comes from the field passed to Authenticate. The caller cannot choose which
        ' user's branches are listed.
        command.Parameters.AddWithValue("@UserId", xssProtection(UserId))
        ' Here CommandType is set after the parameter is added, the reverse of most actions. The
        ' order has no effect, because both only need to be in place before Process_API receives
        ' the command.
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_CustomerSearch")>
    <HttpGet>
    Public Function Get_Dropdown_CustomerSearch() As HttpResponseMessage
        ' This search binds no value from the caller and none from the authenticated fields. Every
        ' caller who passes Authenticate produces the same command, and Entity is the only
        ' per-request value Process_API receives.
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_CustomerSearch")
        command.CommandType = CommandType.StoredProcedure
        ' @Branch is always sent as an empty string here; this endpoint takes no branch from the
        ' caller.
        command.Parameters.AddWithValue("@Branch", "")
        ' Process_API receives a command with exactly one parameter, @Branch, set to an empty
        ' string literal rather than a sanitized value.
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_Customer")>
    <HttpGet>
    Public Function Get_Dropdown_Customer(ByVal Branch As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_Customer")
        command.CommandType = CommandType.StoredProcedure
        ' Here the branch comes from the query string, unlike the search endpoint above.
        command.Parameters.AddWithValue("@Branch", xssProtection(Branch))
        ' The action applies no default for Branch. Whatever xssProtection returns for the query
        ' text is what @Branch receives.
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_ItemGroupDefault")>
    <HttpGet>
    Public Function Get_ItemGroupDefault() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' The route leaves out Dropdown but the procedure name includes it:
        ' Api/Get_ItemGroupDefault calls GARROLIN_SP_Get_Dropdown_ItemGroupDefault. Search by the
        ' procedure name when tracing this call into the database.
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_ItemGroupDefault")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_ItemGroup")>
    <HttpGet>
    Public Function Get_Dropdown_ItemGroup() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' Like the default variant above, this takes no input and differs only in the procedure it
        ' calls. The same pairing appears later with the customer-group actions.
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_ItemGroup")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_CustomerList")>
    <HttpGet>
    Public Function Get_CustomerList(ByVal Branch As String, ByVal CustomerGroup As String, ByVal CustomerMobileNo As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_CustomerList")
        command.CommandType = CommandType.StoredProcedure
        ' All three filters are bound as the caller sends them, after xssProtection. None is
        ' replaced by CardCode or UserId, so the action itself does not narrow this list to the
        ' logged-in user.
        command.Parameters.AddWithValue("@Branch", xssProtection(Branch))
        command.Parameters.AddWithValue("@CustomerGroup", xssProtection(CustomerGroup))
        command.Parameters.AddWithValue("@CustomerMobileNo", xssProtection(CustomerMobileNo))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Pending_OrderList_FENDABEX")>
    <HttpGet>
    Public Function Get_Pending_OrderList_FENDABEX(ByVal FromDate As String, ByVal ToDate As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' The route keeps the Get_ prefix but the procedure does not: this calls
        ' GARROLIN_SP_Pending_OrderList_FENDABEX. The other three FENDABEX reports below follow
        ' the same pattern.
        command = New SqlCommand("GARROLIN_SP_Pending_OrderList_FENDABEX")
        command.CommandType = CommandType.StoredProcedure
        ' @CardCode comes from the authenticated field, so a caller only sees pending orders for
        ' that code.
        command.Parameters.AddWithValue("@CardCode", xssProtection(CardCode))
        ' FromDate and ToDate are bound as strings, so they reach SQL Server as text. Any
        ' conversion to a date happens on the database side, so the client's date format has to be
        ' one that conversion accepts.
        command.Parameters.AddWithValue("@FromDate", xssProtection(FromDate))
        ' The parameter is named @Todate here and in the sale report, but @ToDate elsewhere. Keep
        ' each spelling as the matching procedure declares it.
        command.Parameters.AddWithValue("@Todate", xssProtection(ToDate))
        ' Three parameters reach the procedure: the authenticated CardCode and the two sanitized
        ' date strings. Nothing else from the request is sent.
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Balance_Report_FENDABEX")>
    <HttpGet>
    Public Function Get_Balance_Report_FENDABEX() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Balance_Report_FENDABEX")
        command.CommandType = CommandType.StoredProcedure
        ' As with the other FENDABEX reports, @CardCode comes from the field passed to
        ' Authenticate, not from the request.
        command.Parameters.AddWithValue("@CardCode", xssProtection(CardCode))
        ' If Authenticate returns True but leaves CardCode empty, @CardCode receives whatever
        ' xssProtection returns for an empty string. The action does not check for that case
        ' itself.
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Sale_Report_FENDABEX")>
    <HttpGet>
    Public Function Get_Sale_Report_FENDABEX(ByVal FromDate As String, ByVal ToDate As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Sale_Report_FENDABEX")
        command.CommandType = CommandType.StoredProcedure
        ' Same scoping as the pending-order list: the authenticated CardCode plus the two date
        ' strings.
        command.Parameters.AddWithValue("@CardCode", xssProtection(CardCode))
        ' The date strings go through xssProtection before binding, so the procedure receives that
        ' function's output rather than the raw query text. The same holds for every sanitized
        ' value in this class.
        command.Parameters.AddWithValue("@FromDate", xssProtection(FromDate))
        command.Parameters.AddWithValue("@Todate", xssProtection(ToDate))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Invoicewise_Report_FENDABEX")>
    <HttpGet>
    Public Function Get_Invoicewise_Report_FENDABEX() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Invoicewise_Report_FENDABEX")
        command.CommandType = CommandType.StoredProcedure
        ' Scoped only by the authenticated CardCode; this report takes no query parameters.
        command.Parameters.AddWithValue("@CardCode", xssProtection(CardCode))
        ' With no query values at all, the only thing that varies this report between callers is
        ' the CardCode and Entity left by Authenticate.
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_ARInvocieDetails")>
    <HttpGet>
    Public Function Get_ARInvocieDetails(ByVal Branch As String, ByVal CustomerId As String, ByVal FromDate As String, ByVal ToDate As String, ByVal InvoiceNo As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' "Invocie" is spelled the same way in the route, the method and the procedure name.
        ' Clients call the route spelling, and the procedure must exist under this exact name.
        command = New SqlCommand("GARROLIN_SP_Get_ARInvocieDetails")
        command.CommandType = CommandType.StoredProcedure
        ' Branch and CustomerId here come from the caller, not from CardCode. The action itself
        ' does not restrict which customer's invoices are requested.
        command.Parameters.AddWithValue("@Branch", xssProtection(Branch))
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        command.Parameters.AddWithValue("@FromDate", xssProtection(FromDate))
        command.Parameters.AddWithValue("@ToDate", xssProtection(ToDate))
        ' The query value InvoiceNo is bound to the procedure parameter @InvNo.
        command.Parameters.AddWithValue("@InvNo", xssProtection(InvoiceNo))
        ' Five parameters are sent. The @ToDate spelling here has a capital D, unlike the FENDABEX
        ' reports.
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_CartAssignmentDetails")>
    <HttpGet>
    Public Function Get_CartAssignmentDetails(ByVal CustomerId As String, ByVal FromSODate As String, ByVal ToSODate As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_CartAssignmentDetails")
        command.CommandType = CommandType.StoredProcedure
        ' CustomerId from the query is bound under its own name here. The address and contact
        ' dropdowns below instead send the same query key as @CardCode.
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        command.Parameters.AddWithValue("@FromSODate", xssProtection(FromSODate))
        command.Parameters.AddWithValue("@ToSODate", xssProtection(ToSODate))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_DocumentSeries")>
    <HttpGet>
    Public Function Get_Dropdown_DocumentSeries() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' No parameters are bound. Any parameter the procedure declares must have a default of its
        ' own for the call to succeed, and the same applies to every parameterless action in this
        ' class.
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_DocumentSeries")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_ContactPerson")>
    <HttpGet>
    Public Function Get_Dropdown_ContactPerson(ByVal CustomerId As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_ContactPerson")
        command.CommandType = CommandType.StoredProcedure
        ' CustomerId from the query is sent as @CardCode. This lookup works on any customer the
        ' caller names, not only the authenticated CardCode.
        command.Parameters.AddWithValue("@CardCode", xssProtection(CustomerId))
        ' Process_API receives a single parameter, @CardCode, holding the caller-chosen customer
        ' code after xssProtection.
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
   
    <Route("Api/Get_Dropdown_SalesExecutive")>
    <HttpGet>
    Public Function Get_Dropdown_SalesExecutive() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_SalesExecutive")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_PaymentTerms")>
    <HttpGet>
    Public Function Get_Dropdown_PaymentTerms() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_PaymentTerms")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_BillToAddress")>
    <HttpGet>
    Public Function Get_Dropdown_BillToAddress(ByVal CustomerId As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_BillToAddress")
        command.CommandType = CommandType.StoredProcedure
        ' Same mapping as the contact-person lookup: the query CustomerId becomes @CardCode.
        command.Parameters.AddWithValue("@CardCode", xssProtection(CustomerId))
        ' Because the bill-to, ship-to and contact lookups all send @CardCode from the query, any
        ' change to that mapping has to be made in each of these actions separately.
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_ShipToAddress")>
    <HttpGet>
    Public Function Get_Dropdown_ShipToAddress(ByVal CustomerId As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_ShipToAddress")
        command.CommandType = CommandType.StoredProcedure
        ' The query CustomerId becomes @CardCode, as in the bill-to lookup.
        command.Parameters.AddWithValue("@CardCode", xssProtection(CustomerId))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_ShipType")>
    <HttpGet>
    Public Function Get_Dropdown_ShipType() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_ShipType")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_CustomerGroupDefault")>
    <HttpGet>
    Public Function Get_Dropdown_CustomerGroupDefault() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_CustomerGroupDefault")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_CustomerGroup")>
    <HttpGet>
    Public Function Get_Dropdown_CustomerGroup() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' Get_Dropdown_CustomerGroupDefault and this action both take no input and differ only in
        ' the procedure they call. This mirrors the ItemGroupDefault and ItemGroup pair above.
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_CustomerGroup")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_Scheme")>
    <HttpGet>
    Public Function Get_Dropdown_Scheme() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_Scheme")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function


    <Route("Api/Get_Dropdown_ItemList")>
    <HttpGet>
    Public Function Get_Dropdown_ItemList() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_ItemList")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_CartItemList")>
    <HttpGet>
    Public Function Get_CartItemList(ByVal RefId As String, ByVal ItemGroup As String, ByVal ItemName As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_CartItemList")
        command.CommandType = CommandType.StoredProcedure
        ' SqlClient binds stored-procedure parameters by name. @UserId sitting between @ItemGroup
        ' and @ItemName in this list has no effect on which value each procedure parameter
        ' receives.
        command.Parameters.AddWithValue("@RefId", xssProtection(RefId))
        command.Parameters.AddWithValue("@ItemGroup", xssProtection(ItemGroup))
        ' @UserId is taken from the field passed to Authenticate, not from the request.
        command.Parameters.AddWithValue("@UserId", xssProtection(UserId))
        command.Parameters.AddWithValue("@ItemName", xssProtection(ItemName))
        dtTable = Process_API(command, Entity)
        ' Four parameters reach the procedure: three sanitized query values and the authenticated
        ' UserId.
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_CustomerLinkDetail")>
    <HttpGet>
    Public Function Get_CustomerLinkDetail(ByVal Branch As String, ByVal CustomerId As String, ByVal DocumentType As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_CustomerLinkDetail")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@Branch", xssProtection(Branch))
        ' The query CustomerId is sent as @CardCode.
        command.Parameters.AddWithValue("@CardCode", xssProtection(CustomerId))
        ' The query value DocumentType is bound to @ObjectCode, the same procedure parameter name
        ' that Get_ListForCreditMemo fills from its own ObjectCode key.
        command.Parameters.AddWithValue("@ObjectCode", DocumentType)
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_ActiveSessions")>
    <HttpGet>
    Public Function Get_ActiveSessions() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' Nothing from the query or from the authenticated fields is bound, so every caller who
        ' passes Authenticate produces the same call.
        command = New SqlCommand("GARROLIN_SP_Get_ActiveSessions")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_AttachmentType")>
    <HttpGet>
    Public Function Get_Dropdown_AttachmentType() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_AttachmentType")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_AttachmentList")>
    <HttpGet>
    Public Function Get_AttachmentList(ByVal DocEntry As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_AttachmentList")
        command.CommandType = CommandType.StoredProcedure
        ' DocEntry arrives as a string and is sent as whatever xssProtection returns. The action
        ' makes no numeric check, so any text the caller supplies is passed on.
        command.Parameters.AddWithValue("@DocEntry", xssProtection(DocEntry))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_TaxDetails")>
    <HttpGet>
    Public Function Get_Dropdown_TaxDetails() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_TaxDetails")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_CalculateTaxAmount")>
    <HttpGet>
    Public Function Get_CalculateTaxAmount(ByVal Quantity As Decimal, ByVal Price As Decimal, ByVal DiscountPercent As Decimal, ByVal TaxCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_CalculateTaxAmount")
        command.CommandType = CommandType.StoredProcedure
        ' AddWithValue infers the SQL type from the runtime type of the value it receives. The
        ' type sent for @Quantity, @Price and @DiscountPercent therefore follows the type that
        ' xssProtection returns for a Decimal argument.
        command.Parameters.AddWithValue("@Quantity", xssProtection(Quantity))
        command.Parameters.AddWithValue("@Price", xssProtection(Price))
        command.Parameters.AddWithValue("@DiscountPercent", xssProtection(DiscountPercent))
        command.Parameters.AddWithValue("@TaxCode", xssProtection(TaxCode))
        ' The action performs no arithmetic on the three numbers. Any tax computation from
        ' quantity, price, discount and tax code is done by the procedure, and the action returns
        ' its table as is.
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_Warehouse")>
    <HttpGet>
    Public Function Get_Dropdown_Warehouse(ByVal Branch As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_Warehouse")
        command.CommandType = CommandType.StoredProcedure
        ' Branch is the warehouse dropdown's only filter. It is bound under its own name, as in
        ' Get_Dropdown_Customer.
        command.Parameters.AddWithValue("@Branch", xssProtection(Branch))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_ListForSalesOrder")>
    <HttpGet>
    Public Function Get_ListForSalesOrder(ByVal RefId As String, ByVal CustomerId As String, ByVal Branch As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_ListForSalesOrder")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@RefId", xssProtection(RefId))
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        command.Parameters.AddWithValue("@Branch", xssProtection(Branch))
        ' @UserId comes from the authenticated field, not from the query.
        command.Parameters.AddWithValue("@UserId", xssProtection(UserId))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_ListForSalesOrder_RALLEVIO")>
    <HttpGet>
    Public Function Get_ListForSalesOrder_RALLEVIO(ByVal RefId As String, ByVal CustomerId As String, ByVal Branch As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' This variant binds the same four parameters as Get_ListForSalesOrder, including the
        ' authenticated UserId at @UserId. Only the procedure name differs.
        command = New SqlCommand("GARROLIN_SP_Get_ListForSalesOrder_RALLEVIO")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@RefId", xssProtection(RefId))
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        command.Parameters.AddWithValue("@Branch", xssProtection(Branch))
        command.Parameters.AddWithValue("@UserId", xssProtection(UserId))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_PriceListType")>
    <HttpGet>
    Public Function Get_PriceListType() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_PriceListType")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_PriceList")>
    <HttpGet>
    Public Function Get_Dropdown_PriceList() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_PriceList")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_PriceList")>
    <HttpGet>
    Public Function Get_PriceList(ByVal PriceList As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_PriceList")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@PriceList", xssProtection(PriceList))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_PriceListForApproval")>
    <HttpGet>
    Public Function Get_PriceListForApproval() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_PriceListForApproval")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_ListForCreditMemo")>
    <HttpGet>
    Public Function Get_ListForCreditMemo(ByVal RefId As String, ByVal CustomerId As String, ByVal ObjectCode As String, ByVal BaseDocEntry As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_ListForCreditMemo")
        command.CommandType = CommandType.StoredProcedure
        ' All four values are bound under their query names. ObjectCode here is sent as text and
        ' is not mapped through GetSAPTableName, unlike the base-document actions further down.
        command.Parameters.AddWithValue("@RefId", xssProtection(RefId))
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        command.Parameters.AddWithValue("@ObjectCode", xssProtection(ObjectCode))
        command.Parameters.AddWithValue("@BaseDocEntry", xssProtection(BaseDocEntry))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    ''' <summary>
    ''' The route name and the method name differ (AdvanceDownPayment vs ARDownPayment). Clients
    ''' call the route, so renaming the method does not affect them, but changing the route does.
    ''' </summary>
    <Route("Api/Get_Dropdown_AdvanceDownPayment")>
    <HttpGet>
    Public Function Get_Dropdown_ARDownPayment(ByVal CustomerId As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' The procedure name uses "DropDown" with a capital D, unlike the other dropdown
        ' procedures. Keep it as the procedure is named.
        command = New SqlCommand("GARROLIN_SP_Get_DropDown_AdvanceDownPayment")
        command.CommandType = CommandType.StoredProcedure
        ' CustomerId keeps its own name here as @CustomerId, whereas the address and contact
        ' dropdowns send the same query key as @CardCode.
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function


    <Route("Api/Get_ListForARInvoice")>
    <HttpGet>
    Public Function Get_ListForARInvoice(ByVal RefId As String, ByVal CustomerId As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_ListForARInvoice")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@RefId", xssProtection(RefId))
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_ListForARDownPaymentInvoice")>
    <HttpGet>
    Public Function Get_ListForARDownPaymentInvoice(ByVal RefId As String, ByVal CustomerId As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' Get_ListForARInvoice and this action bind the same two inputs, @RefId and @CustomerId,
        ' and differ only in the procedure they call.
        command = New SqlCommand("GARROLIN_SP_Get_ListForARDownPaymentInvoice")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@RefId", xssProtection(RefId))
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_TreyColor")>
    <HttpGet>
    Public Function Get_Dropdown_TreyColor() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_TreyColor")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_TreyNo")>
    <HttpGet>
    Public Function Get_Dropdown_TreyNo(ByVal TreyColorCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_TreyNo")
        command.CommandType = CommandType.StoredProcedure
        ' TreyColorCode is this dropdown's only filter and is bound under its own name.
        ' Get_Dropdown_TreyColor, by contrast, takes no input.
        command.Parameters.AddWithValue("@TreyColorCode", xssProtection(TreyColorCode))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_DeliveryTerm")>
    <HttpGet>
    Public Function Get_Dropdown_DeliveryTerm() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_DeliveryTerm")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_Transporter")>
    <HttpGet>
    Public Function Get_Dropdown_Transporter() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_Transporter")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_BPTransporter")>
    <HttpGet>
    Public Function Get_Dropdown_BPTransporter() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' This action has the same shape as Get_Dropdown_Transporter, with no input and no bound
        ' parameters, but it calls a separate procedure.
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_BPTransporter")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_RoleMaster")>
    <HttpGet>
    Public Function Get_RoleMaster() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_RoleMaster")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_ShipToDetails")>
    <HttpGet>
    Public Function Get_ShipToDetails(ByVal CustomerId As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_ShipToDetails")
        command.CommandType = CommandType.StoredProcedure
        ' This detail lookup and Get_Dropdown_ShipToAddress both turn the query CustomerId into
        ' @CardCode, but they call different procedures.
        command.Parameters.AddWithValue("@CardCode", xssProtection(CustomerId))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_RoleWiseMenuAccess")>
    <HttpGet>
    Public Function Get_RoleWiseMenuAccess(ByVal RoleCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_RoleWiseMenuAccess")
        command.CommandType = CommandType.StoredProcedure
        ' RoleCode is bound to @RoleCode. Get_Dropdown_MenuList below binds the same key the same
        ' way, so both calls for one role send an identical parameter set to different procedures.
        command.Parameters.AddWithValue("@RoleCode", xssProtection(RoleCode))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_MenuList")>
    <HttpGet>
    Public Function Get_Dropdown_MenuList(ByVal RoleCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_MenuList")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@RoleCode", xssProtection(RoleCode))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_GSTType")>
    <HttpGet>
    Public Function Get_Dropdown_GSTType() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_GSTType")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_Country")>
    <HttpGet>
    Public Function Get_Dropdown_Country() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_Country")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_State")>
    <HttpGet>
    Public Function Get_Dropdown_State(ByVal Country As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_State")
        command.CommandType = CommandType.StoredProcedure
        ' Country is the state dropdown's only filter. Get_Dropdown_Country takes no input.
        command.Parameters.AddWithValue("@Country", xssProtection(Country))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_UserMaster")>
    <HttpGet>
    Public Function Get_UserMaster() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_UserMaster")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function


    <Route("Api/Get_Dropdown_Role")>
    <HttpGet>
    Public Function Get_Dropdown_Role() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_Role")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_BankAccountList")>
    <HttpGet>
    Public Function Get_Dropdown_BankAccountList(ByVal BankCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_BankAccountList")
        command.CommandType = CommandType.StoredProcedure
        ' BankCode is this dropdown's only parameter. Get_Dropdown_CompanyHouseBankList takes
        ' none, and Get_CompanyHouseBank filters by AccountNumber instead.
        command.Parameters.AddWithValue("@BankCode", xssProtection(BankCode))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function


    <Route("Api/Get_Dropdown_CompanyHouseBankList")>
    <HttpGet>
    Public Function Get_Dropdown_CompanyHouseBankList() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_CompanyHouseBankList")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_CustomerforPayment")>
    <HttpGet>
    Public Function Get_Dropdown_CustomerforPayment() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_CustomerforPayment")
        command.CommandType = CommandType.StoredProcedure
        ' @CardCode comes from the authenticated field, so the payment customer list is scoped to
        ' the logged-in code.
        command.Parameters.AddWithValue("@CardCode", xssProtection(CardCode))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_CompanyHouseBank")>
    <HttpGet>
    Public Function Get_CompanyHouseBank(ByVal AccountNumber As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_CompanyHouseBank")
        command.CommandType = CommandType.StoredProcedure
        ' AccountNumber is bound as text after xssProtection. Any leading zeros or separators the
        ' client sends reach the procedure in whatever form xssProtection returns them.
        command.Parameters.AddWithValue("@AccountNumber", xssProtection(AccountNumber))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_BaseDocummentList")>
    <HttpGet>
    Public Function Get_BaseDocummentList(ByVal RefId As String, ByVal CustomerId As String, ByVal BaseType As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' The route, the method and the procedure all spell "Docummentlist" with a doubled m, so
        ' all three must keep that spelling. @BaseType is sent as text and is not mapped through
        ' GetSAPTableName.
        command = New SqlCommand("GARROLIN_SP_Get_BaseDocummentList")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@RefId", xssProtection(RefId))
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        command.Parameters.AddWithValue("@BaseType", xssProtection(BaseType))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_BatchNumber")>
    <HttpGet>
    Public Function Get_BatchNumber(ByVal ItemCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_BatchNumber")
        command.CommandType = CommandType.StoredProcedure
        ' This single-item batch lookup takes no RefId, unlike Get_BatchList below.
        command.Parameters.AddWithValue("@ItemCode", xssProtection(ItemCode))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_BatchList")>
    <HttpGet>
    Public Function Get_BatchList(ByVal RefId As String, ByVal ItemCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_BatchList")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@RefId", xssProtection(RefId))
        command.Parameters.AddWithValue("@ItemCode", xssProtection(ItemCode))
        dtTable = Process_API(command, Entity)
        ' Unlike Get_BatchNumber, this list takes RefId as well as ItemCode, so both query keys
        ' are needed for the route to be selected.
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_BatchList_For_SO")>
    <HttpGet>
    Public Function Get_BatchList_For_SO(ByVal ItemCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_BatchList_For_SO")
        command.CommandType = CommandType.StoredProcedure
        ' Like Get_BatchNumber, this binds only @ItemCode, but it calls its own procedure.
        command.Parameters.AddWithValue("@ItemCode", xssProtection(ItemCode))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_AR_InvoiceListFor_EInvoice")>
    <HttpGet>
    Public Function Get_AR_InvoiceListFor_EInvoice(ByVal Branch As String, ByVal CustomerId As String, ByVal FromDate As String, ByVal ToDate As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_AR_InvoiceListFor_EInvoice")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@Branch", xssProtection(Branch))
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        ' The end date goes to @ToDate with a capital D here, matching Get_ARInvocieDetails rather
        ' than the @Todate used by the FENDABEX reports.
        command.Parameters.AddWithValue("@FromDate", xssProtection(FromDate))
        command.Parameters.AddWithValue("@ToDate", xssProtection(ToDate))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    ''' <summary>
    ''' Maps an object code to "HeaderTable;DetailTable". Only two codes are known. For example,
    ''' "13" gives "OINV;INV1" and "234000031" gives "ORRR;RRR1". Any other code gives an empty
    ''' string.
    ''' </summary>
    Private Function GetSAPTableName(ByVal ObjectCode As String) As String
        ' TableDetails starts as an empty string. A numeric code that matches neither branch, such
        ' as "17", falls through to the return and yields "" without raising an exception.
        Dim TableDetails As String = ""
        ' ObjectCode is compared with the enum as a number. Its text must therefore parse as a
        ' number: "13" and "013" both match OINV, and a non-numeric value raises
        ' InvalidCastException.
        If ObjectCode = EnumHeaderTables.OINV Then
            ' The header name must come before the semicolon and the detail name after it, because
            ' callers take element 0 as the header table and the last element as the detail table.
            TableDetails = "OINV" & ";" & "INV1"
        ElseIf ObjectCode = EnumHeaderTables.ORRR Then
            ' The ORRR test runs only when the OINV test fails, so each input matches at most one
            ' branch.
            TableDetails = "ORRR" & ";" & "RRR1"
        End If
        ' An unmatched code returns "". Split on "" yields a single empty element, so callers
        ' taking the first or the last element get an empty name.
        Return TableDetails
    End Function
    <Route("Api/Get_BaseDocumentDetails")>
    <HttpGet>
    Public Function Get_BaseDocumentDetails(ByVal CustomerId As String, ByVal ObjectCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' For ObjectCode "234000031", GetSAPTableName gives "ORRR;RRR1", Split yields {"ORRR",
        ' "RRR1"}, index 0 gives "ORRR", and that is what @TableName receives. For "17" it
        ' receives an empty string instead.
        command = New SqlCommand("GARROLIN_SP_Get_BaseDocumentDetails")
        command.CommandType = CommandType.StoredProcedure
        ' Index 0 of "OINV;INV1" is the header table. Trim removes any spaces around the separator
        ' before the name is sent.
        command.Parameters.AddWithValue("@TableName", xssProtection(GetSAPTableName(ObjectCode).Split(";")(0).Trim()))
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_BaseDocumentItemDetails")>
    <HttpGet>
    Public Function Get_BaseDocumentItemDetails(ByVal RefID As String, ByVal DocEntry As String, ByVal ObjectCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_BaseDocumentItemDetails")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@RefID", xssProtection(RefID))
        ' The last element is the detail table; an unmatched code gives an empty name.
        command.Parameters.AddWithValue("@TableName", xssProtection(GetSAPTableName(ObjectCode).Split(";").Last().Trim()))
        ' For ObjectCode "13" the line above sends "INV1". Split gives {"OINV", "INV1"} and Last()
        ' picks the second element, the detail counterpart of the "OINV" header that
        ' Get_BaseDocumentDetails sends.
        command.Parameters.AddWithValue("@DocEntry", xssProtection(DocEntry))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_ListForStockConversion")>
    <HttpGet>
    Public Function Get_ListForStockConversion(ByVal RefID As String, ByVal Type As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_ListForStockConversion")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@RefID", xssProtection(RefID))
        ' @CustomerId here is the authenticated CardCode, not a query value. A caller cannot list
        ' stock conversions for another customer.
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CardCode))
        command.Parameters.AddWithValue("@Type", xssProtection(Type))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_CartItemListForStockConversion")>
    <HttpGet>
    Public Function Get_CartItemListForStockConversion(ByVal RefId As String, ByVal ItemGroup As String, ByVal Type As String, ByVal ItemThickness As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_CartItemListForStockConversion")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@RefId", xssProtection(RefId))
        command.Parameters.AddWithValue("@ItemGroup", xssProtection(ItemGroup))
        command.Parameters.AddWithValue("@Type", xssProtection(Type))
        command.Parameters.AddWithValue("@ItemThickness", xssProtection(ItemThickness))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_ItemwiseStockBasedon_Warehouse")>
    <HttpGet>
    Public Function Get_ItemwiseStockBasedon_Warehouse(ByVal WarehouseCode As String, ByVal ItemCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_ItemwiseStockBasedon_Warehouse")
        command.CommandType = CommandType.StoredProcedure
        ' Both the warehouse and the item come from the query, so a caller chooses any pairing of
        ' the two. Both are bound under their own names.
        command.Parameters.AddWithValue("@WarehouseCode", xssProtection(WarehouseCode))
        command.Parameters.AddWithValue("@ItemCode", xssProtection(ItemCode))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_ItemThickness")>
    <HttpGet>
    Public Function Get_Dropdown_ItemThickness() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_ItemThickness")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_CartAssignmentSODetails")>
    <HttpGet>
    Public Function Get_CartAssignmentSODetails(ByVal RefID As String, ByVal SODocEntry As String, ByVal CustomerId As String, ByVal Area As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_CartAssignmentSODetails")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@RefID", xssProtection(RefID))
        command.Parameters.AddWithValue("@SODocEntry", xssProtection(SODocEntry))
        command.Parameters.AddWithValue("@CustomerId", xssProtection(CustomerId))
        ' Area is bound as text after xssProtection. Get_Dropdown_Area takes no input at all.
        command.Parameters.AddWithValue("@Area", xssProtection(Area))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_Root")>
    <HttpGet>
    Public Function Get_Dropdown_Root() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_Root")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_Area")>
    <HttpGet>
    Public Function Get_Dropdown_Area() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_Area")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_Dropdown_SalesOrder")>
    <HttpGet>
    Public Function Get_Dropdown_SalesOrder() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_SalesOrder")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_SalesOrderListForQC")>
    <HttpGet>
    Public Function Get_SalesOrderListForQC() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' This list takes no input. Its item-level counterpart, Get_SalesOrderItemListForQC, needs
        ' SODocEntry.
        command = New SqlCommand("GARROLIN_SP_Get_SalesOrderListForQC")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_SalesOrderItemListForQC")>
    <HttpGet>
    Public Function Get_SalesOrderItemListForQC(ByVal SODocEntry As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_SalesOrderItemListForQC")
        command.CommandType = CommandType.StoredProcedure
        ' The query value SODocEntry is sent as @SODocKey.
        command.Parameters.AddWithValue("@SODocKey", xssProtection(SODocEntry))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_DeliveryListForAR")>
    <HttpGet>
    Public Function Get_DeliveryListForAR() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' The route says DeliveryListForAR, but the procedure called is
        ' GARROLIN_SP_Get_DeliveryList. Search by the procedure name when tracing this endpoint
        ' into the database.
        command = New SqlCommand("GARROLIN_SP_Get_DeliveryList")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_DeliveryItemListForAR")>
    <HttpGet>
    Public Function Get_DeliveryItemListForAR(ByVal SODocEntry As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_DeliveryItemListForAR")
        command.CommandType = CommandType.StoredProcedure
        ' As in the QC item list, SODocEntry from the query is sent as @SODocKey.
        command.Parameters.AddWithValue("@SODocKey", xssProtection(SODocEntry))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_ARInvoiceForDispatch")>
    <HttpGet>
    Public Function Get_ARInvoiceForDispatch(ByVal Root As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_ARInvoiceForDispatch")
        command.CommandType = CommandType.StoredProcedure
        ' Root is the only input. It is bound under its own name, while Get_Dropdown_Root takes no
        ' input.
        command.Parameters.AddWithValue("@Root", xssProtection(Root))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/Get_ARInvoiceForPOD")>
    <HttpGet>
    Public Function Get_ARInvoiceForPOD() As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' Like the dispatch list above, this reads AR invoices, but it takes no Root filter and
        ' binds no parameters at all.
        command = New SqlCommand("GARROLIN_SP_Get_ARInvoiceForPOD")
        command.CommandType = CommandType.StoredProcedure
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    <Route("Api/Get_Dropdown_VehcileNo")>
    <HttpGet>
    Public Function Get_Dropdown_VehcileNo(ByVal TrasportCode As String) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        command = New SqlCommand("GARROLIN_SP_Get_Dropdown_VehcileNo")
        command.CommandType = CommandType.StoredProcedure
        ' The route spells VehcileNo and the query key spells TrasportCode. Binding matches by
        ' name, so clients must send the key TrasportCode exactly, and the procedure must declare
        ' @TrasportCode.
        command.Parameters.AddWithValue("@TrasportCode", xssProtection(TrasportCode))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function

    <Route("Api/GetSchemeDiscountPercentage_RALLEVIO")>
    <HttpGet>
    Public Function GetSchemeDiscountPercentage_RALLEVIO(ByVal Scheme As String, ByVal Quantity As Decimal, ByVal Price As Decimal) As HttpResponseMessage
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim dtTable As DataTable
        Dim command As SqlCommand
        ' The route and the procedure both drop the underscore after Get (GetSchemeDiscount…),
        ' unlike every other action here. Keep that form when calling or tracing it.
        command = New SqlCommand("GARROLIN_SP_GetSchemeDiscountPercentage_RALLEVIO")
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.AddWithValue("@Scheme", xssProtection(Scheme))
        command.Parameters.AddWithValue("@Quantity", xssProtection(Quantity))
        command.Parameters.AddWithValue("@Price", xssProtection(Price))
        dtTable = Process_API(command, Entity)
        Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
    End Function
    ''' <summary>
    ''' Each member is named after the header table that GetSAPTableName returns for that numeric
    ''' object code. Adding a code means adding a member here and a branch in GetSAPTableName.
    ''' </summary>
    Private Enum EnumHeaderTables
        ''' <summary>
        ''' A string such as "13" equals this member because the comparison is numeric. Only the
        ''' value matters, so renaming the member would not change which codes match.
        ''' </summary>
        OINV = 13
        ''' <summary>
        ''' 234000031 is larger than a 16-bit value but fits easily in Integer, the enum's default
        ''' underlying type, so the numeric comparison in GetSAPTableName holds for it.
        ''' </summary>
        ORRR = 234000031
    End Enum
    ''' <summary>
    ''' EnumDetailTables carries the same numeric codes as EnumHeaderTables, pairing each header
    ''' table with its detail table by value: 13 is OINV in one and INV1 in the other.
    ''' GetSAPTableName builds its strings from text constants rather than from either enum's member
    ''' names.
    ''' </summary>
    Private Enum EnumDetailTables
        INV1 = 13
        RRR1 = 234000031
    End Enum
End Class
End Namespace
