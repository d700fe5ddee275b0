Imports System.IO

<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class MailingTests
    ''' <summary>
    ''' Each test gets a new outbox folder from the setup below.
    ''' </summary>
    Private _outbox As String

    <SetUp>
    Public Sub UseAnOutbox()
        _outbox = NewFolder()
        ' Sends through the mail client are expected to land in this folder, one subfolder per
        ' message holding message.txt and the attached files.
        Environment.SetEnvironmentVariable("OUTLOOK_OUTBOX", _outbox)
    End Sub

    <TearDown>
    Public Sub DropTheOutbox()
        ' Clearing the variable stops later fixtures from writing into this folder.
        Environment.SetEnvironmentVariable("OUTLOOK_OUTBOX", Nothing)
    End Sub

    ''' <summary>Writes a stand-in certificate at each employee's PDF_Filepath that has none, where a Form 16 run with the default folders writes it.</summary>
    Private Shared Sub WriteEmployeesCertificates()
        Dim host As New DataSet
        host.ReadXml(Path.Combine(HostFolder, "form16.xml"))
        ' Only missing files are written, so a certificate produced by an earlier run is kept as
        ' it is. The directory is created first so the write cannot fail on a missing folder.
        For Each row As DataRow In host.Tables("Employee").Rows
            Dim file = row("PDF_Filepath").ToString()
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            If Not IO.File.Exists(file) Then IO.File.WriteAllText(file, "Form 16 of " & row("EmpName").ToString())
        Next
    End Sub

    Private Shared Function SentMessages(ByVal outbox As String) As List(Of String)
        ' Each message becomes its sorted file names joined by bars, then the text of message.txt.
        ' Under the default culture order, digits sort before letters, so a certificate name such
        ' as 1_...pdf comes before message.txt, and the first bar-separated field is that
        ' certificate.
        Return Directory.GetDirectories(outbox).Select(Function(d) String.Join("|", Directory.GetFiles(d).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)) & "|" & File.ReadAllText(Path.Combine(d, "message.txt"))).ToList()
    End Function

    <Test>
    Public Sub Form16AIsMailedAfterARunWithTheDefaultFolderThroughTheMailClientWithTheExtraFiles()
        Dim extra = Path.Combine(NewFolder(), "TDS rates.txt")
        File.WriteAllText(extra, "rates")
        UseAFreshProgramFolder()
        ' Every confirmation prompt is answered Yes, so the mailing goes ahead without a user.
        Using answers As New MessageBoxAnswerer(DialogResult.Yes), window = OpenMainWindow()
            ' Certificates are generated first into the default folder, where the mailing then
            ' looks for them.
            Form16ATests.Run(window, useDefaultFolder:=True)
            WhileOpen(Of QuareVan.DallalinEmailControl)(AddressOf window.OpenForm16AMail,
                Sub(mail)
                    ' Mailing is granted here; without the grant the control refuses to send.
                    mail.Dallalin_AllowMailing = True
                    mail.rbMSOutlook.Checked = True
                    mail.ListBoxFileNames.Items.Add(extra)
                    mail.OK_Button.PerformClick()
                    ' The output table gets one Success row per certificate mail, five in all.
                    Assert.That(mail.Dallalin_OutputTable.Rows.Cast(Of DataRow).Select(Function(r) r("Status")), [Is].EqualTo({"Success", "Success", "Success", "Success", "Success"}))
                End Sub)
            ' Closing the mailing window must not close or hide the main window.
            Assert.That(window.Visible, [Is].True, "the mailing closes its own window alone")
        End Using
        ' The messages are sorted because folder enumeration order is not fixed. Entries start
        ' with the certificate name, so 1_ comes first and 5_ comes last.
        Dim sent = SentMessages(_outbox).OrderBy(Function(m) m).ToList()
        Assert.That(sent.Count, [Is].EqualTo(5))
        ' Unregistered, the system cannot be made live, so every mail goes to the sender's own address.
        Assert.That(sent, Has.All.Contains("To: test@company.example"))
        ' The extra file from the list box is attached next to the certificate in each mail.
        StringAssert.Contains("Attachments: 1_[AAAPR1234A]_101.pdf, TDS rates.txt", sent(0))
        StringAssert.Contains("Dear Asha Rao,", sent(0))
        StringAssert.Contains("Attachments: 5_[CCCPI9012C]_103.pdf, TDS rates.txt", sent(4))
        StringAssert.Contains("Dear Meera Iyer,", sent(4))
        ' Each successful send is also written to the send log next to the test binaries.
        StringAssert.Contains("Meera Iyer Mail Sent Successfully.", File.ReadAllText(Path.Combine(TestContext.CurrentContext.TestDirectory, "EmailSendLog.Log")))
    End Sub

    <Test>
    Public Sub Form16IsMailedToEachEmployeeThroughTheSmtpServerWithHisOwnFiles()
        ' The Form 16 mailing reads certificates from each employee's PDF_Filepath, so these files
        ' must exist first.
        WriteEmployeesCertificates()
        Using server As New SmtpTestServer, answers As New MessageBoxAnswerer(DialogResult.Yes)
            Using window = OpenMainWindow()
                ' The lambda lets one configuration run twice, first with a missing extra file and
                ' then without one.
                Dim mailing = Sub(extraFile As String)
                                  WhileOpen(Of CytaTra.DallalinEmailControl)(AddressOf window.OpenForm16Mail,
                                    Sub(mail)
                                        mail.Dallalin_AllowMailing = True
                                        mail.rbSMTP.Checked = True
                                        mail.TxtIP.Text = "127.0.0.1"
                                        mail.TxtPort.Text = server.Port.ToString()
                                        mail.CheckBoxSMPTPServerCredentials.Checked = True
                                        mail.txtUserName.Text = "mailer"
                                        mail.txtPwd.Text = "secret"
                                        ' Password sending plus separate mail means each employee
                                        ' gets two messages: the certificate and a password-only
                                        ' mail.
                                        mail.ChkSendPassword.Checked = True
                                        mail.rbSendInSeparateMail.Checked = True
                                        If extraFile <> "" Then mail.ListBoxFileNames.Items.Add(extraFile)
                                        mail.OK_Button.PerformClick()
                                    End Sub)
                              End Sub
                ' A certificate mail that fails leaves its employee failed, though the password mail went out.
                mailing(Path.Combine(NewFolder(), "missing.txt"))
                ' Statuses are cut at the first colon to drop the varying error detail. All three
                ' employees must be marked failed.
                Assert.That(CytaTra.ModuleMain.gUpdateTable.Rows.Cast(Of DataRow).Select(Function(r) r("Status").ToString().Split(":"c)(0)), [Is].EqualTo({"Failed, Error", "Failed, Error", "Failed, Error"}))
                ' Clearing the server's log limits the later checks to the second, successful run.
                server.Messages.Clear()
                mailing("")
            End Using
            Assert.That(server.Messages.Select(Function(m) m.Encrypted).Distinct(), [Is].EqualTo({True}), "the login goes over an encrypted connection")
            Dim passwordMails = server.Messages.Where(Function(m) m.Data.Contains("Please find the password for the document.")).ToList()
            Assert.That(passwordMails.Count, [Is].EqualTo(3))
            ' No password mail may carry an attachment part.
            Assert.That(passwordMails.Where(Function(m) m.Data.Contains("Content-Disposition: attachment")), [Is].Empty, "the password travels without the certificate")
            StringAssert.Contains("AAAPM1111A", passwordMails(0).Data)
            ' A Boolean sort key puts False before True. The mail containing the first certificate
            ' therefore sorts first and the second certificate's mail next, whatever the order of
            ' arrival.
            Dim messages = server.Messages.Except(passwordMails).OrderBy(Function(m) m.Data.IndexOf("E1[AAAPM1111A].pdf") < 0).ThenBy(Function(m) m.Data.IndexOf("E2[BBBPD2222B].pdf") < 0).ToList()
            Assert.That(messages.Count, [Is].EqualTo(3))
            ' Unregistered mailing redirects every recipient to the single test address.
            Assert.That(messages.SelectMany(Function(m) m.Recipients).Distinct(), [Is].EqualTo({"test@company.example"}))
            Assert.That(server.Messages.Select(Function(m) m.Login).Distinct(), [Is].EqualTo({"mailer"}))
            StringAssert.Contains("E1[AAAPM1111A].pdf", messages(0).Data)
            StringAssert.Contains("Investment_E1.txt", messages(0).Data)
            StringAssert.Contains("E2[BBBPD2222B].pdf", messages(1).Data)
            ' One employee's extra file must not be attached to another employee's mail.
            StringAssert.DoesNotContain("Investment_E1.txt", messages(1).Data)
            StringAssert.Contains("Dear Anil Mehta,", messages(0).Data)
            StringAssert.Contains("Dear Bina Desai,", messages(1).Data)
        End Using
    End Sub

    <Test>
    Public Sub Form16TestMailCarriesTheFirstEmployeesCertificateToTheGivenSmtpServer()
        Dim eml As String
        WriteEmployeesCertificates()
        ' The test-mail confirmation is answered OK, and its text is recorded for the check below.
        Using server As New SmtpTestServer, answers As New MessageBoxAnswerer(DialogResult.OK), window = OpenMainWindow()
            WhileOpen(Of CytaTra.DallalinEmailControl)(AddressOf window.OpenForm16Mail,
                Sub(mail)
                    mail.Dallalin_AllowMailing = True
                    ' Without credentials the test mail goes out without a login, so only one
                    ' message reaches the server.
                    mail.CheckBoxSMPTPServerCredentials.Checked = False
                    mail.rbSMTP.Checked = True
                    mail.TxtIP.Text = "127.0.0.1"
                    mail.TxtPort.Text = server.Port.ToString()
                    mail.btnTestSendMail.PerformClick()
                End Sub)
            Assert.That(answers.Texts, Has.Some.StartsWith("Test mail(s) was sent to test@company.example"))
            eml = server.Messages.Single().Data
        End Using
        ' The test mail is addressed to the test address under the display name Test Mail, not to
        ' the employee. It still carries the first employee's certificate and greeting.
        StringAssert.Contains("To: ""Test Mail"" <test@company.example>", eml)
        StringAssert.Contains("E1[AAAPM1111A].pdf", eml)
        StringAssert.Contains("Dear Anil Mehta,", eml)
    End Sub

    <Test>
    Public Sub Form16AMailingTakesEachPayeesOwnCertificateFromTheCreationLog()
        UseAFreshProgramFolder()
        Using answers As New MessageBoxAnswerer(DialogResult.Yes), window = OpenMainWindow()
            Form16ATests.Run(window)
            WhileOpen(Of QuareVan.DallalinEmailControl)(AddressOf window.OpenForm16AMail,
                Sub(mail)
                    ' The certificates are not at the host's paths, and a payee without one comes first.
                    Dim details = mail.Dallalin_Details.Copy()
                    ' The inserted row has a PID and identifier but no certificate, and its place
                    ' at the top checks that mailing goes on past it.
                    Dim unknown = details.NewRow()
                    unknown("PID") = 9 : unknown("Internal_Identifier") = "109" : unknown("Deductee_Name") = "Ravi Kumar"
                    details.Rows.InsertAt(unknown, 0)
                    ' The table is copied, changed and assigned back, so the control takes the
                    ' whole new table through its property.
                    mail.Dallalin_Details = details
                    mail.Dallalin_AllowMailing = True
                    mail.rbMSOutlook.Checked = True
                    mail.OK_Button.PerformClick()
                    ' The expected list has no row for the inserted identifier 109, so a payee
                    ' without a certificate is left out of the output.
                    Assert.That(mail.Dallalin_OutputTable.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString() & " " & r("Status").ToString()), [Is].EqualTo({"101 Success", "101 Success", "102 Success", "102 Success", "103 Success"}))
                End Sub)
        End Using
        Dim sent = SentMessages(_outbox)
        ' Each mail's certificate name comes from the first bar-separated field and must be the
        ' file the creation log recorded for that payee.
        Assert.That(sent.Where(Function(m) m.Contains("Dear Asha Rao,")).Select(Function(m) m.Split("|"c)(0)), [Is].EqualTo({"1_[AAAPR1234A]_101.pdf", "1_[AAAPR1234A]_101.pdf"}))
        Assert.That(sent.Single(Function(m) m.Contains("Dear Meera Iyer,")).Split("|"c)(0), [Is].EqualTo("5_[CCCPI9012C]_103.pdf"))
    End Sub

    <Test>
    Public Sub Form16AGoesToTheGivenSmtpServerWithThePasswordInAMailOfItsOwnOverAnEncryptedLogin()
        Dim html = Path.Combine(NewFolder(), "body.htm")
        ' The angle-bracket tag in the HTML body is expected to be replaced by each payee's name.
        File.WriteAllText(html, "<p>Certificate for <Deductee Name></p>")
        Dim missing = Path.Combine(NewFolder(), "missing.txt")
        UseAFreshProgramFolder()
        Using server As New SmtpTestServer, answers As New MessageBoxAnswerer(DialogResult.Yes), window = OpenMainWindow()
            Form16ATests.Run(window, useDefaultFolder:=True)
            WhileOpen(Of QuareVan.DallalinEmailControl)(AddressOf window.OpenForm16AMail,
                Sub(mail)
                    mail.Dallalin_AllowMailing = True
                    mail.rbSMTP.Checked = True
                    mail.TxtIP.Text = "127.0.0.1"
                    mail.TxtPort.Text = server.Port.ToString()
                    ' A test mail is sent before credentials are set, to check that it goes to the
                    ' server typed in the form.
                    mail.btnTestSendMail.PerformClick()
                End Sub)
            StringAssert.Contains("1_[AAAPR1234A]_101.pdf", server.Messages.Single().Data, "the test mail goes to the given server")
            ' The test mail is cleared so the counts below cover only the real mailing.
            server.Messages.Clear()
            Dim mailing = Sub(extraFile As String)
                              WhileOpen(Of QuareVan.DallalinEmailControl)(AddressOf window.OpenForm16AMail,
                                Sub(mail)
                                    mail.Dallalin_AllowMailing = True
                                    mail.CheckBoxSMPTPServerCredentials.Checked = True
                                    mail.TxtIP.Text = "127.0.0.1"
                                    mail.TxtPort.Text = server.Port.ToString()
                                    mail.txtUserName.Text = "mailer"
                                    mail.txtPwd.Text = "secret"
                                    mail.TextFileHTML.Text = html
                                    mail.ChkSendPassword.Checked = True
                                    mail.rbSendInSeparateMail.Checked = True
                                    If extraFile <> "" Then mail.ListBoxFileNames.Items.Add(extraFile)
                                    mail.OK_Button.PerformClick()
                                End Sub)
                          End Sub
            mailing("")
            Assert.That(QuareVan.ModuleMain.gUpdateTable.Rows.Cast(Of DataRow).Select(Function(r) r("Status")).Distinct(), [Is].EqualTo({"Success"}))
            ' Each message must be both encrypted and logged in as the configured user, so the
            ' pair is checked as one Boolean.
            Assert.That(server.Messages.Select(Function(m) m.Encrypted AndAlso m.Login = "mailer").Distinct(), [Is].EqualTo({True}), "the login goes over an encrypted connection")
            Dim passwordMails = server.Messages.Where(Function(m) m.Data.Contains("Please find the password for the document.")).ToList()
            ' Five password mails are expected, one for each certificate sent.
            Assert.That(passwordMails.Count, [Is].EqualTo(5))
            Assert.That(passwordMails.Where(Function(m) m.Data.Contains("Content-Disposition: attachment")), [Is].Empty, "the password travels without the certificate")
            StringAssert.Contains("AAAPR1234A", passwordMails(0).Data)
            ' The first certificate mail carries the HTML body with the payee's name filled in.
            StringAssert.Contains("Certificate for Asha Rao", server.Messages.Except(passwordMails).First().Data, "the HTML body is sent")
            ' A certificate mail that fails leaves its payee failed, though the password mail went out.
            mailing(missing)
            ' In the second run the missing extra file makes every payee fail.
            Assert.That(QuareVan.ModuleMain.gUpdateTable.Rows.Cast(Of DataRow).Select(Function(r) r("Status").ToString().Split(":"c)(0)).Distinct(), [Is].EqualTo({"Failed, Error"}))
        End Using
    End Sub

    <Test>
    Public Sub MailOptionsKeepTheBodyAsTypedAndMakeTheConfiguredCertificateFolder()
        Dim folder = Path.Combine(NewFolder(), "Signed")
        UseAFreshProgramFolder()
        Using answers As New MessageBoxAnswerer(DialogResult.Yes), window = OpenMainWindow()
            Dim wizard = window.OpenForm16A()
            wizard.tbDestFolder.Text = folder
            ' UpdateOptions is expected to create the destination folder as it saves it.
            wizard.UpdateOptions()
            wizard.FindForm().Close()
            WhileOpen(Of QuareVan.DallalinEmailControl)(AddressOf window.OpenForm16AMail,
                Sub(mail)
                    ' Quotes and angle brackets test that the body survives saving without being
                    ' escaped or altered.
                    mail.TxtEmailBody.Text = "Say ""hi"" to <Deductee Name>"
                    mail.SaveEmailOptions()
                End Sub)
            Assert.That(Directory.Exists(folder), [Is].True)
            ' Two reopen-and-save rounds check that saving a body read back from options does not
            ' change it again.
            For i = 1 To 2
                WhileOpen(Of QuareVan.DallalinEmailControl)(AddressOf window.OpenForm16AMail,
                    Sub(mail)
                        Assert.That(mail.TxtEmailBody.Text, [Is].EqualTo("Say ""hi"" to <Deductee Name>"))
                        mail.SaveEmailOptions()
                    End Sub)
            Next
            ' No prompt or error box may appear while options are saved.
            Assert.That(answers.Texts, [Is].Empty)
        End Using
        ' The folder is reset again so the saved options do not leak into other tests.
        UseAFreshProgramFolder()
    End Sub

    <Test>
    Public Sub MailingIsRefusedWithoutTheEntitlement()
        Using answers As New MessageBoxAnswerer(DialogResult.Yes), window = OpenMainWindow()
            ' Neither mailing is granted here, so both the send and the test send must be refused.
            WhileOpen(Of QuareVan.DallalinEmailControl)(AddressOf window.OpenForm16AMail, Sub(mail) mail.OK_Button.PerformClick())
            WhileOpen(Of CytaTra.DallalinEmailControl)(AddressOf window.OpenForm16Mail, Sub(mail) mail.btnTestSendMail.PerformClick())
            Assert.That(answers.Texts, Has.Some.StartsWith("Service not available for you."))
            ' The empty outbox shows that nothing reached the mail client.
            Assert.That(Directory.GetDirectories(_outbox), [Is].Empty)
        End Using
    End Sub
End Class
