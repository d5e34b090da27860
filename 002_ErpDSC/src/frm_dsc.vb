Option Explicit On
Option Strict On

Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Security.Cryptography.X509Certificates
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.security
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

''' <summary>
''' Hidden form that runs one signing pass from the command-line arguments and then ends the
''' application. Message boxes are its only visible output.
''' </summary>
Public Class frm_dsc
    '##########################################################################################################
    '############## GLOBAL VARIABLES DECLARATION AREA #########################################################
    '##########################################################################################################


    Private m_source_file       As String = ""
    ''' <summary>
    ''' Empty means the source file itself is overwritten with the signed copy.
    ''' </summary>
    Private m_output_file       As String = ""
    Private m_prompt_for_open   As Boolean = True

    ''' <summary>
    ''' Corners of the signature box on the last page, in PDF points from the bottom-left. If they
    ''' are not supplied, all stay 0 and the box has no size.
    ''' </summary>
    Private m_llx               As Single = 0
    Private m_lly               As Single = 0
    Private m_urx               As Single = 0
    Private m_ury               As Single = 0

    Private Const MSG_TITLE     As String = "ErpDSC"

    '##########################################################################################################
    '############# EVENT PROCEDURE DECLARATION AREA ############################################################
    '##########################################################################################################

    '##########################################################################################################
    '# procedure 	: *
    '# parameters 	: *
    '# description	: Initial loading of form. HIDES THE FORM.
    '#				  Parses the arguments, if sufficient args are supplied, sign else exit.
    '#				
    '# created		: 15/12/2011
    '# updates		:
    '##########################################################################################################
    Private Sub frm_dsc_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        On Error GoTo ERR_HANDLER
        ' Together with the designer's zero opacity, this keeps any window from showing.
        Me.WindowState = FormWindowState.Minimized
        Me.Hide()

        Me.parse_args()
        ' An empty source means -s was missing or parse_args rejected the arguments, so nothing is
        ' signed.
        If m_source_file = "" Then GoTo ERR_HANDLER

        Me.sign()
' Both the success and failure paths reach this label, so the program always exits after one
' attempt.
ERR_HANDLER:
        End
    End Sub

    '##########################################################################################################
    '##########################################################################################################
    '############# GLOBAL PROCEDURE DECLARATION AREA ###########################################################
    '##########################################################################################################
    '##########################################################################################################

    '##########################################################################################################
    '# procedure 	: *
    '# parameters 	: *
    '# description	: The function enables digital signing of PDF document.
    '#				  Well tested to work with FoxIt Reader. Adobe works only in debug mode.
    '# created		: 05/05/2011
    '# updates		:
    '##########################################################################################################
    Private Sub sign()
        'DECLARE A PEROGATIVE TO USE ON ERROR GOTO..., SUPERCEEDING THE PROGRAM SWITCH  'Option Explicit On'
        On Error GoTo ERR_HANDLER

#Region "CERTIFICATE SELECTION"
        Dim store       As New X509Store(StoreName.My)
        store.Open(OpenFlags.OpenExistingOnly)

        ' On cancel this returns an empty collection, which the Count check below treats as "User
        ' Cancelled".
        Dim coll        As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(store.Certificates, "Select cerificate for digital signing", "Available DSC", X509SelectionFlag.SingleSelection)
#End Region

#Region "SIGNING"
        Dim reader          As PdfReader = Nothing

        Dim temp_file       As String = ""
        Dim use_temp_file   As Boolean = False
        Dim pdfStamper      As PdfStamper = Nothing
        Dim fs              As FileStream = Nothing

        If coll IsNot Nothing AndAlso coll.Count > 0 Then
            Dim cert                As X509Certificate2 = coll(0)
            Dim certs               As List(Of Org.BouncyCastle.X509.X509Certificate) = New List(Of Org.BouncyCastle.X509.X509Certificate)()
            certs.Add(DotNetUtilities.FromX509Certificate(cert))
            ' Signing needs the certificate's private key; the digest is SHA-256.
            Dim pks                 As New X509Certificate2Signature(cert, DigestAlgorithms.SHA256)

            ' Paths are compared after trimming and lowercasing. For example, for "C:\docs\a.pdf"
            ' the signed copy is first written to "C:\docs\temp_dsc.pdf" and then copied over the
            ' source.
            If (m_output_file = "") Or (m_output_file.Trim.ToLower = m_source_file.Trim.ToLower()) Then
                temp_file = System.IO.Path.Combine(Me.getFileAbsolutePath(m_source_file), "temp_dsc.pdf")
                use_temp_file = True
            Else
                temp_file = m_output_file
            End If
            ' File.Delete does nothing when the file does not exist.
            System.IO.File.Delete(temp_file)

            reader = New PdfReader(m_source_file)
            fs = New FileStream(temp_file, FileMode.Create)
            ' The null character tells iTextSharp to keep the source's PDF version.
            pdfStamper = PdfStamper.CreateSignature(reader, fs, CChar(vbNullChar))

            '############ SETTING THE VISUAL WATERMARK, VISUAL SIGNATURE, AND HASH FOR DSC
            With pdfStamper.SignatureAppearance :       ' : dynamic SIgnature appearance--> objects not needed at later
                ' Only the mode assigned last is in effect when the document is signed.
                .SignatureRenderingMode = PdfSignatureAppearance.RenderingMode.GRAPHIC_AND_DESCRIPTION
                ' NumberOfPages is 1-based, so this places the field on the last page.
                .SetVisibleSignature(New Rectangle(m_llx, m_lly, m_urx, m_ury), reader.NumberOfPages, "Signature")
                .SignatureRenderingMode = PdfSignatureAppearance.RenderingMode.NAME_AND_DESCRIPTION
            End With

            '############ SIGNING THE DOCUMENT
            MakeSignature.SignDetached(pdfStamper.SignatureAppearance, pks, certs, Nothing, Nothing, Nothing, 0, CryptoStandard.CMS)
            reader.Close()
            reader.Dispose()
            pdfStamper.Close()          'MUST, OR CORRUPTED.
            pdfStamper.Dispose()
            fs.Close()
            fs.Dispose()

            ' The source is replaced only after the reader, stamper and stream are closed, so the
            ' temporary file is complete and the source is no longer held open.
            ' The copy overwrites the source, so a failed copy leaves the original in place.
            If use_temp_file = True Then
                System.IO.File.Copy(temp_file, m_source_file, True)
                System.IO.File.Delete(temp_file)
                ' From here on, temp_file names the signed document that is opened below.
                temp_file = m_source_file
            End If
            ' The signed document is complete, so the handler below, which deletes a partial
            ' output, must no longer name it.
            Dim signed_file     As String = temp_file
            temp_file = ""
            
            If m_prompt_for_open = False Then
                MsgBox("The document was successfully signed.", MsgBoxStyle.Information, MSG_TITLE)
            ElseIf m_prompt_for_open = True Then
                If MsgBox("The document was successfully signed." + vbCrLf + "Open it now?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, MSG_TITLE) = MsgBoxResult.Yes Then
                    ' Opens the file with the viewer Windows associates with .pdf.
                    System.Diagnostics.Process.Start(signed_file)
                End If
            End If
        Else
            MsgBox("The provided document was not signed. Please try again." + vbCrLf + "Reason  = User Cancelled.", MsgBoxStyle.Exclamation, MSG_TITLE)
        End If
        ' Keeps the success path from running the cleanup below.
        Exit Sub
#End Region


    ERR_HANDLER:
        MsgBox("Failed to sign the document. Please try again." + vbCrLf + "Details = " + Err.Description, MsgBoxStyle.Critical, MSG_TITLE)
        ' Releases the reader, stamper and stream in that order, then deletes the partial output.
        If Not reader Is Nothing Then
            reader.Close()
            reader.Dispose()
        End If

        If Not pdfStamper Is Nothing Then
            pdfStamper.Close()
            pdfStamper.Dispose()
        End If

        If Not fs Is Nothing Then
            fs.Close()
            fs.Dispose()
        End If

        If temp_file <> "" Then
            System.IO.File.Delete(temp_file)
        End If
    End Sub

    '##########################################################################################################
    '# procedure 	: *
    '# parameters 	: *
    '# description	: The function enables parsing of arguments passed by command-line to the
    '#				  application.
    '# created		: 05/05/2011
    '# updates		:
    '##########################################################################################################
    Private Sub parse_args()
        On Error GoTo ERR_HANDLER
        Dim param() As String = Environment.GetCommandLineArgs()
        ' Element 0 is the executable, so a length of 1 means no arguments were given.
        If param.Length = 1 Then GoTo ERR_HANDLER

        Dim index As Int32
        Dim arg As String
        ' Each flag takes the next token as its value. A flag given last raises an index error,
        ' and the handler then clears every setting.
        For index = 1 To param.GetUpperBound(0)
            arg = param(index).Trim.ToLower

            If arg = "-s" Then
                m_source_file = param(index + 1)
            ElseIf arg = "-o" Then
                m_output_file = param(index + 1)
            ElseIf arg = "-a" Then
                ' Any value other than "no_prompt" (in any case) keeps the prompt.
                m_prompt_for_open = Not (param(index + 1).Trim.ToLower = "no_prompt")
            ElseIf arg = "-llx" Then
                ' Val reads the leading number with "." as the decimal point, so "36.5pt" gives
                ' 36.5 and text gives 0.
                m_llx = CSng(Val(param(index + 1)))
            ElseIf arg = "-lly" Then
                m_lly = CSng(Val(param(index + 1)))
            ElseIf arg = "-urx" Then
                m_urx = CSng(Val(param(index + 1)))
            ElseIf arg = "-ury" Then
                m_ury = CSng(Val(param(index + 1)))
            End If
        Next

        '######## VERIFY IF ALL THE PARAMETERS ARE SUPPLIED CORRECTLY.
        If m_source_file <> "" Then
            ' A name with no dot yields the whole name as its extension, so it fails this check.
            If getFileExtension(m_source_file).ToLower <> "pdf" Then GoTo ERR_HANDLER
            If Not System.IO.File.Exists(m_source_file) Then GoTo ERR_HANDLER
        End If

        If m_output_file <> "" Then
            If getFileExtension(m_output_file).ToLower <> "pdf" Then GoTo ERR_HANDLER
            ' The existing output is removed here, before any certificate is chosen, unless it is
            ' the source itself, which is then signed in place.
            If m_output_file.Trim.ToLower <> m_source_file.Trim.ToLower Then System.IO.File.Delete(m_output_file)
        End If

        Exit Sub
    ERR_HANDLER:
        ' Clearing the source makes the Load handler exit without signing. The prompt setting is
        ' left as parsed.
        m_source_file = ""
        m_output_file = ""
        m_llx = 0
        m_lly = 0
        m_urx = 0
        m_ury = 0

        Exit Sub
    End Sub

    '##########################################################################################################
    '# procedure 	: *
    '# parameters 	: filename as String
    '# description	: The function extracts the absolute path from a file path.
    '#				
    '# created		: 05/05/2011
    '# updates		:
    '##########################################################################################################
    Private Function getFileAbsolutePath(ByVal filename As String) As String
        ' Returns the folder with its trailing backslash, so "C:\docs\a.pdf" gives "C:\docs\". A
        ' name with no backslash has no folder and gives "", the working directory.
        On Error GoTo ERR_HANDLER
        Dim index As Int32 = -1

        Dim i As Int32
        For i = filename.Length To 1 Step -1
            If Mid(filename, i, 1) = "\" Then
                index = i
                Exit For
            End If
        Next

        If index = -1 Then
            Return ""
        Else
            Return Strings.Left(filename, index)
        End If

ERR_HANDLER:
        Return filename
    End Function

    '##########################################################################################################
    '# procedure 	: *
    '# parameters 	: filename as String
    '# description	: The function extracts the file extension from a filename string.
    '#				  If no extension found, the original string is returned.
    '# created		: 05/05/2011
    '# updates		:
    '##########################################################################################################
    Private Function getFileExtension(ByVal filename As String) As String
        ' The last dot wins, so "a.b.pdf" gives "pdf". Mid is 1-based, hence index + 1.
        On Error GoTo ERR_HANDLER
        Dim index As Int32 = -1

        Dim i As Int32
        For i = filename.Length To 1 Step -1
            If Mid(filename, i, 1) = "." Then
                index = i
                Exit For
            End If
        Next

        If index = -1 Then
            Return filename
        Else
            Return Mid(filename, index + 1)
        End If

ERR_HANDLER:
        Return ""
    End Function
End Class
