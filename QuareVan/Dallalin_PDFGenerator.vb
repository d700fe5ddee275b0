' Runs a step-by-step wizard that collects Form 16A output options, keeps them in an options XML
' file, and then generates one PDF per selected record on a BackgroundWorker, optionally signing
' and password-encrypting each file with SecureBlackbox. Load reads the options into the controls,
' ShowGroup moves between six group boxes, step 5 saves the options and shows a summary, and step
' 6 starts the worker. The worker decrypts and loads a Crystal report, builds a certificate number
' and file name for each row of gSelectedRecs, calls GenerateForm16A, then SignPDF, which uses
' AddSignature, Cert and SetEncryptionHandler. Module-level globals carry the options, the records
' and the result table gUpdateTable between the wizard, the worker and the public properties. The
' fields i, iStoppedAt and sRptCount let a cancelled run resume at the record where it stopped.
Imports SBUtils
Imports System
Imports System.IO
Imports SBPDF
Imports SBX509
Imports SBWinCertStorage
Imports SBPDFSecurity
Imports SBCustomCertStorage
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports DallalinUtilsLibrary
Imports System.Threading

Public Class Dallalin_PDFGenerator

    Dim iCert As Integer = 0
    'To Get The Total Certficates To Generate From Data Connection
    Dim groupStage As Integer = 0
    'Which grp box will be appeared
    Dim sTotalFreespace As String
    'For Free Space In Drive
    Dim sTotalReqSpace As String
    'For Required Space In Drive
    Dim F As IO.Stream
    Dim thrBackground As Thread
    ''' <summary>
    ''' Holds "Next" or "Back" for the last wizard button pressed; ShowGroup reads it so that the
    ''' steps skipped when signing is off are skipped only in the forward direction.
    ''' </summary>
    Dim sWchbtnPressed As String
    Dim Ifile As String
    Dim Ofile As String
    Dim sEmpCode As String
    ''' <summary>
    ''' Count of PDFs generated successfully; DoWork zeroes it at start and then restores it from
    ''' iReportCount, so after Resume the count continues from where the cancel left it.
    ''' </summary>
    Dim sRptCount As Integer = 0
    Dim dateFormdate, dateTodate As String
    Dim StartedAt As DateTime = Now
    Dim StartedAtFirst As DateTime = Now
    ''' <summary>
    ''' Index of the record reached when a run was cancelled; the DoWork loop starts from it, so it
    ''' is 0 on a first run and the cancelled index on Resume.
    ''' </summary>
    Dim iStoppedAt As Integer = 0
    ''' <summary>
    ''' Copy of sRptCount taken at cancel, restored into sRptCount when the worker restarts.
    ''' </summary>
    Dim iReportCount As Integer = 0


    Dim dtConsole As DataTable
    ''' <summary>
    ''' Same path that Load deletes and that DoWork reads back into gDallalin_GetGeneratingLog;
    ''' Log_Entry appends to it.
    ''' </summary>
    Dim sLogFile As String = My.Application.Info.DirectoryPath & "\TDSCertificates_Generation.log"
    Dim IsItFirstRec As Boolean = True
    Dim TimeTakenPerPdf As Double
    Dim NoofRec As Integer = 0
    ''' <summary>
    ''' Class-level index shared by several methods: the DoWork loop counts records with it,
    ''' btnCancel_Click copies it into iStoppedAt, SignPDF tests it with Mod 500, and ShowSummary
    ''' also uses it as its loop counter.
    ''' </summary>
    Dim i As Integer
    Dim StartTime As DateTime
    Dim sStatus As String
    Dim IDCheck As String = ""
    Dim lPdfFileName As String = ""
    ''' <summary>
    ''' One PDF document object is reused for every file; SignPDF replaces it with a new instance
    ''' after records whose index is a multiple of 500.
    ''' </summary>
    Public Document As New TElPDFDocument
    Dim sText As String
    ''' <summary>
    ''' Windows certificate storage reading the "MY" store; its certificate order matches the rows
    ''' of DGCertList, so Cert picks a certificate by grid row index.
    ''' </summary>
    Dim SystemStore As New TElWinCertStorage
    Dim decMax As Double = 0
    Dim k As Double = 0
    Dim RecCount As Double = 0
    ''' <summary>
    ''' Shared signing handler; AddSignature attaches it to every new signature and gives it the
    ''' refilled CertStorage each time.
    ''' </summary>
    Dim PublicKeyHandler As New TElPDFPublicKeySecurityHandler
    Dim WidgetProps As New TElPDFSignatureWidgetProps()
    Dim Background As New TElPDFImage
    Dim CertStorage As New TElMemoryCertStorage
    Dim Passkey As New TElPDFPasswordSecurityHandler
    Dim dtTemp As DataTable
    Dim sSQL As String
    Dim dt As DataTable
    Dim sNarrateCertNo As String = ""
    Dim PassStr As String

    ' Closed while the confirm box of Cancel is open; the worker waits on it before each record.
    Dim pauseCreating As New System.Threading.ManualResetEvent(True)
    Public gCrystalReportPath As String
    Dim gDTTemp As DataTable


    ''' <summary>
    ''' Resets the wizard to step 1, sets the SecureBlackbox licence key before the certificate
    ''' store is read, lists the personal certificates, then loads the options XML, creating a
    ''' default one if absent, into the controls. The generation log of an earlier load is deleted
    ''' last, so each load starts a new log file.
    ''' </summary>
    Private Sub Dallalin_PDFGenerator_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        lblVersion.Text = "Version: " & Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

        btnCancel.Text = "Cancel"

        iStoppedAt = 0

        ' Columns are removed as well as rows because CreateUpdateTable adds columns only when the
        ' table does not already have four, and the first column's name depends on the record-wise
        ' or consolidated mode of the coming run.
        gUpdateTable.Rows.Clear()
        gUpdateTable.Columns.Clear()
        iReportCount = 0
        cbReason.SelectedIndex = 0
        Me.Text = "Configure your Form 16A"
        ButtonNext.Text = "&Next >"
        ButtonBack.Text = "< &Back"
        ProgressBar1.Visible = False
        ProgressBar1.Value = 0
        groupStage = 1
        sWchbtnPressed = "Next"
        ShowGroup()
        SetLicenseKey(BytesOfString("YOUR_SECUREBLACKBOX_LICENSE_KEY"))

        RefreshSystemCertificateList()
        ' The second test catches a failed CreateOptionsXML, which only shows a message; the load
        ' then stops with the controls at their designer values, and ReadXml is never called on a
        ' missing file.
        If Not File.Exists(gOptionsXMLPath) Then CreateOptionsXML()
        If Not File.Exists(gOptionsXMLPath) Then Exit Sub
        ' The module-level data set outlives the control, so rows of an earlier load are dropped first.
        dtS.Clear()
        dtS.ReadXml(gOptionsXMLPath)
        gOptionsDT = dtS.Tables("Options")
        fillExistingOptions()
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\TDSCertificates_Generation.log") Then My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\TDSCertificates_Generation.log")

    End Sub
    ''' <summary>
    ''' Gives gUpdateTable, which Dallalin_Get_Dedutee_Certificate_Details returns, four columns in
    ''' the order DoWork fills by index: record key, creation text, certificate number and output
    ''' path. The key column is PID in record-wise mode and Internal_Identifier in consolidated
    ''' mode. A table that already has four columns is left alone, so on Resume the columns and rows
    ''' of the cancelled run are kept and new rows are appended.
    ''' </summary>
    Public Sub CreateUpdateTable()
        gUpdateTable.TableName = "F16ACreationLog"
        If gUpdateTable.Columns.Count = 4 Then Exit Sub
        If Not gIsRecordWise Then gUpdateTable.Columns.Add("Internal_Identifier") Else gUpdateTable.Columns.Add("PID")
        gUpdateTable.Columns.Add("Form16ACreatedOn")
        gUpdateTable.Columns.Add("CertificateNumber")
        gUpdateTable.Columns.Add("CertificatePath")
    End Sub
    ''' <summary>
    ''' Writes the default options with the same twelve fields UpdateOptions writes, including
    ''' LastSNo 0, so the first generated certificate gets serial 1. Its SignedPDFPath equals the
    ''' default that fillExistingOptions extends with the deductor name. A write failure is reported
    ''' in a message box and not rethrown.
    ''' </summary>
    Public Sub CreateOptionsXML()
        Try
            File.WriteAllText(gOptionsXMLPath, "<?xml version=""1.0"" standalone=""yes""?><dataroot generated=""2009-08-25T16:49:20""><Options> <SignedPDFPath>C:\Dallalin\Form16A\Signed</SignedPDFPath><ShowLogo>True</ShowLogo><ShowScannedSign>True</ShowScannedSign><MarkDuplicate>False</MarkDuplicate><PageFooterName>DALLALIN</PageFooterName><PdfName>System</PdfName><IsSign>True</IsSign><IsAddPassword>False</IsAddPassword><IsRecordwise>False</IsRecordwise><ShowSignAllPages>False</ShowSignAllPages><PrintDSC>False</PrintDSC><LastSNo>0</LastSNo></Options></dataroot>")
        Catch ex As Exception
            MsgBox("Unable to create Options file control cannot be load.", MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Both radio handlers compute the same state from rbUseSystemCert alone, so whichever one
    ''' fires, exactly one of the certificate grid and the PFX group box is shown.
    ''' </summary>
    Private Sub rbUseSystemCert_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbUseSystemCert.CheckedChanged

        DGCertList.Visible = rbUseSystemCert.Checked
        GroupBoxPFX.Visible = Not rbUseSystemCert.Checked

    End Sub

    Private Sub rbUseCertFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbUseCertFile.CheckedChanged

        DGCertList.Visible = rbUseSystemCert.Checked
        GroupBoxPFX.Visible = Not rbUseSystemCert.Checked

    End Sub

    Private Sub ButtonNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonNext.Click

        sWchbtnPressed = "Next"
        groupStage += 1
        Me.ShowGroup()

    End Sub
    ''' <summary>
    ''' Hides all six group boxes and shows the one for groupStage, adjusting groupStage in steps 2
    ''' and 4 when signing (CheckDSC) is off. Forward trace with signing off: step 1, Next gives 2,
    ''' which shows GroupBox3 and moves groupStage to 4; Next gives 5, the summary, so GroupBox2 and
    ''' GroupBox4 are not shown on the way. Going Back from 5 gives 4, which shows GroupBox4 and
    ''' lowers groupStage to 3.
    ''' </summary>
    Sub ShowGroup()

        Dim iLine As Integer = 10

        ButtonNext.Enabled = True
        ButtonBack.Enabled = True

        If groupStage > 1 Then ButtonBack.Enabled = True Else ButtonBack.Enabled = False
        GroupBox1.Visible = False
        GroupBox2.Visible = False
        GroupBox3.Visible = False
        GroupBox4.Visible = False
        GroupBox5.Visible = False
        GroupBox6.Visible = False
        Select Case groupStage
            Case 1
                GroupBox1.Visible = True
                SizeGroup(GroupBox1)
            Case 2

                If (CheckDSC.Checked) Then
                    GroupBox2.Visible = True
                    SizeGroup(GroupBox2)
                Else
                    GroupBox3.Visible = True
                    SizeGroup(GroupBox3)
                    If (sWchbtnPressed = "Next") Then
                        groupStage += 2
                    End If
                End If
            Case 3
                ' In record-wise mode DoWork names every file by PID anyway, so the name choice is
                ' fixed to System and locked here.
                If (chkRecord.Checked) Then cmbPdfname.Text = "System" : cmbPdfname.Enabled = False Else cmbPdfname.Enabled = True
                GroupBox3.Visible = True
                SizeGroup(GroupBox3)
            Case 4
                GroupBox4.Visible = True
                SizeGroup(GroupBox4)
                If (sWchbtnPressed = "Back" And CheckDSC.Checked = False) Then
                    groupStage -= 1
                End If
            Case 5
                GroupBox5.Visible = True
                ' SaveOptions runs before ShowSummary because the summary reads gOptionsDT, which
                ' UpdateOptions reloads from the file just written.
                SaveOptions()
                ShowSummary()
                SizeGroup(GroupBox5)
                ButtonNext.Text = "Finish"
            Case 6
                ' The process grid rows must exist before the worker writes its progress into them
                ' by row index. IsBusy guards against a second start while a run is active.
                ProcessGrid()
                GroupBox6.Visible = True
                SizeGroup(GroupBox6)
                ButtonNext.Enabled = False
                ButtonBack.Enabled = False
                ProgressBar1.Visible = True
                If BackgroundWorker1.IsBusy <> True Then
                    BackgroundWorker1.RunWorkerAsync()
                End If

        End Select


        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Every group box is placed in the same rectangle, so which step is shown depends only on the
    ''' Visible flags set in ShowGroup.
    ''' </summary>
    Sub SizeGroup(ByVal GroupName As GroupBox)

        GroupName.Height = 308
        GroupName.Width = 416
        GroupName.Left = 146
        GroupName.Top = 25

    End Sub
    Private Sub ButtonBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBack.Click

        sWchbtnPressed = "Back"
        ButtonNext.Text = "&Next >"
        groupStage -= 1
        Me.ShowGroup()

    End Sub

    ''' <summary>
    ''' Lists each options column with its value from row 0, then a required-space row. The grid
    ''' gets columns + 2 rows: with the twelve option columns, rows 0 to 11 hold options, row 12 the
    ''' space and row 13 stays blank. With no option rows, every value shows as empty text.
    ''' </summary>
    Sub ShowSummary()

        dt = gOptionsDT
        Dim iRow As Integer = dt.Columns.Count + 2
        dgvSummary.Rows.Clear()
        dgvSummary.Rows.Add(iRow)
        For i = 0 To dt.Columns.Count - 1

            dgvSummary.Rows(i).Cells(0).Value = dt.Columns(i).ColumnName
            Dim sData As String
            If dt.Rows.Count > 0 Then sData = dt.Rows(0).Item(dt.Columns(i).ColumnName).ToString Else sData = ""
            dgvSummary.Rows(i).Cells(1).Value = sData
        Next

        dgvSummary.Rows(dt.Columns.Count).Cells(0).Value = "Total Required Space(Approx)"
        dgvSummary.Rows(dt.Columns.Count).Cells(1).Value = sTotalReqSpace

    End Sub

    ''' <summary>
    ''' Row order here is fixed: DoWork writes current count, total, start time, time left, end time
    ''' and elapsed time into rows 0 to 5 of column 1.
    ''' </summary>
    Sub ProcessGrid()

        dgvProcess.Rows.Clear()
        dgvProcess.Rows.Add(6)
        dgvProcess.Rows(0).Cells(0).Value = "Present Certificate"
        dgvProcess.Rows(1).Cells(0).Value = "Total Certificates"
        dgvProcess.Rows(2).Cells(0).Value = "Start Time"
        dgvProcess.Rows(3).Cells(0).Value = "Time Left"
        dgvProcess.Rows(4).Cells(0).Value = "Expected End Time"
        dgvProcess.Rows(5).Cells(0).Value = "Time Elapsed"

    End Sub

    ''' <summary>
    ''' gIsRecordWise is set from the consolidate box; chkRecord and chkConolidate mirror each
    ''' other, so DoWork, which sets it again from chkRecord, gets the same value.
    ''' </summary>
    Sub SaveOptions()

        If chkConolidate.Checked Then gIsRecordWise = False Else gIsRecordWise = True

        UpdateOptions()

    End Sub

    ''' <summary>
    ''' Copies row 0 of gOptionsDT into the controls, converting the boolean columns from their
    ''' stored text such as "True". With no option rows only the destination folder is set. Any
    ''' exception, such as a missing column, text that is not a boolean, or no Options table, is
    ''' logged and stops the copy at that point. Signing is then switched off and locked whenever
    ''' gAllowSigning is False, whatever IsSign held.
    ''' </summary>
    Public Sub fillExistingOptions()

        dt = gOptionsDT
        Try
            If dt.Rows.Count > 0 Then
                ' The default path gets a subfolder for the deductor; deductor "X" gives
                ' "C:\Dallalin\Form16A\Signed\X".
                If dt.Rows(0)("SignedPDFPath").ToString = "C:\Dallalin\Form16A\Signed" Then
                    tbDestFolder.Text = "C:\Dallalin\Form16A\Signed" & IIf(gDeductorName <> "", "\" & gDeductorName, "")
                Else
                    tbDestFolder.Text = dt.Rows(0)("SignedPDFPath").ToString
                End If

                ' An empty saved name choice falls back to System, the same naming DoWork uses in
                ' its Case Else.
                If dt.Rows(0)("PdfName").ToString = "" Then
                    cmbPdfname.Text = "System"
                Else
                    cmbPdfname.Text = dt.Rows(0)("PdfName").ToString
                End If

                CheckDSC.Checked = dt.Rows(0)("IsSign")
                txtFooterName.Text = dt.Rows(0)("PageFooterName").ToString
                chkDuplicate.Checked = dt.Rows(0)("MarkDuplicate")
                chkShowLogo.Checked = dt.Rows(0)("ShowLogo")
                chkScannedSign.Checked = dt.Rows(0)("ShowScannedSign")
                CheckBoxAddPassword.Checked = dt.Rows(0)("IsAddPassword")
                chkShowonAllPages.Checked = dt.Rows(0)("ShowSignAllPages")
                chkPrintDSC.Checked = dt.Rows(0)("PrintDSC")
                Application.DoEvents()
            Else
                tbDestFolder.Text = "C:\Dallalin\Form16A\Signed" & IIf(gDeductorName <> "", "\" & gDeductorName, "")
            End If


            If Not gAllowSigning Then
                gSign = False
                CheckDSC.Checked = False
                CheckDSC.Enabled = False
            Else
                CheckDSC.Enabled = True
            End If
            Application.DoEvents()

        Catch ex As Exception
            Log_Entry(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the storage with the "MY" system store only; BeginUpdate and EndUpdate wrap the
    ''' change so the store list is applied once, and EndUpdate runs even if Clear or Add throws.
    ''' Rows are added in certificate index order, which Cert relies on when it maps the current
    ''' grid row back to a certificate.
    ''' </summary>
    Public Sub RefreshSystemCertificateList()

        DGCertList.Rows.Clear()

        SystemStore.SystemStores.BeginUpdate()
        Try
            SystemStore.SystemStores.Clear()
            SystemStore.SystemStores.Add("MY")
        Finally
            SystemStore.SystemStores.EndUpdate()
        End Try

        ' Display the list of certificates
        Dim i As Integer = 0
        Do While i < SystemStore.Count
            DGCertList.Rows.Add()
            DGCertList(0, i).Value = SystemStore.Certificates(i).SubjectName.CommonName
            DGCertList(1, i).Value = SystemStore.Certificates(i).IssuerName.CommonName
            DGCertList(2, i).Value = SystemStore.Certificates(i).ValidTo
            i += 1
        Loop

    End Sub

    ''' <summary>
    ''' Signs and encrypts the file in place, since the stream is opened for reading and writing on
    ''' the output path. An encrypted input is logged and returns False from inside the Try blocks,
    ''' so the Finally blocks still close the document and stream, but the file is not deleted. Any
    ''' exception is logged and gives Result False, in which case the file is deleted and False
    ''' returned; DoWork then ends the run.
    ''' </summary>
    Function SignPDF(ByVal InputFileName As String, Optional ByVal passStr As String = "") As Boolean

        ' Open the input file.
        Dim Result As Boolean = False

        Try
            My.Resources.ResourceManager.ReleaseAllResources()

            F = New FileStream(InputFileName, FileMode.Open, FileAccess.ReadWrite)

            Try
                Document.Open(F)
                Try
                    If Document.Encrypted Then
                        Log_Entry("The document is encrypted and cannot be signed")
                        Return False

                    End If

                    ' The signature is added before the encryption handler is set, and
                    ' SignAndEncrypt applies both together.
                    Call AddSignature(Document)

                    Call SetEncryptionHandler(Document, passStr)

                    Document.SignAndEncrypt()
                    Result = True
                Finally
                    ' Close receives Result, which is True only after SignAndEncrypt returned
                    ' without an exception.
                    Document.Close(Result)
                    ' i is DoWork's record index, so after records 0, 500, 1000 and so on the next
                    ' file gets a fresh document object.
                    If i Mod 500 = 0 Then
                        Document.Dispose()
                        Document = New TElPDFDocument
                    End If
                End Try
            Finally
                F.Flush()
                F.Close()
                F.Dispose()
            End Try
        Catch ex As Exception
            Log_Entry("Error: " & ex.Message)
            Result = False
        End Try

        If Result Then
            Try
                Return True
            Catch ex As Exception
                Log_Entry("Unable to create/update " & InputFileName & ". The file may be opened/using by another process.")
                System.IO.File.Delete(InputFileName)
                Return False
            End Try
        Else
            Log_Entry("Signing/encryption failed")
            ' Deleting the output keeps a file that failed signing from remaining in the
            ' destination folder.
            System.IO.File.Delete(InputFileName)
            Return False
        End If


    End Function

    ''' <summary>
    ''' Returns a new certificate on each call, either loaded from the file in tbCert or cloned from
    ''' the store certificate on the current grid row, so AddSignature gets a fresh copy for every
    ''' PDF. From a file, the detected format chooses the loader: DER without a password, PEM and
    ''' PFX with tbCertPassword; any other format shows a message and returns Nothing. Load errors
    ''' dispose the object and rethrow to the caller.
    ''' </summary>
    Function Cert() As SBX509.TElX509Certificate


        ' we will either load the cert from  .pfx file, or take it
        ' from MY certificate store
        Dim result As SBX509.TElX509Certificate = Nothing
        If rbUseCertFile.Checked Then
            result = New TElX509Certificate
            Try
                Using F As New FileStream(tbCert.Text, FileMode.Open)
                    Try
                        ' Detecting the format reads from the stream, so the position is reset to
                        ' 0 before loading.
                        Dim certFormat As Integer = TElX509Certificate.DetectCertFileFormat(F)
                        F.Position = 0
                        Select Case certFormat
                            Case TSBCertFileFormat.cfDER

                                result.LoadFromStream(F, 0)
                            Case TSBCertFileFormat.cfPEM

                                result.LoadFromStreamPEM(F, tbCertPassword.Text, 0)
                            Case TSBCertFileFormat.cfPFX

                                result.LoadFromStreamPFX(F, tbCertPassword.Text, 0)
                            Case Else

                                MessageBox.Show("Failed to load certificate", "Error", MessageBoxButtons.OK, MessageBoxIcon.[Error])
                                result.Dispose()
                                Return Nothing

                        End Select
                    Finally
                        F.Flush()
                        F.Close()
                        F.Dispose()
                    End Try

                End Using

            Catch ex As Exception
                result.Dispose()
                result = Nothing
                Throw
            End Try

        Else

            ' The store path also fills gSerialNo, gDSCHolder and gDSCIssuer. The serial is
            ' written byte by byte as three-digit decimals, each followed by a space: bytes 1 and
            ' 35 give "001 035 ". If the grid has no current cell, reading RowIndex throws to the
            ' caller.
            Dim C As TElX509Certificate = SystemStore.Certificates(DGCertList.CurrentCell.RowIndex)
            If Not C Is Nothing Then
                Dim strSl As String = ""
                For i As Integer = 0 To C.SerialNumber.Length - 1
                    strSl += C.SerialNumber(i).ToString("D3") & " "
                Next

                If (strSl <> "") Then
                    gSerialNo = strSl
                End If
                gDSCHolder = C.SubjectName.CommonName.ToString
                gDSCIssuer = C.IssuerName.CommonName.ToString

                result = New TElX509Certificate
                C.Clone(result, True)
            End If

        End If
        Return result


    End Function

    ''' <summary>
    ''' Adds one visible signature to the document, lays out its widget, and gives the shared
    ''' PublicKeyHandler a certificate storage holding a freshly loaded Cert. Errors are logged and
    ''' not rethrown, so SignPDF goes on to encryption and SignAndEncrypt even after a failure here.
    ''' </summary>
    Sub AddSignature(ByVal Document As TElPDFDocument)

        Try

            ' Creating signature
            Dim PageNumber As Integer = Document.PageInfoCount



            Dim Index As Integer = Document.AddSignature()
            Dim Signature As TElPDFSignature = Document.Signatures(Index)
            ''the signature will be automatically assigned to current document security handler.
            Signature.Handler = PublicKeyHandler

            ' Set signature metadata
            Signature.SigningTime = DateTime.Now
            Signature.Reason = cbReason.Text

            ' Make signature visible
            Signature.Invisible = False

            ' The widget's print flag follows chkPrintDSC, which is enabled only while printing is
            ' allowed.
            If chkPrintDSC.Checked = False Then Signature.WidgetProps.Print = False Else Signature.WidgetProps.Print = True
            ' ShowOnAllPages is set only when the box is checked; otherwise the widget keeps its
            ' default.
            If chkShowonAllPages.Checked Then Signature.WidgetProps.ShowOnAllPages = True

            'KB: 1030304 - PDF: Disabling automatic signature appearance generation
            'http://support.element-tools.com/kb/article/1030304.html
            Signature.WidgetProps.AutoSize = False
            Signature.WidgetProps.AutoFontSize = False
            Signature.WidgetProps.NoView = False
            Signature.WidgetProps.ToggleNoView = True
            Signature.WidgetProps.AutoPos = False

            ' we have decreaced the image width so that we can adjust DSC on appropriate place
            If Not gIsScanImgAvbl Then
                Signature.WidgetProps.OffsetX = 535
            Else
                Signature.WidgetProps.OffsetX = 633

            End If
            Signature.WidgetProps.OffsetY = 68

            If Not gIsScanImgAvbl Then
                Signature.WidgetProps.Width = 250
            Else
                Signature.WidgetProps.Width = 180
            End If


            Signature.WidgetProps.Height = 58
            Signature.WidgetProps.TitleFontSize = 9
            Signature.WidgetProps.SectionTextFontSize = 5
            Signature.WidgetProps.SectionTitleFontSize = 5
            Signature.WidgetProps.BackgroundStyle = TSBPDFWidgetBackgroundStyle.pbsCustom
            Signature.WidgetProps.Background.Height = 32
            Signature.WidgetProps.Background.Width = 140


            ' The storage is emptied first so that it holds only the certificate Cert returns now;
            ' Cert reopens the file or clones from the store on every call.
            CertStorage.Clear()

            PublicKeyHandler.SignatureType = TSBPDFPublicKeySignatureType.pstX509RSASHA1

            CertStorage.Add(Cert, True)
            PublicKeyHandler.CertStorage = CertStorage
            PublicKeyHandler.CustomName = "Adobe.PPKMS"
            Signature = Nothing
        Catch ex As Exception
            Log_Entry("Error while adding signature. Error: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Gives the document a new password security handler for each file, with the same algorithm
    ''' value and 128-bit keys for streams and strings. The user password is the argument; DoWork
    ''' passes an empty one when passwords are off or the PAN is blank or a placeholder. Permissions
    ''' start fully enabled, printing is turned off unless CheckPrintAllow is checked, and
    ''' annotations, modification, assembly, extraction and form filling are turned off. Errors are
    ''' logged and not rethrown.
    ''' </summary>
    Sub SetEncryptionHandler(ByVal Document1 As TElPDFDocument, ByVal password As String)


        Try
            Dim algorithm As Integer = 28673
            Dim keyBits As Integer = 128

            Dim Handler As TElPDFSecurityHandler
            Dim pkHandler As TElPDFPasswordSecurityHandler = New TElPDFPasswordSecurityHandler()

            ' From here Handler and pkHandler refer to the same object, so settings made through
            ' either apply to the document's encryption handler.
            Handler = pkHandler
            Document1.EncryptionHandler = Handler


            'KB: 1030208 - PDF: File size increases after encryption 
            'http://support.element-tools.com/kb/article/1030208.html
            Handler.EncryptMetadata = True

            'Encryption will fail if any of the above parameters is irrelevant. E.g. it is impossible to generate 512-bit AES encryption key. 
            'If you see this happens, check description of respective parameter
            Handler.StreamEncryptionAlgorithm = algorithm
            Handler.StringEncryptionAlgorithm = algorithm
            Handler.StreamEncryptionKeyBits = keyBits
            Handler.StringEncryptionKeyBits = keyBits


            pkHandler.UserPassword = password
            pkHandler.OwnerPassword = "OWNER_PASSWORD_PLACEHOLDER"

            ' EnableAll comes first so that the later lines only need to clear flags; running it
            ' after them would undo the restrictions.
            pkHandler.Permissions.EnableAll()

            If CheckPrintAllow.Checked = False Then
                pkHandler.Permissions.HighQualityPrint = False
                pkHandler.Permissions.LowQualityPrint = False
            End If

            pkHandler.Permissions.Annotations = False
            pkHandler.Permissions.Modify = False
            pkHandler.Permissions.Assemble = False
            pkHandler.Permissions.Extract = False
            pkHandler.Permissions.ExtractAcc = False
            pkHandler.Permissions.FillInForms = False

        Catch ex As Exception
            Log_Entry("Error while encrypting the document. Error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The dialog opens at the current destination; only OK changes the text.
    ''' </summary>
    Private Sub btnDestination_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDestination.Click

        FolderBrowserDialog.SelectedPath = tbDestFolder.Text
        If FolderBrowserDialog.ShowDialog = Windows.Forms.DialogResult.OK Then tbDestFolder.Text = FolderBrowserDialog.SelectedPath

    End Sub

    ''' <summary>
    ''' The all-pages option is available only while signing is on.
    ''' </summary>
    Private Sub CheckDSC_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckDSC.CheckedChanged

        chkShowonAllPages.Enabled = CheckDSC.Checked

    End Sub


    ''' <summary>
    ''' Has three outcomes. With the caption Cancel and the worker busy, it pauses the worker and
    ''' asks; Yes records the stopped index and count, switches the caption to Resume and requests
    ''' cancellation, and No lets the worker go on. With the caption Cancel and no run active, it
    ''' sets IsCancelled and closes the hosting form. With the caption Resume, it restarts the
    ''' worker, which starts its loop at iStoppedAt and its count at iReportCount.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        If btnCancel.Text = "Cancel" Then
            If BackgroundWorker1.IsBusy Then
                lblStatus.Text = "Canceling creating Form16 ..."
                Application.DoEvents()
                ' The worker pauses before its next record while the confirmation box is open, and
                ' goes on after either answer; Yes sets the cancel flag first, so it stops there.
                pauseCreating.Reset()
                If MsgBox("Are you sure you want to abort creating Form16A?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ' i is the index the worker's loop has reached; the worker checks for
                    ' cancellation right after its pause, before generating that record, and
                    ' Resume starts the loop again at this index.
                    iStoppedAt = i
                    iReportCount = sRptCount
                    btnCancel.Text = "Resume"
                    BackgroundWorker1.CancelAsync()
                    ' Cancellation is requested before the event is set, so the worker sees
                    ' CancellationPending when it wakes.
                    pauseCreating.Set()
                    lblStatus.Text = "Creating Form16A Cancelled."
                    Application.DoEvents()
                Else
                    lblStatus.Text = "Resume Creating Form16A ..."
                    Application.DoEvents()
                    pauseCreating.Set()
                    lblStatus.Text = "Creating Form16A ..."
                    Application.DoEvents()
                End If
            Else
                IsCancelled = True
                Me.ParentForm.Close()
            End If
        Else

            btnCancel.Text = "Cancel"
            If BackgroundWorker1.IsBusy <> True Then BackgroundWorker1.RunWorkerAsync()
        End If

    End Sub


    ''' <summary>
    ''' Runs one generation pass: logs a header, resets the progress display, copies options to
    ''' globals, checks the certificate when signing, decrypts and loads the report and points its
    ''' connections at the database, then generates each record from iStoppedAt onward. Each record
    ''' gets a serial, certificate number and file name, goes through GenerateForm16A and, if
    ''' enabled, SignPDF, and is added to gUpdateTable. After the loop the creation table is written
    ''' to F16ACreationLog.xml and the text log is read into gDallalin_GetGeneratingLog. The outer
    ''' Catch logs exceptions, so the worker completes without an error.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        Dim dshHelper As New DataSetHelper
        ' This worker thread sets control properties through Invoke, on the thread that owns them; it
        ' only reads the wizard's settings, which cannot change while it runs.
        Control.CheckForIllegalCrossThreadCalls = False

        Try
            gIsRecordWise = chkRecord.Checked
            Me.Invoke(Sub() lblStatus.Text = "")
            Dim sTempReportPath As String = IO.Path.GetTempPath() & "TempF16AReport.rpt"

            sText = "Dallalin Digital Certificate Generator"
            sText += vbCrLf & "*****************************"
            sText += vbCrLf & "Pan" + vbTab + "Name" + vbTab + "Date & Time"
            sText += vbCrLf & "------------------------------------------------------------------------"
            Log_Entry(sText)

            Me.Invoke(Sub() dgvProcess.Rows(2).Cells(1).Value = Format(Date.Now, "hh:mm:ss tt"))
            ' Setting Maximum to 0 first also drops Value to 0, since a ProgressBar clamps Value
            ' to a smaller Maximum; the real maximum is then set to the record count.
            Me.Invoke(Sub() ProgressBar1.Maximum = 0)
            Me.Invoke(Sub() ProgressBar1.Maximum = gSelectedRecs.Rows.Count)
            Me.Invoke(Sub() ProgressBar1.Minimum = 0)
            sRptCount = 0

            StartTime = Now

            Me.Invoke(Sub() lblStatus.Text = "Applying settings ...")
            Application.DoEvents()
            GetOptions()
            Me.Invoke(Sub() lblStatus.Text = "Getting certificate details ...")
            Application.DoEvents()

            ' Loading the certificate once here stops the run before any PDF is created if it
            ' cannot be read; AddSignature loads it again for each file.
            If gSign Then
                If Cert() Is Nothing Then
                    Throw New Exception("Failed to load encryption certificate")
                End If
            End If

            Me.Invoke(Sub() lblStatus.Text = "Checking disk space ...")
            Application.DoEvents()

            CreateUpdateTable()

            Me.Invoke(Sub() ProgressBar1.Maximum = 0)
            Me.Invoke(Sub() ProgressBar1.Maximum = gSelectedRecs.Rows.Count)
            Me.Invoke(Sub() ProgressBar1.Minimum = 0)
            If (gPwd <> "") Then gPwd = "PAN"

            Me.Invoke(Sub() lblStatus.Text = "Please wait starting ...")
            Me.Invoke(Sub() Me.Text = "Please wait starting ...")
            Me.Invoke(Sub() dgvProcess.Rows(0).Cells(1).Value = "")
            Me.Invoke(Sub() dgvProcess.Rows(1).Cells(1).Value = "")
            Application.DoEvents()


            Me.Invoke(Sub() lblStatus.Text = "Loading Certificate ...")
            ' A missing report file ends the run with only a log entry and without setting Cancel,
            ' so RunWorkerCompleted shows its finished message.
            If Not File.Exists(gCrystalReportPath) Then
                Log_Entry("Unable to create certificate. Missing Dallalin Encrypted File.")
                Exit Sub
            End If

            ' The report file is decrypted with the product key into the temp folder, and that
            ' copy is what the report loads.
            Dallalin_Class_EncryptDecrypt.Decrypt(gCrystalReportPath, sTempReportPath, gDallalinProductSEF, False)

            Try
                report.Load(sTempReportPath)
            Catch ex As Exception
                Log_Entry("Error while loading report. System will exit Create Certificate. Error :" + ex.Message)
                e.Cancel = True
                Exit Sub
            End Try

            If Not File.Exists(gDataBasePath) Then
                Log_Entry("Invalid database path. System exit creating certificates.")
                Exit Sub
            End If
            For Each connection In report.DataSourceConnections

                'If connection wasn't created with a pwd, the word "nothing" must be
                'substituted for the second argument in SetConnection

                report.DataSourceConnections(connection.ServerName, connection.DatabaseName).SetConnection("", gDataBasePath, "", gDBPwd)
            Next

            ' A cancel that arrived during setup stops the run before any record.
            If (BackgroundWorker1.CancellationPending) Then
                e.Cancel = True
                Exit Sub
            End If

            StartedAtFirst = Now
            ' iReportCount is 0 on a first run after Load and holds the count at cancel after
            ' Resume.
            sRptCount = iReportCount

            ' In consolidated mode the rows are grouped to one per Internal_Identifier and
            ' TDS_Section pair, and gSelectedRecs is replaced, so Dallalin_Data returns the grouped
            ' table afterwards.
            If Not gIsRecordWise Then
                dtConsole = dshHelper.SelectGroupByInto("DeducteeList", gSelectedRecs, "PID,Deductee_PAN,Internal_Identifier,Deductee_Name,TDS_Section,Certificate_Number", "", "Internal_Identifier,TDS_Section")
                gSelectedRecs = dtConsole
            End If

            Dim sIdentifierSuffix As String = ""

            ' Starts at iStoppedAt: 0 on a first run, the cancelled index on Resume. The loop
            ' bound is the row count of gSelectedRecs after any grouping above.
            For i = iStoppedAt To gSelectedRecs.Rows.Count - 1 'For Conslidate
                lPdfFileName = ""
                Application.DoEvents()
                'KB : 1.1 - Inclusion of Trace ID to Certificate Number
                'and to maintain certificate uniqueness as same Certificate Number is generated for PAN not provided.

                sIdentifierSuffix = IIf(Trim(gSelectedRecs.Rows(i).Item("Internal_Identifier").ToString) = "", "", "/" & gSelectedRecs.Rows(i).Item("Internal_Identifier").ToString)
                ' Incremented for every record, including ones that already carry a certificate
                ' number or later fail, and kept in the options, which UpdateOptions saves.
                gLastSNo = gLastSNo + 1
                gOptionsDT.Rows(0).Item("LastSNo") = gLastSNo


                'start (for orignal cert)
                If gSelectedRecs.Rows(i).Item("Certificate_Number").ToString = "" Then

                    If Not txtNarrateCertNo.Text = "" Then
                        If gIsRecordWise Then sCertNo = txtNarrateCertNo.Text & "/" & gSelectedRecs.Rows(i).Item("TDS_Section").ToString & sIdentifierSuffix & "/" & gSelectedRecs.Rows(i).Item("PID").ToString & "/" & gLastSNo Else sCertNo = txtNarrateCertNo.Text & "/" & gSelectedRecs.Rows(i).Item("TDS_Section").ToString & sIdentifierSuffix & "/" & gLastSNo
                    Else
                        If gIsRecordWise Then sCertNo = Trim(Split(gSelectedRecs.Rows(i).Item("TDS_Section").ToString, "-")(0)) & sIdentifierSuffix & "/" & gLastSNo Else sCertNo = gSelectedRecs.Rows(i).Item("PID").ToString & "/" & Trim(Split(gSelectedRecs.Rows(i).Item("TDS_Section").ToString, "-")(0)) & sIdentifierSuffix & "/" & gLastSNo
                    End If

                Else
                    sCertNo = gSelectedRecs.Rows(i).Item("Certificate_Number").ToString
                End If
                'end

                StartedAt = Now

                ' pan1 is the PAN in square brackets, or empty when the PAN is blank.
                Dim pan1 As String = IIf(Trim(gSelectedRecs.Rows(i).Item("Deductee_PAN").ToString) = "", "", "[" & gSelectedRecs.Rows(i).Item("Deductee_PAN").ToString & "]")

                ' The name rule comes from the wizard's choice. Identifier and name fall back to
                ' the PID when blank, and PAN falls back to the PID for PANNOTAVBL and PANAPPLIED.
                ' System and any other choice give PID, underscore, bracketed PAN and suffix: PID
                ' 7, PAN P1 and identifier T12 give 7_[P1]/T12.pdf, which the replacement below
                ' turns into 7_[P1]_T12.pdf.
                Select Case cmbPdfname.Text

                    Case "Certificate Number"

                        lPdfFileName = sCertNo & ".pdf"

                    Case "Internal Identification Number"

                        If gSelectedRecs.Rows(i).Item("Internal_Identifier").ToString <> "" Then lPdfFileName = gSelectedRecs.Rows(i).Item("Internal_Identifier").ToString & ".pdf"
                        If gSelectedRecs.Rows(i).Item("Internal_Identifier").ToString = "" Then lPdfFileName = gSelectedRecs.Rows(i).Item("PID").ToString & ".pdf"

                    Case "Name"

                        If gSelectedRecs.Rows(i).Item("Deductee_Name").ToString <> "" Then lPdfFileName = gSelectedRecs.Rows(i).Item("Deductee_Name").ToString & ".pdf"
                        If gSelectedRecs.Rows(i).Item("Deductee_Name").ToString = "" Then lPdfFileName = gSelectedRecs.Rows(i).Item("PID").ToString & ".pdf"

                    Case "PAN"

                        If gSelectedRecs.Rows(i).Item("Deductee_PAN").ToString <> "PANNOTAVBL" And gSelectedRecs.Rows(i).Item("Deductee_PAN").ToString <> "PANAPPLIED" Then lPdfFileName = gSelectedRecs.Rows(i).Item("Deductee_PAN").ToString & ".pdf" Else lPdfFileName = gSelectedRecs.Rows(i).Item("PID").ToString & ".pdf"

                    Case "System"

                        lPdfFileName = gSelectedRecs.Rows(i).Item("PID").ToString & "_" & pan1 & sIdentifierSuffix & ".pdf"

                    Case Else

                        lPdfFileName = gSelectedRecs.Rows(i).Item("PID").ToString & "_" & pan1 & sIdentifierSuffix & ".pdf"

                End Select

                ' Record-wise mode overrides every choice with the PID alone.
                If gIsRecordWise Then lPdfFileName = gSelectedRecs.Rows(i).Item("PID").ToString & ".pdf"
                ' Forward and back slashes become underscores, so a certificate number such as
                ' ABC/194C/15 gives the single file name ABC_194C_15.pdf rather than nested
                ' folders.
                lPdfFileName = Replace(Replace(lPdfFileName, "/", "_"), "\", "_")

                ' Files go into one subfolder per TDS_Section value under gSignedPath, created
                ' when missing.
                If Not Directory.Exists(gSignedPath & "\" & gSelectedRecs.Rows(i).Item("TDS_Section").ToString) Then My.Computer.FileSystem.CreateDirectory(gSignedPath & "\" & gSelectedRecs.Rows(i).Item("TDS_Section").ToString)

                Ofile = gSignedPath & "\" & gSelectedRecs.Rows(i).Item("TDS_Section").ToString & "\" & lPdfFileName

                ' The cancellation check directly after the pause lets a Yes in btnCancel_Click
                ' stop the run before this record is generated.
                pauseCreating.WaitOne()
                If (BackgroundWorker1.CancellationPending) Then
                    e.Cancel = True
                    Exit Sub

                End If

                ' gIsOriginal is set for each record before GenerateForm16A: True when the
                ' Internal_Identifier is blank.
                If gSelectedRecs.Rows(i).Item("Internal_Identifier").ToString = "" Then
                    gIsOriginal = True

                Else
                    gIsOriginal = False
                End If


                ' GenerateForm16A writes the PDF to Ofile; an empty returned string counts as
                ' success, and any other text is the failure message.
                sStatus = GenerateForm16A(gSelectedRecs.Rows(i).Item("Internal_Identifier").ToString, Ofile, gSelectedRecs.Rows(i).Item("TDS_Section").ToString, gSelectedRecs.Rows(i).Item("Deductee_PAN").ToString, gSelectedRecs.Rows(i).Item("PID").ToString)

                If sStatus = "" Then
                    sRptCount += 1
                    If Not gAllowSigning Then

                    Else
                        If gSign = True Then
                            ' When passwords are on, the deductee's PAN becomes the user password;
                            ' the placeholder values PANNOTAVBL, PANAPPLIED and PANINVALID, and
                            ' blanks, give no password.
                            If gAddPwd Then PassStr = gSelectedRecs.Rows(i).Item("Deductee_PAN").ToString Else PassStr = ""

                            Me.Invoke(Sub() lblStatus.Text = "Signing Certificate ...")
                            Application.DoEvents()

                            If PassStr = "PANNOTAVBL" Or PassStr = "PANAPPLIED" Or PassStr = "PANINVALID" Or Trim(PassStr) = "" Then PassStr = ""

                            ' A failed signing ends the whole run, and Exit Sub also skips writing
                            ' F16ACreationLog.xml and the log text after the loop.
                            If SignPDF(Ofile, PassStr) = False Then
                                Exit Sub
                            End If
                        End If
                    End If

                    ' Columns are filled by index in CreateUpdateTable's order; column 0 gets the
                    ' PID in record-wise mode and the Internal_Identifier otherwise.
                    Dim updRow As DataRow = gUpdateTable.Rows.Add()

                    If gIsRecordWise Then updRow.Item(0) = gSelectedRecs.Rows(i).Item("PID").ToString Else updRow.Item(0) = gSelectedRecs.Rows(i).Item("Internal_Identifier").ToString
                    updRow.Item(1) = "Created On " & Now
                    updRow.Item(2) = sCertNo
                    updRow.Item(3) = Ofile
                Else
                    ' A failed record is logged and jumps past the progress update and the cancel
                    ' check, so it advances neither sRptCount nor the progress bar.
                    My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\TDSCertificates_Generation.log", vbCrLf & sEmpCode & " - " + sStatus, True)
                    GoTo Skip
                End If

                ' Whole seconds taken by this record alone; the remaining-time estimate multiplies
                ' it by the records left.
                TimeTakenPerPdf = DateDiff(DateInterval.Second, StartedAt, Now)
                Me.Invoke(Sub() ProgressBar1.Value += 1)
                Me.Invoke(Sub() dgvProcess.Rows(0).Cells(1).Value = sRptCount)
                Me.Invoke(Sub() Me.Text = CStr(sRptCount) + "/" + CStr(gSelectedRecs.Rows.Count))
                Me.Invoke(Sub() dgvProcess.Rows(1).Cells(1).Value = gSelectedRecs.Rows.Count)
                Application.DoEvents()

                ' Estimate: with 100 rows, sRptCount 10 and 3 seconds for this record, (100 - 1 -
                ' 10) × 3 = 267 seconds. Time left is shown only when the record took at least a
                ' second. The end time is now plus the estimate, added as minutes above 60 seconds
                ' (267 / 60 = 4.45) and as seconds otherwise, both giving the same time.
                If TimeTakenPerPdf > 0 Then Me.Invoke(Sub() dgvProcess.Rows(3).Cells(1).Value = SecondsToText((gSelectedRecs.Rows.Count - 1 - sRptCount) * TimeTakenPerPdf))
                If (gSelectedRecs.Rows.Count - 1 - sRptCount) * TimeTakenPerPdf > 60 Then
                    Me.Invoke(Sub() dgvProcess.Rows(4).Cells(1).Value = Format((Now).AddMinutes((gSelectedRecs.Rows.Count - 1 - sRptCount) * TimeTakenPerPdf / 60), "hh:mm:ss tt"))
                Else
                    Me.Invoke(Sub() dgvProcess.Rows(4).Cells(1).Value = Format((Now).AddSeconds((gSelectedRecs.Rows.Count - 1 - sRptCount) * TimeTakenPerPdf), "hh:mm:ss tt"))
                End If


                ' Elapsed time counts from StartTime, which is set again each time the worker
                ' starts, including on Resume.
                Me.Invoke(Sub() dgvProcess.Rows(5).Cells(1).Value = SecondsToText(DateDiff(DateInterval.Second, StartTime, Now)))

                Me.Invoke(Sub() lblStatus.Text = "Certificate Created")
                Application.DoEvents()

                ' Checked after the record, so a cancel requested while it was being generated
                ' stops the run once that file is complete.
                If BackgroundWorker1.CancellationPending Then
                    e.Cancel = True
                    Exit Sub
                End If

Skip:


            Next
            ' The new creation table replaces any earlier file of the same name.
            If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\F16ACreationLog.xml") Then
                My.Computer.FileSystem.DeleteFile(My.Application.Info.DirectoryPath & "\F16ACreationLog.xml")
            End If

            gUpdateTable.WriteXml(My.Application.Info.DirectoryPath & "\F16ACreationLog.xml", False)
            ' This text is what Dallalin_GetGeneratingLog returns.
            gDallalin_GetGeneratingLog = IIf(File.Exists(My.Application.Info.DirectoryPath & "\TDSCertificates_Generation.log") = True, My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\TDSCertificates_Generation.log"), "")

        Catch ex As Exception
            ' Catching here means RunWorkerCompleted sees no error, and a failure before the XML
            ' write leaves F16ACreationLog.xml unwritten.
            Log_Entry("Error while generating Form16A. Error: " + ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Copies the wizard's current control values into the globals that DoWork and the signing code
    ''' read, and takes the last serial number from the options table. Errors are shown in a message
    ''' box and not rethrown, so DoWork continues with whatever was copied before the error.
    ''' </summary>
    Public Sub GetOptions()

        Try
            Dim dTab As DataTable = gOptionsDT
            If Not My.Computer.FileSystem.DirectoryExists(gSignedPath) Then My.Computer.FileSystem.CreateDirectory(gSignedPath)
            gSignedPath = tbDestFolder.Text
            gSign = CheckDSC.Checked
            gAddPwd = CheckBoxAddPassword.Checked
            gIsShowLogo = chkShowLogo.Checked
            gIsShowScannedSign = chkScannedSign.Checked
            gIsMarkDuplicate = chkDuplicate.Checked
            gFooterName = txtFooterName.Text
            gPDFName = cmbPdfname.Text
            ' The default file and UpdateOptions both write 12 columns, so both pass this test;
            ' otherwise gLastSNo is set to Nothing.
            If dTab.Columns.Count > 10 Then gLastSNo = CDec(dTab.Rows(0).Item("LastSNo")) Else gLastSNo = Nothing

        Catch ex As Exception
            MsgBox("Error While Getting Options before creating Form16A at GetOptions(). Error:" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Runs after every worker finish, cancelled or not.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted

        ' Saves the last serial number used, also after a cancel.
        UpdateOptions()
        report.Close()
        ' After a cancel the wizard stays open, so that Resume can go on from the stopped record.
        If e.Cancelled And btnCancel.Text = "Resume" Then Exit Sub
        ' Time taken counts from StartedAtFirst, which DoWork sets just before its loop on each
        ' start, so after a Resume it covers only the resumed part. The answer is read before the
        ' form closes, and the folder is opened afterwards.
        Dim ans As MsgBoxResult = MsgBox("Finished Creating Form16A. Time taken " & SecondsToText(DateDiff(DateInterval.Second, StartedAtFirst, Now)) & ". Do you wish to open the folder containing the TDS Certificates.", MsgBoxStyle.YesNo Or MsgBoxStyle.Information)
        ProgressBar1.Visible = False
        Me.ParentForm.Close()
        If ans = MsgBoxResult.Yes Then Process.Start(gSignedPath)

    End Sub

    ''' <summary>
    ''' Only .pfx files are offered here, although Cert also loads DER and PEM files named in
    ''' tbCert.
    ''' </summary>
    Private Sub btnBrowseCert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseCert.Click

        openDialogCert.Filter = "Personal Information Exchange (*.pfx) |*.pfx"
        openDialogCert.Title = "Select The Pfx File To Sign Form16"
        If (openDialogCert.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            tbCert.Text = openDialogCert.FileName
        End If

    End Sub

    ''' <summary>
    ''' The two boxes mirror each other: setting one fires the other's handler, which writes back
    ''' the value the first already has, so no further CheckedChanged event is raised and the
    ''' exchange stops.
    ''' </summary>
    Private Sub chkRecord_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRecord.CheckedChanged

        chkConolidate.Checked = Not chkRecord.Checked

    End Sub

    Private Sub chkConolidate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConolidate.CheckedChanged

        chkRecord.Checked = Not chkConolidate.Checked

    End Sub

    ''' <summary>
    ''' Rebuilds the options file from the controls in twelve columns, deleting and rewriting it,
    ''' then reloads gOptionsDT from the new file. PdfName is saved only in consolidated mode and is
    ''' System otherwise. IgnoreSchema means values come back as text, which fillExistingOptions and
    ''' GetOptions convert. Any failure shows a message and returns False.
    ''' </summary>
    Public Function UpdateOptions() As Boolean

        Dim dTab As New DataTable
        Try
            dTab.TableName = "Options"
            dTab.Columns.Add("SignedPDFPath")
            dTab.Columns.Add("PageFooterName")
            dTab.Columns.Add("PdfName")
            dTab.Columns.Add("IsSign")
            dTab.Columns.Add("MarkDuplicate")
            dTab.Columns.Add("ShowLogo")
            dTab.Columns.Add("ShowScannedSign")
            dTab.Columns.Add("IsAddPassword")
            dTab.Columns.Add("IsRecordwise")
            dTab.Columns.Add("ShowSignAllPages")
            dTab.Columns.Add("PrintDSC")
            dTab.Columns.Add("LastSNo")

            dTab.Rows.Add()
            dTab.Rows(0).Item("SignedPDFPath") = tbDestFolder.Text
            dTab.Rows(0).Item("PageFooterName") = txtFooterName.Text
            If chkConolidate.Checked Then dTab.Rows(0).Item("PdfName") = cmbPdfname.Text Else dTab.Rows(0).Item("PdfName") = "System"
            dTab.Rows(0).Item("IsSign") = CheckDSC.Checked
            dTab.Rows(0).Item("MarkDuplicate") = chkDuplicate.Checked
            dTab.Rows(0).Item("ShowLogo") = chkShowLogo.Checked
            dTab.Rows(0).Item("ShowScannedSign") = chkScannedSign.Checked
            dTab.Rows(0).Item("IsAddPassword") = CheckBoxAddPassword.Checked
            dTab.Rows(0).Item("IsRecordwise") = chkRecord.Checked
            dTab.Rows(0).Item("ShowSignAllPages") = chkShowonAllPages.Checked
            dTab.Rows(0).Item("PrintDSC") = chkPrintDSC.Checked
            ' LastSNo is carried over from the options already loaded, where a run keeps the last one used.
            If gOptionsDT.Rows.Count > 0 Then dTab.Rows(0).Item("LastSNo") = gOptionsDT.Rows(0).Item("LastSNo").ToString Else dTab.Rows(0).Item("LastSNo") = 0
            IO.File.Delete(gOptionsXMLPath)
            dTab.WriteXml(gOptionsXMLPath, XmlWriteMode.IgnoreSchema)

            gOptionsDT = ReadXMLToDT(gOptionsXMLPath).Tables("Options")

            Return True

        Catch ex As Exception
            MsgBox("Error while updating options. Error: " & ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends a line break and the text to sLogFile. Nothing is assigned to the result, so it
    ''' returns the default False; callers in this file ignore it, and a failed write throws to the
    ''' caller.
    ''' </summary>
    Public Function Log_Entry(ByVal Log As String) As Boolean
        My.Computer.FileSystem.WriteAllText(sLogFile, vbCrLf & Log, True)
    End Function

    ''' <summary>
    ''' The generation loop reads the columns PID, Internal_Identifier, Deductee_Name, Deductee_PAN,
    ''' TDS_Section and Certificate_Number by name, and consolidated mode groups on
    ''' Internal_Identifier and TDS_Section.
    ''' </summary>
    <System.ComponentModel.Description("Data Which Certificates Are To Be Generate. The Data Should Include <PID><DID><Internal_Identifier><Name><PAN><Email><Section>")> _
    Public Property Dallalin_Data() As DataTable
        Get
            Return gSelectedRecs
        End Get
        Set(ByVal Value As DataTable)
            gSelectedRecs = Value
        End Set
    End Property

    ''' <summary>
    ''' The file must exist when a run starts; it is decrypted to the temp folder and loaded as the
    ''' report.
    ''' </summary>
    <System.ComponentModel.Description("Sets Dallalin Report Path")> _
    Public Property Software_CrystalReportPath() As String
        Get
            Return gCrystalReportPath
        End Get
        Set(ByVal Value As String)
            gCrystalReportPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Must name an existing file; every data source connection of the report is pointed at it.
    ''' </summary>
    <System.ComponentModel.Description("Sets Database Path For Report")> _
    Public Property Software_DatabasePath() As String
        Get
            Return gDataBasePath
        End Get
        Set(ByVal Value As String)
            gDataBasePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Used as the key when the report file is decrypted.
    ''' </summary>
    <System.ComponentModel.Description("Sets To Use Decrypt Reports")> _
    Public Property Dallalin_ProductID() As String
        Get
            Return gDallalinProductSEF
        End Get
        Set(ByVal Value As String)
            gDallalinProductSEF = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed as the password to each report data source connection.
    ''' </summary>
    <System.ComponentModel.Description("Sets Password")> _
    Public Property Dallalin_DB_Password() As String
        Get
            Return gDBPwd
        End Get
        Set(ByVal Value As String)
            gDBPwd = Value
        End Set
    End Property

    <System.ComponentModel.Description("Sets Dallalin Registration On Certificates")> _
    Public Property Dallalin_Is_Software_Registered() As Boolean
        Get
            Return gIsRegister
        End Get
        Set(ByVal Value As Boolean)
            gIsRegister = Value
        End Set
    End Property

    <System.ComponentModel.Description("Sets Record Selection For Certificates")> _
    Public Property Dallalin_RecordSelectionFormula() As String
        Get
            Return gRecordSelectionFormula
        End Get
        Set(ByVal Value As String)
            gRecordSelectionFormula = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter ignores its value; the text is filled at the end of a run whose loop completed.
    ''' </summary>
    <System.ComponentModel.Description("Provides Certificate Generation Log")> _
    Public Property Dallalin_GetGeneratingLog() As String
        Get
            Return gDallalin_GetGeneratingLog
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    ''' <summary>
    ''' The setter ignores its value. The table holds one row per created PDF (key, "Created On"
    ''' time, certificate number and output path) and is cleared when the control loads.
    ''' </summary>
    <System.ComponentModel.Description("Provides Certificate Numbers After Generation")> _
    Public Property Dallalin_Get_Dedutee_Certificate_Details() As DataTable
        Get
            Return gUpdateTable
        End Get
        Set(ByVal Value As DataTable)

        End Set
    End Property

    <System.ComponentModel.Description("Sets from date with in Period")> _
    Public Property Dallalin_PeriodFromDate() As DateTime
        Get
            Return gPeriodFrom
        End Get
        Set(ByVal Value As DateTime)
            gPeriodFrom = Value
        End Set
    End Property

    <System.ComponentModel.Description("Sets to date with in Period")> _
    Public Property Dallalin_PeriodToDate() As DateTime
        Get
            Return gPeriodTo
        End Get
        Set(ByVal Value As DateTime)
            gPeriodTo = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the signature widget's position and width in AddSignature.
    ''' </summary>
    <System.ComponentModel.Description("Sets to DSC in appropriate place according to the scanned signature")> _
    Public Property Dallalin_IsScannedSignAvbl() As Boolean
        Get
            Return gIsScanImgAvbl
        End Get
        Set(ByVal Value As Boolean)
            gIsScanImgAvbl = Value
        End Set
    End Property

    <System.ComponentModel.Description("Sets Quarterwise Acknowledgement Numbers (input as string array), length should be 4 and pass empty string where no Ack_No avble for respective quarters in Ascending Order. Example: {12345678954121,0,12345678954111,12345678954321,0} for {Q1,Q2,Q3,Q4}")> _
    Public Property Dallalin_Quarters_Ack_Nos() As String()
        Get
            Return gQuarterly_Ack_Nos
        End Get
        Set(ByVal Value As String())
            gQuarterly_Ack_Nos = Value
        End Set
    End Property
    ''' <summary>
    ''' Must be set before the control loads, since fillExistingOptions, called from Load, appends
    ''' it as a subfolder to the default destination.
    ''' </summary>
    <System.ComponentModel.Description("Sets Deductor's Name")> _
    Public Property Dallalin_DeductorName() As String
        Get
            Return gDeductorName
        End Get
        Set(ByVal Value As String)
            gDeductorName = Value
        End Set
    End Property

    ''' <summary>
    ''' Read at Load, where False turns off and locks signing, and in DoWork, where False skips
    ''' SignPDF.
    ''' </summary>
    <System.ComponentModel.Description("Sets Whether to digitally signed or not")> _
    Public Property Dallalin_AllowSigning() As Boolean
        Get
            Return gAllowSigning
        End Get
        Set(ByVal Value As Boolean)
            gAllowSigning = Value
        End Set
    End Property
    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked

        MsgBox("Here you can set prefix to certificate number. The certificate number will contain your prefix word, Section Code(SEC) and Internal Identication Number(IINO).", MsgBoxStyle.Information)

    End Sub

    ''' <summary>
    ''' The option to print the signature is available only while printing is allowed.
    ''' </summary>
    Private Sub CheckPrintAllow_CheckedChanged(sender As Object, e As EventArgs) Handles CheckPrintAllow.CheckedChanged
        chkPrintDSC.Enabled = CheckPrintAllow.Checked
    End Sub
End Class
