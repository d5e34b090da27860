Imports System.IO
Imports System.Net
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>ErpFileUploader.exe against the S3 stand-in (moto) and the web stand-in's WhatsApp APIs.</summary>
<Collection("programs")>
Public Class FileUploaderTests
    ''' <summary>
    ''' Every test gets a new instance, so these fields are built once per test in the order
    ''' written: `work` must exist before `Write` runs for `file` and `template`. Each test
    ''' therefore gets its own copy of the program, its config and its log.
    ''' </summary>
    Private Const PART As String = "001_ErpFileUploader"
    Private Const PUSH_API As String = "https://push.aclwhatsapp.com/pull-platform-receiver/wa/messages"
    Private ReadOnly s3Address As String = S3
    ''' <summary>
    ''' Settings changed through `SetSetting` touch only this copy's config, so no test sees
    ''' another's changes.
    ''' </summary>
    Private ReadOnly exe As String = CopyApp(PART, "ErpFileUploader.exe")
    Private ReadOnly work As String = NewFolder()
    ''' <summary>
    ''' For example, "inv-3f2a9c1b.pdf": eight hex characters from a new GUID keep object keys apart
    ''' across tests that share one bucket.
    ''' </summary>
    Private ReadOnly name As String = "inv-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".pdf"
    ''' <summary>
    ''' Sixteen random bytes, compared byte for byte with what the bucket returns.
    ''' </summary>
    Private ReadOnly content() As Byte = Guid.NewGuid().ToByteArray()
    Private ReadOnly file As String = Write(name, content)
    Private ReadOnly template As String = Write("message.json", Example(PART, "message.json"))
    Private ReadOnly response As String = Path.Combine(work, "response.xml")
    ''' <summary>
    ''' Only the encrypted form goes on the command line; F4 checks that the plain text reaches the
    ''' web requests.
    ''' </summary>
    Private ReadOnly password As String = Crypto.EncryptStringAES("S3cret!", "<aes-passphrase>")

    Private Function Write(ByVal fileName As String, ByVal data As Object) As String
        Dim target As String = Path.Combine(work, fileName)
        ' A string is written as text and anything else is cast to a byte array, so any other type
        ' throws.
        If TypeOf data Is String Then System.IO.File.WriteAllText(target, CStr(data)) Else System.IO.File.WriteAllBytes(target, CType(data, Byte()))
        Return target
    End Function

    Private Sub Uploader(ByVal ParamArray args() As String)
        Run(exe, Env(), args)
    End Sub

    Private Sub WhatsApp(ByVal ParamArray extra() As String)
        ' The fixed switches come first and `extra` is appended after them.
        Uploader({"-fi", Win(file), "-ji", Win(template), "-ent_username", "acme", "-ent_pwd", password,
                  "-caller_module", "ACENET10.EXE", "-response_file", Win(response)}.Concat(extra).ToArray())
    End Sub

    ''' <summary>
    ''' The log lives beside the copied exe and gathers every run of this test, which is why checks
    ''' use Contains rather than equality.
    ''' </summary>
    Private Function Log() As String
        Return System.IO.File.ReadAllText(Path.Combine(Path.GetDirectoryName(exe), "erpfile_uploader.log"))
    End Function

    Private ReadOnly Property WebUrl() As String
        Get
            ' The public form of the address, which the program writes and sends, not the local
            ' address it actually uploaded to.
            Return "https://erp-documents.s3.amazonaws.com/" & name
        End Get
    End Property

    Private Function Responded(ByVal identifier As String, ByVal column As String) As String
        ' `Single` fails the test if no row, or more than one row, matches the identifier and
        ' column pair.
        Return XDocument.Load(response).Root.Elements("Api_Response").
            Single(Function(row) row.Element("identifier").Value = identifier AndAlso row.Element("header_col").Value = column).Element("header_value").Value
    End Function

    Private Sub SetSetting(ByVal key As String, ByVal value As String)
        Dim config As String = exe & ".config"
        Dim doc As XDocument = XDocument.Load(config)
        ' `Single` throws unless exactly one `add` element carries the key.
        doc.Descendants("add").Single(Function(e) e.Attribute("key").Value = key).SetAttributeValue("value", value)
        doc.Save(config)
    End Sub

    Private Function Stored() As Boolean
        Try
            ' A missing object answers 404, which surfaces as a WebException and yields False.
            Http("HEAD", s3Address & "/erp-documents/" & name).Close()
            Return True
        Catch ex As WebException
            Return False
        End Try
    End Function

    <Fact> Public Sub F1_UploadsPublicReadWithItsContentTypeAndLogsTheAddress()
        Uploader("-mode", "FTP", "-fi", Win(file))

        Using stored As HttpWebResponse = Http("GET", s3Address & "/erp-documents/" & name)
            Assert.Equal("application/pdf", stored.ContentType)
            Dim bytes As New MemoryStream()
            stored.GetResponseStream().CopyTo(bytes)
            Assert.Equal(content, bytes.ToArray())
        End Using
        Using acl As New StreamReader(Http("GET", s3Address & "/erp-documents/" & name & "?acl").GetResponseStream())
            ' Matches a public READ grant in the ACL XML.
            Assert.Matches("AllUsers</URI></Grantee><Permission>READ<", acl.ReadToEnd())
        End Using
        Assert.Contains("Web Url ->" & WebUrl, Log())

        ' The second upload must land under the sub-bucket prefix, and its address joins the first
        ' in the same log.
        SetSetting("AWSSubBucketName", "invoices")
        Uploader("-mode", "FTP", "-fi", Win(file))
        ' HEAD throws if the object is missing, so this line acts as the assertion.
        Http("HEAD", s3Address & "/erp-documents/invoices/" & name).Close()
        Assert.Contains("Web Url ->https://erp-documents.s3.amazonaws.com/invoices/" & name, Log())
    End Sub

    <Fact> Public Sub F2_PostsTheMessageWithTheAddressAndWritesTheResponseXml()
        ' Counting beforehand isolates this run's requests from those other tests left in the
        ' shared request log.
        Dim before As Integer = Requests().Count
        WhatsApp()

        ' `Single` also asserts that exactly one request was made.
        Dim sent = Requests().Skip(before).Single()
        Assert.Equal(PUSH_API, sent("url").ToString())
        Dim message = JObject.Parse(sent("body").ToString())("messages")(0)
        Assert.Equal(WebUrl, message("document")("url").ToString())
        Assert.Equal("919812345678", message("to").ToString())
        Assert.True(Stored())

        ' The expected value differs in case from the switch value passed, so this row is not a
        ' plain echo of the argument.
        Assert.Equal("ACENet10.Exe", Responded("NONE", "Called_From"))
        Assert.Equal(PUSH_API, Responded("PUSH_MESSAGE", "Called_Api"))
        Assert.Equal("919812345678", Responded("PUSH_MESSAGE", "To_Number"))
        Assert.Equal("918041234567", Responded("PUSH_MESSAGE", "WABA_Number_Used"))
        Assert.Equal(WebUrl, Responded("PUSH_MESSAGE", "MediaUrl"))
        Assert.Equal("S", Responded("PUSH_MESSAGE", "Sent_Failed"))
        Assert.Equal("0", Responded("PUSH_MESSAGE", "ErrorCode"))
        ' Forty lowercase hex characters.
        Assert.Matches("^[0-9a-f]{40}$", Responded("PUSH_MESSAGE", "ResponseId"))
    End Sub

    <Fact> Public Sub F3_OptInComesBeforeTheMessage()
        Dim before As Integer = Requests().Count
        WhatsApp("-optin", "Y", "-entid", "ENT001", "-ent_token", "tok123")

        Dim sent = Requests().Skip(before).ToList()
        ' Comparing the sequences checks the order as well: the opt-in call precedes the push.
        Assert.Equal({"https://waoptin.aclwhatsapp.com/api/v1/addoptinpost", PUSH_API}, sent.Select(Function(r) r("url").ToString()))
        Dim optin = JObject.Parse(sent(0)("body").ToString())
        Assert.Equal("ENT001", optin("enterpriseId").ToString())
        Assert.Equal("919812345678", optin("msisdn").ToString())
        Assert.Equal("tok123", optin("token").ToString())
        Assert.Equal("S", Responded("OPTIN", "Sent_Failed"))
        Assert.Equal("tok123", Responded("OPTIN", "Token_Used"))
        Assert.Equal("S", Responded("PUSH_MESSAGE", "Sent_Failed"))
    End Sub

    <Fact> Public Sub F4_TheEncryptedPasswordIsSentDecrypted()
        Uploader("-fi", Win(file), "-ji", Win(template), "-ent_username", "acme", "-ent_pwd", password)

        ' With no response file switch given, the run must still exit with 0 for `Run` to return.
        Dim headers = Requests().Last()("headers")
        Assert.Equal("acme", headers("user").ToString())
        Assert.Equal("S3cret!", headers("pass").ToString())
    End Sub

    <Fact> Public Sub F5_MissingSwitchesAndBadSettingsAreLoggedAndNothingSent()
        Dim before As Integer = Requests().Count
        ' Each run below leaves out one required switch; `Run` still demands exit code 0, so
        ' errors are reported only through the log.
        Uploader("-ji", Win(template), "-ent_username", "acme", "-ent_pwd", password)
        Assert.Contains("ErrorDescription = Insufficient commandline parameters. Source filename with path must be provided (-fi).", Log())
        Uploader("-fi", Win(file), "-ji", Win(template), "-ent_username", "acme")
        Assert.Contains("Enterprise Username (-ent_username) and Enterprise Password (-ent_pwd) must be provided.", Log())
        Uploader("-fi", Win(file), "-ji", Win(template), "-ent_username", "acme", "-ent_pwd", password, "-caller_module", "ACENET10.EXE")
        Assert.Contains("Response output file with path must be provided (-response_file).", Log())

        SetSetting("AWSProfileName", "profile2")
        Uploader("-mode", "FTP", "-fi", Win(file))
        Assert.Contains("Invalid config data. AWS Profile cannot be blank or invalid profile name specified.", Log())
        ' Restoring the valid profile lets the next run fail on the endpoint alone.
        SetSetting("AWSProfileName", "profile1")
        SetSetting("AWSWebUrlEndpoint", " ")
        Uploader("-mode", "FTP", "-fi", Win(file))
        Assert.Contains("Invalid config data. Web Url (Amazon S3 server) endpoint cannot be blank.", Log())

        ' Across all five runs, nothing reached the bucket and no request reached the web service.
        Assert.False(Stored())
        Assert.Equal(before, Requests().Count)
    End Sub

    <Fact> Public Sub ARefusedPushStillWritesTheResponseWithItsErrorRows()
        ' Overwrites this test's template in place so that the push is refused, and the program
        ' must still record the error rows.
        System.IO.File.WriteAllText(template, Example(PART, "message.json").Replace("919812345678", "not-a-number"))
        WhatsApp()

        Assert.Contains("Processing message for whatsapp...Failed", Log())
        Assert.Equal("F", Responded("PUSH_MESSAGE", "Sent_Failed"))
        Assert.Equal("400", Responded("PUSH_MESSAGE", "ErrorCode"))
        Assert.Equal("to and sender are required.", Responded("PUSH_MESSAGE", "ErrorDescription"))
    End Sub

    <Fact> Public Sub AFailedUploadSendsNothing()
        Dim before As Integer = Requests().Count
        SetSetting("AWSBucketName", "no-such-bucket")
        WhatsApp()

        Assert.Contains("File upload failed.", Log())
        Assert.Contains("Uploading file to Amazon S3 server...Failed", Log())
        Assert.Equal(before, Requests().Count)
        ' A failed upload stops the run before any response file is written.
        Assert.False(System.IO.File.Exists(response))
    End Sub
End Class
