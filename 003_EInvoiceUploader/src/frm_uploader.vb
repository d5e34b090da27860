Imports System
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Data
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging


Public Class frm_uploader
    ''' <summary>
    ''' Chooses which family of endpoints return_source_api picks and which header values
    ''' process_json sends. parse_args maps -mode EWB to eWAYBILL and REGENQR to rEGENQRCODE; any
    ''' other -mode value, or no -mode at all, leaves eINVOICE.
    ''' </summary>
    Private Enum MODE
        eINVOICE = 1
        eWAYBILL = 2
        rEGENQRCODE = 3
    End Enum

    ''' <summary>
    ''' The numeric values match the -downpdf argument. In eway bill mode they choose the print
    ''' endpoint. They also decide how execute saves the PDF: options one and two fetch a file by
    ''' URL, and three and four decode a base64 string from the response.
    ''' </summary>
    Private Enum DOWN_PDF
        PDF_OPTION_NONE = 0
        PDF_OPTION_ONE = 1
        PDF_OPTION_TWO = 2
        PDF_OPTION_THREE = 3
        PDF_OPTION_FOUR = 4
    End Enum

    ''' <summary>
    ''' Filled by parse_args from the -h INI file. For provider "WEP" the first seven members become
    ''' quoted request headers. For "WEBTE" only oauth_token is used, as the Authorization header in
    ''' eway bill and QR regeneration modes.
    ''' </summary>
    Private Structure HEADER
        Dim cdkey As String
        Dim gstin As String
        Dim source_type As String
        Dim ref_no As String
        Dim output_type As String
        Dim location As String
        Dim signed_value As String
        Dim oauth_token As String
    End Structure

    ''' <summary>
    ''' Binds the Unicode (W) form of the Win32 INI reader. It copies the value into the caller's
    ''' preallocated string buffer and returns the number of characters copied, not counting the
    ''' terminator. readHeaderData is its only caller.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" _
                                 Alias "GetPrivateProfileStringW" _
                                 (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
                                  ByVal lpDefault As String, ByVal lpReturnedString As String, _
                                  ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Holds at most the first five upper-case characters of the -p value. A six-letter name
    ''' therefore only has to start with "WEBTE" to be accepted. parse_args lets through only
    ''' "WEBTE" and "WEP".
    ''' </summary>
    Private m_provider As String = ""
    Private m_sourcefile As String = ""
    Private m_headerfile As String = ""
    ''' <summary>
    ''' Path of the text file that execute writes the response to. -img, -cancel and -ji (when
    ''' cancelling) each set it only while it is still empty, so the first of them in argument order
    ''' wins. parse_args falls back to RESPONSE_FILENAME beside the source file.
    ''' </summary>
    Private m_outputfile As String = ""
    ''' <summary>
    ''' Target of save_qrimage. Stays empty unless -img is given, and it is deleted again whenever
    ''' the run or the image save fails.
    ''' </summary>
    Private m_qrimagefile As String = ""

    Private m_iscancel As Boolean = False
    ''' <summary>
    ''' Error text shared by the methods of this class. parse_args, process_json, return_source_api
    ''' and both download_pdf overloads overwrite it, and the failure path in Load logs whatever it
    ''' holds last.
    ''' </summary>
    Private m_errvar As String = ""

    Private m_is_live As Boolean = False
    Private m_upload_mode As MODE = MODE.eINVOICE
    Private m_download_pdf_option As DOWN_PDF = DOWN_PDF.PDF_OPTION_NONE

    ''' <summary>
    ''' Folder for downloaded PDFs, with a trailing backslash. Only -img sets it; otherwise it stays
    ''' empty, and Path.Combine then yields a bare file name that resolves against the working
    ''' directory.
    ''' </summary>
    Private m_download_path As String = ""

    Private header_data As HEADER
    ''' <summary>
    ''' The log file is kept in the application's base directory rather than beside the input, so
    ''' every run logs to the same place.
    ''' </summary>
    Private install_location As String = System.AppDomain.CurrentDomain.BaseDirectory
    Private Const LOGFILE_NAME As String = "einvoice_uploader.log"
    Private Const MAXCHAR_PROVIDER_NAME As Integer = 5
    ''' <summary>
    ''' Default response file name, placed in the source file's folder when neither -img nor -cancel
    ''' has named an output file.
    ''' </summary>
    Private Const RESPONSE_FILENAME As String = "eInvoice_Response.txt"


    ''' <summary>
    ''' The whole program runs from this handler, and the End statement terminates the process, so
    ''' the form is never used interactively. The order matters: the old log is removed, parse_args
    ''' fills every setting field, and only on success does execute upload and write results.
    ''' </summary>
    Private Sub frm_uploader_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Runtime errors anywhere in this handler jump to the label inside the Else branch, so a
        ' crash and a failed parse share the same logging and cleanup.
        On Error GoTo Jumpout

        'clean up log file
        System.IO.File.Delete(Path.Combine(install_location, LOGFILE_NAME))
        'initialize 
        Call writeLogEntry("Starting application...")
        ' Minimizing and hiding before any work keeps the window from showing while the upload
        ' runs.
        Me.WindowState = FormWindowState.Minimized
        Me.Hide()

        writeLogEntry("Reading and verifying commandline parameters...")
        If parse_args() = True Then
            ' Only eINVOICE is named as such; rEGENQRCODE mode is also logged with the eWayBill
            ' label.
            writeLogEntry("Application mode set to " & IIf(m_upload_mode = MODE.eINVOICE, "eInvoice", "eWayBill") & IIf(m_iscancel = True, " Cancel", "") & "...")
            writeLogEntry("Uploading json file and writing response...")
            ' execute does the upload, response parsing, QR image, PDF download and response file,
            ' logging its own failures.
            call execute()
            writeLogEntry("Processing complete...")
        Else

' Reached both by falling into the Else when parse_args returns False and by On Error from any
' line above.
Jumpout:
            ' A runtime error's text takes priority; after a parse failure m_errvar still holds
            ' the message parse_args set.
            If Err.Description <> "" Then
                m_errvar = Err.Description
            End If

            writeLogEntry("Error encountered and ending application...")
            If m_errvar <> "" Then
                call writeLogEntry(m_errvar, True, "EInvoiceUploader_Initialize")
            End If


            'delete left over files
            If m_outputfile <> "" Then
                ' When parse_args has failed it has already blanked these paths, so in that case
                ' both deletions are skipped and only a runtime error after parsing removes files
                ' here.
                System.IO.File.Delete(m_outputfile)
            End If
            If m_qrimagefile <> "" Then
                System.IO.File.Delete(m_qrimagefile)
            End If

        End If
        writeLogEntry("Application ended...")
        End

    End Sub

    ''' <summary>
    ''' Reads switch/value pairs, where each value is the argument right after its switch, then
    ''' validates the combination per provider. On any failure it logs the reason, resets every
    ''' setting and header field to its default so nothing half-parsed survives, and returns False.
    ''' </summary>
    Private Function parse_args() As Boolean
        ' return true if args are OK else false

        ' The parameters objList can be passed in any order. Just prefix each valaue by an appropriate switch.
        ' switch -p for provider_name    (WEP or WEBTEL)
        ' switch -ji for input_filename_with_path
        ' switch -h for optional header_filename_with_path
        ' switch -live for mode (if Y the live server else sandbox)
        ' switch -mode for API to call from the set for given provider
        ' switch -downpdf for Downloading pdf with values 
        '                                               0 No PDF, 
        '                                               1 print eway bill details 1,
        '                                               2 print eway bill details 2,
        '                                               3 print eway bill details 3,
        '                                               4 print eway bill details 4 (last two only work for WEBTEL sandbox EWB)
        ' switch -img for qr image file with path...if not provided no image is genrated.

        Dim lst() As String, j As Integer, v As String
        ' Val returns a Double, so the -downpdf value is held as one and compared against the enum
        ' values in the Select below.
        Dim parg_value As Double

        On Error GoTo Jumpout
        ' Element 0 is the program path, which is why the pre-scan requires j > 0 and the main
        ' loop starts at 1.
        lst = Environment.GetCommandLineArgs()
        ' The reply and download paths below take the source file's folder, so it is read first.
        j = Array.FindIndex(lst, Function(a) a.ToLower().Trim = "-ji")
        ' The upper-bound check ensures a value follows the switch. For example, with "prog -ji
        ' a.json" the upper bound is 2, j is 1, and "a.json" is taken. The loop below reads -ji
        ' again and checks it.
        If j > 0 AndAlso j < lst.GetUpperBound(0) Then m_sourcefile = lst(j + 1).Trim

        ' Switches may come in any order. A repeated switch overwrites the earlier value, except
        ' the output file name, which keeps the first one set.
        For j = 1 To lst.GetUpperBound(0)
            v = lst(j).ToLower().Trim   ' all switches are in lowercase
            Select Case v
                Case "-p"
                    ' Strings.Left truncates to MAXCHAR_PROVIDER_NAME characters, so "WEP" is
                    ' unchanged while a longer name is cut to five letters before it is matched.
                    m_provider = Strings.Left(lst(j + 1).Trim.ToUpper(), MAXCHAR_PROVIDER_NAME)
                    Select Case m_provider
                        ' The empty case body lets the two accepted codes pass; anything else is
                        ' rejected through Jumpout.
                        Case "WEBTE", "WEP"
                        Case Else
                            Err.Description = "Invalid provider name."
                            GoTo Jumpout
                    End Select
                Case "-ji"      'input json file with path
                    m_sourcefile = lst(j + 1).Trim
                    ' getFileExtension returns the text after the last dot, so "inv.JSON" passes
                    ' after lowering, while "inv.json.bak" fails with "bak".
                    If System.IO.File.Exists(m_sourcefile) = False OrElse getFileExtension(m_sourcefile).ToLower() <> "json" Then
                        Err.Description = "Invalid input file. The file either does'nt exist or the extension of the file is not json."
                        GoTo Jumpout
                    Else
                        ' Covers -cancel appearing before -ji: the output name is derived here
                        ' once the source name is known.
                        If m_iscancel = True Then
                            If m_outputfile = "" Then
                                ' getFileAbsolutePath keeps the trailing backslash, so
                                ' "C:\in\inv.json" gives "C:\in\inv.txt".
                                m_outputfile = System.IO.Path.Combine(getFileAbsolutePath(m_sourcefile), System.IO.Path.GetFileNameWithoutExtension(m_sourcefile) & ".txt")
                            End If
                        End If
                    End If
                Case "-h"       ' header ini file with path
                    m_headerfile = lst(j + 1).Trim
                Case "-img"
                    m_qrimagefile = lst(j + 1).Trim
                    ' The pre-scan already set m_sourcefile, so this works even if -img precedes
                    ' -ji. For example, source "C:\in\a.json" with image "D:\q\qr.png" gives
                    ' "C:\in\qr.txt", using the image's base name but the source's folder.
                    If m_outputfile = "" Then
                        m_outputfile = System.IO.Path.Combine(getFileAbsolutePath(m_sourcefile), System.IO.Path.GetFileNameWithoutExtension(m_qrimagefile) & ".txt")
                    End If
                    ' PDF downloads go to the source file's folder, but only when -img is present.
                    m_download_path = getFileAbsolutePath(m_sourcefile)
                Case "-live"    'indicates live servers are called if Y; if N sandbox is called 
                    ' Only "Y" (any case) selects live endpoints; any other value selects sandbox.
                    m_is_live = (lst(j + 1).Trim.ToUpper() = "Y")
                Case "-mode"
                    Select Case lst(j + 1).Trim.ToUpper()
                        Case "EWB"
                            m_upload_mode = MODE.eWAYBILL
                        Case "REGENQR"
                            m_upload_mode = MODE.rEGENQRCODE
                        Case Else
                            m_upload_mode = MODE.eINVOICE
                    End Select
                Case "-downpdf"
                    ' Val reads a leading number and gives 0 for text, so "abc" and "7" both fall
                    ' to PDF_OPTION_NONE through Case Else.
                    parg_value = Val(lst(j + 1).Trim)
                    Select Case parg_value
                        Case DOWN_PDF.PDF_OPTION_ONE
                            m_download_pdf_option = DOWN_PDF.PDF_OPTION_ONE
                        Case DOWN_PDF.PDF_OPTION_TWO
                            m_download_pdf_option = DOWN_PDF.PDF_OPTION_TWO
                        Case DOWN_PDF.PDF_OPTION_THREE
                            m_download_pdf_option = DOWN_PDF.PDF_OPTION_THREE
                        Case DOWN_PDF.PDF_OPTION_FOUR
                            m_download_pdf_option = DOWN_PDF.PDF_OPTION_FOUR
                        Case Else
                            m_download_pdf_option = DOWN_PDF.PDF_OPTION_NONE
                    End Select
                Case "-cancel"
                    ' Only "Y" turns cancel on. When it is on and no output name exists yet, the
                    ' name comes from the source file, as with -ji.
                    m_iscancel = (lst(j + 1).Trim.ToUpper() = "Y")
                    If m_iscancel = True Then
                        If m_outputfile = "" Then
                            m_outputfile = System.IO.Path.Combine(getFileAbsolutePath(m_sourcefile), System.IO.Path.GetFileNameWithoutExtension(m_sourcefile) & ".txt")
                        End If
                    End If
            End Select
        Next

        ' all args are checked
        Select Case m_provider
            ' These checks run after the loop, so -p may appear anywhere among the arguments.
            Case ""
                Err.Description = "Insufficient commandline parameters. Provider name cannot be blank (-p)."
                GoTo Jumpout
            Case "WEP"
                If m_headerfile <> "" Then
                    ' For provider "WEP" a header INI file is mandatory: it must exist and end in
                    ' ".ini".
                    If System.IO.File.Exists(m_headerfile) = True AndAlso getFileExtension(m_headerfile).ToLower() = "ini" Then
                        ' read the header line data
                        ' won't check if header is there
                        With header_data
                            'read the header json line for all subsequent json string
                            'default value is used when the key is missing
                            .cdkey = readHeaderData("HEADER", "Ocp-Apim-Subscription-Key", "<SUBSCRIPTION-KEY>")
                            ' Each read falls back to its default when the key is missing or
                            ' blank, so a partly filled INI still yields a complete header.
                            .gstin = readHeaderData("HEADER", "GSTIN", "<GSTIN>")
                            .source_type = readHeaderData("HEADER", "sourcetype", "ERP")
                            .ref_no = readHeaderData("HEADER", "referenceno", "WEP001")
                            .output_type = readHeaderData("HEADER", "outputtype", "JSON")
                            .location = readHeaderData("HEADER", "Location", "BNG")
                            .signed_value = readHeaderData("HEADER", "SignedValue", "Y")
                        End With
                    Else
                        Err.Description = "Invalid header file. The file either does'nt exist or the extension of the file is not ini."
                        GoTo Jumpout
                    End If
                Else
                    Err.Description = "Insufficient commandline parameters. Header filename with path must be provided and should be an INI file (-h)."
                    GoTo Jumpout
                End If
            Case "WEBTE"
                ' For "WEBTE", eInvoice mode needs no header file. The other two modes need an
                ' Authorization token, taken from the INI when the file is usable and otherwise
                ' from a placeholder.
                Select Case m_upload_mode
                    Case MODE.eWAYBILL, MODE.rEGENQRCODE
                        If m_headerfile <> "" AndAlso System.IO.File.Exists(m_headerfile) = True AndAlso getFileExtension(m_headerfile).ToLower() = "ini" Then
                            ' read the header file
                            header_data.oauth_token = readHeaderData("HEADER", "Authorization", "<AUTHORIZATION-TOKEN>")
                        Else
                            ' default value as testing id ... use this for sandbox
                            header_data.oauth_token = "<AUTHORIZATION-TOKEN>"
                        End If
                    Case Else
                        ' no header file is needed
                End Select
        End Select

        ' The source file is checked last, so a run with -p but no -ji fails here after the
        ' provider checks.
        If m_sourcefile = "" Then
            Err.Description = "Insufficient commandline parameters. Source filename with path must be provided and should be a JSON file (-ji)."
            GoTo Jumpout
        End If
        ' without -img and -cancel the reply takes the default name beside the source file
        If m_outputfile = "" Then
            ' For example, "C:\in\a.json" with no -img and no -cancel gives
            ' "C:\in\eInvoice_Response.txt".
            m_outputfile = System.IO.Path.Combine(getFileAbsolutePath(m_sourcefile), RESPONSE_FILENAME)
        End If

        'commandline OK
        Return True

' The error text comes from Err.Description when set, otherwise the generic message, and is logged
' before the reset below.
Jumpout:
        If Err.Description <> "" Then
            m_errvar = Err.Description
        End If
        If m_errvar = "" Then
            m_errvar = "Insufficient commandline parameters."
        End If
        Call writeLogEntry(m_errvar, True, "parge_args")

        ' Clearing every field means a caller can never act on a partly parsed configuration after
        ' a False return.
        m_provider = ""
        m_sourcefile = ""
        m_headerfile = ""
        m_outputfile = ""
        m_qrimagefile = ""
        m_is_live = False
        m_upload_mode = MODE.eINVOICE
        m_iscancel = False
        m_download_pdf_option = DOWN_PDF.PDF_OPTION_NONE

        With header_data
            .cdkey = ""
            .gstin = ""
            .location = ""
            .output_type = ""
            .ref_no = ""
            .signed_value = ""
            .source_type = ""
            .oauth_token = ""
        End With

        Return False
    End Function

    ''' <summary>
    ''' Reads one key from the given section of m_headerfile into a 1024-character buffer. The API's
    ''' return value gives how many characters are real, so only that prefix is kept. A value longer
    ''' than the buffer comes back truncated.
    ''' </summary>
    Private Function readHeaderData(SectionName As String, KeyName As String, DefaultValue As String) As String
        Dim Bfr As String, RetVal As Integer
        Dim ini_value As String
        ' Resume Next means a failing call leaves RetVal at zero, which ends in DefaultValue
        ' below.
        On Error Resume Next
        Bfr = Space$(1024)

        RetVal = GetPrivateProfileString(SectionName, KeyName, DefaultValue, Bfr, Bfr.Length, m_headerfile)
        ini_value = ""
        If RetVal > 0 Then
            ini_value = Bfr.Substring(0, RetVal)
        End If

        ' The API already returns the default for a missing key; this also replaces a key that is
        ' present but blank. For example, "GSTIN=" yields "<GSTIN>".
        If ini_value.Trim() = "" Then ini_value = DefaultValue
        Return ini_value
    End Function

    ''' <summary>
    ''' Scans backwards with 1-based Mid for the last dot and returns the text after it: "a.b.json"
    ''' gives "json". A name with no dot is returned whole, and an error returns an empty string
    ''' with the message in m_errvar.
    ''' </summary>
    Private Function getFileExtension(filename As String) As String
        Dim lastloc As Integer, i As Integer
        On Error GoTo Jumpout

        lastloc = -1
        For i = filename.Length To 1 Step -1
            If Mid(filename, i, 1) = "." Then
                lastloc = i
                Exit For
            End If
        Next
        If lastloc = -1 Then
            Return filename
        Else
            Return Mid(filename, lastloc + 1)
        End If

Jumpout:
        If Err.Description <> "" Then
            m_errvar = Err.Description
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns everything up to and including the last backslash: "C:\in\a.json" gives "C:\in\".
    ''' Only backslashes count as separators, and an error returns the input unchanged.
    ''' </summary>
    Private Function getFileAbsolutePath(fullfilename As String) As String
        Dim lastloc As Integer, i As Integer

        On Error GoTo Jumpout

        lastloc = -1
        For i = fullfilename.Length To 1 Step -1
            If Mid(fullfilename, i, 1) = "\" Then
                lastloc = i
                Exit For
            End If
        Next
        If lastloc <> -1 Then
            Return Strings.Left(fullfilename, lastloc)
        End If
        ' a name without a folder lies in the working directory
        Return ""

Jumpout:

        Return fullfilename
    End Function


    ''' <summary>
    ''' Builds one column and appends it to dt, creating the table if dt is Nothing (hence ByRef).
    ''' An identity column is always an auto-incrementing Int32 using start_value and step_by, and
    ''' ignores coltype and default_value. Otherwise coltype must be a full type name such as
    ''' "System.String" for Type.GetType to resolve it. Errors are swallowed, leaving the table
    ''' without that column.
    ''' </summary>
    Private Sub addDataColumn(ByRef dt As DataTable, colname As String, coltype As String, Optional default_value As Object = Nothing, Optional is_col_identity As Boolean = False, Optional start_value As Integer = 1, Optional step_by As Integer = 1)
        '' Create new columns  
        Dim col As DataColumn

        On Error GoTo Jumpout

        col = New DataColumn()
        With col
            .ColumnName = colname
            Select Case is_col_identity
                Case False
                    .DataType = Type.GetType(coltype)
                    .AllowDBNull = True
                    If Not IsNothing(default_value) Then
                        .DefaultValue = default_value
                    End If
                Case True
                    .DataType = Type.GetType("System.Int32")
                    .AutoIncrement = True
                    .AutoIncrementSeed = start_value
                    .AutoIncrementStep = step_by
            End Select
        End With

        ' The column is configured before the table check, so a Nothing table still receives it.
        If dt Is Nothing Then dt = New DataTable()

        dt.Columns.Add(col)
Jumpout:
    End Sub

    ''' <summary>
    ''' Pairs columns(i) with values(i) by index, so values must have at least as many elements as
    ''' columns. The row is appended, or inserted at insertPos when doInsertAt is True. Any error,
    ''' such as an unknown column name, is swallowed and the row is not added.
    ''' </summary>
    Private Sub addDataRow(ByRef dt As DataTable, columns() As String, values() As Object, Optional doInsertAt As Boolean = False, Optional insertPos As Integer = 0)
        Dim row As DataRow

        On Error GoTo Jumpout

        row = dt.NewRow()
        For i = columns.GetLowerBound(0) To columns.GetUpperBound(0)
            row(columns(i)) = values(i)
        Next
        Select Case doInsertAt
            'if the row is to be inserted at particular position
            Case True
                dt.Rows.InsertAt(row, insertPos)
            Case False
                dt.Rows.Add(row)
        End Select
Jumpout:
    End Sub

    ''' <summary>
    ''' Opens the log in append mode, writes one line, and closes it on every call, so entries
    ''' survive an abrupt End. FileShare.None means a concurrent open of the log fails, and that
    ''' failure is swallowed so logging never interrupts the caller.
    ''' </summary>
    Private Sub writeLogEntry(ByVal entryToWrite As String, Optional ByVal isError As Boolean = False, Optional ByVal sMethodname As String = "", Optional ByVal stackTrace As String = "")
        Dim objStream As FileStream
        Dim objWriter As StreamWriter

        Dim sLogFilename As String

        On Error GoTo Jumpout

        'Write to the Log Folder for processing the steady state
        sLogFilename = System.IO.Path.Combine(install_location, LOGFILE_NAME)
        objStream = New FileStream(sLogFilename, FileMode.Append, FileAccess.Write, FileShare.None)
        objWriter = New StreamWriter(objStream)

        If isError Then
            Dim str1 As String = StrConv(Mid(stackTrace, InStrRev(stackTrace, ":") + 1), vbProperCase)
            ' "hh" with "tt" gives a 12-hour clock with an AM/PM marker.
            objWriter.WriteLine(Format(Date.Now, "dd/MM/yyyy hh:mm:ss tt") & " :: " & _
                "Method = " & sMethodname & ", " & str1.Replace("Line ", "Line #") & ", " & _
                "ErrorDescription = " & entryToWrite)
        Else
            objWriter.WriteLine(Format(Date.Now, "dd/MM/yyyy hh:mm:ss tt") & " :: " & entryToWrite)
        End If

        objWriter.Flush()

        objWriter.Close()

        objStream.Close()

Jumpout:

    End Sub

    Private Function getSafeFileName(fullfilename As String, Optional http_mode As Boolean = False) As String
        Dim lastloc As Integer, i As Integer

        On Error GoTo Jumpout

        If fullfilename <> "" Then
            lastloc = -1
            For i = fullfilename.Length To 1 Step -1
                Select Case http_mode
                    Case False
                        If Mid(fullfilename, i, 1) = "\" Then
                            lastloc = i
                            Exit For
                        End If
                    Case True
                        If Mid(fullfilename, i, 1) = "/" Then
                            lastloc = i
                            Exit For
                        End If
                End Select

            Next
            ' A separator in the last position yields an empty string as well, since Mid beyond
            ' the end returns nothing.
            If lastloc <> -1 Then
                Return Mid(fullfilename, lastloc + 1)
            End If
        End If

Jumpout:

        'something wrong in the string return empty safe string
        Return ""
    End Function


    ''' <summary>
    ''' Posts the source JSON to the endpoint from return_source_api and reads the whole reply body.
    ''' It then flattens the body into "key:value" fragments and copies the first value seen for
    ''' each known key into a one-row table of twenty string columns. On an empty endpoint, an HTTP
    ''' or parse error, or a row that could not be added, it logs "Parsing error" and returns
    ''' Nothing.
    ''' </summary>
    Private Function process_json() As DataTable
        Dim url_path As String, jsonDataBytes As Byte(), req As WebRequest, jsonTextFormatted As String, is_date_type As Boolean
        Dim dataStream As Stream, reader As StreamReader, resp As WebResponse
        Dim responsebody As String, responsereply As String, response_split_text() As String, parse_string() As String
        Dim d As Integer
        Dim ErrorMessage As String, ErrorCode As String, Irn As String, SignedQRCode As String, EWBNumber As String, CancelDate As String, EWBValiDTill As String, GSTIN As String
        Dim Old_EwaybillNumber As String, _
IsSuccess As String, EWBCreatedDate As String, AckNumber As String, AckDate As String, Remarks As String, _
            VehicleNumber As String, SupplierState As String, EWBDetails As String, DocNumber As String, DocDate As String, SignedInvoice As String

        Dim errMessageSet As Boolean, errCodeSet As Boolean, irnSet As Boolean, gstinSet As Boolean, eWbDateSet As Boolean, eWayBillSet As Boolean
        Dim validUptoSet As Boolean, qrCodeSet As Boolean, canDateSet As Boolean, ackDateSet As Boolean
        Dim ackNumSet As Boolean, docNumSet As Boolean, docDateSet As Boolean, oewbNumSet As Boolean, sflagSet As Boolean
        Dim vehiNumSet As Boolean, supplStateSet As Boolean, ewbDetailSet As Boolean, signedInvSet As Boolean, remarkSet As Boolean

        'value placeholders
        On Error GoTo Jumpout

        responsereply = ""
        responsebody = ""
        ' An empty URL, for example provider "WEP" in eway bill mode, skips the request and drops
        ' to Jumpout with whatever m_errvar holds.
        url_path = return_source_api()

        If url_path <> "" Then
            req = WebRequest.Create(url_path)
            req.Method = "POST"

            ' Parsing and re-serializing both rejects a malformed input file (the error goes to
            ' Jumpout) and sends a consistently indented body.
            jsonTextFormatted = JToken.Parse(File.ReadAllText(m_sourcefile)).ToString(Newtonsoft.Json.Formatting.Indented)

            jsonDataBytes = Encoding.UTF8.GetBytes(jsonTextFormatted)
            req.ContentType = "application/json"
            ' ContentLength must be the byte count, not the character count; they differ when the
            ' UTF-8 text holds non-ASCII characters.
            req.ContentLength = jsonDataBytes.Length
            With req
                'add header of the web request
                Select Case m_provider
                    Case "WEP"
                        'header is read from configfile or uses the default
                        With header_data
                            ' Each value is wrapped in literal double quotes, so a GSTIN of X is
                            ' sent as the seven header values in the form "X".
                            req.Headers.Set("Ocp-Apim-Subscription-Key", """" & .cdkey & """")
                            req.Headers.Set("GSTIN", """" & .gstin & """")
                            req.Headers.Set("sourcetype", """" & .source_type & """")
                            req.Headers.Set("referenceno", """" & .ref_no & """")
                            req.Headers.Set("outputtype", """" & .output_type & """")
                            req.Headers.Set("Location", """" & .location & """")
                            req.Headers.Set("SignedValue", """" & .signed_value & """")
                        End With

                    Case Else
                        Select Case m_upload_mode
                            Case MODE.eWAYBILL
                                ' With a PDF option the print endpoints take their parameters in
                                ' the JSON body, so no Authorization header is added.
                                If m_download_pdf_option = DOWN_PDF.PDF_OPTION_NONE Then
                                    ' the token is sent in the header
                                    .Headers.Set("Authorization", header_data.oauth_token)
                                Else
                                    ' no token is sent but the requred parameters are sent in json
                                End If
                            Case MODE.rEGENQRCODE
                                .Headers.Set("Authorization", header_data.oauth_token)
                        End Select
                End Select


                'add json body of the web request
                dataStream = .GetRequestStream()
                dataStream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
                dataStream.Close()

                ' GetResponse throws a WebException for an error HTTP status, so such replies go
                ' to Jumpout and are never parsed.
                resp = .GetResponse()


                responsereply = CType(resp, HttpWebResponse).StatusDescription

                'http status code could be checked ... we will ignore this
                dataStream = resp.GetResponseStream()

                'http body is read
                reader = New StreamReader(dataStream)

                responsebody = reader.ReadToEnd()
                reader.Close()
                dataStream.Close()
                resp.Close()

            End With

            ' Strips quotes, braces, brackets and backslashes, then splits on commas. For example,
            ' {"Irn":"abc","AckNo":12} becomes "Irn:abc" and "AckNo:12". Keys inside nested
            ' objects end up at the same level and are matched the same way.
            response_split_text = responsebody.Replace("""", "").Replace("{", "").Replace("}", "").Replace("[", "").Replace("]", "").Replace("\", "").Split(","c)

            'reset all placeholders to blank
            ErrorMessage = ""
            ErrorCode = ""
            Irn = ""
            GSTIN = ""
            DocNumber = ""
            DocDate = ""
            EWBNumber = ""
            EWBCreatedDate = ""
            EWBValiDTill = ""
            SignedQRCode = ""
            SignedInvoice = ""
            AckDate = ""
            AckNumber = ""
            Old_EwaybillNumber = ""
            IsSuccess = ""
            VehicleNumber = ""
            SupplierState = ""
            EWBDetails = ""
            CancelDate = ""
            Remarks = ""
            errCodeSet = False
            errMessageSet = False
            irnSet = False
            gstinSet = False
            validUptoSet = False
            canDateSet = False
            eWayBillSet = False
            eWbDateSet = False
            qrCodeSet = False
            ackNumSet = False
            ackDateSet = False
            docNumSet = False
            docDateSet = False
            oewbNumSet = False
            sflagSet = False
            vehiNumSet = False
            supplStateSet = False
            ewbDetailSet = False
            signedInvSet = False
            remarkSet = False

            ' Each fragment is expected to be "key:value"; a fragment whose key matches nothing
            ' below is skipped without touching its value.
            For d = response_split_text.GetLowerBound(0) To response_split_text.GetUpperBound(0)
                'values are null or blank
                parse_string = Nothing
                'is json attribute a date type
                is_date_type = is_json_attr_date(response_split_text(d).Split(":"c)(0).ToLower().Trim())
                ' return all remaining array strings after the date value
                If is_date_type Then

                    ' For "ackdate:2020-01-05 10:20:30" the key is "ackdate", and Mid from its
                    ' length plus 2 returns "2020-01-05 10:20:30" intact. A plain Split would have
                    ' cut the value at "10".
                    ReDim Preserve parse_string(1)
                    parse_string(0) = response_split_text(d).Split(":"c)(0)
                    ' reconstruct parse array for 0=attrib 1=value
                    parse_string(1) = Mid(response_split_text(d), parse_string(0).Length + 2)
                    'result is set in sub array 1
                Else
                    parse_string = response_split_text(d).Split(":"c)
                End If

                'process the json attributes for failure on Success 0, else success
                Select Case parse_string(0).ToLower.Trim
                    Case "errormessage", "message"      ' webtel also has message attribute. using select case the first available value will be used.
                        If errMessageSet = False Then
                            ErrorMessage = parse_string(1).Trim
                            errMessageSet = True
                        End If
                    Case "errorcode"
                        If errCodeSet = False Then
                            ErrorCode = parse_string(1).Trim
                            errCodeSet = True
                        End If
                    Case "irn"
                        If irnSet = False Then
                            Irn = parse_string(1)
                            irnSet = True
                        End If
                    Case "canceldate", "can_date"
                        If canDateSet = False Then
                            CancelDate = parse_string(1)
                            canDateSet = True
                        End If
                    Case "signedqrcode"
                        If qrCodeSet = False Then
                            SignedQRCode = parse_string(1)
                            qrCodeSet = True
                        End If
                    Case "ewaybill", "ewbnumber", "ewbno"
                        ' set once the value is first set
                        If eWayBillSet = False Then
                            EWBNumber = parse_string(1).Trim
                            eWayBillSet = True
                        End If
                    Case "ewbdt"
                        If eWbDateSet = False Then
                            EWBCreatedDate = parse_string(1).Trim
                            eWbDateSet = True
                        End If
                    Case "validupto"
                        If validUptoSet = False Then
                            EWBValiDTill = parse_string(1).Trim
                            validUptoSet = True
                            ' A value IsDate accepts is rewritten as "yyyy-MM-dd HH:mm:ss"; an
                            ' unparseable value is kept as received.
                            If EWBValiDTill.Trim() <> "" AndAlso IsDate(EWBValiDTill) Then
                                EWBValiDTill = Format(CDate(EWBValiDTill.Trim()), "yyyy-MM-dd HH:mm:ss")
                            End If
                        End If
                    Case "ackdate"
                        If ackDateSet = False Then
                            AckDate = parse_string(1)
                            ackDateSet = True
                            ' Unlike validupto, a blank or unparseable ackdate is replaced with
                            ' the literal text "null".
                            If AckDate.Trim() <> "" AndAlso IsDate(AckDate) Then
                                AckDate = Format(CDate(AckDate.Trim()), "yyyy-MM-dd HH:mm:ss")
                            Else
                                AckDate = "null"
                            End If
                        End If
                    Case "ackno"
                        If ackNumSet = False Then
                            AckNumber = parse_string(1).Trim
                            ackNumSet = True
                        End If
                    Case "gstin", "suppgstin"
                        If gstinSet = False Then
                            GSTIN = parse_string(1)
                            gstinSet = True
                        End If
                    Case "docno"
                        If docNumSet = False Then
                            DocNumber = parse_string(1)
                            docNumSet = True
                        End If
                    ' "date" is in the date list, so its value keeps its colons, while "docdate"
                    ' is not, and its value is cut at the first colon.
                    Case "date", "docdate"
                        If docDateSet = False Then
                            DocDate = parse_string(1)
                            docDateSet = True
                        End If

                    Case "old_ewaybill"
                        If oewbNumSet = False Then
                            Old_EwaybillNumber = parse_string(1).Trim
                            oewbNumSet = True
                        End If
                    Case "issuccess"
                        If sflagSet = False Then
                            IsSuccess = parse_string(1).Trim
                            sflagSet = True
                        End If
                    Case "vehicleno"
                        If vehiNumSet = False Then
                            VehicleNumber = parse_string(1).Trim
                            vehiNumSet = True
                        End If
                    Case "supplierstate"
                        If supplStateSet = False Then
                            SupplierState = parse_string(1).Trim
                            supplStateSet = True
                        End If
                    Case "ewbdetails"
                        If ewbDetailSet = False Then
                            EWBDetails = parse_string(1).Trim
                            ewbDetailSet = True
                        End If
                    Case "signedinvoice", "pdffilebase64"
                        If signedInvSet = False Then
                            SignedInvoice = parse_string(1)
                            signedInvSet = True
                        End If
                    Case "remarks"
                        If remarkSet = False Then
                            Remarks = parse_string(1).Trim
                            remarkSet = True
                        End If
                End Select
                'there may be additional attributes which Is Not taken for now
            Next

            ' for webtel eway bill pdf; pdf filename is json responsebody
            If m_upload_mode = MODE.eWAYBILL Then
                Select Case m_download_pdf_option
                    Case DOWN_PDF.PDF_OPTION_ONE, DOWN_PDF.PDF_OPTION_TWO
                        'webtel returns only attributes status and file name
                        EWBDetails = responsebody
                End Select
            End If

            'create the placeholder
            Dim dt_response As New DataTable("json")
            addDataColumn(dt_response, "ErrorMessage", "System.String")
            addDataColumn(dt_response, "ErrorCode", "System.String")
            addDataColumn(dt_response, "Irn", "System.String")
            addDataColumn(dt_response, "GSTIN", "System.String")
            addDataColumn(dt_response, "DocNo", "System.String")
            addDataColumn(dt_response, "DocDate", "System.String")
            addDataColumn(dt_response, "EwbNo", "System.String")
            addDataColumn(dt_response, "EwbDt", "System.String")
            addDataColumn(dt_response, "ValidUpto", "System.String")
            addDataColumn(dt_response, "SignedQRCode", "System.String")
            addDataColumn(dt_response, "SignedInvoice", "System.String")
            addDataColumn(dt_response, "AckDate", "System.String")
            addDataColumn(dt_response, "AckNo", "System.String")
            addDataColumn(dt_response, "Old_EWaybill", "System.String")
            addDataColumn(dt_response, "IsSuccess", "System.String")
            addDataColumn(dt_response, "VehicleNo", "System.String")
            addDataColumn(dt_response, "SupplierState", "System.String")
            addDataColumn(dt_response, "EWbDetails", "System.String")
            addDataColumn(dt_response, "CancelDate", "System.String")
            addDataColumn(dt_response, "Remarks", "System.String")

            addDataRow(dt_response, {"ErrorMessage", "ErrorCode", "Irn", "GSTIN", "DocNo", "DocDate", "EwbNo", "EwbDt", "ValidUpto", "SignedQRCode", "SignedInvoice", "AckDate", "AckNo", _
                                     "Old_EWaybill", "IsSuccess", "VehicleNo", "SupplierState", "EWbDetails", "CancelDate", "Remarks"}, {ErrorMessage, ErrorCode, Irn, _
                                    GSTIN, DocNumber, DocDate, EWBNumber, EWBCreatedDate, EWBValiDTill, SignedQRCode, SignedInvoice, AckDate, AckNumber, Old_EwaybillNumber, _
                                    IsSuccess, VehicleNumber, SupplierState, EWBDetails, CancelDate, Remarks})
            ' addDataRow swallows its errors, so a missing row is the only sign that building the
            ' result failed.
            If dt_response.Rows.Count = 0 Then
                m_errvar = "No response from server."
                GoTo NoResponse
            End If
            ' Cleared on success so an earlier message is not reported later.
            m_errvar = ""
            Return dt_response
        End If
        'no url path. something went wrong yet exit
Jumpout:
        If Err.Description <> "" Then
            m_errvar = Err.Description
        End If
' Both the error path and the missing-row path prefix "Parsing error", even when the cause was the
' network request.
NoResponse:
        m_errvar = "Parsing error. Please try again." & vbCrLf & "Details = " & m_errvar
        Call writeLogEntry(m_errvar, True, "process_json")
        Return Nothing
    End Function

    ''' <summary>
    ''' Tells process_json which keys carry date-time values that must not be split on colons. A
    ''' six-row table is rebuilt on every call and filtered with DataTable.Select. The caller passes
    ''' the key already lowered and trimmed, and an error answers False.
    ''' </summary>
    Private Function is_json_attr_date(attr_name As String) As Boolean
        On Error GoTo Jumpout

        Dim dt_attr_date As New DataTable("attr_date")
        addDataColumn(dt_attr_date, "attr_name", "System.String")
        addDataRow(dt_attr_date, {"attr_name"}, {"canceldate"})
        addDataRow(dt_attr_date, {"attr_name"}, {"can_date"})
        addDataRow(dt_attr_date, {"attr_name"}, {"date"})       ' DocDate
        addDataRow(dt_attr_date, {"attr_name"}, {"validupto"})      ' ValidUpto
        addDataRow(dt_attr_date, {"attr_name"}, {"ackdate"})        ' ackdate
        addDataRow(dt_attr_date, {"attr_name"}, {"ewbdt"})          ' EwbDt


        ' Doubling apostrophes keeps the filter expression valid for keys that contain one.
        Dim dr_attr_date() As DataRow = dt_attr_date.Select("attr_name='" & attr_name.Replace("'", "''") & "'")
        If dr_attr_date IsNot Nothing AndAlso dr_attr_date.Length > 0 Then
            Return True
        End If
Jumpout:

        Return False
    End Function

    ''' <summary>
    ''' Runs the whole job after parse_args succeeds. It calls process_json and formats every column
    ''' as a "Name = value" line. Unless cancelling, it saves the QR image; in eway bill mode with a
    ''' PDF option and no error message, it downloads the PDF. Last, it replaces the response file.
    ''' A runtime error is logged and stops the remaining steps.
    ''' </summary>
    Private Sub execute()
        Dim dt_output As DataTable, dt_txt As String, j As Integer
        Dim savedQrImage As Boolean, pdfDetail As Boolean
        On Error GoTo Jumpout

        dt_txt = ""

        ' process_json returns Nothing if the upload or parsing fails
        dt_output = process_json()
        ' generate eway bill from a json
        If dt_output IsNot Nothing Then
            writeLogEntry("Upload successfull and response received...")
            With dt_output
                ' Produces lines such as "ErrorMessage = " then "ErrorCode = ...", with no leading
                ' line break before the first.
                For j = 0 To .Columns.Count - 1
                    If dt_txt = "" Then
                        dt_txt = .Columns(j).ColumnName & " = " & .Rows(0)(.Columns(j).ColumnName).ToString()
                    Else
                        dt_txt = dt_txt & vbCrLf & .Columns(j).ColumnName & " = " & .Rows(0)(.Columns(j).ColumnName).ToString()

                    End If

                Next
                'write response file here in delimited rows and columns

                If m_iscancel = False Then
                    ' An empty SignedQRCode makes save_qrimage return False without writing, which
                    ' is logged as a conversion failure.
                    savedQrImage = save_qrimage(.Rows(0)("SignedQRCode").ToString())

                    Select Case savedQrImage
                        Case True
                            writeLogEntry("QrImage processed...")
                        Case False
                            writeLogEntry("QrImage conversion failed...")
                    End Select
                End If

            End With

            ' generate pdf from values for eway bill
            If m_upload_mode = MODE.eWAYBILL Then
                If m_download_pdf_option <> DOWN_PDF.PDF_OPTION_NONE Then
                    ' download eway bill only if no errors of any kind
                    Dim ErrorMessage As String = dt_output.Rows(0)("ErrorMessage").ToString().Trim()
                    ' The PDF is attempted only when the reply carried no error message; otherwise
                    ' the error message and code are logged instead.
                    If ErrorMessage = "" Then
                        Select Case m_download_pdf_option
                            Case DOWN_PDF.PDF_OPTION_ONE, DOWN_PDF.PDF_OPTION_TWO
                                ' these are web requests which are asynchrounous pdf raw is read from server
                                ' download pdf here is synchrounous with a call to background worker and loop 
                                'this is not debugger friendly'
                                pdfDetail = download_pdf(dt_output.Rows(0)("EWbDetails").ToString())(0)
                                Select Case pdfDetail
                                    Case True
                                        writeLogEntry("E-Waybill PDF downloaded...")
                                    Case False
                                        writeLogEntry("E-Waybill PDF download...Failed")
                                End Select
                            Case Else
                                'download from base 64 string and get filename as return value
                                With dt_output.Rows(0)
                                    ' Options three and four decode the base64 PDF from
                                    ' SignedInvoice, naming it after EwbNo and DocDate; an empty
                                    ' return means failure.
                                    If download_pdf(.Item("EwbNo").ToString(), .Item("DocDate").ToString(), .Item("SignedInvoice").ToString()) <> "" Then
                                        writeLogEntry("E-Waybill PDF downloaded...")
                                    Else
                                        writeLogEntry("E-Waybill PDF download...Failed")
                                    End If
                                End With
                        End Select
                    Else
                        'response download pdf failed
                        writeLogEntry("PDF download failed. Details as follows :-" & vbCrLf &
                                      "ErrorMessage : " & dt_output.Rows(0)("ErrorMessage").ToString().Trim() & vbCrLf &
                                      "ErrorCode : " & dt_output.Rows(0)("ErrorCode").ToString().Trim())
                    End If

                End If
            End If

        Else
            writeLogEntry("Upload failed...")
        End If
        ' The old response file is always deleted first. When the upload failed dt_txt is empty,
        ' so the run ends with no response file at all.
        If m_outputfile <> "" Then
            System.IO.File.Delete(m_outputfile)
        End If

        If dt_txt = "" Then
            Exit Sub
        End If
        File.WriteAllText(m_outputfile, dt_txt)
        writeLogEntry("Response written in the disk...")
        Exit Sub

Jumpout:
        Call writeLogEntry(Err.Description, True, "execute")
    End Sub

    ''' <summary>
    ''' Maps mode, provider, live flag, cancel flag and PDF option to one endpoint. Combinations
    ''' with no endpoint return an empty string: provider "WEP" in eway bill or QR regeneration
    ''' mode, and live PDF options three and four. process_json treats that empty string as a
    ''' failure.
    ''' </summary>
    Private Function return_source_api() As String
        On Error GoTo Jumpout

        Dim url_path As String
        url_path = ""
        Select Case m_upload_mode
            Case MODE.eINVOICE
                Select Case m_provider
                    Case "WEBTE"
                        Select Case m_is_live
                            Case False
                                Select Case m_iscancel
                                    Case False
                                        url_path = "http://einvSandbox.webtel.in/v1.03/GenIRN2"
                                    Case True
                                        url_path = "http://EinvSandbox.webtel.in/v1.03/CanIRN"
                                End Select
                            Case True
                                Select Case m_iscancel
                                    Case False
                                        url_path = "http://einvlive.webtel.in/v1.03/GenIRN2"
                                    Case True
                                        url_path = "http://Einvlive.webtel.in/v1.03/CanIRN"
                                End Select
                        End Select
                    Case "WEP"
                        Select Case m_is_live
                            Case False

                                Select Case m_iscancel
                                    Case False
                                        url_path = "https://api.wepgst.com/asp/sa/Einvoice/v1.03/GenerateIRN"

                                    Case True
                                        url_path = "https://api.wepgst.com/asp/sa/Einvoice/v1.03/CancelIRN"
                                End Select
                            Case True
                                Select Case m_iscancel
                                    Case False
                                        url_path = "https://api.wepgst.com/asp/rg/Einvoice/v1.03/GenerateIRN"

                                    Case True
                                        url_path = "https://api.wepgst.com/asp/rg/Einvoice/v1.03/CancelIRN"
                                End Select
                            Case Else
                                'no other case
                        End Select
                End Select

            Case MODE.eWAYBILL
                Select Case m_provider
                    Case "WEBTE"
                        Select Case m_is_live
                            Case False  ' sandbox
                                ' A cancel request takes precedence over any PDF option.
                                If m_iscancel = True Then
                                    url_path = "http://ip.webtel.in/eWayGSP2/Sandbox/EWayBill/v1.3/CancelEWB"
                                Else
                                    Select Case m_download_pdf_option
                                        Case DOWN_PDF.PDF_OPTION_NONE
                                            url_path = "http://ip.webtel.in/eWayGSP2/Sandbox/EWayBill/v1.3/GenEWB"
                                        Case DOWN_PDF.PDF_OPTION_ONE
                                            url_path = "http://service.webtel.in/printewaysandbox/v1.3/printewbdetail2"
                                        Case DOWN_PDF.PDF_OPTION_TWO
                                            url_path = "http://service.webtel.in/printewaysandbox/v1.3/printewb2"
                                        Case DOWN_PDF.PDF_OPTION_THREE
                                            url_path = "http://service.webtel.in/printewaysandbox/v1.3/printewbdetail"
                                        Case DOWN_PDF.PDF_OPTION_FOUR
                                            url_path = "http://service.webtel.in/printewaysandbox/v1.3/printewb"
                                    End Select
                                End If
                            Case True   ' live 
                                If m_iscancel = True Then
                                    url_path = "https://ewayasp.webtel.in/EWayBill/v1.3/CancelEWB"
                                Else
                                    Select Case m_download_pdf_option
                                        Case DOWN_PDF.PDF_OPTION_NONE
                                            url_path = "https://ewayasp.webtel.in/EWayBill/v1.3/GenEWB"
                                        Case DOWN_PDF.PDF_OPTION_ONE
                                            url_path = "https://service.webtel.in/printeway/v1.3/printewbdetail2"
                                        Case DOWN_PDF.PDF_OPTION_TWO
                                            url_path = "https://service.webtel.in/printeway/v1.3/printewb2"
                                            ' options 3 and 4 are not supported by the live api
                                    End Select

                                End If

                            Case Else
                                'no other case
                        End Select
                    Case "WEP"
                        Select Case m_is_live
                            Case False

                                url_path = ""

                            Case True

                                url_path = ""

                            Case Else
                                'no other case
                        End Select
                End Select
            Case MODE.rEGENQRCODE
                Select Case m_provider
                    Case "WEBTE"
                        Select Case m_is_live
                            Case False
                                ' QR regeneration uses the same endpoint whether or not cancel was
                                ' requested.
                                url_path = "http://EinvSandbox.webtel.in/v1.03/GetEInvoiceByIRN"
                            Case True
                                url_path = "http://Einvlive.webtel.in/v1.03/GetEInvoiceByIRN"
                            Case Else
                        End Select

                    Case "WEP"
                End Select
        End Select

        Return url_path

Jumpout:
        If Err.Description <> "" Then
            m_errvar = Err.Description
        End If
        Call writeLogEntry(m_errvar, True, "return_source_api")
        Return ""
    End Function

    ''' <summary>
    ''' Expects qr_text to be a base64-encoded image file in any format the Bitmap constructor
    ''' reads. An invalid base64 string or image data returns Nothing instead of raising.
    ''' </summary>
    Private Function generate_qrcode(qr_text As String) As Bitmap
        Dim buffer As Byte(), ims As MemoryStream, bm As Bitmap
        On Error GoTo Jumpout
        ' convert string to 64byte buffer then to a memory stream then to the bitmap

        buffer = Convert.FromBase64String(qr_text)
        ' invalid string convert string throws exception
        ims = New MemoryStream(buffer)
        ' A bitmap made from a stream needs that stream for as long as it lives, so the one
        ' returned is a copy and the stream can be closed.
        Using stream_bm As New Bitmap(ims)
            bm = New Bitmap(stream_bm)
        End Using
        ims.Close()
        ims.Dispose()

        Return bm

Jumpout:
        Return Nothing

    End Function

    ''' <summary>
    ''' Writes the decoded image to m_qrimagefile and returns whether it did. Blank text returns
    ''' False without touching the file. Any error is logged and removes the image path, so a failed
    ''' save leaves no partial image.
    ''' </summary>
    Private Function save_qrimage(qr_text As String) As Boolean
        Dim qr_image As Bitmap
        On Error GoTo Jumpout
        If qr_text.Trim() = "" Then
            Exit Function
        End If

        qr_image = generate_qrcode(qr_text)

        If qr_image IsNot Nothing Then
            ' With no -img the path is empty and File.Delete raises, which lands in Jumpout; so no
            ' image is written unless -img was given.
            File.Delete(m_qrimagefile)
            qr_image.Save(m_qrimagefile)
            qr_image.Dispose()
        End If
        Return qr_image IsNot Nothing

Jumpout:
        Call writeLogEntry(Err.Description, True, "save_qrimage")
        If m_qrimagefile <> "" Then
            System.IO.File.Delete(m_qrimagefile)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Downloads a PDF named by a URL into m_download_path, using the last URL segment as the local
    ''' name. The work runs on BackgroundWorker1 while this method waits, and the result comes back
    ''' through the shared download_okey and download_status fields. The return is {success flag,
    ''' local path}, or {False, ""} on any failure.
    ''' </summary>
    Private Function download_pdf(pdfpath_from_server As String) As Object()
        Dim retval() As Object
        Dim pdf_file As String
        On Error GoTo Jumpout
        retval = {False, ""}

        pdfpath_from_server = pdfpath_from_server.Replace("""", "")
        'local pdf download path
        Dim pdf_filename As String = getSafeFileName(pdfpath_from_server, True)
        ' A name that still holds invalid characters, such as a backslash, is rejected before it
        ' is combined into a local path.
        If pdf_filename.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Err.Raise(5, "download_pdf", "Invalid pdf file name received from server.")
        End If
        ' An empty final segment leaves pdf_file as just the folder, so later file calls raise and
        ' the method falls to Jumpout.
        pdf_file = Path.Combine(m_download_path, pdf_filename)

        ' delete the existing files
        File.Delete(pdf_file)

        Dim args As String() = {pdfpath_from_server, pdf_file}

        ' The arguments go as a two-element array, URL then local path, which DoWork unpacks by
        ' index. Because this loop waits for the worker to finish, it is never started while busy.
        BackgroundWorker1.RunWorkerAsync(args)  ' thi is global BG worker; we need to wait till it complets
        While BackgroundWorker1.IsBusy
            ' DoEvents keeps the UI thread processing messages while it spins until the worker
            ' reports it is no longer busy.
            Application.DoEvents()
        End While
        ' The worker fields are read only after it stops, so they hold this download's outcome.
        m_errvar = download_status
        If File.Exists(pdf_file) Then
            ' A file can exist with download_okey False only in an unexpected case; a cancelled
            ' download deletes its file.
            retval(0) = download_okey
            retval(1) = pdf_file

            Return retval
        End If

Jumpout:
        If Err.Description <> "" Then
            m_errvar = Err.Description
        End If
        ' VB compares a Nothing string as equal to "", so when the error came before pdf_file was
        ' set nothing is deleted.
        If pdf_file <> "" Then
            File.Delete(pdf_file)
        End If
        Call writeLogEntry(m_errvar, True, "download_pdf")

        Return {False, ""}
    End Function

    ''' <summary>
    ''' Decodes the base64 PDF into m_download_path under the name "&lt;waybill
    ''' number&gt;_&lt;yyyyMMdd_HHmmss&gt;.pdf". For example, number 1001 with a parseable date
    ''' gives "1001_" followed by that date stamp and ".pdf". A number with invalid file-name
    ''' characters, a date CDate cannot read, or bad base64 logs the error, removes the file and
    ''' returns an empty string.
    ''' </summary>
    Private Function download_pdf(waybill_no As String, waybill_date As String, pdf_64 As String) As String
        Dim pdf_file As String
        On Error GoTo Jumpout

        If waybill_no.Trim().IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Err.Raise(5, "download_pdf", "Invalid e-waybill number received from server.")
        End If
        pdf_file = Path.Combine(m_download_path, waybill_no.Trim() & "_" & Format(CDate(waybill_date.Trim()), "yyyyMMdd_HHmmss") & ".pdf")

        ' Deleting first means a failed write cannot leave an older PDF under the same name.
        System.IO.File.Delete(pdf_file)
        System.IO.File.WriteAllBytes(pdf_file, Convert.FromBase64String(pdf_64))

        m_errvar = ""
        Return pdf_file

