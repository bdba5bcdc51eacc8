Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' The write jobs that post documents into SAP Business One through the DI API stand-in, and the rules they rest on.
''' </summary>
Public Class DocumentTests

    ''' <summary>
    ''' Builds a sales-order body whose header values are fixed apart from RefId and ReferenceNo,
    ''' which is "PO-" followed by the RefId, so SalesOrder("SO1", ...) carries ReferenceNo
    ''' "PO-SO1". It returns a JObject so that a test can blank or replace one header field, or add
    ''' Attachments, before posting.
    ''' </summary>
    Private Shared Function SalesOrder(ByVal refId As String, ParamArray items() As Object) As JObject
        Return JObject.FromObject(New With {
            .RefId = refId, .DocumentDate = "20261216", .DeliveryDate = "20261220", .ReferenceNo = "PO-" & refId, .Branch = "1",
            .CardCode = "C0001", .Currency = "INR", .DocumentSeries = "1701", .ContactPerson = "1", .SalesExecutive = "1",
            .PaymentTerm = "2", .BillToAddress = "BILL-MAIN", .ShipToAddress = "SHIP-MAIN", .ShippingType = "1", .Remarks = "portal",
            .DeliveryTerms = "Door delivery", .Transporter = "Shree Roadways", .Destination = "Mumbai", .Items = items})
    End Function

    ''' <summary>
    ''' Amount is qty × price and TaxAmount is 18% of that, so Line("FG0001", 2, 250) gives 500 and
    ''' 90. BatchQuantity equals the line quantity, so batch B-W-002 covers the whole line.
    ''' </summary>
    Private Shared Function Line(ByVal item As String, ByVal qty As Double, ByVal price As Double) As Object
        Return New With {.ItemCode = item, .Quantity = qty, .Warehouse = "WH01", .Price = price, .DiscountPercent = 0,
                         .Amount = qty * price, .TaxCode = "GST18", .TaxAmount = qty * price * 0.18, .Scheme = "S1", .PackSize = "1L",
                         .BatchNo = "B-W-002", .BatchQuantity = qty}
    End Function

    ''' <summary>The DocEntry of the document a message names by its number, e.g. "Your Order No. SO/3 ...".</summary>
    Friend Shared Function EntryOf(ByVal table As String, ByVal message As String) As Integer
        ' Takes the digits after the first run of capitals and a slash, so "Your Order No. SO/3
        ' ..." gives "3". That number is a DocNum, and the lookup turns it into the DocEntry that
        ' lines and attachments are keyed by. The table name is joined into the SQL text, so
        ' callers pass only literal table names; the number goes as a parameter.
        Dim number As String = Text.RegularExpressions.Regex.Match(message, "[A-Z]+/(\d+)").Groups(1).Value
        Return CInt(Scalar("SELECT DocEntry FROM " & table & " WHERE DocNum=@p0", number))
    End Function

    <Fact>
    Public Sub SalesOrderIsPostedWithLinesAttachmentAndCartCleared()
        ' A cart row is saved under the same RefId first, so the last check shows that posting the
        ' order removes it; with no cart row, the zero count would prove nothing.
        Post("/Api/Post_SaveCartItem", New With {.RefId = "SO1", .Items = {New With {.ItemCode = "FG0001", .Quantity = "2"}}})
        Dim order As JObject = SalesOrder("SO1", Line("FG0001", 2, 250), Line("FG0003", 1, 900))
        ' Attachments is added after the JObject is built; its AttachmentType "PO" is what the
        ' ATC1 check reads back through the header's AtcEntry.
        order("Attachments") = JArray.FromObject({New With {.FileName = "po", .Extension = "pdf", .SourcePath = "/tmp", .AttachmentType = "PO", .AttachmentRemarks = "copy"}})
        ' These tests pass "-0000" to Answer where a job must succeed and "-2222" where it must
        ' refuse; here the success message carries the order number that EntryOf resolves.
        Dim entry As Integer = EntryOf("ORDR", Answer(Post("/Api/Post_SalesOrder", order), "-0000"))
        Dim head As DataRow = Query("SELECT * FROM ORDR WHERE DocEntry=@p0", entry).Rows(0)
        Assert.Equal("C0001", CStr(head("CardCode")))
        Assert.Equal("2026-12-16", CStr(head("DocDate")))
        Assert.Equal("Mumbai", CStr(head("U_Destination")))
        ' DocTotal is the line amounts plus their tax: 2 × 250 = 500 with 90 tax and 1 × 900 = 900
        ' with 162 tax, 1652 in all, compared to two decimal places.
        Assert.Equal(500 + 90 + 900 + 162, CDbl(head("DocTotal")), 2)
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM RDR1 WHERE DocEntry=@p0", entry))
        Assert.Equal("PO", CStr(Scalar("SELECT U_ATCHTYPE FROM ATC1 WHERE AbsEntry=@p0", head("AtcEntry"))))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM [@GARROLIN_TEMP_CART] WHERE RefId='SO1'"))
    End Sub

    <Fact>
    Public Sub SalesOrderRallevioKeepsChosenBatches()
        ' The batch check is keyed by this order's DocEntry in SODocEntry, so batch rows of other
        ' orders cannot satisfy it.
        Dim order As JObject = SalesOrder("SO2", Line("FG0001", 3, 250))
        Dim entry As Integer = EntryOf("ORDR", Answer(Post("/Api/Post_SalesOrder_RALLEVIO", order), "-0000"))
        Assert.Equal("Y", CStr(Scalar("SELECT U_ORD_CRTD FROM ORDR WHERE DocEntry=@p0", entry)))
        Assert.Equal("B-W-002", CStr(Scalar("SELECT BatchNo FROM [@GARROLIN_SO_BATCH] WHERE SODocEntry=@p0 AND ItemCode='FG0001'", entry)))
    End Sub

    <Fact>
    Public Sub SalesOrderRules()
        ' The order count is taken before the four refused posts, so the final check shows that
        ' none of them stored a header. Each case starts from a fresh SalesOrder, so only one
        ' field differs from a valid order.
        Dim before As Object = Scalar("SELECT COUNT(*) FROM ORDR")
        Dim blankDate As JObject = SalesOrder("SO3", Line("FG0001", 1, 250))
        blankDate("DocumentDate") = ""
        Assert.Equal("Document Date is blank. ", Answer(Post("/Api/Post_SalesOrder", blankDate), "-2222"))
        Dim noSeries As JObject = SalesOrder("SO3", Line("FG0001", 1, 250))
        noSeries("DocumentSeries") = "0"
        Assert.Equal("Series not found.", Answer(Post("/Api/Post_SalesOrder", noSeries), "-2222"))
        ' FG0002 is ordered 10 at a time while the message reports only 5; Contains checks just
        ' the part naming the item and that figure.
        Assert.Contains("FG0002 has only 5", Answer(Post("/Api/Post_SalesOrder", SalesOrder("SO3", Line("FG0002", 10, 260))), "-2222"))
        ' The DI API refuses an item the company does not hold; its message comes back and nothing is stored.
        Assert.Contains("ZZ999", Answer(Post("/Api/Post_SalesOrder_RALLEVIO", SalesOrder("SO3", Line("FG0001", 1, 250), Line("ZZ999", 0, 1))), "-2222"))
        ' Both counts come back as the same scalar type, so Equal on the two Objects compares
        ' their values.
        Assert.Equal(before, Scalar("SELECT COUNT(*) FROM ORDR"))
    End Sub

    ''' <summary>
    ''' Builds an invoice body as an anonymous object, Friend so EInvoiceTests can post it too. The
    ''' single FG0001 line at 250 has Amount qty × 250 and TaxAmount qty × 45, 18% of the price;
    ''' Invoice("AR2", 4) gives 1000 plus 180, the 1180 the incoming payment must carry.
    ''' </summary>
    Friend Shared Function Invoice(ByVal refId As String, ByVal qty As Double) As Object
        Return New With {.RefId = refId, .DocumentDate = "20261216", .DeliveryDate = "20261231", .ReferenceNo = "R-" & refId, .Branch = "1",
            .CardCode = "C0001", .Currency = "INR", .DocumentSeries = "1301", .ContactPerson = "1", .SalesExecutive = "1", .PaymentTerm = "2",
            .BillToAddress = "BILL-MAIN", .ShipToAddress = "SHIP-MAIN", .ShippingType = "1", .Remarks = "portal", .DocumentSeriesName = "INV",
            .Items = {New With {.DocEntry = "", .LineNum = "", .ItemCode = "FG0001", .Quantity = qty, .Warehouse = "WH01", .Price = 250.0,
                                .DiscountPercent = 0.0, .Amount = qty * 250, .TaxCode = "GST18", .TaxAmount = qty * 45, .Scheme = "S1"}}}
    End Function

    <Fact>
    Public Sub ARInvoiceTakesBatchesAndDrawsDownPayment()
        ' The batch is saved under RefId AR1 before the invoice with that RefId is posted; the
        ' invoice line names no batch, so the B-W-002 found in IBT1 comes from these saved
        ' details.
        Post("/Api/Post_SaveBatch_Details", New With {.RefId = "AR1", .Items = {New With {.ItemCode = "FG0001", .BatchNo = "B-W-002", .Quantity = "2"}}})
        Dim entry As Integer = EntryOf("OINV", Answer(Post("/Api/Post_ARInvoice", Invoice("AR1", 2)), "-0000"))
        ' BaseType 13 is the object code that the base-document routes in ReadTests map to OINV,
        ' so this batch row belongs to the new invoice.
        Assert.Equal("B-W-002", CStr(Scalar("SELECT BatchNum FROM IBT1 WHERE BaseType=13 AND BaseEntry=@p0", entry)))
        ' The amount drawn from the open down payment is the line total plus tax: 500 + 90.
        Assert.Equal(590.0, CDbl(Scalar("SELECT DrawnSum FROM INV9 WHERE DocEntry=@p0 AND BaseAbs=1", entry)), 2)
    End Sub

    <Fact>
    Public Sub ARInvoiceWithIncomingPaymentPaysIt()
        ' RCT2 is joined to its payment header through DocNum, and RCT2.DocEntry holds the invoice
        ' that is paid, with InvType 13.
        Dim entry As Integer = EntryOf("OINV", Answer(Post("/Api/Post_ARInvoiceWithIncomingPayment", Invoice("AR2", 4)), "-0000"))
        Dim paid As DataRow = Query("SELECT R.InvType, O.CashSum FROM RCT2 R JOIN ORCT O ON O.DocEntry=R.DocNum WHERE R.DocEntry=@p0", entry).Rows(0)
        Assert.Equal(13L, paid("InvType"))
        Assert.Equal(1180.0, CDbl(paid("CashSum")), 2)
        ' The payment applies the invoice's total, so the dealer's report shows nothing due on it.
        Dim report As JToken = GetTable("/Api/Get_Invoicewise_Report_FENDABEX").Single(Function(r) CInt(r("DocEntry")) = entry)
        Assert.Equal(0.0, CDbl(report("DueAmount")), 2)
        ' A payment that cannot be posted (dealer2's branch has no receipt series) takes its invoice back.
        Dim count As Object = Scalar("SELECT COUNT(*) FROM OINV")
        Assert.Equal("Series not found", Answer(PostAs("dealer2", "dealer2pw", "/Api/Post_ARInvoiceWithIncomingPayment", Invoice("AR3", 1)), "-2222"))
        Assert.Equal(count, Scalar("SELECT COUNT(*) FROM OINV"))
    End Sub

    <Fact>
    Public Sub ARDownPaymentInvoiceIsStoredAndPaid()
        ' The body names no CardCode and no document date, yet the stored document belongs to
        ' C0001, the default caller's customer. Its single line is 900 with 162 tax, which makes
        ' the 1062 that the payment must carry.
        Dim request = New With {.RefId = "DPI1", .Branch = "1", .DocumentSeries = "20301", .SalesExecutive = "1", .Currency = "INR",
            .ContactPerson = "1", .PaymentTerm = "1", .ShipToAddress = "SHIP-MAIN", .BillToAddress = "BILL-MAIN", .ShippingType = "1",
            .Remarks = "advance", .Items = {New With {.ItemCode = "FG0003", .Warehouse = "WH01", .Quantity = 1.0, .TaxCode = "GST18",
                                                      .TaxAmount = 162.0, .DiscountPer = 0.0, .Amount = 900.0, .Scheme = "S1"}}}
        Dim entry As Integer = EntryOf("ODPI", Answer(Post("/Api/Post_ARDownPaymentInvoice", request), "-0000"))
        Assert.Equal("C0001", CStr(Scalar("SELECT CardCode FROM ODPI WHERE DocEntry=@p0 AND ObjType=203", entry)))
        Assert.Equal(1062.0, CDbl(Scalar("SELECT O.CashSum FROM RCT2 R JOIN ORCT O ON O.DocEntry=R.DocNum WHERE R.DocEntry=@p0 AND R.InvType=203", entry)), 2)
    End Sub

    <Fact>
    Public Sub PurchaseBillCopiesTheARInvoice()
        ' The body carries only DocKey "1". Every expected value below (vendor V0001, date
        ' 2026-11-06, ten units of FG0001 and batch B-W-001 under BaseType 18) comes from stored
        ' document 1, not from the request.
        Dim message As String = Answer(Post("/Api/Post_PurchaseBill", New With {.DocKey = "1"}), "-0000")
        Dim entry As Integer = EntryOf("OPCH", message)
        Dim head As DataRow = Query("SELECT CardCode, DocDate, Comments FROM OPCH WHERE DocEntry=@p0", entry).Rows(0)
        Assert.Equal("V0001", CStr(head("CardCode")))
        Assert.Equal("2026-11-06", CStr(head("DocDate")))
        Assert.Equal(10.0, CDbl(Scalar("SELECT Quantity FROM PCH1 WHERE DocEntry=@p0 AND ItemCode='FG0001'", entry)))
        Assert.Equal("B-W-001", CStr(Scalar("SELECT BatchNum FROM IBT1 WHERE BaseType=18 AND BaseEntry=@p0", entry)))
    End Sub

    <Fact>
    Public Sub PurchaseBillFromAPortalInvoiceCarriesItsAmounts()
        ' The portal sends the invoice line's total after discount and no unit price; the bill copies price and discount.
        Dim request As JObject = JObject.FromObject(Invoice("PB1", 2))
        ' A 10% discount on 2 × 250 = 500 leaves 450, so Amount is set to match.
        request("Items")(0)("DiscountPercent") = 10
        request("Items")(0)("Amount") = 450
        Dim source As Integer = EntryOf("OINV", Answer(Post("/Api/Post_ARInvoiceWithIncomingPayment", request), "-0000"))
        Dim entry As Integer = EntryOf("OPCH", Answer(Post("/Api/Post_PurchaseBill", New With {.DocKey = CStr(source)}), "-0000"))
        Dim line As DataRow = Query("SELECT Price, LineTotal FROM PCH1 WHERE DocEntry=@p0", entry).Rows(0)
        Assert.Equal(250.0, CDbl(line("Price")), 2)
        ' Price 250 and LineTotal 450 show that both price and discount reached the bill: 2 × 250
        ' × 0.9 = 450.
        Assert.Equal(450.0, CDbl(line("LineTotal")), 2)
    End Sub

    <Fact>
    Public Sub CreditMemoLinesBasedOnInvoiceAndReturnRequest()
        Dim request As JObject = JObject.FromObject(New With {.RefId = "CM1", .Branch = "1", .CardCode = "C0001", .DocumentSeries = "1401",
            .Items = {New With {.ItemCode = "FG0001", .Warehouse = "WH01", .Quantity = 1.0, .TaxCode = "GST18", .BaseType = "13", .BaseEntry = "1", .BaseLine = "0", .BaseRef = "INV/1"},
                      New With {.ItemCode = "FG0001", .Warehouse = "WH01", .Quantity = 1.0, .TaxCode = "GST18", .BaseType = "234000031", .BaseEntry = "1", .BaseLine = "0", .BaseRef = "RR/1"}}})
        Dim entry As Integer = EntryOf("ORIN", Answer(Post("/Api/Post_ARCreditMemo", request), "-0000"))
        Dim lines As DataTable = Query("SELECT BaseType, BaseEntry, ItemCode FROM RIN1 WHERE DocEntry=@p0 ORDER BY LineNum", entry)
        Assert.Equal({13L, 234000031L}, lines.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("BaseType"))).ToArray())
        Assert.Equal("DI API : Based on Return Request No : RR/1", CStr(Scalar("SELECT Comments FROM ORIN WHERE DocEntry=@p0", entry)))
        ' Each line takes its base line's price and tax for the one unit taken: 2 x (250 + 45).
        Assert.Equal(590.0, CDbl(Scalar("SELECT DocTotal FROM ORIN WHERE DocEntry=@p0", entry)), 2)
        ' A line based on an invoice line that is not stored is refused and nothing is kept.
        request("Items")(1)("BaseLine") = "9"
        Dim count As Object = Scalar("SELECT COUNT(*) FROM ORIN")
        Assert.Contains("does not exist", Answer(Post("/Api/Post_ARCreditMemo", request), "-2222"))
        Assert.Equal(count, Scalar("SELECT COUNT(*) FROM ORIN"))
    End Sub

    <Fact>
    Public Sub DownPaymentRequestHasALinePerAmount()
        ' Two amount-only items, 2500 and 1000: the stored document totals 3500 and has one DPI1
        ' line for each amount, both on item ADV0000001, which the request never names.
        Dim request = New With {.Dealer = "C0001", .PayType = "NEFT", .CustRefNo = "UTR-1", .BankCode = "HDFC", .ACNumber = "5010",
            .CustBankAddr = "Andheri", .Items = {New With {.Amount = 2500.0}, New With {.Amount = 1000.0}}}
        Dim message As String = Answer(Post("/Api/Post_ARDownPayment", request), "-0000")
        ' This message gives a bare number after "No. ", which the test uses directly as DocEntry
        ' instead of resolving a DocNum through EntryOf.
        Dim entry As Integer = CInt(Text.RegularExpressions.Regex.Match(message, "No\. (\d+)").Groups(1).Value)
        Dim head As DataRow = Query("SELECT DpmType, DocTotal, U_PAYTYPE, U_USERCODE FROM ODPI WHERE DocEntry=@p0", entry).Rows(0)
        Assert.Equal(0L, head("DpmType"))
        Assert.Equal(3500.0, CDbl(head("DocTotal")), 2)
        Assert.Equal("dealer1", CStr(head("U_USERCODE")))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM DPI1 WHERE DocEntry=@p0 AND ItemCode='ADV0000001'", entry))
    End Sub

    <Fact>
    Public Sub StockConversionReceivesThenIssues()
        ' One call carries both sides, 2 units of FG0003 to receive and 8 of FG0001 to issue, with
        ' the quantities sent as strings; the answer names the receipt GR/n and the issue GI/n.
        Dim request = New With {.RefId = "SC1", .Remark = "repack",
            .ReceiptItems = {New With {.ItemCode = "FG0003", .Warehouse = "WH01", .ReceptQuantity = "2"}},
            .IssueItems = {New With {.ItemCode = "FG0001", .Warehouse = "WH01", .IssueQuantity = "8"}}}
        Dim message As String = Answer(Post("/Api/Post_StockConversion", request), "-0000")
        Dim receipt As String = Text.RegularExpressions.Regex.Match(message, "GR/(\d+)").Groups(1).Value
        Assert.Equal(59L, Scalar("SELECT ObjType FROM OIGN WHERE DocNum=@p0", receipt))
        ' The issue's Ref2 holds the receipt's number, which ties together the two documents of
        ' one conversion.
        Assert.Equal(receipt, CStr(Scalar("SELECT Ref2 FROM OIGE WHERE DocNum=@p0", Text.RegularExpressions.Regex.Match(message, "GI/(\d+)").Groups(1).Value)))
    End Sub

    <Fact>
    Public Sub PriceListChangeNeedsApprovalThenIsApproved()
        Dim change = New With {.RefId = "PL1", .Items = {New With {.PriceListNumber = "2", .ItemCode = "FG0002", .NewPrice = 255.0, .Remark = "revision", .EffectiveDate = "20270101"}}}
        ' A user with no approval template is refused and the requested price is not kept.
        Assert.Equal("Approval Template not found", Answer(Post("/Api/Post_UpdatePriceList", change), "-2222"))
        Assert.True(IsDBNull(Scalar("SELECT U_NEWPRICE FROM ITM1 WHERE ItemCode='FG0002' AND PriceList=2")))
        ' As admin, the same change is accepted but held: U_NEWPRICE is 255, U_EFFDATE reads back
        ' 20270101 as 2027-01-01, and U_APPROVAL is "P". Price itself is checked only after the
        ' approval post.
        Answer(PostAs("admin", "adminpw", "/Api/Post_UpdatePriceList", change), "-0000")
        Dim price As DataRow = Query("SELECT Price, U_NEWPRICE, U_EFFDATE, U_APPROVAL FROM ITM1 WHERE ItemCode='FG0002' AND PriceList=2").Rows(0)
        Assert.Equal(255.0, CDbl(price("U_NEWPRICE")))
        Assert.Equal("2027-01-01", CStr(price("U_EFFDATE")))
        Assert.Equal("P", CStr(price("U_APPROVAL")))
        ' The approval header stores the bracketed template code [PLAPR], while the check below
        ' compares detail rows against the unbracketed PLAPR.
        Assert.Equal("approver", CStr(Scalar("SELECT D.U_APRVUID FROM [@GARROLIN_DR_APRVD] D JOIN [@GARROLIN_DD_APRVH] H ON H.DocEntry=D.DocEntry WHERE H.U_TEMPCODE='[PLAPR]' AND H.U_DRFKEY='2'")))
        ' The approvers are the price-list template's only, not those of admin's sales-order template.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM [@GARROLIN_DR_APRVD] D JOIN [@GARROLIN_DD_APRVH] H ON H.DocEntry=D.DocEntry WHERE H.U_TEMPCODE='[PLAPR]' AND D.U_TEMPCODE<>'PLAPR'"))
        ' The approval post takes the same body; only after it does Price become 255 and
        ' U_APPROVAL "A".
        Answer(Post("/Api/Post_UpdatePriceListForApproval", change), "-0000")
        price = Query("SELECT Price, U_APPROVAL FROM ITM1 WHERE ItemCode='FG0002' AND PriceList=2").Rows(0)
        Assert.Equal(255.0, CDbl(price("Price")))
        Assert.Equal("A", CStr(price("U_APPROVAL")))
    End Sub

    <Fact>
    Public Sub DeliveryPerShopFromSavedOrderLines()
        Dim before As Long = CLng(Scalar("SELECT COUNT(*) FROM ODLN"))
        Dim request = New With {.RefId = "DL1", .Branch = "1", .Items = {
            New With {.DocEntry = "1", .LineNum = "0", .Shop = "SHOP-A", .CardCode = "C0001", .ItemCode = "FG0001", .BatchNo = "B-W-002", .Quantity = "10"},
            New With {.DocEntry = "1", .LineNum = "1", .Shop = "SHOP-B", .CardCode = "C0001", .ItemCode = "FG0003", .BatchNo = "B-P-001", .Quantity = "2"}}}
        Assert.Equal("Delivery created  successfully.", Answer(Post("/Api/PostDelivery", request), "-0000"))
        ' Each delivery line is joined to its IBT1 batch row by BaseType 15, entry and line
        ' number, so a line without a batch row drops out of the result.
        Dim lines As DataTable = Query("SELECT L.ItemCode, L.Quantity, B.BatchNum FROM DLN1 L JOIN IBT1 B ON B.BaseType=15 AND B.BaseEntry=L.DocEntry AND B.BaseLinNum=L.LineNum WHERE L.DocEntry>@p0 ORDER BY L.DocEntry", before)
        Assert.Equal({"FG0001", "FG0003"}, lines.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ItemCode"))).ToArray())
        Assert.Equal("B-W-002", CStr(lines.Rows(0)("BatchNum")))
        ' After delivery, order 1's U_STATUS is "SC", and the temporary delivery rows for RefId
        ' DL1 are gone.
        Assert.Equal("SC", CStr(Scalar("SELECT U_STATUS FROM ORDR WHERE DocEntry=1")))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM [@GARROLIN_TEMP_DELIVERYPOST] WHERE REFID='DL1'"))
    End Sub

    Private Shared Function Checked(ByVal delivery As String, ByVal item As String, ByVal batch As String, ByVal batchQty As Double, ByVal input As Double, ByVal status As String) As Object
        Return New With {.DODocEntry = delivery, .DOLineNum = "0", .ItemCode = item, .BatchNo = batch, .BatchQuantity = batchQty,
                         .Quantity = input, .InputQuantity = input, .Shop = "SHOP-A", .Remark = "QC " & status, .Status = status}
    End Function

    <Fact>
    Public Sub ReturnFromDeliveryMakesReturnsOfRejectedRowsOnly()
        ' Delivery 1 is accepted whole; delivery 2 has the rejected row, so only it gets a return.
        Dim before As Long = CLng(Scalar("SELECT COUNT(*) FROM ORDN"))
        Dim request = New With {.RefId = "QC1", .SODocEntry = "1", .Branch = "1", .CardCode = "C0001",
            .Items = {Checked("1", "FG0001", "B-W-001", 10, 10, "Y"), Checked("2", "FG0003", "B-P-001", 2, 2, "N")}}
        Assert.Equal("QC checked successfully. ", Answer(Post("/Api/PostReturnFromDelivery", request), "-0000"))
        ' There is exactly one new return, and its first line is based on delivery 2's FG0003, the
        ' rejected row; order 1's status then becomes "CA".
        Assert.Equal(before + 1, CLng(Scalar("SELECT COUNT(*) FROM ORDN")))
        Dim line As DataRow = Query("SELECT * FROM RDN1 WHERE DocEntry=(SELECT MAX(DocEntry) FROM ORDN)").Rows(0)
        Assert.Equal(2L, line("BaseEntry"))
        Assert.Equal("FG0003", CStr(line("ItemCode")))
        Assert.Equal("CA", CStr(Scalar("SELECT U_STATUS FROM ORDR WHERE DocEntry=1")))
    End Sub

    <Fact>
    Public Sub ReturnFromDeliveryLinesAndTransaction()
        ' Delivery 1's line rejected in two batches becomes one return line of its quantity, with both batches.
        Dim rows As JArray = JArray.FromObject({Checked("1", "FG0001", "B-W-001", 6, 6, "N"), Checked("1", "FG0001", "B-W-002", 4, 4, "N")})
        ' Quantity is raised to the delivery line's full 10 on both rows, while each InputQuantity
        ' stays at its batch's 6 or 4; 6 + 4 = 10 is the single return line read back as "0:10",
        ' with one IBT1 row per batch.
        For Each row As JToken In rows
            row("Quantity") = 10
        Next
        Dim request As JObject = JObject.FromObject(New With {.RefId = "QC3", .SODocEntry = "1", .Branch = "1", .CardCode = "C0001"})
        request("Items") = rows
        Assert.Equal("QC checked successfully. ", Answer(Post("/Api/PostReturnFromDelivery", request), "-0000"))
        Dim entry As Long = CLng(Scalar("SELECT MAX(DocEntry) FROM ORDN"))
        Assert.Equal({"0:10"}, Query("SELECT LineNum, Quantity FROM RDN1 WHERE DocEntry=@p0", entry).Rows.Cast(Of DataRow).Select(Function(r) r("LineNum") & ":" & r("Quantity")).ToArray())
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM IBT1 WHERE BaseType=16 AND BaseEntry=@p0", entry))
        ' Returns of two deliveries are kept together or not at all: the second's line does not exist.
        Dim failing As JObject = JObject.FromObject(New With {.RefId = "QC3", .SODocEntry = "1", .Branch = "1", .CardCode = "C0001",
            .Items = {Checked("1", "FG0001", "B-W-001", 10, 10, "N"), Checked("2", "FG0003", "B-P-001", 2, 2, "N")}})
        failing("Items")(1)("DOLineNum") = "9"
        Assert.Contains("does not exist", Answer(Post("/Api/PostReturnFromDelivery", failing), "-2222"))
        ' The largest ORDN DocEntry is unchanged, so delivery 1's valid row did not produce a
        ' return either.
        Assert.Equal(entry, CLng(Scalar("SELECT MAX(DocEntry) FROM ORDN")))
    End Sub

    <Fact>
    Public Sub ReturnFromDeliveryQuantityChecks()
        Dim accepted = New With {.RefId = "QC2", .SODocEntry = "1", .Branch = "1", .CardCode = "C0001", .Items = {Checked("1", "FG0001", "B-W-001", 10, 9, "Y")}}
        ' These messages, leading space and spelling included, are compared whole.
        Assert.Equal(" Batch [B-W-001] Qty missmatched.", Answer(Post("/Api/PostReturnFromDelivery", accepted), "-2222"))
        Dim rejected = New With {.RefId = "QC2", .SODocEntry = "1", .Branch = "1", .CardCode = "C0001", .Items = {Checked("2", "FG0003", "B-P-001", 2, 3, "N")}}
        Assert.Equal(" Batch [B-P-001] against input qty is more.", Answer(Post("/Api/PostReturnFromDelivery", rejected), "-2222"))
    End Sub

    <Fact>
    Public Sub ARInvoicePerDeliveryItem()
        ' The two rows are deliveries 1 and 2 of order 1. The answer lists one invoice per
        ' delivery in a bracketed list that starts with a comma, e.g. "[,INV/7,INV/8]".
        Dim before As Long = CLng(Scalar("SELECT MAX(DocEntry) FROM OINV"))
        Dim request = New With {.RefId = "AD1", .Branch = "1", .Items = {
            New With {.SODocEntry = "1", .DODocKey = "1", .CardCode = "C0001"}, New With {.SODocEntry = "1", .DODocKey = "2", .CardCode = "C0001"}}}
        Assert.Matches("A/R Invoice No \[,INV/\d+,INV/\d+\] created", Answer(Post("/Api/PostARInvoiceFromDelivery", request), "-0000"))
        Dim lines As DataTable = Query("SELECT BaseEntry, ItemCode FROM INV1 WHERE DocEntry>@p0 ORDER BY DocEntry", before)
        ' Each new invoice line is based on its delivery: delivery 1 gives FG0001 and delivery 2
        ' gives FG0003, read in DocEntry order; order 1's status then becomes "IN".
        Assert.Equal({"1:FG0001", "2:FG0003"}, lines.Rows.Cast(Of DataRow).Select(Function(r) r("BaseEntry") & ":" & CStr(r("ItemCode"))).ToArray())
        Assert.Equal("IN", CStr(Scalar("SELECT U_STATUS FROM ORDR WHERE DocEntry=1")))
    End Sub

    <Fact>
    Public Sub BusinessPartnerShipToAddressIsAddedAndMadeDefault()
        Dim request = New With {.BPCode = "C0003", .Defalult = "Y", .Addresses = {New With {.LineId = 0, .AddressType = "S", .AddressId = "SHIP-GODOWN",
            .Street = "MG Road", .City = "Mumbai", .ZipCode = "400001", .Country = "IN", .State = "MH", .GSTN = "27AAACM3333C1Z7", .GSTType = "1"}}}
        Assert.Equal("C0003 address updation successful", Answer(Post("/Api/Post_BP_ShipToAdress", request), "-0000"))
        Assert.Equal("MG Road", CStr(Scalar("SELECT Street FROM CRD1 WHERE CardCode='C0003' AND Address='SHIP-GODOWN' AND AdresType='S'")))
        Assert.Equal("SHIP-GODOWN", CStr(Scalar("SELECT ShipToDef FROM OCRD WHERE CardCode='C0003'")))
    End Sub

    ''' <summary>
    ''' One cart-assignment row, always under RefId CA1, for sales order 1 unless another is given.
    ''' SalesOrderNo is "SO/" plus the order, which is why the refusals quote "[SO/1]".
    ''' </summary>
    Private Shared Function Cart(ByVal colour As String, ByVal tray As String, Optional ByVal order As String = "1") As Object
        Return New With {.RefId = "CA1", .Items = {New With {.SalesOrderDocEntry = order, .SalesOrderNo = "SO/" & order, .SalesOrderDate = "20261102",
            .CardCode = "C0001", .CardName = "Sharma Traders", .TreyColorCode = colour, .TreyNo = tray, .Remarks = "rack 4", .Branch = "1"}}}
    End Function

    <Fact>
    Public Sub CartAssignmentMakesPickListAndAssignment()
        Assert.Equal("Your Card Assignment. done successfully submitted.", Answer(Post("/Api/Post_SaveCardAssignment", Cart("RED", "T1")), "-0000"))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM PKL1 WHERE OrderEntry=1 AND AbsEntry=(SELECT MAX(AbsEntry) FROM OPKL)"))
        Assert.Equal("T1", CStr(Scalar("SELECT U_TREYNO FROM [@GARROLIN_DR_CARTASGD] WHERE DocEntry=(SELECT MAX(DocEntry) FROM [@GARROLIN_DD_CARTASGH])")))
        ' An order whose first line was deleted keeps its line 1, and the pick list releases that line.
        Dim entry As Integer = EntryOf("ORDR", Answer(Post("/Api/Post_SalesOrder", SalesOrder("CA2", Line("FG0001", 1, 250), Line("FG0003", 1, 900))), "-0000"))
        ' The new order's LineNum 0 row is deleted directly from RDR1 before the tray assignment,
        ' leaving only LineNum 1.
        Query("DELETE FROM RDR1 WHERE DocEntry=@p0 AND LineNum=0", entry)
        Answer(Post("/Api/Post_SaveCardAssignment", Cart("RED", "T3", CStr(entry))), "-0000")
        ' OrderLine 1 on the pick row shows that the stored line number is used rather than the
        ' line's position, which would be 0.
        Assert.Equal(1L, Scalar("SELECT OrderLine FROM PKL1 WHERE OrderEntry=@p0", entry))
    End Sub

    <Fact>
    Public Sub TraysMustBeAssigned()
        Assert.Equal("Tray Color Code must be assign In Sales Order No. [SO/1]", Answer(Post("/Api/Post_SaveCardAssignment", Cart("", "T1")), "-2222"))
        ' A tray of one space is refused like the blank colour above, so a value that looks blank
        ' does not count as assigned.
        Assert.Equal("Tray No. must be assign In Sales Order No. [SO/1]", Answer(Post("/Api/Post_SaveCardAssignment", Cart("RED", " ")), "-2222"))
        Dim pick = New With {.RefId = "SP1", .ActionType = "P", .Items = {New With {.Trey = "", .Shop = "SHOP-A", .SalesOrderDocEntry = "1", .LineId = "0", .SalesOrderNo = "SO/1"}}}
        Assert.Equal("Tray must be assign In Sales Order No. [SO/1]", Answer(Post("/Api/Post_ShopPickList", pick), "-2222"))
    End Sub

    <Fact>
    Public Sub ShopPickListIsStored()
        Dim pick = New With {.RefId = "SP2", .ActionType = "P", .Items = {New With {.Trey = "T2", .Shop = "SHOP-A", .SalesOrderDocEntry = "1", .LineId = "0",
            .SalesOrderNo = "SO/1", .ItemCode = "FG0001", .ItemName = "Paint White 1L", .UOM = "NOS", .Quantity = "4", .SelectedBatchNo = "B-W-001",
            .ExpiryDate = "20270630", .Remark = "front rack"}}}
        Dim message As String = Answer(Post("/Api/Post_ShopPickList", pick), "-0000")
        ' The new pick list's DocEntry is the first bracketed number in the answer; its header and
        ' its tray T2 detail are read under it.
        Dim entry As String = Text.RegularExpressions.Regex.Match(message, "\[(\d+)\]").Groups(1).Value
        Assert.Equal("P", CStr(Scalar("SELECT U_ACTIONTYP FROM [@GARROLIN_DD_SHPKLSH] WHERE DocEntry=@p0", entry)))
        Assert.Equal("B-W-001", CStr(Scalar("SELECT U_SELBATCH FROM [@GARROLIN_DR_SHPKLSTD] WHERE DocEntry=@p0 AND U_TRAY='T2'", entry)))
    End Sub

    <Fact>
    Public Sub RoleMasterAndItsDetails()
        Dim role = New With {.RefId = "RL1", .Items = {New With {.RoleCode = "SALES", .RoleName = "Sales team"}, New With {.RoleCode = "STORE", .RoleName = "Store team"}}}
        Assert.Equal("Role Added successfully.", Answer(Post("/Api/Post_SaveRoleMaster", role), "-0000"))
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM [@GARROLIN_MD_ROLEMSTR] WHERE Code IN ('SALES', 'STORE')"))
        Dim details = New With {.RefId = "RL1", .RoleCode = "SALES", .Items = {New With {.MenuCode = "SO", .MenuName = "Sales Order", .Access = "F"}}}
        Assert.Equal("Role list Added successfully.", Answer(Post("/Api/Post_SaveRoleDetails", details), "-0000"))
        Assert.Equal("F", CStr(Scalar("SELECT U_AUTHTYPE FROM [@GARROLIN_MR_ROLEDTLS] WHERE Code='SALES' AND U_FORMCODE='SO'")))
        ' A role that does not exist has no details to add to.
        details = New With {.RefId = "RL1", .RoleCode = "NOROLE", .Items = details.Items}
        Assert.Contains("No matching records", Answer(Post("/Api/Post_SaveRoleDetails", details), "-2222"))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM [@GARROLIN_MR_ROLEDTLS] WHERE Code='NOROLE'"))
    End Sub

End Class
