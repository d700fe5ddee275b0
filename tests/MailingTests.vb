Imports System.IO

<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class MailingTests
    Private _outbox As String

    <SetUp>
    Public Sub UseAnOutbox()
        _outbox = NewFolder()
        Environment.SetEnvironmentVariable("OUTLOOK_OUTBOX", _outbox)
    End Sub

    <TearDown>
    Public Sub DropTheOutbox()
        Environment.SetEnvironmentVariable("OUTLOOK_OUTBOX", Nothing)
    End Sub

    ''' <summary>Writes a stand-in certificate at each employee's PDF_Filepath that has none, where a Form 16 run with the default folders writes it.</summary>
    Private Shared Sub WriteEmployeesCertificates()
        Dim host As New DataSet
        host.ReadXml(Path.Combine(HostFolder, "form16.xml"))
        For Each row As DataRow In host.Tables("Employee").Rows
            Dim file = row("PDF_Filepath").ToString()
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            If Not IO.File.Exists(file) Then IO.File.WriteAllText(file, "Form 16 of " & row("EmpName").ToString())
        Next
    End Sub

    Private Shared Function SentMessages(ByVal outbox As String) As List(Of String)
        Return Directory.GetDirectories(outbox).Select(Function(d) String.Join("|", Directory.GetFiles(d).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)) & "|" & File.ReadAllText(Path.Combine(d, "message.txt"))).ToList()
    End Function

    <Test>
    Public Sub Form16AIsMailedAfterARunWithTheDefaultFolderThroughTheMailClientWithTheExtraFiles()
        Dim extra = Path.Combine(NewFolder(), "TDS rates.txt")
        File.WriteAllText(extra, "rates")
        UseAFreshProgramFolder()
        Using answers As New MessageBoxAnswerer(DialogResult.Yes), window = OpenMainWindow()
            Form16ATests.Run(window, useDefaultFolder:=True)
            WhileOpen(Of QuareVan.DallalinEmailControl)(AddressOf window.OpenForm16AMail,
                Sub(mail)
                    mail.Dallalin_AllowMailing = True
                    mail.rbMSOutlook.Checked = True
                    mail.ListBoxFileNames.Items.Add(extra)
                    mail.OK_Button.PerformClick()
                    Assert.That(mail.Dallalin_OutputTable.Rows.Cast(Of DataRow).Select(Function(r) r("Status")), [Is].EqualTo({"Success", "Success", "Success", "Success", "Success"}))
                End Sub)
            Assert.That(window.Visible, [Is].True, "the mailing closes its own window alone")
        End Using
        Dim sent = SentMessages(_outbox).OrderBy(Function(m) m).ToList()
        Assert.That(sent.Count, [Is].EqualTo(5))
        ' Unregistered, the system cannot be made live, so every mail goes to the sender's own address.
        Assert.That(sent, Has.All.Contains("To: test@company.example"))
        StringAssert.Contains("Attachments: 1_[AAAPR1234A]_101.pdf, TDS rates.txt", sent(0))
        StringAssert.Contains("Dear Asha Rao,", sent(0))
        StringAssert.Contains("Attachments: 5_[CCCPI9012C]_103.pdf, TDS rates.txt", sent(4))
        StringAssert.Contains("Dear Meera Iyer,", sent(4))
        StringAssert.Contains("Meera Iyer Mail Sent Successfully.", File.ReadAllText(Path.Combine(TestContext.CurrentContext.TestDirectory, "EmailSendLog.Log")))
    End Sub

    <Test>
    Public Sub Form16IsMailedToEachEmployeeThroughTheSmtpServerWithHisOwnFiles()
        WriteEmployeesCertificates()
        Using server As New SmtpTestServer, answers As New MessageBoxAnswerer(DialogResult.Yes)
            Using window = OpenMainWindow()
                WhileOpen(Of CytaTra.DallalinEmailControl)(AddressOf window.OpenForm16Mail,
                    Sub(mail)
                        mail.Dallalin_AllowMailing = True
                        mail.rbSMTP.Checked = True
                        mail.TxtIP.Text = "127.0.0.1"
                        mail.TxtPort.Text = server.Port.ToString()
                        mail.CheckBoxSMPTPServerCredentials.Checked = True
                        mail.txtUserName.Text = "mailer"
                        mail.txtPwd.Text = "secret"
                        mail.OK_Button.PerformClick()
                    End Sub)
            End Using
            Dim messages = server.Messages.OrderBy(Function(m) m.Data.IndexOf("E1[AAAPM1111A].pdf") < 0).ThenBy(Function(m) m.Data.IndexOf("E2[BBBPD2222B].pdf") < 0).ToList()
            Assert.That(messages.Count, [Is].EqualTo(3))
            Assert.That(messages.SelectMany(Function(m) m.Recipients).Distinct(), [Is].EqualTo({"test@company.example"}))
            Assert.That(messages.Select(Function(m) m.Login).Distinct(), [Is].EqualTo({"mailer"}))
            StringAssert.Contains("E1[AAAPM1111A].pdf", messages(0).Data)
            StringAssert.Contains("Investment_E1.txt", messages(0).Data)
            StringAssert.Contains("E2[BBBPD2222B].pdf", messages(1).Data)
            StringAssert.DoesNotContain("Investment_E1.txt", messages(1).Data)
        End Using
    End Sub

    <Test>
    Public Sub Form16TestMailCarriesTheFirstEmployeesCertificateToTheSendersPickupFolder()
        Dim pickup = Path.Combine(TestContext.CurrentContext.TestDirectory, "MailPickup")
        If Directory.Exists(pickup) Then Directory.Delete(pickup, True)
        WriteEmployeesCertificates()
        Using answers As New MessageBoxAnswerer(DialogResult.OK), window = OpenMainWindow()
            WhileOpen(Of CytaTra.DallalinEmailControl)(AddressOf window.OpenForm16Mail,
                Sub(mail)
                    mail.Dallalin_AllowMailing = True
                    mail.CheckBoxSMPTPServerCredentials.Checked = False
                    mail.rbSMTP.Checked = True
                    mail.btnTestSendMail.PerformClick()
                End Sub)
            Assert.That(answers.Texts, Has.Some.StartsWith("Test mail(s) was sent to test@company.example"))
        End Using
        Dim eml = File.ReadAllText(Directory.GetFiles(pickup, "*.eml").Single())
        StringAssert.Contains("To: ""Test Mail"" <test@company.example>", eml)
        StringAssert.Contains("E1[AAAPM1111A].pdf", eml)
        StringAssert.Contains("Dear Anil Mehta,", eml)
    End Sub

    <Test>
    Public Sub MailingIsRefusedWithoutTheEntitlement()
        Using answers As New MessageBoxAnswerer(DialogResult.Yes), window = OpenMainWindow()
            WhileOpen(Of QuareVan.DallalinEmailControl)(AddressOf window.OpenForm16AMail, Sub(mail) mail.OK_Button.PerformClick())
            WhileOpen(Of CytaTra.DallalinEmailControl)(AddressOf window.OpenForm16Mail, Sub(mail) mail.btnTestSendMail.PerformClick())
            Assert.That(answers.Texts, Has.Some.StartsWith("Service not available for you."))
            Assert.That(Directory.GetDirectories(_outbox), [Is].Empty)
        End Using
    End Sub
End Class
