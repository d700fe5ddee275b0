Imports System.IO
Imports System.Threading

Public Class FormProcess
    Dim thrCreateForm16 As Thread
    Dim IDCheck As String = ""
    Dim gSMTPIP As String = ""
    Dim gSMTPPort As String = ""
    Dim gIsSMTPCred As Boolean = False


    Friend obj As New DallalinEmailControl
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        btnStart.Enabled = False
        ProgressBar1.Style = ProgressBarStyle.Continuous
        ProgressBar1.Maximum = gSelectedRecs.Rows.Count
        ProgressBar1.Minimum = 0
        lblStatus.Text = "Starting ..."
        Application.DoEvents()
        ' Guards against starting a second run while one is still active.
        If Not BackgroundWorker1.IsBusy Then
            BackgroundWorker1.RunWorkerAsync()
        End If

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If BackgroundWorker1.IsBusy Then
            lblStatus.Text = "Canceling Sending ..."
            Application.DoEvents()
            ' Pauses sending while the user decides. Both answers below call Resume, so the worker
            ' is never left suspended.
            thrCreateForm16.Suspend()
            Dim myDominantMessageBtn As MsgBoxResult = MsgBox("Are you sure you want to abort sending mail(s)?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
            If (myDominantMessageBtn = MsgBoxResult.Yes) Then
                thrCreateForm16.Resume()
                Application.DoEvents()
                ' This only sets a flag. The loop checks it before each employee and after each
                ' send, so the mail in progress still finishes.
                BackgroundWorker1.CancelAsync()
            Else
                lblStatus.Text = "Resume Sending ..."
                Application.DoEvents()
                thrCreateForm16.Resume()
                lblStatus.Text = "Sending ..."
                Application.DoEvents()
            End If
        Else
            ' When no run is active, Cancel just closes the form.
            Me.Close()
        End If

    End Sub
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        ' Keeps the worker's own thread so the Cancel button can pause it while the confirmation
        ' prompt is open.
        thrCreateForm16 = Thread.CurrentThread
        Control.CheckForIllegalCrossThreadCalls = False
        Dim dtSelected As New DataTable
        Dim i As Integer
        Dim IsSent As Boolean
        Dim gFromAddress As String = ""
        Dim gAttachmentFile As String
        Dim strBody As String
        Dim gFrom As String = ""
        gAttachmentFile = gSignedPath
        strBody = gBody
        Dim strTemp As String
        If gSelectedRecs Is Nothing Then
            Exit Sub
        End If
        dtSelected = gSelectedRecs
        CreateUpdateTable()
        Dim bEmailRead As Boolean = Email_Options()
        If bEmailRead = False Then
            Return
        End If
        For i = 0 To dtSelected.Rows.Count - 1
            If BackgroundWorker1.CancellationPending Then
                e.Cancel = True
                Return
            End If
            Try
                gAttachmentFile = dtSelected.Rows(i)("PDF_Filepath").ToString
                If My.Computer.FileSystem.FileExists(gAttachmentFile) = False Then
                    ' A missing PDF stops the whole run, not just this employee.
                    ' RunWorkerCompleted still fires afterwards.
                    MsgBox("Unable to attach file." + "'" + gAttachmentFile + "'" + vbCrLf + " may be deleted/open." + vbCrLf + "System exiting sending test mail.", vbOKOnly + MsgBoxStyle.Critical)
                    Exit Sub
                End If
                ' Extra attachments are joined with commas, for example "c:\a.pdf,c:\b.doc".
                For Each strTemp In obj.ListBoxFileNames.Items
                    gAttachmentFile = gAttachmentFile & "," & strTemp
                Next
                strTemp = obj.Get_Dynamic_Files(dtSelected.Rows(i)("EmpCode").ToString, dtSelected.Rows(i)("PAN").ToString)
                If strTemp <> "" Then
                    ' The dynamic-file result is appended as returned, with no comma added here.
                    gAttachmentFile = gAttachmentFile & strTemp
                End If

                ' strBody holds the template and gBody is rebuilt from it for each employee, so
                ' placeholders are filled fresh every time.
                If gHTMLPath <> "" Then
                    If File.Exists(gHTMLPath) Then
                        strBody = My.Computer.FileSystem.ReadAllText(gHTMLPath)
                    Else
                        MsgBox("HTML file not found", vbOKOnly + MsgBoxStyle.Critical)
                        Exit Sub
                    End If
                End If

                gBody = Replace(Trim(strBody), "<Employee Name>", dtSelected.Rows(i)("EmpName").ToString)
                ' The password inserted for "<Password>" is the employee's PAN.
                If obj.rbSendWithInMail.Checked And obj.ChkSendPassword.Checked Then
                    gBody = gBody & _
                                    Replace(Replace(obj.txtPwdBody.Text, "<Form Name>", gFormName), "<Password>", dtSelected.Rows(i)("PAN").ToString)
                End If

                If gIsRegister Then
                    gFrom = dtSelected.Rows(i)("Email").ToString
                Else
                    gFrom = gFromEmailAddress
                End If
                If gIsMakeSysLive Then
                    gFrom = dtSelected.Rows(i)("Email").ToString
                Else
                    gFrom = gFromEmailAddress
                End If

                ' SMTP takes precedence: Outlook is used only when the SMTP flag is off.
                If gIsFromOutLook And gIsFromSmtp = False Then

                    IsSent = sendMAPImail(gFromEmailAddress, gFromEmailName, gFrom,
                                           dtSelected.Rows(i)("EmpName").ToString, gSubject,
                                          gBody, gAttachmentFile, obj.txtCCAddress.Text)
                ElseIf gIsFromSmtp Then

                    If obj.CheckBoxSMPTPServerCredentials.Checked = False Then

                        IsSent = sendSMTPMAil(gFromEmailAddress, gFromEmailName, gFrom,
                               dtSelected.Rows(i)("EmpName").ToString, gSubject, gBody,
                               gAttachmentFile, Trim(obj.TxtIP.Text), Trim(obj.TxtPort.Text),
                               obj.txtCCAddress.Text)
                    Else
                        ' This credentialed path takes its subject from TxtEmailSubject rather
                        ' than gSubject.
                        IsSent = SendMailOneAttachment(gFromEmailAddress, gFromEmailName, gFrom,
                               dtSelected.Rows(i)("EmpName").ToString, obj.TxtEmailSubject.Text, gBody,
                                gAttachmentFile, Trim(obj.TxtIP.Text), Trim(obj.TxtPort.Text),
                                obj.txtCCAddress.Text)
                    End If
                End If
                ' When this block runs, IsSent is replaced by the result of the password mail, and
                ' that is the status that gets recorded.
                If obj.rbSendInSeparateMail.Checked And obj.ChkSendPassword.Checked Then
                    gBody = Replace(Replace(obj.txtPwdBody.Text, "<Form Name>", gFormName), "<Password>", _
                                    dtSelected.Rows(i)("PAN").ToString)
                    If obj.rbMSOutlook.Checked Then
                        IsSent = sendMAPImail(gFromEmailAddress, gFromEmailName, gFrom, dtSelected.Rows(i)("EmpName").ToString, obj.TxtEmailSubject.Text, _
                                             gBody, gAttachmentFile, obj.txtCCAddress.Text)
                    ElseIf obj.CheckBoxSMPTPServerCredentials.Checked = False Then
                        IsSent = sendSMTPMAil(gFromEmailAddress, gFromEmailName, gFrom, dtSelected.Rows(i)("EmpName").ToString, obj.TxtEmailSubject.Text, _
                                             gBody, gAttachmentFile, Trim(obj.TxtIP.Text), Trim(obj.TxtPort.Text), obj.txtCCAddress.Text)
                    Else
                        IsSent = SendMailOneAttachment(gFromEmailAddress, gFromEmailName, gFrom, dtSelected.Rows(i)("EmpName").ToString, obj.TxtEmailSubject.Text, _
                                             gBody, gAttachmentFile, Trim(obj.TxtIP.Text), Trim(obj.TxtPort.Text), obj.txtCCAddress.Text)
                    End If

                End If
                ' Each status row holds EmpCode, the send time, and either Success or the failure
                ' text with gErrMail.
                gUpdateTable.Rows.Add()
                gUpdateTable.Rows(i).Item(0) = dtSelected.Rows(i)("EmpCode").ToString
                gUpdateTable.Rows(i).Item(1) = Now()
                gUpdateTable.Rows(i).Item(2) = IIf(IsSent, "Success", "Failed, Error:" & gErrMail)
                If Not IsSent Then
                    File.AppendAllText(My.Computer.FileSystem.GetParentPath(gOptionsFilePath) + "\EmailSendLog.Log",
                                "Mail was not sent to " & dtSelected.Rows(i)("EmpName").ToString & "[" & dtSelected.Rows(i)("Email").ToString & "] on " & Date.Now & IIf(gErrMail <> "", vbCrLf & " Error:" & gErrMail, "") & vbCrLf)
                Else
                    File.AppendAllText(My.Computer.FileSystem.GetParentPath(gOptionsFilePath) + "\EmailSendLog.Log",
                                dtSelected.Rows(i)("EmpName").ToString & " Mail Sent Successfully." & vbCrLf)
                End If
                ' Cleared so the next employee's log entry does not repeat this error.
                gErrMail = ""
                ' The bar shows index i while the label shows i+1. After the third row (i=2) of
                ' 10, it reads "Sent 3/10".
                ProgressBar1.Value = i
                lblStatus.Text = "Sent " & ProgressBar1.Value + 1 & "/" & dtSelected.Rows.Count
                If BackgroundWorker1.CancellationPending Then
                    e.Cancel = True
                    Return
                End If

                Application.DoEvents()
            Catch ex As Exception
                ' An exception is logged for this employee only, and the loop moves on to the next
                ' one.
                File.AppendAllText(My.Computer.FileSystem.GetParentPath(gOptionsFilePath) + "\EmailSendLog.Log",
                                     dtSelected.Rows(i)("EmpName").ToString & " -  Sending Mail Failed." & IIf(gErrMail <> "", vbCrLf & " Error:" & gErrMail, "") & vbCrLf)
                gErrMail = ""
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Loads sender, subject, body and transport settings from the first EmailOptions row. Returns
    ''' False when there are no tables, no rows, or a read error.
    ''' </summary>
    Function Email_Options() As Boolean
        Try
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
                ' A path to a missing file is blanked, so the stored Body text is used instead.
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
    ''' Resets the status table to three untyped columns before each run.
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
    ''' Runs after a normal finish, a cancel, or an early exit, and then closes the form.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        MsgBox("Sending mails was completed. Please see log " +
                My.Computer.FileSystem.GetParentPath(gOptionsFilePath) +
                "\EmailSendLog.Log for all mails.", MsgBoxStyle.Information)
        btnStart.Enabled = True
        Application.DoEvents()
        Me.Close()
    End Sub


End Class
