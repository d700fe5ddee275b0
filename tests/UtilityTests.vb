Imports System.IO

<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class UtilityTests
    ''' <summary>
    ''' All columns are untyped, so values are strings. PIDs 1–3 share identifier 101, and PIDs 1
    ''' and 2 also share section 194C, so grouping by identifier and section yields three groups.
    ''' </summary>
    Private Shared Function Payments() As DataTable
        Dim t As New DataTable("Payment")
        For Each c In {"PID", "Internal_Identifier", "TDS_Section", "Deductee_Name"}
            t.Columns.Add(c)
        Next
        t.Rows.Add("1", "101", "194C", "Asha")
        t.Rows.Add("2", "101", "194C", "Asha again")
        t.Rows.Add("3", "101", "194J", "Asha")
        t.Rows.Add("4", "102", "194C", "Vikram")
        Return t
    End Function

    <Test>
    Public Sub SelectGroupByIntoKeepsTheFirstRowOfEachGroupWithTheListedColumns()
        ' The groups (101,194C), (101,194J) and (102,194C) keep their first rows, PIDs 1, 3 and 4,
        ' with PID 2 dropped. Only the listed columns are copied, in the listed order.
        Dim result = New QuareVan.DataSetHelper().SelectGroupByInto("DeducteeList", Payments(), "PID,Internal_Identifier,TDS_Section", "", "Internal_Identifier,TDS_Section")
        Assert.That(result.TableName, [Is].EqualTo("DeducteeList"))
        Assert.That(result.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName), [Is].EqualTo({"PID", "Internal_Identifier", "TDS_Section"}))
        Assert.That(result.Rows.Cast(Of DataRow).Select(Function(r) r("PID")), [Is].EqualTo({"1", "3", "4"}))
    End Sub

    <Test>
    Public Sub SelectGroupByIntoFiltersBeforeGrouping()
        ' The filter removes PID 1 first, so the first row of group 101 becomes PID 2, "Asha
        ' again", rather than "Asha".
        Dim result = New QuareVan.DataSetHelper().SelectGroupByInto("DeducteeList", Payments(), "PID,Deductee_Name", "PID <> '1'", "Internal_Identifier")
        Assert.That(result.Rows.Cast(Of DataRow).Select(Function(r) r("Deductee_Name")), [Is].EqualTo({"Asha again", "Vikram"}))
    End Sub

    <Test>
    Public Sub RegistrationDialogShowsThisMachinesIdsAndRefusesRegistration()
        Using window = OpenMainWindow()
            window.RegistrationForm.Show()
            Dim registration = window.Registration
            Dim until = Date.Now.AddSeconds(20)
            ' The Accept button is not visible at once, so this polls while pumping messages for
            ' up to 20 seconds. The asserts run after that either way.
            Do While Not registration.ButtonAccept.Visible AndAlso Date.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            Loop
            ' The expected ID is the machine-id file's trimmed, upper-cased text when that file
            ' exists and is non-empty, otherwise the machine name.
            Dim machineId = If(File.Exists("/etc/machine-id"), File.ReadAllText("/etc/machine-id").Trim().ToUpperInvariant(), "")
            Assert.That(registration.TextBoxECID.Text, [Is].EqualTo(If(machineId <> "", machineId, Environment.MachineName)))
            Assert.That(registration.TextBox7.Text, [Is].Not.Empty)
            registration.TextBoxPIN.Text = "1234-5678"
            registration.TextBoxRID.Text = "RID-0001"
            registration.ButtonAccept.PerformClick()
            ' Made-up PIN and RID values are accepted, yet the check must still fail, and the Form
            ' 16A mailing dialog must show its unregistered note.
            Assert.That(registration.Check_Registration("SkoryProd7"), [Is].False)
            WhileOpen(Of QuareVan.DallalinEmailControl)(AddressOf window.OpenForm16AMail, Sub(mail) Assert.That(mail.txtNoteUnregistered.Visible, [Is].True))
        End Using
    End Sub

    <Test>
    Public Sub MailClientThatCannotStartOpensTheRecoveryDialog()
        Dim saved = Environment.GetEnvironmentVariable("OUTLOOK_OUTBOX")
        ' A nonexistent outbox path makes the mail client fail. The answerer records the recovery
        ' dialog by type name, because that form has no msgbox_text field.
        Environment.SetEnvironmentVariable("OUTLOOK_OUTBOX", "/proc/no-such-outbox")
        Try
            Using answers As New MessageBoxAnswerer
                Assert.That(QuareVan.ModuleMain.sendMAPImail("a@example.com", "A", "b@example.com", "B", "S", "Body"), [Is].False)
                StringAssert.Contains("80080005", QuareVan.ModuleMain.gErrMail)
                Assert.That(answers.Texts, Has.Some.StartsWith("FormErrRecover"))
            End Using
        Finally
            ' Runs even when an assert fails. Restoring Nothing removes the variable if it was
            ' unset before.
            Environment.SetEnvironmentVariable("OUTLOOK_OUTBOX", saved)
        End Try
    End Sub
End Class
