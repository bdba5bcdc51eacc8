Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports BELROTEC.Connection
Imports System.Runtime.InteropServices.Marshal
Imports BELROTEC.GARROLIN_MODEL_PRICELIST_HEADER

Namespace Controllers
Partial Public Class GARROLIN_PostController
    Inherits ApiController
    ''' <summary>
    ''' Stages price changes for approval without altering the live price. For each item found, it
    ''' writes the requested price, effective date and remark into user fields of one price list
    ''' line and marks the line "P". It then creates an approval record for that item. Every outcome
    ''' is returned as HTTP 200 with a status table, where "-0000" means success and "-2222" means
    ''' failure, so callers must read the code inside the table.
    ''' </summary>
    <Route("Api/Post_UpdatePriceList")>
    <HttpPost>
    Public Function Post_UpdatePriceList(<FromBody()> PriceDetails As GARROLIN_MODEL_PRICELIST_HEADER) As HttpResponseMessage
        Try
            ' Authenticate fills CardCode, UserId, Entity and dtError for the rest of the request;
            ' when it fails, the error table it built is returned as is.
            If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            ConnectSAP(G_DI_Company, Entity)

            ' One transaction spans every item in the request, so a failure on any later item also
            ' undoes the updates already made to earlier items.
            If G_DI_Company.InTransaction = False Then
                G_DI_Company.StartTransaction()
            End If
            Dim oItems As SAPbobsCOM.Items = Nothing
            oItems = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
            Dim ret As Short
            ' Items whose code is not found are skipped silently; they neither fail the request
            ' nor get an approval record.
            For Each Lrow In PriceDetails.Items
                oItems.GetByKey(Lrow.ItemCode)
                If oItems.GetByKey(Lrow.ItemCode) Then
                    ' The price list lines on an item are zero-based, so the requested price list
                    ' number is shifted down by one; price list 3, for example, selects line index
                    ' 2.
                    oItems.PriceList.SetCurrentLine(Lrow.PriceListNumber - 1)
                    oItems.PriceList.UserFields.Fields.Item("U_NEWPRICE").Value = Lrow.NewPrice
                    ' EffectiveDate must be an eight-character year-month-day string: characters
                    ' 1–4 give the year, 5–6 the month and 7–8 the day. A shorter or non-numeric
                    ' value throws, and the catch block then rolls back the whole request.
                    oItems.PriceList.UserFields.Fields.Item("U_EFFDATE").Value = New Date(Mid(Lrow.EffectiveDate, 1, 4), Mid(Lrow.EffectiveDate, 5, 2), Mid(Lrow.EffectiveDate, 7, 2))
                    oItems.PriceList.UserFields.Fields.Item("U_REMARK").Value = Lrow.Remark
                    oItems.PriceList.UserFields.Fields.Item("U_APPROVAL").Value = "P"


                    ' Update returns 0 on success; any other value means the item was not saved,
                    ' and the company's last error holds the reason.
                    ret = oItems.Update()

                    If ret <> 0 Then
                        Dim errMsg As String = G_DI_Company.GetLastErrorDescription
                        ' GetLastError refills both ret and errMsg, so the message returned is the
                        ' one reported here rather than the description read on the line above.
                        G_DI_Company.GetLastError(ret, errMsg)
                        If G_DI_Company.InTransaction = True Then
                            G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        G_DI_Company.Disconnect()
                        dtError = getErrorTable("-2222", errMsg)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If
                    Dim erMsg As String = ""
                    ' The approval record is keyed by the price list number, passed as the draft
                    ' key, with an empty DocEntry and the items object type as the object code. It
                    ' is created inside the same open transaction as the item update.
                    If Not PostApprovalForDocuments(G_DI_Company, UserId, CardCode, Lrow.PriceListNumber, "", CStr(SAPbobsCOM.BoObjectTypes.oItems), erMsg) Then
                        G_DI_Company.Disconnect()
                        dtError = getErrorTable("-2222", erMsg)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If
                End If
            Next
            ' The commit is reached only when every found item has updated and raised its approval
            ' request without error.
            If G_DI_Company.InTransaction = True Then
                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
            End If
            G_DI_Company.Disconnect()

            dtError = getErrorTable("-0000", "Price List change request done successfully.")
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)

        Catch ex As Exception
            ' Catches anything thrown during the loop, including bad dates or a failed connection.
            ' Any open transaction is rolled back and the connection closed before the message is
            ' returned.
            If G_DI_Company.InTransaction = True Then
                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
            If G_DI_Company.Connected = True Then G_DI_Company.Disconnect()

            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try
    End Function
    ''' <summary>
    ''' Applies an approved price change. It follows the same per-item steps as
    ''' Post_UpdatePriceList, but writes the new value straight into the price list line's Price and
    ''' marks the line "A". No approval record is created, so one failing item rolls back all items
    ''' in the request.
    ''' </summary>
    <Route("Api/Post_UpdatePriceListForApproval")>
    <HttpPost>
    Public Function Post_UpdatePriceListForApproval(<FromBody()> PriceDetails As GARROLIN_MODEL_PRICELIST_HEADER) As HttpResponseMessage
        Try
            If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            ConnectSAP(G_DI_Company, Entity)

            If G_DI_Company.InTransaction = False Then
                G_DI_Company.StartTransaction()
            End If
            Dim oItems As SAPbobsCOM.Items = Nothing
            oItems = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
            Dim ret As Short
            For Each Lrow In PriceDetails.Items
                oItems.GetByKey(Lrow.ItemCode)
                If oItems.GetByKey(Lrow.ItemCode) Then
                    oItems.PriceList.SetCurrentLine(Lrow.PriceListNumber - 1)
                    ' Unlike the staging endpoint, this overwrites the live price rather than the
                    ' U_NEWPRICE user field.
                    oItems.PriceList.Price = Lrow.NewPrice
                    oItems.PriceList.UserFields.Fields.Item("U_EFFDATE").Value = New Date(Mid(Lrow.EffectiveDate, 1, 4), Mid(Lrow.EffectiveDate, 5, 2), Mid(Lrow.EffectiveDate, 7, 2))
                    oItems.PriceList.UserFields.Fields.Item("U_REMARK").Value = Lrow.Remark
                    oItems.PriceList.UserFields.Fields.Item("U_APPROVAL").Value = "A"


                    ret = oItems.Update()

                    If ret <> 0 Then
                        Dim errMsg As String = G_DI_Company.GetLastErrorDescription
                        G_DI_Company.GetLastError(ret, errMsg)
                        If G_DI_Company.InTransaction = True Then
                            G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        G_DI_Company.Disconnect()
                        dtError = getErrorTable("-2222", errMsg)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If
                End If
            Next
            If G_DI_Company.InTransaction = True Then
                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
            End If
            G_DI_Company.Disconnect()

            dtError = getErrorTable("-0000", "Price List approved successfully.")
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)

        Catch ex As Exception
            If G_DI_Company.InTransaction = True Then
                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
            If G_DI_Company.Connected = True Then G_DI_Company.Disconnect()

            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try
    End Function
    ''' <summary>
    ''' Runs the stored procedure that removes processed stock-conversion rows for a reference and
    ''' type. It returns False with the exception message in ErMsg when the call throws, and True
    ''' otherwise.
    ''' </summary>
    Public Function DeleteProcessedItemForStockConversion(ByVal RefId As String, ByVal Type As String, ByRef ErMsg As String) As Boolean
        Try
            Dim cmd As New SqlCommand("GARROLIN_SP_DeleteProcessedItemForStockConversion")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@RefId", xssProtection(RefId))
            cmd.Parameters.AddWithValue("@Type", xssProtection(Type))
            Process_API(cmd, Entity)
        Catch ex As Exception
            ErMsg = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Creates one approval-request record through the GARROLIN_UDO_DD_APRVH general service for a
    ''' document raised by UserId. Active templates for the object type where the user is an
    ''' originator fill the header. Every approver of those templates becomes a pending child line.
    ''' It returns False with erMessage set when no template matches or when the service rejects the
    ''' record.
    ''' </summary>
    Public Function PostApprovalForDocuments(G_DI_Company As SAPbobsCOM.Company, UserId As String, BPCode As String, DraftKey As String, DocEntry As String, ObjTyp As String, ByRef erMessage As String) As Boolean

        Dim SQL As String = ""
        ' Returns one row per active template where the user is the originator for this object
        ' type, with the lowest approval stage in that template as MINSTAGE.
        SQL = "SELECT D.Code as TemplateCode,A.U_USERID as ORIGINATOR, C.U_EMPLCODE as ORIGEMP,MIN(CAST(B.U_STAGE AS Integer)) as MINSTAGE 
                    FROM [@GARROLIN_MR_ORGINTOR] A 
                        INNER JOIN [@GARROLIN_MR_APRVER] B ON A.Code =B.Code 
                        INNER JOIN [@GARROLIN_MD_USRMSTR] C ON C.Code =A.U_USERID 
                        INNER JOIN [@GARROLIN_MD_APRVTMP] D ON D.Code =A.Code AND D.U_ACTIVE='Y'  
                    WHERE A.U_USERID ='" & Replace(UserId, "'", "''") & "' And D.U_ObjCode='" & Replace(ObjTyp, "'", "''") & "' 
                    GROUP BY D.Code,A.U_USERID,C.U_EMPLCODE"
        Dim oTemplateRs As SAPbobsCOM.Recordset
        oTemplateRs = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oTemplateRs.DoQuery(SQL)
        If oTemplateRs.RecordCount <= 0 Then
            erMessage = "Approval Template not found"
            Return False
        End If
        Dim TemplateCodes As String = ""
        While oTemplateRs.EoF = False
            ' Joins all matching template codes in brackets, separated by semicolons; two
            ' templates T1 and T2 give "[T1];[T2]".
            TemplateCodes = IIf(TemplateCodes = "", "[" + oTemplateRs.Fields.Item("TemplateCode").Value + "]", TemplateCodes + ";" + "[" + oTemplateRs.Fields.Item("TemplateCode").Value + "]")
            oTemplateRs.MoveNext()
        End While
        ' Rewinds the recordset, so the header's stage, originator and originator employee below
        ' all come from the first template row, even when several templates match.
        oTemplateRs.MoveFirst()
        '''''''''''''  APPROVAL List '''''''''''''''''''''''''
        Dim gService As SAPbobsCOM.GeneralService
        Dim iGeneralData As SAPbobsCOM.GeneralData
        Dim iChild As SAPbobsCOM.GeneralData
        gService = G_DI_Company.GetCompanyService.GetGeneralService("GARROLIN_UDO_DD_APRVH")
        iGeneralData = gService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)
        iGeneralData.SetProperty("U_CARDCODE", BPCode)
        iGeneralData.SetProperty("U_APRVSTTS", "P")
        iGeneralData.SetProperty("U_TEMPCODE", TemplateCodes)
        ' The request starts at the smallest stage number of the first template, so the approvers
        ' at that stage are the first to act.
        iGeneralData.SetProperty("U_CURSTAGE", oTemplateRs.Fields.Item("MINSTAGE").Value)
        iGeneralData.SetProperty("U_ORIGUID", oTemplateRs.Fields.Item("ORIGINATOR").Value)
        iGeneralData.SetProperty("U_ORIGEMID", oTemplateRs.Fields.Item("ORIGEMP").Value)
        iGeneralData.SetProperty("U_DRFKEY", DraftKey) ''''''''''''''Draft Key Id
        iGeneralData.SetProperty("U_DRFOBJCODE", "112")  '''''''' Object Code  112-Draft
        iGeneralData.SetProperty("U_DOCENTRY", DocEntry)
        iGeneralData.SetProperty("U_OBJCODE", ObjTyp)


        '''''''''''''  Approver '''''''''''''''''''''''''
        SQL = "SELECT B.U_USERID APPPUSER, C.U_EMPLCODE APRVEMP,CAST(U_STAGE AS Integer) U_STAGE,D.Code TEMPCODE  
                    FROM [@GARROLIN_MR_ORGINTOR] A  
                        INNER JOIN [@GARROLIN_MR_APRVER] B ON A.Code =B.Code  
                        INNER JOIN [@GARROLIN_MD_USRMSTR] C ON C.Code =B.U_USERID  
                        INNER JOIN [@GARROLIN_MD_APRVTMP] D ON D.Code =A.Code AND D.U_ACTIVE='Y'  
                    WHERE A.U_USERID ='" & Replace(UserId, "'", "''") & "' And D.U_ObjCode='" & Replace(ObjTyp, "'", "''") & "'
                    ORDER BY D.Code,CAST(U_STAGE AS Integer) "
        Dim oApproverRs As SAPbobsCOM.Recordset
        oApproverRs = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oApproverRs.DoQuery(SQL)
        ' Adds one pending child line per approver row, ordered by template and then by stage. If
        ' the approver query returns no rows, the header is still added with no approver lines.
        While oApproverRs.EoF = False
            iChild = iGeneralData.Child("GARROLIN_DR_APRVD").Add
            iChild.SetProperty("U_TEMPCODE", oApproverRs.Fields.Item("TEMPCODE").Value)
            iChild.SetProperty("U_STAGEID", oApproverRs.Fields.Item("U_STAGE").Value)
            iChild.SetProperty("U_APRVUID", oApproverRs.Fields.Item("APPPUSER").Value)
            iChild.SetProperty("U_APRVEID", oApproverRs.Fields.Item("APRVEMP").Value)
            iChild.SetProperty("U_APRVSTTS", "P")
            oApproverRs.MoveNext()
        End While
        ' Only the final Add is guarded; failures while setting properties above propagate to the
        ' caller's own exception handling.
        Try
            gService.Add(iGeneralData)
        Catch ex As Exception
            erMessage = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Creates delivery notes from sales order lines for one request. The submitted items are saved
    ''' to a temporary table keyed by RefId, and one delivery note is then built per shop, with
    ''' lines based on the order lines and batches read back from that table. All notes are
    ''' committed together in one transaction. After that, each delivered order is given status
    ''' "SC", and the Finally block always clears the temporary rows.
    ''' </summary>
    <Route("Api/PostDelivery")>
    <HttpPost>
    Public Function PostDelivery(<FromBody()> SODetials As GARROLIN_MODEL_SHOP_DELVERY_HEADER) As HttpResponseMessage
        ' A local company object; the catch blocks and the commit below all refer to this one.
        Dim G_DI_Company As SAPbobsCOM.Company = Nothing
        ' Keys are the distinct sales order DocEntry values that received delivery lines; they
        ' drive the status update after the commit.
        Dim DeliveredOrders As New Hashtable
        Dim cmd As SqlCommand
        Try

            If Not Authenticate(Request, CardCode, UserId, Entity, dtError) Then Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            ConnectSAP(G_DI_Company, Entity)
            Try
                G_DI_Company.StartTransaction()
                Dim sql_line As String = ""

                ' Stores the submitted items as XML against RefId. The shop, line and batch
                ' queries below read these rows back by the same RefId.
                cmd = New SqlCommand("GARROLIN_SP_Post_SaveSO_Details")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@RefId", xssProtection(SODetials.RefId))
                cmd.Parameters.AddWithValue("@XML_Object", GetXML(SODetials.Items))
                Process_API(cmd, Entity)

                ' One delivery note is produced for each distinct shop in the staged rows.
                sql_line = "SELECT SHOP FROM [@GARROLIN_TEMP_DELIVERYPOST] WHERE REFID='" & Replace(xssProtection(SODetials.RefId), "'", "''") & "' GROUP BY SHOP "
                Dim oShopRecSet As SAPbobsCOM.Recordset
                oShopRecSet = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oShopRecSet.DoQuery(sql_line)
                While Not oShopRecSet.EoF
                    ' Quantity and the line total with tax come from the sales order line in RDR1,
                    ' not from the submitted data. Grouping removes duplicate staged rows for the
                    ' same order line.
                    sql_line = "SELECT  T0.DOCENTRY,T0.LINENUM,T0.CARDCODE,T0.ITEMCODE,T1.QUANTITY,ISNULL(LineTotal+VatSum,0) 'TOTAL' FROM [@GARROLIN_TEMP_DELIVERYPOST] (NOLOCK) T0 INNER JOIN RDR1 (NOLOCK) T1 ON T0.DOCENTRY=T1.DocEntry And T0.Linenum=T1.LineNum WHERE REFID='" & Replace(xssProtection(SODetials.RefId), "'", "''") & "' AND  SHOP='" & Replace(CStr(oShopRecSet.Fields.Item("SHOP").Value), "'", "''") & "' " +
           "Group by  T0.DOCENTRY,T0.LINENUM,T0.CARDCODE,T0.ITEMCODE,T1.QUANTITY,ISNULL(LineTotal+VatSum,0) "
                    Dim oLineRecSet As SAPbobsCOM.Recordset
                    oLineRecSet = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oLineRecSet.DoQuery(sql_line)

                    If oLineRecSet.RecordCount > 0 Then
                        Dim oDeliveryNote As SAPbobsCOM.Documents
                        oDeliveryNote = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)

                        ' Finds a document series for object code 15 tied to the requested branch
                        ' that is unlocked and belongs to a posting period with status N or C
                        ' whose dates cover today. Dates are compared as style-112 yyyymmdd
                        ' strings, and the first matching row is used.
                        sql_line = "SELECT  N.Series,N.SeriesName 
 FROM NNM1 N  INNER JOIN OFPR O ON O.Indicator=N.Indicator 
    INNER JOIN OBPL B ON B.BPLId='" & Replace(SODetials.Branch, "'", "''") & "' AND B.BPLId=N.BPLId   
 WHERE N.ObjectCode='15' 
 AND O.PeriodStat IN ('N','C') AND N.Locked='N'  
   And  Convert(Varchar(10), GETDATE(),112) Between Convert(Varchar(10), O.F_RefDate,112) And Convert(Varchar(10), O.T_RefDate,112) "
                        rSet = G_DI_Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        rSet.DoQuery(sql_line)
                        If rSet.RecordCount > 0 Then
                            oDeliveryNote.Series = rSet.Fields.Item("Series").Value
                            ' The customer is taken from the first staged line of the shop, and
                            ' every line of that shop is posted on this one note.
                            oDeliveryNote.CardCode = oLineRecSet.Fields.Item("CARDCODE").Value
                            oDeliveryNote.BPL_IDAssignedToInvoice = SODetials.Branch
                        Else
                            ' Having no usable series aborts the whole request, rolling back the
                            ' notes already added for earlier shops.
                            If G_DI_Company.InTransaction = True Then
                                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            End If

                            G_DI_Company.Disconnect()
                            dtError = getErrorTable("-2222", "Series not found.")
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If

                        ' i selects the delivery line and j selects the batch line inside it; j
                        ' restarts at 0 for each delivery line.
                        Dim dtBatch As DataTable
                        Dim j As Integer = 0
                        Dim i As Integer = 0
                        While Not oLineRecSet.EoF

                            Dim cmd_Batch As New SqlCommand("GARROLIN_SP_Get_BatchDetailsFromTempTable")
                            cmd_Batch.CommandType = CommandType.StoredProcedure
                            cmd_Batch.Parameters.AddWithValue("@RefId", xssProtection(SODetials.RefId))
                            Dim DocEntry As String = oLineRecSet.Fields.Item("DOCENTRY").Value
                            cmd_Batch.Parameters.AddWithValue("@DocEntry", xssProtection(DocEntry))
                            Dim LineNum As String = oLineRecSet.Fields.Item("LINENUM").Value
                            cmd_Batch.Parameters.AddWithValue("@LineNum", xssProtection(LineNum))
                            Dim ItemCode As String = oLineRecSet.Fields.Item("ITEMCODE").Value
                            cmd_Batch.Parameters.AddWithValue("@ItemCode", xssProtection(ItemCode))
                            ' Returns the batch numbers and quantities staged for this order line
                            ' and item, which are copied into the line's batch collection.
                            dtBatch = Process_API(cmd_Batch, Entity)

                            ' Linking BaseEntry, BaseLine and BaseType to a sales order makes this
                            ' line a copy of that order line rather than a free-standing one.
                            oDeliveryNote.Lines.SetCurrentLine(i)
                            oDeliveryNote.Lines.BaseEntry = oLineRecSet.Fields.Item("DOCENTRY").Value
                            oDeliveryNote.Lines.BaseLine = oLineRecSet.Fields.Item("LINENUM").Value
                            oDeliveryNote.Lines.BaseType = SAPbobsCOM.BoObjectTypes.oOrders
                            oDeliveryNote.Lines.Quantity = oLineRecSet.Fields.Item("QUANTITY").Value
                            j = 0
                            While dtBatch.Rows.Count > j
                                ' Each filled batch line is followed by Add, which appends a fresh
                                ' batch line for the next row, matching the delivery line pattern
                                ' at the end of the outer loop.
                                oDeliveryNote.Lines.BatchNumbers.SetCurrentLine(j)
                                oDeliveryNote.Lines.BatchNumbers.ItemCode = xssProtection(oLineRecSet.Fields.Item("ITEMCODE").Value)
                                oDeliveryNote.Lines.BatchNumbers.BatchNumber = dtBatch.Rows(j)("BatchNo")
                                oDeliveryNote.Lines.BatchNumbers.Quantity = dtBatch.Rows(j)("Quantity")
                                oDeliveryNote.Lines.BatchNumbers.Add()
                                j = j + 1
                            End While
                            Try
                                ' Hashtable.Add throws on a duplicate key and the empty catch
                                ' ignores it, so an order with several delivered lines is recorded
                                ' once.
                                DeliveredOrders.Add(xssProtection(oLineRecSet.Fields.Item("DOCENTRY").Value), oLineRecSet.Fields.Item("DOCENTRY").Value)
                            Catch ex As Exception

                            End Try

                            oDeliveryNote.Lines.Add()
                            oLineRecSet.MoveNext()
                            i = i + 1
                        End While

                        Dim intRetCode As Integer
                        Dim lErrCode As Integer
                        Dim sErrMsg As String
                        ' Add returns 0 on success. The COM object is released before the result
                        ' is checked, and error details are read from the company rather than the
                        ' note.
                        intRetCode = oDeliveryNote.Add()
                        ReleaseComObject(oDeliveryNote)
                        If intRetCode <> 0 Then
                            sErrMsg = G_DI_Company.GetLastErrorDescription
                            G_DI_Company.GetLastError(lErrCode, sErrMsg)
                            If G_DI_Company.InTransaction = True Then
                                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            End If

                            G_DI_Company.Disconnect()
                            dtError = getErrorTable("-2222", sErrMsg)

                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If

                    End If

                    oShopRecSet.MoveNext()
                End While

                ' Reached only after every shop's note was added, so all notes become permanent
                ' together or none do.
                G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                G_DI_Company.Disconnect()


                ' Status updates run after the commit and outside the company transaction, so a
                ' failure here still leaves the delivery notes posted.
                For Each oKey In DeliveredOrders.Keys
                    cmd = New SqlCommand("GARROLIN_SP_Post_UpdateORDRStatus")
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@SODocEntry", oKey)
                    cmd.Parameters.AddWithValue("@STATUS", "SC")
                    DBSQL.getValueFromSP(cmd, Entity)
                Next
                dtError = getErrorTable("-0000", "Delivery created  successfully.")
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            Catch ex As Exception
                If G_DI_Company.InTransaction = True Then
                    G_DI_Company.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                End If
                If G_DI_Company.Connected = True Then
                    G_DI_Company.Disconnect()
                End If
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        Catch ex As Exception
            ' The disconnect has its own Try so that a failing or absent connection cannot replace
            ' the original error message returned below.
            Try
                If G_DI_Company.Connected = True Then
                    G_DI_Company.Disconnect()
                End If
            Catch ex1 As Exception
            End Try
            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)

        Finally
            ' Runs on every exit, including the early returns, so the staged rows for RefId are
            ' removed whether the delivery succeeded or not.
            cmd = New SqlCommand("GARROLIN_SP_Post_RemoveTempTableDetails")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@RefId", xssProtection(SODetials.RefId))
            DBSQL.getValueFromSP(cmd, Entity)
            DeliveredOrders.Clear()
        End Try
    End Function
End Class
End Namespace
