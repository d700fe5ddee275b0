Imports System.IO

''' <summary>
''' The host's main window: a button for each job, which opens it in a window of its own with a new control
''' handed the host's data through its Dallalin_* properties: the Form 16A wizard and its mailing (QuareVan),
''' the Form 16 wizard and its mailing (CytaTra). The controls close their window when their job ends.
''' The registered flag comes from the registration form's check; signing and mailing are not granted.
''' </summary>
Public Class MainWindow
    Inherits Form

    Public ReadOnly HostFolder As String
    Public ReadOnly Registration As New QuareVan.Dallalin_Registration
    Public ReadOnly RegistrationForm As New Form With {.Text = "Registration"}
    Private ReadOnly _isRegistered As Boolean

    Public Sub New(ByVal hostFolder As String)
        Me.HostFolder = hostFolder
        Text = "TDS Certificates"
        RegistrationForm.ClientSize = Registration.Size
        Registration.Dock = DockStyle.Fill
        RegistrationForm.Controls.Add(Registration)
        Registration.Dallalin_CertificatePath = Path.Combine(hostFolder, "licence")
        _isRegistered = Registration.Check_Registration("SkoryProd7")

        Dim jobs As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        jobs.Controls.Add(JobButton("Form 16A", Sub() OpenForm16A()))
        jobs.Controls.Add(JobButton("Form 16A mailing", Sub() OpenForm16AMail()))
        jobs.Controls.Add(JobButton("Form 16", Sub() OpenForm16()))
        jobs.Controls.Add(JobButton("Form 16 mailing", Sub() OpenForm16Mail()))
        Controls.Add(jobs)
        ClientSize = New Size(240, 150)
    End Sub

    Private Shared Function JobButton(ByVal title As String, ByVal open As Action) As Button
        Dim button As New Button With {.Text = title, .Width = 200}
        AddHandler button.Click, Sub() open()
        Return button
    End Function

    Private Function ReadHostData(ByVal fileName As String) As DataSet
        Dim data As New DataSet
        data.ReadXml(Path.Combine(HostFolder, fileName))
        Return data
    End Function

    ''' <summary>
    ''' Shows a job's control in a window of its own and returns the control. The e-mail controls are shown as
    ''' dialogs, since their Cancel button answers a dialog; a dialog's window is gone once it closes.
    ''' </summary>
    Private Function ShowInWindow(Of T As Control)(ByVal control As T, ByVal title As String, Optional ByVal asDialog As Boolean = False) As T
        Dim window As New Form With {.Text = title, .ClientSize = control.Size}
        control.Dock = DockStyle.Fill
        window.Controls.Add(control)
        If asDialog Then
            window.ShowDialog(Me)
            window.Dispose()
        Else
            window.Show(Me)
        End If
        Return control
    End Function

    ''' <summary>The e-mail controls read the Form 16A wizard's options file, which the wizard writes when it is missing.</summary>
    Private Shared Sub EnsureForm16AOptions()
        If File.Exists(Path.Combine(My.Application.Info.DirectoryPath, "Options.xml")) Then Return
        Using wizard As New QuareVan.Dallalin_PDFGenerator
            wizard.CreateOptionsXML()
        End Using
    End Sub

    Public Function OpenForm16A() As QuareVan.Dallalin_PDFGenerator
        Dim deductees = ReadHostData("deductees.xml")
        Dim deductor = deductees.Tables("Deductor").Rows(0)
        Dim wizard As New QuareVan.Dallalin_PDFGenerator
        wizard.Software_CrystalReportPath = Path.Combine(My.Application.Info.DirectoryPath, "data/format/Form16A.Sef")
        wizard.Software_DatabasePath = Path.Combine(HostFolder, "deductees.xml")
        wizard.Dallalin_ProductID = "SkoryProd7"
        wizard.Dallalin_DeductorName = deductor("Name").ToString
        wizard.Dallalin_Data = deductees.Tables("Deductee")
        wizard.Dallalin_Is_Software_Registered = _isRegistered
        wizard.Dallalin_RecordSelectionFormula = ""
        wizard.Dallalin_AllowSigning = False
        wizard.Dallalin_PeriodFromDate = CDate(deductor("PeriodFrom"))
        wizard.Dallalin_PeriodToDate = CDate(deductor("PeriodTo"))
        wizard.Dallalin_Quarters_Ack_Nos = {deductor("Quarter1AckNo").ToString, deductor("Quarter2AckNo").ToString, deductor("Quarter3AckNo").ToString, deductor("Quarter4AckNo").ToString}
        Return ShowInWindow(wizard, "Form 16A")
    End Function

    Public Sub OpenForm16AMail()
        EnsureForm16AOptions()
        Dim mail As New QuareVan.DallalinEmailControl
        mail.Dallalin_Details = ReadHostData("deductees.xml").Tables("Deductee")
        mail.Dallalin_AttachmentFolder = Path.Combine(HostFolder, "attachments")
        mail.Dallalin_ProductID = "SkoryProd7"
        mail.Dallalin_IsRegistered = _isRegistered
        mail.Dallalin_RegistrationForm = RegistrationForm
        mail.Dallalin_AllowMailing = False
        ShowInWindow(mail, "Form 16A mailing", True)
    End Sub

    ''' <summary>A new Form 16 wizard handed the host's Form 16 data.</summary>
    Private Function NewForm16(ByVal form16Data As DataSet) As CytaTra.Dallalin_Form16
        Dim wizard As New CytaTra.Dallalin_Form16
        wizard.Dallalin_Deductor = form16Data.Tables("Deductor")
        wizard.Dallalin_DatabasePath = Path.Combine(HostFolder, "form16.xml")
        wizard.Dallalin_EmpData = form16Data.Tables("Employee")
        wizard.Dallalin_F16_SelectedData = form16Data
        wizard.Dallalin_AYear = form16Data.Tables("Deductor").Rows(0)("AssessmentYear").ToString
        wizard.Dallalin_IsRegistered = _isRegistered
        Return wizard
    End Function

    Public Function OpenForm16() As CytaTra.Dallalin_Form16
        Return ShowInWindow(NewForm16(ReadHostData("form16.xml")), "Form 16")
    End Function

    Public Sub OpenForm16Mail()
        EnsureForm16AOptions()
        Dim form16Data = ReadHostData("form16.xml")
        ' The mailing itself reads the employee rows that the Form 16 wizard is handed: a wizard that is not shown hands them.
        NewForm16(form16Data).Dispose()
        ' The test mail reads its details in the Form 16A columns: one row for each employee.
        Dim details As New DataTable("Details")
        For Each column In {"PID", "Deductee_PAN", "Internal_Identifier", "Deductee_Name", "TDS_Section", "Certificate_Number", "PDF_Filepath"}
            details.Columns.Add(column)
        Next
        For Each employee As DataRow In form16Data.Tables("Employee").Rows
            details.Rows.Add(employee("EmpCode"), employee("PAN"), employee("EmpCode"), employee("EmpName"), "", "", employee("PDF_Filepath"))
        Next
        Dim mail As New CytaTra.DallalinEmailControl
        mail.Dallalin_Details = details
        mail.Dallalin_AttachmentFolder = Path.Combine(HostFolder, "attachments")
        mail.Dallalin_ProductID = "LorrenexProd1"
        mail.Dallalin_IsRegistered = _isRegistered
        mail.Dallalin_RegistrationForm = RegistrationForm
        mail.Dallalin_AllowMailing = False
        ShowInWindow(mail, "Form 16 mailing", True)
    End Sub
End Class
