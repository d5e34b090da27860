Imports System.Drawing
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Xunit

''' <summary>EInvoiceUploader.exe against the web stand-in of the GST providers' APIs.</summary>
<Collection("programs")>
Public Class EInvoiceTests
    ''' <summary>
    ''' The program's folder name, used both for the copied executable and for the example files.
    ''' </summary>
    Private Const PART As String = "003_EInvoiceUploader"
    Private ReadOnly exe As String = CopyApp(PART, "EInvoiceUploader.exe")
    Private ReadOnly work As String = NewFolder()
    ''' <summary>
    ''' Field initializers run in declaration order, so work is set before the example header.ini is
    ''' copied into it.
    ''' </summary>
    Private ReadOnly ini As String = Write("header.ini", Example(PART, "header.ini"))

    Private Function Write(ByVal name As String, ByVal text As String) As String
        Dim file As String = Path.Combine(work, name)
        System.IO.File.WriteAllText(file, text)
        Return file
    End Function

    ''' <summary>The example invoice or e-way bill under its own document number.</summary>
    Private Function Document(ByVal sample As String, ByVal docNo As String) As String
        ' Each test uses its own document number, which both the expected IRN and the reply file
        ' name follow. The example's number is replaced by docNo, and the file is written as
        ' docNo.json.
        Return Write(docNo & ".json", Example(PART, sample).Replace("INV-2026-0042", docNo))
    End Function

    Private Function Numbered(ByVal name As String, ByVal irn As String) As String
        ' Fills the placeholder of the cancel example with a real IRN; the regenerate-QR test
        ' reuses the same layout.
        Return Write(name, Example(PART, "cancel_irn.json").Replace("<Irn from the reply of einvoice.json>", irn))
    End Function

    Private Function EwbNumbered(ByVal name As String, ByVal ewbNo As String) As String
        Return Write(name, Example(PART, "ewaybill_number.json").Replace("<EwbNo from the reply of ewaybill.json>", ewbNo))
    End Function

    Private Sub Uploader(ByVal ParamArray args() As String)
        Run(exe, Env(), args)
    End Sub

    Private Function Log() As String
        Return System.IO.File.ReadAllText(Path.Combine(Path.GetDirectoryName(exe), "einvoice_uploader.log"))
    End Function

    Private Function LastRequest() As Newtonsoft.Json.Linq.JObject
        ' The tests read its url and headers entries.
        Return Requests().Last()
    End Function

    Private Shared Function ExpectedIrn(ByVal docNo As String) As String
        ' The IRN the tests expect is the SHA-256 of GSTIN, financial year, document type and
        ' number, as lowercase hex. BitConverter's "AB-CD-..." loses its dashes, which leaves 64
        ' characters.
        Dim hash() As Byte = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("29AAACA1234A1Z5" & "2026-27" & "INV" & docNo))
        Return BitConverter.ToString(hash).Replace("-", "").ToLower()
    End Function

    ''' <summary>Generates an IRN through WEBTEL's sandbox and answers the reply.</summary>
    Private Function Generate(ByVal docNo As String, ParamArray extra() As String) As Dictionary(Of String, String)
        ' -img names the QR picture after the document, and the reply is expected as docNo.txt
        ' beside the input.
        Uploader({"-p", "WEBTEL", "-ji", Win(Document("einvoice.json", docNo)), "-img", Path.Combine(work, docNo & ".png")}.Concat(extra).ToArray())
        Return Reply(Path.Combine(work, docNo & ".txt"))
    End Function

    Private Function Ewb(ByVal docNo As String) As String
        ' E-way bill operations take their token from the ini given with -h.
        Uploader("-p", "WEBTEL", "-ji", Win(Document("ewaybill.json", docNo)), "-mode", "EWB", "-h", Win(ini), "-img", Path.Combine(work, docNo & ".png"))
        Return Reply(Path.Combine(work, docNo & ".txt"))("EwbNo")
    End Function

    Private Shared Function QrText(ByVal image As String) As String
        Using bitmap As New Bitmap(image)
            ' The picture must be wider than 100 pixels before zbarimg decodes it; --raw prints
            ' only the decoded text.
            Assert.True(bitmap.Width > 100)
        End Using
        Return Output("zbarimg", "-q --raw " & image)
    End Function

    <Fact> Public Sub E1_WebtelIrnWithReplyAndQrImage()
        ' -live N selects the sandbox address, as E7 shows.
        Dim r = Generate("E1-0001", "-live", "N")

        Assert.Equal(ExpectedIrn("E1-0001"), r("Irn"))
        ' AckNo must be exactly 15 digits. An empty ErrorMessage together with IsSuccess true
        ' marks success.
        Assert.Matches("^\d{15}$", r("AckNo"))
        Assert.True(IsDate(r("AckDate")))
        Assert.Equal("", r("ErrorMessage"))
        Assert.Equal("true", r("IsSuccess"))
        ' The decoded QR holds JSON with the IRN under "Irn".
        Assert.Contains("""Irn"": """ & r("Irn") & """", QrText(Path.Combine(work, "E1-0001.png")))
        Assert.Contains("QrImage processed...", Log())

        ' -img before -ji, a bare input name, no -img: the reply still lands beside the input.
        Uploader("-p", "WEBTEL", "-img", Path.Combine(work, "E1-0002.png"), "-ji", Win(Document("einvoice.json", "E1-0002")))
        Assert.Equal(ExpectedIrn("E1-0002"), Reply(Path.Combine(work, "E1-0002.txt"))("Irn"))
        Document("einvoice.json", "E1-0003")
        InFolder(work, Sub() Uploader("-p", "WEBTEL", "-ji", "E1-0003.json", "-img", Path.Combine(work, "E1-0003.png")))
        Assert.Equal(ExpectedIrn("E1-0003"), Reply(Path.Combine(work, "E1-0003.txt"))("Irn"))
        ' Without -img, the reply is expected in eInvoice_Response.txt in the input's folder
        ' instead of under the document's name.
        Uploader("-p", "WEBTEL", "-ji", Win(Document("einvoice.json", "E1-0004")))
        Assert.Equal(ExpectedIrn("E1-0004"), Reply(Path.Combine(work, "eInvoice_Response.txt"))("Irn"))
    End Sub

    <Fact> Public Sub E2_CancelOfAnIrnWritesTheReplyBesideTheInput()
        Dim irn As String = Generate("E2-0001")("Irn")
        Dim cancel As String = Numbered("cancel_e2.json", irn)
        Uploader("-p", "WEBTEL", "-ji", Win(cancel), "-cancel", "Y")

        Dim r = Reply(Path.Combine(work, "cancel_e2.txt"))
        Assert.Equal(irn, r("Irn"))
        Assert.True(IsDate(r("CancelDate")))
        ' This provider cancels through CanIRN, while the provider in E3 uses CancelIRN.
        Assert.EndsWith("/v1.03/CanIRN", LastRequest()("url").ToString())
    End Sub

    <Fact> Public Sub E3_WepCarriesTheIniValuesAsHeadersForGenerateAndCancel()
        Uploader("-p", "WEP", "-ji", Win(Document("einvoice.json", "E3-0001")), "-h", Win(ini), "-img", Path.Combine(work, "E3-0001.png"))
        Dim request = LastRequest()
        Assert.Equal("https://api.wepgst.com/asp/sa/Einvoice/v1.03/GenerateIRN", request("url").ToString())
        ' Each header value is expected to come from the example ini: the subscription key, the
        ' GSTIN and the location.
        Assert.Equal("demo-subscription-key", request("headers")("ocp-apim-subscription-key").ToString())
        Assert.Equal("29AAACA1234A1Z5", request("headers")("gstin").ToString())
        Assert.Equal("BNG", request("headers")("location").ToString())
        Dim irn As String = Reply(Path.Combine(work, "E3-0001.txt"))("Irn")
        Assert.Equal(ExpectedIrn("E3-0001"), irn)

        Uploader("-p", "WEP", "-ji", Win(Numbered("cancel_e3.json", irn)), "-h", Win(ini), "-cancel", "Y")
        Assert.Equal("https://api.wepgst.com/asp/sa/Einvoice/v1.03/CancelIRN", LastRequest()("url").ToString())
        Assert.True(IsDate(Reply(Path.Combine(work, "cancel_e3.txt"))("CancelDate")))
    End Sub

    <Fact> Public Sub E4_EwayBillWithTheIniTokenGenerateAndCancel()
        Dim ewbNo As String = Ewb("E4-0001")
        Dim request = LastRequest()
        Assert.Equal("http://ip.webtel.in/eWayGSP2/Sandbox/EWayBill/v1.3/GenEWB", request("url").ToString())
        ' The oauth token from the ini must travel as the authorization header.
        Assert.Equal("demo-oauth-token", request("headers")("authorization").ToString())
        Dim r = Reply(Path.Combine(work, "E4-0001.txt"))
        Assert.Matches("^\d{12}$", ewbNo)
        ' EwbDt may be any time today, while ValidUpto is four days later at 23:59:00.
        Assert.Matches("^" & Date.Today.ToString("yyyy-MM-dd") & " \d\d:\d\d:\d\d$", r("EwbDt"))
        Assert.Equal(Date.Today.AddDays(4).ToString("yyyy-MM-dd") & " 23:59:00", r("ValidUpto"))

        Dim cancel As String = EwbNumbered("cancel_e4.json", ewbNo)
        Uploader("-p", "WEBTEL", "-ji", Win(cancel), "-mode", "EWB", "-h", Win(ini), "-cancel", "Y")
        r = Reply(Path.Combine(work, "cancel_e4.txt"))
        Assert.Equal(ewbNo, r("EwbNo"))
        Assert.True(IsDate(r("CancelDate")))
    End Sub

    <Fact> Public Sub E5_EwayBillPdfByAddressAndInBase64()
        Dim ewbNo As String = Ewb("E5-0001")
        Dim number As String = EwbNumbered("print.json", ewbNo)

        ' -downpdf 1 expects the detailed print, fetched by address and saved as
        ' ewbNo_printewbdetail2.pdf. 4 expects the plain print, decoded from base64 and saved
        ' under a name with a fixed timestamp.
        Uploader("-p", "WEBTEL", "-ji", Win(number), "-mode", "EWB", "-downpdf", "1", "-img", Path.Combine(work, "p1.png"))
        Dim byAddress As String = Path.Combine(work, ewbNo & "_printewbdetail2.pdf")
        Assert.Contains("E-Way Bill (detailed)", Output("pdftotext", byAddress & " -"))
        Assert.Contains("E-Way Bill No: " & ewbNo, Output("pdftotext", byAddress & " -"))

        Uploader("-p", "WEBTEL", "-ji", Win(number), "-mode", "EWB", "-downpdf", "4", "-img", Path.Combine(work, "p4.png"))
        Dim inBase64 As String = Path.Combine(work, ewbNo & "_20261216_000000.pdf")
        Assert.Contains("E-Way Bill No: " & ewbNo, Output("pdftotext", inBase64 & " -"))
        Assert.DoesNotContain("(detailed)", Output("pdftotext", inBase64 & " -"))
    End Sub

    <Fact> Public Sub E6_RegeneratesTheQrImageOfAnIrn()
        Dim first = Generate("E6-0001")
        Dim image As String = Path.Combine(work, "regen_e6.png")
        Uploader("-p", "WEBTEL", "-ji", Win(Numbered("regen_e6.json", first("Irn"))), "-mode", "REGENQR", "-h", Win(ini), "-img", image)

        ' Regenerating uses the ini token and must return the same IRN and signed QR as the first
        ' generation.
        Assert.Equal("demo-oauth-token", LastRequest()("headers")("authorization").ToString())
        Dim r = Reply(Path.Combine(work, "regen_e6.txt"))
        Assert.Equal(first("Irn"), r("Irn"))
        Assert.Equal(first("SignedQRCode"), r("SignedQRCode"))
        Assert.Contains(first("Irn"), QrText(image))
    End Sub

    <Fact> Public Sub E7_LiveSwitchCallsTheLiveAddress()
        Generate("E7-0001", "-live", "Y")
        ' -live switches the host: the live address for Y and the sandbox one for N, and e-way
        ' bills have a live address of their own.
        Assert.Equal("http://einvlive.webtel.in/v1.03/GenIRN2", LastRequest()("url").ToString())
        Generate("E7-0002", "-live", "N")
        Assert.Equal("http://einvsandbox.webtel.in/v1.03/GenIRN2", LastRequest()("url").ToString())
        Uploader("-p", "WEBTEL", "-ji", Win(Document("ewaybill.json", "E7-0005")), "-mode", "EWB", "-h", Win(ini), "-live", "Y")
        Assert.Equal("https://ewayasp.webtel.in/EWayBill/v1.3/GenEWB", LastRequest()("url").ToString())
    End Sub

    <Fact> Public Sub E7_BadProviderMissingOrNonJsonInputIsLoggedAndNothingSent()
        Dim before As Integer = Requests().Count
        Dim json As String = Document("einvoice.json", "E7-0003")
        Uploader("-p", "GSTN", "-ji", Win(json))
        Assert.Contains("ErrorDescription = Invalid provider name.", Log())
        Uploader("-p", "WEBTEL", "-ji", Win(Path.Combine(work, "missing.json")))
        Assert.Contains("ErrorDescription = Invalid input file.", Log())
        ' The content is JSON, so the .txt name alone is enough for a refusal.
        Uploader("-p", "WEBTEL", "-ji", Win(Write("invoice.txt", "{}")))
        Assert.Contains("ErrorDescription = Invalid input file.", Log())
        ' Without -p, a blank-provider message is logged.
        Uploader("-ji", Win(json))
        Assert.Contains("Provider name cannot be blank (-p).", Log())
        Assert.Equal(before, Requests().Count)
    End Sub

    <Fact> Public Sub ARefusalReachesTheReplyAndStopsThePdfDownload()
        ' An IRN of 64 zeros is unknown, so the provider's refusal text and code 2154 must reach
        ' the reply.
        Uploader("-p", "WEBTEL", "-ji", Win(Numbered("cancel_unknown.json", New String("0"c, 64))), "-cancel", "Y")
        Dim r = Reply(Path.Combine(work, "cancel_unknown.txt"))
        Assert.Equal("IRN " & New String("0"c, 64) & " is not found.", r("ErrorMessage"))
        Assert.Equal("2154", r("ErrorCode"))

        ' E-way bill 999 has no print, so the download fails and no PDF may be written in work.
        Uploader("-p", "WEBTEL", "-ji", Win(Write("print.json", "{""ewbNo"": ""999""}")), "-mode", "EWB", "-downpdf", "2", "-img", Path.Combine(work, "p.png"))
        Assert.Contains("PDF download failed.", Log())
        Assert.Empty(Directory.GetFiles(work, "*.pdf"))
    End Sub
End Class
