' Web API endpoints that write to SAP Business One through the DI API: they create an A/R down
' payment request, create a shop pick list record in a user-defined object, and store e-invoice
' and e-way bill results on an A/R invoice. Each action runs Authenticate first, then ConnectSAP,
' does its work, and disconnects before returning. Every outcome is sent back with HTTP 200 as a
' table of ReturnCode and ReturnMsg, where "-0000" means success and "-2222" means failure. The
' actions share dtTable, dtError, rSet, qStr and NewRow, which none of them declares locally.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports SAPbobsCOM
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Net.ServicePointManager
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json.Linq
Imports BELROTEC.Models
Imports System.IO.Compression

Namespace Controllers
Partial Public Class GARROLIN_PostController
    Inherits ApiController

#Region "ARDownPayment"
    ''' <summary>
    ''' Creates one down payment request for the posted dealer. Each posted item becomes one line
    ''' priced at that item's amount. On success, the message carries the new document's key.
    ''' </summary>
    <Route("Api/Post_ARDownPayment")>
    <HttpPost()>
    Public Function Post_ARDownPayment(<FromBody()> DownPaymentDetails As GARROLIN_MODEL_ARDOWN_HEADER) As HttpResponseMessage
        Dim oCompany As SAPbobsCOM.Company = Nothing
        ' These columns are needed only by the catch block, which builds its error row directly in
        ' dtTable instead of using getErrorTable.
        dtTable.Columns.Add("ReturnCode")
        dtTable.Columns.Add("ReturnMsg")
        Try
            ' When authentication fails, dtError is returned before any SAP connection is opened,
            ' so there is nothing to disconnect.
            If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If
            Call ConnectSAP(oCompany, Entity)
            rSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The series, branch, warehouse and document date all come from the first row this
            ' procedure returns, keyed on the dealer and the down payment object type.
            Dim spParams As SqlClient.SqlCommand = New SqlClient.SqlCommand("GARROLIN_SP_GetSeriesDetails")
            spParams.CommandType = CommandType.StoredProcedure
            spParams.Parameters.AddWithValue("@CardCode", xssProtection(DownPaymentDetails.Dealer))
            spParams.Parameters.AddWithValue("@ObjType", CStr(SAPbobsCOM.BoObjectTypes.oDownPayments))

            Dim dt As DataTable
            dt = DBSQL.getValueFromSP(spParams, Entity)
            ' If no row comes back, the request ends with "Series Not found." and no document is
            ' built.
            If dt.Rows.Count > 0 Then

                ' DocDate must use the yyyyMMdd layout. The Mid calls below read characters 1–4 as
                ' the year, 5–6 as the month and 7–8 as the day.
                Dim DocDate As String = xssProtection(dt.Rows(0)("DocDate").ToString())
                Dim oDP As Documents
                oDP = oCompany.GetBusinessObject(BoObjectTypes.oDownPayments)
                oDP.DocObjectCode = BoObjectTypes.oDownPayments
                oDP.CardCode = DownPaymentDetails.Dealer
                ' Convert.ToInt16 throws for a value outside the Int16 range or for non-numeric
                ' text. Either case lands in the catch block and is returned as "-2222".
                oDP.BPL_IDAssignedToInvoice = Convert.ToInt16(xssProtection(dt.Rows(0)("BPLId")))
                oDP.Series = Convert.ToInt16(xssProtection(dt.Rows(0)("Series")))
                oDP.TaxDate = New Date(Mid(DocDate, 1, 4), Mid(DocDate, 5, 2), Mid(DocDate, 7, 2))
                ' dptRequest makes this a down payment request rather than a down payment invoice.
                oDP.DownPaymentType = DownPaymentTypeEnum.dptRequest
                oDP.NumAtCard = xssProtection(DownPaymentDetails.CustRefNo)
                oDP.UserFields.Fields.Item("U_PAYTYPE").Value = xssProtection(DownPaymentDetails.PayType)
                oDP.UserFields.Fields.Item("U_BANKCODE").Value = xssProtection(DownPaymentDetails.BankCode)
                oDP.UserFields.Fields.Item("U_ACNUMBER").Value = xssProtection(DownPaymentDetails.ACNumber)
                oDP.UserFields.Fields.Item("U_CUSTBANK").Value = xssProtection(DownPaymentDetails.CustBankAddr)
                oDP.UserFields.Fields.Item("U_USERCODE").Value = xssProtection(UserId)
                ' The setters write to the current line, and Lines.Add then opens a fresh one.
                ' Each line has the same fixed item code, quantity 1 and price equal to Amount, so
                ' items of 500 and 250 give two lines of 1 × 500 and 1 × 250.
                For Each row In DownPaymentDetails.Items
                    oDP.Lines.ItemCode = "ADV0000001"
                    oDP.Lines.WarehouseCode = xssProtection(dt.Rows(0)("U_WHSCODE"))
                    oDP.Lines.Quantity = 1
                    oDP.Lines.Price = row.Amount
                    oDP.Lines.Add()
                Next
                Dim lRetCode As Integer
                ' DI API Add returns 0 on success and a nonzero code on failure.
                lRetCode = oDP.Add
                Dim ErrMsg As String = ""
                If lRetCode <> 0 Then
                    ErrMsg = oCompany.GetLastErrorDescription
                    ' GetLastError overwrites both lRetCode and ErrMsg, replacing the description
                    ' read on the previous line.
                    oCompany.GetLastError(lRetCode, ErrMsg)
                    ' The COM object is released before Disconnect on both branches, so it is not
                    ' held after the session closes.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDP)
                    oCompany.Disconnect()
                    dtError = getErrorTable("-2222", ErrMsg)
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                Else
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDP)
                    ' GetNewObjectKey returns the key of the object just added in this session, so
                    ' it is read before Disconnect.
                    Dim NewDocNo As String = oCompany.GetNewObjectKey().Trim()
                    oCompany.Disconnect()
                    ErrMsg = "Your Bank Deposit No. " & NewDocNo & " successfully submitted."
                    dtError = getErrorTable("-0000", ErrMsg)
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If

            Else
                oCompany.Disconnect()
                dtError = getErrorTable("-2222", "Series Not found.")
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If
        Catch ex As Exception
            ' Disconnect is wrapped in its own Try because the failure may have happened before a
            ' connection existed. Any second error is discarded so the original message is the one
            ' returned.
            Try
                oCompany.Disconnect()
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

