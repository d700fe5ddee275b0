Imports System.IO

<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SigningTests
    ''' <summary>Runs the Form 16A wizard with signing granted by this test, on a certificate file, with the PAN as password.</summary>
    Private Shared Function SignedRun(ByVal certFile As String, ByVal certPassword As String, Optional ByVal storeCertificate As String = "") As String
        Using window = OpenMainWindow(Sub(w) w.Form16A.Dallalin_AllowSigning = True), answers As New MessageBoxAnswerer
            Dim wizard = window.Form16A
            Dim folder = NewFolder()
            wizard.CheckDSC.Checked = True
            wizard.ButtonNext.PerformClick()
            If storeCertificate = "" Then
                wizard.rbUseCertFile.Checked = True
                wizard.tbCert.Text = certFile
                wizard.tbCertPassword.Text = certPassword
            Else
                wizard.rbUseSystemCert.Checked = True
                Dim row = wizard.DGCertList.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells(0).Value) = storeCertificate)
                wizard.DGCertList.CurrentCell = row.Cells(0)
            End If
            wizard.ButtonNext.PerformClick()
            wizard.CheckBoxAddPassword.Checked = True
            wizard.ButtonNext.PerformClick()
            wizard.tbDestFolder.Text = folder
            wizard.ButtonNext.PerformClick()
            wizard.ProcessGrid()
            RunDoWork(wizard)
            Return folder
        End Using
    End Function

    <Test>
    Public Sub Form16AIsSignedWithThePfxCertificateAndOpensOnlyWithThePan()
        Dim folder = SignedRun(MakePfx("Test Signer PFX", "secret"), "secret")
        Dim file = Path.Combine(folder, "194C - Contractors", "1_[AAAPR1234A]_101.pdf")
        Dim sig = PdfSig(file, "AAAPR1234A")
        StringAssert.Contains("Test Signer PFX", sig)
        StringAssert.Contains("Signature is Valid", sig)
        Assert.Throws(Of IOException)(Sub() PdfText(file, "WRONGPAN"))
        StringAssert.Contains("This certificate is digitally signed.", PdfText(file, "AAAPR1234A"))
    End Sub

    <Test>
    Public Sub Form16AIsSignedWithACertificateOfTheUsersStore()
        Dim cert As New Security.Cryptography.X509Certificates.X509Certificate2(MakePfx("Test Signer Store", "pw"), "pw", Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable Or Security.Cryptography.X509Certificates.X509KeyStorageFlags.PersistKeySet)
        Dim store As New Security.Cryptography.X509Certificates.X509Store("MY", Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
        ' Mono's store keeps only the certificate (certs/MY/tbp-HASH.cer); reading it back, Mono takes
        ' the private key from the key container named HASH: the upper-case hex digest, by the
        ' signature's hash algorithm, of the certificate's to-be-signed part. The key is put there first.
        Dim tbs = New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(cert.RawData).GetTbsCertificate()
        Dim hash = BitConverter.ToString(Security.Cryptography.SHA256.Create().ComputeHash(tbs)).Replace("-", "")
        Dim key As New Security.Cryptography.RSACryptoServiceProvider(New Security.Cryptography.CspParameters With {.KeyContainerName = hash})
        key.ImportParameters(CType(cert.PrivateKey, Security.Cryptography.RSA).ExportParameters(True))
        key.PersistKeyInCsp = True
        store.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadWrite)
        store.Add(cert)
        Try
            Dim folder = SignedRun("", "", "Test Signer Store")
            Dim sig = PdfSig(Path.Combine(folder, "194J - Professional fees", "3_[BBBPS5678B]_102.pdf"), "BBBPS5678B")
            StringAssert.Contains("Signer Certificate Common Name: Test Signer Store", sig)
            StringAssert.Contains("Signature is Valid", sig)
        Finally
            store.Remove(cert)
            store.Close()
            key.PersistKeyInCsp = False
            key.Clear()
        End Try
    End Sub
End Class
