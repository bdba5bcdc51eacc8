Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' E-invoice (IRN) and e-way bill jobs on the sample A/R invoice 1 and on one the portal posts, against the e-invoice stand-in.
''' The first generation runs once (whichever test needs it first), so the tests do not depend on order.
''' </summary>
Public Class EInvoiceTests
    Private Const GenPath As String = "/Api/Post_Generate_EInvoice"
    Private Const EwbPath As String = "/Api/Post_Generate_EWayBill"
    ''' <summary>
    ''' Lazy(Of T) built from a factory alone runs that factory at most once, even when tests ask in
    ''' parallel, and every later Value returns the same JArray. An exception thrown by the factory
    ''' is cached and rethrown to every caller.
    ''' </summary>
    Private Shared ReadOnly FirstAnswer As New Lazy(Of JArray)(Function() Post(GenPath, New With {.DocEntry = "1"}))

    Private Shared Function StoredIrn() As String
        ' A missing row gives Nothing, which the If replaces; a NULL column gives DBNull, whose
        ' ToString is empty.
        Return If(Scalar("SELECT FormNo FROM INV12 WHERE DocEntry = 1"), "").ToString()
    End Function

    ' Stored dates are written as the site formats them for SQL Server (yyyyMMdd HH:mm:ss).
    Private Shared Function StoredDate(column As String) As DateTime
        Dim text As String = Scalar("SELECT " & column & " FROM OINV WHERE DocEntry = 1").ToString()
        ' ParseExact throws unless the text matches one of the three listed layouts exactly, read
        ' in the invariant culture.
        Return DateTime.ParseExact(text, {"yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None)
    End Function

    <Fact>
    Public Sub GenerateStoresIrnQrCodeAndAcknowledgement()
        Dim message As String = Answer(FirstAnswer.Value, "-0000")
        Dim irn As String = StoredIrn()
        Assert.Matches("^[0-9a-f]{64}$", irn)
        Assert.Equal("Irn # " & irn & " generated. ", message)
        Dim inv As DataRow = Query("SELECT U_QRCODE, U_LDYN, U_ACKNO FROM OINV WHERE DocEntry = 1").Rows(0)
        Assert.Equal("Y", inv("U_LDYN").ToString())
        Assert.Matches("^[0-9]+$", inv("U_ACKNO").ToString())
        Assert.True(StoredDate("U_ACKDT") > DateTime.Now.AddDays(-1))
        ' The signed QR code is header.payload.signature; its payload names this IRN and invoice.
        Dim parts() As String = inv("U_QRCODE").ToString().Split("."c)
        Assert.Equal(3, parts.Length)
        ' The payload is base64url, so '-' and '_' become '+' and '/' and '=' pads it to a
        ' multiple of four: a 22-character payload gets (4 − 2) Mod 4 = 2 pads, and a 24-character
        ' one gets none.
        Dim b64 As String = parts(1).Replace("-"c, "+"c).Replace("_"c, "/"c)
        b64 &= New String("="c, (4 - b64.Length Mod 4) Mod 4)
        Dim qr As JObject = JObject.Parse(Text.Encoding.UTF8.GetString(Convert.FromBase64String(b64)))
        Assert.Equal(irn, qr("Irn").ToString())
        Assert.Equal("INV/1", qr("DocNo").ToString())
    End Sub

    <Fact>
    Public Sub GenerateAgainRefusesThenRecoversLostIrn()
        Answer(FirstAnswer.Value, "-0000")
        Dim irn As String = StoredIrn()
        ' A second request while the IRN is still stored is refused.
        Assert.Equal("Irn already generated.", Answer(Post(GenPath, New With {.DocEntry = "1"}), "-2222"))
        ' The IRN stored on the invoice is lost: the service answers duplicate (2150) and the job fetches it.
        Query("UPDATE INV12 SET FormNo = NULL WHERE DocEntry = 1")
        Query("UPDATE OINV SET U_QRCODE = NULL, U_LDYN = NULL WHERE DocEntry = 1")
        Answer(Post(GenPath, New With {.DocEntry = "1"}), "-0000")
        ' The fetched IRN equals the one stored before clearing, and the flag and QR code are
        ' written again.
        Assert.Equal(irn, StoredIrn())
        Assert.Equal("Y", Scalar("SELECT U_LDYN FROM OINV WHERE DocEntry = 1").ToString())
        Assert.NotEqual("", If(Scalar("SELECT U_QRCODE FROM OINV WHERE DocEntry = 1"), "").ToString())
    End Sub

    <Fact>
    Public Sub EWayBillStoresNumberDateAndValidity()
        Answer(FirstAnswer.Value, "-0000")
        Dim message As String = Answer(Post(EwbPath, New With {.DocEntry = "1"}), "-0000")
        Dim ewbNo As String = Scalar("SELECT U_WAYBILNO FROM OINV WHERE DocEntry = 1").ToString()
        Assert.Matches("^[0-9]+$", ewbNo)
        Assert.Equal("EwbNo # " & ewbNo & " Generated. ", message)
        Assert.True(StoredDate("U_WAYBILVT") > StoredDate("U_WAYBILDT"))
    End Sub

    <Fact>
    Public Sub EWayBillServiceFailureAnswersTheErrorTable()
        Answer(FirstAnswer.Value, "-0000")
        ' The e-way bill URL is pointed at a path that answers 404 and restored in Finally, so
        ' later e-way bill tests get the working URL even if the assertion fails.
        Dim url As String = Scalar("SELECT Url_EWB FROM [@GARROLIN_EINV_SETTING]").ToString()
        Try
            Query("UPDATE [@GARROLIN_EINV_SETTING] SET Url_EWB = @p0", url & "/missing")
            Assert.Contains("404", Answer(Post(EwbPath, New With {.DocEntry = "1"}), "-2222"))
        Finally
            Query("UPDATE [@GARROLIN_EINV_SETTING] SET Url_EWB = @p0", url)
        End Try
    End Sub

    <Fact>
    Public Sub PortalInvoiceGetsItsIrnThenItsEWayBill()
        ' Uses the DocumentTests helpers to post a one-unit invoice and generates its IRN before
        ' its e-way bill.
        Dim entry As Integer = DocumentTests.EntryOf("OINV", Answer(Post("/Api/Post_ARInvoice", DocumentTests.Invoice("EI1", 1)), "-0000"))
        Answer(Post(GenPath, New With {.DocEntry = CStr(entry)}), "-0000")
        Assert.Matches("^[0-9a-f]{64}$", If(Scalar("SELECT FormNo FROM INV12 WHERE DocEntry=@p0", entry), "").ToString())
        Answer(Post(EwbPath, New With {.DocEntry = CStr(entry)}), "-0000")
        Assert.Matches("^[0-9]+$", Scalar("SELECT U_WAYBILNO FROM OINV WHERE DocEntry=@p0", entry).ToString())
    End Sub

    <Fact>
    Public Sub NonNumericDocEntryIsRefused()
        For Each path As String In {GenPath, EwbPath}
            ' Each DocEntry that is not a plain number is refused on both paths with the same
            ' message.
            For Each docEntry As String In {"abc", "1 OR 1=1"}
                Assert.Equal("Invalid DocEntry.", Answer(Post(path, New With {.DocEntry = docEntry}), "-2222"))
            Next
        Next
    End Sub
End Class
