' Stand-in for the part of iTextSharp 5 that frm_dsc.vb calls, since no registry here serves that
' library. Only the members frm_dsc.vb uses. The signing itself is handed on to PDFsharp, with the
' detached CMS built by BouncyCastle and the RSA step done by X509Certificate2Signature.
Imports System.Collections.Generic
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading.Tasks
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.Pkcs
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Crypto
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf.Signatures

Namespace iTextSharp.text

    ''' <summary>A box given by its lower-left and upper-right corners, in PDF points.</summary>
    Public Class Rectangle
        Friend ReadOnly Llx, Lly, Urx, Ury As Single

        Public Sub New(ByVal llx As Single, ByVal lly As Single, ByVal urx As Single, ByVal ury As Single)
            Me.Llx = llx : Me.Lly = lly : Me.Urx = urx : Me.Ury = ury
        End Sub
    End Class

End Namespace

Namespace iTextSharp.text.pdf

    Public Class PdfReader
        Friend ReadOnly Document As PdfSharp.Pdf.PdfDocument

        Public Sub New(ByVal filename As String)
            Document = PdfSharp.Pdf.IO.PdfReader.Open(filename, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)
        End Sub

        Public ReadOnly Property NumberOfPages() As Integer
            Get
                Return Document.PageCount
            End Get
        End Property

        Public Sub Close()
            Document.Close()
        End Sub

        Public Sub Dispose()
            Document.Dispose()
        End Sub
    End Class

    Public Class PdfStamper
        Private ReadOnly m_appearance As PdfSignatureAppearance

        Private Sub New(ByVal appearance As PdfSignatureAppearance)
            m_appearance = appearance
        End Sub

        ''' <summary>The signed document is written to os when MakeSignature signs it.</summary>
        Public Shared Function CreateSignature(ByVal reader As PdfReader, ByVal os As Stream, ByVal pdfVersion As Char) As PdfStamper
            ' pdfVersion is ignored here, while iTextSharp sets the output's PDF version from it
            ' and keeps the source's version for the null character.
            Return New PdfStamper(New PdfSignatureAppearance(reader, os))
        End Function

        Public ReadOnly Property SignatureAppearance() As PdfSignatureAppearance
            Get
                Return m_appearance
            End Get
        End Property

        ''' <summary>As in iTextSharp, closing again once signing has closed the output does nothing.</summary>
        Public Sub Close()
            If m_appearance.Output.CanWrite Then m_appearance.Output.Flush()
        End Sub

        ''' <summary>
        ''' Empty here, while iTextSharp's PdfStamper.Dispose closes the stamper as Close does.
        ''' </summary>
        Public Sub Dispose()
        End Sub
    End Class

    Public Class PdfSignatureAppearance
        Public Enum RenderingMode
            DESCRIPTION
            NAME_AND_DESCRIPTION
            GRAPHIC_AND_DESCRIPTION
            GRAPHIC
        End Enum

        Friend ReadOnly Reader As PdfReader
        Friend ReadOnly Output As Stream
        Friend Box As New iTextSharp.text.Rectangle(0, 0, 0, 0)
        Friend Page As Integer = 1

        Friend Sub New(ByVal reader As PdfReader, ByVal output As Stream)
            Me.Reader = reader
            Me.Output = output
        End Sub

        ''' <summary>PDFsharp's own appearance shows the signer's name and the description.</summary>
        Public Property SignatureRenderingMode() As RenderingMode

        ''' <summary>PDFsharp names the field itself (Signature1).</summary>
        Public Sub SetVisibleSignature(ByVal pageRect As iTextSharp.text.Rectangle, ByVal page As Integer, ByVal fieldName As String)
            Box = pageRect
            Me.Page = page
        End Sub
    End Class

End Namespace

