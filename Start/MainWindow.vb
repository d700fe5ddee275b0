Imports System.IO

''' <summary>
''' The host's main window: the Form 16A wizard and its mailing control (QuareVan), the Form 16 wizard
''' and its mailing control (CytaTra), each handed the host's data through its Dallalin_* properties.
''' The registered flag comes from the registration form's check; signing and mailing are not granted.
''' </summary>
Public Class MainWindow
    Inherits Form

    Public ReadOnly Form16A As New QuareVan.Dallalin_PDFGenerator
    Public ReadOnly Form16AMail As New QuareVan.DallalinEmailControl
    Public ReadOnly Form16 As New CytaTra.Dallalin_Form16
    Public ReadOnly Form16Mail As New CytaTra.DallalinEmailControl
    Public ReadOnly Registration As New QuareVan.Dallalin_Registration
    Public ReadOnly RegistrationForm As New Form With {.Text = "Registration"}

    Public Sub New(ByVal hostFolder As String)
        Text = "TDS Certificates"
        ClientSize = New Size(1290, 960)
        AutoScroll = True
        Dim deductees As New DataSet
        deductees.ReadXml(Path.Combine(hostFolder, "deductees.xml"))
        Dim form16Data As New DataSet
        form16Data.ReadXml(Path.Combine(hostFolder, "form16.xml"))
        RegistrationForm.ClientSize = Registration.Size
        Registration.Dock = DockStyle.Fill
        RegistrationForm.Controls.Add(Registration)
        Registration.Dallalin_CertificatePath = Path.Combine(hostFolder, "licence")
        Dim isRegistered As Boolean = Registration.Check_Registration("SkoryProd7")

        Form16A.Software_CrystalReportPath = Path.Combine(My.Application.Info.DirectoryPath, "data/format/Form16A.Sef")
        Form16A.Software_DatabasePath = Path.Combine(hostFolder, "deductees.xml")
        Form16A.Dallalin_ProductID = "SkoryProd7"
        Form16A.Dallalin_DeductorName = "Sample Traders"
        Form16A.Dallalin_Data = deductees.Tables("Deductee")
        Form16A.Dallalin_Is_Software_Registered = isRegistered
        Form16A.Dallalin_RecordSelectionFormula = ""
        Form16A.Dallalin_AllowSigning = False
        Form16A.Dallalin_PeriodFromDate = New Date(2009, 4, 1)
        Form16A.Dallalin_PeriodToDate = New Date(2010, 3, 31)
        Form16A.Dallalin_Quarters_Ack_Nos = {"QA0001", "QA0002", "QA0003", "QA0004"}

        Form16AMail.Dallalin_Details = deductees.Tables("Deductee")
        Form16AMail.Dallalin_AttachmentFolder = Path.Combine(hostFolder, "attachments")
        Form16AMail.Dallalin_ProductID = "SkoryProd7"
        Form16AMail.Dallalin_IsRegistered = isRegistered
        Form16AMail.Dallalin_RegistrationForm = RegistrationForm
        Form16AMail.Dallalin_AllowMailing = False

        Form16.Dallalin_Deductor = form16Data.Tables("Deductor")
        Form16.Dallalin_DatabasePath = Path.Combine(hostFolder, "form16.xml")
        Form16.Dallalin_EmpData = form16Data.Tables("Employee")
        Form16.Dallalin_F16_SelectedData = form16Data
        Form16.Dallalin_AYear = "2010-11"
        Form16.Dallalin_IsRegistered = isRegistered

        Form16Mail.Dallalin_Details = form16Data.Tables("Employee")
        Form16Mail.Dallalin_AttachmentFolder = Path.Combine(hostFolder, "attachments")
        Form16Mail.Dallalin_ProductID = "LorrenexProd1"
        Form16Mail.Dallalin_IsRegistered = isRegistered
        Form16Mail.Dallalin_RegistrationForm = RegistrationForm
        Form16Mail.Dallalin_AllowMailing = False

        Dim layout As New TableLayoutPanel With {.ColumnCount = 2, .RowCount = 2, .AutoSize = True}
        layout.Controls.Add(Form16A, 0, 0)
        layout.Controls.Add(Form16, 1, 0)
        layout.Controls.Add(Form16AMail, 0, 1)
        layout.Controls.Add(Form16Mail, 1, 1)
        Controls.Add(layout)
    End Sub
End Class
