Imports Amazon.S3
Imports Amazon.S3.Transfer
Imports Amazon.S3.Model


Namespace AmazonS3Demo


    ''' <summary>
    ''' A single upload job. The caller sets the write-only inputs, calls sendFileToS3 once, then
    ''' reads WebUrl and ErrorDesc. addDataColumn and addDataRow are called through Me but are not
    ''' declared here, so they come from frmfile_uploader.
    ''' </summary>
    Public Class AmazonUploader
        Inherits frmfile_uploader

        ''' <summary>
        ''' Constructing an uploader also constructs its frmfile_uploader base, so each upload
        ''' object carries that base state with it. The private settings persist between calls, so
        ''' one instance can run several uploads. Any property that should change has to be set
        ''' again before the next sendFileToS3, because nothing in this class resets them.
        ''' </summary>
        Public Sub New()
            ' VB runs this class's field initializers right after this base call. Every private
            ' field therefore starts as "" rather than Nothing before any property is assigned.
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The local path kept here is read twice per upload. It is the FilePath whose bytes are
        ''' sent, and get_file_mimetype reads its extension to pick the content type. Only the
        ''' File_to_upload setter writes it, in the same step that derives the object key, so the
        ''' path and the key are always set together.
        ''' </summary>
        Private _file_to_upload As String = ""
        ''' <summary>
        ''' This must be set before sendFileToS3, because it supplies both the local path and the
        ''' object key. If it is left at "", the upload raises and the method returns False.
        ''' </summary>
        WriteOnly Property File_to_upload() As String
            Set(value As String)
                ' The value is stored exactly as given, with no trimming and no check that the
                ' file exists. A wrong path shows up only when Upload tries to read it. That sends
                ' sendFileToS3 to its handler, which returns False with the reason in ErrorDesc.
                _file_to_upload = value
                ' Setting the path also fixes the object key to the bare file name, dropping every
                ' folder. For example, "C:\docs\inv.pdf" becomes the key "inv.pdf". Two local
                ' files with the same name therefore map to the same key. S3 then keeps only the
                ' one written last.
                _fileNameInS3 = System.IO.Path.GetFileName(value)
            End Set
        End Property

        ''' <summary>
        ''' This is written only by the File_to_upload setter and is read for both the object key
        ''' and the public address.
        ''' </summary>
        Private _fileNameInS3 As String = ""

        ''' <summary>
        ''' The bucket name goes into the request unchanged, either alone or with the subfolder
        ''' appended. Nothing here checks it, so an instance whose bucket was never set sends the
        ''' initial "". Any rejection then comes back through ErrorDesc.
        ''' </summary>
        Private _bucketName As String = ""
        ''' <summary>
        ''' There is no getter, so callers cannot read the bucket back. After an upload, the only
        ''' outputs are the Boolean result, WebUrl and ErrorDesc.
        ''' </summary>
        WriteOnly Property BucketName() As String
            Set(value As String)
                ' Each assignment replaces the earlier one, and the value survives across calls. A
                ' reused instance therefore keeps sending to the last bucket set.
                _bucketName = value
            End Set
        End Property

        ''' <summary>
        ''' When this is "" or Nothing, the file goes to the bucket root. Otherwise the value is
        ''' joined to the bucket name with "/".
        ''' </summary>
        Private _subDirectoryInBucket As String = ""
        ''' <summary>
        ''' The value is used verbatim, with no slashes trimmed. The code puts one "/" before it
        ''' when joining it to the bucket name and one "/" after it when building the address path.
        ''' So "invoices" yields the bucket "records/invoices" and the address path
        ''' "invoices/inv.pdf".
        ''' </summary>
        WriteOnly Property SubDirectoryInBucket() As String
            Set(value As String)
                ' Setting this back to "" or Nothing after a folder upload sends the next call on
                ' this instance to the bucket root. Both checks in sendFileToS3 treat those two
                ' values as having no subfolder.
                _subDirectoryInBucket = value
            End Set
        End Property

        ''' <summary>
        ''' The access key goes to the AmazonS3Client constructor together with the secret key. The
        ''' client is built fresh inside every sendFileToS3 call, and nothing else in this class
        ''' reads the field.
        ''' </summary>
        Private _accesskey As String = ""
        ''' <summary>
        ''' Like the other inputs, this is write-only, so the key cannot be read back through this
        ''' object once set.
        ''' </summary>
        WriteOnly Property AccessKey() As String
            Set(value As String)
                ' The client is created per call, so a key assigned here takes effect on the next
                ' sendFileToS3 without anything else being rebuilt.
                _accesskey = value
            End Set
        End Property

        ''' <summary>
        ''' The constructor call in sendFileToS3 reads this field together with _accesskey, so both
        ''' must belong to the same credential pair for the service to accept the request.
        ''' </summary>
        Private _secretkey As String = ""
        ''' <summary>
        ''' This is setter only. The matching access key must be set on the same instance, because
        ''' the client is built from both fields at once.
        ''' </summary>
        WriteOnly Property SecretKey() As String
            Set(value As String)
                ' Replacing one key without the other leaves the client with whatever pair the two
                ' fields now hold. A rejection by the service surfaces as False and an ErrorDesc
                ' taken from the upload's exception.
                _secretkey = value
            End Set
        End Property

        ''' <summary>
        ''' This is "" until a successful upload. After a success without a usable endpoint setting,
        ''' it holds the "Undefined - ..." text from getWebUrl instead of an address.
        ''' </summary>
        Private _weburl As String = ""
        ''' <summary>
        ''' The address is computed once inside sendFileToS3 and kept in _weburl, and this getter
        ''' does no work. Later changes to the subfolder or to the endpoint setting do not alter it
        ''' until the next upload.
        ''' </summary>
        ReadOnly Property WebUrl() As String
            Get
                ' The value is returned as is. A caller that must tell a real address from the
                ' "Undefined - " text has to check the prefix itself, because sendFileToS3 returns
                ' True in both cases.
                Return _weburl
            End Get
        End Property

        ''' <summary>
        ''' This reflects only the last call to sendFileToS3. It is "" after any call that returned
        ''' True, even if the type lookup or the address step failed along the way.
        ''' </summary>
        Private _error As String = ""
        ''' <summary>
        ''' The text comes from Err.Description in whichever handler ran last, or from the "WebUrl
        ''' not defined." message set in getWebUrl. A successful call ends by clearing it, so once a
        ''' call has returned, non-empty text here always goes with a False result.
        ''' </summary>
        ReadOnly Property ErrorDesc() As String
            Get
                ' Reading the value does not clear it. It stays until the next sendFileToS3
                ' overwrites it.
                Return _error
            End Get
        End Property

        ''' <summary>
        ''' Uploads the file set in File_to_upload and returns True or False. On True, WebUrl holds
        ''' the address and ErrorDesc is "". On False, WebUrl is "" and ErrorDesc holds the error
        ''' description. Any runtime error anywhere in the body, including creating the client,
        ''' jumps to errHandler instead of reaching the caller.
        ''' </summary>
        Public Function sendFileToS3() As Boolean
            ' Because of this unstructured handler, exceptions never leave the method. Callers
            ' must check the Boolean and ErrorDesc instead of catching anything.
            On Error GoTo errHandler
            ' The region is fixed to us-east-1 here; no property changes it. The keys are whatever
            ' was last assigned through AccessKey and SecretKey, and empty strings if they were
            ' never set.
            Dim s3Client As IAmazonS3 = New AmazonS3Client(_accesskey, _secretkey, Amazon.RegionEndpoint.USEast1)
            ' TransferUtility is built over the client created just above and uses it for the
            ' transfer. The client must therefore stay undisposed until Upload returns, and the
            ' disposal order further down keeps to that.
            Dim fileTransferUtility = New TransferUtility(s3Client)
            ' A fresh request is created on every call. No header, key or content type from an
            ' earlier upload on the same instance carries over.
            Dim fileTransferUtilityRequest As New TransferUtilityUploadRequest
            ' The bucket, key, local path, content type and ACL header are all filled in inside
            ' this block, so the request is complete before Upload runs.
            With fileTransferUtilityRequest
                ' Or evaluates both sides, but comparing Nothing with "" does not throw in VB and
                ' is True. So an unset or Nothing subfolder also uploads to the bucket root.
                If _subDirectoryInBucket = "" Or _subDirectoryInBucket Is Nothing Then
                    ' In the root case the object sits directly under the bucket. For example,
                    ' bucket "records" and file "C:\docs\inv.pdf" give BucketName "records" and
                    ' Key "inv.pdf".
                    .BucketName = _bucketName
                Else
                    ' The subfolder is joined onto BucketName, not onto Key, so Key stays the bare
                    ' file name. For example, bucket "records" with subfolder "invoices" gives
                    ' BucketName "records/invoices" and Key "inv.pdf".
                    .BucketName = _bucketName + "/" + _subDirectoryInBucket
                End If
                ' This is the S3 canned-ACL header. "public-read" lets anyone fetch the object
                ' without credentials, and the address from getWebUrl is meant to be opened that
                ' way.
                .Headers("x-amz-acl") = "public-read"
                ' Key is taken from _fileNameInS3 rather than recomputed from FilePath here. It
                ' therefore reflects the path as it was when File_to_upload was last assigned.
                .Key = _fileNameInS3
                ' TransferUtility opens and reads the local file at this path. A relative path is
                ' resolved against the process's current directory.
                .FilePath = _file_to_upload
                ' The lookup runs here, before any network work, and its own handler absorbs every
                ' lookup failure. An unusual extension therefore changes only the content type and
                ' does not stop the upload. For example, "scan.JPG" is sent as image/jpeg and
                ' "scan.xyz" as application/pdf.
                .ContentType = get_file_mimetype(_file_to_upload) 'to set file type so that in browser it will be opened, not downloaded.
            End With
            ' Upload blocks the calling thread until the transfer finishes or throws.
            fileTransferUtility.Upload(fileTransferUtilityRequest)
            ' Disposal runs only after Upload has returned, in the reverse order of creation:
            ' first the utility, then the client it wraps.
            fileTransferUtility.Dispose()
            ' The client is not used after this line. The address step below works only from
            ' strings and the application's configuration.
            s3Client.Dispose()
            ' The address is built only after Upload has returned without an error. A failed
            ' transfer jumps to errHandler before this line, so WebUrl never points at an object that was
            ' not written. The object lies under the subfolder, so the address names it too.
            _weburl = getWebUrl(If(_subDirectoryInBucket = "", _fileNameInS3, _subDirectoryInBucket + "/" + _fileNameInS3))
            ' Success clears ErrorDesc here, after getWebUrl and get_file_mimetype have run. So a
            ' description either of them stored is dropped. A missing endpoint therefore still
            ' gives True, an empty ErrorDesc and a WebUrl of "Undefined - WebUrl not defined.".
            _error = ""
            ' Reaching this line means that creating the client, building the request and running
            ' Upload all completed without raising.
            Return True
' This label is reached only by an error jump, because the success path returns just above it.
errHandler:
            ' Err.Description holds the message of the exception that caused the jump, for example
            ' one raised by Upload when the local file is missing or the service refuses the
            ' request.
            _error = Err.Description
            ' The guard is needed because the jump can happen before either object exists. If the
            ' AmazonS3Client constructor raises, s3Client and fileTransferUtility are both still
            ' Nothing here.
            If fileTransferUtility IsNot Nothing Then fileTransferUtility.Dispose()
            ' The client has the same guard. When the error came after the client was created, it
            ' is released here, so a failed call does not keep it open.
            If s3Client IsNot Nothing Then s3Client.Dispose()
            ' WebUrl is cleared on failure, so an address from an earlier successful call on the
            ' same instance is not left behind next to False.
            Me._weburl = ""
            ' The failure reaches the caller only through this False and ErrorDesc, because
            ' nothing is rethrown.
            Return False
        End Function

        ''' <summary>
        ''' Maps the file's extension to a content type through the table from
        ''' create_mime_container. It never raises and always returns a type.
        ''' </summary>
        Private Function get_file_mimetype(file_to_upload As String) As String
            ' This handler belongs to get_file_mimetype alone. Errors raised during the lookup
            ' land on the label below and never reach the handler in sendFileToS3.
            On Error GoTo errHandler
            ' The whole extension table is rebuilt on every call; nothing caches it between
            ' uploads.
            Dim mime_table = create_mime_container()
            ' If the table is Nothing, execution skips the If and falls straight through into errHandler,
            ' because nothing returns between here and the label.
            If mime_table IsNot Nothing Then
                ' DataTable string comparison is case-insensitive by default, so "Invoice.PDF"
                ' gives the filter "file_format='.PDF'", which matches the ".pdf" row and yields
                ' "application/pdf". An extension with no row, or no extension at all (filter
                ' "file_format=''"), leaves Select with an empty array. Then (0) raises and
                ' control lands on errHandler.
                Return mime_table.Select("file_format='" + System.IO.Path.GetExtension(file_to_upload) + "'")(0)("mime_type").ToString()
            End If
' Both the error jump from the Select line and the fall-through for a table of Nothing arrive
' here. Every unsuccessful lookup therefore shares this single exit and its single return value.
errHandler:
            ' This stores the lookup failure, for example an index error when no row matched. The
            ' fallback type is still returned, so the upload goes ahead.
            _error = Err.Description
            ' This is the fallback for every failure path above: no match, no extension, a table
            ' of Nothing, or a filter the expression parser rejects. For example, "notes" or
            ' "data.abc" are sent as "application/pdf".
            Return "application/pdf"
        End Function

        ''' <summary>
        ''' Get all file mime types.
        ''' </summary>
        Private Function create_mime_container() As DataTable
            ' Any error while adding columns or rows jumps to errHandler and returns Nothing. Any rows
            ' added before the error are discarded, and the caller then falls back to its default
            ' type.
            On Error GoTo errHandler
            ' The lookup never uses the table's own name. Only the two column names matter, to the
            ' filter and to the field read in get_file_mimetype.
            Dim tb As New DataTable("mime_type")
            ' The names "file_format" and "mime_type" are repeated in every addDataRow call and in
            ' the filter and field read in get_file_mimetype. Renaming a column means changing all
            ' of those places together.
            Me.addDataColumn(tb, "file_format", "System.String")
            ' Both columns are typed as String. The filter therefore compares text, and the
            ' mime_type field comes back through ToString as the stored string.
            Me.addDataColumn(tb, "mime_type", "System.String")
            ' Extensions are stored with their leading dot, because Path.GetExtension returns the
            ' dot and the filter compares the whole value. Matching ignores case, so ".AAC" and
            ' ".aac" count as the same extension. Only Select's first result is used, so keep one
            ' row per extension.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".323", "text/h323"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".3g2", "video/3gpp2"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".3gp", "video/3gpp"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".3gp2", "video/3gpp2"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".3gpp", "video/3gpp"})
            ' An extension that starts with a digit is compared as text like any other.
            ' "backup.7z" gives the filter "file_format='.7z'" and the type
            ' application/x-7z-compressed.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".7z", "application/x-7z-compressed"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".aa", "audio/audible"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".AAC", "audio/aac"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".aaf", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".aax", "audio/vnd.audible.aax"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ac3", "audio/ac3"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".aca", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".accda", "application/msaccess.addin"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".accdb", "application/msaccess"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".accdc", "application/msaccess.cab"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".accde", "application/msaccess"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".accdr", "application/msaccess.runtime"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".accdt", "application/msaccess"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".accdw", "application/msaccess.webapplication"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".accft", "application/msaccess.ftemplate"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".acx", "application/internet-property-stream"})
            ' The row is stored with capitals, but the case-insensitive match still finds it for a
            ' file named "tool.addin", which is then sent as text/xml.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".AddIn", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ade", "application/msaccess"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".adobebridge", "application/x-bridge-url"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".adp", "application/msaccess"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ADT", "audio/vnd.dlna.adts"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ADTS", "audio/aac"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".afm", "application/octet-stream"})
            ' Several extensions here share one type. "design.ai", "figure.eps" and "page.ps" are
            ' all sent as application/postscript.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ai", "application/postscript"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".aif", "audio/x-aiff"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".aifc", "audio/aiff"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".aiff", "audio/aiff"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".air", "application/vnd.adobe.air-application-installer-package+zip"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".amc", "application/x-mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".application", "application/x-ms-application"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".art", "image/x-jg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".asa", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".asax", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ascx", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".asd", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".asf", "video/x-ms-asf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ashx", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".asi", "application/octet-stream"})
            ' Many source and build file extensions in this table map to text/plain. Files such as
            ' "boot.asm", "main.cpp" or "app.sln" are therefore uploaded as plain text.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".asm", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".asmx", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".aspx", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".asr", "video/x-ms-asf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".asx", "video/x-ms-asf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".atom", "application/atom+xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".au", "audio/basic"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".avi", "video/x-msvideo"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".axs", "application/olescript"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".bas", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".bcpio", "application/x-bcpio"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".bin", "application/octet-stream"})
            ' The ".bmp" row and the ".dib" row further down give the same image/bmp type, so
            ' either extension yields an identical upload.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".bmp", "image/bmp"})
            ' The filter tests equality, not a prefix. "main.c" gives "file_format='.c'" and
            ' matches only this row, never ".cc", ".cs" or ".cpp".
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".c", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cab", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".caf", "audio/x-caf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".calx", "application/vnd.ms-office.calx"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cat", "application/vnd.ms-pki.seccat"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cc", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cd", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cdda", "audio/aiff"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cdf", "application/x-cdf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cer", "application/x-x509-ca-cert"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".chm", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".class", "application/x-java-applet"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".clp", "application/x-msclip"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cmx", "image/x-cmx"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cnf", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cod", "image/cis-cod"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".config", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".contact", "text/x-ms-contact"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".coverage", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cpio", "application/x-cpio"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cpp", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".crd", "application/x-mscardfile"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".crl", "application/pkix-crl"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".crt", "application/x-x509-ca-cert"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cs", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".csdproj", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".csh", "application/x-csh"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".csproj", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".css", "text/css"})
            ' "ledger.csv" resolves here to text/csv. "ledger.tsv" would instead reach the ".tsv"
            ' row and be sent as text/tab-separated-values.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".csv", "text/csv"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cur", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".cxx", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dat", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".datasource", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dbproj", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dcr", "application/x-director"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".def", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".deploy", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".der", "application/x-x509-ca-cert"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dgml", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dib", "image/bmp"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dif", "video/x-dv"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dir", "application/x-director"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".disco", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dll", "application/x-msdownload"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dll.config", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dlm", "text/dlm"})
            ' ".doc" and ".dot" share application/msword, while the ".docx" row two lines below
            ' has its own longer type. "letter.DOCX" matches that row because case is ignored.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".doc", "application/msword"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".docm", "application/vnd.ms-word.document.macroEnabled.12"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".docx", "application/vnd.openxmlformats-officedocument.wordprocessingml.document"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dot", "application/msword"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dotm", "application/vnd.ms-word.template.macroEnabled.12"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dotx", "application/vnd.openxmlformats-officedocument.wordprocessingml.template"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dsp", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dsw", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dtd", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dtsConfig", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dv", "video/x-dv"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dvi", "application/x-dvi"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dwf", "drawing/x-dwf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dwp", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".dxr", "application/x-director"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".eml", "message/rfc822"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".emz", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".eot", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".eps", "application/postscript"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".etl", "application/etl"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".etx", "text/x-setext"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".evy", "application/envoy"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".exe", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".exe.config", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".fdf", "application/vnd.fdf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".fif", "application/fractals"})
            ' Type text is sent exactly as stored. This row's "Application/xml", with a capital
            ' letter, reaches S3 as ContentType with that spelling.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".filters", "Application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".fla", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".flr", "x-world/x-vrml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".flv", "video/x-flv"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".fsscript", "application/fsharp-script"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".fsx", "application/fsharp-script"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".generictest", "application/xml"})
            ' "logo.gif" gives the filter "file_format='.gif'" and resolves to image/gif.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".gif", "image/gif"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".group", "text/x-ms-group"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".gsm", "audio/x-gsm"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".gtar", "application/x-gtar"})
            ' Path.GetExtension returns only the text after the last dot. "archive.tar.gz"
            ' therefore yields ".gz" and this row's application/x-gzip, not the ".tar" type.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".gz", "application/x-gzip"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".h", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hdf", "application/x-hdf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hdml", "text/x-hdml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hhc", "application/x-oleobject"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hhk", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hhp", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hlp", "application/winhlp"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hpp", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hqx", "application/mac-binhex40"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hta", "application/hta"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".htc", "text/x-component"})
            ' ".htm" and the ".html" row below both give text/html, so "page.htm" and "page.HTML"
            ' are sent with the same type.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".htm", "text/html"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".html", "text/html"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".htt", "text/webviewhtml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxa", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxc", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxd", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxe", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxf", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxh", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxi", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxk", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxq", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxr", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxs", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxt", "text/html"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxv", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxw", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".hxx", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".i", "text/plain"})
            ' "favicon.ico" resolves to image/x-icon.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ico", "image/x-icon"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ics", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".idl", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ief", "image/ief"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".iii", "application/x-iphone"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".inc", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".inf", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".inl", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ins", "application/x-internet-signup"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ipa", "application/x-itunes-ipa"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ipg", "application/x-itunes-ipg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ipproj", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ipsw", "application/x-itunes-ipsw"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".iqy", "text/x-ms-iqy"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".isp", "application/x-internet-signup"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ite", "application/x-itunes-ite"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".itlp", "application/x-itunes-itlp"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".itms", "application/x-itunes-itms"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".itpc", "application/x-itunes-itpc"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".IVF", "video/x-ivf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".jar", "application/java-archive"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".java", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".jck", "application/liquidmotion"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".jcz", "application/liquidmotion"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".jfif", "image/pjpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".jnlp", "application/x-java-jnlp-file"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".jpb", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".jpe", "image/jpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".jpeg", "image/jpeg"})
            ' "photo.JPG" gives the filter "file_format='.JPG'", which matches this row
            ' case-insensitively and yields image/jpeg. The ".jpe" and ".jpeg" rows above map to
            ' the same type.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".jpg", "image/jpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".js", "application/x-javascript"})
            ' "data.json" resolves to application/json.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".json", "application/json"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".jsx", "text/jscript"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".jsxbin", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".latex", "application/x-latex"})
            ' The hyphen sits inside the quoted filter literal, so it is compared as plain text.
            ' "home.library-ms" yields the filter "file_format='.library-ms'" and matches this
            ' row.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".library-ms", "application/windows-library+xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".lit", "application/x-ms-reader"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".loadtest", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".lpk", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".lsf", "video/x-la-asf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".lst", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".lsx", "video/x-la-asf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".lzh", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m13", "application/x-msmediaview"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m14", "application/x-msmediaview"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m1v", "video/mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m2t", "video/vnd.dlna.mpeg-tts"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m2ts", "video/vnd.dlna.mpeg-tts"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m2v", "video/mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m3u", "audio/x-mpegurl"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m3u8", "audio/x-mpegurl"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m4a", "audio/m4a"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m4b", "audio/m4b"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m4p", "audio/m4p"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m4r", "audio/x-m4r"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".m4v", "video/x-m4v"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mac", "image/x-macpaint"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mak", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".man", "application/x-troff-man"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".manifest", "application/x-ms-manifest"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".map", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".master", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mda", "application/msaccess"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mdb", "application/x-msaccess"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mde", "application/msaccess"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mdp", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".me", "application/x-troff-me"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mfp", "application/x-shockwave-flash"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mht", "message/rfc822"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mhtml", "message/rfc822"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mid", "audio/mid"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".midi", "audio/mid"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mix", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mk", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mmf", "application/x-smaf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mno", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mny", "application/x-msmoney"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mod", "video/mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mov", "video/quicktime"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".movie", "video/x-sgi-movie"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mp2", "video/mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mp2v", "video/mpeg"})
            ' "track.mp3" resolves to audio/mpeg, while "clip.mp4" on the next row resolves to
            ' video/mp4. The one-character difference selects a different row because the match is
            ' on the whole extension.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mp3", "audio/mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mp4", "video/mp4"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mp4v", "video/mp4"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mpa", "video/mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mpe", "video/mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mpeg", "video/mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mpf", "application/vnd.ms-mediapackage"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mpg", "video/mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mpp", "application/vnd.ms-project"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mpv2", "video/mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mqv", "video/quicktime"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ms", "application/x-troff-ms"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".msi", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mso", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mts", "video/vnd.dlna.mpeg-tts"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mtx", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mvb", "application/x-msmediaview"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mvc", "application/x-miva-compiled"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".mxp", "application/x-mmxp"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".nc", "application/x-netcdf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".nsc", "video/x-ms-asf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".nws", "message/rfc822"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ocx", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".oda", "application/oda"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".odc", "text/x-ms-odc"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".odh", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".odl", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".odp", "application/vnd.oasis.opendocument.presentation"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ods", "application/oleobject"})
            ' "notes.odt" resolves to application/vnd.oasis.opendocument.text.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".odt", "application/vnd.oasis.opendocument.text"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".one", "application/onenote"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".onea", "application/onenote"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".onepkg", "application/onenote"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".onetmp", "application/onenote"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".onetoc", "application/onenote"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".onetoc2", "application/onenote"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".orderedtest", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".osdx", "application/opensearchdescription+xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".p10", "application/pkcs10"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".p12", "application/x-pkcs12"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".p7b", "application/x-pkcs7-certificates"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".p7c", "application/pkcs7-mime"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".p7m", "application/pkcs7-mime"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".p7r", "application/x-pkcs7-certreqresp"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".p7s", "application/pkcs7-signature"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pbm", "image/x-portable-bitmap"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pcast", "application/x-podcast"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pct", "image/pict"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pcx", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pcz", "application/octet-stream"})
            ' This row and the fallback in get_file_mimetype produce the same type. "report.pdf"
            ' and an unlisted "report.xyz" are both sent as application/pdf, so the content type
            ' alone does not show which path was taken.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pdf", "application/pdf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pfb", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pfm", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pfx", "application/x-pkcs12"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pgm", "image/x-portable-graymap"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pic", "image/pict"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pict", "image/pict"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pkgdef", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pkgundef", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pko", "application/vnd.ms-pki.pko"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pls", "audio/scpls"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pma", "application/x-perfmon"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pmc", "application/x-perfmon"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pml", "application/x-perfmon"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pmr", "application/x-perfmon"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pmw", "application/x-perfmon"})
            ' "chart.png" resolves to image/png. The ".pnz" row further down maps to the same
            ' type.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".png", "image/png"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pnm", "image/x-portable-anymap"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pnt", "image/x-macpaint"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pntg", "image/x-macpaint"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pnz", "image/png"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pot", "application/vnd.ms-powerpoint"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".potm", "application/vnd.ms-powerpoint.template.macroEnabled.12"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".potx", "application/vnd.openxmlformats-officedocument.presentationml.template"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ppa", "application/vnd.ms-powerpoint"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ppam", "application/vnd.ms-powerpoint.addin.macroEnabled.12"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ppm", "image/x-portable-pixmap"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pps", "application/vnd.ms-powerpoint"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ppsm", "application/vnd.ms-powerpoint.slideshow.macroEnabled.12"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ppsx", "application/vnd.openxmlformats-officedocument.presentationml.slideshow"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ppt", "application/vnd.ms-powerpoint"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pptm", "application/vnd.ms-powerpoint.presentation.macroEnabled.12"})
            ' "deck.pptx" resolves to the presentationml type. The older ".ppt" above it resolves
            ' to application/vnd.ms-powerpoint.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pptx", "application/vnd.openxmlformats-officedocument.presentationml.presentation"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".prf", "application/pics-rules"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".prm", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".prx", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ps", "application/postscript"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".psc1", "application/PowerShell"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".psd", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".psess", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".psm", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".psp", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pub", "application/x-mspublisher"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".pwz", "application/vnd.ms-powerpoint"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".qht", "text/x-html-insertion"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".qhtm", "text/x-html-insertion"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".qt", "video/quicktime"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".qti", "image/x-quicktime"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".qtif", "image/x-quicktime"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".qtl", "application/x-quicktimeplayer"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".qxd", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ra", "audio/x-pn-realaudio"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ram", "audio/x-pn-realaudio"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rar", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ras", "image/x-cmu-raster"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rat", "application/rat-file"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rc", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rc2", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rct", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rdlc", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".resx", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rf", "image/vnd.rn-realflash"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rgb", "image/x-rgb"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rgs", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rm", "application/vnd.rn-realmedia"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rmi", "audio/mid"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rmp", "application/vnd.rn-rn_music_package"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".roff", "application/x-troff"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rpm", "audio/x-pn-realaudio-plugin"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rqy", "text/x-ms-rqy"})
            ' "memo.rtf" resolves to application/rtf, and "memo.rtx" three rows below resolves to
            ' text/richtext instead.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rtf", "application/rtf"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".rtx", "text/richtext"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ruleset", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".s", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".safariextz", "application/x-safari-safariextz"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".scd", "application/x-msschedule"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sct", "text/scriptlet"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sd2", "audio/x-sd2"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sdp", "application/sdp"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sea", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".searchConnector-ms", "application/windows-search-connector+xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".setpay", "application/set-payment-initiation"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".setreg", "application/set-registration-initiation"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".settings", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sgimb", "application/x-sgimb"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sgml", "text/sgml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sh", "application/x-sh"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".shar", "application/x-shar"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".shtml", "text/html"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sit", "application/x-stuffit"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sitemap", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".skin", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sldm", "application/vnd.ms-powerpoint.slide.macroEnabled.12"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sldx", "application/vnd.openxmlformats-officedocument.presentationml.slide"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".slk", "application/vnd.ms-excel"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sln", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".slupkg-ms", "application/x-ms-license"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".smd", "audio/x-smd"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".smi", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".smx", "audio/x-smd"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".smz", "audio/x-smd"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".snd", "audio/basic"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".snippet", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".snp", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sol", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sor", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".spc", "application/x-pkcs7-certificates"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".spl", "application/futuresplash"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".src", "application/x-wais-source"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".srf", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".SSISDeploymentManifest", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ssm", "application/streamingmedia"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sst", "application/vnd.ms-pki.certstore"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".stl", "application/vnd.ms-pki.stl"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sv4cpio", "application/x-sv4cpio"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".sv4crc", "application/x-sv4crc"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".svc", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".swf", "application/x-shockwave-flash"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".t", "application/x-troff"})
            ' A bare "bundle.tar" matches this row. A compressed "bundle.tar.gz" never reaches it,
            ' because only ".gz" is looked up.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".tar", "application/x-tar"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".tcl", "application/x-tcl"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".testrunconfig", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".testsettings", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".tex", "application/x-tex"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".texi", "application/x-texinfo"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".texinfo", "application/x-texinfo"})
            ' "bundle.tgz" is a single extension and resolves here to application/x-compressed.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".tgz", "application/x-compressed"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".thmx", "application/vnd.ms-officetheme"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".thn", "application/octet-stream"})
            ' The ".tif" row and the ".tiff" row both give image/tiff, so "scan.tif" and
            ' "scan.TIFF" are sent with the same type.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".tif", "image/tiff"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".tiff", "image/tiff"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".tlh", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".tli", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".toc", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".tr", "application/x-troff"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".trm", "application/x-msterminal"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".trx", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ts", "video/vnd.dlna.mpeg-tts"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".tsv", "text/tab-separated-values"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ttf", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".tts", "video/vnd.dlna.mpeg-tts"})
            ' "notes.txt" gives the filter "file_format='.txt'" and resolves to text/plain.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".txt", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".u32", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".uls", "text/iuls"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".user", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".ustar", "application/x-ustar"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vb", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vbdproj", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vbk", "video/mpeg"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vbproj", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vbs", "text/vbscript"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vcf", "text/x-vcard"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vcproj", "Application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vcs", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vcxproj", "Application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vddproj", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vdp", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vdproj", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vdx", "application/vnd.ms-visio.viewer"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vml", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vscontent", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vsct", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vsd", "application/vnd.visio"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vsi", "application/ms-vsi"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vsix", "application/vsix"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vsixlangpack", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vsixmanifest", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vsmdi", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vspscc", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vss", "application/vnd.visio"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vsscc", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vssettings", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vssscc", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vst", "application/vnd.visio"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vstemplate", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vsto", "application/x-ms-vsto"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vsw", "application/vnd.visio"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vsx", "application/vnd.visio"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".vtx", "application/vnd.visio"})
            ' "voice.wav" and "voice.wave" both resolve to audio/wav.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wav", "audio/wav"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wave", "audio/wav"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wax", "audio/x-ms-wax"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wbk", "application/msword"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wbmp", "image/vnd.wap.wbmp"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wcm", "application/vnd.ms-works"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wdb", "application/vnd.ms-works"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wdp", "image/vnd.ms-photo"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".webarchive", "application/x-safari-webarchive"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".webtest", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wiq", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wiz", "application/msword"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wks", "application/vnd.ms-works"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".WLMP", "application/wlmoviemaker"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wlpginstall", "application/x-wlpg-detect"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wlpginstall3", "application/x-wlpg3-detect"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wm", "video/x-ms-wm"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wma", "audio/x-ms-wma"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wmd", "application/x-ms-wmd"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wmf", "application/x-msmetafile"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wml", "text/vnd.wap.wml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wmlc", "application/vnd.wap.wmlc"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wmls", "text/vnd.wap.wmlscript"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wmlsc", "application/vnd.wap.wmlscriptc"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wmp", "video/x-ms-wmp"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wmv", "video/x-ms-wmv"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wmx", "video/x-ms-wmx"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wmz", "application/x-ms-wmz"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wpl", "application/vnd.ms-wpl"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wps", "application/vnd.ms-works"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wri", "application/x-mswrite"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wrl", "x-world/x-vrml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wrz", "x-world/x-vrml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wsc", "text/scriptlet"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wsdl", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".wvx", "video/x-ms-wvx"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".x", "application/directx"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xaf", "x-world/x-vrml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xaml", "application/xaml+xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xap", "application/x-silverlight-app"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xbap", "application/x-ms-xbap"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xbm", "image/x-xbitmap"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xdr", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xht", "application/xhtml+xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xhtml", "application/xhtml+xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xla", "application/vnd.ms-excel"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xlam", "application/vnd.ms-excel.addin.macroEnabled.12"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xlc", "application/vnd.ms-excel"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xld", "application/vnd.ms-excel"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xlk", "application/vnd.ms-excel"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xll", "application/vnd.ms-excel"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xlm", "application/vnd.ms-excel"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xls", "application/vnd.ms-excel"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xlsb", "application/vnd.ms-excel.sheet.binary.macroEnabled.12"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xlsm", "application/vnd.ms-excel.sheet.macroEnabled.12"})
            ' "budget.xlsx" resolves to the spreadsheetml type. "budget.xls" resolves to
            ' application/vnd.ms-excel, from the ".xls" row above.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xlsx", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xlt", "application/vnd.ms-excel"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xltm", "application/vnd.ms-excel.template.macroEnabled.12"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xltx", "application/vnd.openxmlformats-officedocument.spreadsheetml.template"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xlw", "application/vnd.ms-excel"})
            ' "feed.xml" resolves to text/xml. Several other XML-based extensions in this table
            ' map to application/xml instead, so the two spellings are both in use.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xml", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xmta", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xof", "x-world/x-vrml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".XOML", "text/plain"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xpm", "image/x-xpixmap"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xps", "application/vnd.ms-xpsdocument"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xrm-ms", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xsc", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xsd", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xsf", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xsl", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xslt", "text/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xsn", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xss", "application/xml"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xtp", "application/octet-stream"})
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".xwd", "image/x-xwindowdump"})
            ' Matching ignores case and tests the whole extension. "file.Z" matches this row,
            ' while "file.zip" matches only the next one.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".z", "application/x-compress"})
            ' This is the last row added. Any error in the calls above would already have jumped
            ' to errHandler, so reaching the row check below means every call returned.
            Me.addDataRow(tb, New String() {"file_format", "mime_type"}, New Object() {".zip", "application/x-zip-compressed"})
            ' The table is returned only when it holds rows. An empty table falls through to errHandler
            ' and returns Nothing, with whatever Err.Description holds at that point.
            If tb.Rows.Count <> 0 Then
                ' A new table is built and returned on each call. get_file_mimetype uses it for a
                ' single Select and keeps no reference to it afterwards.
                Return tb
            End If
