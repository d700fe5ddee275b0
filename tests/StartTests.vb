<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class StartTests
    <Test>
    Public Sub MainWindowHoldsTheFourControlsAndGrantsNothing()
        Using window As New Start.MainWindow(HostFolder)
            Dim all = window.Controls.OfType(Of TableLayoutPanel)().Single().Controls.Cast(Of Control)().ToList()
            Assert.That(all, Has.Some.InstanceOf(Of QuareVan.Dallalin_PDFGenerator)())
            Assert.That(all, Has.Some.InstanceOf(Of QuareVan.DallalinEmailControl)())
            Assert.That(all, Has.Some.InstanceOf(Of CytaTra.Dallalin_Form16)())
            Assert.That(all, Has.Some.InstanceOf(Of CytaTra.DallalinEmailControl)())
            Assert.That(window.Form16A.Dallalin_Is_Software_Registered, [Is].False)
            Assert.That(window.Form16A.Dallalin_AllowSigning, [Is].False)
            Assert.That(window.Form16AMail.Dallalin_AllowMailing, [Is].False)
            Assert.That(window.Form16A.Dallalin_Data.Rows.Count, [Is].EqualTo(5))
            Assert.That(window.Form16.PictureBox1.Image, [Is].Not.Null, "the forms' resources load")
        End Using
    End Sub
End Class
