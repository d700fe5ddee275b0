' Generates Form16 PDF files for employee records on a background worker, optionally signing and
' password-protecting each one, and reports progress to the control's grid, label and progress
' bar. The worker first prepares shared state: the error log, the run log, options, certificate,
' the decrypted Crystal Reports template and its database connections, and an empty gUpdateTable.
' Normal mode then renders one PDF per row of gSelectedRecs. Turbo mode renders batches of up to
' 100 rows of gDS_Data's F16 table into one temporary PDF, which Main_Split cuts into per-employee
' files. Both modes add one row per created file to gUpdateTable.
#Region "Dallalin Imports"

Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Data.OleDb


Imports System.Threading
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

#End Region

Partial Public Class Dallalin_Form16
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Runs on the worker's thread, so every UI change goes through Me.Invoke. Each finished run
    ''' sets e.Cancel before leaving, so a completion handler sees Cancelled even when all forms
    ''' were created. An exception thrown here reaches that handler as its error.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        ' Several of these locals are never read by the code below; the ones that matter are the
        ' loop counters, the timing values and the output file names.
        Dim bMoreRecords As Boolean = True
        Dim dtEndTime As DateTime
        Dim iRecCounter As Integer
        Dim iLoopCounter As Integer = 0
        Dim sPanString As String = ""
        Dim sOutputFileName As String = ""
        Dim sEmpSerialNo As String = ""
        Dim dSeconds As Long
        Dim sTempFilePath As String = ""
        Dim bExtraF16 As Boolean = False
        Dim sMSG As String
        Dim dtCurrentTime As DateTime
        Dim dtStartTime As DateTime
        Dim sLog As String
        Dim dIntervalInSeconds As Double
        Dim ex As Exception
        Dim subreport As CrystalDecisions.CrystalReports.Engine.ReportDocument

        'Create temp file path
        Try
            ' Both the decrypted template and the later cleanup use this fixed path, so the
            ' template is always written over the same temp file.
            sTempFilePath = System.IO.Path.GetTempPath & "TempeForm16.rpt"
        Catch ex
            MsgBox("Unable to create temp file crystal report. Error: " & ex.Message)
        End Try

        'Delete previous error log 
        Try
            ' The error log is removed at the start so that, when it is opened at the end, it
            ' lists only this run's failures; a failed delete is ignored.
            If My.Computer.FileSystem.FileExists(System.IO.Path.GetTempPath + "\Form16Error.log") Then
                My.Computer.FileSystem.DeleteFile(System.IO.Path.GetTempPath + "\Form16Error.log")
            End If
        Catch ex1 As Exception
        End Try

        sLog = "Dallalin Digital Form16 Generator"
        sLog += vbCrLf & "*****************************"
        sLog += vbCrLf & "Emp Serial No" & vbTab & "Pan" & vbTab & "Name" & vbTab & "Date & Time"
        sLog += vbCrLf & "------------------------------------------------------------------------"

        ' Copies the two checkbox states into globals before rendering, where other code of the
        ' class can read them.
        gIsShareData = CheckBoxSharedata.Checked
        gIsShowBranding = CheckBoxAllowMITRBranding.Checked

        Try
            ' If the run log is missing it is created empty; if that fails the run is cancelled
            ' before anything is rendered.
            If My.Computer.FileSystem.FileExists(gLogfile) = False Then
                My.Computer.FileSystem.WriteAllText(gLogfile, String.Empty, False)
            End If
        Catch ex3 As Exception
            MsgBox("Error while creating form16 log file" & vbCrLf)
            e.Cancel = True
            Exit Sub
        End Try

        ' Grid row 2 holds the start time. Rows 0 and 1 hold the created and total counts, row 3
        ' the remaining time, row 4 the estimated finish clock and row 5 the elapsed time.
        Me.Invoke(Sub() dgvProcess.Rows(2).Cells(1).Value = Format(DateTime.Now, "hh:mm:ss tt"))

        ' The bar's maximum is the F16 row count in turbo mode and the selected row count
        ' otherwise. Turbo mode later switches the bar to marquee style.
        Me.Invoke(Sub() ProgressBar1.Maximum = 0)
        If chkTurbo.Checked Then
            Me.Invoke(Sub() ProgressBar1.Maximum = gDS_Data.Tables("F16").Rows.Count)
        Else
            Me.Invoke(Sub() ProgressBar1.Maximum = gSelectedRecs.Rows.Count)
        End If
        Me.Invoke(Sub() ProgressBar1.Minimum = 0)

        ' sRptCount counts created forms for this run and drives both the progress text and the
        ' final success check.
        sRptCount = 0
        dtStartTime = Now
        Me.Invoke(Sub() lblStatus.Text = "Applying settings ...")
        Application.DoEvents()
        ' Options must load before the template is used; if they don't, the run is cancelled.
        If GetOptions() = False Then
            MsgBox("Unable to apply options. System will exit creating form16.", MsgBoxStyle.Critical)
            e.Cancel = True
            Exit Sub
        End If
        ' Alternate 12BA headings replace g12BAHeads only when they were changed and the XML file
        ' exists; otherwise the existing table stays.
        If gIs12BAHeadsChanged Then
            If System.IO.File.Exists(gAlterHeadingsXMLPath) Then
                g12BAHeads = Get_AH()
                g12BAHeads.TableName = "Alter_Headings"
            End If
        End If

        Me.Invoke(Sub() lblStatus.Text = "Getting certificate details ...")
        Application.DoEvents()
        ' The certificate is only needed when signing. Here a failure throws instead of
        ' cancelling, so the run ends with an error.
        If gSign = True Then
            'Get certificate
            If Cert() Is Nothing Then
                MsgBox("Failed to load encryption certificate", MsgBoxStyle.Critical)
                Throw New System.Exception("Failed to load encryption certificate")        'Create a new Exception
            End If
        End If

        Me.Invoke(Sub() lblStatus.Text = "Checking disk space ...")
        Application.DoEvents()

        Me.Invoke(Sub() lblStatus.Text = "Please wait starting ...")
        Me.Invoke(Sub() Me.Text = "Please wait starting ...")
        Me.Invoke(Sub() dgvProcess.Rows(0).Cells(1).Value = "")   'No of F16CAA created
        Me.Invoke(Sub() dgvProcess.Rows(1).Cells(1).Value = "")   'Total F16CAA
        Application.DoEvents()
        dtEndTime = Now
        'Load Template in temp folder
        Me.Invoke(Sub() lblStatus.Text = "Loading Form16 ...")
        Try
            ' The encrypted template is decrypted into sTempFilePath and then loaded from there. A
            ' failure at either step cancels the run before any record is touched.
            report = New CrystalDecisions.CrystalReports.Engine.ReportDocument
            DallalinUtilsLibrary.Dallalin_Class_EncryptDecrypt.Decrypt(sTemplatePath & "NewForm16_2010.Sef", sTempFilePath, gDallalinProductID, False)
            Application.DoEvents()
            report.Load(sTempFilePath) 'Load Main report
            Application.DoEvents()
        Catch ex4 As Exception
            MsgBox("Error while loading crystal report. System will exit Create Form16." + ex4.Message, MsgBoxStyle.Critical)
            e.Cancel = True
            Exit Sub
        End Try

        'Set New database path to the new report 
        Try
            'Change main rpt db path
            For Each connection In report.DataSourceConnections
                ' Every connection of the main report is pointed at gFileDataPath with gDBPwd,
                ' keyed by its current server and database names.
                report.DataSourceConnections.Item(connection.ServerName, connection.DatabaseName).SetConnection("", gFileDataPath, "", gDBPwd)
            Next

            'Change sub rpt db path
            For Each subreport In report.Subreports
                For Each connection In subreport.DataSourceConnections
                    ' Each subreport gets the same retargeting. The loop variable is kept outside
                    ' the Try so that the error message can name the subreport that failed.
                    subreport.DataSourceConnections.Item(connection.ServerName, connection.DatabaseName).SetConnection("", gFileDataPath, "", gDBPwd)
                Next
            Next
            ' The Options table is bound to gOptionsDt in memory rather than read through the
            ' connection.
            report.Database.Tables("Options").SetDataSource(gOptionsDt)
        Catch ex5 As Exception
            ' This failure is only reported; the run continues with whatever connections were
            ' already set.
            MsgBox("Error while asigning database to report. Error :" & ex5.Message & vbCrLf & "Sub Report Name: " & If(subreport Is Nothing, "", subreport.Name))
        End Try

        'Add columns to the update table
        CreateUpdateTable()
        ' gUpdateTable starts empty, so its row index can follow iRecCounter from 0 in either
        ' mode.
        gUpdateTable.Rows.Clear()

        Me.Invoke(Sub() lblStatus.Text = "Creating F16 ...")
        Application.DoEvents()


        'Start looping one record at a time
        If chkTurbo.Checked = False Then
            ' gPwd is overwritten with the name of the gSelectedRecs column that supplies the
            ' password. For example, "Date of Birth" becomes "DOB". Any other value is left as it
            ' is and used as a column name.
            Select Case gPwd 'assigning password to spassword 
                Case "PAN"
                    gPwd = "PAN"
                Case "Date of Birth"
                    gPwd = "DOB"
                Case "Employee Serial Number"
                    gPwd = "EmpCode"
                Case "Security Field"
                    gPwd = "SecurityFld"
            End Select

            iRecCounter = 0
            ' Normal mode: one record per iteration, each rendered, optionally signed, then
            ' recorded.
            For i As Integer = 0 To gSelectedRecs.Rows().Count - 1

                'Start timer from here
                'extracting data for form16

                iLoopCounter = iLoopCounter + 1
                ' dtEndTime marks the start of this record, so the interval measured later covers
                ' a single record.
                dtEndTime = Now

                ' WaitOne blocks while pauseCreating is unsignalled, which holds the loop between
                ' records. Cancellation is only checked once it is released.
                pauseCreating.WaitOne()
                If BackgroundWorker1.CancellationPending Then   'Check if cancel clicked
                    e.Cancel = True
                    Exit Sub
                End If

                ' Rows with EmpCode, PAN and Form16Date all empty are skipped. They don't advance
                ' the bar but still count toward the total compared at the end.
                If gSelectedRecs.Rows(i).Item("EmpCode").ToString = "" And gSelectedRecs.Rows(i).Item("PAN").ToString = "" And gSelectedRecs.Rows(i).Item("Form16Date").ToString = "" Then
                Else
                    ' The file name comes from the setting in gPDFName. For EmpCode "E01" with PAN
                    ' "P1", "System" gives "E01[P1].pdf". "PAN" with an empty PAN gives
                    ' "E01[PANNOTAVBL].pdf". Any other setting leaves the previous record's name
                    ' in place.
                    Select Case gPDFName
                        Case "Email Address"
                            If Trim(gSelectedRecs.Rows(i).Item("Email").ToString) <> "" Then
                                sOutputFileName = Trim(gSelectedRecs.Rows(i).Item("Email").ToString) & ".pdf"
                            Else
                                sOutputFileName = Trim(gSelectedRecs.Rows(i).Item("EmpCode").ToString) & "[EMAILNOTAVBL]" & ".pdf"
                            End If

                        Case "Employee Serial Number"
                            sOutputFileName = Trim(gSelectedRecs.Rows(i).Item("EmpCode").ToString) & ".pdf"

                        Case "PAN"
                            If Trim(gSelectedRecs.Rows(i).Item("PAN").ToString) <> "" Then
                                sOutputFileName = Trim(gSelectedRecs.Rows(i).Item("PAN").ToString) & ".pdf"
                            Else
                                sOutputFileName = Trim(gSelectedRecs.Rows(i).Item("EmpCode").ToString) & "[PANNOTAVBL]" & ".pdf"
                            End If

                        Case "System"
                            sPanString = IIf(Trim(gSelectedRecs.Rows(i).Item("PAN").ToString) = "", "", "[" & gSelectedRecs.Rows(i).Item("PAN").ToString & "]")
                            sOutputFileName = gSelectedRecs.Rows(i).Item("EmpCode").ToString & sPanString & ".pdf"
                    End Select

                    'Replace characters in filename
                    sOutputFileName = ReplaceCharsinFilename(sOutputFileName)

                    'Check if unsigned path exists
                    If Directory.Exists(gUnsignedPath) = False Then
                        ' The output folders are checked for every record, so they are recreated
                        ' if removed during a run.
                        Directory.CreateDirectory(gUnsignedPath)
                    End If

                    'Check if signed path exists
                    If Directory.Exists(gSignedPath) = False Then
                        Directory.CreateDirectory(gSignedPath)
                    End If

                    ' Unsigned and signed copies share one file name and differ only in folder;
                    ' "/" is used as the separator.
                    Ifile = gUnsignedPath + "/" + sOutputFileName
                    Ofile = gSignedPath + "/" + sOutputFileName

                    gTotalTDSTotalTaxPaidOnPerquisite = gSelectedRecs.Rows(i).Item("TotalTDSTotalTaxPaidOnPerquisite").ToString
                    sEmpCode = gSelectedRecs.Rows(i).Item("EmpCode").ToString
                    ' The authorised signatory's own record is skipped only when the matching
                    ' checkbox is ticked; the codes are compared after trimming.
                    If Trim(sEmpCode) = Trim(txtAuthEmpCode.Text) Then
                        If CheckBoxNotCreateForm16.Checked Then
                            GoTo nextrec
                        End If
                    End If

                    If gShowPreTDS Then
                        gPreEmplrTDS = gSelectedRecs.Rows(i).Item("PreEmplrTDS").ToString  'No need of format function
                    End If

                    'create form16 here
                    If BackgroundWorker1.CancellationPending Then   'Check if cancel clicked
                        e.Cancel = True
                        Exit Sub
                    End If

                    Me.Invoke(Sub() lblStatus.Text = "Reading Data ...")
                    Application.DoEvents()

                    'Checking whether the data has been downloaded from the myitreturn site

                    If InStr(gSelectedRecs.Rows(i).Item("myITreturnString").ToString, "myITreturn.com", CompareMethod.Text) <= 0 Then
                        GoTo nextrec
                    End If

                    Me.Invoke(Sub() Me.Text = i & "/" & gSelectedRecs.Rows.Count)
                    Me.Invoke(Sub() lblStatus.Text = "Creating Form16 ...")
                    Application.DoEvents()
                    gPreEmplrIncome = gSelectedRecs.Rows(i).Item("PreEmplrIncome").ToString

                    ' GenerateForm16 writes the PDF to Ifile and returns an error text.
                    ' ChangeToHttps and AttachPDF then run on that path whatever the result.
                    sMSG = GenerateForm16(sEmpCode, Ifile)
                    ChangeToHttps(Ifile)
                    AttachPDF(sEmpCode, Ifile)
                    If sMSG = "" Then 'message is blank means Form16 is successfully created
                        sRptCount = sRptCount + 1

                        'Applying Password to Form16
                        'sign file here (input file, output file, password)
                        If gSign Then     'Sign form16 only if gSign is true
                            If CheckBoxAddPassword.Checked Then
                                ' The password is read from the column that gPwd was mapped to
                                ' above, after trimming. With the checkbox unticked the file is
                                ' signed without a password.
                                PassStr = Trim(gSelectedRecs.Rows(i).Item(gPwd).ToString)
                            Else
                                PassStr = ""
                            End If

                            Me.Invoke(Sub() lblStatus.Text = "Signing Form16 ...")
                            Application.DoEvents()
                            ' A signing failure ends the whole run, not just this record, so no
                            ' later record is processed; the report and its temp copy are released.
                            If SignPDF(Ifile, Ofile, PassStr) = False Then
                                report.Close()
                                If System.IO.File.Exists(sTempFilePath) Then System.IO.File.Delete(sTempFilePath)
                                Exit Sub
                            End If
                            ' The unsigned copy is deleted only after a successful signing and
                            ' only when the user asked for it.
                            If chkDeleteUnsigned.Checked Then
                                If System.IO.File.Exists(Ifile) Then System.IO.File.Delete(Ifile)
                            End If
                        End If

                        '****Updating Record****
                        'UPDATING record
                        Me.Invoke(Sub() lblStatus.Text = "Updating Record ...")
                        Application.DoEvents()
                        ' The new row is addressed by iRecCounter, which stays equal to the row
                        ' count because the table was cleared and the counter started at 0.
                        gUpdateTable.Rows.Add()
                        gUpdateTable.Rows(iRecCounter).Item("EmpNo") = sEmpCode
                        ' Ofile is recorded as the path here even when gSign is off, unlike turbo
                        ' mode, which picks the path by gSign.
                        gUpdateTable.Rows(iRecCounter).Item("PDFFilePath") = Ofile
                        gUpdateTable.Rows(iRecCounter).Item("Password") = PassStr
                        gUpdateTable.Rows(iRecCounter).Item("Status") = "Created on " & Format(Now, "dd/MM/yyyy hh:mm tt")
                        iRecCounter = iRecCounter + 1
                        'write to log
                        My.Computer.FileSystem.WriteAllText(gLogfile, vbCrLf & Trim(sEmpCode & vbTab & gSelectedRecs.Rows(i).Item("PAN").ToString) & vbTab & Trim(gSelectedRecs.Rows(i).Item("EmpName").ToString) & vbTab & Now, True)
                    Else
                        ' A failed record is shown in a message box that waits for the user, then
                        ' appended to the temp error log. The loop then moves on without advancing
                        ' the bar.
                        MsgBox("Form16 not created for : " & sEmpCode & ". Error : " & sMSG)
                        My.Computer.FileSystem.WriteAllText(System.IO.Path.GetTempPath + "\Form16Error.log", vbCrLf & sEmpCode & " - " & sMSG, True)
                        GoTo nextrec
                    End If
                    '*****************End ******

                    dIntervalInSeconds = DateDiff(DateInterval.Second, dtEndTime, Now)

                    Me.Invoke(Sub() ProgressBar1.Value += 1)
                    Me.Invoke(Sub() dgvProcess.Rows(0).Cells(1).Value = sRptCount)
                    Me.Invoke(Sub() Me.Text = sRptCount & "/" & gSelectedRecs.Rows.Count)
                    Me.Invoke(Sub() dgvProcess.Rows(1).Cells(1).Value = gSelectedRecs.Rows.Count)
                    Application.DoEvents()
                    'if necessory show info after endtime

                    If dIntervalInSeconds > 0 Then
                        ' Remaining time is rows left times this record's time. With 10 rows, 3
                        ' created and 2 seconds per record: (10 - 1 - 3) × 2 = 12 seconds.
                        Me.Invoke(Sub() dgvProcess.Rows(3).Cells(1).Value = SecondsToText((gSelectedRecs.Rows.Count - 1 - sRptCount) * dIntervalInSeconds))
                    End If

                    ' Estimates over 60 seconds are added as minutes, shorter ones as seconds;
                    ' both give the same finish clock. In the example above, 12 seconds is added
                    ' with AddSeconds.
                    If ((gSelectedRecs.Rows.Count - 1 - sRptCount) * dIntervalInSeconds) > 60 Then
                        Me.Invoke(Sub() dgvProcess.Rows(4).Cells(1).Value = Format(Now.AddMinutes(((gSelectedRecs.Rows.Count - 1 - sRptCount) * dIntervalInSeconds) / 60), "hh:mm:ss tt"))
                    Else
                        Me.Invoke(Sub() dgvProcess.Rows(4).Cells(1).Value = Format(Now.AddSeconds((gSelectedRecs.Rows.Count - 1 - sRptCount) * dIntervalInSeconds), "hh:mm:ss tt"))
                    End If

                    Me.Invoke(Sub() dgvProcess.Rows(5).Cells(1).Value = SecondsToText(DateDiff(DateInterval.Second, dtStartTime, Now)))

                    Me.Invoke(Sub() lblStatus.Text = "Form16 Created")
                    Application.DoEvents()
                End If