#Region "Shop Pick List"
    ''' <summary>
    ''' Records which tray and shop each sales order line is picked into. The header and all lines
    ''' are added inside one DI API transaction.
    ''' </summary>
    <Route("Api/Post_ShopPickList")>
    <HttpPost()>
    Public Function Post_ShopPickList(ByVal ShopDetails As GARROLIN_MODEL_UDOSHOP_PICKLIST_HEADER) As HttpResponseMessage
        Dim oCompany As SAPbobsCOM.Company = Nothing
        Dim lErrCode As Integer
        Dim Message As String = ""
        dtTable.Columns.Add("ReturnCode")
        dtTable.Columns.Add("ReturnMsg")
        Try
            If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If
            ' Every item is checked for a tray before connecting. The first item with a blank tray
            ' ends the request with an error naming its sales order, and nothing is written.
            For Each row In ShopDetails.Items
                If xssProtection(row.Trey).Trim() = "" Then
                    NewRow = dtTable.NewRow()
                    NewRow("ReturnCode") = "-2222"
                    NewRow("ReturnMsg") = "Tray must be assign In Sales Order No. [" + xssProtection(row.SalesOrderNo) + "]"
                    dtTable.Rows.Add(NewRow)
                    Return Request.CreateResponse(HttpStatusCode.OK, dtTable)
                End If
            Next
            Call ConnectSAP(oCompany, Entity)
            Dim GeneralService_ShopPick As SAPbobsCOM.GeneralService
            Dim GeneralData_ShopPick As SAPbobsCOM.GeneralData
            Dim generalDataParam_ShopPick As SAPbobsCOM.GeneralDataParams
            ' The transaction starts before the series lookup. That is why the "Series Not found."
            ' branch and the catch block must both roll back.
            oCompany.StartTransaction()
            Dim spParams As SqlClient.SqlCommand = New SqlClient.SqlCommand("GARROLIN_SP_GetSeriesDetails")
            spParams.CommandType = CommandType.StoredProcedure
            ' An empty CardCode is passed because the series for this object is looked up by
            ' object code alone.
            spParams.Parameters.AddWithValue("@CardCode", "")
            spParams.Parameters.AddWithValue("@ObjType", "GARROLIN_UDO_DD_SHPKLSH")

            Dim dt As DataTable
            dt = DBSQL.getValueFromSP(spParams, Entity)
            If dt.Rows.Count > 0 Then
                Dim DocDate As String = dt.Rows(0)("DocDate").ToString()
                Dim Series As String = dt.Rows(0)("Series").ToString()

                GeneralService_ShopPick = oCompany.GetCompanyService.GetGeneralService("GARROLIN_UDO_DD_SHPKLSH")
                GeneralData_ShopPick = GeneralService_ShopPick.GetDataInterface(GeneralServiceDataInterfaces.gsGeneralData)
                ' Series and DocDate are passed as the text the procedure returned. The UDO
                ' converts them to its own field types.
                GeneralData_ShopPick.SetProperty("Series", Series)
                GeneralData_ShopPick.SetProperty("U_Date", DocDate)
                GeneralData_ShopPick.SetProperty("Remark", "Assigned")
                GeneralData_ShopPick.SetProperty("U_ACTIONTYP", ShopDetails.ActionType)
                For Each row In ShopDetails.Items
                    ' Each item adds one row to the child table, so the row count equals the
                    ' number of posted items.
                    Dim ShopLines As SAPbobsCOM.GeneralData = GeneralData_ShopPick.Child("GARROLIN_DR_SHPKLSTD").Add()
                    ShopLines.SetProperty("U_SODocEntry", xssProtection(row.SalesOrderDocEntry))
                    ShopLines.SetProperty("U_SONo", xssProtection(row.SalesOrderNo))
                    ShopLines.SetProperty("U_LineId", xssProtection(row.LineId))
                    ShopLines.SetProperty("U_TRAY", xssProtection(row.Trey))
                    ShopLines.SetProperty("U_SHOP", xssProtection(row.Shop))
                    ShopLines.SetProperty("U_ITEMCODE", xssProtection(row.ItemCode))
                    ShopLines.SetProperty("U_ITEMNAME", xssProtection(row.ItemName))
                    ShopLines.SetProperty("U_UOM", xssProtection(row.UOM))
                    ShopLines.SetProperty("U_QUANTITY", xssProtection(row.Quantity))
                    ShopLines.SetProperty("U_SELBATCH", xssProtection(row.SelectedBatchNo))
                    ShopLines.SetProperty("U_EXPDATE", xssProtection(row.ExpiryDate))
                    ShopLines.SetProperty("U_REMARK", xssProtection(row.Remark))

                Next
                Dim generalData_resParams As SAPbobsCOM.GeneralDataParams
                generalData_resParams = GeneralService_ShopPick.Add(GeneralData_ShopPick)
                ' A DocEntry of 0 in the returned params is the failure signal. The last SAP error
                ' is captured before the rollback.
                If Convert.ToInt32(generalData_resParams.GetProperty("DocEntry")) = 0 Then
                    Message = oCompany.GetLastErrorDescription
                    oCompany.GetLastError(lErrCode, Message)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(GeneralService_ShopPick)
                    If oCompany.InTransaction = True Then
                        oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    End If
                    oCompany.Disconnect()
                    dtError = getErrorTable("-2222", Message)
                    Return Request.CreateResponse(HttpStatusCode.OK, dtError)
                End If
                generalDataParam_ShopPick = GeneralService_ShopPick.GetDataInterface(GeneralServiceDataInterfaces.gsGeneralDataParams)
                generalDataParam_ShopPick.SetProperty("DocEntry", generalData_resParams.GetProperty("DocEntry"))
                GeneralData_ShopPick = GeneralService_ShopPick.GetByParams(generalDataParam_ShopPick)
                Dim DocEntry_ShopPick As String = generalData_resParams.GetProperty("DocEntry").ToString()
                ' The commit happens only after a nonzero DocEntry is confirmed. The message shows
                ' that DocEntry, not a series number.
                oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                If oCompany.Connected Then oCompany.Disconnect()
                Message = "Your Shop Pick list No. [" & DocEntry_ShopPick & "]done successfully submitted."
                dtError = getErrorTable("-0000", Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            Else
                If oCompany.InTransaction = True Then
                    oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                End If
                oCompany.Disconnect()
                Message = "Series Not found."
                dtError = getErrorTable("-2222", Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If


        Catch ex As Exception
            ' oCompany is checked against Nothing because ConnectSAP or an earlier step may have
            ' failed before a company object existed.
            If oCompany IsNot Nothing AndAlso oCompany.InTransaction = True Then
                oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
            Try
                oCompany.Disconnect()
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

#Region "E-Invoice"
    ''' <summary>
    ''' Builds an e-invoice for the invoice whose DocEntry is posted. The returned QR code, IRN,
    ''' acknowledgement and optional e-way bill data are then written back onto that invoice.
    ''' </summary>
    <Route("Api/Post_Generate_EInvoice")>
    <HttpPost()>
    Public Function Post_Generate_EInvoice(<FromBody()> ByVal invoiceDetail As GARROLIN_MODEL_E_INVOICE) As HttpResponseMessage
        Dim oCompany As SAPbobsCOM.Company = Nothing
        Dim Message As String = ""
        Dim Irn As String = ""
        Dim Status As String = ""
        Dim Info As String = ""
        Dim AckNo As String = ""
        Dim AckDt As DateTime = Nothing
        Dim SignedInvoice As String = ""
        Dim SignedQrCode As String = ""
        Dim EwbNo As String = ""
        Dim EwbDt As DateTime = Nothing
        Dim EwbValidTill As DateTime = Nothing
        Dim InvDocEntry As String = invoiceDetail.DocEntry
        dtTable.Columns.Add("ReturnCode")
        dtTable.Columns.Add("ReturnMsg")
        Try
            If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If
            Dim InvKey As Integer
            ' DocEntry is pasted into the SQL text as-is, so only text that parses as an integer
            ' is allowed to reach the queries. TryParse accepts surrounding spaces, so " 42 "
            ' passes and is concatenated with its spaces.
            If Not Integer.TryParse(InvDocEntry, InvKey) Then
                dtError = getErrorTable("-2222", "Invalid DocEntry.")
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If
            Call ConnectSAP(oCompany, Entity)

            rSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' HANA calls the procedure with CALL and parentheses, and SQL Server uses EXEC with a
            ' bare argument. The same split later selects the date formats in the updates.
            If oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                qStr = "CALL ""GARROLIN_SP_EINVOICE_OINV""(" & InvDocEntry & ")"
            Else
                qStr = "EXEC ""GARROLIN_SP_EINVOICE_OINV"" " & InvDocEntry & " "
            End If
            ' The variables passed after qStr are read afterwards as the results of POSTeInvoice.
            ' Message is used on both the success and failure branches.
            If POSTeInvoice(qStr, Status, AckNo, AckDt, Irn, SignedInvoice, SignedQrCode, EwbNo, EwbDt, EwbValidTill, Info, Message) Then
                If oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                    ' Each single quote is doubled so values embed in SQL literals, so O'Neil
                    ' becomes O''Neil. U_LDYN is set to 'Y' together with the QR code.
                    qStr = "UPDATE ""OINV"" Set ""U_QRCODE""='" & Replace(SignedQrCode, "'", "''") & "',""U_LDYN""='Y' " & vbCrLf &
                            "   WHERE ""DocEntry""=" & InvDocEntry

                    ' The QR-code and IRN updates are not wrapped in their own Try. If either
                    ' fails, the outer catch reports "-2222" even though the e-invoice call itself
                    ' succeeded.
                    rSet.DoQuery(qStr)

                    ' The Irn returned by POSTeInvoice goes into FormNo.
                    qStr = "UPDATE ""INV12""" & Space(9) & "SET ""FormNo""='" & Replace(Irn, "'", "''") & "' " & vbCrLf &
                            "   WHERE ""DocEntry""=" & InvDocEntry & " "

                    rSet.DoQuery(qStr)
                    ' A failure in the acknowledgement update is swallowed, so the request still
                    ' returns success.
                    Try
                        ' The HANA format gives the date as yyyy-MM-dd, then a literal T, then the
                        ' time. T is not a date specifier, so it is copied as written.
                        qStr = "UPDATE ""OINV"" SET ""U_ACKNO""='" & Replace(AckNo, "'", "''") & "', " & vbCrLf &
                            "    ""U_ACKDT""='" & Format(AckDt, "yyyy-MM-ddTHH:mm:ss") & "' " & vbCrLf &
                            "   WHERE ""DocEntry""=" & InvDocEntry
                        rSet.DoQuery(qStr)
                    Catch ex As Exception
                    End Try
                    ' E-way bill fields are written only when the e-invoice response carried a
                    ' bill number.
                    If EwbNo <> "" Then
                        Try
                            qStr = "UPDATE ""OINV"" SET ""U_WAYBILNO""='" & Replace(EwbNo, "'", "''") & "'," &
                                           Space(4) & """U_WAYBILDT""='" & Format(EwbDt, "yyyy-MM-ddTHH:mm:ss") & "' "
                            ' A DateTime left at Nothing equals DateTime.MinValue, so a validity
                            ' date that was never filled is left out of the update.
                            If Not EwbValidTill = Nothing Then
                                qStr &= ",""U_WAYBILVT""='" & Format(EwbValidTill, "yyyy-MM-ddTHH:mm:ss") & "' "
                            End If
                            qStr &= "WHERE ""DocEntry""=" & InvDocEntry
                            rSet.DoQuery(qStr)
                        Catch ex As Exception
                        End Try
                    End If
                Else
                    ' The SQL Server branch runs the same updates in the same order. Only the date
                    ' format differs: yyyyMMdd, a space, then the time.
                    qStr = "UPDATE ""OINV"" SET ""U_QRCODE""='" & Replace(SignedQrCode, "'", "''") & "',""U_LDYN""='Y' " & vbCrLf &
                        "   WHERE ""DocEntry""=" & InvDocEntry

                    rSet.DoQuery(qStr)

                    qStr = "UPDATE ""INV12""" & Space(9) & "SET ""FormNo""='" & Replace(Irn, "'", "''") & "' " & vbCrLf &
                            "   WHERE ""DocEntry""=" & InvDocEntry & " "

                    rSet.DoQuery(qStr)
                    Try
                        qStr = "UPDATE ""OINV"" SET ""U_ACKNO""='" & Replace(AckNo, "'", "''") & "', " & vbCrLf &
                            "    ""U_ACKDT""='" & Format(AckDt, "yyyyMMdd HH:mm:ss") & "' " & vbCrLf &
                            "   WHERE ""DocEntry""=" & InvDocEntry
                        rSet.DoQuery(qStr)
                    Catch ex As Exception
                    End Try
                    If EwbNo <> "" Then
                        Try
                            qStr = "UPDATE ""OINV"" SET ""U_WAYBILNO""='" & Replace(EwbNo, "'", "''") & "'," &
                                           Space(4) & """U_WAYBILDT""='" & Format(EwbDt, "yyyyMMdd HH:mm:ss") & "' "
                            If Not EwbValidTill = Nothing Then
                                qStr &= ",""U_WAYBILVT""='" & Format(EwbValidTill, "yyyyMMdd HH:mm:ss") & "' "
                            End If
                            qStr &= "WHERE ""DocEntry""=" & InvDocEntry
                            rSet.DoQuery(qStr)
                        Catch ex As Exception
                        End Try
                    End If
                End If
                ' The call's message is returned on both success and failure.
                dtError = getErrorTable("-0000", Message)
            Else
                dtError = getErrorTable("-2222", Message)
            End If
            ' Disconnect runs after both the success and failure results are built, so both paths
            ' return through this one response.
            oCompany.Disconnect()
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)

        Catch ex As Exception
            ' Rollback runs only when a transaction is open. Disconnect is wrapped so a second
            ' error cannot replace the original message.
            If oCompany.InTransaction = True Then
                oCompany.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
            Try
                oCompany.Disconnect()
            Catch ex1 As Exception
            End Try
            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End Try
    End Function

    ''' <summary>
    ''' Generates an e-way bill on an existing IRN for the posted invoice and stores the bill
    ''' number, date and optional validity on it.
    ''' </summary>
    <Route("Api/Post_Generate_EWayBill")>
    <HttpPost()>
    Public Function Post_Generate_EWayBill(<FromBody()> ByVal EWayBill As GARROLIN_MODEL_EWAYBILL) As HttpResponseMessage
        Dim oCompany As SAPbobsCOM.Company = Nothing
        Dim Message As String = ""
        Dim Irn As String = ""
        Dim Status As String = ""
        Dim Info As String = ""
        Dim AckNo As String = ""
        Dim AckDt As DateTime = Nothing
        Dim SignedInvoice As String = ""
        Dim SignedQrCode As String = ""
        Dim EwbNo As String = ""
        Dim EwbDt As DateTime = Nothing
        Dim EwbValidTill As DateTime = Nothing
        Dim InvDocEntry As String = EWayBill.DocEntry
        dtTable.Columns.Add("ReturnCode")
        dtTable.Columns.Add("ReturnMsg")

        ' Authentication, DocEntry validation and ConnectSAP run before the Try. An exception in
        ' any of them is not turned into a "-2222" table by this action.
        If Authenticate(Request, CardCode, UserId, Entity, dtError) = False Then
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Dim InvKey As Integer
        If Not Integer.TryParse(InvDocEntry, InvKey) Then
            dtError = getErrorTable("-2222", "Invalid DocEntry.")
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        End If
        Call ConnectSAP(oCompany, Entity)

        rSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try

            If oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                qStr = "CALL ""GARROLIN_SP_IRN_EWAYBILL""(" & InvDocEntry & ")"
            Else
                qStr = "EXEC ""GARROLIN_SP_IRN_EWAYBILL"" " & InvDocEntry & " "
            End If
            ' Unlike POSTeInvoice, eWaybillonIRN is also given rSet. The update below runs
            ' whenever it returns True, without checking whether EwbNo is empty.
            If eInvoice.eWaybillonIRN(rSet, qStr, Status, AckNo, AckDt, Irn, SignedInvoice, SignedQrCode, EwbNo, EwbDt, EwbValidTill, Info, Message) Then
                If oCompany.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                    qStr = "UPDATE ""OINV"" SET ""U_WAYBILNO""='" & Replace(EwbNo, "'", "''") & "'," &
                                           Space(4) & """U_WAYBILDT""='" & Format(EwbDt, "yyyy-MM-ddTHH:mm:ss") & "' "
                    ' An unset validity date is still DateTime.MinValue, so the U_WAYBILVT
                    ' assignment is skipped.
                    If Not EwbValidTill = Nothing Then
                        qStr &= ",""U_WAYBILVT""='" & Format(EwbValidTill, "yyyy-MM-ddTHH:mm:ss") & "' "
                    End If
                    qStr &= "WHERE ""DocEntry""=" & InvDocEntry
                Else
                    qStr = "UPDATE ""OINV"" SET ""U_WAYBILNO""='" & Replace(EwbNo, "'", "''") & "'," &
                                           Space(4) & """U_WAYBILDT""='" & Format(EwbDt, "yyyyMMdd HH:mm:ss") & "' "
                    If Not EwbValidTill = Nothing Then
                        qStr &= ",""U_WAYBILVT""='" & Format(EwbValidTill, "yyyyMMdd HH:mm:ss") & "' "
                    End If
                    qStr &= "WHERE ""DocEntry""=" & InvDocEntry
                End If
                ' A failing update is caught below and reported as "-2222", even though the bill
                ' was already generated.
                rSet.DoQuery(qStr)
                dtError = getErrorTable("-0000", Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            Else
                dtError = getErrorTable("-2222", Message)
                Return Request.CreateResponse(HttpStatusCode.OK, dtError)
            End If
        Catch ex As Exception
            dtError = getErrorTable("-2222", ex.Message)
            Return Request.CreateResponse(HttpStatusCode.OK, dtError)
        Finally
            ' Finally disconnects on every exit from the Try, including the early returns in both
            ' branches and in the catch.
            oCompany.Disconnect()
        End Try
    End Function

#End Region

End Class
End Namespace
