' Stand-in for the GST e-invoice (IRP) and e-way bill service: generates IRNs, returns them by IRN and
' issues e-way bills on an IRN, keeping everything in memory. Usage: EInvoice <port>
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    Const PathGen As String = "/eicore/v1.03/Invoice"
    Const PathGet As String = "/eicore/v1.03/Invoice/irn/"
    Const PathEwb As String = "/eiewb/v1.03/ewaybill"
    Const Stamp As String = "yyyy-MM-dd HH:mm:ss"

    Class IrnRecord
        Public Irn, AckDt, SignedInvoice, SignedQRCode, EwbDt, EwbValidTill As String
        Public AckNo, EwbNo As Long
    End Class

    ReadOnly Issued As New Dictionary(Of String, IrnRecord)
    Dim NextAck As Long = 112610000000001
    Dim NextEwb As Long = 331000000001

    Sub Main(args As String())
        Dim port = Integer.Parse(args(0))
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"listening on 127.0.0.1:{port}")
        ' One request at a time, so the in-memory state needs no locking.
        Do
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
                Try
                    Send(ctx, 500, Fail("5000", ex.Message))
                Catch
                End Try
            End Try
        Loop
    End Sub

    Sub Handle(ctx As HttpListenerContext)
        Dim method = ctx.Request.HttpMethod
        Dim path = ctx.Request.Url.AbsolutePath
        Console.WriteLine($"{method} {path}")
        If method = "POST" AndAlso path = PathGen Then
            Send(ctx, 200, WithBody(ctx, AddressOf Generate))
        ElseIf method = "GET" AndAlso path.StartsWith(PathGet) AndAlso path.Length > PathGet.Length Then
            Dim rec As IrnRecord = Nothing
            If Issued.TryGetValue(path.Substring(PathGet.Length), rec) Then
                Send(ctx, 200, Reply(Details(rec)))
            Else
                Send(ctx, 200, Fail("2283", "IRN details are not found"))
            End If
        ElseIf method = "POST" AndAlso path = PathEwb Then
            Send(ctx, 200, WithBody(ctx, AddressOf EwayBill))
        Else
            Send(ctx, 404, Fail("404", "Not found"))
        End If
    End Sub

    ' Reads the request body as a JSON object (dates kept as text) and passes it to the handler.
    Function WithBody(ctx As HttpListenerContext, handler As Func(Of JObject, JObject)) As JObject
        Dim text As String
        Using sr As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            text = sr.ReadToEnd()
        End Using
        Dim body As JObject
        Try
            Using jr As New JsonTextReader(New StringReader(text)) With {.DateParseHandling = DateParseHandling.None}
                body = JObject.Load(jr)
            End Using
        Catch ex As JsonReaderException
            Return Fail("5001", "Invalid JSON: " & ex.Message)
        End Try
        Return handler(body)
    End Function

    Function Generate(inv As JObject) As JObject
        Dim gstin = Str(inv, "SellerDtls.SGstin"), docTyp = Str(inv, "DocDtls.DocTyp")
        Dim docNo = Str(inv, "DocDtls.DocNo"), docDtText = Str(inv, "DocDtls.DocDt")
        If gstin = "" Then Return Fail("5002", "SellerDtls.SGstin is required")
        If docTyp = "" Then Return Fail("5002", "DocDtls.DocTyp is required")
        If docNo = "" Then Return Fail("5002", "DocDtls.DocNo is required")
        If docDtText = "" Then Return Fail("5002", "DocDtls.DocDt is required")
        Dim docDt As Date
        If Not Date.TryParseExact(docDtText, "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, docDt) Then
            Return Fail("5003", "DocDtls.DocDt must be in dd/MM/yyyy format")
        End If
        Dim items = TryCast(inv("ItemList"), JArray)
        If items Is Nothing OrElse items.Count = 0 Then Return Fail("5002", "ItemList must have at least one item")

        ' Financial year April-March, e.g. 15/05/2026 -> "2026-27", 10/02/2027 -> "2026-27".
        Dim fyStart = If(docDt.Month >= 4, docDt.Year, docDt.Year - 1)
        Dim fy = $"{fyStart}-{(fyStart + 1) Mod 100:00}"
        ' IRN = lower-case hex SHA-256 of the UTF-8 text SGstin & FY & DocTyp & DocNo, no separators,
        ' values as received (trimmed), e.g. "29ABCDE1234F1Z5" & "2026-27" & "INV" & "INV/001".
        Dim irn = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(gstin & fy & docTyp & docNo))).ToLowerInvariant()
        If Issued.ContainsKey(irn) Then Return Fail("2150", "Duplicate IRN", irn)

        Dim rec As New IrnRecord With {.Irn = irn, .AckNo = NextAck, .AckDt = Date.Now.ToString(Stamp, CultureInfo.InvariantCulture)}
        NextAck += 1
        ' Signed invoice: the invoice as received plus the acknowledgement; signed QR: key fields only.
        Dim signed = CType(inv.DeepClone(), JObject)
        signed("AckNo") = rec.AckNo
        signed("AckDt") = rec.AckDt
        signed("Irn") = irn
        signed("Status") = "ACT"
        rec.SignedInvoice = Sign(signed)
        rec.SignedQRCode = Sign(New JObject(
            New JProperty("SellerGstin", gstin), New JProperty("BuyerGstin", Str(inv, "BuyerDtls.BGstin")),
            New JProperty("DocNo", docNo), New JProperty("DocTyp", docTyp), New JProperty("DocDt", docDtText),
            New JProperty("TotInvVal", If(inv.SelectToken("ValDtls.TotInvVal"), JValue.CreateNull())),
            New JProperty("ItemCnt", items.Count), New JProperty("MainHsnCode", Str(items(0), "HsnCd")),
            New JProperty("Irn", irn), New JProperty("IrnDt", rec.AckDt)))

        ' An e-way bill comes with the IRN when EwbDtls has a positive Distance and a TransId or VehNo.
        Dim dist = Distance(Str(inv, "EwbDtls.Distance"))
        If dist > 0 AndAlso (Str(inv, "EwbDtls.TransId") <> "" OrElse Str(inv, "EwbDtls.VehNo") <> "") Then IssueEwb(rec, dist)
        Issued(irn) = rec
        Return Reply(Details(rec))
    End Function

    Function EwayBill(req As JObject) As JObject
        Dim irn = Str(req, "Irn")
        If irn = "" Then Return Fail("5002", "Irn is required")
        Dim rec As IrnRecord = Nothing
        If Not Issued.TryGetValue(irn, rec) Then Return Fail("2283", "IRN details are not found")
        If rec.EwbNo <> 0 Then Return Fail("4002", "EwayBill is already generated for this IRN", irn)
        Dim dist = Distance(Str(req, "Distance"))
        If dist <= 0 Then Return Fail("4010", "Distance is required and must be greater than zero")
        IssueEwb(rec, dist)
        Return Reply(New JObject(New JProperty("EwbNo", rec.EwbNo), New JProperty("EwbDt", rec.EwbDt), New JProperty("EwbValidTill", rec.EwbValidTill)))
    End Function

    ' Validity: 1 day per 200 km or part of it; a day ends at 23:59:59 of the day after the
    ' generation date, so N days run to 23:59:59 of (generation date + N).
    Sub IssueEwb(rec As IrnRecord, dist As Double)
        Dim t = Date.Now
        Dim days = CInt(Math.Ceiling(dist / 200))
        rec.EwbNo = NextEwb
        NextEwb += 1
        rec.EwbDt = t.ToString(Stamp, CultureInfo.InvariantCulture)
        rec.EwbValidTill = t.Date.AddDays(days).AddSeconds(86399).ToString(Stamp, CultureInfo.InvariantCulture)
    End Sub

    Function Details(rec As IrnRecord) As JObject
        Dim o As New JObject(New JProperty("Status", "ACT"), New JProperty("AckNo", rec.AckNo), New JProperty("AckDt", rec.AckDt),
                             New JProperty("Irn", rec.Irn), New JProperty("SignedInvoice", rec.SignedInvoice), New JProperty("SignedQRCode", rec.SignedQRCode))
        If rec.EwbNo <> 0 Then
            o("EwbNo") = rec.EwbNo
            o("EwbDt") = rec.EwbDt
            o("EwbValidTill") = rec.EwbValidTill
        End If
        Return o
    End Function

    ' Every reply has the single root property "Response" (the caller converts it to XML).
    Function Reply(o As JObject) As JObject
        Return New JObject(New JProperty("Response", o))
    End Function

    Function Fail(code As String, message As String, Optional irn As String = Nothing) As JObject
        Dim o As New JObject(New JProperty("Status", "0"), New JProperty("ErrorCode", code), New JProperty("ErrorMessage", message))
        If irn IsNot Nothing Then o("Irn") = irn
        Return Reply(o)
    End Function

    ' header.payload.signature with base64url parts; the "signature" is a SHA-256 of header.payload (no keys).
    Function Sign(payload As JObject) As String
        Dim h = B64u(Encoding.UTF8.GetBytes("{""alg"":""SHA256"",""kid"":""STANDIN"",""typ"":""JWT""}"))
        Dim p = B64u(Encoding.UTF8.GetBytes(payload.ToString(Formatting.None)))
        Return h & "." & p & "." & B64u(SHA256.HashData(Encoding.UTF8.GetBytes(h & "." & p)))
    End Function

    Function B64u(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Function Distance(text As String) As Double
        Dim d As Double
        Return If(Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, d), d, 0)
    End Function

    ' Scalar at a dotted path as trimmed invariant text; "" when absent or null.
    Function Str(o As JToken, path As String) As String
        Dim v = TryCast(o.SelectToken(path), JValue)
        If v Is Nothing OrElse v.Value Is Nothing Then Return ""
        Return Convert.ToString(v.Value, CultureInfo.InvariantCulture).Trim()
    End Function

    Sub Send(ctx As HttpListenerContext, status As Integer, body As JObject)
        Dim bytes = Encoding.UTF8.GetBytes(body.ToString(Formatting.None))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Module
