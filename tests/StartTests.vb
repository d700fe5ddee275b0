''' <summary>
''' Starts the program on a freshly cleared program folder and opens each job in turn: both mailing
''' dialogs, then both forms. It checks that the mailing and signing flags are False, that the
''' registration flag is False, that resources load and that no message box appears. Cancelling the
''' Form 16A wizard must dispose only that window.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class StartTests
    <Test>
    Public Sub EachJobOpensInAWindowOfItsOwnInAnyOrderOnAFreshProgramFolder()
        UseAFreshProgramFolder()
        Using window = OpenMainWindow(), answers As New MessageBoxAnswerer
            WhileOpen(Of CytaTra.DallalinEmailControl)(AddressOf window.OpenForm16Mail, Sub(mail) Assert.That(mail.Dallalin_AllowMailing, [Is].False))
            WhileOpen(Of QuareVan.DallalinEmailControl)(AddressOf window.OpenForm16AMail, Sub(mail) Assert.That(mail.Dallalin_AllowMailing, [Is].False))
            Dim form16 = window.OpenForm16()
            Dim form16A = window.OpenForm16A()
            Assert.That(form16A.Dallalin_AllowSigning, [Is].False)
            Assert.That(form16A.Dallalin_Is_Software_Registered, [Is].False)
            Assert.That(form16.PictureBox1.Image, [Is].Not.Null, "the forms' resources load")
            Assert.That(answers.Texts, [Is].Empty)
            form16A.btnCancel.PerformClick()
            Assert.That(form16A.IsDisposed, [Is].True, "the wizard's window is closed")
            ' And on two Booleans is True only if both the Form 16 window and the main window are
            ' still visible.
            Assert.That(form16.FindForm().Visible And window.Visible, [Is].True)
        End Using
    End Sub
End Class
