Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports SAPbobsCOM
Imports BELROTEC.Mod_Main

Namespace Controllers
Partial Public Class GARROLIN_PostController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Posts an A/R invoice through the DI API in one transaction. Header and lines come from the
    ''' request, batch allocations come from a stored procedure keyed by RefId, and attachments
    ''' become an Attachments2 entry. Open down payments of the customer are drawn against the
    ''' invoice total, and the staged item rows are deleted before commit. Every outcome, success
    ''' included, is answered with HTTP 200 and a table from getErrorTable: "-0000" with the success
    ''' message, "-2222" with the failure text.
    ''' </summary>
    <Route("Api/Post_ARInvoice")>
    <HttpPost>
    Public Function Post_ARInvoice(InvoiceDetails As GARROLIN_MODEL_ARINVOICE_HEADER) As HttpResponseMessage
        ' Declared outside the Try so the Catch can reach it. It stays Nothing if the failure
        ' comes before ConnectSAP assigns it, which is why that Disconnect sits in its own Try.
        Dim G_DI_Company As SAPbobsCOM.Company = Nothing
        ' The Catch below turns any exception into a "-2222" reply, including parse failures on
        ' dates, series and numbers.
        Try


            ' Authenticate is handed the class-level CardCode, UserId, Entity and dtError fields.
            ' Entity then names both the company database for ConnectSAP and the database of every
            ' stored procedure call below.
            If Not (Mod_Main.Authenticate(Request, CardCode, UserId, Entity, dtError)) Then
                ' A failed check replies with dtError as Authenticate left it, before any DI
                ' connection exists.
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If


            ' ConnectSAP creates a new Company and throws with the DI error text if Connect fails,
            ' so that failure ends up in the Catch.
            Connection.ConnectSAP(G_DI_Company, Entity)

            ' The transaction opens before any object is added. The attachment entry, the invoice
            ' and its down payment draws are therefore all undone by the rollbacks below.
            If Not G_DI_Company.InTransaction Then
                G_DI_Company.StartTransaction()
            End If

            ' DocumentSeries must parse as a 16-bit integer. Zero or below goes to "Series not
            ' found", while non-numeric text or a value above 32767 throws and is reported through
            ' the Catch.
            If Convert.ToInt16(xssProtection(InvoiceDetails.DocumentSeries)) > 0 Then
                ' Both dates are read as yyyyMMdd text: characters 1-4 give the year, 5-6 the
                ' month and 7-8 the day. A shorter or differently ordered string makes the Date
                ' constructor throw.
                Dim DocDate As String = xssProtection(InvoiceDetails.DocumentDate)
                Dim DeliveryDate As String = xssProtection(InvoiceDetails.DeliveryDate)
                Dim oInvoice As SAPbobsCOM.Documents =
                            G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInvoices)
                oInvoice.DocObjectCode = SAPbobsCOM.BoObjectTypes.oInvoices
                oInvoice.CardCode = xssProtection(InvoiceDetails.CardCode)
                ' Sales person, contact person, payment term and shipping type are assigned only
                ' when non-empty, otherwise the DI default stays. Branch, ship-to, bill-to,
                ' reference and remarks are always assigned.
                If xssProtection(InvoiceDetails.SalesExecutive) <> "" Then
                    oInvoice.SalesPersonCode = xssProtection(InvoiceDetails.SalesExecutive)
                End If

                oInvoice.BPL_IDAssignedToInvoice = xssProtection(InvoiceDetails.Branch)
                oInvoice.Series = Convert.ToInt16(xssProtection(InvoiceDetails.DocumentSeries))
                oInvoice.DocDate = New Date(Mid(DocDate, 1, 4), Mid(DocDate, 5, 2), Mid(DocDate, 7, 2))
                oInvoice.NumAtCard = xssProtection(InvoiceDetails.ReferenceNo)
                oInvoice.DocDueDate = New Date(Mid(DeliveryDate, 1, 4), Mid(DeliveryDate, 5, 2), Mid(DeliveryDate, 7, 2))
                oInvoice.DocCurrency = xssProtection(InvoiceDetails.Currency)
                If xssProtection(InvoiceDetails.ContactPerson) <> "" Then
                    oInvoice.ContactPersonCode = xssProtection(InvoiceDetails.ContactPerson)
                End If
                If xssProtection(InvoiceDetails.PaymentTerm) <> "" Then
                    oInvoice.GroupNumber = xssProtection(InvoiceDetails.PaymentTerm)
                End If
                oInvoice.ShipToCode = xssProtection(InvoiceDetails.ShipToAddress)
                oInvoice.PayToCode = xssProtection(InvoiceDetails.BillToAddress)
                If xssProtection(InvoiceDetails.ShippingType) <> "" Then
                    oInvoice.TransportationCode = xssProtection(InvoiceDetails.ShippingType)
                End If
                oInvoice.Comments = xssProtection(InvoiceDetails.Remarks)

                ' TotalValue collects line total plus tax of every line and is later the amount
                ' the down payments may cover. cnt indexes the batch rows and is reset for each
                ' item.
                Dim TotalValue As Double = 0
                Dim cnt As Integer = 0
                Dim dtBatches As DataTable
                ' Each item fills the current DI line and then calls Lines.Add to start a fresh
                ' line for the next item. Properties must be set before that Add, not after.
                For Each Item As GARROLIN_MODEL_ARINVOICE_ITEMS In InvoiceDetails.Items


                    ' A new command per item fetches the batches staged for this request under
                    ' RefId, matched to the source document entry, line number and item code. It
                    ' runs through Process_API against the Entity database.
                    Dim sqlCmd As New SqlClient.SqlCommand("GARROLIN_SP_Get_BatchDetailsFromTempTable")
                    sqlCmd.CommandType = CommandType.StoredProcedure
                    sqlCmd.Parameters.AddWithValue("@RefId", xssProtection(InvoiceDetails.RefId))
                    sqlCmd.Parameters.AddWithValue("@DocEntry", xssProtection(Item.DocEntry))
                    sqlCmd.Parameters.AddWithValue("@LineNum", xssProtection(Item.LineNum))
                    sqlCmd.Parameters.AddWithValue("@ItemCode", xssProtection(Item.ItemCode))
                    dtBatches = Process_API(sqlCmd, Entity)
                    oInvoice.Lines.ItemCode = xssProtection(Item.ItemCode)
                    oInvoice.Lines.WarehouseCode = xssProtection(Item.Warehouse)
                    oInvoice.Lines.Quantity = xssProtection(Item.Quantity)
                    oInvoice.Lines.TaxCode = xssProtection(Item.TaxCode)
                    oInvoice.Lines.TaxTotal = xssProtection(Item.TaxAmount)
                    oInvoice.Lines.DiscountPercent = xssProtection(Item.DiscountPercent)
                    oInvoice.Lines.LineTotal = xssProtection(Item.Amount)
                    oInvoice.Lines.UserFields.Fields.Item("U_SCHEME").Value = xssProtection(Item.Scheme)
                    ' The totals are read back from the DI line, so the sum uses the values as the
                    ' line holds them. A line total of 100 with tax 18 adds 118.
                    TotalValue += oInvoice.Lines.LineTotal + oInvoice.Lines.TaxTotal
                    cnt = 0
                    ' Each returned row becomes one batch allocation on the current line: set
                    ' BatchNumber and Quantity, then Add to start the next one. Two rows give two
                    ' allocations, and no rows leave the line without batches.
                    Do While dtBatches.Rows.Count > cnt
                        oInvoice.Lines.BatchNumbers.BatchNumber = dtBatches.Rows(cnt)("BatchNo")
                        oInvoice.Lines.BatchNumbers.Quantity = dtBatches.Rows(cnt)("Quantity")
                        oInvoice.Lines.BatchNumbers.Add()
                        cnt = cnt + 1
                    Loop
                    ' The line is closed only after its batches, so the allocations belong to this
                    ' item and not the next.
                    oInvoice.Lines.Add()
                    sqlCmd.Dispose()


                Next
                'Attachment code
                If InvoiceDetails.Attachments IsNot Nothing Then

                    ' Becomes True on the first attachment only, so an empty Attachments list adds
                    ' no Attachments2 entry at all.
                    Dim isAttachmentPresent As Boolean = False
                    Dim objAttachment As SAPbobsCOM.Attachments2 =
                        G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                    For Each objAttach As GARROLIN_MODEL_ARINVOICE_ATCHMNTN In InvoiceDetails.Attachments
                        isAttachmentPresent = True
                        ' Positions on the last attachment line, which is the blank one left by
                        ' the previous Add, so each attachment fills a new line.
                        objAttachment.Lines.SetCurrentLine(objAttachment.Lines.Count - 1)
                        objAttachment.Lines.SourcePath = xssProtection(objAttach.SourcePath)
                        objAttachment.Lines.FileName = xssProtection(objAttach.FileName)
                        objAttachment.Lines.FileExtension = xssProtection(objAttach.Extension)
                        objAttachment.Lines.UserFields.Fields.Item("U_ATCHTYPE").Value = xssProtection(objAttach.AttachmentType)
                        objAttachment.Lines.FreeText = xssProtection(objAttach.AttachmentRemarks)
                        objAttachment.Lines.Override = SAPbobsCOM.BoYesNoEnum.tYES
                        objAttachment.Lines.Add()
                    Next

                    If isAttachmentPresent Then
                        ' The attachment entry is added before the invoice so that its key can be
                        ' stored in the invoice's AttachmentEntry.
                        Dim attachRetCode As Integer = objAttachment.Add
                        Dim attachEntry As String = ""
                        If attachRetCode = 0 Then
                            ' GetNewObjectKey can hold several tab-separated values; only the text
                            ' before the first tab is kept as the attachment entry.
                            attachEntry = G_DI_Company.GetNewObjectKey().Split(Chr(9))(0)
                        Else
                            ' GetLastError overwrites both the code and the message with the DI
                            ' values. On this path both COM objects are released and the whole
                            ' transaction is rolled back before the reply.
                            Dim attachErrMsg As String = G_DI_Company.GetLastErrorDescription
                            G_DI_Company.GetLastError(attachRetCode, attachErrMsg)
                            Runtime.InteropServices.Marshal.ReleaseComObject(objAttachment)
                            Runtime.InteropServices.Marshal.ReleaseComObject(oInvoice)
                            If G_DI_Company.InTransaction Then
                                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            End If
                            G_DI_Company.Disconnect()
                            dtError = getErrorTable("-2222", attachErrMsg)
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If
                        ' attachEntry stays empty when the key has no text before its first tab,
                        ' and then the invoice gets no attachment link.
                        If attachEntry <> "" Then
                            oInvoice.AttachmentEntry = attachEntry
                        End If
                    End If
                End If

                'Get the down Payment Details and add to main Invoice as per

                Dim sqlCmd1 As New SqlClient.SqlCommand("GARROLIN_SP_GET_DownPaymentDetails")
                ' Asks for the down payments of this branch and customer as rows with DocEntry and
                ' Balance. The row order returned decides which payments are drawn first.
                sqlCmd1.CommandType = CommandType.StoredProcedure
                sqlCmd1.Parameters.AddWithValue("@Branch", xssProtection(InvoiceDetails.Branch))
                sqlCmd1.Parameters.AddWithValue("@CustomerId", xssProtection(InvoiceDetails.CardCode))
                Dim dt As DataTable = DBSQL.getValueFromSP(sqlCmd1, Entity)
                Dim ind As Integer

                ' Down payments are drawn in row order until TotalValue reaches zero. With a total
                ' of 150 and balances 100 and 80, the first row draws 100 leaving 50, the second
                ' draws 50 leaving 0, and a third row would exit the loop.
                If dt.Rows.Count > 0 Then
                    For ind = 0 To dt.Rows.Count - 1

                        If Not (TotalValue > 0) Then
                            Exit For
                        End If
                        With oInvoice.DownPaymentsToDraw
                            ' Relies on the previous Add having created line ind, so each row
                            ' reached fills its own draw line.
                            .SetCurrentLine(ind)
                            .DocEntry = dt.Rows(ind)("DocEntry")
                            ' A balance that covers the remainder draws only the remainder and
                            ' clears it; a smaller balance is drawn in full and subtracted.
                            If CDbl(dt.Rows(ind)("Balance")) >= TotalValue Then
                                .AmountToDraw = TotalValue
                                TotalValue = 0
                            Else
                                TotalValue -= CDbl(dt.Rows(ind)("Balance"))
                                .AmountToDraw = dt.Rows(ind)("Balance")

                            End If
                            .Add()
                        End With
                    Next
                End If
                ' The single Add saves everything set on oInvoice: lines, batch allocations, the
                ' attachment link and the down payment draws.
                Dim RetCode = oInvoice.Add()

                Dim ErrMsg As String = ""

                ' On failure the DI message replaces ErrMsg, the transaction is rolled back, the
                ' invoice object is released and the connection closed.
                If RetCode <> 0 Then
                    ErrMsg = G_DI_Company.GetLastErrorDescription
                    G_DI_Company.GetLastError(RetCode, ErrMsg)

                    If G_DI_Company.InTransaction Then
                        G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    End If
                    Runtime.InteropServices.Marshal.ReleaseComObject(oInvoice)
                    G_DI_Company.Disconnect()
                    dtError = getErrorTable("-2222", ErrMsg)
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                Else

                    ' The new object's type and key are read right after the invoice Add, while
                    ' they still describe the invoice.
                    Runtime.InteropServices.Marshal.ReleaseComObject(oInvoice)
                    Dim DocType As String = G_DI_Company.GetNewObjectType().TrimEnd()
                    Dim DocEntry As String = G_DI_Company.GetNewObjectKey().Trim()

                    Dim deleteError As String = ""
                    ' The staged rows under RefId are deleted before commit. If that fails, the
                    ' invoice is rolled back and the deletion error returned.
                    If Not DeleteItemDetails(InvoiceDetails.RefId, deleteError) Then
                        If G_DI_Company.InTransaction Then
                            G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        If G_DI_Company.Connected Then G_DI_Company.Disconnect()
                        dtError = getErrorTable("-2222", deleteError)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If

                    ' Commit happens only after both the invoice Add and the deletion succeeded.
                    If G_DI_Company.InTransaction Then
                        G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                    End If

                    ' DocEntry is the internal key; this lookup turns it into the document number
                    ' for the reply. No row leaves the number blank in the success message.
                    sqlCmd1 = New SqlClient.SqlCommand("GARROLIN_SP_GetDocumentNumberByDocEntry")
                    sqlCmd1.CommandType = CommandType.StoredProcedure
                    sqlCmd1.Parameters.AddWithValue("@ObjType", xssProtection(DocType))
                    sqlCmd1.Parameters.AddWithValue("@DocEntry", xssProtection(DocEntry))
                    dt = DBSQL.getValueFromSP(sqlCmd1, Entity)
                    Dim docNumber As String = ""
                    If dt.Rows.Count > 0 Then
                        docNumber = dt.Rows(0)("DocNum")
                    End If

                    ' The connection is closed on every return path of this method, success
                    ' included.
                    G_DI_Company.Disconnect()
                    dtError = getErrorTable("-0000", "Your A/R Invoice No. " & docNumber & " successfully submitted.")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)

                End If

            Else
                ' Reached when DocumentSeries is zero or negative; no invoice object has been
                ' created yet.
                G_DI_Company.Disconnect()
                dtError = getErrorTable("-2222", "Series not found.")
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)

            End If
        Catch ex As Exception
            ' The company may be Nothing or already disconnected here, so any error from
            ' Disconnect is swallowed and the original exception message is returned.
            Try
                G_DI_Company.Disconnect()
            Catch ex1 As Exception

            End Try
            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)

        End Try
    End Function


    ''' <summary>
    ''' Posts an A/R invoice and then an incoming payment for it in one DI transaction, then deletes
    ''' the staged rows and replies with the invoice number. Unlike Post_ARInvoice, the series and
    ''' both dates come from a series lookup, lines carry no batches and no down payments are drawn.
    ''' Optional header fields are assigned as received, even when empty.
    ''' </summary>
    <Route("Api/Post_ARInvoiceWithIncomingPayment")>
    <HttpPost>
    Public Function Post_ARInvoiceWithIncomingPayment(InvoiceDetails As GARROLIN_MODEL_ARINVOICE_HEADER) As HttpResponseMessage
        ' Kept outside the Try so the Catch can disconnect it.
        Dim G_DI_Company As SAPbobsCOM.Company = Nothing
        Try

            ' Same check as Post_ARInvoice; Entity then drives ConnectSAP and every stored
            ' procedure call.
            If Not (Mod_Main.Authenticate(Request, CardCode, UserId, Entity, dtError)) Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If

            Connection.ConnectSAP(G_DI_Company, Entity)

            ' The series lookup is keyed by the request's card code and the invoice object type.
            ' Only its first row is used, for both Series and DocDate.
            Dim sqlCmd As New SqlClient.SqlCommand("GARROLIN_SP_GetSeriesDetails")
            sqlCmd.CommandType = CommandType.StoredProcedure
            sqlCmd.Parameters.AddWithValue("@CardCode", xssProtection(InvoiceDetails.CardCode))
            sqlCmd.Parameters.AddWithValue("@ObjType", CStr(SAPbobsCOM.BoObjectTypes.oInvoices))
            Dim dt As DataTable = DBSQL.getValueFromSP(sqlCmd, Entity)
            ' No rows means no usable series, answered with "Series not found." below.
            If dt.Rows.Count > 0 Then
                Dim DocDate As String = dt.Rows(0)("DocDate").ToString
                Dim oInvoice As SAPbobsCOM.Documents =
                        G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInvoices)
                oInvoice.DocObjectCode = SAPbobsCOM.BoObjectTypes.oInvoices
                oInvoice.CardCode = xssProtection(InvoiceDetails.CardCode)
                oInvoice.SalesPersonCode = InvoiceDetails.SalesExecutive
                oInvoice.BPL_IDAssignedToInvoice = InvoiceDetails.Branch
                oInvoice.Series = Convert.ToInt16(dt.Rows(0)("Series").ToString)
                ' The lookup's DocDate serves as both posting and due date, read as yyyyMMdd.
                oInvoice.DocDate = New Date(Mid(DocDate, 1, 4), Mid(DocDate, 5, 2), Mid(DocDate, 7, 2))
                oInvoice.DocDueDate = New Date(Mid(DocDate, 1, 4), Mid(DocDate, 5, 2), Mid(DocDate, 7, 2))
                oInvoice.DocCurrency = InvoiceDetails.Currency
                oInvoice.ContactPersonCode = InvoiceDetails.ContactPerson
                oInvoice.GroupNumber = InvoiceDetails.PaymentTerm
                oInvoice.ShipToCode = InvoiceDetails.ShipToAddress
                oInvoice.PayToCode = InvoiceDetails.BillToAddress
                oInvoice.TransportationCode = InvoiceDetails.ShippingType
                oInvoice.Comments = InvoiceDetails.Remarks

                ' Same line pattern as the other posts: fill the current line, then Add to open
                ' the next.
                For Each Item As GARROLIN_MODEL_ARINVOICE_ITEMS In InvoiceDetails.Items

                    oInvoice.Lines.ItemCode = xssProtection(Item.ItemCode)
                    oInvoice.Lines.WarehouseCode = xssProtection(Item.Warehouse)
                    oInvoice.Lines.Quantity = xssProtection(Item.Quantity)
                    oInvoice.Lines.TaxCode = xssProtection(Item.TaxCode)
                    oInvoice.Lines.TaxTotal = xssProtection(Item.TaxAmount)
                    oInvoice.Lines.DiscountPercent = xssProtection(Item.DiscountPercent)
                    oInvoice.Lines.LineTotal = xssProtection(Item.Amount)
                    oInvoice.Lines.UserFields.Fields.Item("U_Scheme").Value = xssProtection(Item.Scheme)
                    oInvoice.Lines.Add()
                Next

                'Attachment code
                If InvoiceDetails.Attachments IsNot Nothing Then

                    ' Becomes True on the first attachment, so an empty list adds no attachment
                    ' entry.
                    Dim isAttachmentPresent As Boolean = False
                    Dim objAttachment As SAPbobsCOM.Attachments2 =
                        G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                    For Each objAttach As GARROLIN_MODEL_ARINVOICE_ATCHMNTN In InvoiceDetails.Attachments
                        isAttachmentPresent = True
                        ' Fills the blank last line left by the previous Add.
                        objAttachment.Lines.SetCurrentLine(objAttachment.Lines.Count - 1)
                        objAttachment.Lines.SourcePath = objAttach.SourcePath
                        objAttachment.Lines.FileName = objAttach.FileName
                        objAttachment.Lines.FileExtension = objAttach.Extension
                        objAttachment.Lines.UserFields.Fields.Item("U_ATCHTYPE").Value = objAttach.AttachmentType
                        objAttachment.Lines.FreeText = objAttach.AttachmentRemarks
                        objAttachment.Lines.Override = SAPbobsCOM.BoYesNoEnum.tYES
                        objAttachment.Lines.Add()
                    Next

                    If isAttachmentPresent Then
                        Dim attachRetCode As Integer = objAttachment.Add
                        Dim attachEntry As String = ""
                        If attachRetCode = 0 Then
                            ' Only the text before the first tab of the new key is kept as the
                            ' attachment entry.
                            attachEntry = G_DI_Company.GetNewObjectKey().Split(Chr(9))(0)
                        Else
                            ' No transaction is open yet at this point, so the failure path only
                            ' releases the COM objects and disconnects.
                            Dim attachErrMsg As String = G_DI_Company.GetLastErrorDescription
                            G_DI_Company.GetLastError(attachRetCode, attachErrMsg)
                            Runtime.InteropServices.Marshal.ReleaseComObject(objAttachment)
                            Runtime.InteropServices.Marshal.ReleaseComObject(oInvoice)
                            G_DI_Company.Disconnect()
                            dtError = getErrorTable("-2222", attachErrMsg)
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If
                        If attachEntry <> "" Then
                            oInvoice.AttachmentEntry = attachEntry
                        End If
                    End If
                End If

                ' The transaction opens just before the invoice Add. It covers the invoice and the
                ' incoming payment that follows on the same company.
                If Not G_DI_Company.InTransaction Then
                    G_DI_Company.StartTransaction()
                End If

                ' The one Add saves the header, lines and the attachment link.
                Dim RetCode = oInvoice.Add()

                Dim ErrMsg As String = ""

                ' On failure the DI message is returned after rollback, release and disconnect.
                If RetCode <> 0 Then
                    ErrMsg = G_DI_Company.GetLastErrorDescription
                    G_DI_Company.GetLastError(RetCode, ErrMsg)

                    If G_DI_Company.InTransaction Then
                        G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    End If
                    Runtime.InteropServices.Marshal.ReleaseComObject(oInvoice)
                    G_DI_Company.Disconnect()
                    dtError = getErrorTable("-2222", ErrMsg)
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                Else

                    Runtime.InteropServices.Marshal.ReleaseComObject(oInvoice)
                    ' Type and key are read before Post_IncomingPayment makes further DI calls on
                    ' the same company.
                    Dim DocType As String = G_DI_Company.GetNewObjectType().TrimEnd()
                    Dim DocEntry As String = G_DI_Company.GetNewObjectKey().Trim()

                    Dim deleteError As String = ""
                    ' Post_IncomingPayment gets the invoice DocEntry and this company, so its work
                    ' falls inside the open transaction. A False result rolls back the invoice too
                    ' and returns ErrMsg.
                    If Not Post_IncomingPayment(DocEntry, G_DI_Company, ErrMsg) Then
                        If G_DI_Company.InTransaction Then
                            G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        If G_DI_Company.Connected Then G_DI_Company.Disconnect()
                        dtError = getErrorTable("-2222", ErrMsg)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If

                    ' Staged rows are deleted only after the payment succeeded; a deletion failure
                    ' rolls back both documents.
                    If Not DeleteItemDetails(InvoiceDetails.RefId, deleteError) Then
                        If G_DI_Company.InTransaction Then
                            G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        If G_DI_Company.Connected Then G_DI_Company.Disconnect()
                        dtError = getErrorTable("-2222", deleteError)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If

                    ' Commit only after invoice, payment and deletion all succeeded.
                    If G_DI_Company.InTransaction Then
                        G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                    End If

                    ' Reuses sqlCmd to turn the invoice DocEntry into its document number. The
                    ' reply names the invoice, not the payment.
                    sqlCmd = New SqlClient.SqlCommand("GARROLIN_SP_GetDocumentNumberByDocEntry")
                    sqlCmd.CommandType = CommandType.StoredProcedure
                    sqlCmd.Parameters.AddWithValue("@ObjType", xssProtection(DocType))
                    sqlCmd.Parameters.AddWithValue("@DocEntry", xssProtection(DocEntry))
                    dt = DBSQL.getValueFromSP(sqlCmd, Entity)
                    Dim docNumber As String = ""
                    If dt.Rows.Count > 0 Then
                        docNumber = dt.Rows(0)("DocNum")
                    End If

                    G_DI_Company.Disconnect()
                    dtError = getErrorTable("-0000", "Your A/R Invoice No. " & docNumber & " successfully submitted.")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)

                End If

            Else
                ' Reached when the series lookup returns no rows.
                G_DI_Company.Disconnect()
                dtError = getErrorTable("-2222", "Series not found.")
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)

            End If


        Catch ex As Exception
            ' Disconnect may fail on a Nothing or closed company; that error is swallowed and the
            ' original message returned.
            Try
                G_DI_Company.Disconnect()
            Catch ex1 As Exception

            End Try
            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)

        End Try

    End Function

    'Pick List Functions

    Private Function Post_PickList(OrderDocEntry As Integer, ByRef G_DI_Company As SAPbobsCOM.Company, ByRef errorMessage As String) As Boolean

        ' Repeats the request check with the class-level fields. A failure returns False without
        ' setting errorMessage.
        If Not Mod_Main.Authenticate(Request, CardCode, UserId, Entity, dtError) Then
            Return False
        End If

        '* DI Items
        Dim Sales_Order_DI_oDocuments As SAPbobsCOM.Documents = Nothing
        ' The order lines object is the Lines collection of the loaded order; moving through it
        ' with SetCurrentLine changes which line's values are read.
        Dim Sales_Order_DI_Document_Lines As SAPbobsCOM.Document_Lines = Nothing
        Dim Pick_List_DI_oPickLists As SAPbobsCOM.PickLists = Nothing
        Dim Pick_List_DI_Document_Lines As SAPbobsCOM.PickLists_Lines = Nothing

        ' Receives the DI error code from GetLastError; only the message is passed back.
        Dim DI_api_error_code As Long

        Try
            ' Works on the company handed in by the caller and opens no transaction of its own, so
            ' it runs inside whatever transaction the caller has open.
            Sales_Order_DI_oDocuments = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)

            '* Get existing Sales Order
            If Sales_Order_DI_oDocuments.GetByKey(OrderDocEntry) Then

                ' The lines are available only after GetByKey has loaded the order.
                Sales_Order_DI_Document_Lines = Sales_Order_DI_oDocuments.Lines

                ' The pick date is the order's document date. The remarks record the user id and
                ' that date as dd/MM/yyyy.
                Pick_List_DI_oPickLists = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPickLists)
                Pick_List_DI_oPickLists.PickDate = Sales_Order_DI_oDocuments.DocDate
                Pick_List_DI_oPickLists.Remarks = "DI: UserId " & UserId & ", Date " & Sales_Order_DI_oDocuments.DocDate.ToString("dd/MM/yyyy")

                Pick_List_DI_Document_Lines = Pick_List_DI_oPickLists.Lines
                ' A new pick list already holds one empty line, so Add is called only from the
                ' second order line on. Three order lines mean two Add calls and three pick lines.
                For j = 0 To Sales_Order_DI_Document_Lines.Count - 1

                    If j > 0 Then
                        Pick_List_DI_Document_Lines.Add()
                    End If
                    ' The order line is selected after the pick line is created, so both refer to
                    ' index j.
                    Sales_Order_DI_Document_Lines.SetCurrentLine(j)

                    ' Each pick line points back to the order by object type, DocEntry and
                    ' LineNum, and releases the order line's full quantity.
                    Pick_List_DI_Document_Lines.BaseObjectType = CStr(SAPbobsCOM.BoObjectTypes.oOrders)
                    Pick_List_DI_Document_Lines.OrderEntry = OrderDocEntry
                    Pick_List_DI_Document_Lines.OrderRowID = Sales_Order_DI_Document_Lines.LineNum
                    Pick_List_DI_Document_Lines.ReleasedQuantity = Sales_Order_DI_Document_Lines.Quantity

                Next

                ' On failure the DI error text is returned with a prefix and both COM objects are
                ' released. On success True is returned and the objects are left to the caller's
                ' connection.
                If Pick_List_DI_oPickLists.Add() <> 0 Then

                    Dim DI_api_error_message As String = G_DI_Company.GetLastErrorDescription()
                    G_DI_Company.GetLastError(DI_api_error_code, DI_api_error_message)

                    Runtime.InteropServices.Marshal.ReleaseComObject(Sales_Order_DI_oDocuments)
                    Runtime.InteropServices.Marshal.ReleaseComObject(Pick_List_DI_oPickLists)

                    errorMessage = "Failed to Add PickList. DI : " & DI_api_error_message
                    Return False
                Else
                    Return True
                End If

            Else
                ' GetByKey returning False means no order with that DocEntry exists in the
                ' connected company.
                errorMessage = "Sales Order not found."
                Return False
            End If
        Catch ex As Exception
            ' Unlike the other failure paths here, an exception disconnects the caller's company,
            ' so after a False result the caller cannot count on it still being connected.
            Try
                G_DI_Company.Disconnect()
            Catch ex1 As Exception

            End Try
            errorMessage = ex.Message
            Return False

        End Try
    End Function

End Class
End Namespace
