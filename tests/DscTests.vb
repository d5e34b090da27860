Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>
''' ErpDSC.exe with a self-signed certificate in the user's "My" store. Its message boxes are
''' answered with xdotool, and the signature is checked with poppler's pdfsig.
''' </summary>
<Collection("programs")>
Public Class DscTests
    ''' <summary>
    ''' Shared, so the store holding the signing certificate is built once for the class. The other
    ''' fields are made per test, and source, a two-page PDF, needs work to be set first.
    ''' </summary>
    Private Shared ReadOnly SignerStore As String = MakeStore(True)
    Private ReadOnly exe As String = CopyApp("002_ErpDSC", "ErpDSC.exe")
    Private ReadOnly work As String = NewFolder()
    Private ReadOnly source As String = MakePdf(Path.Combine(work, "invoice.pdf"), 2)

    ''' <summary>
    ''' An XDG folder whose "My" store holds the certificate of signer.pem with its key, or nothing.
    ''' The key is fixed: Mono 6.8 leaves a stored certificate without its key when a part of the key,
    ''' at its full length, starts with 00 and a byte under 80 hex, as some fresh OpenSSL keys do.
    ''' </summary>
    Private Shared Function MakeStore(ByVal withCertificate As Boolean) As String
        Dim folder As String = NewFolder()
        ' The My folder is created even without a certificate, so D3 runs against an existing but
        ' empty store.
        Directory.CreateDirectory(Path.Combine(folder, ".mono", "certs", "My"))
        If withCertificate Then
            Dim f = Function(name As String) Path.Combine(folder, name)
            ' XDG_CONFIG_HOME points certmgr at this folder's store instead of the user's own.
            Dim env As New Dictionary(Of String, String) From {{"XDG_CONFIG_HOME", folder}}
            Dim signer As String = Path.Combine(Root, "tests", "signer.pem")
            ' The certificate is added from DER first, and then its key is imported from the
            ' PKCS#12 with the same password; -legacy makes OpenSSL 3 use the older PKCS#12
            ' encryption.
            Output("openssl", "pkcs12 -export -legacy -passout pass:secret -in " & signer & " -out " & f("cert.p12"))
            Output("openssl", "x509 -outform DER -in " & signer & " -out " & f("cert.cer"))
            Output("certmgr", "-add -c My " & f("cert.cer"), env)
            Output("certmgr", "-importKey -c -p secret My " & f("cert.p12"), env)
        End If
        Return folder
    End Function

    ''' <summary>A plain PDF of the given number of US-letter pages.</summary>
    Private Shared Function MakePdf(ByVal file As String, ByVal pages As Integer) As String
        ' Object numbers are the list index plus one: 1 is the catalog, 2 is the page tree (filled
        ' in once the kids are known) and 3 is the font. Each page then adds its content stream
        ' and then the page, so two pages give streams 4 and 6 and pages 5 and 7.
        Dim objects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", Nothing, "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
        Dim kids As New List(Of String)
        For page As Integer = 1 To pages
            Dim text As String = "BT /F1 24 Tf 72 700 Td (Invoice page " & page & ") Tj ET"
            ' The text is ASCII, so its character count is the byte length that /Length needs.
            objects.Add("<< /Length " & text.Length & " >>" & vbLf & "stream" & vbLf & text & vbLf & "endstream")
            ' objects.Count is here the number of the stream just added.
            objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 3 0 R >> >> /Contents " & objects.Count & " 0 R >>")
            kids.Add(objects.Count & " 0 R")
        Next
        objects(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & pages & " >>"
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i As Integer = 0 To objects.Count - 1
            ' Offsets count characters, which equal bytes because all the text is ASCII and
            ' WriteAllText writes UTF-8 without a BOM.
            offsets.Add(pdf.Length)
            pdf.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref As Integer = pdf.Length
        ' Entry 0 heads the free list. Each entry, with its trailing space and line feed, is the
        ' 20 bytes the xref format requires.
        pdf.Append("xref" & vbLf & "0 " & objects.Count + 1 & vbLf & "0000000000 65535 f " & vbLf)
        offsets.ForEach(Sub(offset) pdf.Append(offset.ToString("D10") & " 00000 n " & vbLf))
        pdf.Append("trailer << /Size " & objects.Count + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        System.IO.File.WriteAllText(file, pdf.ToString())
        Return file
    End Function

    ''' <summary>
    ''' Runs the program, answers each message box by clicking the named button (or its OK),
    ''' and answers the buttons of every box shown, such as "No,Yes".
    ''' </summary>
    Private Function Sign(ByVal store As String, ByVal click As String, ByVal ParamArray args() As String) As List(Of String)
        Dim environment = Env(store)
        Dim display As New Dictionary(Of String, String) From {{"DISPLAY", environment("DISPLAY")}}
        Dim errors As New StringBuilder()
        Dim p As Process = Launch(exe, environment, errors, args)
        Dim boxes As New List(Of String), clicked As New Dictionary(Of String, Date), deadline As Date = Date.Now.AddMinutes(2)
        ' Polls every 300 ms until the program ends, and kills it after two minutes.
        Do Until p.WaitForExit(300)
            If Date.Now > deadline Then p.Kill() : Throw New TimeoutException("ErpDSC did not end")
            ' Windows titled exactly Yes, No or OK are taken as dialog buttons, mapped from window
            ' id to title.
            Dim buttons = Output("xdotool", "search --name ""^(Yes|No|OK)$""", display).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
                ToDictionary(Function(id) id, Function(id) Output("xdotool", "getwindowname " & id, display).Trim())
            ' Prefers the requested button, else OK. When none matches, FirstOrDefault on a
            ' dictionary gives a pair whose key is Nothing.
            Dim target = buttons.FirstOrDefault(Function(b) b.Value = click OrElse b.Value = "OK")
            ' A button clicked less than five seconds ago is skipped, since its box may still be
            ' on screen.
            If target.Key Is Nothing OrElse (clicked.ContainsKey(target.Key) AndAlso Date.Now < clicked(target.Key).AddSeconds(5)) Then Continue Do
            ' Each window is recorded once, as the sorted labels of all buttons found, so a Yes/No
            ' box reads "No,Yes".
            If Not clicked.ContainsKey(target.Key) Then boxes.Add(String.Join(",", buttons.Values.OrderBy(Function(b) b)))
            Thread.Sleep(500)
            ' Clicks 10 pixels into the button's window.
            Output("xdotool", "mousemove --window " & target.Key & " 10 10 click 1", display)
            clicked(target.Key) = Date.Now
        Loop
        p.WaitForExit()
        Assert.True(p.ExitCode = 0, "ErpDSC ended with " & p.ExitCode & ": " & errors.ToString())
        Return boxes
    End Function

    Private Shared Function Signature(ByVal pdf As String) As String
        Return Output("pdfsig", pdf)
    End Function

    ''' <summary>Whether anything is drawn inside the box of the test's arguments on that page.</summary>
    Private Function Drawn(ByVal pdf As String, ByVal page As Integer) As Boolean
        Dim png As String = Path.Combine(work, "page")
        ' At 72 dpi one pixel is one point, and pdftoppm counts y from the top. On the 792-point
        ' page, rows 686 to 756 are PDF y 106 down to 36, and x runs from 36 to 236, which is the
        ' box D1 asks for.
        Output("pdftoppm", "-png -singlefile -r 72 -f " & page & " -l " & page & " -x 36 -y 686 -W 200 -H 70 " & pdf & " " & png)
        Using box As New Bitmap(png & ".png")
            For x As Integer = 0 To box.Width - 1
                For y As Integer = 0 To box.Height - 1
                    ' Any pixel darker than half brightness counts as drawn.
                    If box.GetPixel(x, y).GetBrightness() < 0.5 Then Return True
                Next
            Next
        End Using
        Return False
    End Function

    <Fact> Public Sub D1_SignsInPlaceWithTheBoxOnTheLastPageAndOffersToOpenIt()
        ' No page is given, so the box is expected on the last page, 2. "No" declines the offer to
        ' open the signed file.
        Dim boxes = Sign(SignerStore, "No", "-s", Win(source), "-llx", "36", "-lly", "36", "-urx", "236", "-ury", "106")

        Assert.Equal({"No,Yes"}, boxes)
        Dim report As String = Signature(source)
        Assert.Contains("Signer Certificate Common Name: Acme-Signer", report)
        Assert.Contains("Signing Hash Algorithm: SHA-256", report)
        Assert.Contains("Signature Type: adbe.pkcs7.detached", report)
        Assert.Contains("Total document signed", report)
        Assert.Contains("Signature Validation: Signature is Valid.", report)
        Assert.True(Drawn(source, 2))
        Assert.False(Drawn(source, 1))
        ' Signing in place must leave no temp_dsc.pdf behind.
        Assert.False(System.IO.File.Exists(Path.Combine(work, "temp_dsc.pdf")))

        ' Yes: Mono cannot open the document, and the signed file stays.
        Dim opened As String = MakePdf(Path.Combine(work, "opened.pdf"), 1)
        Assert.Equal({"No,Yes", "OK"}, Sign(SignerStore, "Yes", "-s", Win(opened)))
        Assert.Contains("Signature Validation: Signature is Valid.", Signature(opened))

        ' A bare file name is taken from the working directory.
        Dim bare As String = MakePdf(Path.Combine(work, "bare.pdf"), 1)
        ' With no_prompt the open offer is dropped, and only the OK box is expected, as D2 checks.
        InFolder(work, Sub() Sign(SignerStore, "OK", "-s", "bare.pdf", "-a", "no_prompt"))
        Assert.Contains("Signature Validation: Signature is Valid.", Signature(bare))
    End Sub

    <Fact> Public Sub D2_SignsIntoTheOutputFileAndOnlyReportsSuccess()
        Dim original() As Byte = System.IO.File.ReadAllBytes(source)
        Dim output As String = Path.Combine(work, "signed.pdf")
        ' A separate output must leave the source unchanged byte for byte. The second run names
        ' the source as the output and signs it in place.
        Dim boxes = Sign(SignerStore, "OK", "-s", Win(source), "-o", Win(output), "-a", "no_prompt")

        Assert.Equal({"OK"}, boxes)
        Assert.Contains("Signature Validation: Signature is Valid.", Signature(output))
        Assert.Equal(original, System.IO.File.ReadAllBytes(source))

        Assert.Equal({"OK"}, Sign(SignerStore, "OK", "-s", Win(source), "-o", Win(source), "-a", "no_prompt"))
        Assert.Contains("Signature Validation: Signature is Valid.", Signature(source))
    End Sub

    <Fact> Public Sub D3_NoCertificateChosenSignsNothing()
        Dim original() As Byte = System.IO.File.ReadAllBytes(source)
        Dim output As String = Path.Combine(work, "signed.pdf")
        ' With an empty store no certificate is chosen: one OK box is expected, and neither file
        ' may change or appear.
        Dim boxes = Sign(MakeStore(False), "OK", "-s", Win(source), "-o", Win(output))

        Assert.Equal({"OK"}, boxes)
        Assert.Equal(original, System.IO.File.ReadAllBytes(source))
        Assert.False(System.IO.File.Exists(output))
    End Sub

    <Fact> Public Sub D4_AMissingOrNonPdfSourceIsNotSigned()
        Dim text As String = Path.Combine(work, "invoice.txt")
        System.IO.File.Copy(source, text)
        Dim original() As Byte = System.IO.File.ReadAllBytes(text)

        ' A name not ending in .pdf and a missing file must both end without any box, and the work
        ' folder must gain no file.
        Assert.Empty(Sign(SignerStore, "OK", "-s", Win(text)))
        Assert.Empty(Sign(SignerStore, "OK", "-s", Win(Path.Combine(work, "missing.pdf"))))
        Assert.Equal(original, System.IO.File.ReadAllBytes(text))
        Assert.Equal({"invoice.pdf", "invoice.txt"}, Directory.GetFiles(work).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub
End Class
