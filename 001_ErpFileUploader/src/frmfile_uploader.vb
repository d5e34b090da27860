' Runs as a hidden, command-line driven form that uploads one file to Amazon S3. In WHATSAPP mode
' it can first post an opt-in request, then posts a WhatsApp push message whose JSON body is read
' from a file with the uploaded URL substituted in. The Load handler runs the steps in a fixed
' order: parse_args validates the arguments, AWS keys and app settings; execute_ftp_only uploads
' and sets aws_web_url; execute_optin and execute_push_message each go through process_api, which
' builds the request from return_source_api and compose_json_payload. Each step's results collect
' as identifier/field/value rows in data_response through update_response_data, and for the ACEERP
' caller they are written to an XML response file at the end. Failing steps pass their message to
' later code through the shared m_errvar, and progress goes to a log file in the install folder
' that is reset on each start.
Imports System.ComponentModel
Imports System.Text
Imports System.Xml

Imports System.IO
Imports System.IO.Directory
Imports System.Runtime.InteropServices
Imports System.Configuration
Imports System.Security.Cryptography
Imports System.Net
Imports Amazon

Imports System.Reflection
Imports System.Reflection.Emit

Imports Newtonsoft.Json.Linq
Imports System.Data.DataTableExtensions


Public Class frmfile_uploader
    ''' <summary>
    ''' Unicode variant of the Win32 INI reader: it copies the value into the preallocated
    ''' lpReturnedString buffer and returns the number of characters copied, which readHeaderData
    ''' uses to cut the padded buffer.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Path of the file to upload (-fi); required in both modes and checked to exist while parsing.
    ''' </summary>
    Private m_fileinput As String = ""
    ''' <summary>
    ''' Defaults to WHATSAPP, so a run without -mode does the full upload-and-message flow and then
    ''' also needs -ji and the enterprise username and password.
    ''' </summary>
    Private m_upload_mode As MODE = MODE.WHATSAPP
    Private m_jsoninput As String = ""
    ''' <summary>
    ''' Set only by -optin Y; when true, -entid and -ent_token become required and the opt-in call
    ''' runs before the push message.
    ''' </summary>
    Private m_exec_optin As Boolean = False
    Private m_enterprise_id As String = ""
    Private m_enterprise_token As String = ""
    Private m_enterprise_username As String = ""
    Private m_enterprise_password As String = ""
    Private m_caller_module As CALLER_MODULE = CALLER_MODULE.OTHERS
    Private m_caller_module_name As String = ""
    ''' <summary>
    ''' Target XML path from -response_file; while it is empty, update_response_data records nothing
    ''' and no response file can be written.
    ''' </summary>
    Private m_responsefile As String = ""

    ''' <summary>
    ''' Last error text shared across methods: a failing step stores its message here, steps that
    ''' succeed clear it, and Load's handler logs whatever it holds when the run aborts.
    ''' </summary>
    Private m_errvar As String = ""

    Private aws_access_key As String = ""
    Private aws_secret_key As String = ""
    ''' <summary>
    ''' Set by execute_ftp_only; Load treats an empty value as a failed upload, and
    ''' compose_json_payload substitutes it for MEDIA_URL_TAG, so the upload must run before any
    ''' payload is built.
    ''' </summary>
    Private aws_web_url As String = ""
    ''' <summary>
    ''' Folder used for both the log file and the temporary decrypted config file.
    ''' </summary>
    Private install_location As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Created on the first update_response_data call and holds one row per identifier and field
    ''' pair.
    ''' </summary>
    Private data_response As System.Data.DataTable = Nothing

    Private Const LOGFILE_NAME As String = "erpfile_uploader.log"
    ''' <summary>
    ''' These column names are shared by the response table and by the request-header table built in
    ''' return_source_api.
    ''' </summary>
    Private Const HEADER_CONTAINER_COL0 As String = "identifier"
    Private Const HEADER_CONTAINER_COL1 As String = "header_col"
    Private Const HEADER_CONTAINER_COL2 As String = "header_value"
    ''' <summary>
    ''' Placeholder text expected inside the JSON input file; every occurrence is replaced by the S3
    ''' web URL before the push message is sent.
    ''' </summary>
    Private Const MEDIA_URL_TAG As String = "<media url goes here after uploading to amazon s3 server>"
    ''' <summary>
    ''' Wrapper key that process_api puts around each API reply; it must match the literal used
    ''' there, or every parse_json lookup on a reply gives the empty-string result.
    ''' </summary>
    Private Const WHATSAPP_JSON_RESPONSEKEY As String = "WhatsAppERP"
    Private Const WAIT_TIME_SECONDS As Integer = 5
    ''' <summary>
    ''' Sentinel that process_api returns on failure and that is recorded as the ErrorCode value; a
    ''' real reply can't equal it, because process_api wraps replies in braces.
    ''' </summary>
    Private Const ERROR_CODE As String = "Error"

    ''' <summary>
    ''' Request settings built by return_source_api; api_header_data is Nothing when no extra
    ''' headers are sent.
    ''' </summary>
    Private Structure API_INFO
        Public api_uri As String
        Public api_method As String
        Public api_content_type As String
        Public api_header_data As System.Data.DataTable
    End Structure

    ''' <summary>
    ''' The ToString text of these members (OPTIN, PUSH_MESSAGE, NONE) becomes the identifier column
    ''' of the response table; NONE marks rows not tied to an API call, such as Called_From.
    ''' </summary>
    Private Enum API_TYPE
        OPTIN = 1
        PUSH_MESSAGE = 2
        NONE = 0
    End Enum

    Private Enum MODE
        FTP = 1
        WHATSAPP
    End Enum

    Private Enum CALLER_MODULE
        ACEERP = 1
        OTHERS
    End Enum

    Private Enum API_HEADERS
        HEADER_USER = 1
        HEADER_PWD
    End Enum

    ''' <summary>
    ''' Each member maps to a fixed header_col text in return_response_column_name.
    ''' </summary>
    Private Enum API_RESPONSE_COLUMNS
        RP_To_Number = 1
        RP_Account_Used
        RP_Token_Used
        RP_WABA_Number_Used
        RP_Sent_Failed
        RP_ResponseId
        RP_MediaUrl
        RP_ErrorCode
        RP_ErrorDescription
        RP_Called_Api
        RP_Called_From
    End Enum

    ''' <summary>
    ''' Top-level driver; whether it finishes or aborts, it ends with the End statement, which stops
    ''' the process, so nothing runs after this handler.
    ''' </summary>
    Private Sub frmfile_uploader_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        On Error GoTo errHandler

        ' Deleting the log first gives one log per run; writeLogEntry then recreates it in append
        ' mode.
        File.Delete(Path.Combine(install_location, LOGFILE_NAME))
        writeLogEntry("Starting application...")

        ' Minimized and hidden so the form never appears while all the work runs inside Load.
        WindowState = FormWindowState.Minimized
        Hide()

        writeLogEntry("Reading and verifying commandline parameters...")
        ' On failure parse_args has already logged and left its message in m_errvar, which the
        ' handler below logs again before ending.
        If parse_args() = False Then
            GoTo errHandler
        End If
        writeLogEntry("Application mode set to " & IIf(m_upload_mode = MODE.FTP, "FTP Upload only", "FTP Upload and on success, push message to WHATSAPP") & "...")
        If m_exec_optin = True Then
            writeLogEntry("OPTIN request enabled...")
        End If
        ' Called_From is recorded under identifier NONE; for an OTHERS caller with no name, a
        ' fixed label is stored instead.
        Select Case m_caller_module
            Case CALLER_MODULE.ACEERP
                writeLogEntry("Application execution has been requested from ACENet10.Exe...")
                writeLogEntry("Response file will be generated in Path [" & Path.GetDirectoryName(m_responsefile) & "] with name [" & Path.GetFileName(m_responsefile) & "]...")
                update_response_data(API_TYPE.NONE, API_RESPONSE_COLUMNS.RP_Called_From, "ACENet10.Exe")
            Case CALLER_MODULE.OTHERS
                If m_caller_module_name.Trim <> "" Then
                    writeLogEntry("Application execution has been requested from " & m_caller_module_name.Trim & "...")
                End If
                update_response_data(API_TYPE.NONE, API_RESPONSE_COLUMNS.RP_Called_From, IIf(m_caller_module_name.Trim <> "", m_caller_module_name.Trim, "Other Third Party Client App"))
        End Select

        ' In FTP mode only the upload runs; write_responsedata_to_xmlfile is called only in the
        ' WHATSAPP branch, so FTP runs produce the log but no XML response file.
        Select Case m_upload_mode
            Case MODE.FTP
                writeLogEntry("Uploading file to Amazon S3 server and writing response...")
                execute_ftp_only()
            Case MODE.WHATSAPP
                writeLogEntry("Uploading file to Amazon S3 server...")
                execute_ftp_only()
                ' An empty URL aborts before any API call, because the push payload needs it.
                If aws_web_url = "" Then
                    writeLogEntry("Uploading file to Amazon S3 server...Failed")
                    GoTo errHandler
                End If
                writeLogEntry("Uploading file to Amazon S3 server...Succeeded")
                ' An opt-in failure aborts the run, so no push is sent and no response file is
                ' written; after a successful opt-in the run pauses WAIT_TIME_SECONDS before
                ' pushing.
                If m_exec_optin = True Then
                    writeLogEntry("Executing OPTIN...")
                    Select Case execute_optin()
                        Case False
                            writeLogEntry("Executing OPTIN...Failed")
                            GoTo errHandler
                        Case True
                            writeLogEntry("Executing OPTIN...Succeeded")
                            clsSleep.wait(WAIT_TIME_SECONDS)
                    End Select
                    writeLogEntry("Wait period " & WAIT_TIME_SECONDS & " seconds...Completed")
                End If
                writeLogEntry("Processing message for whatsapp...")
                ' A failed push is only logged: the run still writes the response file, whose
                ' ErrorCode and ErrorDescription rows carry the failure.
                Select Case execute_push_message()
                    Case False
                        writeLogEntry("Processing message for whatsapp...Failed")
                    Case True
                        writeLogEntry("Processing message for whatsapp...Succeeded")
                End Select
                ' parse_args already requires a response file for the ACEERP caller; for an OTHERS
                ' caller that gave -response_file, rows are recorded but no file is written.
                If m_caller_module = CALLER_MODULE.ACEERP And m_responsefile <> "" Then
                    write_responsedata_to_xmlfile()
                End If
        End Select

        writeLogEntry("Processing complete...")
        GoTo CloseApp

