Imports System.IO
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

''' <summary>Self-signed RSA test certificates made by the tests themselves.</summary>
Public Module Certificates
    ''' <summary>Writes a PFX file (with password) holding a new certificate for commonName and its key.</summary>
    Public Function MakePfx(ByVal commonName As String, ByVal password As String) As String
        Dim keys = NewKeys()
        Dim cert = NewCertificate(commonName, keys)
        Dim store = New Pkcs12StoreBuilder().Build()
        store.SetKeyEntry("signer", New AsymmetricKeyEntry(keys.Private), {New X509CertificateEntry(cert)})
        Dim file = Path.Combine(NewFolder(), commonName & ".pfx")
        Using s = System.IO.File.Create(file)
            store.Save(s, password.ToCharArray(), New SecureRandom())
        End Using
        Return file
    End Function

    ''' <summary>Writes a PEM file with a new certificate for commonName and its unencrypted RSA key.</summary>
    Public Function MakePem(ByVal commonName As String) As String
        Dim keys = NewKeys()
        Dim cert = NewCertificate(commonName, keys)
        Dim file = Path.Combine(NewFolder(), commonName & ".pem")
        Using w As New StreamWriter(file)
            Dim pem As New Org.BouncyCastle.OpenSsl.PemWriter(w)
            pem.WriteObject(cert)
            pem.WriteObject(keys.Private)
        End Using
        Return file
    End Function

    Private Function NewKeys() As AsymmetricCipherKeyPair
        Dim gen As New RsaKeyPairGenerator()
        gen.Init(New KeyGenerationParameters(New SecureRandom(), 2048))
        Return gen.GenerateKeyPair()
    End Function

    Private Function NewCertificate(ByVal commonName As String, ByVal keys As AsymmetricCipherKeyPair) As Org.BouncyCastle.X509.X509Certificate
        Dim gen As New X509V3CertificateGenerator()
        Dim name As New Org.BouncyCastle.Asn1.X509.X509Name("CN=" & commonName)
        gen.SetSerialNumber(BigInteger.ValueOf(DateTime.Now.Ticks))
        gen.SetIssuerDN(name)
        gen.SetSubjectDN(name)
        gen.SetNotBefore(DateTime.UtcNow.AddDays(-1))
        gen.SetNotAfter(DateTime.UtcNow.AddYears(1))
        gen.SetPublicKey(keys.Public)
        Return gen.Generate(New Asn1SignatureFactory("SHA256WITHRSA", keys.Private))
    End Function

    ''' <summary>A new certificate with its private key in the current user's personal store (Mono's StoreName.My, which certmgr fills) while in use.</summary>
    Public Class StoreCertificate
        Implements IDisposable
        Private ReadOnly _cert As Security.Cryptography.X509Certificates.X509Certificate2
        Private ReadOnly _key As Security.Cryptography.RSACryptoServiceProvider

        Public Sub New(ByVal commonName As String)
            ' Mono drops the private key of a stored certificate when one of the key's numbers is shorter than
            ' its field (it reaches BoringSSL with a leading zero), so the test takes a key without such a number.
            Do
                _cert = New Security.Cryptography.X509Certificates.X509Certificate2(MakePfx(commonName, "pw"), "pw", Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable)
                Dim p = CType(_cert.PrivateKey, Security.Cryptography.RSA).ExportParameters(True)
                If {p.D, p.P, p.Q, p.DP, p.DQ, p.InverseQ}.All(Function(n) n(0) <> 0) Then Exit Do
            Loop
            ' Mono's store keeps only the certificate (certs/My/tbp-HASH.cer); reading it back, Mono takes
            ' the private key from the key container named HASH: the upper-case hex digest, by the
            ' signature's hash algorithm, of the certificate's to-be-signed part. The key is put there first.
            Dim tbs = New X509CertificateParser().ReadCertificate(_cert.RawData).GetTbsCertificate()
            Dim hash = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(tbs)).Replace("-", "")
            _key = New Security.Cryptography.RSACryptoServiceProvider(New Security.Cryptography.CspParameters With {.KeyContainerName = hash})
            _key.ImportParameters(CType(_cert.PrivateKey, Security.Cryptography.RSA).ExportParameters(True))
            _key.PersistKeyInCsp = True
            ' Under MONO_IOMAP an empty folder that the Windows name "MY" left beside My takes the file meant for My.
            Dim windowsNamed = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "certs", "MY")
            If Directory.Exists(windowsNamed) AndAlso Not Directory.EnumerateFileSystemEntries(windowsNamed).Any() Then Directory.Delete(windowsNamed)
            Using store As New Security.Cryptography.X509Certificates.X509Store(Security.Cryptography.X509Certificates.StoreName.My, Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
                store.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadWrite)
                store.Add(_cert)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Using store As New Security.Cryptography.X509Certificates.X509Store(Security.Cryptography.X509Certificates.StoreName.My, Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
                store.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadWrite)
                store.Remove(_cert)
            End Using
            _key.PersistKeyInCsp = False
            _key.Clear()
        End Sub
    End Class

    ''' <summary>What poppler's pdfsig reports on a PDF's signatures.</summary>
    Public Function PdfSig(ByVal file As String, ByVal password As String) As String
        Dim info As New ProcessStartInfo("pdfsig", "-upw " & password & " """ & file & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(info)
            Dim text = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function
End Module