nextrec:
            Next i
            ' The report and its decrypted temp copy are released once all records have been
            ' tried.
            report.Close()
            report.Dispose()
            If System.IO.File.Exists(sTempFilePath) Then System.IO.File.Delete(sTempFilePath)

            'Display time required to create Form16 in Minutes
            dtCurrentTime = Now
            dSeconds = DateDiff(DateInterval.Second, dtStartTime, dtCurrentTime)
            dIntervalInSeconds = dSeconds

            ' Skipped and failed rows both make the count differ from the selected total, so the
            ' run reports some forms as not created.
            If sRptCount <> gSelectedRecs.Rows.Count Then
                If (MsgBox("Finished generating forms. Time taken " + SecondsToText(dIntervalInSeconds) _
                   + ". Seems to be some form16s not created, Click 'Yes' to see the Error log.", MsgBoxStyle.Information Or MsgBoxStyle.YesNo)) = MsgBoxResult.Yes Then
                    If My.Computer.FileSystem.FileExists(System.IO.Path.GetTempPath + "\Form16Error.log") Then
                        System.Diagnostics.Process.Start(System.IO.Path.GetTempPath + "\Form16Error.log")
                    End If
                End If
                ' Normal mode returns here in both branches, so the code after the If block runs
                ' only for turbo mode.
                e.Cancel = True
                Exit Sub
            Else
                If (MsgBox("Finished generating forms. Time taken " & SecondsToText(dIntervalInSeconds) & ". Click 'Yes' to open the Form16 folder.", MsgBoxStyle.Information Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then
                    If gSign = True Then           'if sign is true show signed folder else show unsigned folder
                        System.Diagnostics.Process.Start(gSignedPath)
                    Else
                        System.Diagnostics.Process.Start(gUnsignedPath)
                    End If
                End If
                e.Cancel = True
                Exit Sub
            End If
        Else
            'Turbo mode
            dtEndTime = Now
            iRecCounter = 0

            ' Turbo mode reads passwords from gDS_Data's F16 table, so the same settings map to
            ' that table's column names. For example, "PAN" becomes "Employee_PAN".
            Select Case gPwd 'assigning password to spassword 
                Case "PAN"
                    gPwd = "Employee_PAN"
                Case "Date of Birth"
                    gPwd = "Date_of_Birth"
                Case "Employee Serial Number"
                    gPwd = "Employee_Serial_Number"
                Case "Security Field"
                    gPwd = "SecurityField"
            End Select

            Me.Invoke(Sub() ProgressBar1.Style = ProgressBarStyle.Marquee)
            ' Batch size. DataSetBreak is the exclusive end of the current batch and grows by 100
            ' after each batch.
            Dim DataSetCount As Double = 100
            Dim DataSetBreak As Double = DataSetCount
            Dim lPdfFileCount As Integer
            Dim lRec As Integer
            Dim jTempFileCount As Integer
            Dim sTempPdfPath As String
            Me.Invoke(Sub() dgvProcess.Rows(0).Cells(1).Value = 0)  'No of F16CAA created
            Me.Invoke(Sub() dgvProcess.Rows(1).Cells(1).Value = gDS_Data.Tables.Item("F16").Rows.Count) 'Total F16CAA
            ' lPdfFileCount is moved forward inside the loop, so each iteration handles a whole
            ' batch rather than one row.
            For lPdfFileCount = 0 To gDS_Data.Tables.Item("F16").Rows.Count - 1
                ' Clone copies only the schema, so newDS starts with empty tables and receives
                ' just this batch's rows.
                Dim newDS As DataSet = gDS_Data.Clone

                dtEndTime = Now

                'Start timer from here
                pauseCreating.WaitOne()
                If BackgroundWorker1.CancellationPending Then   'Check if cancel clicked
                    e.Cancel = True
                    Exit Sub
                End If

                'Add deductor tables data
                newDS.Tables.Item("Deductor").Rows.Add(gDS_Data.Tables.Item("Deductor").Rows(0).ItemArray)

                Dim RecCounter As Integer = 0
                ' With 250 rows the batches are 0–99, 100–199 and 200–249, because the end is
                ' capped at the last row index.
                For lRec = lPdfFileCount To Math.Min(DataSetBreak - 1, gDS_Data.Tables.Item("F16").Rows.Count - 1)
                    'Add data to new dataset
                    For Each drF16 As DataRow In gDS_Data.Tables.Item("F16").Select("Employee_Serial_Number = '" + gDS_Data.Tables.Item("F16").Rows(lRec).Item("Employee_Serial_Number").ToString + "'", "Employee_Serial_Number")
                        newDS.Tables.Item(gDS_Data.Tables.Item("F16").TableName).Rows.Add(drF16.ItemArray)

                        For Each dr12BA As DataRow In gDS_Data.Tables.Item("12BA").Select("Employee_Serial_Number = '" + drF16("Employee_Serial_Number").ToString + "'", "Employee_Serial_Number")
                            newDS.Tables.Item("12BA").Rows.Add(dr12BA.ItemArray)
                        Next

                        For Each drAnxrD As DataRow In gDS_Data.Tables.Item("Annexure").Select("Employee_Serial_Number = '" + drF16("Employee_Serial_Number").ToString + "'", "Employee_Serial_Number")
                            newDS.Tables.Item("Annexure").Rows.Add(drAnxrD.ItemArray)
                        Next
                    Next
                Next

                DataSetBreak += DataSetCount
                ' After the inner loop lRec is one past the batch end. Setting lPdfFileCount to
                ' lRec - 1 lets the outer Next land on the next batch's first row.
                lPdfFileCount = lRec - 1
getrecount:
                'Create form16 here
                sTempPdfPath = System.IO.Path.GetTempFileName & ".pdf"
                Me.Invoke(Sub() lblStatus.Text = "Creating Form16 ...")
                Application.DoEvents()

                ' A non-empty result means rendering failed. Try_Again decides whether to retry;
                ' this code sets no retry limit and cancels the run when Try_Again gives up.
                If GenerateForm16_Turbo(newDS, sTempPdfPath) <> "" Then
                    Me.Invoke(Sub() lblStatus.Text = "Error occured trying to recover...")
                    Application.DoEvents()
                    If Try_Again() = False Then
                        MsgBox("Unable to recover error.", MsgBoxStyle.Critical)
                        e.Cancel = True
                        Exit Sub
                    Else
                        GoTo getrecount
                    End If
                End If

                'Calculating No of pdf's to be created
                If gIsGenerateSalaryAnnx And gISgenerateForm12BA Then
                    RecCounter = RecCounter + 5
                ElseIf Not gIsGenerateSalaryAnnx And gISgenerateForm12BA Then
                    RecCounter = RecCounter + 4
                ElseIf gIsGenerateSalaryAnnx And Not gISgenerateForm12BA Then
                    RecCounter = RecCounter + 5
                    bExtraF16 = True
                ElseIf Not gIsGenerateSalaryAnnx And Not gISgenerateForm12BA Then
                    RecCounter = RecCounter + 3
                End If

                'Splitting tempfiles
                Dim arrOrgFiles(newDS.Tables.Item("F16").Rows.Count - 1) As String
                Dim iSplitCounter As Integer = 0
                Dim arrPans(newDS.Tables.Item("F16").Rows.Count - 1) As String
                Dim arrSplFiles(newDS.Tables.Item("F16").Rows.Count - 1) As String
                Dim arrPwd(newDS.Tables.Item("F16").Rows.Count - 1) As String
                Dim sSection80G_GrossAmount1(newDS.Tables.Item("F16").Rows.Count - 1) As String

                ' Rows are read in Employee_Serial_Number order. The names are built by the same
                ' rules as in normal mode, but from the F16 columns.
                For Each drF16 As DataRow In newDS.Tables.Item("F16").Select("", "Employee_Serial_Number")
                    'Original file path
                    Select Case gPDFName
                        Case "Email Address"
                            If Trim(drF16("Email_Address").ToString) <> "" Then
                                sOutputFileName = Trim(drF16("Email_Address").ToString) & ".pdf"
                            Else
                                'Put email not available if the email address is not availble'
                                sOutputFileName = Trim(drF16("Employee_Serial_Number").ToString) & "[EMAILNOTAVBL]" & ".pdf"
                            End If
                        Case "Employee Serial Number"
                            sOutputFileName = Trim(drF16("Employee_Serial_Number").ToString) & ".pdf"
                        Case "PAN"
                            If Trim(drF16("Employee_PAN").ToString) <> "" Then
                                sOutputFileName = (Trim(drF16("Employee_PAN").ToString) & ".pdf")
                            Else
                                sOutputFileName = Trim(drF16("Employee_Serial_Number").ToString) & "[PANNOTAVBL]" & ".pdf"
                            End If
                        Case "System"
                            sPanString = IIf(Trim(drF16("Employee_PAN").ToString) = "", "", "[" & drF16("Employee_PAN").ToString & "]")
                            sOutputFileName = drF16("Employee_Serial_Number").ToString & sPanString & ".pdf"
                    End Select

                    sOutputFileName = ReplaceCharsinFilename(sOutputFileName)

                    sEmpSerialNo = Trim(drF16("Employee_Serial_Number").ToString)

                    'Check if unsigned path exists
                    If Directory.Exists(gUnsignedPath) = False Then
                        Directory.CreateDirectory(gUnsignedPath)
                    End If

                    'Check if signed path exists
                    If Directory.Exists(gSignedPath) = False Then
                        Directory.CreateDirectory(gSignedPath)
                    End If
                    Ifile = gUnsignedPath + "/" + sOutputFileName
                    Ofile = gSignedPath + "/" + sOutputFileName

                    arrOrgFiles(iSplitCounter) = Ifile
                    ' Despite its name, arrPans holds each employee's serial number.
                    arrPans(iSplitCounter) = sEmpSerialNo
                    arrSplFiles(iSplitCounter) = Ofile
                    ' In this mode the password depends on gAddPwd rather than on the checkbox
                    ' read in normal mode.
                    If gAddPwd Then   'Add password only if gAddPwd is set True
                        arrPwd(iSplitCounter) = drF16.Item(gPwd).ToString
                    Else        'If gAddPwd is false then sending blank so that no pwd will be shown 
                        arrPwd(iSplitCounter) = ""
                    End If

                    If chk80Cert.Checked Then
                        ' The 80G gross amount is passed per employee, as an empty text when null
                        ' and as 0 when the option is off.
                        sSection80G_GrossAmount1(iSplitCounter) = IIf(IsDBNull(drF16.Item("section80G_GrossAmount")), "", drF16.Item("section80G_GrossAmount"))
                    Else
                        sSection80G_GrossAmount1(iSplitCounter) = 0
                    End If

                    iSplitCounter += 1
                Next
                Me.Invoke(Sub() lblStatus.Text = "Organising F16 ...")
                Application.DoEvents()
                ' Main_Split receives the combined PDF, the target paths, RecCounter, the 80G
                ' amounts, the row count, the serial numbers and bExtraF16.
                Main_Split(sTempPdfPath, arrOrgFiles, RecCounter, sSection80G_GrossAmount1, newDS.Tables.Item("F16").Rows.Count, arrPans, bExtraF16)

                Try
                    ' The combined PDF is removed after splitting; a failed delete, such as a file
                    ' held open elsewhere, is ignored.
                    If System.IO.File.Exists(sTempPdfPath) Then System.IO.File.Delete(sTempPdfPath)
                Catch ioEx As Exception
                    'Ignore 'Used by other user error
                End Try

                'Signing splitted files
                Me.Invoke(Sub() lblStatus.Text = "Signing F16 ...")
                Application.DoEvents()
                For jTempFileCount = 0 To arrOrgFiles.Length - 1
                    ' Unlike normal mode, the unsigned file is deleted after signing whether or
                    ' not chkDeleteUnsigned is ticked. As in normal mode, a signing failure ends
                    ' the run and keeps that unsigned file.
                    If gSign = True Then
                        ' A signing failure returns at once, leaving the report loaded and later
                        ' batches unprocessed.
                        If SignPDF(arrOrgFiles(jTempFileCount), arrSplFiles(jTempFileCount), arrPwd(jTempFileCount)) = False Then Exit Sub
                        If System.IO.File.Exists(arrOrgFiles(jTempFileCount)) Then System.IO.File.Delete(arrOrgFiles(jTempFileCount))
                    End If

                    ' The created count goes up once per split file whether or not signing is on.
                    Me.Invoke(Sub() dgvProcess.Rows(0).Cells(1).Value += 1)
                Next
                ' dIntervalInSeconds here covers the whole batch, from its start to the end of
                ' signing.
                dIntervalInSeconds = DateDiff(DateInterval.Second, dtEndTime, Now)

                ' The rows are read in the same Employee_Serial_Number order that filled the arrays.
                iSplitCounter = 0
                For Each drF16 As DataRow In newDS.Tables.Item("F16").Select("", "Employee_Serial_Number")
                    'Updating record()
                    gUpdateTable.Rows.Add()
                    gUpdateTable.Rows(iRecCounter).Item("EmpNo") = drF16("Employee_Serial_Number").ToString()
                    ' The recorded path is the signed file when signing is on, and the unsigned
                    ' file otherwise.
                    gUpdateTable.Rows(iRecCounter).Item("PDFFilePath") = IIf(gSign = True, arrSplFiles(iSplitCounter), arrOrgFiles(iSplitCounter))
                    gUpdateTable.Rows(iRecCounter).Item("Password") = arrPwd(iSplitCounter)
                    gUpdateTable.Rows(iRecCounter).Item("Status") = "Created on " & Format(Now, "dd/MM/yyyy hh:mm tt")
                    iRecCounter = iRecCounter + 1
                    iSplitCounter += 1
                Next

                Me.Invoke(Sub() Me.Text = dgvProcess.Rows(0).Cells(1).Value & "/" & gDS_Data.Tables.Item("F16").Rows.Count)
                ' sRptCount is taken back from the grid's created-count cell so that the estimate
                ' uses the batch total.
                sRptCount = Val(dgvProcess.Rows(0).Cells(1).Value.ToString)
                If dIntervalInSeconds > 0 Then
                    ' Remaining time is batches left times the last batch's time. With 250 rows,
                    ' 100 created and 30 seconds per batch: (2.5 - 1.0) × 30 = 45 seconds.
                    Me.Invoke(Sub() dgvProcess.Rows(3).Cells(1).Value = SecondsToText(((gDS_Data.Tables.Item("F16").Rows.Count / DataSetCount) - (sRptCount / DataSetCount)) * dIntervalInSeconds))
                End If
                ' This threshold test divides the gSelectedRecs count, while the values shown use
                ' the F16 count.
                If (((gSelectedRecs.Rows.Count / DataSetCount) - (sRptCount / DataSetCount)) * dIntervalInSeconds) > 60 Then
                    Me.Invoke(Sub() dgvProcess.Rows(4).Cells(1).Value = Format(Now.AddMinutes((((gDS_Data.Tables.Item("F16").Rows.Count / DataSetCount) - (sRptCount / DataSetCount)) * dIntervalInSeconds) / 60), "hh:mm:ss tt"))
                Else
                    Me.Invoke(Sub() dgvProcess.Rows(4).Cells(1).Value = Format(Now.AddSeconds(((gDS_Data.Tables.Item("F16").Rows.Count / DataSetCount) - (sRptCount / DataSetCount)) * dIntervalInSeconds), "hh:mm:ss tt"))
                End If
                Me.Invoke(Sub() dgvProcess.Rows(5).Cells(1).Value = SecondsToText(DateDiff(DateInterval.Second, dtStartTime, Now)))

                Me.Invoke(Sub() lblStatus.Text = "Form16 Created")
                Application.DoEvents()

                'Recording in Database
                Me.Invoke(Sub() lblStatus.Text = "Updating Records ...")
                Application.DoEvents()

                ' Cancellation is also checked after each batch, once its files are already
                ' written and recorded.
                If BackgroundWorker1.CancellationPending Then   'Check if cancel clicked
                    e.Cancel = True
                    Exit Sub
                End If

            Next
        End If


        ' This is reached after turbo mode only; normal mode exits earlier.
        report.Close()
        ' Turbo mode releases the report and the decrypted template here. This is reached only
        ' after all batches have finished.
        report.Dispose()
        If System.IO.File.Exists(sTempFilePath) Then System.IO.File.Delete(sTempFilePath)

        'Display time required to create Form16 in Minutes
        dtCurrentTime = Now
        dSeconds = DateDiff(DateInterval.Second, dtStartTime, dtCurrentTime)
        dIntervalInSeconds = dSeconds
        ' In turbo mode the final message doesn't compare counts; it only offers to open the
        ' signed or unsigned folder.
        If (MsgBox("Finished generating forms. Time taken " & SecondsToText(dIntervalInSeconds) & ". Click 'Yes' to open the Form16 folder.", MsgBoxStyle.Information Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then
            If gSign = True Then           'if sign is true show signed folder else show unsigned folder
                System.Diagnostics.Process.Start(gSignedPath)
            Else
                System.Diagnostics.Process.Start(gUnsignedPath)
            End If
        End If
        e.Cancel = True
        Exit Sub


    End Sub

End Class
