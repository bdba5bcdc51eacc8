' Builds JSON requests from the rows of a SAPbobsCOM Recordset, sends them to a web service and
' reads the replies to issue, look up and cancel invoice reference numbers (Irn) and e-way bills.
' Each public function runs the query it is given and takes the URL, the headers and the body from
' the resulting rows. It serialises one of the nested classes with JsonConvert, posts it, and
' turns the JSON reply into XML with DeserializeXmlNode so fields can be picked by XPath. Results
' go back through ByRef parameters, and the Boolean return tells the caller whether they were
' filled. When the service answers with certain error codes, POSTeInvoice and eWaybillonIRN call
' GETeInvoiced to fetch an existing record instead.
Imports System.Text
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.JsonConvert
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

''' <summary>
''' Nested classes are named as eInvoice.X inside this module, so the JSON classes and the module
''' share one namespace; renaming the module means renaming every such reference.
''' </summary>
Module eInvoice

    ''' <summary>
    ''' Both are plain public fields rather than constants, so any code in the add-on can reassign
    ''' them.
    ''' </summary>
    Public G_AddonName As String = "eInvoice Generation"
    Public G_AddonId As String = "ESPLGIRN"

#Region "GLOBAL DECLARATIONS"

    ''' <summary>
    ''' None of the request functions in this module read these handles; each works only through the
    ''' Recordset passed to it.
    ''' </summary>
    Public G_UI_Application As SAPbouiCOM.Application
    Public G_DI_Company As SAPbobsCOM.Company
    Public G_DI_SBObob As SAPbobsCOM.SBObob
    ''' <summary>
    ''' Shared query text; the request functions take their own query as the qStr_EINV parameter
    ''' instead.
    ''' </summary>
    Public qStr As String


