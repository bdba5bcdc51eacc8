Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Data.SqlClient

Namespace Controllers
Partial Public Class GARROLIN_PostController
    Inherits ApiController

#Region "Incoming Payment"
    ''' <summary>
    ''' Creates one incoming payment that pays the full DocTotal of the document at invDocEntry,
    ''' loaded as invType (A/R invoices by default), as cash, using a series from
    ''' GARROLIN_SP_GetSeriesDetails. On success it returns True and leaves the caller's transaction
    ''' and connection open. When the payment Add fails, it rolls back any open transaction and
    ''' disconnects G_DI_Company. The caller's session therefore ends. Any other failure returns
    ''' False with errorMessage set.
    ''' </summary>
    Public Function Post_IncomingPayment(ByVal invDocEntry As String, ByRef G_DI_Company As SAPbobsCOM.Company, ByRef errorMessage As String, Optional ByVal invType As SAPbobsCOM.BoObjectTypes = SAPbobsCOM.BoObjectTypes.oInvoices) As Boolean
        Dim oPayment As SAPbobsCOM.Payments
        Dim ret As Integer
        Dim oInvoice As SAPbobsCOM.Documents
        Try
            oPayment = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oIncomingPayments)
            Dim cmd As New SqlCommand("GARROLIN_SP_GetSeriesDetails")
            cmd.CommandType = CommandType.StoredProcedure
            ' The series lookup uses the controller's CardCode field, not the invoice's customer,
            ' and it runs before the invoice is loaded. An empty result ends the method with
            ' "Series not found".
            cmd.Parameters.AddWithValue("@CardCode", xssProtection(CardCode))
            cmd.Parameters.AddWithValue("@ObjType", CStr(SAPbobsCOM.BoObjectTypes.oIncomingPayments))
            Dim dt As DataTable = DBSQL.getValueFromSP(cmd, Entity)
            If dt.Rows.Count > 0 Then
                oInvoice = G_DI_Company.GetBusinessObject(invType)
                ' CInt throws on a non-numeric invDocEntry. That exception goes to the Catch
                ' below, which disconnects the company.
                If oInvoice.GetByKey(CInt(invDocEntry)) Then
                    oPayment.CardCode = oInvoice.CardCode
                    oPayment.BPLID = oInvoice.BPL_IDAssignedToInvoice
                    ' Convert.ToInt16 limits the series to 32767. A larger value overflows and
                    ' lands in the Catch.
                    oPayment.Series = Convert.ToInt16(dt.Rows(0).Item("Series").ToString())
                    oPayment.Invoices.SetCurrentLine(0)
                    oPayment.Invoices.DocEntry = oInvoice.DocEntry
                    oPayment.Invoices.InvoiceType = invType
                    ' The cash amount always equals the document's DocTotal, so this method never
                    ' makes a partial payment.
                    oPayment.CashSum = oInvoice.DocTotal
                    oPayment.Invoices.Add()
                    ret = oPayment.Add()
                    If ret <> 0 Then
                        ' GetLastError overwrites both ret and errorMessage with the company's
                        ' last error, replacing the description read just before.
                        errorMessage = G_DI_Company.GetLastErrorDescription
                        G_DI_Company.GetLastError(ret, errorMessage)
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oPayment)
                        ' Ending the transaction and disconnecting here affects the caller's
                        ' G_DI_Company. Any later DI call the caller makes on it finds no
                        ' connection.
                        If G_DI_Company.InTransaction Then
                            G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        If (G_DI_Company.Connected = True) Then
                            G_DI_Company.Disconnect()
                        End If
                        errorMessage = "Failed to Add Incoming Payment for " & errorMessage
                        Return False
                    Else
                        Return True
                    End If
                Else
                    errorMessage = "A/R Invoice not found"
                    Return False
                End If
            Else
                errorMessage = "Series not found"
                Return False
            End If
        Catch ex As Exception
            ' The Catch only disconnects, inside its own Try so that a failed disconnect cannot
            ' hide the original message.
            Try
                G_DI_Company.Disconnect()
            Catch ex1 As Exception
            End Try
            errorMessage = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Save Card Assignment"
    ''' <summary>
    ''' Records a cart assignment. It first authenticates, then checks that every line has a tray
    ''' color and a tray number. Next it opens an SAP transaction and calls Post_PickList once per
    ''' sales order. It then adds one GARROLIN_UDO_DD_CARTASGH document with a child row per line,
    ''' and commits. After the commit it runs a stored procedure that updates the sales orders.
    ''' Every outcome is returned as HTTP 200 with an error table: "-0000" means success and "-2222"
    ''' means failure.
    ''' </summary>
    <HttpPost>
    <Route("Api/Post_SaveCardAssignment")>
    Public Function Post_SaveCardAssignment(CartDetails As GARROLIN_MODEL_UDOCART_ASSIGNMENT_HEADER) As HttpResponseMessage
        Dim G_DI_Company As SAPbobsCOM.Company = Nothing
        Dim RetCode As Integer
        Dim ErrMsg As String = ""
        Dim dictLines As Hashtable = New Hashtable()

        Try

            'Authenticate Credentials
            If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                ' A failed authentication also returns HTTP 200. Only the content of dtError tells
                ' the client whether the request failed.
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If


            ' The tray fields are validated before any SAP connection exists, so bad input never
            ' opens a session. Checking stops at the first offending line and reports its sales
            ' order number.
            For Each lines In CartDetails.Items
                If xssProtection(lines.TreyColorCode).Trim() = "" Then
                    dtError = getErrorTable("-2222", "Tray Color Code must be assign In Sales Order No. [" & xssProtection(lines.SalesOrderNo) & "]")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If

                If xssProtection(lines.TreyNo).Trim() = "" Then
                    dtError = getErrorTable("-2222", "Tray No. must be assign In Sales Order No. [" & xssProtection(lines.SalesOrderNo) & "]")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
            Next


            ConnectSAP(G_DI_Company, Entity)

            G_DI_Company.StartTransaction()

            Dim success As Boolean = False

            ' The pick lists are created inside the transaction and the loop stops at the first
            ' failure. An empty Items list never sets success, so it returns an error with an
            ' empty ErrMsg.
            For Each lines In CartDetails.Items

                If Post_PickList(CInt(lines.SalesOrderDocEntry), G_DI_Company, ErrMsg) = False Then
                    success = False
                    Exit For
                Else
                    success = True
                End If
            Next

            If success = False Then
                dtError = getErrorTable("-2222", ErrMsg)

                If G_DI_Company.InTransaction = True Then
                    ' Rolling back here undoes the pick lists already created for earlier lines.
                    G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                End If
                If G_DI_Company.Connected = True Then G_DI_Company.Disconnect()

                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If

            Dim cmd As New SqlCommand("GARROLIN_SP_GetSeriesDetails")
            cmd.CommandType = CommandType.StoredProcedure
            ' The series lookup passes an empty CardCode and the UDO name as ObjType. Its first
            ' row supplies Series.
            cmd.Parameters.AddWithValue("@CardCode", "")
            cmd.Parameters.AddWithValue("@ObjType", "GARROLIN_UDO_DD_CARTASGH")
            Dim dt As DataTable = DBSQL.getValueFromSP(cmd, Entity)
            If dt.Rows.Count > 0 Then

                Dim DocDate As String = dt.Rows(0).Item("DocDate").ToString()
                Dim Series As String = dt.Rows(0).Item("Series").ToString()

                Dim oGenService As SAPbobsCOM.GeneralService
                Dim oGeneralData As SAPbobsCOM.GeneralData
                Dim oChild As SAPbobsCOM.GeneralData
                Dim oGeneralParams As SAPbobsCOM.GeneralDataParams
                Dim GeneralDataParams As SAPbobsCOM.GeneralDataParams
                Dim oCompanyService As SAPbobsCOM.CompanyService

                oCompanyService = G_DI_Company.GetCompanyService()

                oGenService = oCompanyService.GetGeneralService("GARROLIN_UDO_DD_CARTASGH")
                oGeneralData = oGenService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)

                oGeneralData.SetProperty("Series", Series)
                oGeneralData.SetProperty("Remark", "Assigned")

                For Each lines In CartDetails.Items
                    ' Each item becomes one GARROLIN_DR_CARTASGD child row, marked with line
                    ' status "Y".
                    oChild = oGeneralData.Child("GARROLIN_DR_CARTASGD").Add()
                    oChild.SetProperty("U_SODocEntry", xssProtection(lines.SalesOrderDocEntry))
                    oChild.SetProperty("U_SONo", xssProtection(lines.SalesOrderNo))
                    oChild.SetProperty("U_SODate", xssProtection(lines.SalesOrderDate))
                    oChild.SetProperty("U_CRDCODE", xssProtection(lines.CardCode))
                    oChild.SetProperty("U_CRDNAME", xssProtection(lines.CardName))
                    oChild.SetProperty("U_TREYCOL", xssProtection(lines.TreyColorCode))
                    oChild.SetProperty("U_TREYNO", xssProtection(lines.TreyNo))
                    oChild.SetProperty("U_REMARK", xssProtection(lines.Remarks))
                    oChild.SetProperty("U_BPLID", xssProtection(lines.Branch))
                    oChild.SetProperty("U_LINESTTS", "Y")
                    ' Hashtable.Add throws on a duplicate key. Two lines with the same
                    ' SalesOrderDocEntry therefore end in the Catch, and the pick lists are rolled
                    ' back.
                    dictLines.Add(xssProtection(lines.SalesOrderDocEntry), xssProtection(lines.SalesOrderNo))
                Next

                oGeneralParams = oGenService.Add(oGeneralData)

                ' A returned DocEntry of 0 is treated as a failed Add. The transaction is rolled
                ' back, so the pick lists are undone too.
                If Convert.ToInt32(oGeneralParams.GetProperty("DocEntry")) = 0 Then
                    ErrMsg = G_DI_Company.GetLastErrorDescription
                    G_DI_Company.GetLastError(RetCode, ErrMsg)

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oGenService)

                    If G_DI_Company.InTransaction = True Then
                        G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    End If

                    G_DI_Company.Disconnect()

                    dtError = getErrorTable("-2222", ErrMsg)
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                Else

                    GeneralDataParams = oGenService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralDataParams)
                    GeneralDataParams.SetProperty("DocEntry", oGeneralParams.GetProperty("DocEntry"))
                    oGeneralData = oGenService.GetByParams(GeneralDataParams)


                    ' This single commit makes both the pick lists and the cart assignment
                    ' document permanent together.
                    G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                    If G_DI_Company.Connected = True Then
                        G_DI_Company.Disconnect()
                    End If

                    ' success is always True at this point, because every False path has already
                    ' returned. The stored procedure runs after the commit and disconnect, outside
                    ' the SAP transaction. If it throws, the Catch reports an error, but the
                    ' committed SAP data remains.
                    If success = True Then
                        cmd = New SqlCommand("GARROLIN_SP_Post_UpdateSalesOrderDetailsOfCartAssignment")
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@RefId", xssProtection(CartDetails.RefId))
                        cmd.Parameters.AddWithValue("@XML_Object", GetXML(CartDetails.Items))
                        dt = DBSQL.getValueFromSP(cmd, Entity)
                    End If

                    dtError = getErrorTable("-0000", "Your Card Assignment. done successfully submitted.")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If

            Else
                ' A missing series also rolls back the pick lists created earlier in this request.
                If G_DI_Company.InTransaction = True Then
                    G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                End If
                G_DI_Company.Disconnect()
                dtError = getErrorTable("-2222", "Series Not found.")
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If
        Catch ex As Exception
            ' G_DI_Company is checked for Nothing because the exception may come from
            ' authentication or validation, before ConnectSAP runs.
            If G_DI_Company IsNot Nothing AndAlso G_DI_Company.InTransaction = True Then
                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
            Try
                G_DI_Company.Disconnect()
            Catch ex1 As Exception
            End Try
            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try
    End Function
