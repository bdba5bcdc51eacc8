Imports System.IO
Imports BELROTEC.eInvoice
Imports BELROTEC.clsMain_Net
Imports BELROTEC.clsOBJ
Imports System.Data.SqlClient
Imports System.Web.Http

Namespace Controllers
Partial Public Class GARROLIN_PostController
    Inherits ApiController


    ''' <summary>
    ''' Runs qStr_EINV, builds an e-invoice request from the rows it returns, POSTs that request as
    ''' JSON, and copies the reply into the ByRef outputs. The query must return one row per item
    ''' line, and every row must carry all columns. Header, party and total sections are read from
    ''' the first row only. Each row adds one item line. It returns True when the reply status is
    ''' "ACT", or when error code 2150 or an empty code leads into GETeInvoiced without an
    ''' exception. Every other outcome returns False, and errMessage then holds text taken from the
    ''' reply when the reply contains any.
    ''' </summary>
    Public Function POSTeInvoice(qStr_EINV As String, ByRef Status As String, ByRef AckNo As String, ByRef AckDt As Date, ByRef Irn As String, ByRef SignedInvoice As String, ByRef SignedQRCode As String, ByRef eWaybillno As String,
                                 ByRef eWaybillDate As Date, ByRef eWaybillValidTill As Date, ByRef info As String,
                                 ByRef errMessage As String) As Boolean

        ' rSet is shared state of the controller, and this method depends on its cursor position.
        ' The header sections below read the first row. The item loop then moves through every
        ' row. MoveFirst rewinds the cursor before the totals are read. Reordering these steps
        ' would make a section read from the wrong row, or read at EoF.
        rSet.DoQuery(qStr_EINV)

        ' A query that returns no rows goes straight to the final Else and returns False, with
        ' errMessage left untouched.
        If rSet.RecordCount > 0 Then
            ' The first row's Irn column is checked before any network call. A document that
            ' already has an IRN is rejected here, so no second request is ever sent for it.
            If rSet.Fields.Item("Irn").Value.ToString() <> "" Then
                errMessage = "Irn already generated."
                Return False
            End If

            ' The endpoint and every header value come from columns of the first row. So the query
            ' has to supply connection settings such as Url_Gen, SubscriptionId and ReferenceNo
            ' alongside the invoice data.
            Dim req As Net.WebRequest = Net.WebRequest.Create(New Uri(rSet.Fields.Item("Url_Gen").Value.ToString()))
            req.ContentType = "application/json"
            req.Method = "POST"
            req.Headers.Add("Ocp-Apim-Subscription-Key", rSet.Fields.Item("SubscriptionId").Value.ToString())
            req.Headers.Add("referenceno", rSet.Fields.Item("ReferenceNo").Value.ToString())
            ' SGstin is used twice: here as the Gstin request header, and again for
            ' SellerDtls.SGstin further down.
            req.Headers.Add("Gstin", rSet.Fields.Item("SGstin").Value.ToString())
            req.Headers.Add("sourcetype", "ERP")
            req.Headers.Add("outputtype", "xml")
            req.Headers.Add("Location", rSet.Fields.Item("Location").Value.ToString())
            req.Headers.Add("SignedValue", rSet.Fields.Item("SignedValue").Value.ToString())
            req.Headers.Add("ValueDetails", rSet.Fields.Item("ValueDetails").Value.ToString())

            Dim eInvApi As New eInvoice.eInvoiceWrapper

            ' Every IIf in this method turns an empty column into Nothing, so the serializer
            ' writes JSON null instead of "". Any non-empty value passes through unchanged as
            ' text. For example, a blank Version gives "Version": null.
            eInvApi.Version = IIf(rSet.Fields.Item("Version").Value.ToString() = "", Nothing, rSet.Fields.Item("Version").Value.ToString())
            ' This always ends up Nothing. Any row with a non-empty Irn already returned at the
            ' check above.
            eInvApi.Irn = IIf(rSet.Fields.Item("Irn").Value.ToString() = "", Nothing, rSet.Fields.Item("Irn").Value.ToString())

            Dim TranDtls As New TranDtls

            TranDtls.TaxSch = IIf(rSet.Fields.Item("TaxSch").Value.ToString() = "", Nothing, rSet.Fields.Item("TaxSch").Value.ToString())
            TranDtls.SupTyp = IIf(rSet.Fields.Item("SupTyp").Value.ToString() = "", Nothing, rSet.Fields.Item("SupTyp").Value.ToString())
            TranDtls.RegRev = IIf(rSet.Fields.Item("RegRev").Value.ToString() = "", Nothing, rSet.Fields.Item("RegRev").Value.ToString())
            TranDtls.EcmGstin = IIf(rSet.Fields.Item("EcmGstin").Value.ToString() = "", Nothing, rSet.Fields.Item("EcmGstin").Value.ToString())
            TranDtls.IgstOnIntra = IIf(rSet.Fields.Item("IgstOnIntra").Value.ToString() = "", Nothing, rSet.Fields.Item("IgstOnIntra").Value.ToString())
            eInvApi.TranDtls = TranDtls

            Dim DocDtls As New DocDtls

            DocDtls.DocTyp = IIf(rSet.Fields.Item("DocTyp").Value.ToString() = "", Nothing, rSet.Fields.Item("DocTyp").Value.ToString())
            DocDtls.DocNo = IIf(rSet.Fields.Item("DocNo").Value.ToString() = "", Nothing, rSet.Fields.Item("DocNo").Value.ToString())
            ' DocDt is sent as whatever text the query produces for the column. No date parsing or
            ' formatting happens here, so the query controls the date format.
            DocDtls.DocDt = IIf(rSet.Fields.Item("DocDt").Value.ToString() = "", Nothing, rSet.Fields.Item("DocDt").Value.ToString())


            eInvApi.DocDtls = DocDtls

            Dim SellerDtls As New SellerDtls

            SellerDtls.SGstin = IIf(rSet.Fields.Item("SGstin").Value.ToString() = "", Nothing, rSet.Fields.Item("SGstin").Value.ToString())
            SellerDtls.SLglNm = IIf(rSet.Fields.Item("SLglNm").Value.ToString() = "", Nothing, rSet.Fields.Item("SLglNm").Value.ToString())
            SellerDtls.STrdNm = IIf(rSet.Fields.Item("STrdNm").Value.ToString() = "", Nothing, rSet.Fields.Item("STrdNm").Value.ToString())
            SellerDtls.SAddr1 = IIf(rSet.Fields.Item("SAddr1").Value.ToString() = "", Nothing, rSet.Fields.Item("SAddr1").Value.ToString())
            SellerDtls.SAddr2 = IIf(rSet.Fields.Item("SAddr2").Value.ToString() = "", Nothing, rSet.Fields.Item("SAddr2").Value.ToString())
            SellerDtls.SLoc = IIf(rSet.Fields.Item("SLoc").Value.ToString() = "", Nothing, rSet.Fields.Item("SLoc").Value.ToString())
            SellerDtls.SPin = IIf(rSet.Fields.Item("SPin").Value.ToString() = "", Nothing, rSet.Fields.Item("SPin").Value.ToString())
            SellerDtls.SStcd = IIf(rSet.Fields.Item("SStcd").Value.ToString() = "", Nothing, rSet.Fields.Item("SStcd").Value.ToString())
            SellerDtls.SStname = IIf(rSet.Fields.Item("SStname").Value.ToString() = "", Nothing, rSet.Fields.Item("SStname").Value.ToString())
            SellerDtls.SPh = IIf(rSet.Fields.Item("SPh").Value.ToString() = "", Nothing, rSet.Fields.Item("SPh").Value.ToString())
            SellerDtls.SEm = IIf(rSet.Fields.Item("SEm").Value.ToString() = "", Nothing, rSet.Fields.Item("SEm").Value.ToString())


            eInvApi.SellerDtls = SellerDtls

            Dim buyr As New BuyerDtls
            buyr.BGstin = IIf(rSet.Fields.Item("BGstin").Value.ToString() = "", Nothing, rSet.Fields.Item("BGstin").Value.ToString())
            buyr.BLglNm = IIf(rSet.Fields.Item("BLglNm").Value.ToString() = "", Nothing, rSet.Fields.Item("BLglNm").Value.ToString())
            buyr.BTrdNm = IIf(rSet.Fields.Item("BTrdNm").Value.ToString() = "", Nothing, rSet.Fields.Item("BTrdNm").Value.ToString())
            buyr.BAddr1 = IIf(rSet.Fields.Item("BAddr1").Value.ToString() = "", Nothing, rSet.Fields.Item("BAddr1").Value.ToString())
            buyr.BAddr2 = IIf(rSet.Fields.Item("BAddr2").Value.ToString() = "", Nothing, rSet.Fields.Item("BAddr2").Value.ToString())
            buyr.BLoc = IIf(rSet.Fields.Item("BLoc").Value.ToString() = "", Nothing, rSet.Fields.Item("BLoc").Value.ToString())
            buyr.BPin = IIf(rSet.Fields.Item("BPin").Value.ToString() = "", Nothing, rSet.Fields.Item("BPin").Value.ToString())
            buyr.BStcd = IIf(rSet.Fields.Item("BStcd").Value.ToString() = "", Nothing, rSet.Fields.Item("BStcd").Value.ToString())
            buyr.BPos = IIf(rSet.Fields.Item("BPos").Value.ToString() = "", Nothing, rSet.Fields.Item("BPos").Value.ToString())
            buyr.BPh = IIf(rSet.Fields.Item("BPh").Value.ToString() = "", Nothing, rSet.Fields.Item("BPh").Value.ToString())
            buyr.BEm = IIf(rSet.Fields.Item("BEm").Value.ToString() = "", Nothing, rSet.Fields.Item("BEm").Value.ToString())


            eInvApi.BuyerDtls = buyr

            Dim Disp As New DispDtls
            Disp.DisTrdNm = IIf(rSet.Fields.Item("DisTrdNm").Value.ToString() = "", Nothing, rSet.Fields.Item("DisTrdNm").Value.ToString())
            Disp.DisAddr1 = IIf(rSet.Fields.Item("DisAddr1").Value.ToString() = "", Nothing, rSet.Fields.Item("DisAddr1").Value.ToString())
            Disp.DisAddr2 = IIf(rSet.Fields.Item("DisAddr2").Value.ToString() = "", Nothing, rSet.Fields.Item("DisAddr2").Value.ToString())
            Disp.DisLoc = IIf(rSet.Fields.Item("DisLoc").Value.ToString() = "", Nothing, rSet.Fields.Item("DisLoc").Value.ToString())
            Disp.DisPin = IIf(rSet.Fields.Item("DisPin").Value.ToString() = "", Nothing, rSet.Fields.Item("DisPin").Value.ToString())
            Disp.DisStcd = IIf(rSet.Fields.Item("DisStcd").Value.ToString() = "", Nothing, rSet.Fields.Item("DisStcd").Value.ToString())

            eInvApi.DispDtls = Disp


            Dim Ship As New ShipDtls

            Ship.ShipGstin = IIf(rSet.Fields.Item("ShipGstin").Value.ToString() = "", Nothing, rSet.Fields.Item("ShipGstin").Value.ToString())
            Ship.ShipLglNm = IIf(rSet.Fields.Item("ShipLglNm").Value.ToString() = "", Nothing, rSet.Fields.Item("ShipLglNm").Value.ToString())
            Ship.ShipTrdNm = IIf(rSet.Fields.Item("ShipTrdNm").Value.ToString() = "", Nothing, rSet.Fields.Item("ShipTrdNm").Value.ToString())
            Ship.ShipAddr1 = IIf(rSet.Fields.Item("ShipAddr1").Value.ToString() = "", Nothing, rSet.Fields.Item("ShipAddr1").Value.ToString())
            Ship.ShipAddr2 = IIf(rSet.Fields.Item("ShipAddr2").Value.ToString() = "", Nothing, rSet.Fields.Item("ShipAddr2").Value.ToString())
            Ship.ShipLoc = IIf(rSet.Fields.Item("ShipLoc").Value.ToString() = "", Nothing, rSet.Fields.Item("ShipLoc").Value.ToString())
            Ship.ShipPin = IIf(rSet.Fields.Item("ShipPin").Value.ToString() = "", Nothing, rSet.Fields.Item("ShipPin").Value.ToString())
            Ship.ShipStcd = IIf(rSet.Fields.Item("ShipStcd").Value.ToString() = "", Nothing, rSet.Fields.Item("ShipStcd").Value.ToString())
            eInvApi.ShipDtls = Ship


            ' The item array starts empty and grows by one slot per row through ReDim Preserve.
            ' With three rows, its length goes 1, 2, 3, and the new slot is always index Length -
            ' 1.
            Dim ItmLst() As eInvoice.ItemList = {}
            Dim LineNum As Integer = 1

            ' The loop starts at the first row, because nothing has moved the cursor since
            ' DoQuery. It runs until EoF, so every returned row becomes one item line.
            Do Until rSet.EoF
                ReDim Preserve ItmLst(ItmLst.Length)
                ItmLst(ItmLst.Length - 1) = New eInvoice.ItemList
                ' SlNo is a running counter in row order, starting at 1, and is not read from any
                ' column. Rows arriving in a different order therefore get different serial
                ' numbers.
                ItmLst(ItmLst.Length - 1).SlNo = LineNum
                LineNum = LineNum + 1
                ItmLst(ItmLst.Length - 1).PrdDesc = IIf(rSet.Fields.Item("PrdDesc").Value.ToString() = "", Nothing, rSet.Fields.Item("PrdDesc").Value.ToString())
                ItmLst(ItmLst.Length - 1).IsServc = IIf(rSet.Fields.Item("IsServc").Value.ToString() = "", Nothing, rSet.Fields.Item("IsServc").Value.ToString())
                ItmLst(ItmLst.Length - 1).HsnCd = IIf(rSet.Fields.Item("HsnCd").Value.ToString() = "", Nothing, rSet.Fields.Item("HsnCd").Value.ToString())
                ItmLst(ItmLst.Length - 1).Barcde = IIf(rSet.Fields.Item("Barcde").Value.ToString() = "", Nothing, rSet.Fields.Item("Barcde").Value.ToString())

                Dim BchDtls As New eInvoice.BchDtls
                BchDtls.BchNm = IIf(rSet.Fields.Item("BchNm").Value.ToString() = "", Nothing, rSet.Fields.Item("BchNm").Value.ToString())
                BchDtls.BchExpDt = IIf(rSet.Fields.Item("BchExpDt").Value.ToString() = "", Nothing, rSet.Fields.Item("BchExpDt").Value.ToString())
                BchDtls.BchWrDt = IIf(rSet.Fields.Item("BchWrDt").Value.ToString() = "", Nothing, rSet.Fields.Item("BchWrDt").Value.ToString())
                ItmLst(ItmLst.Length - 1).BchDtls = BchDtls
                ' Quantity, price, amount and rate columns skip the empty-to-Nothing mapping and
                ' are assigned straight as text. An empty column is passed as "", and whatever
                ' happens to it then depends on the ItemList property type.
                ItmLst(ItmLst.Length - 1).Qty = rSet.Fields.Item("Qty").Value.ToString()
                ItmLst(ItmLst.Length - 1).FreeQty = rSet.Fields.Item("FreeQty").Value.ToString()
                ItmLst(ItmLst.Length - 1).Unit = IIf(rSet.Fields.Item("Unit").Value.ToString() = "", Nothing, rSet.Fields.Item("Unit").Value.ToString())
                ItmLst(ItmLst.Length - 1).UnitPrice = rSet.Fields.Item("UnitPrice").Value.ToString()
                ItmLst(ItmLst.Length - 1).TotAmt = rSet.Fields.Item("TotAmt").Value.ToString()
                ItmLst(ItmLst.Length - 1).Discount = rSet.Fields.Item("Discount").Value.ToString()
                ItmLst(ItmLst.Length - 1).PreTaxVal = rSet.Fields.Item("PreTaxVal").Value.ToString()
                ItmLst(ItmLst.Length - 1).AssAmt = rSet.Fields.Item("AssAmt").Value.ToString()
                ItmLst(ItmLst.Length - 1).GstRt = rSet.Fields.Item("GstRt").Value.ToString()
                ItmLst(ItmLst.Length - 1).IgstAmt = rSet.Fields.Item("IgstAmt").Value.ToString()
                ItmLst(ItmLst.Length - 1).CgstAmt = rSet.Fields.Item("CgstAmt").Value.ToString()
                ItmLst(ItmLst.Length - 1).SgstAmt = rSet.Fields.Item("SgstAmt").Value.ToString()
                ItmLst(ItmLst.Length - 1).CesRt = rSet.Fields.Item("CesRt").Value.ToString()
                ItmLst(ItmLst.Length - 1).CesAmt = rSet.Fields.Item("CesAmt").Value.ToString()
                ItmLst(ItmLst.Length - 1).CesNonAdvlAmt = rSet.Fields.Item("CesNonAdvlAmt").Value.ToString()
                ItmLst(ItmLst.Length - 1).StateCesRt = rSet.Fields.Item("StateCesRt").Value.ToString()
                ItmLst(ItmLst.Length - 1).StateCesAmt = rSet.Fields.Item("StateCesAmt").Value.ToString()
                ItmLst(ItmLst.Length - 1).StateCesNonAdvlAmt = rSet.Fields.Item("StateCesNonAdvlAmt").Value.ToString()
                ItmLst(ItmLst.Length - 1).OthChrg = rSet.Fields.Item("OthChrg").Value.ToString()
                ItmLst(ItmLst.Length - 1).TotItemVal = rSet.Fields.Item("TotItemVal").Value.ToString()
                ItmLst(ItmLst.Length - 1).OrdLineRef = IIf(rSet.Fields.Item("OrdLineRef").Value.ToString() = "", Nothing, rSet.Fields.Item("OrdLineRef").Value.ToString())
                ItmLst(ItmLst.Length - 1).OrgCntry = IIf(rSet.Fields.Item("OrgCntry").Value.ToString() = "", Nothing, rSet.Fields.Item("OrgCntry").Value.ToString())
                ItmLst(ItmLst.Length - 1).PrdSlNo = IIf(rSet.Fields.Item("PrdSlNo").Value.ToString() = "", Nothing, rSet.Fields.Item("PrdSlNo").Value.ToString())


                ' Each item gets a one-element AttribDtls array whose name and value are both
                ' Nothing. Every item line therefore serializes with exactly one attribute entry
                ' made of nulls.
                Dim AttribDtls() As eInvoice.AttribDtls = {}
                ReDim Preserve AttribDtls(AttribDtls.Length)
                AttribDtls(AttribDtls.Length - 1) = New eInvoice.AttribDtls
                AttribDtls(AttribDtls.Length - 1).AttNm = Nothing
                AttribDtls(AttribDtls.Length - 1).AttVal = Nothing

                ItmLst(ItmLst.Length - 1).AttribDtls = AttribDtls

                rSet.MoveNext()
            Loop

            eInvApi.ItemList = ItmLst
            ' After the loop the cursor sits at EoF. Rewinding here lets the totals, payment,
            ' reference, export and e-way bill sections read the first row's columns.
            rSet.MoveFirst()

            Dim ValDtls As New eInvoice.ValDtls

            ' The invoice totals are copied from the query as text, not summed from the item
            ' lines. Keeping the totals consistent with the items is up to the query.
            ValDtls.TotAssVal = rSet.Fields.Item("TotAssVal").Value.ToString()
            ValDtls.TotCgstVal = rSet.Fields.Item("TotCgstVal").Value.ToString()
            ValDtls.TotSgstVal = rSet.Fields.Item("TotSgstVal").Value.ToString()
            ValDtls.TotIgstVal = rSet.Fields.Item("TotIgstVal").Value.ToString()
            ValDtls.TotCesVal = rSet.Fields.Item("TotCesVal").Value.ToString()
            ValDtls.TotStCesVal = rSet.Fields.Item("TotStCesVal").Value.ToString()
            ValDtls.TotDiscount = rSet.Fields.Item("TotDiscount").Value.ToString()
            ValDtls.TotOthChrg = rSet.Fields.Item("TotOthChrg").Value.ToString()
            ValDtls.TotRndOffAmt = rSet.Fields.Item("TotRndOffAmt").Value.ToString()
            ValDtls.TotInvVal = rSet.Fields.Item("TotInvval").Value.ToString()
            ValDtls.TotInvValFc = rSet.Fields.Item("TotInvValFc").Value.ToString()
            eInvApi.ValDtls = ValDtls


            Dim PayDtls As New eInvoice.PayDtls

            PayDtls.PayNm = IIf(rSet.Fields.Item("PayNm").Value.ToString() = "", Nothing, rSet.Fields.Item("PayNm").Value.ToString())
            PayDtls.PayAccDet = IIf(rSet.Fields.Item("PayAccDet").Value.ToString() = "", Nothing, rSet.Fields.Item("PayAccDet").Value.ToString())
            PayDtls.PayMode = IIf(rSet.Fields.Item("PayMode").Value.ToString() = "", Nothing, rSet.Fields.Item("PayMode").Value.ToString())
            PayDtls.PayFinInsBr = IIf(rSet.Fields.Item("PayFinInsBr").Value.ToString() = "", Nothing, rSet.Fields.Item("PayFinInsBr").Value.ToString())
            PayDtls.PayTerm = IIf(rSet.Fields.Item("PayTerm").Value.ToString() = "", Nothing, rSet.Fields.Item("PayTerm").Value.ToString())
            PayDtls.PayInstr = IIf(rSet.Fields.Item("PayInstr").Value.ToString() = "", Nothing, rSet.Fields.Item("PayInstr").Value.ToString())
            PayDtls.PayCrTrn = IIf(rSet.Fields.Item("PayCrTrn").Value.ToString() = "", Nothing, rSet.Fields.Item("PayCrTrn").Value.ToString())
            PayDtls.PayDirDr = IIf(rSet.Fields.Item("PayDirDr").Value.ToString() = "", Nothing, rSet.Fields.Item("PayDirDr").Value.ToString())
            PayDtls.PayCrDay = rSet.Fields.Item("PayCrDay").Value.ToString()
            PayDtls.PayPaidAmt = rSet.Fields.Item("PayPaidAmt").Value.ToString()
            PayDtls.PayPaymtDue = rSet.Fields.Item("PayPaymtDue").Value.ToString()

            eInvApi.PayDtls = PayDtls

            Dim RefDtls As New eInvoice.RefDtls

            RefDtls.RefInvRm = IIf(rSet.Fields.Item("RefInvRm").Value.ToString() = "", Nothing, rSet.Fields.Item("RefInvRm").Value.ToString())
            Dim DocPerdDtls As New eInvoice.DocPerdDtls

            DocPerdDtls.RefInvStDt = IIf(rSet.Fields.Item("RefInvStDt").Value.ToString() = "", Nothing, rSet.Fields.Item("RefInvStDt").Value.ToString())
            DocPerdDtls.RefInvEndDt = IIf(rSet.Fields.Item("RefInvEndDt").Value.ToString() = "", Nothing, rSet.Fields.Item("RefInvEndDt").Value.ToString())
            RefDtls.DocPerdDtls = DocPerdDtls

            ' PrecDocDtls, ContrDtls and AddlDocDtls are each built the same way. Each is a
            ' single-element array filled from the first row, so only one preceding document, one
            ' contract reference and one additional document can ever be sent.
            Dim PrecDocDtls() As eInvoice.PrecDocDtls = {}
            ReDim Preserve PrecDocDtls(PrecDocDtls.Length)
            PrecDocDtls(PrecDocDtls.Length - 1) = New eInvoice.PrecDocDtls

            PrecDocDtls(PrecDocDtls.Length - 1).InvNo = IIf(rSet.Fields.Item("InvNo").Value.ToString() = "", Nothing, rSet.Fields.Item("InvNo").Value.ToString())
            PrecDocDtls(PrecDocDtls.Length - 1).InvDt = IIf(rSet.Fields.Item("InvDt").Value.ToString() = "", Nothing, rSet.Fields.Item("InvDt").Value.ToString())
            PrecDocDtls(PrecDocDtls.Length - 1).OthRefNo = IIf(rSet.Fields.Item("OthRefNo").Value.ToString() = "", Nothing, rSet.Fields.Item("OthRefNo").Value.ToString())

            RefDtls.PrecDocDtls = PrecDocDtls


            Dim ContrDtls() As eInvoice.ContrDtls = {}
            ReDim Preserve ContrDtls(ContrDtls.Length)
            ContrDtls(ContrDtls.Length - 1) = New eInvoice.ContrDtls

            ContrDtls(ContrDtls.Length - 1).RecAdvRefr = IIf(rSet.Fields.Item("RecAdvRefr").Value.ToString() = "", Nothing, rSet.Fields.Item("RecAdvRefr").Value.ToString())
            ContrDtls(ContrDtls.Length - 1).RecAdvDt = IIf(rSet.Fields.Item("RecAdvDt").Value.ToString() = "", Nothing, rSet.Fields.Item("RecAdvDt").Value.ToString())
            ContrDtls(ContrDtls.Length - 1).TendRefr = IIf(rSet.Fields.Item("TendRefr").Value.ToString() = "", Nothing, rSet.Fields.Item("TendRefr").Value.ToString())
            ContrDtls(ContrDtls.Length - 1).ContrRefr = IIf(rSet.Fields.Item("ContrRefr").Value.ToString() = "", Nothing, rSet.Fields.Item("ContrRefr").Value.ToString())
            ContrDtls(ContrDtls.Length - 1).ExtRefr = IIf(rSet.Fields.Item("ExtRefr").Value.ToString() = "", Nothing, rSet.Fields.Item("ExtRefr").Value.ToString())
            ContrDtls(ContrDtls.Length - 1).ProjRefr = IIf(rSet.Fields.Item("ProjRefr").Value.ToString() = "", Nothing, rSet.Fields.Item("ProjRefr").Value.ToString())
            ContrDtls(ContrDtls.Length - 1).PORefr = IIf(rSet.Fields.Item("PORefr").Value.ToString() = "", Nothing, rSet.Fields.Item("PORefr").Value.ToString())
            ContrDtls(ContrDtls.Length - 1).PORefDt = IIf(rSet.Fields.Item("PORefDt").Value.ToString() = "", Nothing, rSet.Fields.Item("PORefDt").Value.ToString())

            RefDtls.ContrDtls = ContrDtls


            eInvApi.RefDtls = RefDtls

            Dim AddlDocDtls() As eInvoice.AddlDocDtls = {}
            ReDim Preserve AddlDocDtls(AddlDocDtls.Length)
            AddlDocDtls(AddlDocDtls.Length - 1) = New eInvoice.AddlDocDtls


            AddlDocDtls(AddlDocDtls.Length - 1).Url = IIf(rSet.Fields.Item("Url").Value.ToString() = "", Nothing, rSet.Fields.Item("Url").Value.ToString())
            AddlDocDtls(AddlDocDtls.Length - 1).Docs = IIf(rSet.Fields.Item("Docs").Value.ToString() = "", Nothing, rSet.Fields.Item("Docs").Value.ToString())
            AddlDocDtls(AddlDocDtls.Length - 1).InfoDtls = IIf(rSet.Fields.Item("InfoDtls").Value.ToString() = "", Nothing, rSet.Fields.Item("InfoDtls").Value.ToString())

            eInvApi.AddlDocDtls = AddlDocDtls

            Dim Exp As New eInvoice.ExpDtls

            Exp.ExpShipBNo = IIf(rSet.Fields.Item("ExpShipBNo").Value.ToString() = "", Nothing, rSet.Fields.Item("ExpShipBNo").Value.ToString())
            Exp.ExpShipBDt = IIf(rSet.Fields.Item("ExpShipBDt").Value.ToString() = "", Nothing, rSet.Fields.Item("ExpShipBDt").Value.ToString())
            Exp.ExpPort = IIf(rSet.Fields.Item("ExpPort").Value.ToString() = "", Nothing, rSet.Fields.Item("ExpPort").Value.ToString())
            Exp.ExpRefClm = IIf(rSet.Fields.Item("ExpRefClm").Value.ToString() = "", Nothing, rSet.Fields.Item("ExpRefClm").Value.ToString())
            Exp.ExpForCur = IIf(rSet.Fields.Item("ExpForCur").Value.ToString() = "", Nothing, rSet.Fields.Item("ExpForCur").Value.ToString())
            Exp.ExpCntCode = IIf(rSet.Fields.Item("ExpCntCode").Value.ToString() = "", Nothing, rSet.Fields.Item("ExpCntCode").Value.ToString())
            Exp.ExpDuty = IIf(rSet.Fields.Item("ExpDuty").Value.ToString() = "", Nothing, rSet.Fields.Item("ExpDuty").Value.ToString())
            eInvApi.ExpDtls = Exp

            ' The e-way bill details come from the same first row. When all these columns are
            ' empty, an EwbDtls object with every property set to Nothing is still attached.
            Dim Ewb As New EwbDtls
            Ewb.TransId = IIf(rSet.Fields.Item("TransId").Value.ToString() = "", Nothing, rSet.Fields.Item("TransId").Value.ToString())
            Ewb.TransName = IIf(rSet.Fields.Item("TransName").Value.ToString() = "", Nothing, rSet.Fields.Item("TransName").Value.ToString())
            Ewb.TransMode = IIf(rSet.Fields.Item("TransMode").Value.ToString() = "", Nothing, rSet.Fields.Item("TransMode").Value.ToString())
            Ewb.Distance = IIf(rSet.Fields.Item("Distance").Value.ToString() = "", Nothing, rSet.Fields.Item("Distance").Value.ToString())
            Ewb.TransDocNo = IIf(rSet.Fields.Item("TransDocNo").Value.ToString() = "", Nothing, rSet.Fields.Item("TransDocNo").Value.ToString())
            Ewb.TransDocDt = IIf(rSet.Fields.Item("TransDocDt").Value.ToString() = "", Nothing, rSet.Fields.Item("TransDocDt").Value.ToString())
            Ewb.VehNo = IIf(rSet.Fields.Item("VehNo").Value.ToString() = "", Nothing, rSet.Fields.Item("VehNo").Value.ToString())
            Ewb.VehType = IIf(rSet.Fields.Item("VehType").Value.ToString() = "", Nothing, rSet.Fields.Item("VehType").Value.ToString())
            eInvApi.EwbDtls = Ewb

            ' Newtonsoft's default settings apply, so properties holding Nothing are written as
            ' null rather than left out.
            Dim Invjson As String = Newtonsoft.Json.JsonConvert.SerializeObject(eInvApi)

            If Invjson <> "" Then
                ' ContentLength must be the UTF-8 byte count, not the character count. For
                ' example, a body containing "é" has one character but two bytes. The stream is
                ' closed before GetResponse so the request body is complete.
                Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(Invjson)
                req.ContentLength = byteArray.Length
                Dim dataStream As Stream = req.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
                dataStream.Close()
            End If

            ' A non-success HTTP status makes GetResponse throw a WebException. No handler exists
            ' in this method, so that exception reaches the caller instead of producing a False
            ' return.
            Dim dataStream1 As Stream = req.GetResponse().GetResponseStream()
            Dim reader As New StreamReader(dataStream1)
            Dim doc1 As Xml.XmlDocument
            Try
                Dim responseFromServer As String = reader.ReadToEnd()
                ' The JSON reply is converted to an XmlDocument so that fields can be found with
                ' "//Name" XPath. That expression matches the first element with that name
                ' anywhere in the tree, whatever its nesting. DeserializeXmlNode needs JSON that
                ' maps to a single root element. The Finally block closes the reader and stream
                ' even if parsing throws.
                doc1 = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(responseFromServer)
            Finally
                reader.Close()
                dataStream1.Close()
            End Try
            ' When the reply has no Status element, SelectSingleNode returns Nothing and reading
            ' InnerText throws. That exception leaves the method.
            If doc1.SelectSingleNode("//Status").InnerText = "ACT" Then
                ' Status, AckNo, AckDt, Irn, SignedInvoice and SignedQRCode are required. A
                ' missing node among them throws before True can be returned.
                Status = doc1.SelectSingleNode("//Status").InnerText
                AckNo = doc1.SelectSingleNode("//AckNo").InnerText
                ' The acknowledgement date text goes through getDateTime before it is stored in
                ' the Date output.
                AckDt = getDateTime(doc1.SelectSingleNode("//AckDt").InnerText)
                Irn = doc1.SelectSingleNode("//Irn").InnerText
                SignedInvoice = doc1.SelectSingleNode("//SignedInvoice").InnerText
                SignedQRCode = doc1.SelectSingleNode("//SignedQRCode").InnerText
                ' The e-way bill values are optional. A missing node throws on InnerText, the
                ' empty Catch swallows it, and the ByRef argument keeps the value the caller
                ' passed in.
                Try
                    eWaybillno = doc1.SelectSingleNode("//EwbNo").InnerText
                Catch ex As Exception
                End Try
                Try
                    ' The text is converted implicitly to Date. A value that cannot be converted
                    ' also lands in the empty Catch, leaving eWaybillDate as it was.
                    eWaybillDate = doc1.SelectSingleNode("//EwbDt").InnerText
                Catch ex As Exception
                End Try
                Try
                    eWaybillValidTill = doc1.SelectSingleNode("//EwbValidTill").InnerText
                Catch ex As Exception
                End Try
                Try
                    ' info is filled only on this success branch. On the error branch below, info
                    ' still holds whatever the caller passed in.
                    info = doc1.SelectSingleNode("//info").InnerText
                Catch ex As Exception
                End Try

                ' errMessage also carries the success text, for example "Irn # X generated. " when
                ' the returned Irn is X.
                errMessage = "Irn # " & Irn & " generated. "
                Return True
            Else
                ' Error code 2150, or an ErrorCode element with empty text, triggers a second
                ' path. The Irn is read from the reply and GETeInvoiced is called with rSet and
                ' the same ByRef outputs. If the Irn node is missing, or GETeInvoiced throws, the
                ' Catch falls through to the error-message handling below. When no ErrorCode
                ' element exists at all, this block is skipped.
                If doc1.SelectSingleNode("//ErrorCode") IsNot Nothing AndAlso (doc1.SelectSingleNode("//ErrorCode").InnerText = "2150" Or doc1.SelectSingleNode("//ErrorCode").InnerText = "") Then
                    Try
                        Irn = doc1.SelectSingleNode("//Irn").InnerText
                        GETeInvoiced(rSet, Status, AckNo, AckDt, Irn, SignedInvoice, SignedQRCode, eWaybillno, eWaybillDate, eWaybillValidTill, info, True)
                        Return True
                    Catch ex As Exception

                    End Try

                End If

                ' ErrorMessage takes priority over ErrorCode, and info is appended to either. When
                ' neither element exists, errMessage keeps the value the caller passed in, and
                ' False is still returned.
                If Not doc1.SelectSingleNode("//ErrorMessage") Is Nothing Then
                    errMessage = doc1.SelectSingleNode("//ErrorMessage").InnerText & " " & info
                ElseIf Not doc1.SelectSingleNode("//ErrorCode") Is Nothing Then
                    errMessage = doc1.SelectSingleNode("//ErrorCode").InnerText & " " & info
                End If
                Return False
            End If
        Else
            ' Reached only when the query returned no rows.
            Return False
        End If
    End Function



End Class
End Namespace