Namespace iTextSharp.text.pdf.security

    Public NotInheritable Class DigestAlgorithms
        Public Const SHA256 As String = "SHA-256"
    End Class

    Public Enum CryptoStandard
        CMS
        CADES
    End Enum

    ''' <summary>Signs with the private key of a certificate from a Windows-style store.</summary>
    Public Class X509Certificate2Signature
        Friend ReadOnly Certificate As X509Certificate2
        Private ReadOnly m_hash As HashAlgorithmName

        Public Sub New(ByVal certificate As X509Certificate2, ByVal hashAlgorithm As String)
            Me.Certificate = certificate
            m_hash = New HashAlgorithmName(hashAlgorithm.Replace("-", ""))
        End Sub

        Public Function Sign(ByVal message() As Byte) As Byte()
            Return Certificate.GetRSAPrivateKey().SignData(message, m_hash, RSASignaturePadding.Pkcs1)
        End Function
    End Class

    Public NotInheritable Class MakeSignature

        ''' <summary>
        ''' Signs the document of the appearance with a detached CMS and writes it to the stamper's
        ''' stream. A box of no size gives an invisible signature.
        ''' </summary>
        Public Shared Sub SignDetached(ByVal sap As iTextSharp.text.pdf.PdfSignatureAppearance, ByVal externalSignature As X509Certificate2Signature,
                                       ByVal chain As ICollection(Of Org.BouncyCastle.X509.X509Certificate), ByVal crlList As Object,
                                       ByVal ocspClient As Object, ByVal tsaClient As Object, ByVal estimatedSize As Integer, ByVal sigtype As CryptoStandard)
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New BuiltInFontResolver()
            Dim box As iTextSharp.text.Rectangle = sap.Box
            Dim options As New DigitalSignatureOptions() With {
                .Rectangle = New XRect(box.Llx, box.Lly, box.Urx - box.Llx, box.Ury - box.Lly),
                .PageIndex = sap.Page - 1,
                .AppName = "ErpDSC"
            }
            ' A zero size becomes 8192, as in iTextSharp when no CRL, OCSP response or timestamp
            ' is added. crlList, ocspClient, tsaClient and sigtype are ignored here, while
            ' iTextSharp embeds what the first three supply and uses the ETSI.CAdES.detached
            ' subfilter for CADES.
            Dim signer As New CmsSigner(externalSignature, chain, If(estimatedSize = 0, 8192, estimatedSize))
            DigitalSignatureHandler.ForDocument(sap.Reader.Document, signer, options)
            sap.Reader.Document.Save(sap.Output)
        End Sub
    End Class

    ''' <summary>Builds the detached CMS over the byte ranges PDFsharp hands over.</summary>
    Friend Class CmsSigner
        Implements IDigitalSigner, ISignatureFactory

        Private ReadOnly m_signature As X509Certificate2Signature
        Private ReadOnly m_chain As ICollection(Of Org.BouncyCastle.X509.X509Certificate)
        Private ReadOnly m_size As Integer

        Public Sub New(ByVal signature As X509Certificate2Signature, ByVal chain As ICollection(Of Org.BouncyCastle.X509.X509Certificate), ByVal size As Integer)
            m_signature = signature
            m_chain = chain
            m_size = size
        End Sub

        Public ReadOnly Property CertificateName() As String Implements IDigitalSigner.CertificateName
            Get
                Return m_signature.Certificate.GetNameInfo(X509NameType.SimpleName, False)
            End Get
        End Property

        Public Function GetSignatureSizeAsync() As Task(Of Integer) Implements IDigitalSigner.GetSignatureSizeAsync
            Return Task.FromResult(m_size)
        End Function

        Public Function GetSignatureAsync(ByVal stream As Stream) As Task(Of Byte()) Implements IDigitalSigner.GetSignatureAsync
            Dim data As New MemoryStream()
            Dim buffer(81919) As Byte
            stream.Position = 0
            Dim read As Integer = stream.Read(buffer, 0, buffer.Length)
            While read > 0
                data.Write(buffer, 0, read)
                read = stream.Read(buffer, 0, buffer.Length)
            End While
            Dim generator As New CmsSignedDataGenerator()
            Dim certs As New List(Of Org.BouncyCastle.X509.X509Certificate)(m_chain)
            generator.AddSignerInfoGenerator(New SignerInfoGeneratorBuilder().Build(Me, certs(0)))
            For Each cert As Org.BouncyCastle.X509.X509Certificate In certs
                generator.AddCertificate(cert)
            Next
            Return Task.FromResult(generator.Generate(New CmsProcessableByteArray(data.ToArray()), False).GetEncoded())
        End Function

        Public ReadOnly Property AlgorithmDetails() As Object Implements ISignatureFactory.AlgorithmDetails
            Get
                Return New AlgorithmIdentifier(PkcsObjectIdentifiers.Sha256WithRsaEncryption, DerNull.Instance)
            End Get
        End Property

        Public Function CreateCalculator() As IStreamCalculator(Of IBlockResult) Implements ISignatureFactory.CreateCalculator
            Return New SigningCalculator(m_signature)
        End Function
    End Class

    ''' <summary>Collects the signed attributes and signs them through X509Certificate2Signature.</summary>
    Friend Class SigningCalculator
        Implements IStreamCalculator(Of IBlockResult)

        Private ReadOnly m_signature As X509Certificate2Signature
        Private ReadOnly m_data As New MemoryStream()

        Public Sub New(ByVal signature As X509Certificate2Signature)
            m_signature = signature
        End Sub

        Public ReadOnly Property Stream() As Stream Implements IStreamCalculator(Of IBlockResult).Stream
            Get
                Return m_data
            End Get
        End Property

        Public Function GetResult() As IBlockResult Implements IStreamCalculator(Of IBlockResult).GetResult
            Return New SimpleBlockResult(m_signature.Sign(m_data.ToArray()))
        End Function
    End Class

    ''' <summary>Serves the font that ships inside PDFsharp for every family, so no system font is needed.</summary>
    Friend Class BuiltInFontResolver
        Implements IFontResolver

        Public Function ResolveTypeface(ByVal familyName As String, ByVal isBold As Boolean, ByVal isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo("SegoeWP")
        End Function

        Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
            Return PdfSharp.WPFonts.FontDataHelper.SegoeWP
        End Function
    End Class

End Namespace