#End Region

    ''' <summary>
    ''' Shared UI element handles kept at module level so other code can hold one form or control
    ''' across calls.
    ''' </summary>
    Public G_Form As SAPbouiCOM.Form
    Public oCombo As SAPbouiCOM.ComboBox
    Public oProgressBar As SAPbouiCOM.ProgressBar
    Public oEdit As SAPbouiCOM.EditText
    Public oButton As SAPbouiCOM.Button

    ''' <summary>
    ''' Runs the query and then builds an invoice as follows: header and total fields come from the
    ''' first row, and every row adds one item line. It posts the result and reads the reply. Status
    ''' ACT fills every output and returns True. An ErrorCode of 2150 or an empty ErrorCode leads to
    ''' a GETeInvoiced lookup instead. No rows returns False and leaves errMessage unchanged;
    ''' network and HTTP errors are not caught here.
    ''' </summary>
    Public Function POSTeInvoice(ByRef RSet As SAPbobsCOM.Recordset, ByVal qStr_EINV As String, ByRef Status As String, ByRef AckNo As String, ByRef AckDt As DateTime,
                                 ByRef Irn As String, ByRef SignedInvoice As String, ByRef SignedQRCode As String, ByRef eWaybillno As String, ByRef eWaybillDate As Date,
                                 ByRef eWaybillValidTill As Date, ByRef info As String, ByRef errMessage As String) As Boolean
        Dim Cn As System.Net.WebRequest
        Dim Strm As System.IO.Stream
        Dim srTR As StreamReader
        Dim r As XmlNode
        ' DoQuery leaves the cursor on the first row, so every field read before the item loop
        ' comes from that row.
        RSet.DoQuery(qStr_EINV)

        If RSet.RecordCount > 0 Then

            ' A row that already carries an Irn is refused before any request is made, so the same
            ' document is never posted a second time through this path.
            If RSet.Fields.Item("Irn").Value.ToString <> "" Then
                errMessage = "Irn already generated."
                Return False
            End If
            ' The URL comes from the Url_Gen column; an empty or malformed value makes New Uri
            ' throw before anything is sent.
            Cn = System.Net.WebRequest.Create(New Uri(RSet.Fields.Item("Url_Gen").Value.ToString))

            Cn.ContentType = "application/json"
            Cn.Method = "POST"
            ' Every header value comes from the first row. The Gstin header reuses the SGstin
            ' column, so the seller GSTIN in the body and the header always agree.
            Cn.Headers.Add("Ocp-Apim-Subscription-Key", RSet.Fields.Item("SubscriptionId").Value.ToString)
            Cn.Headers.Add("referenceno", RSet.Fields.Item("ReferenceNo").Value.ToString)
            Cn.Headers.Add("Gstin", RSet.Fields.Item("SGstin").Value.ToString)
            Cn.Headers.Add("sourcetype", "ERP")
            Cn.Headers.Add("outputtype", "xml")
            Cn.Headers.Add("Location", RSet.Fields.Item("Location").Value.ToString)
            Cn.Headers.Add("SignedValue", RSet.Fields.Item("SignedValue").Value.ToString)
            Cn.Headers.Add("ValueDetails", RSet.Fields.Item("ValueDetails").Value.ToString)


            ' The whole body is rebuilt on each call from the query, so the query's column names
            ' are the contract; a missing column makes Fields.Item throw.
            Dim eInv As New eInvoice.eInvoiceWrapper
            ' The IIf pattern turns an empty column into Nothing, which JsonConvert writes as null
            ' rather than an empty string. For example, an empty Version column gives
            ' "Version":null, and a value gives that text. IIf always evaluates both branches, so
            ' the column is read twice.
            eInv.Version = IIf(RSet.Fields.Item("Version").Value.ToString = "", Nothing, RSet.Fields.Item("Version").Value.ToString)
            eInv.Irn = IIf(RSet.Fields.Item("Irn").Value.ToString = "", Nothing, RSet.Fields.Item("Irn").Value.ToString)
            ' Transaction, document, seller, buyer, dispatch and shipping blocks are single
            ' objects filled from the first row only.
            Dim iTran As New eInvoice.TranDtls
            iTran.TaxSch = IIf(RSet.Fields.Item("TaxSch").Value.ToString = "", Nothing, RSet.Fields.Item("TaxSch").Value.ToString)
            iTran.SupTyp = IIf(RSet.Fields.Item("SupTyp").Value.ToString = "", Nothing, RSet.Fields.Item("SupTyp").Value.ToString)
            iTran.RegRev = IIf(RSet.Fields.Item("RegRev").Value.ToString = "", Nothing, RSet.Fields.Item("RegRev").Value.ToString)
            iTran.EcmGstin = IIf(RSet.Fields.Item("EcmGstin").Value.ToString = "", Nothing, RSet.Fields.Item("EcmGstin").Value.ToString)
            iTran.IgstOnIntra = IIf(RSet.Fields.Item("IgstOnIntra").Value.ToString = "", Nothing, RSet.Fields.Item("IgstOnIntra").Value.ToString)
            eInv.TranDtls = iTran

            Dim iDoc As New eInvoice.DocDtls
            iDoc.DocTyp = IIf(RSet.Fields.Item("DocTyp").Value.ToString = "", Nothing, RSet.Fields.Item("DocTyp").Value.ToString)
            iDoc.DocNo = IIf(RSet.Fields.Item("DocNo").Value.ToString = "", Nothing, RSet.Fields.Item("DocNo").Value.ToString)
            ' DocDt is sent exactly as the column's ToString returns it. The query has to supply
            ' the date already formatted as the text the service expects, because a real date
            ' value would be formatted with the current culture.
            iDoc.DocDt = IIf(RSet.Fields.Item("DocDt").Value.ToString = "", Nothing, RSet.Fields.Item("DocDt").Value.ToString)
            eInv.DocDtls = iDoc


            Dim iSeller As New eInvoice.SellerDtls
            iSeller.SGstin = IIf(RSet.Fields.Item("SGstin").Value.ToString = "", Nothing, RSet.Fields.Item("SGstin").Value.ToString)
            iSeller.SLglNm = IIf(RSet.Fields.Item("SLglNm").Value.ToString = "", Nothing, RSet.Fields.Item("SLglNm").Value.ToString)
            iSeller.STrdNm = IIf(RSet.Fields.Item("STrdNm").Value.ToString = "", Nothing, RSet.Fields.Item("STrdNm").Value.ToString)
            iSeller.SAddr1 = IIf(RSet.Fields.Item("SAddr1").Value.ToString = "", Nothing, RSet.Fields.Item("SAddr1").Value.ToString)
            iSeller.SAddr2 = IIf(RSet.Fields.Item("SAddr2").Value.ToString = "", Nothing, RSet.Fields.Item("SAddr2").Value.ToString)
            iSeller.SLoc = IIf(RSet.Fields.Item("SLoc").Value.ToString = "", Nothing, RSet.Fields.Item("SLoc").Value.ToString)
            iSeller.SPin = IIf(RSet.Fields.Item("SPin").Value.ToString = "", Nothing, RSet.Fields.Item("SPin").Value.ToString)
            iSeller.SStcd = IIf(RSet.Fields.Item("SStcd").Value.ToString = "", Nothing, RSet.Fields.Item("SStcd").Value.ToString)
            iSeller.SStname = IIf(RSet.Fields.Item("SStname").Value.ToString = "", Nothing, RSet.Fields.Item("SStname").Value.ToString)
            iSeller.SPh = IIf(RSet.Fields.Item("SPh").Value.ToString = "", Nothing, RSet.Fields.Item("SPh").Value.ToString)
            iSeller.SEm = IIf(RSet.Fields.Item("SEm").Value.ToString = "", Nothing, RSet.Fields.Item("SEm").Value.ToString)
            eInv.SellerDtls = iSeller


            ' The buyer block also carries BPos, which the seller block lacks, and the seller
            ' block carries SStname, which the buyer block lacks; the two classes are not
            ' interchangeable.
            Dim iBuyer As New eInvoice.BuyerDtls
            iBuyer.BGstin = IIf(RSet.Fields.Item("BGstin").Value.ToString = "", Nothing, RSet.Fields.Item("BGstin").Value.ToString)
            iBuyer.BLglNm = IIf(RSet.Fields.Item("BLglNm").Value.ToString = "", Nothing, RSet.Fields.Item("BLglNm").Value.ToString)
            iBuyer.BTrdNm = IIf(RSet.Fields.Item("BTrdNm").Value.ToString = "", Nothing, RSet.Fields.Item("BTrdNm").Value.ToString)
            iBuyer.BAddr1 = IIf(RSet.Fields.Item("BAddr1").Value.ToString = "", Nothing, RSet.Fields.Item("BAddr1").Value.ToString)
            iBuyer.BAddr2 = IIf(RSet.Fields.Item("BAddr2").Value.ToString = "", Nothing, RSet.Fields.Item("BAddr2").Value.ToString)
            iBuyer.BLoc = IIf(RSet.Fields.Item("BLoc").Value.ToString = "", Nothing, RSet.Fields.Item("BLoc").Value.ToString)
            iBuyer.BPin = IIf(RSet.Fields.Item("BPin").Value.ToString = "", Nothing, RSet.Fields.Item("BPin").Value.ToString)
            iBuyer.BStcd = IIf(RSet.Fields.Item("BStcd").Value.ToString = "", Nothing, RSet.Fields.Item("BStcd").Value.ToString)
            iBuyer.BPos = IIf(RSet.Fields.Item("BPos").Value.ToString = "", Nothing, RSet.Fields.Item("BPos").Value.ToString)
            iBuyer.BPh = IIf(RSet.Fields.Item("BPh").Value.ToString = "", Nothing, RSet.Fields.Item("BPh").Value.ToString)
            iBuyer.BEm = IIf(RSet.Fields.Item("BEm").Value.ToString = "", Nothing, RSet.Fields.Item("BEm").Value.ToString)
            eInv.BuyerDtls = iBuyer

            Dim iDispDtls As New eInvoice.DispDtls
            iDispDtls.DisTrdNm = IIf(RSet.Fields.Item("DisTrdNm").Value.ToString = "", Nothing, RSet.Fields.Item("DisTrdNm").Value.ToString)
            iDispDtls.DisAddr1 = IIf(RSet.Fields.Item("DisAddr1").Value.ToString = "", Nothing, RSet.Fields.Item("DisAddr1").Value.ToString)
            iDispDtls.DisAddr2 = IIf(RSet.Fields.Item("DisAddr2").Value.ToString = "", Nothing, RSet.Fields.Item("DisAddr2").Value.ToString)
            iDispDtls.DisLoc = IIf(RSet.Fields.Item("DisLoc").Value.ToString = "", Nothing, RSet.Fields.Item("DisLoc").Value.ToString)
            iDispDtls.DisPin = IIf(RSet.Fields.Item("DisPin").Value.ToString = "", Nothing, RSet.Fields.Item("DisPin").Value.ToString)
            iDispDtls.DisStcd = IIf(RSet.Fields.Item("DisStcd").Value.ToString = "", Nothing, RSet.Fields.Item("DisStcd").Value.ToString)
            eInv.DispDtls = iDispDtls

            Dim iShipDtls As New eInvoice.ShipDtls
            iShipDtls.ShipGstin = IIf(RSet.Fields.Item("ShipGstin").Value.ToString = "", Nothing, RSet.Fields.Item("ShipGstin").Value.ToString)
            iShipDtls.ShipLglNm = IIf(RSet.Fields.Item("ShipLglNm").Value.ToString = "", Nothing, RSet.Fields.Item("ShipLglNm").Value.ToString)
            iShipDtls.ShipTrdNm = IIf(RSet.Fields.Item("ShipTrdNm").Value.ToString = "", Nothing, RSet.Fields.Item("ShipTrdNm").Value.ToString)
            iShipDtls.ShipAddr1 = IIf(RSet.Fields.Item("ShipAddr1").Value.ToString = "", Nothing, RSet.Fields.Item("ShipAddr1").Value.ToString)
            iShipDtls.ShipAddr2 = IIf(RSet.Fields.Item("ShipAddr2").Value.ToString = "", Nothing, RSet.Fields.Item("ShipAddr2").Value.ToString)
            iShipDtls.ShipLoc = IIf(RSet.Fields.Item("ShipLoc").Value.ToString = "", Nothing, RSet.Fields.Item("ShipLoc").Value.ToString)
            iShipDtls.ShipPin = IIf(RSet.Fields.Item("ShipPin").Value.ToString = "", Nothing, RSet.Fields.Item("ShipPin").Value.ToString)
            iShipDtls.ShipStcd = IIf(RSet.Fields.Item("ShipStcd").Value.ToString = "", Nothing, RSet.Fields.Item("ShipStcd").Value.ToString)
            eInv.ShipDtls = iShipDtls

            ' Item lines grow one row at a time. SlNo is a running counter starting at 1 and does
            ' not come from the query, so three rows give serial numbers 1, 2 and 3 whatever order
            ' the query returns.
            Dim iItemLists() As eInvoice.ItemList = {}
            Dim itmCount As Integer = 1
            ' Every row of the query is treated as an item line, so the query must return exactly
            ' one row per line, with the header and total columns repeated on each.
            Do Until RSet.EoF
                ' ReDim with the current Length as the new upper bound adds one slot. From the
                ' empty array, Length 0 gives one element at index 0, and the next pass gives two
                ' with the newest at index 1.
                ReDim Preserve iItemLists(iItemLists.Length)
                iItemLists(iItemLists.Length - 1) = New eInvoice.ItemList
                ' SlNo is a String field, so the Integer counter is stored as text, for example
                ' "1".
                iItemLists(iItemLists.Length - 1).SlNo = itmCount
                itmCount += 1
                iItemLists(iItemLists.Length - 1).PrdDesc = IIf(RSet.Fields.Item("PrdDesc").Value.ToString = "", Nothing, RSet.Fields.Item("PrdDesc").Value.ToString)
                iItemLists(iItemLists.Length - 1).IsServc = IIf(RSet.Fields.Item("IsServc").Value.ToString = "", Nothing, RSet.Fields.Item("IsServc").Value.ToString)
                iItemLists(iItemLists.Length - 1).HsnCd = IIf(RSet.Fields.Item("HsnCd").Value.ToString = "", Nothing, RSet.Fields.Item("HsnCd").Value.ToString)
                iItemLists(iItemLists.Length - 1).Barcde = IIf(RSet.Fields.Item("Barcde").Value.ToString = "", Nothing, RSet.Fields.Item("Barcde").Value.ToString)

                ' Each item gets its own batch block, built from the same row's BchNm, BchExpDt
                ' and BchWrDt columns.
                Dim ieBchDtls As New eInvoice.BchDtls
                ieBchDtls.BchNm = IIf(RSet.Fields.Item("BchNm").Value.ToString = "", Nothing, RSet.Fields.Item("BchNm").Value.ToString)
                ieBchDtls.BchExpDt = IIf(RSet.Fields.Item("BchExpDt").Value.ToString = "", Nothing, RSet.Fields.Item("BchExpDt").Value.ToString)
                ieBchDtls.BchWrDt = IIf(RSet.Fields.Item("BchWrDt").Value.ToString = "", Nothing, RSet.Fields.Item("BchWrDt").Value.ToString)
                iItemLists(iItemLists.Length - 1).BchDtls = ieBchDtls
                ' Numeric columns go through CDbl on their text. An empty value throws
                ' InvalidCastException and aborts the whole call, and the text is parsed with the
                ' current culture's decimal separator.
                iItemLists(iItemLists.Length - 1).Qty = CDbl(RSet.Fields.Item("Qty").Value.ToString)
                iItemLists(iItemLists.Length - 1).FreeQty = CDbl(RSet.Fields.Item("FreeQty").Value.ToString)
                iItemLists(iItemLists.Length - 1).Unit = IIf(RSet.Fields.Item("Unit").Value.ToString = "", Nothing, RSet.Fields.Item("Unit").Value.ToString)
                iItemLists(iItemLists.Length - 1).UnitPrice = CDbl(RSet.Fields.Item("UnitPrice").Value.ToString)
                iItemLists(iItemLists.Length - 1).TotAmt = CDbl(RSet.Fields.Item("TotAmt").Value.ToString)
                iItemLists(iItemLists.Length - 1).Discount = CDbl(RSet.Fields.Item("Discount").Value.ToString)
                iItemLists(iItemLists.Length - 1).PreTaxVal = CDbl(RSet.Fields.Item("PreTaxVal").Value.ToString)
                iItemLists(iItemLists.Length - 1).AssAmt = CDbl(RSet.Fields.Item("AssAmt").Value.ToString)
                iItemLists(iItemLists.Length - 1).GstRt = CDbl(RSet.Fields.Item("GstRt").Value.ToString)
                iItemLists(iItemLists.Length - 1).IgstAmt = CDbl(RSet.Fields.Item("IgstAmt").Value.ToString)
                iItemLists(iItemLists.Length - 1).CgstAmt = CDbl(RSet.Fields.Item("CgstAmt").Value.ToString)
                iItemLists(iItemLists.Length - 1).SgstAmt = CDbl(RSet.Fields.Item("SgstAmt").Value.ToString)
                iItemLists(iItemLists.Length - 1).CesRt = CDbl(RSet.Fields.Item("CesRt").Value.ToString)
                iItemLists(iItemLists.Length - 1).CesAmt = CDbl(RSet.Fields.Item("CesAmt").Value.ToString)
                iItemLists(iItemLists.Length - 1).CesNonAdvlAmt = CDbl(RSet.Fields.Item("CesNonAdvlAmt").Value.ToString)
                iItemLists(iItemLists.Length - 1).StateCesRt = CDbl(RSet.Fields.Item("StateCesRt").Value.ToString)
                iItemLists(iItemLists.Length - 1).StateCesAmt = CDbl(RSet.Fields.Item("StateCesAmt").Value.ToString)
                iItemLists(iItemLists.Length - 1).StateCesNonAdvlAmt = CDbl(RSet.Fields.Item("StateCesNonAdvlAmt").Value.ToString)
                iItemLists(iItemLists.Length - 1).OthChrg = CDbl(RSet.Fields.Item("OthChrg").Value.ToString)
                iItemLists(iItemLists.Length - 1).TotItemVal = CDbl(RSet.Fields.Item("TotItemVal").Value.ToString)
                ' These reference columns use the same empty-to-null rule as the header fields,
                ' unlike the numeric columns above.
                iItemLists(iItemLists.Length - 1).OrdLineRef = IIf(RSet.Fields.Item("OrdLineRef").Value.ToString = "", Nothing, RSet.Fields.Item("OrdLineRef").Value.ToString)
                iItemLists(iItemLists.Length - 1).OrgCntry = IIf(RSet.Fields.Item("OrgCntry").Value.ToString = "", Nothing, RSet.Fields.Item("OrgCntry").Value.ToString)
                iItemLists(iItemLists.Length - 1).PrdSlNo = IIf(RSet.Fields.Item("PrdSlNo").Value.ToString = "", Nothing, RSet.Fields.Item("PrdSlNo").Value.ToString)

                ' Every item always gets exactly one attribute entry with both fields Nothing, so
                ' the JSON carries an AttribDtls array holding a single object of nulls.
                Dim iAttribDtls() As eInvoice.AttribDtls = {}
                ReDim Preserve iAttribDtls(iAttribDtls.Length)
                iAttribDtls(iAttribDtls.Length - 1) = New eInvoice.AttribDtls
                iAttribDtls(iAttribDtls.Length - 1).AttNm = Nothing
                iAttribDtls(iAttribDtls.Length - 1).AttVal = Nothing
                iItemLists(iItemLists.Length - 1).AttribDtls = iAttribDtls

                ' After the last row MoveNext sets EoF, which ends the loop with the cursor past
                ' the data.
                RSet.MoveNext()
            Loop

            eInv.ItemList = iItemLists
            ' The loop left the cursor at EoF. Moving back to the first row is required before
            ' reading the total, payment, reference and export columns below, because Fields
            ' cannot be read at that position.
            RSet.MoveFirst()
            Dim iValDtls As New eInvoice.ValDtls
            ' Totals are taken from the first row only and are not summed from the item lines, so
            ' the query must supply them already computed.
            iValDtls.TotAssVal = CDbl(RSet.Fields.Item("TotAssVal").Value.ToString)
            iValDtls.TotCgstVal = CDbl(RSet.Fields.Item("TotCgstVal").Value.ToString)
            iValDtls.TotSgstVal = CDbl(RSet.Fields.Item("TotSgstVal").Value.ToString)
            iValDtls.TotIgstVal = CDbl(RSet.Fields.Item("TotIgstVal").Value.ToString)
            iValDtls.TotCesVal = CDbl(RSet.Fields.Item("TotCesVal").Value.ToString)
            iValDtls.TotStCesVal = CDbl(RSet.Fields.Item("TotStCesVal").Value.ToString)
            iValDtls.TotDiscount = CDbl(RSet.Fields.Item("TotDiscount").Value.ToString)
            iValDtls.TotOthChrg = CDbl(RSet.Fields.Item("TotOthChrg").Value.ToString)
            iValDtls.TotRndOffAmt = CDbl(RSet.Fields.Item("TotRndOffAmt").Value.ToString)
            iValDtls.TotInvVal = CDbl(RSet.Fields.Item("TotInvval").Value.ToString)
            iValDtls.TotInvValFc = CDbl(RSet.Fields.Item("TotInvValFc").Value.ToString)
            eInv.ValDtls = iValDtls

            ' Payment, reference, additional-document, export and e-way bill blocks are all read
            ' from the first row.
            Dim iPayDtls As New eInvoice.PayDtls
            iPayDtls.PayNm = IIf(RSet.Fields.Item("PayNm").Value.ToString = "", Nothing, RSet.Fields.Item("PayNm").Value.ToString)
            iPayDtls.PayAccDet = IIf(RSet.Fields.Item("PayAccDet").Value.ToString = "", Nothing, RSet.Fields.Item("PayAccDet").Value.ToString)
            iPayDtls.PayMode = IIf(RSet.Fields.Item("PayMode").Value.ToString = "", Nothing, RSet.Fields.Item("PayMode").Value.ToString)
            iPayDtls.PayFinInsBr = IIf(RSet.Fields.Item("PayFinInsBr").Value.ToString = "", Nothing, RSet.Fields.Item("PayFinInsBr").Value.ToString)
            iPayDtls.PayTerm = IIf(RSet.Fields.Item("PayTerm").Value.ToString = "", Nothing, RSet.Fields.Item("PayTerm").Value.ToString)
            iPayDtls.PayInstr = IIf(RSet.Fields.Item("PayInstr").Value.ToString = "", Nothing, RSet.Fields.Item("PayInstr").Value.ToString)
            iPayDtls.PayCrTrn = IIf(RSet.Fields.Item("PayCrTrn").Value.ToString = "", Nothing, RSet.Fields.Item("PayCrTrn").Value.ToString)
            iPayDtls.PayDirDr = IIf(RSet.Fields.Item("PayDirDr").Value.ToString = "", Nothing, RSet.Fields.Item("PayDirDr").Value.ToString)
            ' These three payment fields skip the IIf step. An empty column is therefore sent as
            ' an empty string rather than null, and the amounts stay text because PayDtls declares
            ' them as String.
            iPayDtls.PayCrDay = RSet.Fields.Item("PayCrDay").Value.ToString
            iPayDtls.PayPaidAmt = RSet.Fields.Item("PayPaidAmt").Value.ToString
            iPayDtls.PayPaymtDue = RSet.Fields.Item("PayPaymtDue").Value.ToString
            eInv.PayDtls = iPayDtls


            ' RefInvRm, the period block and the two single-entry arrays built below are all
            ' attached to this one RefDtls before it is set on the wrapper.
            Dim iRefDtls As New eInvoice.RefDtls

            iRefDtls.RefInvRm = IIf(RSet.Fields.Item("RefInvRm").Value.ToString = "", Nothing, RSet.Fields.Item("RefInvRm").Value.ToString)


            ' Both period dates are sent as the column's text, or null when empty.
            Dim iDocPerdDtls As New eInvoice.DocPerdDtls
            iDocPerdDtls.RefInvStDt = IIf(RSet.Fields.Item("RefInvStDt").Value.ToString = "", Nothing, RSet.Fields.Item("RefInvStDt").Value.ToString)
            iDocPerdDtls.RefInvEndDt = IIf(RSet.Fields.Item("RefInvEndDt").Value.ToString = "", Nothing, RSet.Fields.Item("RefInvEndDt").Value.ToString)
            iRefDtls.DocPerdDtls = iDocPerdDtls

            ' The preceding-document and contract blocks are arrays, but each is always built with
            ' exactly one element from the first row.
            Dim iPrecDocDtls() As eInvoice.PrecDocDtls = {}
            ReDim Preserve iPrecDocDtls(iPrecDocDtls.Length)
            iPrecDocDtls(iPrecDocDtls.Length - 1) = New eInvoice.PrecDocDtls
            iPrecDocDtls(iPrecDocDtls.Length - 1).InvNo = IIf(RSet.Fields.Item("InvNo").Value.ToString = "", Nothing, RSet.Fields.Item("InvNo").Value.ToString)
            iPrecDocDtls(iPrecDocDtls.Length - 1).InvDt = IIf(RSet.Fields.Item("InvDt").Value.ToString = "", Nothing, RSet.Fields.Item("InvDt").Value.ToString)
            iPrecDocDtls(iPrecDocDtls.Length - 1).OthRefNo = IIf(RSet.Fields.Item("OthRefNo").Value.ToString = "", Nothing, RSet.Fields.Item("OthRefNo").Value.ToString)
            iRefDtls.PrecDocDtls = iPrecDocDtls

            Dim iControDtls() As eInvoice.ContrDtls = {}
            ReDim Preserve iControDtls(iControDtls.Length)
            iControDtls(iControDtls.Length - 1) = New eInvoice.ContrDtls
            iControDtls(iControDtls.Length - 1).RecAdvRefr = IIf(RSet.Fields.Item("RecAdvRefr").Value.ToString = "", Nothing, RSet.Fields.Item("RecAdvRefr").Value.ToString)
            iControDtls(iControDtls.Length - 1).RecAdvDt = IIf(RSet.Fields.Item("RecAdvDt").Value.ToString = "", Nothing, RSet.Fields.Item("RecAdvDt").Value.ToString)
            iControDtls(iControDtls.Length - 1).TendRefr = IIf(RSet.Fields.Item("TendRefr").Value.ToString = "", Nothing, RSet.Fields.Item("TendRefr").Value.ToString)
            iControDtls(iControDtls.Length - 1).ContrRefr = IIf(RSet.Fields.Item("ContrRefr").Value.ToString = "", Nothing, RSet.Fields.Item("ContrRefr").Value.ToString)
            iControDtls(iControDtls.Length - 1).ExtRefr = IIf(RSet.Fields.Item("ExtRefr").Value.ToString = "", Nothing, RSet.Fields.Item("ExtRefr").Value.ToString)
            iControDtls(iControDtls.Length - 1).ProjRefr = IIf(RSet.Fields.Item("ProjRefr").Value.ToString = "", Nothing, RSet.Fields.Item("ProjRefr").Value.ToString)
            iControDtls(iControDtls.Length - 1).PORefr = IIf(RSet.Fields.Item("PORefr").Value.ToString = "", Nothing, RSet.Fields.Item("PORefr").Value.ToString)
            iControDtls(iControDtls.Length - 1).PORefDt = IIf(RSet.Fields.Item("PORefDt").Value.ToString = "", Nothing, RSet.Fields.Item("PORefDt").Value.ToString)
            iRefDtls.ContrDtls = iControDtls
            eInv.RefDtls = iRefDtls

            ' Additional documents are likewise always a one-element array.
            Dim iAddlDocDtls() As eInvoice.AddlDocDtls = {}
            ReDim Preserve iAddlDocDtls(iAddlDocDtls.Length)
            iAddlDocDtls(iAddlDocDtls.Length - 1) = New eInvoice.AddlDocDtls
            iAddlDocDtls(iAddlDocDtls.Length - 1).Url = IIf(RSet.Fields.Item("Url").Value.ToString = "", Nothing, RSet.Fields.Item("Url").Value.ToString)
            iAddlDocDtls(iAddlDocDtls.Length - 1).Docs = IIf(RSet.Fields.Item("Docs").Value.ToString = "", Nothing, RSet.Fields.Item("Docs").Value.ToString)
            iAddlDocDtls(iAddlDocDtls.Length - 1).InfoDtls = IIf(RSet.Fields.Item("InfoDtls").Value.ToString = "", Nothing, RSet.Fields.Item("InfoDtls").Value.ToString)
            eInv.AddlDocDtls = iAddlDocDtls


            Dim iExpDtls As New eInvoice.ExpDtls
            iExpDtls.ExpShipBNo = IIf(RSet.Fields.Item("ExpShipBNo").Value.ToString = "", Nothing, RSet.Fields.Item("ExpShipBNo").Value.ToString)
            iExpDtls.ExpShipBDt = IIf(RSet.Fields.Item("ExpShipBDt").Value.ToString = "", Nothing, RSet.Fields.Item("ExpShipBDt").Value.ToString)
            iExpDtls.ExpPort = IIf(RSet.Fields.Item("ExpPort").Value.ToString = "", Nothing, RSet.Fields.Item("ExpPort").Value.ToString)
            iExpDtls.ExpRefClm = IIf(RSet.Fields.Item("ExpRefClm").Value.ToString = "", Nothing, RSet.Fields.Item("ExpRefClm").Value.ToString)
            iExpDtls.ExpForCur = IIf(RSet.Fields.Item("ExpForCur").Value.ToString = "", Nothing, RSet.Fields.Item("ExpForCur").Value.ToString)
            iExpDtls.ExpCntCode = IIf(RSet.Fields.Item("ExpCntCode").Value.ToString = "", Nothing, RSet.Fields.Item("ExpCntCode").Value.ToString)
            ' ExpDuty is a Double, so IIf's Nothing for an empty column becomes 0, and non-empty
            ' text is converted to a number. An empty column gives 0 and "12.5" gives 12.5, while
            ' text that is not a number throws.
            iExpDtls.ExpDuty = IIf(RSet.Fields.Item("ExpDuty").Value.ToString = "", Nothing, RSet.Fields.Item("ExpDuty").Value.ToString)
            eInv.ExpDtls = iExpDtls

            ' The e-way bill details use the same transport columns that eWaybillonIRN reads, so
            ' one query shape can serve both calls.
            Dim iEwbDtls As New eInvoice.EwbDtls
            iEwbDtls.TransId = IIf(RSet.Fields.Item("TransId").Value.ToString = "", Nothing, RSet.Fields.Item("TransId").Value.ToString)
            iEwbDtls.TransName = IIf(RSet.Fields.Item("TransName").Value.ToString = "", Nothing, RSet.Fields.Item("TransName").Value.ToString)
            iEwbDtls.TransMode = IIf(RSet.Fields.Item("TransMode").Value.ToString = "", Nothing, RSet.Fields.Item("TransMode").Value.ToString)
            ' Distance is declared as String, so it is sent as text, or null when the column is
            ' empty.
            iEwbDtls.Distance = IIf(RSet.Fields.Item("Distance").Value.ToString = "", Nothing, RSet.Fields.Item("Distance").Value.ToString)
            iEwbDtls.TransDocNo = IIf(RSet.Fields.Item("TransDocNo").Value.ToString = "", Nothing, RSet.Fields.Item("TransDocNo").Value.ToString)
            iEwbDtls.TransDocDt = IIf(RSet.Fields.Item("TransDocDt").Value.ToString = "", Nothing, RSet.Fields.Item("TransDocDt").Value.ToString)
            iEwbDtls.VehNo = IIf(RSet.Fields.Item("VehNo").Value.ToString = "", Nothing, RSet.Fields.Item("VehNo").Value.ToString)
            iEwbDtls.VehType = IIf(RSet.Fields.Item("VehType").Value.ToString = "", Nothing, RSet.Fields.Item("VehType").Value.ToString)
            eInv.EwbDtls = iEwbDtls

            ' JsonConvert uses the public field names of the classes as property names and writes
            ' Nothing members as null, so renaming a field changes the wire format.
            Dim eIv = JsonConvert.SerializeObject(eInv)

            If eIv <> "" Then
                ' ContentLength is the UTF-8 byte count, not the character count, so a non-ASCII
                ' name such as "é" counts two bytes; using the string length would truncate the
                ' body.
                Dim postData As Byte() = Encoding.UTF8.GetBytes(eIv)
                Cn.ContentLength = postData.Length
                Strm = Cn.GetRequestStream
                Strm.Write(postData, 0, postData.Length)
                Strm.Close()
            End If

            ' GetResponse sends the request and waits. For an HTTP URL, a non-success status
            ' raises WebException, which leaves this function uncaught.
            Strm = Cn.GetResponse.GetResponseStream
            srTR = New StreamReader(Strm)
            Try
                ' DeserializeXmlNode needs a JSON object with a single root property to form a
                ' valid XML document, and throws otherwise. The XPath "//Name" lookups below then
                ' match the first element of that name anywhere in the tree.
                r = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(srTR.ReadToEnd)
            Finally
                srTR.Close()
                Strm.Close()
            End Try


            ' The reply must contain a Status element. SelectSingleNode returns Nothing when it is
            ' absent, and reading InnerText then throws out of the function.
            If r.SelectSingleNode("//Status").InnerText = "ACT" Then
                Status = r.SelectSingleNode("//Status").InnerText
                AckNo = r.SelectSingleNode("//AckNo").InnerText
                ' AckDt is parsed by getDateTime, so the reply must give it as year-month-day
                ' hour:minute:second separated by "-", a space and ":".
                AckDt = getDateTime(r.SelectSingleNode("//AckDt").InnerText)
                Irn = r.SelectSingleNode("//Irn").InnerText
                SignedInvoice = r.SelectSingleNode("//SignedInvoice").InnerText
                SignedQRCode = r.SelectSingleNode("//SignedQRCode").InnerText
                ' The e-way bill fields and info are optional in the reply. A missing node throws
                ' NullReferenceException, which is swallowed, and the ByRef argument keeps
                ' whatever value the caller passed in.
                Try
                    eWaybillno = r.SelectSingleNode("//EwbNo").InnerText
                Catch ex As Exception

                End Try
                Try
                    ' Unlike AckDt, the e-way bill dates are assigned from text by implicit
                    ' conversion, which follows the current culture's date rules; unparsable text
                    ' throws and is ignored here.
                    eWaybillDate = r.SelectSingleNode("//EwbDt").InnerText
                Catch ex As Exception

                End Try
                Try
                    eWaybillValidTill = r.SelectSingleNode("//EwbValidTill").InnerText
                Catch ex As Exception

                End Try
                Try
                    ' XPath names are case-sensitive, so this matches only a lowercase info
                    ' element.
                    info = r.SelectSingleNode("//info").InnerText
                Catch ex As Exception

                End Try


                ' errMessage is also set on success, so callers can show it in both cases.
                errMessage = "Irn # " & Irn & " generated. "
                Return True
            Else

                ' An ErrorCode of 2150, or an ErrorCode element with no text, leads to a lookup of
                ' the existing record. A reply without ErrorCode skips this branch because AndAlso
                ' stops before InnerText is read.
                If r.SelectSingleNode("//ErrorCode") IsNot Nothing AndAlso (r.SelectSingleNode("//ErrorCode").InnerText = "2150" Or r.SelectSingleNode("//ErrorCode").InnerText = "") Then
                    Try
                        ' The Irn comes from the error reply, and FromIRn True makes GETeInvoiced
                        ' build its URL from it rather than from the recordset.
                        Irn = r.SelectSingleNode("//Irn").InnerText
                        ' On this path Status, AckNo and the other outputs come from the lookup,
                        ' and errMessage is left untouched. Any exception, such as a missing Irn
                        ' node or a failed request, is swallowed and the code falls through to the
                        ' error text below.
                        GETeInvoiced(RSet, Status, AckNo, AckDt, Irn, SignedInvoice, SignedQRCode, eWaybillno, eWaybillDate, eWaybillValidTill, info, True)
                        Return True
                    Catch ex As Exception

                    End Try
                End If

                ' ErrorMessage wins over ErrorCode. When neither exists errMessage keeps the
                ' caller's value, and info is whatever the caller passed because this branch never
                ' sets it.
                If r.SelectSingleNode("//ErrorMessage") IsNot Nothing Then
                    errMessage = r.SelectSingleNode("//ErrorMessage").InnerText & " " & info
                ElseIf r.SelectSingleNode("//ErrorCode") IsNot Nothing Then
                    errMessage = r.SelectSingleNode("//ErrorCode").InnerText & " " & info
                End If

                Return False

            End If
        Else
            ' No rows returns False without touching errMessage, unlike eWaybillonIRN.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Fetches an existing record with a GET and fills the ByRef outputs from the reply. Errors are
    ''' not caught here; both callers wrap the call in Try, and the Irn output is never reassigned.
    ''' </summary>
    Private Sub GETeInvoiced(ByVal pSet As SAPbobsCOM.Recordset, ByRef Status As String, ByRef AckNo As String, ByRef AckDt As DateTime, ByRef Irn As String, ByRef SignedInvoice As String, ByRef SignedQRCode As String, ByRef eWaybillno As String, ByRef eWaybillDate As Date, ByRef eWaybillValidTill As Date, ByRef info As String, ByVal FromIRn As Boolean)

        ' The caller may have left the cursor anywhere, so it is reset before the URL and header
        ' columns are read.
        pSet.MoveFirst()
        Dim Cn As System.Net.WebRequest
        If FromIRn = True Then
            ' The Irn is appended straight to Url_GET with no separator or encoding. A Url_GET
            ' ending in "/irn/" plus "abc" gives ".../irn/abc", so any separator must already be
            ' part of the column value.
            Cn = System.Net.WebRequest.Create(New Uri(pSet.Fields.Item("Url_GET").Value.ToString & Irn.ToString))
        Else
            ' With FromIRn False the Irn column of the recordset is used, even if the caller holds
            ' a different Irn in the ByRef argument.
            Cn = System.Net.WebRequest.Create(New Uri(pSet.Fields.Item("Url_GET").Value.ToString & pSet.Fields.Item("Irn").Value.ToString))
        End If

        ' Same header set as the POST except that ValueDetails is not sent; no body is written, so
        ' ContentType only describes the request.
        Cn.ContentType = "application/json"
        Cn.Method = "GET"
        Cn.Headers.Add("Ocp-Apim-Subscription-Key", pSet.Fields.Item("SubscriptionId").Value.ToString)
        Cn.Headers.Add("referenceno", pSet.Fields.Item("ReferenceNo").Value.ToString)
        Cn.Headers.Add("Gstin", pSet.Fields.Item("SGstin").Value.ToString)
        Cn.Headers.Add("sourcetype", "ERP")
        Cn.Headers.Add("outputtype", "xml")
        Cn.Headers.Add("Location", pSet.Fields.Item("Location").Value.ToString)
        Cn.Headers.Add("SignedValue", pSet.Fields.Item("SignedValue").Value.ToString)


        ' GetResponse both sends the GET and waits for the reply; HTTP errors surface as
        ' WebException to the caller's Try.
        Dim Strm As System.IO.Stream = Cn.GetResponse.GetResponseStream
        Dim srTR As StreamReader = New StreamReader(Strm)
        Dim r As XmlNode
        Try
            r = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(srTR.ReadToEnd)
            ' Some replies carry the record as a JSON string inside a data element. That text is
            ' parsed a second time under the root name ResponseData, which also accepts objects
            ' with several top-level properties, and the fields below are then read from the inner
            ' document.
            If r.SelectSingleNode("//data") IsNot Nothing Then
                r = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(r.SelectSingleNode("//data").InnerText, "ResponseData")
            End If
        Finally
            srTR.Close()
            Strm.Close()
        End Try


        ' Status, AckNo, AckDt and both signed values are required here; a missing one throws to
        ' the caller.
        Status = r.SelectSingleNode("//Status").InnerText
        AckNo = r.SelectSingleNode("//AckNo").InnerText
        AckDt = getDateTime(r.SelectSingleNode("//AckDt").InnerText)
        SignedInvoice = r.SelectSingleNode("//SignedInvoice").InnerText
        SignedQRCode = r.SelectSingleNode("//SignedQRCode").InnerText
        ' The e-way bill fields are optional and keep the caller's values when absent. Both dates
        ' use implicit, culture-dependent conversion, not getDateTime.
        Try
            eWaybillno = r.SelectSingleNode("//EwbNo").InnerText
        Catch ex As Exception

        End Try
        Try
            eWaybillDate = r.SelectSingleNode("//EwbDt").InnerText
        Catch ex As Exception

        End Try
        Try
            eWaybillValidTill = r.SelectSingleNode("//EwbValidTill").InnerText
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Requests an e-way bill against an existing Irn, with the body built only from the first row.
    ''' A non-empty EwbNo in the reply means success. An ErrorCode of 4002, or an empty one, leads
    ''' to a GETeInvoiced lookup using the recordset Irn. No rows sets errMessage to "No record
    ''' found." and returns False.
    ''' </summary>
    Public Function eWaybillonIRN(ByRef rSet As SAPbobsCOM.Recordset, ByVal qStr_EINV As String, ByRef Status As String, ByRef AckNo As String, ByRef AckDt As DateTime, ByRef Irn As String, ByRef SignedInvoice As String, ByRef SignedQRCode As String, ByRef eWaybillno As String, ByRef eWaybillDate As Date, ByRef eWaybillValidTill As Date, ByRef info As String, ByRef errMessage As String) As Boolean

        Dim Cn As System.Net.WebRequest
        Dim Strm As System.IO.Stream
        Dim srTR As StreamReader
        Dim r As XmlNode
        rSet.DoQuery(qStr_EINV)

        If rSet.RecordCount > 0 Then
            ' This function takes its URL from the Url column, not from Url_Gen or Url_Cancel.
            Cn = System.Net.WebRequest.Create(New Uri(rSet.Fields.Item("Url").Value.ToString))

            Cn.ContentType = "application/json"
            Cn.Method = "POST"
            Cn.Headers.Add("Ocp-Apim-Subscription-Key", rSet.Fields.Item("SubscriptionId").Value.ToString)
            Cn.Headers.Add("referenceno", rSet.Fields.Item("ReferenceNo").Value.ToString)
            Cn.Headers.Add("Gstin", rSet.Fields.Item("SGstin").Value.ToString)
            Cn.Headers.Add("sourcetype", "ERP")
            Cn.Headers.Add("outputtype", "xml")
            Cn.Headers.Add("Location", rSet.Fields.Item("Location").Value.ToString)
            ' ShipDisp is sent both as a header and as the switch for the ship block below.
            Cn.Headers.Add("ShipDisp", rSet.Fields.Item("ShipDisp").Value.ToString)

            Dim ewei As New eInvoice.eInvoiceWrapperWayBill
            ewei.Irn = IIf(rSet.Fields.Item("Irn").Value.ToString = "", Nothing, rSet.Fields.Item("Irn").Value.ToString)
            ewei.TransId = IIf(rSet.Fields.Item("TransId").Value.ToString = "", Nothing, rSet.Fields.Item("TransId").Value.ToString)
            ewei.TransMode = IIf(rSet.Fields.Item("TransMode").Value.ToString = "", Nothing, rSet.Fields.Item("TransMode").Value.ToString)
            ewei.TransDocNo = IIf(rSet.Fields.Item("TransDocNo").Value.ToString = "", Nothing, rSet.Fields.Item("TransDocNo").Value.ToString)
            ewei.TransDocDt = IIf(rSet.Fields.Item("TransDocDt").Value.ToString = "", Nothing, rSet.Fields.Item("TransDocDt").Value.ToString)
            ewei.VehNo = IIf(rSet.Fields.Item("VehNo").Value.ToString = "", Nothing, rSet.Fields.Item("VehNo").Value.ToString)
            ewei.Distance = IIf(rSet.Fields.Item("Distance").Value.ToString = "", Nothing, rSet.Fields.Item("Distance").Value.ToString)
            ewei.VehType = IIf(rSet.Fields.Item("VehType").Value.ToString = "", Nothing, rSet.Fields.Item("VehType").Value.ToString)
            ewei.TransName = IIf(rSet.Fields.Item("TransName").Value.ToString = "", Nothing, rSet.Fields.Item("TransName").Value.ToString)

            ' The ship block is attached only when ShipDisp is exactly "Y". Any other value,
            ' including "y", leaves ExpShipDtls Nothing, which is serialised as null.
            If rSet.Fields.Item("ShipDisp").Value.ToString = "Y" Then
                Dim em As New eInvoice.WayBillExpShipDtls
                em.Addr1 = IIf(rSet.Fields.Item("eAddr1").Value.ToString = "", Nothing, rSet.Fields.Item("eAddr1").Value.ToString)
                em.Addr2 = IIf(rSet.Fields.Item("eAddr2").Value.ToString = "", Nothing, rSet.Fields.Item("eAddr2").Value.ToString)
                em.Loc = IIf(rSet.Fields.Item("eLoc").Value.ToString = "", Nothing, rSet.Fields.Item("eLoc").Value.ToString)
                em.Pin = IIf(rSet.Fields.Item("ePin").Value.ToString = "", Nothing, rSet.Fields.Item("ePin").Value.ToString)
                em.Stcd = IIf(rSet.Fields.Item("eStcd").Value.ToString = "", Nothing, rSet.Fields.Item("eStcd").Value.ToString)

                ewei.ExpShipDtls = em
            End If

            ' The dispatch block is switched by a column named DispDtls and reads the d-prefixed
            ' columns, just as the ship block reads the e-prefixed ones.
            If rSet.Fields.Item("DispDtls").Value.ToString = "Y" Then
                Dim dm As New eInvoice.WayBillDispDtls
                dm.Nm = IIf(rSet.Fields.Item("dNm").Value.ToString = "", Nothing, rSet.Fields.Item("dNm").Value.ToString)
                dm.Addr1 = IIf(rSet.Fields.Item("dAddr1").Value.ToString = "", Nothing, rSet.Fields.Item("dAddr1").Value.ToString)
                dm.Addr2 = IIf(rSet.Fields.Item("dAddr2").Value.ToString = "", Nothing, rSet.Fields.Item("dAddr2").Value.ToString)
                dm.Loc = IIf(rSet.Fields.Item("dLoc").Value.ToString = "", Nothing, rSet.Fields.Item("dLoc").Value.ToString)
                dm.Pin = IIf(rSet.Fields.Item("dPin").Value.ToString = "", Nothing, rSet.Fields.Item("dPin").Value.ToString)
                dm.Stcd = IIf(rSet.Fields.Item("dStcd").Value.ToString = "", Nothing, rSet.Fields.Item("dStcd").Value.ToString)
                ewei.DispDtls = dm
            End If

            ' Body length and encoding follow the same UTF-8 byte-count rule as POSTeInvoice.
            Dim eIv = JsonConvert.SerializeObject(ewei)

            If eIv <> "" Then
                Dim postData As Byte() = Encoding.UTF8.GetBytes(eIv)
                Cn.ContentLength = postData.Length
                Strm = Cn.GetRequestStream
                Strm.Write(postData, 0, postData.Length)
                Strm.Close()
            End If



            ' HTTP errors from GetResponse are not caught and leave the function as WebException.
            Strm = Cn.GetResponse.GetResponseStream
            srTR = New StreamReader(Strm)
            Try
                r = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(srTR.ReadToEnd)
            Finally
                srTR.Close()
                Strm.Close()
            End Try

            srTR.Close()
            Strm.Close()

            ' The outer Try exists because a reply with no EwbNo element makes InnerText throw.
            ' That case lands in the Catch below, which repeats the error handling.
            Try
                ' An empty EwbNo goes to the error branch, while a missing EwbNo goes to the
                ' Catch.
                If r.SelectSingleNode("//EwbNo").InnerText <> "" Then
                    eWaybillno = r.SelectSingleNode("//EwbNo").InnerText
                    ' EwbDt is required on success and parsed with getDateTime. If it is missing
                    ' or malformed the exception jumps to the Catch, even though eWaybillno is
                    ' already set.
                    eWaybillDate = getDateTime(r.SelectSingleNode("//EwbDt").InnerText)
                    Try
                        ' EwbValidTill is optional; when it is absent or malformed the caller's
                        ' value is kept.
                        eWaybillValidTill = getDateTime(r.SelectSingleNode("//EwbValidTill").InnerText)
                    Catch ex As Exception

                    End Try


                    errMessage = "EwbNo # " & eWaybillno & " Generated. "
                    Return True
                Else
                    ' An ErrorCode of 4002, or an ErrorCode element with no text, leads to a
                    ' lookup of the existing record; the code is compared as text.
                    If r.SelectSingleNode("//ErrorCode") IsNot Nothing AndAlso (r.SelectSingleNode("//ErrorCode").InnerText = "4002" Or r.SelectSingleNode("//ErrorCode").InnerText = "") Then
                        Try
                            ' The Irn from the reply goes back to the caller through the ByRef
                            ' parameter, while the lookup URL uses the recordset's Irn column
                            ' because FromIRn is False.
                            Irn = r.SelectSingleNode("//Irn").InnerText
                            ' Returns True even though the e-way bill fields come from the lookup;
                            ' any failure in it is swallowed and the code falls through to the
                            ' error text.
                            GETeInvoiced(rSet, Status, AckNo, AckDt, Irn, SignedInvoice, SignedQRCode, eWaybillno, eWaybillDate, eWaybillValidTill, info, False)
                            Return True
                        Catch ex As Exception

                        End Try
                    End If


                    ' Same order as the other functions: ErrorMessage first, then ErrorCode, and
                    ' otherwise errMessage is left as passed.
                    If r.SelectSingleNode("//ErrorMessage") IsNot Nothing Then
                        errMessage = r.SelectSingleNode("//ErrorMessage").InnerText & " "
                    ElseIf r.SelectSingleNode("//ErrorCode") IsNot Nothing Then

                        errMessage = r.SelectSingleNode("//ErrorCode").InnerText & " "
                    End If

                    Return False
                End If
            Catch expp As Exception
                ' The whole Catch body is itself wrapped in Try, so a reply that is not even
                ' XML-navigable, or a failed lookup, ends at the final Return False.
                Try
                    If r.SelectSingleNode("//ErrorCode") IsNot Nothing AndAlso (r.SelectSingleNode("//ErrorCode").InnerText = "4002" Or r.SelectSingleNode("//ErrorCode").InnerText = "") Then
                        Try
                            ' Unlike the branch above, Irn is not read from the reply here, so the
                            ' caller's Irn stays as passed.
                            GETeInvoiced(rSet, Status, AckNo, AckDt, Irn, SignedInvoice, SignedQRCode, eWaybillno, eWaybillDate, eWaybillValidTill, info, False)
                            Return True
                        Catch ex As Exception

                        End Try
                    End If


                    If r.SelectSingleNode("//ErrorMessage") IsNot Nothing Then
                        errMessage = r.SelectSingleNode("//ErrorMessage").InnerText & " "
                    ElseIf r.SelectSingleNode("//ErrorCode") IsNot Nothing Then
                        errMessage = r.SelectSingleNode("//ErrorCode").InnerText & " "
                    End If

                    ' This path returns False without assigning any output except errMessage.
                    Return False

                Catch ex As Exception

                End Try

            End Try


        Else
            ' Only this function reports an empty query through errMessage; the others return
            ' False silently.
            errMessage = "No record found."
        End If
        ' Reached when the query is empty or when the Catch handling itself threw.
        Return False
    End Function

    ''' <summary>
    ''' Cancels an Irn: the body's Irn, reason and remark come from the first row, and the IRN
    ''' parameter is used only in the success message. Success is a non-empty Irn in the reply,
    ''' after which CanDt is parsed from CancelDate. Errors in the reply set errMessage and return
    ''' False, and no rows returns False silently.
    ''' </summary>
    Public Function CanceledeInvoiced(ByRef rSet As SAPbobsCOM.Recordset, ByVal qStr_EINV As String, ByVal IRN As String, ByRef CanDt As Date, ByRef errMessage As String) As Boolean
        Dim Cn As System.Net.WebRequest
        Dim Strm As System.IO.Stream
        Dim srTR As StreamReader
        Dim r As XmlNode
        rSet.DoQuery(qStr_EINV)

        If rSet.RecordCount > 0 Then
            Cn = System.Net.WebRequest.Create(New Uri(rSet.Fields.Item("Url_Cancel").Value.ToString))

            Cn.ContentType = "application/json"
            Cn.Method = "POST"
            Cn.Headers.Add("Ocp-Apim-Subscription-Key", rSet.Fields.Item("SubscriptionId").Value.ToString)
            Cn.Headers.Add("referenceno", rSet.Fields.Item("ReferenceNo").Value.ToString)
            ' The cancel calls read a column named Gstin, not SGstin as the generation calls do,
            ' so the cancel query must expose it under that name.
            Cn.Headers.Add("Gstin", rSet.Fields.Item("Gstin").Value.ToString)
            Cn.Headers.Add("sourcetype", "ERP")
            Cn.Headers.Add("outputtype", "xml")
            Cn.Headers.Add("Location", rSet.Fields.Item("Location").Value.ToString)


            Dim eiC As New eInvoice.eInvoiceWrapperCancel

            ' The Irn sent comes from the recordset, not from the IRN parameter, so the two can
            ' differ.
            eiC.Irn = IIf(rSet.Fields.Item("Irn").Value.ToString = "", Nothing, rSet.Fields.Item("Irn").Value.ToString)
            eiC.CnlRsn = IIf(rSet.Fields.Item("CnlRsn").Value.ToString = "", Nothing, rSet.Fields.Item("CnlRsn").Value.ToString)
            eiC.CnlRem = IIf(rSet.Fields.Item("CnlRem").Value.ToString = "", Nothing, rSet.Fields.Item("CnlRem").Value.ToString)

            Dim eIv = JsonConvert.SerializeObject(eiC)

            If eIv <> "" Then
                Dim postData As Byte() = Encoding.UTF8.GetBytes(eIv)
                Cn.ContentLength = postData.Length
                Strm = Cn.GetRequestStream
                Strm.Write(postData, 0, postData.Length)
                Strm.Close()
            End If



            Strm = Cn.GetResponse.GetResponseStream
            srTR = New StreamReader(Strm)
            Try
                r = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(srTR.ReadToEnd)
            Finally
                srTR.Close()
                Strm.Close()
            End Try

            srTR.Close()
            Strm.Close()

            Try
                ' A missing Irn element throws and goes to the Catch, which builds the same error
                ' text.
                If r.SelectSingleNode("//Irn").InnerText <> "" Then
                    ' CancelDate must be in the year-month-day hour:minute:second form that
                    ' getDateTime expects; otherwise the Catch returns False even though the
                    ' service accepted the cancel.
                    CanDt = getDateTime(r.SelectSingleNode("//CancelDate").InnerText)
                    ' The message names the IRN parameter, not the Irn that was actually sent.
                    errMessage = "Irn # " & IRN & " Canceled. "
                    Return True
                Else
                    If r.SelectSingleNode("//ErrorMessage") IsNot Nothing Then
                        errMessage = r.SelectSingleNode("//ErrorMessage").InnerText & " "
                    ElseIf r.SelectSingleNode("//ErrorCode") IsNot Nothing Then
                        errMessage = r.SelectSingleNode("//ErrorCode").InnerText & " "
                    End If

                    Return False
                End If
            Catch exp As Exception
                ' Nested Try so that a reply without usable nodes still reaches Return False
                ' rather than raising.
                Try
                    If r.SelectSingleNode("//ErrorMessage") IsNot Nothing Then
                        errMessage = r.SelectSingleNode("//ErrorMessage").InnerText & " "
                    ElseIf r.SelectSingleNode("//ErrorCode") IsNot Nothing Then
                        errMessage = r.SelectSingleNode("//ErrorCode").InnerText & " "
                    End If
                Catch ex As Exception

                End Try

                Return False
            End Try
        End If
        ' Reached only when the query returned no rows; errMessage is left untouched.
        Return False
    End Function
    ''' <summary>
    ''' Cancels an e-way bill with the same request shape as CanceledeInvoiced, but the body and the
    ''' reply use lowercase camel-case names. Success is a non-empty ewayBillNo in the reply, and
    ''' CanDt is parsed from cancelDate.
    ''' </summary>
    Public Function CanceledeEWayBill(ByRef rSet As SAPbobsCOM.Recordset, ByVal qStr_EINV As String, ByRef CanDt As Date, ByRef errMessage As String) As Boolean
        Dim Cn As System.Net.WebRequest
        Dim Strm As System.IO.Stream
        Dim srTR As StreamReader
        Dim r As XmlNode
        rSet.DoQuery(qStr_EINV)

        If rSet.RecordCount > 0 Then
            ' The URL also comes from Url_Cancel, so the query for this call must return the e-way
            ' bill cancel address under that name.
            Cn = System.Net.WebRequest.Create(New Uri(rSet.Fields.Item("Url_Cancel").Value.ToString))

            Cn.ContentType = "application/json"
            Cn.Method = "POST"
            Cn.Headers.Add("Ocp-Apim-Subscription-Key", rSet.Fields.Item("SubscriptionId").Value.ToString)
            Cn.Headers.Add("referenceno", rSet.Fields.Item("ReferenceNo").Value.ToString)
            Cn.Headers.Add("Gstin", rSet.Fields.Item("Gstin").Value.ToString)
            Cn.Headers.Add("sourcetype", "ERP")
            Cn.Headers.Add("outputtype", "xml")
            Cn.Headers.Add("Location", rSet.Fields.Item("Location").Value.ToString)

            ' The lowercase field names of eWayBillWrapperCancel go onto the wire unchanged,
            ' because JsonConvert uses member names as written.
            Dim eiC As New eInvoice.eWayBillWrapperCancel
            eiC.ewbNo = IIf(rSet.Fields.Item("ewbNo").Value.ToString = "", Nothing, rSet.Fields.Item("ewbNo").Value.ToString)
            eiC.cancelRsnCode = IIf(rSet.Fields.Item("cancelRsnCode").Value.ToString = "", Nothing, rSet.Fields.Item("cancelRsnCode").Value.ToString)
            eiC.cancelRmrk = IIf(rSet.Fields.Item("cancelRmrk").Value.ToString = "", Nothing, rSet.Fields.Item("cancelRmrk").Value.ToString)

            Dim eIv = JsonConvert.SerializeObject(eiC)

            If eIv <> "" Then
                Dim postData As Byte() = Encoding.UTF8.GetBytes(eIv)
                Cn.ContentLength = postData.Length
                Strm = Cn.GetRequestStream
                Strm.Write(postData, 0, postData.Length)
                Strm.Close()
            End If



            Strm = Cn.GetResponse.GetResponseStream
            srTR = New StreamReader(Strm)
            Try
                r = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(srTR.ReadToEnd)
            Finally
                srTR.Close()
                Strm.Close()
            End Try

            srTR.Close()
            Strm.Close()

            Try
                ' XPath is case-sensitive, so only elements named exactly ewayBillNo and
                ' cancelDate match.
                If r.SelectSingleNode("//ewayBillNo").InnerText <> "" Then
                    CanDt = getDateTime(r.SelectSingleNode("//cancelDate").InnerText)
                    ' The bill number in the message comes from the reply, not from the request.
                    errMessage = "Ewabill # " & r.SelectSingleNode("//ewayBillNo").InnerText & " Canceled. "
                    Return True
                Else
                    If r.SelectSingleNode("//ErrorMessage") IsNot Nothing Then
                        errMessage = r.SelectSingleNode("//ErrorMessage").InnerText & " "
                    ElseIf r.SelectSingleNode("//ErrorCode") IsNot Nothing Then
                        errMessage = r.SelectSingleNode("//ErrorCode").InnerText & " "
                    End If

                    Return False
                End If
            Catch exp As Exception
                Try
                    If r.SelectSingleNode("//ErrorMessage") IsNot Nothing Then
                        errMessage = r.SelectSingleNode("//ErrorMessage").InnerText & " "
                    ElseIf r.SelectSingleNode("//ErrorCode") IsNot Nothing Then
                        errMessage = r.SelectSingleNode("//ErrorCode").InnerText & " "
                    End If
                Catch ex As Exception

                End Try

                ' Every failure after the request is reported through errMessage and a False
                ' return.
                Return False
            End Try
        End If
        Return False
    End Function


    ''' <summary>
    ''' Parses reply timestamps of the form year-month-day hour:minute:second. The text is split on
    ''' the space, then on "-" and ":", and each part is converted with Val. Text without a space
    ''' throws IndexOutOfRangeException. Day-first text puts the day in the year slot and the
    ''' four-digit year in the day slot, which exceeds any month length and makes the DateTime
    ''' constructor throw.
    ''' </summary>
    Private Function getDateTime(ByVal DateStr As String) As DateTime
        Dim sArr() As String = DateStr.Split(" ")
        ' Val reads leading digits and ignores what follows, so "07" gives 7; an empty part gives
        ' 0, which makes the constructor throw for year, month or day.
        Return New DateTime(Val(sArr(0).Split("-")(0)), Val(sArr(0).Split("-")(1)), Val(sArr(0).Split("-")(2)), Val(sArr(1).Split(":")(0)), Val(sArr(1).Split(":")(1)), Val(sArr(1).Split(":")(2)))
    End Function


#Region "JSON Classes"
    ''' <summary>
    ''' Root of the generation body. Each public field name becomes a JSON property name, and a
    ''' member left Nothing is written as null.
    ''' </summary>
    Public Class eInvoiceWrapper
        Public Version As String
        Public Irn As String
        Public TranDtls As eInvoice.TranDtls
        Public DocDtls As eInvoice.DocDtls
        Public SellerDtls As eInvoice.SellerDtls
        Public BuyerDtls As eInvoice.BuyerDtls
        Public DispDtls As eInvoice.DispDtls
        Public ShipDtls As eInvoice.ShipDtls
        Public ItemList() As eInvoice.ItemList
        Public ValDtls As eInvoice.ValDtls
        Public PayDtls As eInvoice.PayDtls
        Public RefDtls As eInvoice.RefDtls
        Public AddlDocDtls() As eInvoice.AddlDocDtls
        Public ExpDtls As eInvoice.ExpDtls
        Public EwbDtls As eInvoice.EwbDtls
    End Class
    ''' <summary>
    ''' All fields are text, so flags and codes are sent exactly as the query returns them.
    ''' </summary>
    Public Class TranDtls
        Public TaxSch As String
        Public SupTyp As String
        Public RegRev As String
        Public EcmGstin As String
        Public IgstOnIntra As String
    End Class
    ''' <summary>
    ''' DocDt is a String, so the date format is whatever text the query supplies.
    ''' </summary>
    Public Class DocDtls
        Public DocTyp As String
        Public DocNo As String
        Public DocDt As String
    End Class
    Public Class SellerDtls
        Public SGstin As String
        Public SLglNm As String
        Public STrdNm As String
        Public SAddr1 As String
        Public SAddr2 As String
        Public SLoc As String
        Public SPin As String
        Public SStcd As String
        Public SStname As String
        Public SPh As String
        Public SEm As String
    End Class
    Public Class BuyerDtls
        Public BGstin As String
        Public BLglNm As String
        Public BTrdNm As String
        Public BAddr1 As String
        Public BAddr2 As String
        Public BLoc As String
        Public BPin As String
        Public BStcd As String
        Public BPos As String
        Public BPh As String
        Public BEm As String
    End Class
    Public Class DispDtls
        Public DisTrdNm As String
        Public DisAddr1 As String
        Public DisAddr2 As String
        Public DisLoc As String
        Public DisPin As String
        Public DisStcd As String
    End Class
    Public Class ShipDtls
        Public ShipGstin As String
        Public ShipLglNm As String
        Public ShipTrdNm As String
        Public ShipAddr1 As String
        Public ShipAddr2 As String
        Public ShipLoc As String
        Public ShipPin As String
        Public ShipStcd As String
    End Class
    ''' <summary>
    ''' One entry per query row; amounts and rates are Double so they serialise as JSON numbers.
    ''' </summary>
    Public Class ItemList
        ''' <summary>
        ''' String although POSTeInvoice fills it from an Integer counter, so it is sent as quoted
        ''' text.
        ''' </summary>
        Public SlNo As String
        Public PrdDesc As String
        Public IsServc As String
        Public HsnCd As String
        Public Barcde As String
        Public BchDtls As eInvoice.BchDtls
        Public Qty As Double
        Public FreeQty As Double
        Public Unit As String
        Public UnitPrice As Double
        Public TotAmt As Double
        Public Discount As Double
        Public PreTaxVal As Double
        Public AssAmt As Double
        Public GstRt As Double
        Public IgstAmt As Double
        Public CgstAmt As Double
        Public SgstAmt As Double
        Public CesRt As Double
        Public CesAmt As Double
        Public CesNonAdvlAmt As Double
        Public StateCesRt As Double
        Public StateCesAmt As Double
        Public StateCesNonAdvlAmt As Double
        Public OthChrg As Double
        Public TotItemVal As Double
        Public OrdLineRef As String
        Public OrgCntry As String
        Public PrdSlNo As String
        Public AttribDtls() As eInvoice.AttribDtls
    End Class
    ''' <summary>
    ''' Invoice totals, copied from the first row rather than computed from ItemList.
    ''' </summary>
    Public Class ValDtls
        Public TotAssVal As Double
        Public TotCgstVal As Double
        Public TotSgstVal As Double
        Public TotIgstVal As Double
        Public TotCesVal As Double
        Public TotStCesVal As Double
        Public TotDiscount As Double
        Public TotOthChrg As Double
        Public TotRndOffAmt As Double
        Public TotInvVal As Double
        Public TotInvValFc As Double
    End Class
    ''' <summary>
    ''' Batch dates are text, passed through unchanged.
    ''' </summary>
    Public Class BchDtls
        Public BchNm As String
        Public BchExpDt As String
        Public BchWrDt As String
    End Class
    Public Class AttribDtls
        Public AttNm As String
        Public AttVal As String
    End Class
    ''' <summary>
    ''' Every field is a String, including the day count and amounts, so they are sent as quoted
    ''' text.
    ''' </summary>
    Public Class PayDtls
        Public PayNm As String
        Public PayAccDet As String
        Public PayMode As String
        Public PayFinInsBr As String
        Public PayTerm As String
        Public PayInstr As String
        Public PayCrTrn As String
        Public PayDirDr As String
        Public PayCrDay As String
        Public PayPaidAmt As String
        Public PayPaymtDue As String
    End Class
    ''' <summary>
    ''' Holds one period block and two arrays, which POSTeInvoice always fills with exactly one
    ''' element each.
    ''' </summary>
    Public Class RefDtls
        Public RefInvRm As String
        Public DocPerdDtls As eInvoice.DocPerdDtls
        Public PrecDocDtls() As eInvoice.PrecDocDtls
        Public ContrDtls() As eInvoice.ContrDtls
    End Class
    Public Class DocPerdDtls
        Public RefInvStDt As String
        Public RefInvEndDt As String
    End Class
    Public Class PrecDocDtls
        Public InvNo As String
        Public InvDt As String
        Public OthRefNo As String
    End Class
    Public Class ContrDtls
        Public RecAdvRefr As String
        Public RecAdvDt As String
        Public TendRefr As String
        Public ContrRefr As String
        Public ExtRefr As String
        Public ProjRefr As String
        Public PORefr As String
        Public PORefDt As String
    End Class
    ''' <summary>
    ''' Always sent as a one-element array by POSTeInvoice.
    ''' </summary>
    Public Class AddlDocDtls
        Public Url As String
        Public Docs As String
        Public InfoDtls As String
    End Class
    Public Class ExpDtls
        Public ExpShipBNo As String
        Public ExpShipBDt As String
        Public ExpPort As String
        Public ExpRefClm As String
        Public ExpForCur As String
        Public ExpCntCode As String
        ''' <summary>
        ''' The only Double in this class, so an empty column becomes 0 instead of null.
        ''' </summary>
        Public ExpDuty As Double
    End Class
    ''' <summary>
    ''' Distance is a String here and in the e-way bill request, so it is sent quoted.
    ''' </summary>
    Public Class EwbDtls
        Public TransId As String
        Public TransName As String
        Public TransMode As String
        Public Distance As String
        Public TransDocNo As String
        Public TransDocDt As String
        Public VehNo As String
        Public VehType As String

    End Class


#End Region

#Region "JSON Classes to geenrate eWayBill separately"
    ''' <summary>
    ''' Body for eWaybillonIRN. ExpShipDtls and DispDtls stay Nothing, and so serialise as null,
    ''' unless their Y switches are set in the query.
    ''' </summary>
    Public Class eInvoiceWrapperWayBill
        Public Irn As String
        Public TransId As String
        Public TransMode As String
        Public TransDocNo As String
        Public TransDocDt As String
        Public VehNo As String
        Public Distance As String
        Public VehType As String
        Public TransName As String
        Public ExpShipDtls As eInvoice.WayBillExpShipDtls
        Public DispDtls As eInvoice.WayBillDispDtls
    End Class
    ''' <summary>
    ''' Ship-to address block whose field names drop the prefixes used in ShipDtls.
    ''' </summary>
    Public Class WayBillExpShipDtls
        Public Addr1 As String
        Public Addr2 As String
        Public Loc As String
        Public Pin As String
        Public Stcd As String
    End Class
    ''' <summary>
    ''' Dispatch block with a name field Nm in place of DisTrdNm.
    ''' </summary>
    Public Class WayBillDispDtls
        Public Nm As String
        Public Addr1 As String
        Public Addr2 As String
        Public Loc As String
        Public Pin As String
        Public Stcd As String
    End Class
#End Region

#Region "Cancel JSON"
    ''' <summary>
    ''' Cancel body for an Irn: the identifier, a reason code and a remark, each null when its
    ''' column is empty.
    ''' </summary>
    Public Class eInvoiceWrapperCancel
        Public Irn As String
        Public CnlRsn As String
        Public CnlRem As String
    End Class
    ''' <summary>
    ''' Names keep their lowercase start on the wire, unlike the other request classes.
    ''' </summary>
    Public Class eWayBillWrapperCancel
        Public ewbNo As String
        Public cancelRsnCode As String
        Public cancelRmrk As String
    End Class



#End Region


End Module
