' Adds the credit memo and stock conversion endpoints to the Web API controller, plus helpers for
' fetching e-invoice data and parsing its timestamps. Each endpoint first calls Authenticate with
' the shared CardCode, UserId, Entity and dtError members. It then works either through the SAP
' Business One DI API (oCompany) or through a stored procedure run by DBSQL or Process_API.
' Results are always returned with HTTP 200, inside an error table whose code is "-0000" for
' success or "-2222" for failure. Stock conversion adds a goods receipt and then a goods issue
' inside one DI transaction, and the issue takes its Reference2 from the receipt's document
' number. The transaction is committed only after both documents and their cart cleanups succeed.
Imports System.Web.Http
Imports System.Net.Http
Imports System.Net
Imports System.Data.SqlClient
Imports BELROTEC.Model
Imports GARROLIN_Encryption.EncyrptDecrypt
Imports System.IO
Imports System.Web
Imports Newtonsoft.Json
Imports System.Xml

Namespace Controllers
    Partial Public Class GARROLIN_PostController
        Inherits System.Web.Http.ApiController

#Region "Common Functions"
        ''' <summary>
        ''' Fills the ByRef outputs from an e-invoice GET call whose settings come from the first
        ''' row of pSet. When FromIRn is True, the Irn passed in is appended to Url_GET; otherwise
        ''' the recordset's Irn column is used. Status, AckNo, AckDt, Irn, SignedInvoice and
        ''' SignedQRCode are required: a missing node throws a NullReferenceException out to the
        ''' caller. The three e-way bill values are optional and keep their incoming values when
        ''' absent.
        ''' </summary>
        Private Sub GETeInvoiced(pSet As SAPbobsCOM.Recordset, ByRef Status As String, ByRef AckNo As String, ByRef AckDt As DateTime, ByRef Irn As String, ByRef SignedInvoice As String, ByRef SignedQRCode As String, ByRef eWaybillno As String, ByRef eWaybillDate As DateTime, ByRef eWaybillValidTill As DateTime, ByRef info As String, FromIRn As Boolean)
            ' Rewinds the recordset so every setting below is read from its first row, wherever
            ' the cursor was left.
            pSet.MoveFirst()
            Dim req As System.Net.WebRequest
            If FromIRn = True Then
                ' The URL is built by plain concatenation, so Url_GET must already end with
                ' whatever separator comes before the IRN.
                req = System.Net.WebRequest.Create(New Uri(pSet.Fields.Item("Url_GET").Value.ToString & Irn.ToString))
            Else
                req = System.Net.WebRequest.Create(New Uri(pSet.Fields.Item("Url_GET").Value.ToString & pSet.Fields.Item("Irn").Value.ToString))
            End If

            req.ContentType = "application/json"

            req.Method = "GET"
            ' Each header value is copied verbatim from a recordset column, so the column names
            ' must match exactly or Fields.Item throws.
            req.Headers.Add("Ocp-Apim-Subscription-Key", pSet.Fields.Item("SubscriptionId").Value.ToString)
            req.Headers.Add("referenceno", pSet.Fields.Item("ReferenceNo").Value.ToString)
            req.Headers.Add("Gstin", pSet.Fields.Item("SGstin").Value.ToString)
            req.Headers.Add("sourcetype", "ERP")
            req.Headers.Add("outputtype", "xml")
            req.Headers.Add("Location", pSet.Fields.Item("Location").Value.ToString)
            req.Headers.Add("SignedValue", pSet.Fields.Item("SignedValue").Value.ToString)
            ' GetResponse throws a WebException on a failing HTTP status; it sits outside the Try,
            ' so nothing needs closing at that point and the exception reaches the caller.
            Dim webresponse = req.GetResponse()
            Dim stm As Stream = webresponse.GetResponseStream()
            Dim sr As New StreamReader(stm)
            Dim Irndoc As XmlNode
            Try
                ' DeserializeXmlNode without a root name accepts only a JSON object with a single
                ' top-level property. The nested payload below is given the root "ResponseData",
                ' so it may have several properties.
                Irndoc = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(sr.ReadToEnd)
                If Irndoc.SelectSingleNode("//data") IsNot Nothing Then
                    ' The data node's inner text is itself a JSON string, so it is parsed a second
                    ' time and replaces the outer document.
                    Irndoc = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(Irndoc.SelectSingleNode("//data").InnerText, "ResponseData")
                End If
            Finally
                sr.Close()
                stm.Close()
                webresponse.Close()
            End Try
            ' "//" searches the whole document, so the first matching node anywhere in the payload
            ' wins.
            Status = Irndoc.SelectSingleNode("//Status").InnerText
            AckNo = Irndoc.SelectSingleNode("//AckNo").InnerText
            ' getDateTime expects "year-month-day hour:minute:second" text separated by a single
            ' space.
            AckDt = getDateTime(Irndoc.SelectSingleNode("//AckDt").InnerText)

            Irn = Irndoc.SelectSingleNode("//Irn").InnerText

            SignedInvoice = Irndoc.SelectSingleNode("//SignedInvoice").InnerText
            SignedQRCode = Irndoc.SelectSingleNode("//SignedQRCode").InnerText
            ' A missing EwbNo node makes InnerText throw, the empty Catch swallows it, and
            ' eWaybillno keeps its incoming value.
            Try
                eWaybillno = Irndoc.SelectSingleNode("//EwbNo").InnerText
            Catch ex As Exception

            End Try
            Try
                ' The node text is converted implicitly to DateTime; missing nodes and unparseable
                ' text both fall into the empty Catch, leaving the ByRef value unchanged.
                eWaybillDate = Irndoc.SelectSingleNode("//EwbDt").InnerText
            Catch ex As Exception

            End Try
            Try
                eWaybillValidTill = Irndoc.SelectSingleNode("//EwbValidTill").InnerText
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Splits on the space into date and time, then splits those on "-" and ":" in year, month,
        ''' day, hour, minute, second order. Val reads only leading digits, so seconds text "45+05"
        ''' gives 45 and "07" gives 7. Text with no space throws IndexOutOfRangeException, and a
        ''' non-numeric part gives 0, which the DateTime constructor rejects for month or day.
        ''' </summary>
        Private Function getDateTime(DateStr As String) As DateTime
            Dim datestr1() As String
            datestr1 = DateStr.Split(" ")
            Return New DateTime(Val(datestr1(0).Split("-")(0)), Val(datestr1(0).Split("-")(1)), Val(datestr1(0).Split("-")(2)), Val(datestr1(1).Split(":")(0)), Val(datestr1(1).Split(":")(1)), Val(datestr1(1).Split(":")(2)))
        End Function