errHandler:
        ' A runtime error in this handler replaces m_errvar; for a step that reported failure
        ' through its return value, the message that step left in m_errvar is what gets logged.
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        writeLogEntry("Error encountered and ending application...")
        If m_errvar <> "" Then
            writeLogEntry(m_errvar, True, "ErpFileUploader_Initialize")
        End If

CloseApp:
        ' After this entry, End stops the process at once, so the form never shows and no later
        ' events run.
        writeLogEntry("Application ended...")
        End
    End Sub

    ''' <summary>
    ''' Sets update_column on every row whose where_column matches where_column_value and, when
    ''' where_column2 is given, whose where_column2 also matches; matching is case-insensitive after
    ''' both sides are turned into strings. Any exception is swallowed, so a failed update is
    ''' silent.
    ''' </summary>
    Protected Sub update_datatable(ByRef source_dt As DataTable, ByVal where_column As String, _
                       ByVal where_column_value As Object, _
                       ByVal update_column As String, _
                       ByVal update_column_value As Object, _
                       Optional where_column2 As String = "", _
                       Optional where_column2_value As Object = Nothing)

        Try
            ' Values are compared and stored as strings; a Nothing value would throw here and be
            ' swallowed by the Catch.
            where_column_value = where_column_value.ToString
            If where_column2 <> "" Then
                where_column2_value = where_column2_value.ToString
            End If
            update_column_value = update_column_value.ToString
            If where_column2 = "" Then

                ' The assignment happens inside Select, which LINQ runs lazily; ToList forces it
                ' to run over every match, and without ToList no row would change.
                source_dt.AsEnumerable.Where(Function(row) row.Field(Of String)(where_column).ToLower = where_column_value.ToString.ToLower).Select(Function(b) _
                                            InlineAssignHelper(b(update_column), update_column_value)).ToList()
            Else
                ' If a second column is named but its value is Nothing, no row is updated.
                If Not where_column2_value Is Nothing Then
                    source_dt.AsEnumerable.Where(Function(row) row.Field(Of String)(where_column).ToLower = where_column_value.ToString.ToLower And _
                                                                row.Field(Of String)(where_column2).ToLower = where_column2_value.ToString.ToLower).Select(Function(b) _
                                                        InlineAssignHelper(b(update_column), update_column_value)).ToList()
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Because the row indexer b(update_column) is passed ByRef, VB copies the assigned value back
    ''' into the row after the call; that is how the Select in update_datatable writes to the table.
    ''' </summary>
    Private Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Reads flags from the command line and validates the combinations each mode requires, then
    ''' loads the AWS keys and checks the app settings. On the first problem it logs, resets the
    ''' parsed fields and returns False.
    ''' </summary>
    Private Function parse_args() As Boolean
        On Error GoTo errHandler

        Dim ctr As Integer
        Dim mycommands() As String = System.Environment.GetCommandLineArgs()
        Dim upperbound As Integer = mycommands.GetUpperBound(0)
        ' Index 0 is the program path, so scanning starts at 1; each flag takes the next argument
        ' as its value, and value positions are also matched against the flag names as the loop
        ' passes them.
        For ctr = 1 To upperbound
            ' Flags are case-insensitive because each argument is lowered and trimmed before
            ' matching; unknown arguments are ignored.
            Select Case mycommands(ctr).ToLower.Trim
                Case "-ji"              'JSON PAYLOAD INPUT FILE 
                    m_jsoninput = mycommands(ctr + 1).Trim
                    ' The file must exist and have a .json extension in any case: payload.JSON
                    ' passes, payload.txt fails.
                    If Not File.Exists(m_jsoninput) Or Not Path.GetExtension(m_jsoninput).ToLower = ".json" Then
                        Err().Description = "Invalid json input file. The file either does'nt exist or the extension of the file is not json."
                        GoTo errHandler
                    End If
                Case "-fi"              'FILE INPUT
                    m_fileinput = mycommands(ctr + 1).Trim
                    If Not File.Exists(m_fileinput) Then
                        Err().Description = "Invalid input file for upload to Amazon S3. The file either corrupted or does'nt exist."
                        GoTo errHandler
                    End If
                Case "-mode"            'FILE UPLOAD MODE FTP || ENTIRE WHATSAPP PROCESS
                    ' Only the value FTP, in any case, selects upload-only; any other value, even
                    ' a typo, selects the full WHATSAPP flow.
                    m_upload_mode = IIf(mycommands(ctr + 1).Trim.ToUpper = "FTP", MODE.FTP, MODE.WHATSAPP)
                Case "-optin"           'EXECUTE OPTIN BEFORE MESSAGE
                    ' Only Y, in any case, turns on opt-in; any other value turns it off.
                    m_exec_optin = mycommands(ctr + 1).Trim.ToUpper = "Y"
                Case "-entid"           'enterpriste id
                    m_enterprise_id = mycommands(ctr + 1)
                Case "-ent_token"       'enterprise token
                    m_enterprise_token = mycommands(ctr + 1)
                Case "-ent_username"    'enterpriste username
                    m_enterprise_username = mycommands(ctr + 1)
                Case "-ent_pwd"         'enterpriste pwd
                    m_enterprise_password = mycommands(ctr + 1)
                    ' The password may be given encrypted or plain: if AES decryption yields text,
                    ' that text replaces the value; otherwise the argument is kept as typed.
                    If Crypto.DecryptStringAES(m_enterprise_password, "<aes-passphrase>") <> "" Then
                        m_enterprise_password = Crypto.DecryptStringAES(m_enterprise_password, "<aes-passphrase>")
                    End If
                Case "-caller_module"          'CALLER MODULE WHICH REQUESTED THIS PROGRAM
                    ' The caller counts as ACEERP only on an exact, case-insensitive name match;
                    ' any other value is kept as the caller's display name.
                    m_caller_module = IIf(mycommands(ctr + 1).Trim.ToUpper = "ACENET10.EXE", CALLER_MODULE.ACEERP, CALLER_MODULE.OTHERS)
                    If m_caller_module = CALLER_MODULE.OTHERS Then
                        m_caller_module_name = mycommands(ctr + 1).Trim
                    End If
                Case "-response_file"          'RESPONSE FILE WHERE DATA PACKAGE MUST EXISTS
                    m_responsefile = mycommands(ctr + 1).Trim
                    ' A non-.xml extension is rejected, and an existing file at that path is
                    ' deleted at once, so a stale file from an earlier run can't be taken for this
                    ' run's result.
                    If m_responsefile <> "" Then
                        If Path.GetExtension(m_responsefile).ToLower = ".xml" Then
                            If File.Exists(m_responsefile) Then
                                File.Delete(m_responsefile)
                            End If
                        Else
                            Err().Description = "Invalid response filetype. The extension of the file must be xml."
                            GoTo errHandler
                        End If
                    End If
            End Select
        Next

        ' The required-argument checks run after the whole loop, so the order of flags on the
        ' command line doesn't matter.
        If m_fileinput = "" Then
            Err().Description = "Insufficient commandline parameters. Source filename with path must be provided (-fi)."
            GoTo errHandler
        End If

        ' WHATSAPP mode needs the JSON payload and the push credentials; entid and ent_token are
        ' needed only when opt-in is on.
        If m_upload_mode = MODE.WHATSAPP Then
            If m_jsoninput = "" Then
                Err().Description = "Insufficient commandline parameters. JSON payload with path must be provided (-ji)."
                GoTo errHandler
            End If
            If m_exec_optin = True Then
                If m_enterprise_id = "" Or m_enterprise_token = "" Then
                    Err().Description = "Insufficient commandline parameters. Enterprise Id (-entid) and Enterprise Token (-ent_token) must be provided as OPTIN is requested by client application."
                    GoTo errHandler
                End If
            End If

            If m_enterprise_username = "" Or m_enterprise_password = "" Then
                Err().Description = "Insufficient commandline parameters. Enterprise Username (-ent_username) and Enterprise Password (-ent_pwd) must be provided."
                GoTo errHandler
            End If
        End If

        If m_caller_module = CALLER_MODULE.ACEERP And m_responsefile = "" Then
            Err().Description = "Insufficient commandline parameters. Response output file with path must be provided (-response_file)."
            GoTo errHandler
        End If

        ' The AWS keys come from an encrypted resource, not the command line; decode_aws_access
        ' clears both keys on any error, and this blank check catches that.
        decode_aws_access()
        If aws_access_key = "" Or aws_secret_key = "" Then
            Err().Description = "AWS S3 server credentials undefined. Unable to proceed."
            GoTo errHandler
        End If

        ' check_config_data leaves its reason in m_errvar, which is copied here so the handler
        ' logs it.
        If check_config_data() = False Then
            Err().Description = m_errvar
            GoTo errHandler
        End If

        Return True

' The file, mode, opt-in, caller and response-file fields are reset, so a failed parse leaves FTP
' mode, no opt-in and no response file.
errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        If m_errvar = "" Then
            m_errvar = "Insufficient commandline parameters."
        End If
        writeLogEntry(m_errvar, True, "parge_args")
        m_fileinput = ""
        m_upload_mode = MODE.FTP
        m_jsoninput = ""
        m_exec_optin = False
        m_caller_module = CALLER_MODULE.OTHERS
        m_responsefile = ""
        Return False
    End Function

    ''' <summary>
    ''' Reads one INI value. The 1024-character buffer caps the value length, and the returned count
    ''' trims off the space padding. A blank or missing value yields DefaultValue: for example, a
    ''' missing AWSAccessKey read with default unknown returns unknown.
    ''' </summary>
    Private Function readHeaderData(ByVal SectionName As String, _
                                    ByVal KeyName As String, _
                                    ByVal DefaultValue As String, _
                                    ByVal read_from_file As String) As String

        ' Errors are ignored here: if the call fails, Length stays 0 and the default is returned.
        On Error Resume Next
        Dim Length As Integer

        Dim Temp As String = Space(1024)
        Length = GetPrivateProfileString(SectionName, KeyName, DefaultValue, Temp, Temp.Length, read_from_file)

        readHeaderData = ""

        If Length > 0 Then
            readHeaderData = Temp.Substring(0, Length)
        End If

        If readHeaderData.Trim = "" Then readHeaderData = DefaultValue
    End Function

    ''' <summary>
    ''' Decrypts the aws_config resource into an INI file in the install folder, reads the access
    ''' and secret keys from its AWS S3 ACCESS section, then deletes the file again. The file exists
    ''' only between these steps; on any error both keys are cleared and the file is deleted as
    ''' well.
    ''' </summary>
    Private Sub decode_aws_access()
        On Error GoTo errHandler

        Dim cfg_filepath As String = Path.Combine(install_location, "aws_config.ace")
        File.Delete(cfg_filepath)
        File.WriteAllText(cfg_filepath, Crypto.DecryptStringAES(My.Resources.aws_config, "<aes-passphrase>"))

        aws_access_key = readHeaderData("AWS S3 ACCESS", "AWSAccessKey", "unknown", cfg_filepath)
        aws_secret_key = readHeaderData("AWS S3 ACCESS", "AWSSecretKey", "unknown", cfg_filepath)
        File.Delete(cfg_filepath)
        m_errvar = ""
        Exit Sub

errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        writeLogEntry(m_errvar, True, "decode_aws_access")
        aws_access_key = ""
        aws_secret_key = ""
        If cfg_filepath <> "" Then
            File.Delete(cfg_filepath)
        End If
    End Sub

    ''' <summary>
    ''' Validates the AWS app settings: the profile must be profile1 in any case, and the bucket and
    ''' web URL endpoint must not be blank, while the sub-bucket value may be empty. A failed check
    ''' returns False with the reason in m_errvar.
    ''' </summary>
    Private Function check_config_data() As Boolean
        On Error GoTo errHandler
        ' A missing appSettings key gives Nothing, and Trim then throws; that lands in errHandler
        ' and is logged here. Plain validation failures skip this log, and parse_args logs
        ' m_errvar instead.
        Dim awsprofilename As String = ConfigurationManager.AppSettings("AWSProfileName").Trim
        Dim awsbucketname As String = ConfigurationManager.AppSettings("AWSBucketName").Trim
        Dim awssubbucketname As String = ConfigurationManager.AppSettings("AWSSubBucketName").Trim
        Dim awswebconnurl As String = ConfigurationManager.AppSettings("AWSWebUrlEndpoint").Trim

        ' For example, Profile1 passes, while a blank profile or profile2 fails.
        If awsprofilename = "" Or (awsprofilename <> "" And awsprofilename.ToLower <> "profile1") Then
            m_errvar = "Invalid config data. AWS Profile cannot be blank or invalid profile name specified."
            GoTo exitFunction
        End If

        If awsbucketname = "" Then
            m_errvar = "Invalid config data. AWS bucket (destination upload directory) name cannot be blank."
            GoTo exitFunction
        End If

        If awswebconnurl = "" Then
            m_errvar = "Invalid config data. Web Url (Amazon S3 server) endpoint cannot be blank."
            GoTo exitFunction
        End If

        m_errvar = ""
        Return True

errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        writeLogEntry(m_errvar, True, "check_config_data")

exitFunction:
        Return False
    End Function

    ''' <summary>
    ''' Appends one timestamped line to the log in the install folder, opening and closing the file
    ''' on each call so every entry reaches the disk at once. Any I/O error is swallowed, so logging
    ''' never interrupts the caller.
    ''' </summary>
    Private Sub writeLogEntry(ByVal entryToWrite As String, Optional ByVal isError As Boolean = False, Optional ByVal sMethodname As String = "", Optional ByVal stackTrace As String = "")
        On Error GoTo errHandler

        Dim action_log_pathfile As String = Path.Combine(install_location, LOGFILE_NAME)

        ' FileShare.None locks the file during the write; a concurrent writer would fall into the
        ' silent handler and lose its entry.
        Dim logFileStream As FileStream = New FileStream(action_log_pathfile, FileMode.Append, FileAccess.Write, FileShare.None)
        Dim logStreamWriter As StreamWriter = New StreamWriter(logFileStream)
        If isError = True Then
            Dim methodName As String = StrConv(Mid(stackTrace, InStrRev(stackTrace, ":") + 1), vbProperCase)

            ' Error lines add the method label passed by the caller; the timestamp uses a 12-hour
            ' clock with AM/PM.
            logStreamWriter.WriteLine(Format(Date.Now, "dd/MM/yyyy hh:mm:ss tt") & " :: Method = " & sMethodname & ", " & methodName.Replace("Line ", "Line #") & ", ErrorDescription = " & entryToWrite)
        Else
            logStreamWriter.WriteLine(Format(Date.Now, "dd/MM/yyyy hh:mm:ss tt") & " :: " & entryToWrite)
        End If
        logStreamWriter.Flush()
        logStreamWriter.Close()
        logFileStream.Close()
        Exit Sub

