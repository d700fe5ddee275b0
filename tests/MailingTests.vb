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

    ''' <summary>A certificate file for each row, in the PDF_Filepath column that the mailing reads.</summary>
    Private Shared Function WithCertificates(ByVal table As DataTable, ByVal key As String) As DataTable
        Dim folder = NewFolder()
        Dim copy = table.Copy()
        copy.Columns.Add("PDF_Filepath")
        For Each row As DataRow In copy.Rows
            row("PDF_Filepath") = Path.Combine(folder, row(key).ToString() & ".pdf")
            File.WriteAllText(row("PDF_Filepath").ToString(), "certificate of " & row(key).ToString())
        Next
        Return copy
    End Function

    Private Shared Function SentMessages(ByVal outbox As String) As List(Of String)
        Return Directory.GetDirectories(outbox).Select(Function(d) String.Join("|", Directory.GetFiles(d).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)) & "|" & File.ReadAllText(Path.Combine(d, "message.txt"))).ToList()
    End Function

    Private Shared Function ThreeDeductees() As DataTable
        Dim host As New DataSet
        host.ReadXml(Path.Combine(HostFolder, "deductees.xml"))
        Dim table = host.Tables("Deductee").Clone()
        For Each row As DataRow In host.Tables("Deductee").Select("PID IN ('1', '3', '5')", "PID")
            table.ImportRow(row)
        Next
        Return WithCertificates(table, "PID")
    End Function

    <Test>
    Public Sub Form16AIsMailedToEachDeducteeThroughTheMailClientWithTheExtraFiles()
        Dim extra = Path.Combine(NewFolder(), "TDS rates.txt")
        File.WriteAllText(extra, "rates")
        Using answers As New MessageBoxAnswerer(DialogResult.Yes), window = OpenMainWindow(Sub(w)
                                                                                                 w.Form16AMail.Dallalin_AllowMailing = True
                                                                                                 w.Form16AMail.Dallalin_Details = ThreeDeductees()
                                                                                             End Sub)
            Dim mail = window.Form16AMail
            mail.rbMSOutlook.Checked = True
            mail.ListBoxFileNames.Items.Add(extra)
            mail.OK_Button.PerformClick()
            Assert.That(mail.Dallalin_OutputTable.Rows.Cast(Of DataRow).Select(Function(r) r("Status")), [Is].EqualTo({"Success", "Success", "Success"}))
        End Using
        Dim sent = SentMessages(_outbox).OrderBy(Function(m) m).ToList()
        Assert.That(sent.Count, [Is].EqualTo(3))
        StringAssert.Contains("Attachments: 1.pdf, TDS rates.txt", sent(0))
        ' Unregistered, the system cannot be made live, so every mail goes to the sender's own address.
        Assert.That(sent, Has.All.Contains("To: test@company.example"))
        StringAssert.Contains("Dear Asha Rao,", sent(0))
        StringAssert.Contains("Attachments: 5.pdf, TDS rates.txt", sent(2))
        StringAssert.Contains("Dear Meera Iyer,", sent(2))
        StringAssert.Contains("Meera Iyer Mail Sent Successfully.", File.ReadAllText(Path.Combine(TestContext.CurrentContext.TestDirectory, "EmailSendLog.Log")))
    End Sub

    <Test>
    Public Sub Form16IsMailedToEachEmployeeThroughTheSmtpServerWithHisOwnFiles()
        Using server As New SmtpTestServer, answers As New MessageBoxAnswerer(DialogResult.Yes)
            Using window = OpenMainWindow(Sub(w)
                                              w.Form16Mail.Dallalin_AllowMailing = True
                                              w.Form16.Dallalin_EmpData = WithCertificates(w.Form16.Dallalin_EmpData, "EmpCode")
                                          End Sub)
                Dim mail = window.Form16Mail
                mail.rbSMTP.Checked = True
                mail.TxtIP.Text = "127.0.0.1"
                mail.TxtPort.Text = server.Port.ToString()
                mail.CheckBoxSMPTPServerCredentials.Checked = True
                mail.txtUserName.Text = "mailer"
                mail.txtPwd.Text = "secret"
                    mail.OK_Button.PerformClick()
            End Using
            Dim messages = server.Messages.OrderBy(Function(m) m.Data.IndexOf("E1.pdf") < 0).ThenBy(Function(m) m.Data.IndexOf("E2.pdf") < 0).ToList()
            Assert.That(messages.Count, [Is].EqualTo(3))
            Assert.That(messages.SelectMany(Function(m) m.Recipients).Distinct(), [Is].EqualTo({"test@company.example"}))
            Assert.That(messages.Select(Function(m) m.Login).Distinct(), [Is].EqualTo({"mailer"}))
            StringAssert.Contains("E1.pdf", messages(0).Data)
            StringAssert.Contains("Investment_E1.txt", messages(0).Data)
            StringAssert.Contains("E2.pdf", messages(1).Data)
            StringAssert.DoesNotContain("Investment_E1.txt", messages(1).Data)
        End Using
    End Sub

    <Test>
    Public Sub TestMailGoesToTheSendersPickupFolder()
        Dim pickup = Path.Combine(TestContext.CurrentContext.TestDirectory, "MailPickup")
        If Directory.Exists(pickup) Then Directory.Delete(pickup, True)
        Using answers As New MessageBoxAnswerer(DialogResult.OK), window = OpenMainWindow(Sub(w)
                                                                                               w.Form16AMail.Dallalin_AllowMailing = True
                                                                                               w.Form16AMail.Dallalin_Details = ThreeDeductees()
                                                                                           End Sub)
            Dim mail = window.Form16AMail
            mail.rbSMTP.Checked = True
            mail.CheckBoxSMPTPServerCredentials.Checked = False
            mail.btnTestSendMail.PerformClick()
            Assert.That(answers.Texts, Has.Some.StartsWith("Test mail(s) was sent to test@company.example"))
        End Using
        Dim eml = File.ReadAllText(Directory.GetFiles(pickup, "*.eml").Single())
        StringAssert.Contains("To: ""Test Mail"" <test@company.example>", eml)
        StringAssert.Contains("1.pdf", eml)
    End Sub

    <Test>
    Public Sub MailingIsRefusedWithoutTheEntitlement()
        Using answers As New MessageBoxAnswerer(DialogResult.Yes), window = OpenMainWindow()
            window.Form16AMail.OK_Button.PerformClick()
            window.Form16Mail.btnTestSendMail.PerformClick()
            Assert.That(answers.Texts.Where(Function(t) t.StartsWith("Service not available for you.")).Count(), [Is].EqualTo(1))
            Assert.That(Directory.GetDirectories(_outbox), [Is].Empty)
        End Using
    End Sub
End Class
