' Sends one or two mails to each selected employee from a background worker and records each
' result. The main mail carries that employee's PDF plus extra attachments from the email control.
' btnStart sizes the progress bar and starts the worker. DoWork resets the result table with
' CreateUpdateTable, loads sender and transport settings with Email_Options, and then walks the
' selected rows. A ManualResetEvent shared with btnCancel holds the loop while the cancel
' confirmation is open, and the worker's cancel flag is checked before each employee and after its
' send. Each outcome goes to gUpdateTable and to EmailSendLog.Log in the options file's folder,
' and RunWorkerCompleted reports how the run ended and closes the form.
Imports System.IO
Imports System.Threading

Public Class FormProcess
    ' Closed while the confirm box of Cancel is open; the worker waits on it before each employee.
    Dim pauseSending As New ManualResetEvent(True)
    Dim IDCheck As String = ""
    ''' <summary>
    ''' Filled from the SMTPIP, SMTPPort and IsSMTPCredentials columns of the options row by
    ''' Email_Options.
    ''' </summary>
    Dim gSMTPIP As String = ""
    Dim gSMTPPort As String = ""
    Dim gIsSMTPCred As Boolean = False


    ''' <summary>
    ''' DoWork reads the attachment list, dynamic files, password text and subject, CC address,
    ''' server and send-mode choices from this control for every employee.
    ''' </summary>
    Friend emailControl As New DallalinEmailControl
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        ' Stays disabled until RunWorkerCompleted, so a second run cannot start while one is
        ' active.
        btnStart.Enabled = False
        ProgressBar1.Style = ProgressBarStyle.Continuous
        ' There is one step per selected row. The loop sets Value to the zero-based index, so with
        ' 10 rows the bar ends at 9 while the label reads "Sent 10/10".
        ProgressBar1.Maximum = gSelectedRecs.Rows.Count
        ProgressBar1.Minimum = 0
        lblStatus.Text = "Starting ..."
        ' Repaints the status label before the worker takes over.
        Application.DoEvents()
        If Not BackgroundWorker1.IsBusy Then
            BackgroundWorker1.RunWorkerAsync()
        End If

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' With no run active, Cancel simply closes the form.
        If BackgroundWorker1.IsBusy Then
            lblStatus.Text = "Canceling Sending ..."
            Application.DoEvents()
            ' Pauses sending before the next employee while the user decides. Both answers below
            ' open the gate again, so the worker is never left waiting.
            pauseSending.Reset()
            ' The MsgBox blocks the UI thread. The worker meanwhile stops at WaitOne at the start
            ' of its next employee.
            Dim myDominantMessageBtn As MsgBoxResult = MsgBox("Are you sure you want to abort sending mail(s)?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
            If (myDominantMessageBtn = MsgBoxResult.Yes) Then
                BackgroundWorker1.CancelAsync()
                Application.DoEvents()
                ' This only sets a flag, before the gate opens. The loop checks it before each
                ' employee and after each send, so the mail in progress still finishes.
                pauseSending.Set()
            Else
                lblStatus.Text = "Resume Sending ..."
                Application.DoEvents()
                pauseSending.Set()
                lblStatus.Text = "Sending ..."
                Application.DoEvents()
            End If
        Else
            Me.Close()
        End If

    End Sub
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        ' Turns off the cross-thread check so the loop can read emailControl's controls from the
        ' worker thread; the progress update still goes through Invoke.
        Control.CheckForIllegalCrossThreadCalls = False
        Dim dtSelected As New DataTable
        Dim i As Integer
        Dim IsSent As Boolean
        Dim pFilePath As String
        Dim strBody As String
        Dim sToAddress As String = ""
        pFilePath = gSignedPath
        ' strBody keeps the template while gBody is overwritten with each employee's filled-in
        ' text, so placeholders are always replaced starting from the template.
        strBody = gBody
        Dim strTemp As String
        ' With nothing selected the worker ends at once, and RunWorkerCompleted reports it as
        ' completed.
        If gSelectedRecs Is Nothing Then
            Exit Sub
        End If
        dtSelected = gSelectedRecs
        ' Results from an earlier run are cleared before the options are read, even if reading
        ' them then fails.
        CreateUpdateTable()
        ' On False, Email_Options has already shown its message, and the run ends without sending.
        Dim bEmailRead As Boolean = Email_Options()
        If bEmailRead = False Then
            Return
        End If
        For i = 0 To dtSelected.Rows.Count - 1
            pauseSending.WaitOne()
            If BackgroundWorker1.CancellationPending Then
                e.Cancel = True
                Return
            End If
            Try
                ' pFilePath becomes a comma-separated list: the PDF, then each listed file, then
                ' the dynamic-files text appended as returned, e.g. "a.pdf,x.doc" plus that text.
                pFilePath = dtSelected.Rows(i)("PDF_Filepath").ToString
                ' A missing PDF ends the whole run, not just this employee, and nothing is logged
                ' for it.
                If My.Computer.FileSystem.FileExists(pFilePath) = False Then
                    MsgBox("Unable to attach file." + "'" + pFilePath + "'" + vbCrLf + " may be deleted/open." + vbCrLf + "System exiting sending test mail.", vbOKOnly + MsgBoxStyle.Critical)
                    Exit Sub
                End If
                For Each strTemp In emailControl.ListBoxFileNames.Items
                    pFilePath = pFilePath & "," & strTemp
                Next
                strTemp = emailControl.Get_Dynamic_Files(dtSelected.Rows(i)("EmpCode").ToString, dtSelected.Rows(i)("PAN").ToString)
                If strTemp <> "" Then
                    pFilePath = pFilePath & strTemp
                End If

                ' The HTML body is re-read for every employee. If the file has disappeared, the
                ' run stops.
                If gHTMLPath <> "" Then
                    If File.Exists(gHTMLPath) Then
                        strBody = My.Computer.FileSystem.ReadAllText(gHTMLPath)
                    Else
                        MsgBox("HTML file not found", vbOKOnly + MsgBoxStyle.Critical)
                        Exit Sub
                    End If
                End If

                ' Both placeholders are filled with the employee name.
                gBody = Replace(Replace(Trim(strBody), "<Employee Name>", dtSelected.Rows(i)("EmpName").ToString), "<Deductee Name>", dtSelected.Rows(i)("EmpName").ToString)
                ' In within-mail mode, the password text is appended to the main body, with PAN as
                ' the password value.
                If emailControl.rbSendWithInMail.Checked And emailControl.ChkSendPassword.Checked Then
                    gBody = gBody & _
                                    Replace(Replace(emailControl.txtPwdBody.Text, "<Form Name>", gFormName), "<Password>", dtSelected.Rows(i)("PAN").ToString)
                End If

                If gIsRegister Then
                    sToAddress = dtSelected.Rows(i)("Email").ToString
                Else
                    sToAddress = gFromEmailAddress
                End If
                ' This second choice overrides the first, so gIsMakeSysLive alone decides the
                ' recipient. When it is off, every mail goes to the sender's own address.
                If gIsMakeSysLive Then
                    sToAddress = dtSelected.Rows(i)("Email").ToString
                Else
                    sToAddress = gFromEmailAddress
                End If

                ' If neither flag is set, no mail is sent here and IsSent keeps its value from the
                ' previous employee (False for the first).
                If gIsFromOutLook And gIsFromSmtp = False Then

                    IsSent = sendMAPImail(gFromEmailAddress, gFromEmailName, sToAddress,
                                           dtSelected.Rows(i)("EmpName").ToString, gSubject,
                                          gBody, pFilePath, emailControl.txtCCAddress.Text)
                ElseIf gIsFromSmtp Then

                    ' Without server credentials, sendSMTPMAil is used with gSubject. With them,
                    ' SendMailOneAttachment is used with the control's subject text.
                    If emailControl.CheckBoxSMPTPServerCredentials.Checked = False Then

                        IsSent = sendSMTPMAil(gFromEmailAddress, gFromEmailName, sToAddress,
                               dtSelected.Rows(i)("EmpName").ToString, gSubject, gBody,
                               pFilePath, Trim(emailControl.TxtIP.Text), Trim(emailControl.TxtPort.Text),
                               emailControl.txtCCAddress.Text)
                    Else
                        IsSent = SendMailOneAttachment(gFromEmailAddress, gFromEmailName, sToAddress,
                               dtSelected.Rows(i)("EmpName").ToString, emailControl.TxtEmailSubject.Text, gBody,
                                pFilePath, Trim(emailControl.TxtIP.Text), Trim(emailControl.TxtPort.Text),
                                emailControl.txtCCAddress.Text)
                    End If
                End If
                ' The password mail carries no attachment, and the employee counts as sent only
                ' when both mails went out.
                If emailControl.rbSendInSeparateMail.Checked And emailControl.ChkSendPassword.Checked Then
                    gBody = Replace(Replace(emailControl.txtPwdBody.Text, "<Form Name>", gFormName), "<Password>", _
                                    dtSelected.Rows(i)("PAN").ToString)
                    ' The password mail picks its transport from the rbMSOutlook button rather
                    ' than from the gIsFromOutLook and gIsFromSmtp flags.
                    If emailControl.rbMSOutlook.Checked Then
                        IsSent = sendMAPImail(gFromEmailAddress, gFromEmailName, sToAddress, dtSelected.Rows(i)("EmpName").ToString, emailControl.txtPwdSubject.Text, _
                                             gBody, "", emailControl.txtCCAddress.Text) And IsSent
                    ElseIf emailControl.CheckBoxSMPTPServerCredentials.Checked = False Then
                        IsSent = sendSMTPMAil(gFromEmailAddress, gFromEmailName, sToAddress, dtSelected.Rows(i)("EmpName").ToString, emailControl.txtPwdSubject.Text, _
                                             gBody, "", Trim(emailControl.TxtIP.Text), Trim(emailControl.TxtPort.Text), emailControl.txtCCAddress.Text) And IsSent
                    Else
                        IsSent = SendMailOneAttachment(gFromEmailAddress, gFromEmailName, sToAddress, dtSelected.Rows(i)("EmpName").ToString, emailControl.txtPwdSubject.Text, _
                                             gBody, "", Trim(emailControl.TxtIP.Text), Trim(emailControl.TxtPort.Text), emailControl.txtCCAddress.Text) And IsSent
                    End If

                End If
                ' Exactly one row is written per employee who reaches this point. Columns are set
                ' by index in the order CreateUpdateTable created them.
                Dim updRow As DataRow = gUpdateTable.Rows.Add()
                updRow.Item(0) = dtSelected.Rows(i)("EmpCode").ToString
                updRow.Item(1) = Now()
                ' The failure status embeds whatever gErrMail holds now. It is cleared after
                ' logging so the next employee starts with no error text.
                updRow.Item(2) = IIf(IsSent, "Success", "Failed, Error:" & gErrMail)
                If Not IsSent Then
                    ' The log file sits beside the options file and is appended to, so it keeps
                    ' earlier runs.
                    File.AppendAllText(My.Computer.FileSystem.GetParentPath(gOptionsFilePath) + "\EmailSendLog.Log",
                                "Mail was not sent to " & dtSelected.Rows(i)("EmpName").ToString & "[" & dtSelected.Rows(i)("Email").ToString & "] on " & Date.Now & IIf(gErrMail <> "", vbCrLf & " Error:" & gErrMail, "") & vbCrLf)
                Else
                    File.AppendAllText(My.Computer.FileSystem.GetParentPath(gOptionsFilePath) + "\EmailSendLog.Log",
                                dtSelected.Rows(i)("EmpName").ToString & " Mail Sent Successfully." & vbCrLf)
                End If
                gErrMail = ""
                ' Invoke runs on the UI thread and waits, so the label shows this row's count
                ' before the next employee starts.
                Me.Invoke(Sub()
                              ProgressBar1.Value = i
                              lblStatus.Text = "Sent " & ProgressBar1.Value + 1 & "/" & dtSelected.Rows.Count
                          End Sub)
                ' A cancel confirmed during this employee's send takes effect here, after the
                ' result has been logged.
                If BackgroundWorker1.CancellationPending Then
                    e.Cancel = True
                    Return
                End If

                Application.DoEvents()
            Catch ex As Exception
                ' An exception skips only this employee. It is logged, but it gets no row in
                ' gUpdateTable and no progress update, and the loop moves on.
                File.AppendAllText(My.Computer.FileSystem.GetParentPath(gOptionsFilePath) + "\EmailSendLog.Log",
                                     dtSelected.Rows(i)("EmpName").ToString & " -  Sending Mail Failed." & vbCrLf & " Error:" & IIf(gErrMail <> "", gErrMail, ex.Message) & vbCrLf)
                gErrMail = ""
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Returns True only when the EmailOptions table has a row, and loads globals from row 0. A
    ''' missing table or a non-Boolean flag value throws, which shows the message and returns False.
    ''' An empty table returns False silently.
    ''' </summary>
    Function Email_Options() As Boolean
        Try
            ' The file is read twice: once to check that any table exists and once to take
            ' EmailOptions.
            If ReadXMLToDT(gOptionsFilePath).Tables.Count > 0 Then
                gdtEmail = ReadXMLToDT(gOptionsFilePath).Tables("EmailOptions")
            Else
                MsgBox("Unable to get email options. Please try again", vbCritical + vbOKOnly)
                Return False
            End If
            If gdtEmail.Rows.Count > 0 Then
                gFromEmailAddress = gdtEmail.Rows(0)("EmailFrom").ToString
                gFromEmailName = gdtEmail.Rows(0)("EmailFromName").ToString
                gSubject = gdtEmail.Rows(0)("Subject").ToString
                gBody = gdtEmail.Rows(0)("Body").ToString
                ' The HTML path is kept only if the file exists now. Otherwise it is set to "",
                ' and the plain Body text is used.
                If IO.File.Exists(gdtEmail.Rows(0)("BodyHtmlPath").ToString) Then
                    gHTMLPath = gdtEmail.Rows(0)("BodyHtmlPath").ToString
                Else
                    gHTMLPath = ""
                End If
                gIsFromOutLook = CBool(gdtEmail.Rows(0)("IsFromOutlook"))
                gIsFromSmtp = CBool(gdtEmail.Rows(0)("IsFromSmtp"))
                gSMTPIP = gdtEmail.Rows(0)("SMTPIP").ToString
                gSMTPPort = gdtEmail.Rows(0)("SMTPPort").ToString
                gIsSMTPCred = CBool(gdtEmail.Rows(0)("IsSMTPCredentials"))
                Return True

            End If
        Catch ex As Exception
            MsgBox("Unable to get email options. Please try again", vbCritical + vbOKOnly)
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Creates three untyped columns. DoWork fills them by index 0 to 2, so their order must stay
    ''' as it is.
    ''' </summary>
    Sub CreateUpdateTable()
        gUpdateTable.TableName = "F16MailLog"
        gUpdateTable.Rows.Clear()
        gUpdateTable.Columns.Clear()
        gUpdateTable.Columns.Add("EmpCode")
        gUpdateTable.Columns.Add("Form16MailedOn")
        gUpdateTable.Columns.Add("Status")
    End Sub

    ''' <summary>
    ''' Runs after a normal finish, a cancel, an error, or an early exit, says which, and then closes the form.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' e.Error is set only by exceptions outside the per-employee Try, such as reading the
        ' selection or the table. Early exits for a missing PDF or HTML file are reported as
        ' completed.
        MsgBox(If(e.Error IsNot Nothing, "Sending mails failed. Error: " & e.Error.Message & ". ", If(e.Cancelled, "Sending mails was cancelled. ", "Sending mails was completed. ")) & "Please see log " +
                My.Computer.FileSystem.GetParentPath(gOptionsFilePath) +
                "\EmailSendLog.Log for all mails.", MsgBoxStyle.Information)
        ' Re-enabled before Close in case closing is cancelled and the form stays open.
        btnStart.Enabled = True
        Application.DoEvents()
        Me.Close()
    End Sub


End Class