errHandler:

    End Sub

    ''' <summary>
    ''' Looks up a value in a JSON object and returns a two-element array: element 0 is a success
    ''' flag, and element 1 is usually a one-element string array that callers read as (1)(0). When
    ''' anyItemName is empty, it returns the JArray itself or four fixed order fields; otherwise
    ''' anyItemName names one field, or a two-level path joined by a dot.
    ''' </summary>
    Private Function parse_json(ByVal jdata As String, _
                                ByVal key As String, _
                                Optional ByVal subkey As String = "", _
                                Optional ByVal anyItemName As String = "") As Object()

        Dim result(1) As Object
        result(0) = True
        result(1) = Nothing

        Try
            jdata = jdata.Trim
            If (jdata.StartsWith("{") AndAlso jdata.EndsWith("}")) Or
                (jdata.StartsWith("[") AndAlso jdata.EndsWith("]")) Then
                Dim dsj As Newtonsoft.Json.Linq.JObject
                dsj = JObject.Parse(jdata)
                ' If key is absent, SelectToken gives Nothing and GetType throws; the Catch turns
                ' that into an empty-string result, so a missing field reads as an empty string
                ' rather than aborting the caller.
                Dim token_type As String = dsj.SelectToken(key).GetType.FullName
                ' For an array, the named item is read from its first element only: for
                ' {"messages":[{"to":"X"}]}, key messages with anyItemName to gives {"X"}.
                If token_type = "Newtonsoft.Json.Linq.JArray" Then
                    Dim dsj_array As Newtonsoft.Json.Linq.JArray = Nothing
                    If subkey = "" Then
                        dsj_array = DirectCast(dsj(key), Newtonsoft.Json.Linq.JArray)
                    Else
                        dsj_array = DirectCast(dsj(key)(subkey), Newtonsoft.Json.Linq.JArray)
                    End If
                    If anyItemName = "" Then
                        result(1) = dsj_array
                    Else
                        result(1) = {dsj_array(0)(anyItemName).ToString}
                    End If
                ElseIf token_type = "Newtonsoft.Json.Linq.JObject" Then
                    If anyItemName = "" Then
                        ' With no item name, an object yields these four fields in this order.
                        result(1) = {dsj(key)("guid_DocNo").ToString,
                                     dsj(key)("docNo").ToString,
                                     dsj(key)("orderId").ToString,
                                     dsj(key)("message").ToString}
                    Else
                        ' A dotted name walks two levels, so a.b reads key.a.b. With a subkey, the
                        ' first element of the key.subkey array is used, so WhatsAppERP,
                        ' description, errorCode reads WhatsAppERP.description[0].errorCode. Three
                        ' or more segments leave result(1) as Nothing.
                        Dim arr As String() = anyItemName.Split(".")

                        Select Case arr.GetUpperBound(0) + 1
                            Case 1
                                If subkey = "" Then
                                    result(1) = {dsj(key)(arr(0)).ToString}
                                Else
                                    result(1) = {dsj(key)(subkey)(0)(arr(0)).ToString}
                                End If
                            Case 2
                                If subkey = "" Then
                                    result(1) = {dsj(key)(arr(0))(arr(1)).ToString}
                                Else
                                    result(1) = {dsj(key)(subkey)(0)(arr(0))(arr(1)).ToString}
                                End If
                            Case Else
                        End Select

                    End If
                End If
            Else
                result(0) = False
                result(1) = {"Invalid json string"}
            End If
        Catch ex As Exception
            result(0) = False
            Dim errString As String = ex.Message.Trim.ToLower
            ' This match depends on the exact English text of the null-reference message; it maps
            ' missing keys to an empty string, while other errors keep their message.
            If errString = "object reference not set to an instance of an object." Then
                result(1) = {""}
            Else
                result(1) = {"Json data parsing error. " & ex.Message}
            End If

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds a nullable column whose type is resolved from a type name such as System.String; ByRef
    ''' lets it create the table when dt is Nothing and hand it back to the caller. Errors are
    ''' swallowed, so a failed add is silent.
    ''' </summary>
    Protected Sub addDataColumn(ByRef dt As DataTable, _
                                ByVal colname As String, _
                                ByVal coltype As String)

        On Error GoTo errHandler
        Dim dc As New DataColumn
        With dc
            .ColumnName = colname
            .DataType = Type.GetType(coltype)
            .AllowDBNull = True
        End With

        If dt Is Nothing Then
            dt = New DataTable
        End If

        dt.Columns.Add(dc)
errHandler:
    End Sub

    ''' <summary>
    ''' Fills a new row by pairing columns(i) with values(i), then adds it; if any assignment or the
    ''' add fails, for example on a duplicate primary key, the error is swallowed and no row is
    ''' added.
    ''' </summary>
    Protected Sub addDataRow(ByRef dt As DataTable, _
                             ByVal columns As String(), _
                             ByVal values As Object())

        On Error GoTo errHandler
        Dim dr As DataRow = dt.NewRow

        For ctr As Integer = columns.GetLowerBound(0) To columns.GetUpperBound(0)
            dr(columns(ctr)) = values(ctr)
        Next

        dt.Rows.Add(dr)
