Imports System.Web.Http
Imports System.Net.Http
Imports System.Net
Imports System.Data.SqlClient
Imports BELROTEC.Models
Imports SAP_Sales_Portal_LicenceClassLibrary.License
Imports System.Security.Cryptography
Imports Utility
Imports BELROTEC.Mod_Main
Imports System.Web.Http.Results

Namespace Controllers
Partial Public Class GARROLIN_PostController
    Inherits ApiController
    ''' <summary>
    ''' Class-level connection field; each endpoint below declares its own local G_DI_Company and
    ''' passes that to ConnectSAP and the helpers, so this field is shadowed there.
    ''' </summary>
    Dim G_DI_Company As SAPbobsCOM.Company = Nothing
    ''' <summary>
    ''' Shared recordset field, reassigned by BPUpdate, BPAdd and Post_SalesOrder; in
    ''' Post_SalesOrder it reads the company setting that decides how transport fields are mapped.
    ''' </summary>
    Dim rSet As SAPbobsCOM.Recordset
    Dim dtTable As New DataTable
    ''' <summary>
    ''' Response table returned by every endpoint; Authenticate fills it on failure and
    ''' getErrorTable replaces it with a code ("-0000" success, "-2222" error) and a message.
    ''' </summary>
    Dim dtError As New DataTable
    Dim NewCol As DataColumn
    Dim NewRow As DataRow
    Dim ColCount As Integer
    ''' <summary>
    ''' Runs the stored procedures for stock checking and document-number lookup against the
    ''' database picked by Entity.
    ''' </summary>
    Dim DBSQL As New DBAccess_SQLServer
    Dim sErrMs As String
    Dim UserId As String = ""
    Dim CardCode As String = ""
    Dim UserCode As String = ""
