' Working replacement for the old SB* PDF signing and encryption classes (SBPDF, SBPDFSecurity, SBX509,
' SBWinCertStorage, SBCustomCertStorage, SBUtils), which no registry serves. Only the members that the
' program calls are here. Certificates are .NET X509Certificate2 objects (from a PFX, PEM or DER file
' or from the current user's "MY" store); signing and password protection are done by PDFsharp.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf.Signatures

Namespace SBUtils
    Public Module __Global
        ''' <summary>Accepted and ignored: this replacement needs no key and grants nothing.</summary>
        Public Sub SetLicenseKey(key As Byte())
        End Sub

        Public Function BytesOfString(text As String) As Byte()
            Return System.Text.Encoding.UTF8.GetBytes(text)
        End Function
    End Module
End Namespace

Namespace SBX509
    Public Enum TSBCertFileFormat
        cfUnknown = 0
        cfDER = 1
        cfPEM = 2
        cfPFX = 3
    End Enum

    Public Class TName
        Public Property CommonName As String = ""
    End Class

    Public Class TElX509Certificate
        Implements IDisposable

        Friend Property Certificate As X509Certificate2

        ''' <summary>PEM is text; a DER certificate's body starts with a SEQUENCE, a PFX's with the version INTEGER.</summary>
        Public Shared Function DetectCertFileFormat(stream As Stream) As TSBCertFileFormat
            Dim data = ReadAll(stream)
            If Text.Encoding.ASCII.GetString(data).TrimStart().StartsWith("-----BEGIN") Then Return TSBCertFileFormat.cfPEM
            If data.Length < 4 OrElse data(0) <> &H30 Then Return TSBCertFileFormat.cfUnknown
            Dim body = 2 + If(data(1) > &H80, data(1) - &H80, 0)
            If body >= data.Length Then Return TSBCertFileFormat.cfUnknown
            If data(body) = &H2 Then Return TSBCertFileFormat.cfPFX
            If data(body) = &H30 Then Return TSBCertFileFormat.cfDER
            Return TSBCertFileFormat.cfUnknown
        End Function

        ''' <summary>
        ''' The count argument is ignored and the stream is read to its end, whereas SecureBlackbox
        ''' reads only count bytes when count is not zero.
        ''' </summary>
        Public Sub LoadFromStream(stream As Stream, count As Integer)
            Certificate = New X509Certificate2(ReadAll(stream))
        End Sub

        Public Sub LoadFromStreamPFX(stream As Stream, password As String, count As Integer)
            Certificate = New X509Certificate2(ReadAll(stream), password, X509KeyStorageFlags.Exportable)
        End Sub

        ''' <summary>A PEM file with the certificate and, for signing, its unencrypted RSA key (PKCS#1 or PKCS#8).</summary>
        Public Sub LoadFromStreamPEM(stream As Stream, password As String, count As Integer)
            Dim pem = Text.Encoding.ASCII.GetString(ReadAll(stream))
            Dim certificateDer = PemBlock(pem, "CERTIFICATE")
            If certificateDer Is Nothing Then Throw New CryptographicException("The PEM data holds no certificate.")
            Certificate = New X509Certificate2(certificateDer)
            Dim pkcs1 = PemBlock(pem, "RSA PRIVATE KEY")
            Dim pkcs8 = PemBlock(pem, "PRIVATE KEY")
            If pkcs1 Is Nothing AndAlso pkcs8 IsNot Nothing Then
                Dim r As New DerReader(pkcs8)
                r.Enter() : r.ReadInteger() : r.Skip()
                pkcs1 = r.ReadOctets()
            End If
            If pkcs1 IsNot Nothing Then
                Dim k As New DerReader(pkcs1)
                k.Enter() : k.ReadInteger()
                Dim p As New RSAParameters With {.Modulus = k.ReadInteger(), .Exponent = k.ReadInteger(), .D = k.ReadInteger(), .P = k.ReadInteger(), .Q = k.ReadInteger(), .DP = k.ReadInteger(), .DQ = k.ReadInteger(), .InverseQ = k.ReadInteger()}
                Dim n = p.Modulus.Length
                p.D = Pad(p.D, n) : p.P = Pad(p.P, n \ 2) : p.Q = Pad(p.Q, n \ 2) : p.DP = Pad(p.DP, n \ 2) : p.DQ = Pad(p.DQ, n \ 2) : p.InverseQ = Pad(p.InverseQ, n \ 2)
                Dim key As New RSACryptoServiceProvider
                key.ImportParameters(p)
                Certificate = Certificate.CopyWithPrivateKey(New MinimalRsa(key))
            End If
        End Sub

        Public ReadOnly Property SerialNumber As Byte()
            Get
                Dim s = Certificate.GetSerialNumber()
                Array.Reverse(s)
                Return s
            End Get
        End Property

        Public ReadOnly Property SubjectName As TName
            Get
                Return New TName With {.CommonName = Certificate.GetNameInfo(X509NameType.SimpleName, False)}
            End Get
        End Property

        Public ReadOnly Property IssuerName As TName
            Get
                Return New TName With {.CommonName = Certificate.GetNameInfo(X509NameType.SimpleName, True)}
            End Get
        End Property

        Public ReadOnly Property ValidFrom As Date
            Get
                Return Certificate.NotBefore
            End Get
        End Property

        Public ReadOnly Property ValidTo As Date
            Get
                Return Certificate.NotAfter
            End Get
        End Property

        ''' <summary>
        ''' With copyPrivateKey True the target gets this very X509Certificate2 object rather than a
        ''' copy, so both wrappers share one certificate and key; SecureBlackbox's Clone fills
        ''' target with an independent copy.
        ''' </summary>
        Public Sub Clone(target As TElX509Certificate, copyPrivateKey As Boolean)
            target.Certificate = If(copyPrivateKey, Certificate, New X509Certificate2(Certificate.RawData))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Certificate = Nothing
        End Sub

        Private Shared Function ReadAll(stream As Stream) As Byte()
            Using m As New MemoryStream
                stream.CopyTo(m)
                Return m.ToArray()
            End Using
        End Function

        Private Shared Function PemBlock(pem As String, label As String) As Byte()
            Dim head = "-----BEGIN " & label & "-----"
            Dim start = pem.IndexOf(head, StringComparison.Ordinal)
            If start < 0 Then Return Nothing
            start += head.Length
            Dim finish = pem.IndexOf("-----END " & label & "-----", start, StringComparison.Ordinal)
            Return Convert.FromBase64String(pem.Substring(start, finish - start).Replace(vbCr, "").Replace(vbLf, "").Trim())
        End Function

        Private Shared Function Pad(value As Byte(), length As Integer) As Byte()
            If value.Length >= length Then Return value
            Dim r(length - 1) As Byte
            Buffer.BlockCopy(value, 0, r, length - value.Length, value.Length)
            Return r
        End Function

        ''' <summary>
        ''' An RSA key that exports its numbers without leading zero bytes. Mono's certificates (BoringSSL
        ''' underneath) drop a private key whose numbers come with leading zeros, as the framework's RSA
        ''' exports them when a number is shorter than its field.
        ''' </summary>
        Private Class MinimalRsa
            Inherits RSA
            Private ReadOnly _key As RSA
            Sub New(key As RSA)
                _key = key
                KeySizeValue = key.KeySize
            End Sub
            Private Shared Function Trim(value As Byte()) As Byte()
                If value Is Nothing Then Return Nothing
                Dim i = 0
                Do While i < value.Length - 1 AndAlso value(i) = 0
                    i += 1
                Loop
                Return value.Skip(i).ToArray()
            End Function
            Public Overrides Function ExportParameters(includePrivateParameters As Boolean) As RSAParameters
                Dim p = _key.ExportParameters(includePrivateParameters)
                p.Modulus = Trim(p.Modulus) : p.D = Trim(p.D) : p.P = Trim(p.P) : p.Q = Trim(p.Q)
                p.DP = Trim(p.DP) : p.DQ = Trim(p.DQ) : p.InverseQ = Trim(p.InverseQ)
                Return p
            End Function
            Public Overrides Sub ImportParameters(parameters As RSAParameters)
                _key.ImportParameters(parameters)
            End Sub
            Public Overrides Function SignHash(hash As Byte(), hashAlgorithm As HashAlgorithmName, padding As RSASignaturePadding) As Byte()
                Return _key.SignHash(hash, hashAlgorithm, padding)
            End Function
            Public Overrides Function VerifyHash(hash As Byte(), signature As Byte(), hashAlgorithm As HashAlgorithmName, padding As RSASignaturePadding) As Boolean
                Return _key.VerifyHash(hash, signature, hashAlgorithm, padding)
            End Function
            Public Overrides Function Encrypt(data As Byte(), padding As RSAEncryptionPadding) As Byte()
                Return _key.Encrypt(data, padding)
            End Function
            Public Overrides Function Decrypt(data As Byte(), padding As RSAEncryptionPadding) As Byte()
                Return _key.Decrypt(data, padding)
            End Function
            Protected Overrides Function HashData(data As Byte(), offset As Integer, count As Integer, hashAlgorithm As HashAlgorithmName) As Byte()
                Using h = IncrementalHash.CreateHash(hashAlgorithm)
                    h.AppendData(data, offset, count)
                    Return h.GetHashAndReset()
                End Using
            End Function
            Protected Overrides Function HashData(data As Stream, hashAlgorithm As HashAlgorithmName) As Byte()
                Using m As New MemoryStream
                    data.CopyTo(m)
                    Return HashData(m.ToArray(), 0, CInt(m.Length), hashAlgorithm)
                End Using
            End Function
        End Class

        ''' <summary>Reads the few DER elements of an RSA key.</summary>
        Private Class DerReader
            Private ReadOnly _data As Byte()
            Private _pos As Integer
            Sub New(data As Byte())
                _data = data
            End Sub
            Private Function Header() As Integer
                _pos += 1
                Dim len As Integer = _data(_pos) : _pos += 1
                If len > &H80 Then
                    Dim n = len - &H80 : len = 0
                    For i = 1 To n
                        len = len * 256 + _data(_pos) : _pos += 1
                    Next
                End If
                Return len
            End Function
            Sub Enter()
                Header()
            End Sub
            Sub Skip()
                Dim len = Header()
                _pos += len
            End Sub
            Function ReadOctets() As Byte()
                Dim len = Header()
                Dim r(len - 1) As Byte
                Buffer.BlockCopy(_data, _pos, r, 0, len)
                _pos += len
                Return r
            End Function
            Function ReadInteger() As Byte()
                Dim r = ReadOctets()
                Return If(r.Length > 1 AndAlso r(0) = 0, r.Skip(1).ToArray(), r)
            End Function
        End Class
    End Class
