Imports System.IO

<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SigningTests
    ''' <summary>Runs the Form 16A wizard with signing granted by this test, on a certificate file, with the PAN as password.</summary>
    Private Shared Function SignedRun(ByVal certFile As String, ByVal certPassword As String, Optional ByVal storeCertificate As String = "") As String
        Using window = OpenMainWindow(), answers As New MessageBoxAnswerer
            Dim wizard = window.OpenForm16A()
            ' The signing grant is set on the wizard before any signing stage is used.
            wizard.Dallalin_AllowSigning = True
            wizard.fillExistingOptions()
            Dim folder = NewFolder()
            wizard.CheckDSC.Checked = True
            wizard.ButtonNext.PerformClick()
            ' An empty store name selects signing from a certificate file. Otherwise the store
            ' list row whose first cell matches the name becomes the current cell, which selects
            ' that certificate.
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
            ' The password option makes each certificate open only with the payee's PAN.
            wizard.CheckBoxAddPassword.Checked = True
            wizard.ButtonNext.PerformClick()
            wizard.tbDestFolder.Text = folder
            wizard.ButtonNext.PerformClick()
            wizard.ProcessGrid()
            RunDoWork(wizard)
            ' The generation log is copied into the test output, when present, to explain a failed
            ' run.
            Dim log = Path.Combine(TestContext.CurrentContext.TestDirectory, "TDSCertificates_Generation.log")
            If File.Exists(log) Then TestContext.WriteLine(File.ReadAllText(log))
            Return folder
        End Using
    End Function

    <Test>
    Public Sub Form16AIsSignedWithThePfxCertificateAndOpensOnlyWithThePan()
        Dim folder = SignedRun(MakePfx("Test Signer PFX", "secret"), "secret")
        ' Certificates are grouped into one subfolder per section of deduction.
        Dim file = Path.Combine(folder, "194C - Contractors", "1_[AAAPR1234A]_101.pdf")
        Dim sig = PdfSig(file, "AAAPR1234A")
        StringAssert.Contains("Test Signer PFX", sig)
        StringAssert.Contains("Signature is Valid", sig)
        ' Opening with any other password must fail, which shows up as an IOException from the
        ' extractor.
        Assert.Throws(Of IOException)(Sub() PdfText(file, "WRONGPAN"))
        StringAssert.Contains("This certificate is digitally signed.", PdfText(file, "AAAPR1234A"))
    End Sub

    <Test>
    Public Sub Form16AIsSignedWithAPemCertificate()
        ' The PEM file carries no password, so an empty one is passed.
        Dim folder = SignedRun(MakePem("Test Signer PEM"), "")
        StringAssert.Contains("Signer Certificate Common Name: Test Signer PEM", PdfSig(Path.Combine(folder, "194H - Commission", "5_[CCCPI9012C]_103.pdf"), "CCCPI9012C"))
    End Sub

    <Test>
    Public Sub Form16AIsSignedWithACertificateOfTheUsersStore()
        ' The store certificate exists only inside this Using block.
        Using signer As New StoreCertificate("Test Signer Store")
            Dim folder = SignedRun("", "", "Test Signer Store")
            Dim sig = PdfSig(Path.Combine(folder, "194J - Professional fees", "3_[BBBPS5678B]_102.pdf"), "BBBPS5678B")
            StringAssert.Contains("Signer Certificate Common Name: Test Signer Store", sig)
            StringAssert.Contains("Signature is Valid", sig)
        End Using
    End Sub

    <Test>
    Public Sub Form16IsSignedInTheDefaultFoldersAndOpensOnlyWithTheChosenColumn()
        UseAFreshProgramFolder()
        Using signer As New StoreCertificate("Form16 Signer"), answers As New MessageBoxAnswerer
            Using window = OpenMainWindow()
                Dim wizard = window.OpenForm16()
                wizard.CheckDSC.Checked = True
                wizard.ButtonNext.PerformClick()
                Dim row = wizard.DGCertList.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells(0).Value) = "Form16 Signer")
                wizard.DGCertList.CurrentCell = row.Cells(0)
                wizard.ButtonNext.PerformClick()
                wizard.CheckBoxAddPassword.Checked = True
                ' Choosing the Date of Birth column makes each file open with the employee's
                ' date-of-birth value instead of the PAN.
                wizard.cmbPwd.Text = "Date of Birth"
                wizard.ButtonNext.PerformClick()
                ' Clicking Next until the button reads Finish avoids depending on how many stages
                ' follow.
                Do While wizard.ButtonNext.Text <> "Finish"
                    wizard.ButtonNext.PerformClick()
                Loop
                wizard.chkTurbo.Checked = False
                wizard.ProcessGrid()
                RunDoWork(wizard)
                Dim file = Path.Combine(wizard.tbDestFolder.Text, "E2[BBBPD2222B].pdf")
                StringAssert.Contains("Signer Certificate Common Name: Form16 Signer", PdfSig(file, "02021985"), String.Join(" / ", answers.Texts))
                ' The PAN no longer opens the file once another column is chosen as the password.
                Assert.Throws(Of IOException)(Sub() PdfText(file, "BBBPD2222B"))
                StringAssert.Contains("Unregistered Version | Digitally Signed", PdfText(file, "02021985"))
            End Using
        End Using
    End Sub
End Class