#End Region

#Region "Role Master"
    ''' <summary>
    ''' Adds one GARROLIN_UDO_MD_ROLEMSTR record per item, with Code and Name taken from the item,
    ''' all inside one transaction. Any exception rolls back the whole batch, so either every role
    ''' is added or none is.
    ''' </summary>
    <HttpPost>
    <Route("Api/Post_SaveRoleMaster")>
    Public Function Post_SaveRoleMaster(RoleDetails As GARROLIN_MODEL_ROLEMASTER_HEADER) As HttpResponseMessage
        'Create Object of the Base And Company.
        Dim G_DI_Company As SAPbobsCOM.Company = Nothing
        dtTable.Columns.Add("ReturnCode")
        dtTable.Columns.Add("ReturnMsg")
        Try
            'Authenticate Credentials
            If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If

            ConnectSAP(G_DI_Company, Entity)
            G_DI_Company.StartTransaction()

            'Connect Object
            Dim GenService As SAPbobsCOM.GeneralService
            Dim oGeneralData As SAPbobsCOM.GeneralData

            'Connection with MD Table
            GenService = G_DI_Company.GetCompanyService().GetGeneralService("GARROLIN_UDO_MD_ROLEMSTR")

            For Each Item In RoleDetails.Items
                'Set Header
                oGeneralData = GenService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)
                oGeneralData.SetProperty("Code", xssProtection(Item.RoleCode))
                oGeneralData.SetProperty("Name", xssProtection(Item.RoleName))
                GenService.Add(oGeneralData)
            Next

            G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

            If G_DI_Company.Connected = True Then
                G_DI_Company.Disconnect()
            End If

            ' The success row is added to dtTable, the same controller-level table whose columns
            ' were added at the start of this method.
            NewRow = dtTable.NewRow()
            NewRow("ReturnCode") = "-0000"
            NewRow("ReturnMsg") = "Role Added successfully."
            dtTable.Rows.Add(NewRow)
            Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
        Catch ex As Exception
            If G_DI_Company.InTransaction = True Then
                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
            Try
                G_DI_Company.Disconnect()
            Catch ex1 As Exception
            End Try
            NewRow = dtTable.NewRow()
            NewRow("ReturnCode") = "-2222"
            NewRow("ReturnMsg") = ex.Message
            dtTable.Rows.Add(NewRow)
            Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
        End Try

    End Function
#End Region

#Region "Role Details"
    ''' <summary>
    ''' Loads the existing role named by RoleCode, appends one GARROLIN_MR_ROLEDTLS child row per
    ''' item (menu code, menu name, access type), and saves it with Update. Rows are only appended
    ''' to those the role already has, and nothing here removes existing rows. A role code that does
    ''' not exist makes GetByParams throw, and the Catch rolls back.
    ''' </summary>
    <HttpPost>
    <Route("Api/Post_SaveRoleDetails")>
    Public Function Post_SaveRoleDetails(RoleDetails As GARROLIN_MODEL_ROLEDETAILS_HEADER) As HttpResponseMessage
        'Create Object of the Base And Company.
        Dim G_DI_Company As SAPbobsCOM.Company = Nothing
        dtTable.Columns.Add("ReturnCode")
        dtTable.Columns.Add("ReturnMsg")
        Try
            'Authenticate Credentials
            If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If

            ConnectSAP(G_DI_Company, Entity)
            G_DI_Company.StartTransaction()

            'Connect Object
            Dim GenService As SAPbobsCOM.GeneralService
            Dim oGeneralData As SAPbobsCOM.GeneralData
            Dim GeneralDataParams As SAPbobsCOM.GeneralDataParams
            'Connection with MD Table
            GenService = G_DI_Company.GetCompanyService().GetGeneralService("GARROLIN_UDO_MD_ROLEMSTR")
            oGeneralData = GenService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)
            GeneralDataParams = GenService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralDataParams)

            Dim oChild As SAPbobsCOM.GeneralData

            GeneralDataParams.SetProperty("Code", xssProtection(RoleDetails.RoleCode))
            oGeneralData = GenService.GetByParams(GeneralDataParams)

            For Each Item In RoleDetails.Items
                oChild = oGeneralData.Child("GARROLIN_MR_ROLEDTLS").Add()
                oChild.SetProperty("U_FORMCODE", xssProtection(Item.MenuCode))
                oChild.SetProperty("U_FORMNAME", xssProtection(Item.MenuName))
                oChild.SetProperty("U_AUTHTYPE", xssProtection(Item.Access))
            Next

            ' The Update and the commit together persist all the appended rows at once. An
            ' exception before the commit leaves the role unchanged.
            GenService.Update(oGeneralData)

            G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

            If G_DI_Company.Connected = True Then
                G_DI_Company.Disconnect()
            End If

            NewRow = dtTable.NewRow()
            NewRow("ReturnCode") = "-0000"
            NewRow("ReturnMsg") = "Role list Added successfully."
            dtTable.Rows.Add(NewRow)
            Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
        Catch ex As Exception
            If G_DI_Company.InTransaction = True Then
                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
            Try
                G_DI_Company.Disconnect()
            Catch ex1 As Exception
            End Try
            NewRow = dtTable.NewRow()
            NewRow("ReturnCode") = "-2222"
            NewRow("ReturnMsg") = ex.Message
            dtTable.Rows.Add(NewRow)
            Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
        End Try

    End Function
#End Region

#Region "Delete Role Details"
    <HttpPost>
    <Route("Api/Post_DeleteRoleDetails")>
    Public Function Post_DeleteRoleDetails(RoleDetails As GARROLIN_MODEL_ROLEDELETE_HEADER) As HttpResponseMessage

        Try

            If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If

            Dim MenuCode As String = ""

            ' Joins the menu codes with semicolons. For example, items A, B and C give "A;B;C". An
            ' empty Items list passes "" to the procedure.
            For Each Item In RoleDetails.Items

                MenuCode += IIf(MenuCode <> "", ";", "") + xssProtection(Item.MenuCode)

            Next


            Dim cmd As New SqlCommand("GARROLIN_SP_Post_DeleteRoleDetails")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@RoleCode", xssProtection(RoleDetails.RoleCode))
            cmd.Parameters.AddWithValue("@MenuCode", MenuCode)
            ' Whatever Process_API returns for the stored procedure is sent back as the HTTP 200
            ' body.
            Return Request.CreateResponse(HttpStatusCode.OK, Process_API(cmd, Entity))

        Catch ex As Exception
            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try

    End Function
#End Region

#Region "Update User Master"
    ''' <summary>
    ''' Forwards RefId and the items, converted by GetXML, to GARROLIN_SP_Post_UdpateUserMaster. No
    ''' SAP connection is opened here.
    ''' </summary>
    <HttpPost>
    <Route("Api/Post_UdpateUserMaster")>
    Public Function Post_UdpateUserMaster(UserDetails As GARROLIN_MODEL_USERMASTER_HEADER) As HttpResponseMessage

        Try

            If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If


            Dim cmd As New SqlCommand("GARROLIN_SP_Post_UdpateUserMaster")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@RefId", xssProtection(UserDetails.RefId))
            cmd.Parameters.AddWithValue("@XML_Object", GetXML(UserDetails.Items))
            Return Request.CreateResponse(HttpStatusCode.OK, Process_API(cmd, Entity))

        Catch ex As Exception
            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try

    End Function
#End Region

#Region "Update Default Branch"
    <HttpPost>
    <Route("Api/Post_UpdateDefaultBranch")>
    Public Function Post_UpdateDefaultBranch(BranchDetails As GARROLIN_MODEL_DEFAULT_BRANCH) As HttpResponseMessage

        Try

            If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If

            Dim cmd As New SqlCommand("GARROLIN_SP_Post_UpdateDefaultBranch")
            cmd.CommandType = CommandType.StoredProcedure
            ' The user code comes from the controller's UserId, passed to Authenticate above, and
            ' not from the request body. Only the branch value is taken from the client.
            cmd.Parameters.AddWithValue("@UserCode", xssProtection(UserId))
            cmd.Parameters.AddWithValue("@Branch", xssProtection(BranchDetails.Branch))
            Return Request.CreateResponse(HttpStatusCode.OK, Process_API(cmd, Entity))

        Catch ex As Exception
            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try

    End Function
#End Region

End Class
End Namespace