Jumpout:
        m_errvar = Err.Description
        Call writeLogEntry(m_errvar, True, "download_pdf_64")
        If pdf_file <> "" Then
            File.Delete(pdf_file)
        End If
        Return ""
    End Function

    'global variables to hold the background operation status
    Private download_okey As Boolean = False
    ''' <summary>
    ''' These two fields are written by the worker thread and read by download_pdf only after the
    ''' worker is no longer busy, so they carry the latest download's outcome.
    ''' </summary>
    Private download_status As String = ""
    ''' <summary>
    ''' Streams the URL's response into the local file in 4096-byte chunks and checks for
    ''' cancellation before each chunk. On a connect failure, cancellation or exception, it sets the
    ''' shared status and removes the partial file; a full read sets download_okey to True.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim fileUrlName As String = ""
        Dim localFileName As String = ""
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse
        Dim contentLength As Long
        Dim fs As FileStream

        Try
            fileUrlName = CType(e.Argument, String())(0)
            localFileName = CType(e.Argument, String())(1)

            Try
                request = CType(HttpWebRequest.Create(fileUrlName), HttpWebRequest)
                ' A connection or HTTP error returns before any local file is created, so nothing
                ' needs deleting.
                response = CType(request.GetResponse(), HttpWebResponse)
            Catch exp As Exception
                download_status = "Error during downloading pdf from the portal of api service provider. Details = " & exp.Message
                download_okey = False
                Return
            End Try

            ' ContentLength is -1 when the server sends no length, which the progress check below
            ' skips.
            contentLength = response.ContentLength

            ' FileMode.Create overwrites any file already at that path.
            fs = New FileStream(localFileName, FileMode.Create)

            Dim sw As Stopwatch = New Stopwatch()
            Dim updateRate As Integer = 0
            Dim readSoFar As Int32 = 0
            Do
                If BackgroundWorker1.CancellationPending Then Exit Do

                sw.Start()

                Dim buffer As Byte() = New Byte(4095) {}
                Dim bytesRead As Integer = response.GetResponseStream().Read(buffer, 0, 4096)

                readSoFar += bytesRead
                Dim progress As Short = 0
                If contentLength > 0 Then
                    ' For example, 2048 bytes read out of 4096 gives 50 percent.
                    progress = CType((readSoFar * 100 / contentLength), Short)
                End If

                ' A read of zero bytes marks the end of the response stream.
                If bytesRead = 0 Then
                    Exit Do
                End If

                fs.Write(buffer, 0, bytesRead)

                sw.[Stop]()

                updateRate += 1
                ' Every fifth chunk a rate is computed from an assumed 5 × 4096 bytes over the
                ' stopwatch time, and the stopwatch is then restarted.
                If updateRate >= 5 Then
                    Dim K As Double = 4096 * 5
                    Dim KperSecond As Double = K / (sw.ElapsedMilliseconds / 1000.0)
                    sw.Reset()
                    updateRate = 0
                End If
            Loop

            response.GetResponseStream().Close()
            fs.Close()

            ' A cancelled download deletes its partial file and reports failure.
            If BackgroundWorker1.CancellationPending Then
                System.IO.File.Delete(localFileName)
                download_status = "Error during downloading pdf from the portal of api service provider"
                download_okey = False
            Else
                download_status = ""
                download_okey = True
            End If
        Catch exp As Exception
            ' fs or response may still be Nothing, depending on where the exception arose, so each
            ' is closed only if it was created.
            If fs IsNot Nothing Then fs.Close()
            If response IsNot Nothing Then response.Close()
            System.IO.File.Delete(localFileName)
            download_status = "Error during downloading pdf from the portal of api service provider. Details = " & exp.Message
            download_okey = False
        End Try

    End Sub
End Class
