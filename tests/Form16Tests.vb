Imports System.IO

<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class Form16Tests
    ''' <summary>
    ''' Opens the Form 16 wizard from the main window and takes it, as a user would, to the summary (stage 10) with
    ''' signing off and both folders set to a new folder (or left at their defaults), and prepares stage 11.
    ''' </summary>
    Private Shared Function ToSummary(ByVal window As Start.MainWindow, ByVal turbo As Boolean, Optional ByVal with12BA As Boolean = True, Optional ByVal useDefaultFolders As Boolean = False) As CytaTra.Dallalin_Form16
        ' The first Next leaves the signing stage, which moves straight to the folder stage
        ' because signing is off. Five more clicks reach the summary.
        Dim wizard = window.OpenForm16()
        wizard.CheckDSC.Checked = False
        wizard.Check12BA.Checked = with12BA
        wizard.ButtonNext.PerformClick()
        If Not useDefaultFolders Then
            wizard.tbSourceFolder.Text = NewFolder()
            ' Source and destination share one folder, so callers find every written certificate
            ' in one place.
            wizard.tbDestFolder.Text = wizard.tbSourceFolder.Text
        End If
        For i = 1 To 5
            wizard.ButtonNext.PerformClick()
        Next
        wizard.chkTurbo.Checked = turbo
        ' ProcessGrid builds the per-employee grid that the run in stage 11 works through.
        wizard.ProcessGrid()
        Return wizard
    End Function

    <Test>
    Public Sub DefaultFoldersAndTheForm12BATextNameTheHostsDeductor()
        ' A fresh program folder holds no saved options, so the wizard has to fall back to its
        ' default folders.
        UseAFreshProgramFolder()
        Using window = OpenMainWindow(), answers As New MessageBoxAnswerer
            Dim wizard = ToSummary(window, False, useDefaultFolders:=True)
            StringAssert.EndsWith("do hereby declare on behalf of SAMPLE TRADERS PVT LTD", wizard.txt12BAText1.Text)
            RunDoWork(wizard)
            ' The default path is built from the root, the year, the deductor's name in title case
            ' and an Unsigned subfolder. Each file is named after the employee number with the PAN
            ' in brackets. The failure message lists every file on the drive.
            Assert.That(File.Exists("C:/Dallalin/Form16/2010/Sample Traders Pvt Ltd/Unsigned/E1[AAAPM1111A].pdf"), [Is].True, String.Join(", ", Directory.GetFiles("C:", "*", SearchOption.AllDirectories)))
        End Using
    End Sub

    <Test>
    Public Sub NormalRunWritesEachEmployeesForm16WithTheAmountInWords()
        Using window = OpenMainWindow(), answers As New MessageBoxAnswerer
            Dim wizard = ToSummary(window, False)
            Dim folder = wizard.tbSourceFolder.Text
            ' Stage 11 (Finish) builds this pattern from the attachment folder, prefix and suffix.
            CytaTra.ModuleMain.PDFAttach = Path.Combine(HostFolder, "attachments") & "\Investment_<EmpNo>.txt"
            RunDoWork(wizard)
            ' PDFAttach is shared state and is reset so later runs embed nothing.
            CytaTra.ModuleMain.PDFAttach = ""
            Dim files = Directory.GetFiles(folder, "*.pdf").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
            ' The names are sorted so the assertion does not depend on the order in which the file
            ' system lists them.
            Assert.That(files, [Is].EqualTo({"E1[AAAPM1111A].pdf", "E2[BBBPD2222B].pdf", "E3[CCCPJ3333C].pdf"}))
            Dim text = PdfText(Path.Combine(folder, files(2)))
            StringAssert.Contains("{F16.Employee_Serial_Number}='E3'", text)
            ' Line feeds are turned into spaces because the extracted text wraps the amount in
            ' words across lines.
            StringAssert.Contains("Rs. 2345678 (RUPEES TWENTY THREE LAKH FORTY FIVE THOUSAND SIX HUNDRED SEVENTY EIGHT ONLY)", text.Replace(vbLf, " "))
            StringAssert.Contains("Unregistered Version", text)
            Assert.That(wizard.Dallalin_Output.Rows.Count, [Is].EqualTo(3))
            ' The first employee gets the matching investment file embedded. The second gets none,
            ' yet its certificate is still written.
            StringAssert.Contains("Investment_E1.txt", PdfAttachments(Path.Combine(folder, files(0))))
            StringAssert.Contains("0 embedded files", PdfAttachments(Path.Combine(folder, files(1))))
        End Using
    End Sub

    <Test>
    Public Sub TurboRunSplitsTheBatchIntoEachEmployeesPages()
        Using window = OpenMainWindow(), answers As New MessageBoxAnswerer
            Dim wizard = ToSummary(window, True)
            Dim folder = wizard.tbSourceFolder.Text
            RunDoWork(wizard)
            Dim files = Directory.GetFiles(folder, "*.pdf").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
            Assert.That(files, [Is].EqualTo({"E1[AAAPM1111A].pdf", "E2[BBBPD2222B].pdf", "E3[CCCPJ3333C].pdf"}))
            Dim first = PdfText(Path.Combine(folder, files(0)))
            Dim second = PdfText(Path.Combine(folder, files(1)))
            ' The extractor ends each page with a form feed, character 12, so the number of
            ' separators equals the page count.
            Assert.That(first.Split(ChrW(12)).Length - 1, [Is].EqualTo(6), "five pages and the 80G page")
            StringAssert.Contains("Employee_Serial_Number: E1", first)
            StringAssert.Contains("section 80G", first)
            Assert.That(second.Split(ChrW(12)).Length - 1, [Is].EqualTo(5))
            StringAssert.Contains("Employee_Serial_Number: E2", second)
            ' No text from the first employee's pages may spill into the second employee's split
            ' file.
            StringAssert.DoesNotContain("E1", second)
        End Using
    End Sub

    <Test>
    Public Sub TurboRunRecordsEachEmployeesOwnFileWhateverTheOrderOfTheRows()
        Dim host = NewFolder()
        Dim data = IO.File.ReadAllText(Path.Combine(HostFolder, "form16.xml"))
        ' Each F16 record is taken whole, with Singleline so the lazy match can cross line breaks.
        Dim rows = Text.RegularExpressions.Regex.Matches(data, "<F16>.*?</F16>", Text.RegularExpressions.RegexOptions.Singleline).Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Value).ToList()
        ' The first two records are swapped through a placeholder. Replacing the first with the
        ' second directly would leave two copies of the second, and the third replace would have
        ' nothing to restore.
        data = data.Replace(rows(0), "<!--first-->").Replace(rows(1), rows(0)).Replace("<!--first-->", rows(1))
        IO.File.WriteAllText(Path.Combine(host, "form16.xml"), data)
        Using window = OpenMainWindow(host), answers As New MessageBoxAnswerer
            Dim wizard = ToSummary(window, True)
            RunDoWork(wizard)
            ' Backslashes become slashes so GetFileName strips the folder whatever separator the
            ' recorded path uses. Each EmpNo must still pair with its own file after the reorder.
            Assert.That(wizard.Dallalin_Output.Rows.Cast(Of DataRow).Select(Function(r) r("EmpNo").ToString() & " " & Path.GetFileName(r("PDFFilePath").ToString().Replace("\", "/"))),
                        [Is].EqualTo({"E1 E1[AAAPM1111A].pdf", "E2 E2[BBBPD2222B].pdf", "E3 E3[CCCPJ3333C].pdf"}))
        End Using
    End Sub

    <Test>
    Public Sub StageFourWithoutSigningShowsTheUnsignedFolder()
        Using window = OpenMainWindow(), answers As New MessageBoxAnswerer
            Dim wizard = window.OpenForm16()
            wizard.CheckDSC.Checked = False
            ' Next skips to stage 5 past stage 4; Back from there shows stage 4.
            wizard.ButtonNext.PerformClick()
            wizard.ButtonNext.PerformClick()
            wizard.ButtonBack.PerformClick()
            ' Showing stage 4 by going Back must pick the unsigned group, matching the unchecked
            ' signing box.
            Assert.That(wizard.GroupBox4.Visible, [Is].True)
            Assert.That(wizard.gbUnsigned.Visible, [Is].True)
            Assert.That(wizard.gbSigned.Visible, [Is].False)
        End Using
    End Sub

    <Test>
    Public Sub TurboRunWithTheAnnexureAloneCutsOnePageFewer()
        Using window = OpenMainWindow(), answers As New MessageBoxAnswerer
            ' Passing False turns Form 12BA off, so only the annexure pages remain.
            Dim wizard = ToSummary(window, True, False)
            Dim folder = wizard.tbSourceFolder.Text
            RunDoWork(wizard)
            Dim second = PdfText(Path.Combine(folder, "E2[BBBPD2222B].pdf"))
            ' Without 12BA the second employee's file drops from five pages to four.
            Assert.That(second.Split(ChrW(12)).Length - 1, [Is].EqualTo(4))
            StringAssert.Contains("Employee_Serial_Number: E2", second)
            StringAssert.Contains("Employee_Serial_Number: E3", PdfText(Path.Combine(folder, "E3[CCCPJ3333C].pdf")))
        End Using
    End Sub
End Class