End Namespace

Namespace SBCustomCertStorage
    Public Class TElMemoryCertStorage
        Friend ReadOnly List As New List(Of SBX509.TElX509Certificate)
        Public Sub Clear()
            List.Clear()
        End Sub
        ''' <summary>
        ''' The caller's object itself is stored and copyPrivateKey is ignored, so later changes to
        ''' that certificate reach the storage; SecureBlackbox adds a copy and takes the private key
        ''' along only when copyPrivateKey is True.
        ''' </summary>
        Public Function Add(certificate As SBX509.TElX509Certificate, copyPrivateKey As Boolean) As Integer
            If certificate Is Nothing Then Throw New ArgumentNullException(NameOf(certificate))
            List.Add(certificate)
            Return List.Count - 1
        End Function
    End Class
End Namespace

Namespace SBWinCertStorage
    Public Class TElStringList
        Inherits List(Of String)
        Friend Event Changed()
        Private _updating As Integer
        Public Sub BeginUpdate()
            _updating += 1
        End Sub
        Public Sub EndUpdate()
            _updating -= 1
            If _updating = 0 Then RaiseEvent Changed()
        End Sub
    End Class

    ''' <summary>The certificates of the current user's system stores named in SystemStores.</summary>
    Public Class TElWinCertStorage
        Public ReadOnly Property SystemStores As New TElStringList
        Private ReadOnly _certificates As New List(Of SBX509.TElX509Certificate)

        Public Sub New()
            AddHandler SystemStores.Changed, AddressOf Reload
        End Sub

        Private Sub Reload()
            _certificates.Clear()
            For Each name In SystemStores
                ' Windows names the personal store "MY" in any case; Mono keeps it as StoreName.My and tells names apart by case.
                Dim store As New X509Store(If(String.Equals(name, "MY", StringComparison.OrdinalIgnoreCase), StoreName.My.ToString(), name), StoreLocation.CurrentUser)
                store.Open(OpenFlags.ReadOnly)
                For Each c In store.Certificates
                    _certificates.Add(New SBX509.TElX509Certificate With {.Certificate = c})
                Next
                store.Close()
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _certificates.Count
            End Get
        End Property

        Public ReadOnly Property Certificates(index As Integer) As SBX509.TElX509Certificate
            Get
                Return _certificates(index)
            End Get
        End Property
    End Class
