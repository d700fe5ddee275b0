' Provides the public surface of the Form16 user control: properties that store the deductor,
' employee, database and year settings in shared fields, and helpers that rebuild the report,
' prepare the output status table, trim memory and handle a few UI events. Try_Again reloads a
' Crystal report from the encrypted template and points its main report and subreports at
' gFileDataPath with gDBPwd, so those two properties must be set first. CreateUpdateTable prepares
' gUpdateTable, which callers then read back through Dallalin_Output.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.ComponentModel
Imports DallalinUtilsLibrary
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates


Partial Public Class Dallalin_Form16
    Inherits System.Windows.Forms.UserControl

#Region "All Public Functions"
    ''' <summary>
    ''' Rebuilds the report after a failure and returns False if any step throws. The first stage
    ''' reloads the template and logs the recovery. The second stage rebinds the connections and the
    ''' Options table.
    ''' </summary>
    Public Function Try_Again() As Boolean
        ' The old report is closed and disposed before the field is replaced, so the field must
        ' already hold a report when this runs.
        report.Close()
        report.Dispose()
        Try
            Dim rptTempName As String = System.IO.Path.GetTempPath() & "TempeForm16.rpt"
            ' A failed delete is ignored, and decryption then targets the same temp path.
            Try
                If IO.File.Exists(rptTempName) = True Then
                    IO.File.Delete(rptTempName)
                End If
            Catch ex As Exception
            End Try
            report = New ReportDocument
            Dallalin_Class_EncryptDecrypt.Decrypt(sTemplatePath & "NewForm16_2010.Sef", rptTempName, gDallalinProductID, False)
            ' Lets pending window messages run between decryption and loading so the UI stays
            ' responsive.
            System.Windows.Forms.Application.DoEvents()
            report.Load(rptTempName)
            My.Computer.FileSystem.WriteAllText(gTempFile, "Error recovery successful at " & Now() & ". Generating Form16..." & vbNewLine & vbNewLine, True)
            ' Opens the log file with the program associated with its type, so the user sees the
            ' recovery message.
            System.Diagnostics.Process.Start(gTempFile)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Return False
        End Try

        Try
            ' Only the data file path and password are passed here; the other two arguments are
            ' empty strings.
            For Each connection In report.DataSourceConnections
                report.DataSourceConnections.Item(connection.ServerName, connection.DatabaseName).SetConnection("", gFileDataPath, "", gDBPwd)
            Next
            ' Each subreport's connections are set on their own, in addition to the main report's.
            For Each subRep As ReportDocument In report.Subreports
                For Each connection In subRep.DataSourceConnections
                    subRep.DataSourceConnections.Item(connection.ServerName, connection.DatabaseName).SetConnection("", gFileDataPath, "", gDBPwd)
                Next
            Next
            ' The Options table gets its rows from the in-memory gOptionsDt rather than from the
            ' database.
            report.Database.Tables.Item("Options").SetDataSource(gOptionsDt)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Leaves gUpdateTable empty with four string columns. Rows are cleared on every call, and the
    ''' columns are added only when the table has none, so repeated calls do not duplicate them. Any
    ''' exception is swallowed.
    ''' </summary>
    Public Sub CreateUpdateTable()
        Try
            gUpdateTable.TableName = "Status"
            If Not gUpdateTable Is Nothing Then gUpdateTable.Rows.Clear()
            If gUpdateTable.Columns.Count > 0 Then
            Else
                gUpdateTable.Columns.Add("EmpNo")
                gUpdateTable.Columns.Add("PDFFilePath")
                gUpdateTable.Columns.Add("Password")
                gUpdateTable.Columns.Add("Status")
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' When the background work finishes, the whole application restarts instead of returning to
    ''' the control's current state.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        Try
            System.Windows.Forms.Application.Restart()
        Catch ex As Exception
            MsgBox("Error while closing. Error: " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

    <System.ComponentModel.Description("Sets Deductor Details")> _
    Public Property Dallalin_Deductor() As DataTable
        Get
            Return gSchemaTableDeductor
        End Get
        Set(ByVal value As DataTable)
            gSchemaTableDeductor = value
            ' Caches the deductor name from the first row only; a Nothing or empty table updates
            ' the stored table but leaves DeductorName as it was.
            If value IsNot Nothing AndAlso value.Rows.Count > 0 Then DeductorName = value.Rows(0)("NameofDeductorSellerEmployer").ToString
        End Set
    End Property
    <System.ComponentModel.Description("Sets Database Connectivity")> _
    Public Property Dallalin_DatabasePath() As String
        Get
            Return gFileDataPath
        End Get
        Set(ByVal value As String)
            gFileDataPath = value
        End Set
    End Property
    <System.ComponentModel.Description("Sets Database Connectivity")> _
    Public Property Dallalin_DatabasePassword() As String
        Get
            Return gDBPwd
        End Get
        Set(ByVal value As String)
            gDBPwd = value
        End Set
    End Property
    <System.ComponentModel.Description("Sets Employee Details")> _
    Public Property Dallalin_EmpData() As DataTable
        Get
            Return gSelectedRecs
        End Get
        Set(ByVal value As DataTable)
            gSelectedRecs = value
        End Set
    End Property
    <System.ComponentModel.Description("Sets SEF Password")> _
    Public Property Dallalin_SEFPassword() As String
        Get
            Return gSEFPassword
        End Get
        Set(ByVal value As String)
            gSEFPassword = value
        End Set
    End Property
    <System.ComponentModel.Description("Sets Assessment Year. Should be in format of 2010-11")> _
    Public Property Dallalin_AYear() As String
        Get
            Return AYear
        End Get
        Set(ByVal value As String)
            AYear = value
        End Set
    End Property
    ''' <summary>
    ''' The setter discards its value, so callers can only read the status table filled through
    ''' gUpdateTable.
    ''' </summary>
    <System.ComponentModel.Description("Gets Output Table")> _
    Public Property Dallalin_Output() As DataTable
        Get
            Return gUpdateTable
        End Get
        Set(ByVal value As DataTable)
        End Set
    End Property
    ''' <summary>
    ''' Stores gAYFY, a different field from the AYear used by Dallalin_AYear.
    ''' </summary>
    <System.ComponentModel.Description("Gets and sets Assessment Year")> _
    Public Property Dallalin_AssessmentYear() As String
        Get
            Return gAYFY
        End Get
        Set(ByVal value As String)
            gAYFY = value
        End Set
    End Property
    <System.ComponentModel.Description("Sets Registration")> _
    Public Property Dallalin_IsRegistered() As Boolean
        Get
            Return gIsRegister
        End Get
        Set(ByVal value As Boolean)
            gIsRegister = value
        End Set
    End Property
    <System.ComponentModel.Description("Sets Data")> _
    Public Property Dallalin_F16_SelectedData() As DataSet
        Get
            Return gDS_Data
        End Get
        Set(ByVal value As DataSet)
            gDS_Data = value
        End Set
    End Property
    ''' <summary>
    ''' Forces a full collection and waits for finalizers, then on NT platforms asks Windows to trim
    ''' the working set. Passing -1 for both sizes trims this process and any running process with
    ''' the vshost name. Errors are shown in a message box.
    ''' </summary>
    Public Sub FlushMemory()
        Dim obj As Process
        Try
            GC.Collect()
            GC.WaitForPendingFinalizers()

            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Dallalin_Form16.SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, -1, -1)
                Dim programs As Process() = Process.GetProcessesByName("DallalinDigitalForm16.vshost")
                For Each obj In programs
                    Dallalin_Form16.SetProcessWorkingSetSize(obj.Handle, -1, -1)
                Next obj
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub llbWhatisTurbo_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbWhatisTurbo.LinkClicked
        MsgBox("'Turbo Generation' is a faster way of generating Form16 but may require higher RAM(Minimum 2GB).", MsgBoxStyle.Information)
    End Sub
    Private Sub btnFolderBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFolderBrowse.Click
        ' Cancelling the dialog clears the path rather than keeping the previous folder.
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtDynaFilePath.Text = FolderBrowserDialog1.SelectedPath.ToString
        Else
            txtDynaFilePath.Text = ""
            Exit Sub
        End If
    End Sub

End Class
