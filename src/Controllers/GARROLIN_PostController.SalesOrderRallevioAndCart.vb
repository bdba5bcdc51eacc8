Imports System.Web.Http
Imports System.Net.Http
Imports System.Net
Imports System.Web
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports SAPbobsCOM
Imports System.Web.Http.Cors


Namespace Controllers
    Partial Public Class GARROLIN_PostController
        Inherits System.Web.Http.ApiController



#Region "Post Sales Order"
        ''' <summary>
        ''' Creates one sales order in the ERP from a cart request, then saves its batch items,
        ''' clears the processed cart rows and replies with the new document number. Every outcome,
        ''' including validation and ERP errors, is sent as HTTP 200 with code "-0000" or "-2222" in
        ''' the table. The ERP connection is opened only after authentication succeeds and is
        ''' disconnected before each reply.
        ''' </summary>
        <Route("Api/Post_SalesOrder_RALLEVIO"), HttpPostAttribute>
        Public Function Post_SalesOrder_RALLEVIO(OrderDetails As GARROLIN_MODEL_SALESORDER_HEADER_RALLEVIO) As HttpResponseMessage
            ' Stays Nothing if the connection is never made, which is why the catch below guards
            ' its Disconnect with its own Try.
            Dim Company As SAPbobsCOM.Company = Nothing
            Try

                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If

                Connection.ConnectSAP(Company, Entity)
                ' The series is only checked to be positive and is not looked up in the numbering
                ' tables. A DocumentSeries of 0 or less skips all work and returns "Series not
                ' found." from the Else branch below.
                If OrderDetails.DocumentSeries > 0 Then
                    ' Both dates must arrive as eight-digit strings. When the DateTime values are
                    ' built further down, characters 1 to 4 become the year, 5 to 6 the month and
                    ' 7 to 8 the day.
                    Dim docDate As String = xssProtection(OrderDetails.DocumentDate)
                    Dim docDueDate As String = xssProtection(OrderDetails.DeliveryDate)

                    ' Only an empty string is rejected here. A string that is too short or not
                    ' numeric passes this check, then fails when the DateTime is built, and that
                    ' exception's message is returned through the catch.
                    If docDate = "" Then
                        Company.Disconnect()
                        dtError = getErrorTable("-2222", "Document Date is blank. ")
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If
                    If docDueDate = "" Then
                        Company.Disconnect()
                        dtError = getErrorTable("-2222", "Delivery Date is blank. ")
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If

                    Dim oOrder As Documents = Company.GetBusinessObject(BoObjectTypes.oOrders)
                    oOrder.DocObjectCode = BoObjectTypes.oOrders

                    oOrder.CardCode = OrderDetails.CardCode
                    ' Optional header fields are assigned only when they hold more than spaces, so
                    ' a blank value leaves the property unassigned. Trim is called directly, so a
                    ' field sent as null throws and ends in the catch with its message.
                    If OrderDetails.SalesExecutive.Trim() <> "" Then
                        oOrder.SalesPersonCode = OrderDetails.SalesExecutive
                    End If

                    oOrder.BPL_IDAssignedToInvoice = OrderDetails.Branch
                    ' Convert.ToInt16 throws an OverflowException for a series above 32767, and
                    ' that also ends in the catch.
                    oOrder.Series = Convert.ToInt16(OrderDetails.DocumentSeries)
                    oOrder.DocDate = New DateTime(Mid(docDate, 1, 4), Mid(docDate, 5, 2), Mid(docDate, 7, 2))
                    oOrder.DocDueDate = New DateTime(Mid(docDueDate, 1, 4), Mid(docDueDate, 5, 2), Mid(docDueDate, 7, 2))
                    oOrder.DocCurrency = OrderDetails.Currency
                    oOrder.NumAtCard = xssProtection(OrderDetails.ReferenceNo)
                    ' Every order created through this method is flagged with U_ORD_CRTD set to Y.
                    oOrder.UserFields.Fields.Item("U_ORD_CRTD").Value = "Y"

                    If OrderDetails.ContactPerson.Trim() <> "" Then
                        oOrder.ContactPersonCode = xssProtection(OrderDetails.ContactPerson)
                    End If

                    If OrderDetails.PaymentTerm.Trim() <> "" Then
                        oOrder.GroupNumber = xssProtection(OrderDetails.PaymentTerm)
                    End If

                    If OrderDetails.ShipToAddress.Trim() <> "" Then
                        oOrder.ShipToCode = xssProtection(OrderDetails.ShipToAddress)
                    End If

                    If OrderDetails.BillToAddress.Trim() <> "" Then
                        oOrder.PayToCode = xssProtection(OrderDetails.BillToAddress)
                    End If

                    If OrderDetails.ShippingType.Trim() <> "" Then
                        oOrder.TransportationCode = xssProtection(OrderDetails.ShippingType)
                    End If

                    oOrder.Comments = xssProtection(OrderDetails.Remarks)

                    ' Stock is checked for every item before any line is written. The procedure
                    ' gets the item, warehouse and quantity, and any returned row means failure:
                    ' that row's RetMessage is sent back and no order is added. An empty result
                    ' means the item passed.
                    For Each item As GARROLIN_MODEL_SALESORDER_ITEMS_RALLEVIO In OrderDetails.Items
                        Dim cmd As SqlCommand = New SqlCommand("GARROLIN_SP_Get_AvailableQty")
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ItemCode", xssProtection(item.ItemCode))
                        cmd.Parameters.AddWithValue("@WhsCode", xssProtection(item.Warehouse))
                        cmd.Parameters.AddWithValue("@Quantity", xssProtection(item.Quantity))
                        Dim dt As DataTable = DBSQL.getValueFromSP(cmd, Entity)

                        If dt.Rows.Count > 0 Then
                            ' The order object is released here because this path returns before
                            ' the order is ever added.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oOrder)
                            Company.Disconnect()
                            dtError = getErrorTable("-2222", dt.Rows(0).Item("RetMessage"))
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If
                    Next

                    ' Each pass fills the current document line, and Lines.Add appends a new empty
                    ' line for the next item, so the lines keep the order of the request.
                    For Each item As GARROLIN_MODEL_SALESORDER_ITEMS_RALLEVIO In OrderDetails.Items
                        oOrder.Lines.ItemCode = xssProtection(item.ItemCode)
                        oOrder.Lines.WarehouseCode = item.Warehouse
                        oOrder.Lines.Quantity = xssProtection(item.Quantity)
                        oOrder.Lines.TaxCode = xssProtection(item.TaxCode)
                        oOrder.Lines.TaxTotal = xssProtection(item.TaxAmount)
                        oOrder.Lines.DiscountPercent = xssProtection(item.DiscountPercent)
                        oOrder.Lines.LineTotal = xssProtection(item.Amount)
                        oOrder.Lines.UserFields.Fields.Item("U_SCHEME").Value = xssProtection(item.Scheme)
                        oOrder.Lines.Add()
                    Next


                    ' A missing attachment list skips this block. An empty list creates the
                    ' attachment object, but attAdd stays False, so nothing is added to the ERP.
                    If Not OrderDetails.Attachments Is Nothing Then
                        Dim attAdd As Boolean = False
                        Dim oAttachments As SAPbobsCOM.Attachments2 = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                        For Each item As GARROLIN_MODEL_SALESORDER_ATCHMNTN_RALLEVIO In OrderDetails.Attachments
                            attAdd = True
                            ' Writing always goes to the last line, which after each Add is the
                            ' new empty one, so every attachment gets its own line.
                            oAttachments.Lines.SetCurrentLine(oAttachments.Lines.Count - 1)
                            oAttachments.Lines.SourcePath = item.SourcePath
                            oAttachments.Lines.FileName = item.FileName
                            oAttachments.Lines.FileExtension = item.Extension
                            oAttachments.Lines.UserFields.Fields.Item("U_ATCHTYPE").Value = item.AttachmentType
                            oAttachments.Lines.FreeText = item.AttachmentRemarks
                            oAttachments.Lines.Override = BoYesNoEnum.tYES
                            oAttachments.Lines.Add()
                        Next
                        If attAdd Then
                            ' The attachment is added before the order and no transaction is
                            ' started, so an attachment saved here remains if the order add below
                            ' fails. If this add fails, the order is never attempted.
                            Dim attachRetCode As Integer = oAttachments.Add()
                            Dim attachEntry As String = ""
                            If attachRetCode <> 0 Then
                                Dim ErrMsg As String = Company.GetLastErrorDescription()
                                ' GetLastError overwrites both attachRetCode and ErrMsg, so the
                                ' description read on the line above is replaced by the last
                                ' error's text.
                                Company.GetLastError(attachRetCode, ErrMsg)
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oAttachments)
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oOrder)
                                Company.Disconnect()
                                dtError = getErrorTable("-2222", ErrMsg)
                                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                            Else
                                ' Only the part of the new key before any tab is kept as the
                                ' attachment entry. A key without a tab is used whole.
                                attachEntry = Company.GetNewObjectKey().Split(ControlChars.Tab)(0)
                            End If
                            ' attachEntry is set only after a successful add, so the order is
                            ' linked to an attachment only when one was created.
                            If attachEntry <> "" Then
                                oOrder.AttachmentEntry = attachEntry
                            End If
                        End If
                    End If

                    ' On failure the error text comes from Company, and the order object is
                    ' released before disconnecting. The batch items and cart rows are untouched
                    ' because those steps run only on success.
                    Dim RetCode As Integer = oOrder.Add()
                    If RetCode <> 0 Then
                        Dim ErrMsg As String = Company.GetLastErrorDescription()
                        Company.GetLastError(RetCode, ErrMsg)

                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oOrder)
                        Company.Disconnect()
                        dtError = getErrorTable("-2222", ErrMsg)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    Else
                        ' The order object is released before the new key is read.
                        ' GetNewObjectType and GetNewObjectKey come from Company and still
                        ' describe the order just added.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oOrder)
                        Dim objtype As String = Company.GetNewObjectType().TrimEnd()

                        Dim DocEntry As String = Company.GetNewObjectKey().Trim()
                        Dim RetMessage As String = ""
                        ' From here on the order already exists in the ERP. The batch items are
                        ' saved against its DocEntry, and the result of Process_API is not
                        ' inspected.
                        Dim cmdBatch As SqlCommand = New SqlCommand("GARROLIN_SP_Post_Sales_Order_SaveCartBatchItem")
                        cmdBatch.CommandType = CommandType.StoredProcedure
                        cmdBatch.Parameters.AddWithValue("@SODocEntry", xssProtection(DocEntry))
                        cmdBatch.Parameters.AddWithValue("@XML_Object", GetXML(OrderDetails.Items))
                        Process_API(cmdBatch, Entity)
                        ' Cart rows for the RefId are removed only after the order is added. If
                        ' this removal throws, the caller gets "-2222" with the exception text
                        ' even though the order was created.
                        If DeleteItemDetails(OrderDetails.RefId, RetMessage) = False Then
                            Company.Disconnect()
                            dtError = getErrorTable("-2222", RetMessage)
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If

                        Dim cmdDocNum As SqlCommand = New SqlCommand("GARROLIN_SP_GetDocumentNumberByDocEntry")
                        cmdDocNum.CommandType = CommandType.StoredProcedure
                        cmdDocNum.Parameters.AddWithValue("@ObjType", xssProtection(objtype))
                        cmdDocNum.Parameters.AddWithValue("@DocEntry", xssProtection(DocEntry))
                        ' When the lookup returns no row, DocNum stays empty and the success
                        ' message shows no number.
                        Dim dt As DataTable = DBSQL.getValueFromSP(cmdDocNum, Entity)

                        Dim DocNum As String = ""
                        If dt.Rows.Count > 0 Then
                            DocNum = dt.Rows(0).Item("DocNum")
                        End If

                        Company.Disconnect()
                        dtError = getErrorTable("-0000", "Your Order No. " & DocNum & " successfully submitted.")
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If
                Else
                    Company.Disconnect()
                    dtError = getErrorTable("-2222", "Series not found.")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
            Catch ex As Exception
                ' Disconnect may itself fail, for instance when Company is still Nothing. That
                ' error is ignored so the original exception's message is returned.
                Try
                    Company.Disconnect()
                Catch exx As Exception
                End Try
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Sends the cart items for RefId to the procedure, serialised by GetXML, and replies with
        ''' whatever table Process_API produces. No ERP connection is opened.
        ''' </summary>
        <Route("Api/Post_SaveCartItem"), HttpPostAttribute>
        Public Function Post_SaveCartItem(ItemDetails As GARROLIN_MODEL_ITEMPROCESS_HEADER) As HttpResponseMessage
            Try
                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                Else
                    Dim cmd As SqlCommand = New SqlCommand("GARROLIN_SP_Post_SaveCartItem")
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@RefId", xssProtection(ItemDetails.RefId))
                    cmd.Parameters.AddWithValue("@XML_Object", GetXML(ItemDetails.Items))
                    Return Request.CreateResponse(HttpStatusCode.OK, Process_API(cmd, Entity))
                End If

            Catch ex As Exception
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

        ''' <summary>
        ''' Same flow as Post_SaveCartItem, using its own header model and the base-document
        ''' procedure.
        ''' </summary>
        <Route("Api/Post_BaseDocumentSaveCartItem"), HttpPostAttribute>
        Public Function Post_BaseDocumentSaveCartItem(ItemDetails As GARROLIN_MODEL_BASE_ITEMPROCESS_HEADER) As HttpResponseMessage
            Try
                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                Else
                    Dim cmd As SqlCommand = New SqlCommand("GARROLIN_SP_Post_BaseDocumentSaveCartItem")
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@RefId", xssProtection(ItemDetails.RefId))
                    cmd.Parameters.AddWithValue("@XML_Object", GetXML(ItemDetails.Items))
                    Return Request.CreateResponse(HttpStatusCode.OK, Process_API(cmd, Entity))
                End If
            Catch ex As Exception
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

        <Route("Api/Post_BaseRemoveCartItem"), HttpPostAttribute>
        Public Function Post_BaseRemoveCartItem(ItemDetails As GARROLIN_MODEL_ITEMPROCESS_HEADER) As HttpResponseMessage
            Try
                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                Else
                    ' Item codes are joined with semicolons into one parameter. For items A1, B2
                    ' and C3 the string becomes "A1;B2;C3", and an empty Items list sends an empty
                    ' string. IIf only chooses the separator, so the first code gets none.
                    Dim ItemCode = ""
                    For Each Item As GARROLIN_MODEL_ITEMPROCESS_ITEMS In ItemDetails.Items
                        ItemCode += IIf(ItemCode <> "", ";", "") + xssProtection(Item.ItemCode)
                    Next
                    Dim cmd As SqlCommand = New SqlCommand("GARROLIN_SP_Post_BaseRemoveCartItem")
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@RefId", xssProtection(ItemDetails.RefId))
                    cmd.Parameters.AddWithValue("@ItemCode", ItemCode)
                    Return Request.CreateResponse(HttpStatusCode.OK, Process_API(cmd, Entity))
                End If

            Catch ex As Exception
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

        <Route("Api/Post_RemoveCartItem"), HttpPostAttribute>
        Public Function Post_RemoveCartItem(ItemDetails As GARROLIN_MODEL_ITEMPROCESS_HEADER) As HttpResponseMessage
            Try
                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                Else
                    Dim ItemCode = ""
                    ' Builds the semicolon list the same way as Post_BaseRemoveCartItem but calls
                    ' the non-base procedure.
                    For Each Item As GARROLIN_MODEL_ITEMPROCESS_ITEMS In ItemDetails.Items
                        ItemCode += IIf(ItemCode <> "", ";", "") + xssProtection(Item.ItemCode)
                    Next
                    Dim cmd As SqlCommand = New SqlCommand("GARROLIN_SP_Post_RemoveCartItem")
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@RefId", xssProtection(ItemDetails.RefId))
                    cmd.Parameters.AddWithValue("@ItemCode", ItemCode)
                    Return Request.CreateResponse(HttpStatusCode.OK, Process_API(cmd, Entity))
                End If

            Catch ex As Exception
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

        <Route("Api/Post_RemoveActiveSession"), HttpPostAttribute>
        Public Function Post_RemoveActiveSession(ActiveSession As GARROLIN_MODEL_ACTIVESESSION.HEADER) As HttpResponseMessage
            Try
                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                Else
                    ' User ids are joined with semicolons like the item codes above, so users 7
                    ' and 9 give "7;9". No RefId is sent, so the procedure works only from this
                    ' list.
                    Dim UserIds = ""
                    For Each Item As GARROLIN_MODEL_ACTIVESESSION.DETAILS In ActiveSession.Detail
                        UserIds += IIf(UserIds <> "", ";", "") + xssProtection(Item.UserId)
                    Next
                    Dim cmd As SqlCommand = New SqlCommand("GARROLIN_SP_Post_RemoveActiveSession")
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@UserId", UserIds)
                    Return Request.CreateResponse(HttpStatusCode.OK, Process_API(cmd, Entity))
                End If

            Catch ex As Exception
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

        ''' <summary>
        ''' Returns False, with the exception message in ErMsg, only when the call throws. ErMsg is
        ''' left untouched on success. The procedure's result table is ignored, and Entity must
        ''' already hold the value it had during the caller's authentication.
        ''' </summary>
        Public Function DeleteItemDetails(RefId As String, ByRef ErMsg As String) As Boolean
            Try
                Dim cmd As SqlCommand = New SqlCommand("GARROLIN_SP_DeleteProcessedItem")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@RefId", xssProtection(RefId))
                Process_API(cmd, Entity)
            Catch ex As Exception
                ErMsg = ex.Message
                Return False
            End Try
            Return True
        End Function

        <Route("Api/Post_SaveBatch_Details"), HttpPostAttribute>
        Public Function Post_SaveBatch_Details(BatchDetails As GARROLIN_MODEL_BATCHPROCESS_HEADER) As HttpResponseMessage
            Try

                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
                Dim cmd As SqlCommand = New SqlCommand("GARROLIN_SP_Post_SaveBatch_Details")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@RefId", xssProtection(BatchDetails.RefId))
                cmd.Parameters.AddWithValue("@XML_Object", GetXML(BatchDetails.Items))
                ' The result is held in the class-level dtTable and returned unchanged. No success
                ' or error table is built here.
                dtTable = Process_API(cmd, Entity)

                Return Request.CreateResponse(HttpStatusCode.OK, dtTable)

            Catch ex As Exception
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

    End Class
End Namespace
