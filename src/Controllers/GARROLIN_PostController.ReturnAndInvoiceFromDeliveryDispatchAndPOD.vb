' These are Web API actions that turn a shop's QC results and delivery lists into SAP Business One
' documents through the DI API, and pass dispatch and POD updates to stored procedures. Every
' action first authenticates the request. Every outcome goes back as HTTP 200 with a code and
' message table: "-0000" means success and "-2222" means failure. The return and invoice actions
' connect to the company and open one DI transaction. They add documents based on delivery lines
' and commit only after every document is added, then set the sales order status through a stored
' procedure. Any failure rolls back and disconnects first.
Imports BELROTEC.Mod_Main
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web
Namespace Controllers
Partial Public Class GARROLIN_PostController
    Inherits System.Web.Http.ApiController

#Region "POST METHOD AREA"


#Region "RETURN FROM DELIVERY"

    ''' <summary>
    ''' Handles a QC result for a sales order's delivered items. All items are checked first, then
    ''' copied into a DataTable so they can be filtered by Status. Rows marked 'Y' move the order to
    ''' status "QC". Rows marked 'N' become returns, one return document per delivery, with lines
    ''' based on the delivery and batch quantities attached. The returns share one DI transaction,
    ''' and the order moves to "CA" only after the commit.
    ''' </summary>
    <Route("Api/PostReturnFromDelivery")> ' E.g. http://localhost:60808/Api/PostReturnFromDelivery
    <HttpPost()>
    Function PostReturnFromDelivery(ReturnDetails As GARROLIN_MODEL_SHOP_RETURN_HEADER) As System.Net.Http.HttpResponseMessage
        Dim oCompany As SAPbobsCOM.Company = Nothing
        Dim dtOutput As New DataTable
        Dim sqlCmd As SqlCommand
        Dim dtReturnItem As New DataTable
        Dim cntr As Integer = 0

        ' Nothing happens, not even the SAP connection, until the caller is authenticated. On
        ' failure, the table produced by the check is returned with HTTP 200, as for every other
        ' outcome of this method.
        If (Authenticate(Request, CardCode, UserId, Entity, dtError) = False) Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If

        Connection.ConnectSAP(oCompany, Entity)
        Try
            dtReturnItem.TableName = "ItemDetails"
            dtReturnItem.Columns.Clear()
            dtReturnItem.Rows.Clear()
            Dim flgset As Integer = 0
            For Each item In ReturnDetails.Items

                ' A passed item ('Y') must return its whole batch, so batch 10 with input 8 is
                ' rejected. A failed item ('N') may not claim more than the batch holds: batch 5
                ' with input 7 is rejected, and batch 5 with input 3 passes. The first bad item
                ' ends the request before anything is written.
                If ((item.BatchQuantity <> item.InputQuantity) And item.Status = "Y") Then
                    oCompany.Disconnect()
                    dtError = getErrorTable("-2222", " Batch [" & item.BatchNo.ToString() & "] Qty missmatched.")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)

                End If
                If ((item.BatchQuantity < item.InputQuantity) And item.Status = "N") Then
                    oCompany.Disconnect()
                    dtError = getErrorTable("-2222", " Batch [" & item.BatchNo.ToString() & "] against input qty is more.")
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)

                End If
                ' Columns are built once, from the property names and types of the first item, so
                ' every later row can be filled by property name.
                If (flgset = 0) Then
                    Dim properties As System.Reflection.PropertyInfo() = item.[GetType]().GetProperties()

                    For Each prop As System.Reflection.PropertyInfo In properties
                        If dtReturnItem.Rows.Count <= 0 Then
                            dtReturnItem.Columns.Add(New DataColumn(prop.Name, prop.PropertyType))
                        End If

                    Next
                End If
                flgset = flgset + 1
            Next


            ' Each item becomes one row, with each property value copied into the column of the
            ' same name, so DataTable.Select can then filter by Status, DODocEntry and DOLineNum.
            For Each ObjItem As GARROLIN_MODEL_SHOP_RETURN_ITEMS In ReturnDetails.Items
                Dim itemRow As DataRow = dtReturnItem.NewRow()
                Dim properties As System.Reflection.PropertyInfo() = ObjItem.[GetType]().GetProperties()

                For Each prop As System.Reflection.PropertyInfo In properties

                    itemRow(prop.Name) = ObjItem.[GetType]().GetProperty(prop.Name).GetValue(ObjItem, Nothing)

                Next
                dtReturnItem.Rows.Add(itemRow)
            Next

            cntr = 0
            Dim dtFilterItems As DataTable
            Dim aRows As DataRow()
            aRows = dtReturnItem.Select("Status='Y'")

            If (aRows.Count() > 0) Then
                dtFilterItems = aRows.CopyToDataTable()
                ' The procedure is called once per 'Y' row with the same parameters each time, so
                ' the order ends in "QC" whether one item or many passed. This is a SQL call
                ' outside the SAP transaction, so it stays even if the returns below fail.
                Do While dtFilterItems.Rows.Count > cntr
                    sqlCmd = New SqlCommand("GARROLIN_SP_Post_UpdateORDRStatus")
                    sqlCmd.CommandType = CommandType.StoredProcedure
                    sqlCmd.Parameters.AddWithValue("@SODocEntry", xssProtection(ReturnDetails.SODocEntry))
                    sqlCmd.Parameters.AddWithValue("@STATUS", "QC")

                    dtOutput = DBSQL.getValueFromSP(sqlCmd, Entity)
                    cntr += 1
                Loop
            End If
            ' The inner handler covers the document work, so an exception rolls back any open
            ' transaction before the connection is closed.
            Try
                aRows = dtReturnItem.Select("Status='N'")
                If (aRows.Count() > 0) Then
                    ' Groups are built from the Status 'N' rows only, so every delivery grouped has
                    ' rows for the select below.
                    Dim groupQuery = From r In aRows
                               Group By DODocEntry = r.Field(Of String)("DODocEntry") Into g = Group
                               Select New With {DODocEntry}
                    Dim dtSORreturnItems As DataTable
                    ' The transaction starts before the first return is added; both the rollback
                    ' paths and the commit below depend on it.
                    oCompany.StartTransaction()
                    Dim sSqlRET As String = ""
                    For Each recRet In groupQuery
                        Dim oReturn As SAPbobsCOM.Documents = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oReturns)
                        ' The series is chosen by branch and by today's date. It must belong to an
                        ' unlocked numbering series of that branch, in a period whose PeriodStat
                        ' is 'N' or 'C' and whose date range contains today. Dates are compared as
                        ' yyyymmdd text (style 112). Single quotes in the branch are doubled so
                        ' the value stays inside its SQL literal, and the first row found is used.
                        sSqlRET = "SELECT  N.Series,N.SeriesName " & vbCrLf &
                             " FROM NNM1 N  INNER JOIN OFPR O ON O.Indicator=N.Indicator " & vbCrLf &
                             "    INNER JOIN OBPL B ON B.BPLId='" & Replace(ReturnDetails.Branch, "'", "''") & "' AND B.BPLId=N.BPLId   " & vbCrLf &
                             " WHERE N.ObjectCode='16' " & vbCrLf &
                             " AND O.PeriodStat IN ('N','C') AND N.Locked='N'  " & vbCrLf &
                             "   And  Convert(Varchar(10), GETDATE(),112) Between Convert(Varchar(10), O.F_RefDate,112) And Convert(Varchar(10), O.T_RefDate,112) "
                        rSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        rSet.DoQuery(sSqlRET)
                        If (rSet.RecordCount > 0) Then
                            oReturn.Series = rSet.Fields.Item("Series").Value
                            oReturn.CardCode = xssProtection(ReturnDetails.CardCode)
                            oReturn.BPL_IDAssignedToInvoice = ReturnDetails.Branch
                        Else
                            ' A missing series rolls back the whole request, including returns
                            ' already added for earlier deliveries.
                            If oCompany.InTransaction Then
                                oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            End If
                            oCompany.Disconnect()
                            dtError = getErrorTable("-2222", "Series not found.")
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If
                        cntr = 0
                        ' One row per delivery line: its batch rows are all added to that one line below.
                        dtSORreturnItems = dtReturnItem.Select("Status='N' And DODocEntry='" & recRet.DODocEntry & "'").GroupBy(Function(r) r("DOLineNum").ToString()).Select(Function(g) g.First()).CopyToDataTable()
                        Do While dtSORreturnItems.Rows.Count > cntr
                            ' Base entry, base line and base type tie the return line to its
                            ' delivery line. Remark and Status are written to the user fields
                            ' U_REMARK and U_STATUS.
                            oReturn.Lines.BaseEntry = xssProtection(dtSORreturnItems.Rows(cntr)("DODocEntry").ToString())
                            oReturn.Lines.BaseLine = xssProtection(dtSORreturnItems.Rows(cntr)("DOLineNum").ToString())
                            oReturn.Lines.BaseType = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                            oReturn.Lines.Quantity = xssProtection(dtSORreturnItems.Rows(cntr)("Quantity").ToString())
                            oReturn.Lines.UserFields.Fields.Item("U_REMARK").Value = xssProtection(dtSORreturnItems.Rows(cntr)("Remark").ToString())
                            oReturn.Lines.UserFields.Fields.Item("U_STATUS").Value = xssProtection(dtSORreturnItems.Rows(cntr)("Status").ToString())
                            Dim dtBatch As DataTable
                            ' Every 'N' row of this delivery line becomes one batch entry with its
                            ' own BatchQuantity.
                            dtBatch = dtReturnItem.Select("Status='N' And DODocEntry='" & dtSORreturnItems.Rows(cntr)("DODocEntry").ToString() & "' And DOLineNum='" & dtSORreturnItems.Rows(cntr)("DOLineNum").ToString() & "'").CopyToDataTable()
                            Dim cntrBatch As Integer = 0
                            Do While dtBatch.Rows.Count > cntrBatch
                                ' Fields are written to the batch line selected by index, and Add
                                ' appends the next one for the following row.
                                oReturn.Lines.BatchNumbers.SetCurrentLine(cntrBatch)
                                oReturn.Lines.BatchNumbers.ItemCode = xssProtection(dtBatch.Rows(cntrBatch)("ItemCode").ToString())
                                oReturn.Lines.BatchNumbers.BatchNumber = xssProtection(dtBatch.Rows(cntrBatch)("BatchNo").ToString())
                                oReturn.Lines.BatchNumbers.Quantity = xssProtection(dtBatch.Rows(cntrBatch)("BatchQuantity").ToString())
                                oReturn.Lines.BatchNumbers.Add()
                                cntrBatch = cntrBatch + 1
                            Loop

                            ' Lines.Add works the same way for document lines, so the next
                            ' delivery line is written to a fresh line.
                            oReturn.Lines.Add()
                            cntr = cntr + 1
                        Loop

                        Dim lRetCode As Integer
                        ' Add returns 0 on success. The document object is released at once,
                        ' because any error is read from the company object instead.
                        lRetCode = oReturn.Add()
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oReturn)
                        If (lRetCode <> 0) Then
                            Dim nErrCode As Integer
                            Dim errMsg As String = oCompany.GetLastErrorDescription
                            ' GetLastError overwrites errMsg with its own message text.
                            oCompany.GetLastError(nErrCode, errMsg)

                            ' The rollback undoes the returns of every delivery added so far.
                            If oCompany.InTransaction Then
                                oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            End If
                            oCompany.Disconnect()
                            dtError = getErrorTable("-2222", errMsg)
                            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                        End If

                    Next
                    ' The commit comes after the loop, so the returns of all deliveries are kept
                    ' together or not at all.
                    oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                    ' The sales order is marked "CA" once its returns have been committed.
                    sqlCmd = New SqlCommand("GARROLIN_SP_Post_UpdateORDRStatus")
                    sqlCmd.CommandType = CommandType.StoredProcedure
                    sqlCmd.Parameters.AddWithValue("@SODocEntry", xssProtection(ReturnDetails.SODocEntry))
                    sqlCmd.Parameters.AddWithValue("@STATUS", "CA")
                    dtOutput = DBSQL.getValueFromSP(sqlCmd, Entity)

                End If
                ' This is reached even when there are no 'N' rows, so a request with only passed
                ' items also gets "-0000".
                oCompany.Disconnect()
                dtError = getErrorTable("-0000", "QC checked successfully. ")
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)

            Catch ex As Exception
                ' Returns that are not yet committed are rolled back, and the disconnect happens
                ' only if the connection is still open.
                If oCompany.InTransaction Then
                    oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                End If
                If oCompany.Connected Then
                    oCompany.Disconnect()
                End If
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try


        Catch ex As Exception
            ' This catches failures from validation or table building. The disconnect has its own
            ' handler, and any error it raises is dropped so the original message is the one
            ' returned.
            Try
                If (oCompany.Connected) Then
                    oCompany.Disconnect()
                End If
            Catch ex_dis As Exception

            End Try

            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        Finally
            ' Finally runs on every return path, including the early validation returns, so the
            ' item table is disposed in each case.
            dtReturnItem.Dispose()
        End Try
    End Function

#End Region

#Region "AR INVOICE FROM DELIVERY"

    ''' <summary>
    ''' Creates one A/R invoice per requested item from that item's delivery lines, all in one DI
    ''' transaction. For each item, a stored procedure returns a header table and a detail table;
    ''' the details supply the base entry, line and quantity of each invoice line. After the commit,
    ''' the sales order of each stored delivery key is set to status "IN". The new invoices'
    ''' document numbers are listed in the success message.
    ''' </summary>
    <Route("Api/PostARInvoiceFromDelivery")> ' E.g. http://localhost:60808/Api/PostARInvoiceFromDelivery
    <HttpPost()>
    Function PostARInvoiceFromDelivery(DelveryDetails As GARROLIN_MODEL_SHOP_ARINVOICE_HEADER) As System.Net.Http.HttpResponseMessage
        Dim oCompany As SAPbobsCOM.Company = Nothing
        Dim sCreatedDocList As String = ""
        Try
            ' ht maps DODocKey to SODocEntry. It is filled while lines are added and read only
            ' after the commit.
            Dim ht As New Hashtable
            If (Authenticate(Request, CardCode, UserId, Entity, dtError) = False) Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If

            Connection.ConnectSAP(oCompany, Entity)
            Try
                ' The transaction starts before the loop, so all invoices of the request commit or
                ' roll back together.
                oCompany.StartTransaction()
                Dim sSqlLoc As String = ""
                For Each item In DelveryDetails.Items
                    Dim sqlCmdLoc As SqlCommand
                    sqlCmdLoc = New SqlCommand("GARROLIN_SP_Get_DeliveryListForAR")
                    sqlCmdLoc.CommandType = CommandType.StoredProcedure
                    sqlCmdLoc.Parameters.AddWithValue("@SODocEntry", xssProtection(item.SODocEntry))
                    sqlCmdLoc.Parameters.AddWithValue("@DODocKey", xssProtection(item.DODocKey))
                    ' Tables(1) holds the delivery lines that become invoice lines below.
                    Dim dsOutPut = DBSQL.getValueFromSP_DataSet(sqlCmdLoc, Entity)
                    Dim dtDOHeader = dsOutPut.Tables(0)
                    Dim dtDODetails = dsOutPut.Tables(1)
                    Dim oInvoice As SAPbobsCOM.Documents = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInvoices)
                    ' This is the same branch and date series lookup as for returns, with
                    ' DocSubType 'GA' added to the filter.
                    sSqlLoc = "SELECT  N.Series,N.SeriesName " & vbCrLf &
                               " FROM NNM1 N  INNER JOIN OFPR O ON O.Indicator=N.Indicator " & vbCrLf &
                               "    INNER JOIN OBPL B ON B.BPLId='" & Replace(DelveryDetails.Branch, "'", "''") & "' AND B.BPLId=N.BPLId   " & vbCrLf &
                               " WHERE N.ObjectCode='13' " & vbCrLf &
                               " AND O.PeriodStat IN ('N','C') And DocSubType='GA' AND N.Locked='N'  " & vbCrLf &
                               "   And  Convert(Varchar(10), GETDATE(),112) Between Convert(Varchar(10), O.F_RefDate,112) And Convert(Varchar(10), O.T_RefDate,112) "
                    rSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    rSet.DoQuery(sSqlLoc)
                    If (rSet.RecordCount > 0) Then
                        oInvoice.Series = rSet.Fields.Item("Series").Value
                        oInvoice.CardCode = xssProtection(item.CardCode)
                        oInvoice.BPL_IDAssignedToInvoice = DelveryDetails.Branch
                    Else
                        If oCompany.InTransaction Then
                            oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        oCompany.Disconnect()

                        dtError = getErrorTable("-2222", "Series not found.")
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If
                    Dim cntrLine As Integer = 0
                    ' The card code is read from the first row of this item's own delivery details, and
                    ' only lines for that card code go on this invoice.
                    Dim aRows = dtDODetails.Select("CardCode='" & dtDODetails.Rows(0)("CardCode").ToString().Trim() & "'")
                    Do While aRows.Length > cntrLine
                        oInvoice.Lines.BaseEntry = xssProtection(aRows(cntrLine)("DODocEntry"))
                        oInvoice.Lines.BaseLine = xssProtection(aRows(cntrLine)("DOLineNum"))
                        oInvoice.Lines.BaseType = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                        oInvoice.Lines.Quantity = xssProtection(aRows(cntrLine)("Quantity"))
                        oInvoice.Lines.Add()
                        cntrLine = cntrLine + 1
                        Try
                            ' Adding a key that is already present throws, and the empty catch
                            ' drops that error. So each DODocKey keeps its first SODocEntry, even
                            ' though this runs once per line. An item with no matching lines never
                            ' reaches this call.
                            ht.Add(xssProtection(item.DODocKey), xssProtection(item.SODocEntry))
                        Catch ex As Exception
                        End Try
                    Loop
                    Dim lRetCode As Integer
                    lRetCode = oInvoice.Add()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oInvoice)
                    If (lRetCode <> 0) Then
                        Dim nErrCode As Integer
                        Dim errMsg As String = oCompany.GetLastErrorDescription
                        oCompany.GetLastError(nErrCode, errMsg)

                        If oCompany.InTransaction Then
                            oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        End If
                        oCompany.Disconnect()

                        dtError = getErrorTable("-2222", errMsg)
                        Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                    End If

                    ' GetNewObjectType and GetNewObjectKey identify the invoice just added, and
                    ' the procedure turns them into its document number.
                    Dim DocType = oCompany.GetNewObjectType.TrimEnd()
                    Dim oDocKey = oCompany.GetNewObjectKey().Trim()

                    sqlCmdLoc = New SqlCommand("GARROLIN_SP_GetDocumentNumberByDocEntry")
                    sqlCmdLoc.CommandType = CommandType.StoredProcedure
                    sqlCmdLoc.Parameters.AddWithValue("@ObjType", xssProtection(DocType))
                    sqlCmdLoc.Parameters.AddWithValue("@DocEntry", xssProtection(oDocKey))
                    Dim dtDocNumber As DataTable = DBSQL.getValueFromSP(sqlCmdLoc, Entity)

                    If (dtDocNumber.Rows.Count > 0) Then
                        ' Each number is prefixed with a comma, so invoices 501 and 502 give
                        ' ",501,502", shown as "[,501,502]" in the message. An invoice whose
                        ' number is not found is left out of the list.
                        sCreatedDocList = sCreatedDocList + "," + dtDocNumber.Rows(0)("DocNum")
                    End If

                Next
                oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                ' Status updates run after the commit, through SQL and outside the DI transaction.
                ' There is one call per stored value, so a sales order behind two delivery keys is
                ' updated twice.
                For Each element As Object In ht.Values
                    Dim sqlCmd = New SqlCommand("GARROLIN_SP_Post_UpdateORDRStatus")
                    sqlCmd.CommandType = CommandType.StoredProcedure
                    sqlCmd.Parameters.AddWithValue("@SODocEntry", element)
                    sqlCmd.Parameters.AddWithValue("@STATUS", "IN")
                    DBSQL.getValueFromSP(sqlCmd, Entity)
                Next
                oCompany.Disconnect()
                dtError = getErrorTable("-0000", "A/R Invoice No [" & sCreatedDocList & "] created  successfully.")
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            Catch ex As Exception
                ' Any exception in the loop, including the empty-detail case, rolls back all
                ' invoices of the request before disconnecting.
                If oCompany.InTransaction Then
                    oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                End If
                If oCompany.Connected Then
                    oCompany.Disconnect()
                End If
                dtError = getErrorTable("-2222", ex.Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End Try
        Catch ex As Exception
            ' The disconnect has its own handler, and any error it raises is dropped so the
            ' original message is the one returned.
            Try
                If (oCompany.Connected) Then
                    oCompany.Disconnect()
                End If
            Catch ex_dis As Exception

            End Try

            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try
    End Function

#End Region



#End Region

#Region "PUT METHOD AREA"

    ''' <summary>
    ''' Passes a dispatch update to a stored procedure as the reference id plus the items serialized
    ''' by GetXML. It returns whatever Process_API builds from that call, and an exception becomes a
    ''' "-2222" table with HTTP 200.
    ''' </summary>
    <Route("Api/Post_UdpateDispatch")>
    <HttpPost()>
    Function Post_UdpateDispatch(DispatchDetails As GARROLIN_MODEL_DISPATCH_HEADER) As System.Net.Http.HttpResponseMessage
        Dim sqlCmd As SqlCommand
        Try


            If (Authenticate(Request, CardCode, UserId, Entity, dtError) = False) Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If
            sqlCmd = New SqlCommand("GARROLIN_SP_Post_UdpateDispatch")
            sqlCmd.CommandType = CommandType.StoredProcedure
            sqlCmd.Parameters.AddWithValue("@RefId", xssProtection(DispatchDetails.RefId))
            sqlCmd.Parameters.AddWithValue("@XML_Object", GetXML(DispatchDetails.Items))
            Return Request.CreateResponse(HttpStatusCode.OK, Process_API(sqlCmd, Entity))


        Catch ex As Exception
            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try
    End Function

    ''' <summary>
    ''' Takes the same kind of input as the dispatch update. The procedure's result is only stored
    ''' in dtTable, and the response is the fixed "-0000" message whenever no exception is raised.
    ''' </summary>
    <Route("Api/Post_UdpatePOD")>
    <HttpPost()>
    Function Post_UdpatePOD(PODDetails As GARROLIN_MODEL_POD_HEADER) As System.Net.Http.HttpResponseMessage
        Dim sqlCmd As SqlCommand
        Try


            If (Authenticate(Request, CardCode, UserId, Entity, dtError) = False) Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If
            sqlCmd = New SqlCommand("GARROLIN_SP_Post_UdpatePOD")
            sqlCmd.CommandType = CommandType.StoredProcedure
            sqlCmd.Parameters.AddWithValue("@RefId", xssProtection(PODDetails.RefId))
            sqlCmd.Parameters.AddWithValue("@XML_Object", GetXML(PODDetails.Items))
            dtTable = DBSQL.getValueFromSP(sqlCmd, Entity)
            dtError = getErrorTable("-0000", "POD Updated Successfully.")
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)

        Catch ex As Exception
            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try
    End Function

#End Region



End Class
End Namespace
