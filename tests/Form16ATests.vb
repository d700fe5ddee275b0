Imports System.IO

<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class Form16ATests
    <Test>
    Public Sub WizardWritesOneUnregisteredCertificatePerDeducteeAndSection()
        Using window = OpenMainWindow()
            Dim wizard = window.Form16A
            Dim folder = NewFolder()
            wizard.ButtonNext.PerformClick()
            wizard.ButtonNext.PerformClick()
            wizard.tbDestFolder.Text = folder
            wizard.ProcessGrid()
            RunDoWork(wizard)
            Dim files = Directory.GetFiles(folder, "*.pdf", SearchOption.AllDirectories).Select(Function(f) f.Substring(folder.Length + 1)).OrderBy(Function(f) f).ToArray()
            Assert.That(files, [Is].EqualTo({"194C - Contractors/1_[AAAPR1234A]_101.pdf", "194C - Contractors/4_[BBBPS5678B]_102.pdf", "194H - Commission/5_[CCCPI9012C]_103.pdf", "194J - Professional fees/3_[BBBPS5678B]_102.pdf"}))
            Dim text = PdfText(Path.Combine(folder, files(0)))
            StringAssert.Contains("{Payment.Internal_Identifier}='101' and {Payment.TDS_Section}='194C - Contractors'", text)
            StringAssert.Contains("Unregistered Version" & vbLf & "Certificate Number: 1/194C/101/1", text)
            Assert.That(wizard.Dallalin_Get_Dedutee_Certificate_Details.Rows.Count, [Is].EqualTo(4))
        End Using
    End Sub
End Class