#Region "write customer master data"
    ''' <summary>
    ''' BP Created By WebPortal
    ''' </summary>
    ''' <param name="BPDetails"></param>
    ''' <returns></returns>
    ''' 
    Dim Entity As String = ""

    ''' <summary>
    ''' Updates one address of an existing business partner inside a DI API transaction:
    ''' authenticate, connect, start the transaction, call BPUpdate, then commit or roll back and
    ''' disconnect; every outcome, including failure, is returned as HTTP 200 with the code in the
    ''' table.
    ''' </summary>
    <HttpPost>
    <Route("Api/Post_BP_ShipToAdress")>
    Public Function Post_BP_ShipToAdress(BPDetails As GARROLIN_MODEL_BP_HEADER) As HttpResponseMessage
        Dim G_DI_Company As SAPbobsCOM.Company = Nothing
        Dim sErrMsg As String = ""
        ' On failed authentication the method returns before ConnectSAP, so no connection is
        ' opened.
        If (Mod_Main.Authenticate(Request, CardCode, UserId, Entity, dtError) <> True) Then Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        ' Entity, as it stands after Authenticate, chooses which company the local connection is
        ' opened against.
        ConnectSAP(G_DI_Company, Entity)
        Dim DefaultYN As String = ""
        Dim BPCode As String = ""
        Try
            ' The transaction wraps BPUpdate so that oBP.Update either commits with the success
            ' message or is rolled back on any false result or exception.
            G_DI_Company.StartTransaction()
            BPCode = BPDetails.BPCode
            DefaultYN = BPDetails.Defalult
            ' DefaultYN is passed ByRef, but BPUpdate reads BPDetails.Defalult itself when
            ' deciding the ship-to default.
            Dim blnResult As Boolean = BPUpdate(G_DI_Company, BPDetails, BPCode, DefaultYN, sErrMsg)
            If blnResult = False Then
                ' Roll back only if a transaction is still open, so EndTransaction is not called
                ' without one.
                If G_DI_Company.InTransaction = True Then
                    G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                End If
                If G_DI_Company.Connected = True Then G_DI_Company.Disconnect()
                dtError = Mod_Main.getErrorTable("-2222", sErrMsg)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            Else
                ' Commit happens only after BPUpdate returned True, meaning oBP.Update reported 0.
                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                If G_DI_Company.Connected = True Then G_DI_Company.Disconnect()
                dtError = Mod_Main.getErrorTable("-0000", BPCode & " address updation successful")
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If
        Catch ex As Exception
            ' Reached for exceptions from StartTransaction or anything thrown outside BPUpdate's
            ' own Try; the open transaction is rolled back before disconnecting.
            If G_DI_Company.InTransaction = True Then
                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
            If G_DI_Company.Connected = True Then G_DI_Company.Disconnect()
            dtError = Mod_Main.getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try
    End Function
    ''' <summary>
    ''' Loads the partner by CardCode, writes the first entry of BPDetails.Addresses onto a new or
    ''' existing address row, optionally sets the ship-to default, and saves with Update; returns
    ''' False with erMessage filled on a missing partner, a non-zero Update code or an exception.
    ''' </summary>
    Public Function BPUpdate(ByVal G_DI_Company As SAPbobsCOM.Company, ByVal BPDetails As GARROLIN_MODEL_BP_HEADER, ByVal CardCode As String, ByRef DefaultYN As String, ByRef erMessage As String) As Boolean
        Try
            rSet = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oBP As SAPbobsCOM.BusinessPartners = Nothing
            Dim lret As Integer
            oBP = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
            ' An unknown CardCode stops here with "BP not Found" before any address is touched.
            If oBP.GetByKey(CardCode) = False Then
                erMessage = "BP not Found"
                Return False
            End If
            Dim counter As Integer = 0
            Dim ShipToDefault As String = "N"
            Dim BilToDefault As String = "N"
            For Each item In BPDetails.Addresses
                ' counter is raised only inside this If, so only the first address in the list is
                ' written; with three addresses sent, the second and third are skipped.
                If counter = 0 Then
                    ''Add Address
                    If item.LineId = 0 Then
                        oBP.Addresses.Add()
                    Else
                        oBP.Addresses.SetCurrentLine(item.LineId)
                    End If
                    ' An AddressType other than "S" or "B" leaves the row's address type
                    ' unchanged.
                    If item.AddressType = "S" Then
                        oBP.Addresses.AddressType = SAPbobsCOM.BoAddressType.bo_ShipTo
                    ElseIf item.AddressType = "B" Then
                        oBP.Addresses.AddressType = SAPbobsCOM.BoAddressType.bo_BillTo
                    End If
                    oBP.Addresses.AddressName = item.AddressId
                    oBP.Addresses.AddressName2 = item.AddressLine2
                    oBP.Addresses.AddressName3 = item.AddressLine3
                    oBP.Addresses.Street = item.Street
                    oBP.Addresses.StreetNo = item.StreetNo
                    oBP.Addresses.City = item.City
                    oBP.Addresses.Block = item.Block
                    oBP.Addresses.TaxOffice = item.TaxOffice
                    oBP.Addresses.County = item.District
                    oBP.Addresses.ZipCode = item.ZipCode
                    oBP.Addresses.Country = item.Country
                    oBP.Addresses.State = item.State
                    oBP.Addresses.BuildingFloorRoom = item.Building
                    oBP.Addresses.GlobalLocationNumber = item.GLN
                    ' GSTIN and GstType are written only for a non-empty GSTN, so an empty value
                    ' keeps whatever an existing row already had.
                    If item.GSTN <> "" Then
                        oBP.Addresses.GSTIN = item.GSTN
                        oBP.Addresses.GstType = item.GSTType
                    End If
                    ' Only the matching default variable gets the address name; the other stays
                    ' "N".
                    If item.AddressType = "S" Then
                        ShipToDefault = item.AddressId
                    ElseIf item.AddressType = "B" Then
                        BilToDefault = item.AddressId
                    End If

                    counter = counter + 1
                End If
            Next

            ' BilToDefault is collected but only the ship-to default is applied; if Defalult is
            ' "Y" and the written address was "B", ShipToDefault is still "N" and that value is
            ' assigned.
            If BPDetails.Defalult = "Y" Then
                oBP.ShipToDefault = ShipToDefault
            End If

            ' Update returns 0 on success; any other value is turned into a message below.
            lret = oBP.Update()
            If lret <> 0 Then
                erMessage = G_DI_Company.GetLastErrorDescription
                ' GetLastError overwrites both lret and erMessage, replacing the description read
                ' on the line above.
                G_DI_Company.GetLastError(lret, erMessage)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oBP)
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            erMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a new business partner from every entry in BPDetails.Addresses, applies bill-to and
    ''' ship-to defaults, sets CardCode from NewBPCode, then starts a transaction and calls Add;
    ''' returns False with erMessage on a non-zero result or an exception.
    ''' </summary>
    Public Function BPAdd(ByVal G_DI_Company As SAPbobsCOM.Company, ByVal BPDetails As GARROLIN_MODEL_BP_HEADER, ByVal UserId As String, ByVal CardCode As String, ByRef NewBPCode As String, ByRef erMessage As String) As Boolean
        Try
            rSet = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oBP As SAPbobsCOM.BusinessPartners = Nothing
            eInvoice.qStr = ""
            oBP = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

            Dim counter As Integer = 0
            Dim ShipToDefault As String = "N"
            Dim BilToDefault As String = "N"
            For Each item In BPDetails.Addresses
                ' The first address fills the row a fresh BusinessPartners object already has;
                ' each later one appends a row first, so two addresses end up on rows 0 and 1.
                If counter > 0 Then
                    oBP.Addresses.Add()
                End If
                If item.addressType = "S" Then
                    oBP.Addresses.AddressType = SAPbobsCOM.BoAddressType.bo_ShipTo
                ElseIf item.addressType = "B" Then
                    oBP.Addresses.AddressType = SAPbobsCOM.BoAddressType.bo_BillTo
                End If
                oBP.Addresses.AddressName = item.AddressId
                oBP.Addresses.AddressName2 = item.AddressLine2
                oBP.Addresses.AddressName3 = item.AddressLine3
                oBP.Addresses.City = item.City
                oBP.Addresses.County = item.district
                oBP.Addresses.ZipCode = item.zipCode
                oBP.Addresses.Country = item.Country
                oBP.Addresses.State = item.state
                If item.gstn <> "" Then
                    oBP.Addresses.GSTIN = item.gstn
                    ' GstType is always set to gstRegularTDSISD when a GSTIN is given, whatever
                    ' type the request carries.
                    oBP.Addresses.GstType = SAPbobsCOM.BoGSTRegnTypeEnum.gstRegularTDSISD
                End If

                ' Defaults are captured only when Defalult is "Y"; with several ship-to addresses
                ' the last one in the list wins because each match overwrites the previous.
                If item.AddressType = "S" And BPDetails.Defalult = "Y" Then
                    ShipToDefault = item.AddressId
                ElseIf item.AddressType = "B" And BPDetails.Defalult = "Y" Then
                    BilToDefault = item.AddressId
                End If
                counter = counter + 1
            Next

            ' The test is "not N", so a Defalult of "" still assigns the defaults, which then
            ' remain "N" because they were only captured for "Y".
            If BPDetails.Defalult <> "N" Then
                oBP.BilltoDefault = BilToDefault
            End If

            If BPDetails.Defalult <> "N" Then
                oBP.ShipToDefault = ShipToDefault
            End If

            oBP.CardCode = NewBPCode
            ' The transaction begun here is still open when BPAdd returns, on success or failure;
            ' ending it is left to the caller.
            G_DI_Company.StartTransaction()
            Dim lret As Integer = oBP.Add()

            If lret <> 0 Then
                erMessage = G_DI_Company.GetLastErrorDescription
                G_DI_Company.GetLastError(lret, erMessage)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oBP)
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            erMessage = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Write Quotation/Sales Order data into SBO Quotation"
    ''' <summary>
    ''' Document Created By Webportal
    ''' </summary>
    ''' <param name="OrderDetails"></param>
    ''' <returns></returns>
    <HttpPost>
    <Route("Api/Post_SalesOrder")>
    Public Function Post_SalesOrder(OrderDetails As GARROLIN_MODEL_SALESORDER_HEADER) As HttpResponseMessage
        ' Creates a sales order: authenticate, connect, validate series and dates, fill the
        ' header, check stock for every item, fill the lines, optionally save attachments and link
        ' them, add the order, run DeleteItemDetails on RefId, then look up the document number
        ' for the reply; every path disconnects and answers HTTP 200 with a code.
        Dim G_DI_Company As SAPbobsCOM.Company = Nothing
        Try
            ' Authentication runs inside the Try here, so an exception from it is turned into a
            ' "-2222" reply.
            If (Mod_Main.Authenticate(Request, CardCode, UserId, Entity, dtError) <> True) Then Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            ConnectSAP(G_DI_Company, Entity)
            ' CDbl throws on a non-numeric series, which ends in the Catch; zero or a negative
            ' value goes to "Series not found."
            If CDbl(OrderDetails.DocumentSeries) > 0 Then
                ' Dates are read as eight-character strings: characters 1-4 year, 5-6 month, 7-8
                ' day; a shorter or non-numeric value makes the DateTime constructor below throw.
                Dim DocDate As String = xssProtection(OrderDetails.DocumentDate)
                Dim DeliveryDate As String = xssProtection(OrderDetails.DeliveryDate)
                If DocDate = "" Then
                    G_DI_Company.Disconnect()
                    dtError = Mod_Main.getErrorTable("-2222", "Document Date is blank. ")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                ElseIf DeliveryDate = "" Then
                    G_DI_Company.Disconnect()
                    dtError = Mod_Main.getErrorTable("-2222", "Delivery Date is blank. ")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
                Dim oDoc As SAPbobsCOM.Documents = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
                oDoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oOrders
                oDoc.CardCode = OrderDetails.CardCode

                If OrderDetails.SalesExecutive.Trim <> "" Then
                    oDoc.SalesPersonCode = OrderDetails.SalesExecutive
                End If

                oDoc.BPL_IDAssignedToInvoice = OrderDetails.Branch
                ' Convert.ToInt16 throws for a series above 32767.
                oDoc.Series = Convert.ToInt16(OrderDetails.DocumentSeries)
                oDoc.DocDate = New DateTime(Mid(DocDate, 1, 4), Mid(DocDate, 5, 2), Mid(DocDate, 7, 2))
                oDoc.DocDueDate = New DateTime(Mid(DeliveryDate, 1, 4), Mid(DeliveryDate, 5, 2), Mid(DeliveryDate, 7, 2))
                oDoc.DocCurrency = OrderDetails.Currency
                oDoc.NumAtCard = xssProtection(OrderDetails.ReferenceNo)

                If Not String.IsNullOrEmpty(OrderDetails.Destination) Then
                    oDoc.UserFields.Fields.Item("U_Destination").Value = xssProtection(OrderDetails.Destination)
                End If

                If OrderDetails.ContactPerson.Trim <> "" Then
                    oDoc.ContactPersonCode = xssProtection(OrderDetails.ContactPerson)
                End If

                If OrderDetails.PaymentTerm.Trim <> "" Then
                    oDoc.GroupNumber = xssProtection(OrderDetails.PaymentTerm)
                End If
                If OrderDetails.ShipToAddress.Trim <> "" Then
                    oDoc.ShipToCode = xssProtection(OrderDetails.ShipToAddress)
                End If
                If OrderDetails.BillToAddress.Trim <> "" Then
                    oDoc.PayToCode = xssProtection(OrderDetails.BillToAddress)
                End If

                oDoc.Comments = xssProtection(OrderDetails.Remarks)
                oDoc.UserFields.Fields.Item("U_TmsOfDl").Value = xssProtection(OrderDetails.DeliveryTerms)
                rSet = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' The first row's U_COMP decides the transport mapping: "BRS" stores transporter
                ' and shipping type in U_TRANSNAME and U_TRANSMD, any other value puts shipping
                ' type into TransportationCode and transporter into U_TmsDtl.
                rSet.DoQuery("select ISNULL(U_COMP,'') As Cmp from [@GARROLIN_MD_CMPSET]")
                If rSet.Fields.Item(0).Value.ToString.Trim = "BRS" Then
                    oDoc.UserFields.Fields.Item("U_TRANSNAME").Value = xssProtection(OrderDetails.Transporter)
                    oDoc.UserFields.Fields.Item("U_TRANSMD").Value = xssProtection(OrderDetails.ShippingType)
                Else
                    If OrderDetails.ShippingType.Trim <> "" Then
                        oDoc.TransportationCode = xssProtection(OrderDetails.ShippingType)
                    End If
                    oDoc.UserFields.Fields.Item("U_TmsDtl").Value = xssProtection(OrderDetails.Transporter)
                End If


                ' Every item is checked before any line is filled; the procedure's result is
                ' treated as a rejection whenever it has rows, so the first returned RetMessage
                ' cancels the whole order.
                For Each item In OrderDetails.Items
                    Dim cmd As SqlCommand
                    cmd = New SqlCommand("GARROLIN_SP_Get_AvailableQty")
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@ItemCode", xssProtection(item.ItemCode))
                    cmd.Parameters.AddWithValue("@WhsCode", xssProtection(item.Warehouse))
                    cmd.Parameters.AddWithValue("@Quantity", xssProtection(item.Quantity))
                    Dim oDTQty As DataTable = DBSQL.getValueFromSP(cmd, Entity)
                    If oDTQty.Rows.Count > 0 Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                        G_DI_Company.Disconnect()
                        dtError = Mod_Main.getErrorTable("-2222", oDTQty.Rows(0)("RetMessage"))
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If
                Next
                ' Each item fills the current line and then appends a new one, so an empty line
                ' follows the last item when Add is called.
                For Each item In OrderDetails.Items
                    oDoc.Lines.ItemCode = xssProtection(item.ItemCode)
                    oDoc.Lines.WarehouseCode = item.Warehouse
                    ' xssProtection's string results are converted implicitly to the numeric line
                    ' properties, so non-numeric quantities or amounts throw and reach the Catch.
                    oDoc.Lines.Quantity = xssProtection(item.Quantity)
                    oDoc.Lines.TaxCode = xssProtection(item.TaxCode)
                    oDoc.Lines.TaxTotal = xssProtection(item.TaxAmount)
                    oDoc.Lines.DiscountPercent = xssProtection(item.DiscountPercent)
                    oDoc.Lines.LineTotal = xssProtection(item.Amount)
                    oDoc.Lines.UserFields.Fields.Item("U_SCHEME").Value = xssProtection(item.Scheme)
                    oDoc.Lines.UserFields.Fields.Item("U_PACKSIZE").Value = xssProtection(item.PackSize)
                    oDoc.Lines.Add()
                Next
                ' All attachments go into one Attachments2 record, which is saved before the order
                ' so its key can be placed on AttachmentEntry; an empty list leaves isAttachAval
                ' False and nothing is added.
                If OrderDetails.Attachments IsNot Nothing Then
                    Dim isAttachAval As Boolean = False
                    Dim oatc As SAPbobsCOM.Attachments2 = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                    For Each item In OrderDetails.Attachments
                        isAttachAval = True
                        ' Positions on the last row, which is the empty one left by the previous
                        ' Lines.Add, before filling it.
                        oatc.Lines.SetCurrentLine(oatc.Lines.Count - 1)
                        oatc.Lines.SourcePath = item.SourcePath
                        oatc.Lines.FileName = item.FileName
                        oatc.Lines.FileExtension = item.Extension
                        oatc.Lines.UserFields.Fields.Item("U_ATCHTYPE").Value = item.AttachmentType
                        oatc.Lines.FreeText = item.AttachmentRemarks
                        ' Override lets a file with the same name replace the existing one.
                        oatc.Lines.Override = SAPbobsCOM.BoYesNoEnum.tYES
                        oatc.Lines.Add()
                    Next
                    If isAttachAval = True Then
                        Dim lRetCode As Integer = oatc.Add()
                        Dim AttachID As String = ""
                        If lRetCode = 0 Then ''Sucess 
                            ' GetNewObjectKey can hold several tab-separated parts; only the first
                            ' is used as the attachment entry.
                            AttachID = G_DI_Company.GetNewObjectKey().Split(Chr(9))(0)
                        Else
                            Dim errorMSG As String = G_DI_Company.GetLastErrorDescription
                            G_DI_Company.GetLastError(lRetCode, errorMSG)
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oatc)
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                            G_DI_Company.Disconnect()
                            dtError = Mod_Main.getErrorTable("-2222", errorMSG)
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If
                        If AttachID <> "" Then
                            oDoc.AttachmentEntry = AttachID
                        End If
                    End If
                End If

                ' A non-zero return means the order was not created; the message comes from
                ' GetLastError as in the BP methods.
                Dim RetCode As Integer = oDoc.Add()
                If RetCode <> 0 Then
                    Dim errorMSG As String = G_DI_Company.GetLastErrorDescription
                    G_DI_Company.GetLastError(RetCode, errorMSG)

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                    G_DI_Company.Disconnect()
                    dtError = Mod_Main.getErrorTable("-2222", errorMSG)
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                ' The new object type and key must be read right after oDoc.Add, since they report
                ' the most recently added object.
                Dim LatestObjTyp As String = G_DI_Company.GetNewObjectType.TrimEnd
                Dim LatestDocEntry As String = G_DI_Company.GetNewObjectKey.Trim
                Dim deleteError As String = ""
                ' The order already exists in the company when this runs, so a False here replies
                ' "-2222" even though the order was saved.
                If DeleteItemDetails(OrderDetails.RefId, deleteError) = False Then
                    G_DI_Company.Disconnect()
                    dtError = Mod_Main.getErrorTable("-2222", deleteError)
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
                ' Maps the internal DocEntry to the DocNum shown to users; with no row returned
                ' DocNO stays empty and the message reads "Your Order No.  successfully
                ' submitted."
                Dim cmdDocNum As SqlCommand
                cmdDocNum = New SqlCommand("GARROLIN_SP_GetDocumentNumberByDocEntry")
                cmdDocNum.CommandType = CommandType.StoredProcedure
                cmdDocNum.Parameters.AddWithValue("@ObjType", xssProtection(LatestObjTyp))
                cmdDocNum.Parameters.AddWithValue("@DocEntry", xssProtection(LatestDocEntry))
                Dim dtDocNum As DataTable = DBSQL.getValueFromSP(cmdDocNum, Entity)
                Dim DocNO As String = ""
                If dtDocNum.Rows.Count > 0 Then
                    DocNO = dtDocNum.Rows(0)("DocNum")
                End If

                G_DI_Company.Disconnect()
                dtError = Mod_Main.getErrorTable("-0000", "Your Order No. " & DocNO & " successfully submitted.")
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            Else
                G_DI_Company.Disconnect()
                dtError = Mod_Main.getErrorTable("-2222", "Series not found.")
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If
        Catch ex As Exception
            ' Disconnect is wrapped separately because the exception may come before ConnectSAP
            ' succeeded; its own failure is ignored so the original message is returned.
            Try
                G_DI_Company.Disconnect()
            Catch ex1 As Exception

            End Try
            ' The original exception's message is what the caller receives, with code "-2222".
            dtError = Mod_Main.getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try
    End Function
#End Region

End Class
End Namespace
