Imports BELROTEC.Connection
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports SAPbobsCOM

Namespace Controllers
    Partial Public Class GARROLIN_PostController
        Inherits System.Web.Http.ApiController


#Region "Batch Removal API"

        ''' <summary>
        ''' Sends the RefId and the request's item codes, joined by semicolons, to a removal stored
        ''' procedure. Its result table is returned directly with HTTP 200, and exceptions come back
        ''' as a "-2222" table. No DI connection is made.
        ''' </summary>
        <Route("Api/Post_RemoveBatchItem")>
        <HttpPost>
        Function Post_RemoveBatchItem(BatchDetails As GARROLIN_MODEL_BATCHPROCESS_HEADER) As HttpResponseMessage
            Try
                ' Entity, passed here with the other class-level fields, chooses the database
                ' Process_API calls.
                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If

                Dim ItemCode As String = ""
                For Each obj As GARROLIN_MODEL_BATCHPROCESS_ITEMS In BatchDetails.Items
                    ' The separator goes only before the second and later codes: items A, B, C
                    ' give "A;B;C", and an empty list gives an empty string.
                    ItemCode += IIf(ItemCode <> "", ";", "") + xssProtection(obj.ItemCode)
                Next

                Dim cmd As New SqlCommand("GARROLIN_SP_Post_RemoveBatchItem")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@RefId", xssProtection(BatchDetails.RefId))
                cmd.Parameters.AddWithValue("@ItemCode", ItemCode)
                ' Whatever table Process_API returns becomes the reply, so the procedure's own
                ' result decides what the caller sees.
                Return Request.CreateResponse(HttpStatusCode.OK, Process_API(cmd, Entity))
            Catch ex As Exception
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

        ''' <summary>
        ''' Runs the processed-batch delete for RefId against the class-level Entity database. It
        ''' returns True unless the call throws; then ErMsg gets the exception message and False is
        ''' returned. ErMsg is left untouched on success.
        ''' </summary>
        Function DeleteBatchDetails(ByVal RefId As String, ByRef ErMsg As String) As Boolean
            Try
                Dim cmd As New SqlCommand("GARROLIN_SP_DeleteProcessedBatch")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@RefId", RefId)
                ' The result table is discarded; only an exception counts as failure.
                DBSQL.getValueFromSP(cmd, Entity)

            Catch ex As Exception
                ErMsg = ex.Message
                Return False
            End Try
            Return True
        End Function

#End Region

