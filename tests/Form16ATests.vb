Imports System.IO

''' <summary>
''' Runs the fixture's tests on a single-threaded-apartment thread, which Windows Forms windows and
''' controls need.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class Form16ATests
    <Test>
    Public Sub WizardWritesOneUnregisteredCertificatePerDeducteeAndSection()
        Using window = OpenMainWindow()
            Dim wizard = Run(window)
            Dim folder = wizard.tbDestFolder.Text
            ' Paths are made relative by cutting off the folder and the separator after it, then
            ' sorted so the file system's listing order does not matter.
            Dim files = Directory.GetFiles(folder, "*.pdf", SearchOption.AllDirectories).Select(Function(f) f.Substring(folder.Length + 1)).OrderBy(Function(f) f).ToArray()
            ' Four files for the five payments that the record-wise test writes one by one, since
            ' here a deductee's payments under one section share one certificate.
            Assert.That(files, [Is].EqualTo({"194C - Contractors/1_[AAAPR1234A]_101.pdf", "194C - Contractors/4_[BBBPS5678B]_102.pdf", "194H - Commission/5_[CCCPI9012C]_103.pdf", "194J - Professional fees/3_[BBBPS5678B]_102.pdf"}))
            Dim text = PdfText(Path.Combine(folder, files(0)))
            StringAssert.Contains("{Payment.Internal_Identifier}='101' and {Payment.TDS_Section}='194C - Contractors'", text)
            ' The extracted text puts the unregistered notice and the certificate number
            ' 1/194C/101/1 on consecutive lines, hence the vbLf.
            StringAssert.Contains("Unregistered Version" & vbLf & "Certificate Number: 1/194C/101/1", text)
            Assert.That(wizard.Dallalin_Get_Dedutee_Certificate_Details.Rows.Count, [Is].EqualTo(4))
        End Using
    End Sub

    ''' <summary>
    ''' Opens the Form 16A wizard from the main window and runs it from stage 1 to the end with the given settings,
    ''' into a new folder or, with useDefaultFolder, into the wizard's default folder; returns the wizard.
    ''' </summary>
    Friend Shared Function Run(ByVal window As Start.MainWindow, Optional ByVal setUp As Action(Of QuareVan.Dallalin_PDFGenerator) = Nothing, Optional ByVal useDefaultFolder As Boolean = False) As QuareVan.Dallalin_PDFGenerator
        Dim wizard = window.OpenForm16A()
        ' setUp runs before the first Next click, so options chosen on the first stage are in
        ' effect when the wizard moves on.
        If setUp IsNot Nothing Then setUp(wizard)
        wizard.ButtonNext.PerformClick()
        wizard.ButtonNext.PerformClick()
        If Not useDefaultFolder Then wizard.tbDestFolder.Text = NewFolder()
        ' ProcessGrid and RunDoWork are called directly instead of Finish, whose worker closes the
        ' wizard window, so callers can still read the wizard's controls and grid.
        wizard.ProcessGrid()
        RunDoWork(wizard)
        Return wizard
    End Function

    <Test>
    Public Sub DefaultFolderIsTheHostFoldersDeductorAndTheHostsPeriodIsPrinted()
        Dim host = NewFolder()
        ' The copy changes the deductor name, QA0003 and 2010-03-31, so the asserts can tell that
        ' the folder, OW0003 and the period come from this host.
        IO.File.WriteAllText(Path.Combine(host, "deductees.xml"), IO.File.ReadAllText(Path.Combine(HostFolder, "deductees.xml")).Replace("<Name>Sample Traders</Name>", "<Name>Other Works</Name>").Replace("QA0003", "OW0003").Replace("2010-03-31", "2010-03-30"))
        UseAFreshProgramFolder()
        Using window = OpenMainWindow(host)
            Run(window, useDefaultFolder:=True)
        End Using
        ' The default folder is C:/Dallalin/Form16A/Signed, then the deductor's name, then the
        ' section.
        Dim file = "C:/Dallalin/Form16A/Signed/Other Works/194H - Commission/5_[CCCPI9012C]_103.pdf"
        ' On failure the message lists every PDF under C: to show where the files went.
        Assert.That(IO.File.Exists(file), [Is].True, String.Join(", ", Directory.GetFiles("C:", "*.pdf", SearchOption.AllDirectories)))
        Dim text = PdfText(file)
        StringAssert.Contains("OW0003", text)
        ' The period end 2010-03-30 is printed as month/day/year.
        StringAssert.Contains("03/30/2010", text)
    End Sub

    <Test>
    Public Sub RecordWiseRunNamesEachCertificateByPidAndLogsIt()
        Using window = OpenMainWindow()
            Dim folder = Run(window, Sub(w)
                                         ' chkRecord gives one file per payment, named by its PID
                                         ' alone.
                                         w.chkRecord.Checked = True
                                     End Sub).tbDestFolder.Text
            Assert.That(Directory.GetFiles(folder, "*.pdf", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f), [Is].EqualTo({"1.pdf", "2.pdf", "3.pdf", "4.pdf", "5.pdf"}))
            StringAssert.Contains("{Payment.PID}=4", PdfText(Path.Combine(folder, "194C - Contractors", "4.pdf")))
            Dim log As New DataSet
            log.ReadXml(Path.Combine(TestContext.CurrentContext.TestDirectory, "F16ACreationLog.xml"))
            Dim rows = log.Tables("F16ACreationLog").Rows
            Assert.That(rows.Count, [Is].EqualTo(5))
            ' The fifth row is PID 5, the 194H payment of identifier 103, whose number CERT/103/7
            ' also names its file in the certificate-number test.
            Assert.That(rows(4)("CertificateNumber"), [Is].EqualTo("CERT/103/7"))
            Assert.That(rows(4)("CertificatePath"), [Is].EqualTo(folder & "\194H - Commission\5.pdf"))
        End Using
    End Sub

    <Test>
    Public Sub CertificateNumberNamingUsesThePrefixAndTheGivenNumbers()
        Using window = OpenMainWindow()
            Dim folder = Run(window, Sub(w)
                                         w.cmbPdfname.Text = "Certificate Number"
                                         w.txtNarrateCertNo.Text = "TDS"
                                     End Sub).tbDestFolder.Text
            ' CERT/103/7 becomes CERT_103_7.pdf without the TDS prefix, while the other names join
            ' prefix, section, identifier and serial with underscores.
            Assert.That(Directory.GetFiles(folder, "*.pdf", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f),
                        [Is].EqualTo({"CERT_103_7.pdf", "TDS_194C - Contractors_101_1.pdf", "TDS_194C - Contractors_102_3.pdf", "TDS_194J - Professional fees_102_2.pdf"}))
        End Using
    End Sub

    <Test>
    Public Sub CertificateNumbersGoOnFromTheLastRunsSerialNumber()
        UseAFreshProgramFolder()
        Dim names As New List(Of String)
        Using answers As New MessageBoxAnswerer(DialogResult.No), window = OpenMainWindow()
            For attempt = 1 To 2
                Dim wizard = window.OpenForm16A()
                wizard.cmbPdfname.Text = "Certificate Number"
                wizard.txtNarrateCertNo.Text = "TDS"
                wizard.ButtonNext.PerformClick()
                wizard.ButtonNext.PerformClick()
                wizard.tbDestFolder.Text = NewFolder()
                ' Finish runs the wizard's own worker, which closes the window at the end.
                Dim wizardWindow = wizard.FindForm()
                wizard.ButtonNext.PerformClick()
                Dim until = Now.AddSeconds(60)
                ' DoEvents lets the worker's completion, which hides the window, reach the UI
                ' thread; after 60 seconds the loop gives up.
                Do While wizardWindow.Visible AndAlso Now < until
                    Application.DoEvents()
                    Threading.Thread.Sleep(20)
                Loop
                names.AddRange(Directory.GetFiles(wizard.tbDestFolder.Text, "TDS*.pdf", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(f)))
            Next
        End Using
        UseAFreshProgramFolder()
        ' Identifier 101 gets serial 1 in the first run and 5 in the second, so numbering does not
        ' restart at 1.
        Assert.That(names.Where(Function(n) n.Contains("_101_")), [Is].EqualTo({"TDS_194C - Contractors_101_1.pdf", "TDS_194C - Contractors_101_5.pdf"}))
    End Sub

    <Test>
    Public Sub OptionsChosenInTheWizardAreSavedAndReadBack()
        Using window = OpenMainWindow()
            Dim wizard = window.OpenForm16A()
            wizard.txtFooterName.Text = "ACME TRADERS"
            wizard.chkDuplicate.Checked = True
            wizard.chkShowLogo.Checked = False
            wizard.cmbPdfname.Text = "PAN"
            wizard.ButtonNext.PerformClick()
            wizard.ButtonNext.PerformClick()
            wizard = window.OpenForm16A()
            Assert.That(wizard.txtFooterName.Text, [Is].EqualTo("ACME TRADERS"))
            Assert.That(wizard.chkDuplicate.Checked, [Is].True)
            Assert.That(wizard.chkShowLogo.Checked, [Is].False)
            Assert.That(wizard.cmbPdfname.Text, [Is].EqualTo("PAN"))
            Assert.That(wizard.CheckDSC.Enabled, [Is].False, "signing stays off without the entitlement")
            ' Deletes the saved options so these choices do not carry into other tests.
            File.Delete(QuareVan.ModuleMain.gOptionsXMLPath)
        End Using
    End Sub
End Class