#End Region

        ''' <summary>
        ''' Creates a GST A/R credit memo from the request lines, then clears the cart with
        ''' DeleteItemDetails and commits only if both succeed. It answers with the new document
        ''' number or an error table. An exception anywhere is caught below, disconnects, and
        ''' returns "-2222" with the exception message.
        ''' </summary>
        <Route("Api/Post_ARCreditMemo")>
        <HttpPost()>
        Public Function Post_ARCreditMemo(CreditMemoDetails As GARROLIN_MODEL_ARCREDIT_MEMO_HEADER) As HttpResponseMessage
            Dim oCompany As SAPbobsCOM.Company = Nothing
            Dim Remark As String = ""

            Try
                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
                ConnectSAP(oCompany, Entity)
                ' Convert.ToInt16 throws on non-numeric or out-of-range series text, which is
                ' answered through the outer Catch; zero or negative values take the "Series not
                ' found." branch.
                If Convert.ToInt16(xssProtection(CreditMemoDetails.DocumentSeries)) > 0 Then
                    Dim oARCreditMemo As SAPbobsCOM.Documents
                    oARCreditMemo = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCreditNotes)
                    oARCreditMemo.DocumentSubType = SAPbobsCOM.BoDocumentSubType.bod_GSTTaxInvoice
                    oARCreditMemo.DocObjectCode = SAPbobsCOM.BoObjectTypes.oCreditNotes
                    oARCreditMemo.CardCode = xssProtection(CreditMemoDetails.CardCode)
                    oARCreditMemo.BPL_IDAssignedToInvoice = xssProtection(CreditMemoDetails.Branch)
                    oARCreditMemo.Series = Convert.ToInt16(xssProtection(CreditMemoDetails.DocumentSeries))
                    ' The document date is the server's current date; the request carries no date.
                    oARCreditMemo.DocDate = DateTime.Today
                    Dim errCode As Integer
                    ' Each pass fills the current line, and Lines.Add then moves on to a fresh
                    ' line for the next item.
                    For Each oItems In CreditMemoDetails.Items
                        oARCreditMemo.Lines.ItemCode = xssProtection(oItems.ItemCode)
                        oARCreditMemo.Lines.WarehouseCode = xssProtection(oItems.Warehouse)
                        oARCreditMemo.Lines.Quantity = xssProtection(oItems.Quantity)
                        oARCreditMemo.Lines.DiscountPercent = xssProtection(oItems.DiscountPercent)
                        oARCreditMemo.Lines.TaxCode = xssProtection(oItems.TaxCode)
                        ' Base type "13" links the line to an A/R invoice line and "234000031" to
                        ' a return request line, as the remarks state; any other value makes a
                        ' line with no base document.
                        If xssProtection(oItems.BaseType) = "13" Then
                            oARCreditMemo.Lines.BaseEntry = xssProtection(oItems.BaseEntry)
                            oARCreditMemo.Lines.BaseLine = xssProtection(oItems.BaseLine)
                            oARCreditMemo.Lines.BaseType = xssProtection(oItems.BaseType)
                            Remark = "DI API : Based on A/R Invoice No : " & xssProtection(oItems.BaseRef)
                        ElseIf xssProtection(oItems.BaseType) = "234000031" Then
                            oARCreditMemo.Lines.BaseEntry = xssProtection(oItems.BaseEntry)
                            oARCreditMemo.Lines.BaseLine = xssProtection(oItems.BaseLine)
                            oARCreditMemo.Lines.BaseType = xssProtection(oItems.BaseType)
                            Remark = "DI API : Based on Return Request No : " & xssProtection(oItems.BaseRef)
                        Else
                            Remark = "DI API : Direct Credit Memo"
                            oARCreditMemo.Lines.TaxCode = xssProtection(oItems.TaxCode)
                        End If
                        ' Comments is rewritten on every pass, so the header remark reflects only
                        ' the last item's base type.
                        oARCreditMemo.Comments = Remark
                        oARCreditMemo.Lines.Add()
                    Next

                    ' The transaction starts after the document is built and spans the Add and the
                    ' cart cleanup, so a cleanup failure can still roll back the new credit memo.
                    If oCompany.InTransaction = False Then
                        oCompany.StartTransaction()
                    End If

                    errCode = oARCreditMemo.Add
                    Dim errMsg As String = ""
                    If errCode <> 0 Then
                        errMsg = oCompany.GetLastErrorDescription
                        ' GetLastError overwrites both errCode and errMsg, replacing the
                        ' description read on the line above.
                        oCompany.GetLastError(errCode, errMsg)

                        If oCompany.InTransaction Then
                            oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        ' The document COM object is released before Disconnect on every path that
                        ' leaves this block.
                        Runtime.InteropServices.Marshal.ReleaseComObject(oARCreditMemo)
                        oCompany.Disconnect()
                        dtError = getErrorTable("-2222", errMsg)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    Else
                        Runtime.InteropServices.Marshal.ReleaseComObject(oARCreditMemo)
                        Dim newObjectType As String
                        Dim newObjectKey As String
                        ' GetNewObjectType and GetNewObjectKey report the most recently added
                        ' object, so they are read right after the successful Add.
                        newObjectType = oCompany.GetNewObjectType.TrimEnd
                        newObjectKey = oCompany.GetNewObjectKey.Trim
                        Dim deleteError As String = ""
                        ' The cart rows for RefId are removed before the commit; a False result
                        ' rolls the credit memo back and returns deleteError.
                        If DeleteItemDetails(CreditMemoDetails.RefId, deleteError) = False Then
                            If oCompany.InTransaction Then
                                oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            End If
                            oCompany.Disconnect()
                            dtError = getErrorTable("-2222", deleteError)
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If
                        If oCompany.InTransaction Then
                            oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                        End If

                        Dim sqlCmd As SqlCommand
                        Dim dtTable As DataTable
                        ' Translates the internal DocEntry into the user-visible DocNum; if no row
                        ' comes back, the success message is still sent with an empty number.
                        sqlCmd = New SqlCommand("GARROLIN_SP_GetDocumentNumberByDocEntry")
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.Parameters.AddWithValue("@ObjType", xssProtection(newObjectType))
                        sqlCmd.Parameters.AddWithValue("@DocEntry", xssProtection(newObjectKey))
                        dtTable = DBSQL.getValueFromSP(sqlCmd, Entity)
                        Dim DocNum As String = ""
                        If dtTable.Rows.Count > 0 Then
                            DocNum = dtTable.Rows(0).Item("DocNum")
                        End If

                        oCompany.Disconnect()
                        dtError = getErrorTable("-0000", "Your Credit Memo No. " & DocNum & " successfully submitted.")
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If
                Else
                    oCompany.Disconnect()
                    dtError = getErrorTable("-2222", "Series not found.")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
            Catch ex As Exception
                Try
                    ' Disconnect is guarded because oCompany may still be Nothing when
                    ' Authenticate or ConnectSAP fails, and any error from it must not hide the
                    ' original message.
                    oCompany.Disconnect()
                Catch exx As Exception

                End Try
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

        ''' <summary>
        ''' Saves the posted items for RefId by passing them, serialized by GetXML, to a stored
        ''' procedure; Process_API's result is returned as the response body.
        ''' </summary>
        <Route("Api/Post_SaveCartItemListForStockConversion")>
        <HttpPost()>
        Public Function Post_SaveCartItemListForStockConversion(ItemDetails As GARROLIN_MODEL_STOCK_ITEMPROCESS_HEADER) As HttpResponseMessage
            Try
                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If

                Dim sqlCmd As New SqlCommand("GARROLIN_SP_Post_SaveCartItemListForStockConversion")
                sqlCmd.CommandType = CommandType.StoredProcedure

                sqlCmd.Parameters.AddWithValue("@RefId", xssProtection(ItemDetails.RefId))
                sqlCmd.Parameters.AddWithValue("@XML_Object", GetXML(ItemDetails.Items))
                Return Request.CreateResponse(HttpStatusCode.OK, Process_API(sqlCmd, Entity))
            Catch ex As Exception
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

        ''' <summary>
        ''' Converts stock by first adding a goods receipt for ReceiptItems and then a goods issue
        ''' for IssueItems. Each document gets its series and date from GARROLIN_SP_GetSeriesDetails
        ''' for the caller's CardCode. Both documents share one DI transaction, which is committed
        ''' only after the issue and both cart cleanups succeed. The reply names both document
        ''' numbers.
        ''' </summary>
        <Route("Api/Post_StockConversion")>
        <HttpPost()>
        Public Function Post_StockConversion(StockDetails As GARROLIN_MODEL_STOCKCONVERSION_HEADER) As HttpResponseMessage
            Dim oCompany As SAPbobsCOM.Company = Nothing
            Dim GoodIssueStr As String = ""
            Dim GoodReceiptStr As String = ""
            Dim DocNum As String = ""
            Try
                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
                ConnectSAP(oCompany, Entity)
                Dim sqlCmd As SqlCommand
                Dim dtTable As DataTable
                Dim ReceiptDocDate As String = ""
                Dim errMsg As String = ""
                Dim errCode As Integer
                sqlCmd = New SqlCommand("GARROLIN_SP_GetSeriesDetails")
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.AddWithValue("@CardCode", xssProtection(CardCode))
                sqlCmd.Parameters.AddWithValue("@ObjType", CStr(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry))
                dtTable = DBSQL.getValueFromSP(sqlCmd, Entity)
                ' The transaction opened here spans both documents; the only commit comes after
                ' the goods issue.
                If oCompany.InTransaction = False Then
                    oCompany.StartTransaction()
                End If
                If dtTable.Rows.Count > 0 Then

                    ' DocDate is read by position with 1-based Mid: characters 1-4 are the year,
                    ' 5-6 the month and 7-8 the day, so the procedure must return eight digits in
                    ' yyyyMMdd order.
                    ReceiptDocDate = dtTable.Rows(0).Item("DocDate").ToString

                    Dim oGoodReceipt As SAPbobsCOM.Documents
                    oGoodReceipt = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry)
                    oGoodReceipt.DocObjectCode = SAPbobsCOM.BoObjectTypes.oInventoryGenEntry
                    ' Both stock documents are fixed to branch 1, whereas the credit memo takes
                    ' its branch from the request.
                    oGoodReceipt.BPL_IDAssignedToInvoice = 1
                    ' Convert.ToInt64 throws on a non-numeric Series value, and that error is
                    ' answered through the outer Catch.
                    oGoodReceipt.Series = Convert.ToInt64(xssProtection(dtTable.Rows(0).Item("Series").ToString))
                    oGoodReceipt.DocDate = New DateTime(Mid(ReceiptDocDate, 1, 4), Mid(ReceiptDocDate, 5, 2), Mid(ReceiptDocDate, 7, 2))
                    oGoodReceipt.DocDueDate = New DateTime(Mid(ReceiptDocDate, 1, 4), Mid(ReceiptDocDate, 5, 2), Mid(ReceiptDocDate, 7, 2))
                    oGoodReceipt.Comments = "DI: Good Receipt Stock Conversion"
                    For Each itm As GARROLIN_MODEL_STOCKCONVERSION_RECEIVE_ITEMS In StockDetails.ReceiptItems
                        oGoodReceipt.Lines.ItemCode = xssProtection(itm.ItemCode)
                        oGoodReceipt.Lines.WarehouseCode = xssProtection(itm.Warehouse)
                        ' ReceptQuantity passes through xssProtection and relies on implicit
                        ' conversion to the numeric Quantity.
                        oGoodReceipt.Lines.Quantity = xssProtection(itm.ReceptQuantity)
                        oGoodReceipt.Lines.Add()
                    Next
                    errCode = oGoodReceipt.Add
                    If errCode <> 0 Then
                        errMsg = oCompany.GetLastErrorDescription
                        oCompany.GetLastError(errCode, errMsg)
                        If oCompany.InTransaction Then
                            oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        Runtime.InteropServices.Marshal.ReleaseComObject(oGoodReceipt)
                        oCompany.Disconnect()
                        dtError = getErrorTable("-2222", errMsg)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    Else
                        Runtime.InteropServices.Marshal.ReleaseComObject(oGoodReceipt)
                        Dim newObjectType As String
                        Dim newObjectKey As String
                        newObjectType = oCompany.GetNewObjectType.TrimEnd
                        newObjectKey = oCompany.GetNewObjectKey.Trim
                        Dim deleteError As String = ""
                        ' Clears the "GoodReceipt" part of the cart for RefId; a failure rolls
                        ' back the receipt before anything is committed.
                        If DeleteProcessedItemForStockConversion(StockDetails.RefId, "GoodReceipt", deleteError) = False Then
                            If oCompany.InTransaction Then
                                oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            End If
                            oCompany.Disconnect()
                            dtError = getErrorTable("-2222", deleteError)
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If
                        sqlCmd = New SqlCommand("GARROLIN_SP_GetDocumentNumberByDocEntry")
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.Parameters.AddWithValue("@ObjType", xssProtection(newObjectType))
                        sqlCmd.Parameters.AddWithValue("@DocEntry", xssProtection(newObjectKey))
                        dtTable = DBSQL.getValueFromSP(sqlCmd, Entity)
                        If dtTable.Rows.Count > 0 Then
                            DocNum = dtTable.Rows(0).Item("DocNum")
                        End If
                        ' DocNum keeps the receipt's number because the goods issue needs it for
                        ' Reference2.
                        GoodReceiptStr = " Good Receipt No. " & DocNum & " "
                    End If
                Else
                    oCompany.Disconnect()
                    dtError = getErrorTable("-2222", "Series not found.")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If

                sqlCmd.Dispose()
                ' A second series lookup, this time for the goods issue object type, gives the
                ' issue its own series and date.
                sqlCmd = New SqlCommand("GARROLIN_SP_GetSeriesDetails")
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.AddWithValue("@CardCode", xssProtection(CardCode))
                sqlCmd.Parameters.AddWithValue("@ObjType", CStr(SAPbobsCOM.BoObjectTypes.oInventoryGenExit))
                dtTable = DBSQL.getValueFromSP(sqlCmd, Entity)
                If dtTable.Rows.Count > 0 Then
                    Dim IssueDocDate As String = dtTable.Rows(0).Item("DocDate").ToString
                    Dim oGoodIssue As SAPbobsCOM.Documents
                    oGoodIssue = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenExit)
                    oGoodIssue.DocObjectCode = SAPbobsCOM.BoObjectTypes.oInventoryGenExit
                    oGoodIssue.BPL_IDAssignedToInvoice = 1
                    oGoodIssue.Series = Convert.ToInt64(xssProtection(dtTable.Rows(0).Item("Series").ToString))
                    oGoodIssue.DocDate = New DateTime(Mid(IssueDocDate, 1, 4), Mid(IssueDocDate, 5, 2), Mid(IssueDocDate, 7, 2))
                    oGoodIssue.DocDueDate = New DateTime(Mid(IssueDocDate, 1, 4), Mid(IssueDocDate, 5, 2), Mid(IssueDocDate, 7, 2))
                    oGoodIssue.Comments = "DI: Good Issue Stock Conversion"
                    ' Takes the part of the receipt number after the first "/", so "GR/125/X"
                    ' gives "125". A number without "/", or an empty DocNum, throws
                    ' IndexOutOfRangeException, which the outer Catch returns as "-2222".
                    oGoodIssue.Reference2 = DocNum.Split("/")(1)
                    For Each itm As GARROLIN_MODEL_STOCKCONVERSION_ISSUE_ITEMS In StockDetails.IssueItems
                        oGoodIssue.Lines.ItemCode = xssProtection(itm.ItemCode)
                        oGoodIssue.Lines.WarehouseCode = xssProtection(itm.Warehouse)
                        oGoodIssue.Lines.Quantity = xssProtection(itm.IssueQuantity)
                        oGoodIssue.Lines.Add()
                    Next
                    errCode = oGoodIssue.Add
                    If errCode <> 0 Then
                        errMsg = oCompany.GetLastErrorDescription
                        oCompany.GetLastError(errCode, errMsg)
                        If oCompany.InTransaction Then
                            oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        Runtime.InteropServices.Marshal.ReleaseComObject(oGoodIssue)
                        oCompany.Disconnect()

                        dtError = getErrorTable("-2222", errMsg)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    Else
                        Runtime.InteropServices.Marshal.ReleaseComObject(oGoodIssue)
                        Dim newObjectType As String
                        Dim newObjectKey As String
                        newObjectType = oCompany.GetNewObjectType.TrimEnd
                        newObjectKey = oCompany.GetNewObjectKey.Trim
                        Dim deleteError As String = ""
                        ' Clears the "GoodIssue" part of the cart; on failure the rollback also
                        ' discards the receipt added earlier in the same transaction.
                        If DeleteProcessedItemForStockConversion(StockDetails.RefId, "GoodIssue", deleteError) = False Then
                            If oCompany.InTransaction Then
                                oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            End If
                            oCompany.Disconnect()
                            dtError = getErrorTable("-2222", deleteError)
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If
                        ' This single commit makes the receipt and the issue permanent together.
                        If oCompany.InTransaction Then
                            oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                        End If
                        sqlCmd = New SqlCommand("GARROLIN_SP_GetDocumentNumberByDocEntry")
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.Parameters.AddWithValue("@ObjType", xssProtection(newObjectType))
                        sqlCmd.Parameters.AddWithValue("@DocEntry", xssProtection(newObjectKey))
                        dtTable = DBSQL.getValueFromSP(sqlCmd, Entity)
                        ' DocNum is reset so that a missing row yields an empty issue number
                        ' rather than repeating the receipt's number.
                        DocNum = ""
                        If dtTable.Rows.Count > 0 Then
                            DocNum = dtTable.Rows(0).Item("DocNum")
                        End If
                        oCompany.Disconnect()
                        GoodIssueStr = "Good Issue No. " & DocNum & " "
                        ' The success text joins both parts, for example " Good Receipt No. 7  And
                        ' Good Issue No. 9  successfully submitted.".
                        dtError = getErrorTable("-0000", GoodReceiptStr & " And " & GoodIssueStr & " successfully submitted.")
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)

                    End If
                Else
                    oCompany.Disconnect()
                    dtError = getErrorTable("-2222", "Good Issue Series not found.")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
            Catch ex As Exception
                Try
                    oCompany.Disconnect()
                Catch ioex As Exception
                End Try
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

        ''' <summary>
        ''' Removes cart items of the given Type for RefId by passing their item codes to a stored
        ''' procedure as one semicolon-separated string.
        ''' </summary>
        <Route("Api/Post_RemoveCartItemListForStockConversion")>
        <HttpPost()>
        Public Function Post_RemoveCartItemListForStockConversion(ItemDetails As GARROLIN_MODEL_STOCK_CONVERSION_PROOCESS_HEADER) As HttpResponseMessage
            Try
                If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
                Dim ItemCode As String = ""
                For Each itm As GARROLIN_MODEL_STOCK_CONVERSION_PROCESS_ITEMS In ItemDetails.Items
                    ' A separator is added only before the second and later codes, so items A, B
                    ' and C give "A;B;C", and an empty list gives "".
                    ItemCode += IIf(ItemCode <> "", ";", "") + xssProtection(itm.ItemCode)
                Next
                Dim sqlCmd As New SqlCommand("GARROLIN_SP_Post_RemoveCartItemListForStockConversion")
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.AddWithValue("@RefId", xssProtection(ItemDetails.RefId))
                sqlCmd.Parameters.AddWithValue("@Type", xssProtection(ItemDetails.Type))
                sqlCmd.Parameters.AddWithValue("@ItemCode", ItemCode)
                Return Request.CreateResponse(HttpStatusCode.OK, Process_API(sqlCmd, Entity))
            Catch ex As Exception
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        End Function

    End Class
End Namespace