#Region "Posting AR Down Payment Invoice"

        ''' <summary>
        ''' Posts an A/R down payment invoice and an incoming payment against it in one DI
        ''' transaction, deletes the staged rows and replies with the document number. Every outcome
        ''' is HTTP 200 with a getErrorTable result, "-0000" on success and "-2222" on failure.
        ''' </summary>
        <Route("Api/Post_ARDownPaymentInvoice")>
        <HttpPost>
        Public Function Post_ARDownPaymentInvoice(ARDownPaymentInv As GARROLIN_MODEL_ARDOWNPAYMENTINVOICE_HEADER) As HttpResponseMessage
            Dim lRetCode As Integer
            ' Kept outside the Try so the Catch can try to disconnect it.
            Dim company As SAPbobsCOM.Company = Nothing
            Try

                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If

                ' ConnectSAP throws with the DI message if the connection fails, which the Catch
                ' reports.
                ConnectSAP(company, Entity)

                ' The series lookup uses the class-level CardCode, not a card from the request.
                ' Only its DocDate is used; the series number comes from the request's
                ' DocumentSeries.
                Dim cmd As New SqlCommand("GARROLIN_SP_GetSeriesDetails")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CardCode", xssProtection(CardCode))
                cmd.Parameters.AddWithValue("@ObjType", CStr(SAPbobsCOM.BoObjectTypes.oDownPayments))
                Dim dtSeries As DataTable = DBSQL.getValueFromSP(cmd, Entity)

                If dtSeries.Rows.Count > 0 Then
                    Dim DocDate As String = dtSeries.Rows(0)("DocDate").ToString
                    Dim oDocument As SAPbobsCOM.Documents
                    oDocument = company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDownPayments)

                    oDocument.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDownPayments

                    ' The customer is likewise the class-level CardCode rather than any card in
                    ' the request body.
                    oDocument.CardCode = CardCode
                    oDocument.SalesPersonCode = ARDownPaymentInv.SalesExecutive
                    oDocument.BPL_IDAssignedToInvoice = ARDownPaymentInv.Branch
                    ' DocumentSeries must fit a 16-bit integer, or the conversion throws into the
                    ' Catch.
                    oDocument.Series = Convert.ToInt16(ARDownPaymentInv.DocumentSeries)
                    ' Posting and due date both come from the lookup's DocDate, read as yyyyMMdd.
                    oDocument.DocDate = New DateTime(Mid(DocDate, 1, 4), Mid(DocDate, 5, 2), Mid(DocDate, 7, 2))
                    oDocument.DocDueDate = New DateTime(Mid(DocDate, 1, 4), Mid(DocDate, 5, 2), Mid(DocDate, 7, 2))
                    oDocument.DocCurrency = ARDownPaymentInv.Currency
                    oDocument.ContactPersonCode = ARDownPaymentInv.ContactPerson
                    oDocument.GroupNumber = ARDownPaymentInv.PaymentTerm
                    oDocument.ShipToCode = ARDownPaymentInv.ShipToAddress
                    oDocument.PayToCode = ARDownPaymentInv.BillToAddress
                    oDocument.TransportationCode = ARDownPaymentInv.ShippingType
                    oDocument.Comments = ARDownPaymentInv.Remarks

                    ' Each item fills the current line and Add opens the next; discount comes from
                    ' DiscountPer here.
                    For Each obj As GARROLIN_MODEL_ARDOWNPAYMENTINVOICE_ITEMS In ARDownPaymentInv.Items
                        oDocument.Lines.ItemCode = xssProtection(obj.ItemCode)
                        oDocument.Lines.WarehouseCode = xssProtection(obj.Warehouse)
                        oDocument.Lines.Quantity = xssProtection(obj.Quantity)
                        oDocument.Lines.TaxCode = xssProtection(obj.TaxCode)
                        oDocument.Lines.TaxTotal = xssProtection(obj.TaxAmount)
                        oDocument.Lines.DiscountPercent = xssProtection(obj.DiscountPer)
                        oDocument.Lines.LineTotal = xssProtection(obj.Amount)
                        oDocument.Lines.UserFields.Fields.Item("U_Scheme").Value = xssProtection(obj.Scheme)
                        oDocument.Lines.Add()
                    Next

                    If (ARDownPaymentInv.Attachments IsNot Nothing) Then
                        ' Becomes True on the first attachment, so an empty list adds no
                        ' attachment entry.
                        Dim AttachmentAdded As Boolean = False
                        Dim attachRetCode As Integer
                        Dim attachment As SAPbobsCOM.Attachments2 = company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                        For Each obj As GARROLIN_MODEL_ARDOWNPAYMENTINVOICE_ATCHMNTN In ARDownPaymentInv.Attachments
                            AttachmentAdded = True
                            ' Fills the blank last line left by the previous Add.
                            attachment.Lines.SetCurrentLine(attachment.Lines.Count - 1)
                            attachment.Lines.SourcePath = obj.SourcePath
                            attachment.Lines.FileName = obj.FileName
                            attachment.Lines.FileExtension = obj.Extension
                            attachment.Lines.UserFields.Fields.Item("U_ATCHTYPE").Value = obj.AttachmentType
                            attachment.Lines.FreeText = obj.AttachmentRemarks
                            attachment.Lines.Override = SAPbobsCOM.BoYesNoEnum.tYES
                            attachment.Lines.Add()
                        Next
                        If (AttachmentAdded = True) Then
                            attachRetCode = attachment.Add
                            Dim AttachmentAbsEntry As String = ""
                            If attachRetCode = 0 Then
                                ' Only the text before the first tab of the new key becomes the
                                ' attachment entry.
                                AttachmentAbsEntry = company.GetNewObjectKey.Split(Chr(9))(0)
                            Else
                                ' No transaction is open yet, so this path releases the COM
                                ' objects and disconnects without a rollback.
                                Dim stEr As String = company.GetLastErrorDescription()
                                company.GetLastError(attachRetCode, stEr)
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(attachment)
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocument)
                                company.Disconnect()
                                dtError = getErrorTable("-2222", stEr)
                                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                            End If
                            If AttachmentAbsEntry <> "" Then
                                oDocument.AttachmentEntry = AttachmentAbsEntry
                            End If
                        End If
                    End If

                    ' The transaction opens just before the down payment Add and covers it and the
                    ' incoming payment.
                    If company.InTransaction = False Then
                        company.StartTransaction()
                    End If
                    lRetCode = oDocument.Add

                    Dim errMsg As String = ""
                    ' On failure the DI message is returned after rollback, release and
                    ' disconnect.
                    If (lRetCode <> 0) Then

                        errMsg = company.GetLastErrorDescription()
                        company.GetLastError(lRetCode, errMsg)
                        If company.InTransaction = True Then
                            company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If

                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocument)
                        company.Disconnect()


                        dtError = getErrorTable("-2222", errMsg)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    Else
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocument)
                        ' Type and key are read before Post_IncomingPayment makes further DI calls
                        ' on the same company.
                        Dim DocumentType As String = company.GetNewObjectType.TrimEnd
                        Dim DocEntry As String = company.GetNewObjectKey.Trim
                        Dim deleteError As String = ""

                        ' Unlike the invoice post, Post_IncomingPayment is given the down payment
                        ' object type along with its DocEntry. A False result rolls back the down
                        ' payment too.
                        If Post_IncomingPayment(DocEntry, company, errMsg, SAPbobsCOM.BoObjectTypes.oDownPayments) = False Then
                            If company.InTransaction = True Then
                                company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            End If
                            If company.Connected = True Then company.Disconnect()
                            dtError = getErrorTable("-2222", errMsg)
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If
                        ' Staged rows under RefId are deleted only after the payment succeeded; a
                        ' failure rolls back both documents.
                        If DeleteItemDetails(ARDownPaymentInv.RefId, deleteError) = False Then
                            If company.InTransaction = True Then
                                company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            End If
                            If company.Connected = True Then company.Disconnect()
                            dtError = getErrorTable("-2222", deleteError)
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If
                        ' Commit only after down payment, payment and deletion all succeeded.
                        If company.InTransaction = True Then
                            company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                        End If

                        ' Turns the new DocEntry into its document number; no row leaves it blank
                        ' in the reply.
                        cmd = New SqlCommand("GARROLIN_SP_GetDocumentNumberByDocEntry")
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ObjType", xssProtection(DocumentType))
                        cmd.Parameters.AddWithValue("@DocEntry", xssProtection(DocEntry))
                        Dim dt As DataTable = DBSQL.getValueFromSP(cmd, Entity)
                        Dim DocNum As String = ""
                        If dt.Rows.Count > 0 Then
                            DocNum = dt.Rows(0)("DocNum")
                        End If

                        company.Disconnect()

                        dtError = getErrorTable("-0000", "Your Request No. " & DocNum & " successfully submitted")
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If

                Else
                    ' Reached when the series lookup returns no rows.
                    company.Disconnect()
                    dtError = getErrorTable("-2222", "Series not found")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If

            Catch ex As Exception
                ' Disconnect errors are swallowed so the original exception message is what gets
                ' returned.
                Try
                    company.Disconnect()
                Catch ex1 As Exception

                End Try
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try

        End Function

#End Region

#Region "Purchase Bill Posting"

        ''' <summary>
        ''' Builds an A/P invoice from an existing document fetched by DocKey, taking header, lines
        ''' and batches from three result tables. The series and due date come from a series lookup
        ''' for the class-level CardCode, and the posting date from the source invoice date. There
        ''' are no attachments, payment or row deletion, and the reply carries the new document
        ''' number.
        ''' </summary>
        <Route("Api/Post_PurchaseBill")>
        <HttpPost>
        Public Function Post_PurchaseBill(InvoiceDetails As GARROLIN_MODEL_APINVOICE_HEADER) As HttpResponseMessage
            Dim lRetCode As Integer
            ' Kept outside the Try so the Catch can try to disconnect it.
            Dim company As SAPbobsCOM.Company = Nothing
            Try

                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If

                ConnectSAP(company, Entity)
                ' The transaction opens before any lookup and covers only the A/P invoice Add.
                If company.InTransaction = False Then
                    company.StartTransaction()
                End If

                ' Series lookup for the purchase invoice object type, keyed by the class-level
                ' CardCode.
                Dim cmd As New SqlCommand("GARROLIN_SP_GetSeriesDetails")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@CardCode", xssProtection(CardCode))
                cmd.Parameters.AddWithValue("@ObjType", CStr(SAPbobsCOM.BoObjectTypes.oPurchaseInvoices))
                Dim dtSeries As DataTable = DBSQL.getValueFromSP(cmd, Entity)

                cmd = New SqlCommand("GARROLIN_SP_Get_ARInvocieDetailsByDocKey")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@DocKey", xssProtection(InvoiceDetails.DocKey))
                ' Tables 0, 1 and 2 are header, lines and batches. The header's first row is used
                ' throughout, so an empty header table throws into the Catch.
                Dim ds As DataSet = DBSQL.getValueFromSP_DataSet(cmd, Entity)
                Dim dtHeader As DataTable = ds.Tables(0)
                Dim dtLines As DataTable = ds.Tables(1)
                Dim dtBatches As DataTable = ds.Tables(2)

                If dtSeries.Rows.Count > 0 Then
                    ' The posting date is the source InvDate and the due date is the lookup's
                    ' DocDate, both read as yyyyMMdd.
                    Dim ARDocDate As String = xssProtection(dtHeader.Rows(0)("InvDate"))
                    Dim DocDate As String = xssProtection(dtSeries.Rows(0)("DocDate"))

                    Dim oDocument As SAPbobsCOM.Documents
                    oDocument = company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseInvoices)
                    oDocument.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseInvoices

                    ' Here the series number comes from the lookup row, not from the request.
                    oDocument.Series = Convert.ToInt16(xssProtection(dtSeries.Rows(0)("Series")))
                    oDocument.CardCode = xssProtection(dtHeader.Rows(0)("CardCode"))
                    ' SlpCode, InvNo, PayTerm and ShippingType are assigned only when non-empty,
                    ' otherwise the DI default stays.
                    If xssProtection(dtHeader.Rows(0)("SlpCode")) <> "" Then
                        oDocument.SalesPersonCode = xssProtection(dtHeader.Rows(0)("SlpCode"))
                    End If
                    ' BPLId must parse as a 16-bit integer or the conversion throws into the
                    ' Catch.
                    oDocument.BPL_IDAssignedToInvoice = Convert.ToInt16(xssProtection(dtHeader.Rows(0)("BPLId")))
                    oDocument.DocDate = New DateTime(Mid(ARDocDate, 1, 4), Mid(ARDocDate, 5, 2), Mid(ARDocDate, 7, 2))
                    oDocument.DocDueDate = New DateTime(Mid(DocDate, 1, 4), Mid(DocDate, 5, 2), Mid(DocDate, 7, 2))
                    If xssProtection(dtHeader.Rows(0)("InvNo")) <> "" Then
                        oDocument.NumAtCard = xssProtection(dtHeader.Rows(0)("InvNo"))
                    End If
                    oDocument.DocCurrency = xssProtection(dtHeader.Rows(0)("Currency"))
                    If xssProtection(dtHeader.Rows(0)("PayTerm")) <> "" Then
                        oDocument.GroupNumber = xssProtection(dtHeader.Rows(0)("PayTerm"))
                    End If
                    If xssProtection(dtHeader.Rows(0)("ShippingType")) <> "" Then
                        oDocument.TransportationCode = xssProtection(dtHeader.Rows(0)("ShippingType"))
                    End If
                    ' The remarks record the source invoice number and its display date.
                    oDocument.Comments = "DI:Based On InvNo. " & xssProtection(dtHeader.Rows(0)("InvNo")) & " Dt. " & xssProtection(dtHeader.Rows(0)("InvDateDsp"))
                    Dim lineNo As Integer = 0
                    Dim dr() As DataRow
                    ' Lines carry price and discount, not a line total or tax amount. Each line is
                    ' filled, given its batches, then closed with Add.
                    For i As Integer = 0 To dtLines.Rows.Count - 1
                        oDocument.Lines.ItemCode = xssProtection(dtLines.Rows(i)("ItemCode"))
                        oDocument.Lines.WarehouseCode = xssProtection(dtLines.Rows(i)("Whse"))
                        oDocument.Lines.Quantity = xssProtection(dtLines.Rows(i)("Quantity"))
                        oDocument.Lines.Price = xssProtection(dtLines.Rows(i)("Price"))
                        oDocument.Lines.DiscountPercent = xssProtection(dtLines.Rows(i)("DiscPrcnt"))
                        oDocument.Lines.UserFields.Fields.Item("U_SCHEME").Value = xssProtection(dtLines.Rows(i)("Scheme"))

                        lineNo = 0
                        ' Batches are matched by the line's trimmed item code alone. Every line of
                        ' an item receives all batch rows for that item, and a line with no
                        ' matching rows gets none.
                        dr = dtBatches.Select("ItemCode='" & dtLines.Rows(i)("ItemCode").ToString().Trim() & "'")
                        While (dr.Length > lineNo)
                            ' Each matched row sets item code, batch number and quantity, then Add
                            ' starts the next allocation.
                            oDocument.Lines.BatchNumbers.ItemCode = dr(lineNo)("ItemCode")
                            oDocument.Lines.BatchNumbers.BatchNumber = dr(lineNo)("BatchNo")
                            oDocument.Lines.BatchNumbers.Quantity = dr(lineNo)("Quantity")
                            oDocument.Lines.BatchNumbers.Add()
                            lineNo = lineNo + 1
                        End While

                        oDocument.Lines.Add()
                    Next

                    ' The single Add saves header, lines and batch allocations together.
                    lRetCode = oDocument.Add

                    ' On failure the DI message is returned after rollback, release and
                    ' disconnect.
                    If (lRetCode <> 0) Then
                        Dim errMsg As String = company.GetLastErrorDescription()
                        company.GetLastError(lRetCode, errMsg)
                        If company.InTransaction = True Then
                            company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If

                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocument)
                        company.Disconnect()


                        dtError = getErrorTable("-2222", errMsg)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    Else
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocument)
                        ' Type and key are read right after the Add, before the commit and the
                        ' number lookup.
                        Dim DocumentType As String = company.GetNewObjectType.TrimEnd
                        Dim DocEntry As String = company.GetNewObjectKey.Trim
                        If company.InTransaction = True Then
                            company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                        End If

                        ' Turns the new DocEntry into its document number; no row leaves it blank
                        ' in the reply.
                        cmd = New SqlCommand("GARROLIN_SP_GetDocumentNumberByDocEntry")
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@ObjType", xssProtection(DocumentType))
                        cmd.Parameters.AddWithValue("@DocEntry", xssProtection(DocEntry))
                        Dim dt As DataTable = DBSQL.getValueFromSP(cmd, Entity)
                        Dim DocNum As String = ""
                        If dt.Rows.Count > 0 Then
                            DocNum = dt.Rows(0)("DocNum")
                        End If

                        company.Disconnect()

                        dtError = getErrorTable("-0000", "Your A/P Invoice No. " & DocNum & " successfully submitted.")
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)

                    End If

                Else
                    ' Reached when the series lookup returns no rows.
                    company.Disconnect()
                    dtError = getErrorTable("-2222", "Series not found.")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If

            Catch ex As Exception
                ' Disconnect errors are swallowed so the original exception message is returned.
                Try
                    company.Disconnect()
                Catch ex1 As Exception

                End Try
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try

        End Function

#End Region

    End Class

End Namespace