errHandler:
    End Sub

    ''' <summary>
    ''' Maps a header kind to the HTTP header name sent with push requests; any other value falls
    ''' through to the handler and returns an empty string.
    ''' </summary>
    Private Function return_header_name(ByVal htype As API_HEADERS) As String
        On Error GoTo errHandler

        Select Case htype
            Case API_HEADERS.HEADER_USER
                Return "user"

            Case API_HEADERS.HEADER_PWD
                Return "pass"
        End Select

errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        If m_errvar <> "" Then
            writeLogEntry(m_errvar, True, "return_header_name")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Gives the header_col text stored in the response table for each response field; an unlisted
    ''' value falls through to the handler and returns an empty string.
    ''' </summary>
    Private Function return_response_column_name(ByVal col_type As API_RESPONSE_COLUMNS) As String
        On Error GoTo errHandler

        Select Case col_type
            Case API_RESPONSE_COLUMNS.RP_To_Number
                Return "To_Number"

            Case API_RESPONSE_COLUMNS.RP_Account_Used
                Return "Account_Used"

            Case API_RESPONSE_COLUMNS.RP_Token_Used
                Return "Token_Used"

            Case API_RESPONSE_COLUMNS.RP_WABA_Number_Used
                Return "WABA_Number_Used"

            Case API_RESPONSE_COLUMNS.RP_Sent_Failed
                Return "Sent_Failed"

            Case API_RESPONSE_COLUMNS.RP_ResponseId
                Return "ResponseId"

            Case API_RESPONSE_COLUMNS.RP_MediaUrl
                Return "MediaUrl"

            Case API_RESPONSE_COLUMNS.RP_ErrorCode
                Return "ErrorCode"

            Case API_RESPONSE_COLUMNS.RP_ErrorDescription
                Return "ErrorDescription"

            Case API_RESPONSE_COLUMNS.RP_Called_Api
                Return "Called_Api"

            Case API_RESPONSE_COLUMNS.RP_Called_From
                Return "Called_From"
        End Select

errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        If m_errvar <> "" Then
            writeLogEntry(m_errvar, True, "return_response_column_name")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Records one result value under the pair of API type text and field name, adding a row the
    ''' first time and overwriting its value after that. Nothing is recorded unless a response file
    ''' was requested.
    ''' </summary>
    Private Sub update_response_data(ByVal api_type As API_TYPE, _
                             ByVal rp_colname As API_RESPONSE_COLUMNS, _
                             ByVal rp_value As String)

        On Error GoTo errHandler
        If m_responsefile = "" Then Exit Sub

        If data_response Is Nothing Then
            data_response = New System.Data.DataTable("Api_Response")
            addDataColumn(data_response, HEADER_CONTAINER_COL0, "System.String")
            addDataColumn(data_response, HEADER_CONTAINER_COL1, "System.String")
            addDataColumn(data_response, HEADER_CONTAINER_COL2, "System.String")

            ' The composite key lets Rows.Find locate an existing entry and keeps each API type to
            ' one value per field.
            data_response.PrimaryKey = New DataColumn() {data_response.Columns(HEADER_CONTAINER_COL0), _
                                                         data_response.Columns(HEADER_CONTAINER_COL1)}
        End If

        ' For example, compose_json_payload(OPTIN) first builds the push payload, which adds
        ' PUSH_MESSAGE/To_Number. When the push call later records To_Number again, Find hits that
        ' row and update_datatable overwrites header_value instead of adding a duplicate.
        If data_response.Rows.Count = 0 Then
GoSWAddData:
            addDataRow(data_response, {HEADER_CONTAINER_COL0, _
                                       HEADER_CONTAINER_COL1, _
                                       HEADER_CONTAINER_COL2}, {api_type.ToString, _
                                                                return_response_column_name(rp_colname), _
                                                                rp_value})
        Else
            Dim existing_row As DataRow = data_response.Rows.Find({api_type.ToString, _
                                                                 return_response_column_name(rp_colname)})
            If Not existing_row Is Nothing Then
                update_datatable(data_response, HEADER_CONTAINER_COL1, return_response_column_name(rp_colname), HEADER_CONTAINER_COL2, rp_value, HEADER_CONTAINER_COL0, api_type.ToString)
            Else
                ' A key not yet present jumps back into the add branch above.
                GoTo GoSWAddData
            End If
        End If
        Exit Sub

errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        If m_errvar <> "" Then
            writeLogEntry(m_errvar, True, "update_response_data")
        End If
    End Sub

    ''' <summary>
    ''' Writes data_response as XML to m_responsefile, sorted by identifier and then by field name,
    ''' so NONE rows come before OPTIN and PUSH_MESSAGE rows. The DataSet named WHATSAPP_LOG
    ''' supplies the root element, and the table name Api_Response names each row element.
    ''' </summary>
    Private Sub write_responsedata_to_xmlfile()
        On Error GoTo errHandler

        ' An empty or missing table means nothing was recorded, and no file is written.
        If data_response Is Nothing Or (Not data_response Is Nothing AndAlso data_response.Rows.Count = 0) Then
            Exit Sub
        End If

        Dim tmp_view As DataView = data_response.DefaultView
        tmp_view.Sort = "[" & HEADER_CONTAINER_COL0 & "],[" & HEADER_CONTAINER_COL1 & "]"
        ' ToTable copies the rows in view order into a new table with the same name, which
        ' replaces the unsorted one.
        data_response = tmp_view.ToTable(data_response.TableName)
        tmp_view.Dispose()

        If m_responsefile <> "" Then
            File.Delete(m_responsefile)
        End If
        Dim ds As New DataSet("WHATSAPP_LOG")
        ' A table can belong to only one DataSet; the sorted copy is not in one yet, so it can be
        ' added here.
        ds.Tables.Add(data_response)
        ds.WriteXml(m_responsefile)
        ds.Dispose()
        ' data_response is disposed after writing, so this method suits only the very end of a
        ' run.
        data_response.Dispose()
        Exit Sub

errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
            If m_errvar <> "" Then
                writeLogEntry(m_errvar, True, "write_responsedata_to_xmlfile")
            End If
        End If
        ' On failure the response file is deleted, so the caller finds either a complete file or
        ' none.
        If m_responsefile <> "" Then
            File.Delete(m_responsefile)
        End If
    End Sub
    ''' <summary>
    ''' Uploads m_fileinput to the configured bucket and sub-folder with the decoded AWS keys, logs
    ''' the outcome, and copies the uploader's WebUrl into aws_web_url whatever the result. An
    ''' exception clears aws_web_url, which Load reads as a failed upload.
    ''' </summary>
    Private Sub execute_ftp_only()
        On Error GoTo errHandler


        Dim uploader As New ErpFileUploader.AmazonS3Demo.AmazonUploader
        With uploader
            .File_to_upload = m_fileinput
            .BucketName = ConfigurationManager.AppSettings("AWSBucketName").Trim
            .SubDirectoryInBucket = ConfigurationManager.AppSettings("AWSSubBucketName").Trim
            .AccessKey = aws_access_key
            .SecretKey = aws_secret_key
            ' The upload result only decides what is logged; Load judges success by whether
            ' aws_web_url is empty.
            Select Case .sendFileToS3
                Case False
                    writeLogEntry("File upload failed. Details = " & .ErrorDesc & ".")
                Case True
                    writeLogEntry("File upload successfull...")
                    writeLogEntry("Web Url ->" & .WebUrl)
            End Select
            aws_web_url = .WebUrl
        End With
        writeLogEntry("Response written in the disk...")
        Exit Sub
errHandler:
        writeLogEntry(Err().Description, True, "execute_ftp_only")
        aws_web_url = ""
    End Sub

    ''' <summary>
    ''' Builds the request settings for an API type, always a POST with a JSON body. The opt-in
    ''' endpoint gets no extra headers, while the push endpoint gets user and pass headers carrying
    ''' the enterprise credentials. For NONE the URI stays empty, which process_api rejects.
    ''' </summary>
    Private Function return_source_api(ByVal api_type As API_TYPE) As API_INFO
        On Error GoTo errHandler

        ' With on the function's own return variable fills in the structure that is returned.
        With return_source_api

            .api_uri = ""
            .api_method = "POST"
            .api_content_type = "application/json"
            .api_header_data = Nothing

            Select Case api_type
                Case API_TYPE.OPTIN
                    .api_uri = "https://waoptin.aclwhatsapp.com/api/v1/addoptinpost"      'API ACL WHATSAPP OPTIN

                Case API_TYPE.PUSH_MESSAGE
                    ' The header table reuses the header_col and header_value columns; process_api
                    ' adds each row as one HTTP header.
                    Dim userheader As New DataTable("headers")
                    addDataColumn(userheader, HEADER_CONTAINER_COL1, "System.String")
                    addDataColumn(userheader, HEADER_CONTAINER_COL2, "System.String")
                    addDataRow(userheader, {HEADER_CONTAINER_COL1, _
                                            HEADER_CONTAINER_COL2}, {return_header_name(API_HEADERS.HEADER_USER), _
                                                                     m_enterprise_username})
                    addDataRow(userheader, {HEADER_CONTAINER_COL1, _
                                            HEADER_CONTAINER_COL2}, {return_header_name(API_HEADERS.HEADER_PWD), _
                                                                     m_enterprise_password})
                    .api_header_data = userheader

                    .api_uri = "https://push.aclwhatsapp.com/pull-platform-receiver/wa/messages"        'API ACL PUSH MESSAGE

            End Select
            m_errvar = ""
        End With
        Exit Function

errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        If m_errvar <> "" Then
            writeLogEntry(m_errvar, True, "return_source_api")
        End If
    End Function

    ''' <summary>
    ''' Builds the request body for an API type and records the values it used in the response
    ''' table. The opt-in body is a template filled with the enterprise id, the token and the
    ''' recipient taken from the push payload. The push body is the JSON input file with
    ''' MEDIA_URL_TAG replaced by the uploaded URL. Returns an empty string on error.
    ''' </summary>
    Private Function compose_json_payload(ByVal api_type As API_TYPE) As String
        On Error GoTo errHandler
        Dim payload As String = ""
        Select Case api_type
            Case API_TYPE.OPTIN
                payload =
                    "{
    ""enterpriseId"": ""<enterpriseId here>"",
    ""msisdn"": ""<msisdn here>"",
    ""token"": ""<token here>""
}"

                payload = payload.Replace("<enterpriseId here>", m_enterprise_id)
                ' The recipient comes from a nested build of the push payload, reading the first
                ' message's to field; that nested call also reads the input file and records the
                ' PUSH_MESSAGE rows early.
                payload = payload.Replace("<msisdn here>", parse_json(compose_json_payload(API_TYPE.PUSH_MESSAGE), "messages", , "to")(1)(0))
                payload = payload.Replace("<token here>", m_enterprise_token)

                update_response_data(api_type, API_RESPONSE_COLUMNS.RP_Token_Used, m_enterprise_token)
            Case API_TYPE.PUSH_MESSAGE
                payload = File.ReadAllText(m_jsoninput)

                ' aws_web_url must already be set, or the placeholder is replaced with an empty
                ' string.
                payload = payload.Replace(MEDIA_URL_TAG, aws_web_url)

                update_response_data(api_type, API_RESPONSE_COLUMNS.RP_To_Number, parse_json(payload, "messages", , "to")(1)(0))
                update_response_data(api_type, API_RESPONSE_COLUMNS.RP_WABA_Number_Used, parse_json(payload, "messages", , "sender")(1)(0))
                update_response_data(api_type, API_RESPONSE_COLUMNS.RP_MediaUrl, aws_web_url)

                ' Account_Used stores the username and the re-encrypted password as
                ' [user]@[cipher], so this row never holds the plain password.
                update_response_data(api_type, API_RESPONSE_COLUMNS.RP_Account_Used, "[" & m_enterprise_username & "]" & "@" & "[" & Crypto.EncryptStringAES(m_enterprise_password, "<aes-passphrase>") & "]")

        End Select

        Return payload

errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        If m_errvar <> "" Then
            writeLogEntry(m_errvar, True, "compose_json_payload")
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Sends one POST for api_type and returns the reply wrapped as {"WhatsAppERP": reply}; on
    ''' failure it records ErrorCode and ErrorDescription for that type and returns ERROR_CODE. The
    ''' payload is composed inside this call, so its rows are recorded during it.
    ''' </summary>
    Private Function process_api(ByVal api_type As API_TYPE) As String
        On Error GoTo errHandler

        Dim src As API_INFO = return_source_api(api_type)

        ' Only NONE leaves the URI empty, so a call with NONE aborts here.
        If src.api_uri = "" Then
            Err().Description = "Invalid request as no url is detected. " & api_type.ToString & " aborted."
            GoTo errHandler
        End If

        ' These ServicePointManager settings are process-wide and are set before the request is
        ' created so they apply to it; TLS 1.2 is forced.
        ServicePointManager.Expect100Continue = True
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim wc As Net.WebRequest = Net.WebRequest.Create(src.api_uri)
        update_response_data(api_type, API_RESPONSE_COLUMNS.RP_Called_Api, src.api_uri)
        'ADDING HEADER DATA
        If Not src.api_header_data Is Nothing AndAlso src.api_header_data.Rows.Count > 0 Then
            With src.api_header_data
                For ctr As Integer = 0 To .Rows.Count - 1
                    wc.Headers.Add(.Rows(ctr)(HEADER_CONTAINER_COL1).ToString, .Rows(ctr)(HEADER_CONTAINER_COL2).ToString)
                Next
            End With
        End If

        'DETERMINING THE FORM OF DATA TO JSON OBJECT 
        Dim cbytes As Byte() = System.Text.Encoding.UTF8.GetBytes(compose_json_payload(api_type))

        With wc
            .Method = src.api_method
            .ContentType = src.api_content_type
            .ContentLength = cbytes.Length
        End With

        Dim requestStream As Stream = wc.GetRequestStream()
        requestStream.Write(cbytes, 0, cbytes.Length)
        requestStream.Close()

        ' GetResponse throws on a non-success HTTP status; that lands in the handler and yields
        ' ERROR_CODE.
        Dim WebResp As WebResponse = wc.GetResponse()


        Dim wr_descript As String = CType(WebResp, HttpWebResponse).StatusDescription
        Dim responsestream As Stream = WebResp.GetResponseStream
        Dim response_to_receive As StreamReader = New StreamReader(responsestream)
        Dim sAPIresponse As String = response_to_receive.ReadToEnd()
        response_to_receive.Close()
        responsestream.Close()
        WebResp.Close()

        ' Wrapping puts the reply under one known key, so parse_json always starts from an object,
        ' whether the reply is an object or an array.
        sAPIresponse = "{""WhatsAppERP"": " & sAPIresponse.Trim & "}"

        m_errvar = ""
        Return sAPIresponse

errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        If m_errvar <> "" Then
            writeLogEntry(m_errvar, True, "process_api")
        End If
        update_response_data(api_type, API_RESPONSE_COLUMNS.RP_ErrorCode, ERROR_CODE)
        update_response_data(api_type, API_RESPONSE_COLUMNS.RP_ErrorDescription, m_errvar)
        Return ERROR_CODE
    End Function

    ''' <summary>
    ''' Calls the opt-in API and records, under OPTIN, the reply's timeStamp as ResponseId, success
    ''' as S or F, status as ErrorCode and message as ErrorDescription. Returns True only when
    ''' success reads true.
    ''' </summary>
    Private Function execute_optin() As Boolean
        On Error GoTo errHandler
        Dim optin_result As String = process_api(API_TYPE.OPTIN)
        If optin_result = ERROR_CODE Then
            GoTo errHandler
        End If

        update_response_data(API_TYPE.OPTIN, API_RESPONSE_COLUMNS.RP_ResponseId, parse_json(optin_result, WHATSAPP_JSON_RESPONSEKEY, , "timeStamp")(1)(0).ToString)
        ' A JSON true prints as True and is lowered to true, giving S; a missing field reads as an
        ' empty string and gives F.
        update_response_data(API_TYPE.OPTIN, API_RESPONSE_COLUMNS.RP_Sent_Failed, IIf(parse_json(optin_result, WHATSAPP_JSON_RESPONSEKEY, , "success")(1)(0).ToString.ToLower = "true", "S", "F"))
        update_response_data(API_TYPE.OPTIN, API_RESPONSE_COLUMNS.RP_ErrorCode, parse_json(optin_result, WHATSAPP_JSON_RESPONSEKEY, , "status")(1)(0).ToString)
        update_response_data(API_TYPE.OPTIN, API_RESPONSE_COLUMNS.RP_ErrorDescription, parse_json(optin_result, WHATSAPP_JSON_RESPONSEKEY, , "message")(1)(0).ToString)

        m_errvar = ""
        Return parse_json(optin_result, WHATSAPP_JSON_RESPONSEKEY, , "success")(1)(0).ToString.ToLower = "true"

errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        If m_errvar <> "" Then
            writeLogEntry(m_errvar, True, "execute_optin")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Follows the opt-in pattern for the push call, recording responseId, success, and errorCode
    ''' and errorDescription from the first entry of the reply's description array.
    ''' </summary>
    Private Function execute_push_message() As Boolean
        On Error GoTo errHandler
        Dim push_message_result As String = process_api(API_TYPE.PUSH_MESSAGE)
        If push_message_result = ERROR_CODE Then
            GoTo errHandler
        End If

        update_response_data(API_TYPE.PUSH_MESSAGE, API_RESPONSE_COLUMNS.RP_ResponseId, parse_json(push_message_result, WHATSAPP_JSON_RESPONSEKEY, , "responseId")(1)(0).ToString)
        update_response_data(API_TYPE.PUSH_MESSAGE, API_RESPONSE_COLUMNS.RP_Sent_Failed, IIf(parse_json(push_message_result, WHATSAPP_JSON_RESPONSEKEY, , "success")(1)(0).ToString.ToLower = "true", "S", "F"))
        update_response_data(API_TYPE.PUSH_MESSAGE, API_RESPONSE_COLUMNS.RP_ErrorCode, parse_json(push_message_result, WHATSAPP_JSON_RESPONSEKEY, "description", "errorCode")(1)(0).ToString)
        update_response_data(API_TYPE.PUSH_MESSAGE, API_RESPONSE_COLUMNS.RP_ErrorDescription, parse_json(push_message_result, WHATSAPP_JSON_RESPONSEKEY, "description", "errorDescription")(1)(0).ToString)

        m_errvar = ""
        Return parse_json(push_message_result, WHATSAPP_JSON_RESPONSEKEY, , "success")(1)(0).ToString.ToLower = "true"

errHandler:
        If Err().Description <> "" Then
            m_errvar = Err().Description
        End If
        If m_errvar <> "" Then
            writeLogEntry(m_errvar, True, "execute_push_message")
        End If
        Return False
    End Function
End Class
