Imports System.IO

''' <summary>
''' The tests drive Windows Forms wizards and message boxes, so NUnit runs every test in this
''' fixture on a single-threaded apartment thread.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class Form16RulesTests
    ''' <summary>
    ''' Each case pins one rule: a singular unit for one, Indian grouping, skipped empty groups and
    ''' paise. For example, 12345678 splits as 1 crore, 23 lakh, 45 thousand and 678. In 10005000
    ''' the lakh group is zero and produces no words. 1.239 gives Twenty Three paise, so the third
    ''' decimal is dropped rather than rounded.
    ''' </summary>
    <TestCase(0, "Rupees Zero Only")>
    <TestCase(1, "Rupee One Only")>
    <TestCase(12345678, "Rupees One Crore Twenty Three Lakh Forty Five Thousand Six Hundred Seventy Eight Only")>
    <TestCase(10005000, "Rupees One Crore Five Thousand Only")>
    <TestCase(12.5, "Rupees Twelve and Paise Fifty Only")>
    <TestCase(1.239, "Rupee One and Paise Twenty Three Only")>
    Public Sub NumToWordsReadsIndianAmounts(ByVal amount As Decimal, ByVal words As String)
        ' Runs of spaces are collapsed before comparing, so the test checks only the words and
        ' their order, not the spacing numtowords leaves between groups.
        Assert.That(System.Text.RegularExpressions.Regex.Replace(CytaTra.ModuleMain.numtowords(amount), " +", " "), [Is].EqualTo(words))
    End Sub

    <Test>
    Public Sub LoadOptionsWritesTheDefaultFileWithItsSchema()
        ' Removing the file makes Load_Options fall back to building and writing the default
        ' options.
        File.Delete(CytaTra.ModuleMain.gOptionsPath)
        ' An empty return string is taken as success; any other text is the error the call
        ' reports.
        Assert.That(CytaTra.ModuleMain.Load_Options(), [Is].Empty)
        Dim options = CytaTra.ModuleMain.gOptionsDt
        ' The column must come back typed as Boolean, not as text, which shows the schema is
        ' stored with the data.
        Assert.That(options.Columns("IsForm12BA").DataType, [Is].EqualTo(GetType(Boolean)))
        Assert.That(options.Rows(0)("IsSign"), [Is].True)
        Assert.That(options.Rows(0)("IsShareData"), [Is].True)
        Assert.That(options.Rows(0)("Form16TextHeader"), [Is].EqualTo("do hereby certify that a sum of "))
    End Sub

    <Test>
    Public Sub OptionsSavedByTheWizardAreReadBack()
        ' The wizard saves into the shared options table and file, and a freshly opened wizard
        ' must read the same value back.
        Using window = OpenMainWindow()
            Dim wizard = window.OpenForm16()
            wizard.txt80GSubject.Text = "PM Relief Fund"
            wizard.chkTurbo.Checked = False
            wizard.CheckBoxSharedata.Checked = False
            wizard.SaveOptions()
            Assert.That(window.OpenForm16().txt80GSubject.Text, [Is].EqualTo("PM Relief Fund"))
            ' SaveOptions also updates the in-memory table straight away, not only the file.
            Assert.That(CytaTra.ModuleMain.gOptionsDt.Rows(0)("IsShareData"), [Is].False)
        End Using
        ' The saved file would otherwise carry these unchecked options into later tests.
        File.Delete(CytaTra.ModuleMain.gOptionsPath)
    End Sub

    <Test>
    Public Sub EarlierModuleExportsThroughExportOptions()
        Dim pdf = Path.Combine(NewFolder(), "E2.pdf")
        ' The options table has to be loaded first, because the earlier module reuses the same
        ' table instead of reading its own.
        CytaTra.ModuleMain.Load_Options()
        GalmeLio.ModuleMain.gOptionsDt = CytaTra.ModuleMain.gOptionsDt
        GalmeLio.ModuleMain.gTotalTDSTotalTaxPaidOnPerquisite = "10050.50"
        GalmeLio.ModuleMain.report.Load(Path.Combine(TestContext.CurrentContext.TestDirectory, "data", "format", "NewForm16_2010.Sef"))
        ' Message boxes are answered automatically, and their texts become the failure message
        ' when generation reports an error.
        Using answers As New MessageBoxAnswerer
            Assert.That(GalmeLio.ModuleMain.GenerateForm16("E2", pdf), [Is].Empty, String.Join(" / ", answers.Texts))
        End Using
        ' The PDF text contains the report's record selection, which shows the export was filtered
        ' to this one employee.
        StringAssert.Contains("{F16.Employee_Serial_Number}='E2'", PdfText(pdf))
    End Sub
    <Test>
    Public Sub EarlierModuleSendsToTheGivenServerOverAnEncryptedLoginAndHandsBackTheLink()
        Dim certificate = Path.Combine(NewFolder(), "E1.pdf")
        File.WriteAllText(certificate, "Form 16 of Anil Mehta")
        ' The first send has no credentials and goes unencrypted. Setting the user name and
        ' password before the second send switches it to an encrypted login, which the order of
        ' recorded messages confirms.
        Using server As New SmtpTestServer
            Assert.That(GalmeLio.ModuleMain.sendSMTPMAil("accounts@company.example", "Accounts", "anil@example.com", "Anil Mehta", "Form 16", "Dear Anil", certificate, "127.0.0.1", server.Port.ToString()), [Is].True)
            GalmeLio.ModuleMain.gUserName = "mailer"
            GalmeLio.ModuleMain.gPwd = "secret"
            Assert.That(GalmeLio.ModuleMain.SendMailOneAttachment("accounts@company.example", "Accounts", "anil@example.com", "Anil Mehta", "Form 16", "Dear Anil", certificate, "127.0.0.1", server.Port.ToString()), [Is].True)
            Assert.That(server.Messages.Select(Function(m) m.Encrypted), [Is].EqualTo({False, True}))
            Assert.That(server.Messages(1).Login, [Is].EqualTo("mailer"))
        End Using
        Dim link As String = ""
        ' The link is returned through the ByRef argument; the Boolean result only reports
        ' success.
        Assert.That(GalmeLio.ModuleMain.CreatemyITreturnLink("E1", "E1^", link), [Is].True)
        StringAssert.StartsWith("http://www.efile.example/Default.aspx?RID=", link)
    End Sub
End Class