' This label is reached by an error jump from any column or row call, or by falling through when
' the table ends up with no rows.
errHandler:
            ' The description stored here is later overwritten by sendFileToS3 when the upload
            ' itself succeeds.
            _error = Err.Description
            ' Returning Nothing tells get_file_mimetype to skip its Select and use its fallback
            ' type.
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds the public address from the AWSWebUrlEndpoint app setting and the file name
        ''' alone. The subfolder given to SubDirectoryInBucket is not added here. On failure it
        ''' returns text starting "Undefined - " rather than an empty string, and stores the reason
        ''' in _error.
        ''' </summary>
        Private Function getWebUrl(fileNameInS3 As String) As String
            ' This local handler turns a missing setting, or any other error in this function,
            ' into the "Undefined - " return instead of letting it reach sendFileToS3. That is why
            ' the upload method still returns True in those cases.
            On Error GoTo errHandler
            ' AppSettings returns Nothing for a missing key, so Trim then raises and the handler
            ' reports that exception's description. A key that is present but blank or only spaces
            ' trims to "" and takes the branch below instead.
            Dim web_url_endpoint As String = Configuration.ConfigurationManager.AppSettings("AWSWebUrlEndpoint").Trim()
            ' When this test fails, the endpoint is used as written apart from the slash handling
            ' below. No scheme or format check is made, so any non-blank text becomes the address
            ' prefix.
            If web_url_endpoint = "" Then
                ' Assigning Err.Description does not raise an error. It only sets the text that
                ' the handler copies into _error, and the GoTo is what actually transfers
                ' control.
                Err.Description = "WebUrl not defined."
                ' Jumping straight to the label skips the slash handling and the success return,
                ' so no partial address is produced for a blank endpoint.
                GoTo errHandler
            End If
            ' This adds a slash only when one is missing, so exactly one slash separates endpoint
            ' and name. For example, "base" or "base/" with "inv.pdf" both give "base/inv.pdf".
            If Not web_url_endpoint.EndsWith("/") Then web_url_endpoint = web_url_endpoint + "/"
            ' This clears any description a previous call left in _error before handing back a
            ' real address.
            _error = ""
            ' The argument may already carry the subfolder. For endpoint "base" and argument
            ' "invoices/inv.pdf", the result is "base/invoices/inv.pdf". The name is appended
            ' without any encoding or escaping.
            Return web_url_endpoint + fileNameInS3
' This label is reached by the explicit GoTo for a blank endpoint, or by a runtime error such as
' the failed Trim on a missing key.
errHandler:
            ' The reason goes both into the shared _error field and into the returned text. The
            ' returned text is the copy the caller keeps, because sendFileToS3 clears _error right
            ' after this function returns.
            _error = Err.Description
            ' The caller sees a non-empty string that carries the reason after " - ". For example,
            ' a blank setting returns "Undefined - WebUrl not defined.".
            Return "Undefined" + " - " + _error
        End Function

    End Class


End Namespace