End Namespace

Namespace SBPDFSecurity
    Public Enum TSBPDFPublicKeySignatureType
        pstX509RSASHA1 = 0
        pstPKCS7SHA1 = 1
    End Enum

    Public Class TElPDFSecurityHandler
        ''' <summary>
        ''' SignAndEncrypt never reads EncryptMetadata or the algorithm and key-length settings
        ''' below, so PDFsharp's own defaults decide the cipher; SecureBlackbox encrypts with the
        ''' values set here.
        ''' </summary>
        Public Property EncryptMetadata As Boolean
        Public Property StreamEncryptionAlgorithm As Integer
        Public Property StringEncryptionAlgorithm As Integer
        Public Property StreamEncryptionKeyBits As Integer
        Public Property StringEncryptionKeyBits As Integer
    End Class

    Public Class TElPDFPermissions
        Public Property HighQualityPrint As Boolean
        Public Property LowQualityPrint As Boolean
        Public Property Annotations As Boolean
        Public Property Modify As Boolean
        Public Property Assemble As Boolean
        Public Property Extract As Boolean
        ''' <summary>
        ''' ExtractAcc is never passed on to PDFsharp in SignAndEncrypt, so it has no effect here,
        ''' unlike SecureBlackbox, where it governs extraction for accessibility.
        ''' </summary>
        Public Property ExtractAcc As Boolean
        Public Property FillInForms As Boolean
        Public Sub EnableAll()
            HighQualityPrint = True : LowQualityPrint = True : Annotations = True : Modify = True
            Assemble = True : Extract = True : ExtractAcc = True : FillInForms = True
        End Sub
    End Class

    Public Class TElPDFPasswordSecurityHandler
        Inherits TElPDFSecurityHandler
        Public Property UserPassword As String = ""
        Public Property OwnerPassword As String = ""
        Public ReadOnly Property Permissions As New TElPDFPermissions
    End Class

    Public Class TElPDFPublicKeySecurityHandler
        Inherits TElPDFSecurityHandler
        Public Property SignatureType As TSBPDFPublicKeySignatureType
        Public Property CertStorage As SBCustomCertStorage.TElMemoryCertStorage
        Public Property CustomName As String = ""
    End Class
End Namespace

Namespace SBPDF
    Public Enum TSBPDFWidgetBackgroundStyle
        pbsDefault = 0
        pbsNoBackground = 1
        pbsCustom = 2
    End Enum

    Public Class TElPDFImage
        Public Property Width As Integer
        Public Property Height As Integer
    End Class

    Public Class TElPDFSignatureWidgetProps
        Public Property Print As Boolean
        Public Property ShowOnAllPages As Boolean
        Public Property AutoSize As Boolean = True
        Public Property AutoFontSize As Boolean = True
        Public Property NoView As Boolean
        Public Property ToggleNoView As Boolean
        Public Property AutoPos As Boolean = True
        Public Property OffsetX As Integer
        Public Property OffsetY As Integer
        Public Property Width As Integer = 200
        Public Property Height As Integer = 50
        Public Property TitleFontSize As Integer
        Public Property SectionTextFontSize As Integer
        Public Property SectionTitleFontSize As Integer
        Public Property BackgroundStyle As TSBPDFWidgetBackgroundStyle
        Public ReadOnly Property Background As New TElPDFImage
    End Class

    Public Class TElPDFSignature
        Public Property Handler As SBPDFSecurity.TElPDFPublicKeySecurityHandler
        Public Property SigningTime As Date
        Public Property Reason As String = ""
        Public Property Invisible As Boolean
        Public ReadOnly Property WidgetProps As New TElPDFSignatureWidgetProps
    End Class

    ''' <summary>
    ''' Open reads the PDF from the stream; SignAndEncrypt applies the password handler and the signature
    ''' (PDFsharp, RSA with SHA-256) and keeps the result; Close(True) writes it back into the stream.
    ''' </summary>
    Public Class TElPDFDocument
        Implements IDisposable

        Private _stream As Stream
        Private _source As Byte()
        Private _result As Byte()
        Private ReadOnly _signatures As New List(Of TElPDFSignature)
        Public Property EncryptionHandler As SBPDFSecurity.TElPDFSecurityHandler

        Public Sub Open(stream As Stream)
            _stream = stream
            Using m As New MemoryStream
                stream.Position = 0
                stream.CopyTo(m)
                _source = m.ToArray()
            End Using
            _signatures.Clear()
            _result = Nothing
            EncryptionHandler = Nothing
        End Sub

        Public ReadOnly Property Encrypted As Boolean
            Get
                ' True whenever the raw bytes hold the text /Encrypt anywhere, even outside the
                ' trailer, while SecureBlackbox reports whether the parsed document is encrypted.
                Return Text.Encoding.ASCII.GetString(_source).Contains("/Encrypt")
            End Get
        End Property

        Public ReadOnly Property PageInfoCount As Integer
            Get
                Using doc = PdfReader.Open(New MemoryStream(_source), PdfDocumentOpenMode.Import)
                    Return doc.PageCount
                End Using
            End Get
        End Property

        Public Function AddSignature() As Integer
            _signatures.Add(New TElPDFSignature)
            Return _signatures.Count - 1
        End Function

        Public ReadOnly Property Signatures(index As Integer) As TElPDFSignature
            Get
                Return _signatures(index)
            End Get
        End Property

        Public Sub SignAndEncrypt()
            If _source Is Nothing Then Throw New InvalidOperationException("No document is open.")
            PdfFonts.Register()
            Using doc = PdfReader.Open(New MemoryStream(_source), PdfDocumentOpenMode.Modify)
                Dim pwd = TryCast(EncryptionHandler, SBPDFSecurity.TElPDFPasswordSecurityHandler)
                If pwd IsNot Nothing Then
                    Dim s = doc.SecuritySettings
                    If pwd.UserPassword <> "" Then s.UserPassword = pwd.UserPassword
                    s.OwnerPassword = pwd.OwnerPassword
                    s.PermitFullQualityPrint = pwd.Permissions.HighQualityPrint
                    s.PermitPrint = pwd.Permissions.LowQualityPrint
                    s.PermitAnnotations = pwd.Permissions.Annotations
                    s.PermitModifyDocument = pwd.Permissions.Modify
                    s.PermitAssembleDocument = pwd.Permissions.Assemble
                    s.PermitExtractContent = pwd.Permissions.Extract
                    s.PermitFormsFill = pwd.Permissions.FillInForms
                End If
                For Each sig In _signatures
                    Dim storage = If(sig.Handler Is Nothing, Nothing, sig.Handler.CertStorage)
                    If storage Is Nothing OrElse storage.List.Count = 0 Then Throw New CryptographicException("No signing certificate was given.")
                    Dim cert = storage.List(0).Certificate
                    If Not cert.HasPrivateKey Then Throw New CryptographicException("The certificate has no private key.")
                    Dim w = sig.WidgetProps
                    ' Only the first page gets the signature, and of the widget settings only
                    ' Invisible, NoView, OffsetX, OffsetY, Width and Height are used;
                    ' ShowOnAllPages, AutoPos, AutoSize, Print and the font and background
                    ' settings are ignored, though SecureBlackbox applies them.
                    Dim page = doc.Pages(0)
                    Dim options As New DigitalSignatureOptions With {
                        .Reason = sig.Reason,
                        .ContactInfo = cert.GetNameInfo(X509NameType.SimpleName, False),
                        .Location = "",
                        .AppName = "TDS certificates",
                        .PageIndex = 0,
                        .Rectangle = If(sig.Invisible OrElse w.NoView, New XRect(0, 0, 0, 0), New XRect(w.OffsetX, page.Height.Point - w.OffsetY - w.Height, w.Width, w.Height))}
                    ' Every signature uses SHA-256 whatever the handler's SignatureType, and
                    ' SigningTime and CustomName are never read; SecureBlackbox signs with SHA-1
                    ' for both pstX509RSASHA1 and pstPKCS7SHA1.
                    DigitalSignatureHandler.ForDocument(doc, New PdfSharpDefaultSigner(cert, PdfMessageDigestType.SHA256), options)
                Next
                Using m As New MemoryStream
                    doc.Save(m, False)
                    _result = m.ToArray()
                End Using
            End Using
        End Sub

        ''' <summary>With save True the signed result replaces the stream's content.</summary>
        Public Sub Close(save As Boolean)
            If save AndAlso _result IsNot Nothing Then
                _stream.Position = 0
                _stream.SetLength(0)
                _stream.Write(_result, 0, _result.Length)
                _stream.Flush()
            End If
            _source = Nothing
            _result = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close(False)
        End Sub
    End Class
End Namespace
