' Sends one mail per payee row in gDeducteeDetails on a background worker, attaching that payee's
' PDF and the extra files listed in the e-mail control, and records each outcome in gUpdateTable
' and in EmailSendLog.Log beside the options file. The Start button runs the worker, whose DoWork
' first rebuilds the result table with CreateUpdateTable, then loads the sender settings with
' Email_Options, then loops over the payees. The Cancel button closes the pauseSending gate so the
' loop waits while the user confirms. RunWorkerCompleted reports the end and closes the form.
Imports System.Threading
Imports System.ComponentModel
Imports System.IO
Public Class FormProcess

    ''' <summary>
    ''' Disables Start so a second run cannot begin, and sizes the bar to the payee count; the loop
    ''' later sets Value to the zero-based row index.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        btnStart.Enabled = False
        ProgressBar1.Style = ProgressBarStyle.Continuous
        ProgressBar1.Maximum = gDeducteeDetails.Rows.Count
        ProgressBar1.Minimum = 0
        lblStatus.Text = "Starting ..."
        ' Lets the label repaint before the worker takes over.
        Application.DoEvents()
        If Not BackgroundWorker1.IsBusy Then
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub
    ' Closed while the confirm box of Cancel is open; the worker waits on it before each payee.
    Dim pauseSending As New ManualResetEvent(True)
    ' The e-mail control that opened this dialog, with the user's mailing settings.
    Friend emailControl As New DallalinEmailControl

    ''' <summary>
    ''' While a run is busy this asks whether to stop; when nothing is running the button simply
    ''' closes the form.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If BackgroundWorker1.IsBusy = True Then
            lblStatus.Text = "Canceling Sending ..."
            Application.DoEvents()
            ' Sending pauses before the next payee while the confirm box is open. Both branches
            ' open the gate again; Yes sets the cancel flag first, so the worker stops there.
            pauseSending.Reset()
            If MsgBox("Are you sure you want to abort sending mail(s)?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                ' CancelAsync only raises CancellationPending; the worker notices it at the gate
                ' check or after the current payee's progress update, so a mail already in
                ' progress still finishes and is logged.
                BackgroundWorker1.CancelAsync()
                Application.DoEvents()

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
    Dim IDCheck As String = ""
    ''' <summary>
    ''' Filled by Email_Options from the options file's first row.
    ''' </summary>
    Dim gSMTPIP As String = ""
    Dim gSMTPPort As String = ""
    Dim gIsSMTPCred As Boolean = False
    ''' <summary>
    ''' Any Exit Sub here that does not set e.Cancel reaches RunWorkerCompleted as a normal
    ''' completion, so an early stop for options, a missing PDF or a missing HTML file is reported
    ''' as completed.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' The loop sets ProgressBar1 and lblStatus through Invoke, and reads the e-mail control's
        ' settings, which do not change while it runs.
        Control.CheckForIllegalCrossThreadCalls = False
        Dim dtDeductee As New DataTable
        Dim ctr As Int32
        Dim ErrMSg As String = ""
        Dim pFilePath, Body As String
        pFilePath = gSignedPath
        Dim sToAddress As String = ""
        If gDeducteeDetails Is Nothing Then Exit Sub
        dtDeductee = gDeducteeDetails
        ' Runs before the options are read, so the result table is emptied even when Email_Options
        ' then fails.
        CreateUpdateTable()
        If Email_Options() = False Then Exit Sub
        Body = gBody
        Dim dtr() As DataRow
        ' The creation log next to the executable keys its rows by the first column and keeps the
        ' PDF path in the fourth column (index 3).
        dtPDF = ReadXMLToDT(My.Application.Info.DirectoryPath & "\F16ACreationLog.xml").Tables("F16ACreationLog")
        ' Each payee runs inside its own Try, so an exception is logged for that payee and the
        ' loop goes on to the next one.
        For ctr = 0 To dtDeductee.Rows.Count - 1
            ' Returns at once unless the Cancel confirm box is open.
            pauseSending.WaitOne()
            If BackgroundWorker1.CancellationPending Then
                e.Cancel = True
                Exit Sub
            Else
                Try
                    pFilePath = dtDeductee.Rows(ctr).Item("PDF_Filepath").ToString
                    ' When the row's own PDF path is missing, the path is looked up again in the
                    ' creation log.
                    If My.Computer.FileSystem.FileExists(pFilePath) = False Then
                        Dim strFilter As String = ""
                        If dtPDF.Rows.Count > 0 Then
                            ' A first column named PID is matched as an unquoted number (PID=12);
                            ' any other column is matched as quoted text
                            ' (Internal_Identifier='A1'). Either way the value is this payee's own.
                            If dtPDF.Columns(0).ColumnName = "PID" Then
                                strFilter = dtPDF.Columns(0).ColumnName & "=" & dtDeductee.Rows(ctr).Item(dtPDF.Columns(0).ColumnName) & ""
                            Else
                                strFilter = dtPDF.Columns(0).ColumnName & "='" & dtDeductee.Rows(ctr).Item(dtPDF.Columns(0).ColumnName) & "'"
                            End If
                            ' Only the first matching row is used; when none matches, dtr(0)
                            ' raises an exception, the Catch logs it and the payee is skipped.
                            dtr = dtPDF.Select(strFilter)
                            pFilePath = dtr(0).ItemArray(3).ToString()
                            If (My.Computer.FileSystem.FileExists(pFilePath)) Then
                            Else
                                MsgBox("Unable to attach file.'" & pFilePath & "'" & vbNewLine & " may be deleted/open." & vbNewLine & "System exiting sending test mail.", MsgBoxStyle.Critical)
                                ' Unlike the per-payee Catch, this ends the whole run, leaving
                                ' later payees unsent.
                                Exit Sub
                            End If
                        Else
                            MsgBox("Unable to attach file.'" & pFilePath & "'" & vbNewLine & " may be deleted/open." & vbNewLine & "System exiting sending test mail.", MsgBoxStyle.Critical)
                            Exit Sub
                        End If

                    End If
                    ' The attachments travel as one comma-joined string: a PDF "X.pdf" with list
                    ' items "A.doc" and "B.xls" becomes "X.pdf,A.doc,B.xls".
                    For Each item As String In emailControl.ListBoxFileNames.Items
                        pFilePath = pFilePath & "," & item
                    Next

                    ' A stored HTML path replaces the options' body and is read again for every
                    ' payee; Email_Options leaves it empty when the file was absent at load time.
                    If gHTMLPath <> "" Then
                        If File.Exists(gHTMLPath) Then
                            Body = My.Computer.FileSystem.ReadAllText(gHTMLPath)
                        Else
                            MsgBox("HTML file not found", MsgBoxStyle.Critical)
                            Exit Sub
                        End If
                    End If
                    ' The name is filled in from the Body copy (the options' body or the HTML file),
                    ' so one payee's name never carries into the next mail.
                    gBody = Replace(Trim(Body), "<Deductee Name>", dtDeductee.Rows(ctr).Item("Deductee_Name").ToString)
                    ' With the in-mail option the password text is appended to the body, with the
                    ' payee's PAN put in place of <Password>.
                    If emailControl.rbSendWithInMail.Checked = True And emailControl.ChkSendPassword.Checked = True Then
                        gBody = gBody & Replace(Replace(emailControl.txtPwdBody.Text, "<Form Name>", gFormName), "<Password>", dtDeductee.Rows(ctr).Item("Deductee_PAN").ToString)
                    End If
                    If gIsRegister = True Then
                        sToAddress = dtDeductee.Rows(ctr).Item("Email").ToString
                    Else
                        sToAddress = gFromEmailAddress
                    End If
                    ' This setting decides the recipient: the payee's Email when live, otherwise
                    ' the sender's own address, so a run that is not live sends every mail to the
                    ' sender.
                    If gIsMakeSysLive = True Then
                        sToAddress = dtDeductee.Rows(ctr).Item("Email").ToString
                    Else
                        sToAddress = gFromEmailAddress
                    End If
                    Dim resultMail As Boolean
                    ' MAPI is used only when Outlook is set and SMTP is not; with SMTP the
                    ' credentials checkbox picks between the two SMTP senders. With neither flag
                    ' set, resultMail stays False and the payee is recorded as failed.
                    If gIsFromOutLook = True And gIsFromSmtp = False Then
                        resultMail = sendMAPImail(gFromEmailAddress, gFromEmailName, sToAddress, dtDeductee.Rows(ctr).Item("Deductee_Name").ToString, gSubject, gBody, pFilePath, emailControl.txtCCAddress.Text)
                    ElseIf gIsFromSmtp = True Then
                        If emailControl.CheckBoxSMPTPServerCredentials.Checked = False Then

                            resultMail = sendSMTPMAil(gFromEmailAddress, gFromEmailName, sToAddress, dtDeductee.Rows(ctr).Item("Deductee_Name").ToString, gSubject, gBody, pFilePath, Trim(emailControl.TxtIP.Text), Trim(emailControl.TxtPort.Text), emailControl.txtCCAddress.Text)
                        Else
                            ' This sender takes its subject from the control's subject box rather
                            ' than gSubject.
                            resultMail = SendMailOneAttachment(gFromEmailAddress, gFromEmailName, sToAddress, dtDeductee.Rows(ctr).Item("Deductee_Name").ToString, emailControl.TxtEmailSubject.Text, gBody, pFilePath, Trim(emailControl.TxtIP.Text), Trim(emailControl.TxtPort.Text), emailControl.txtCCAddress.Text)
                        End If
                    End If
                    ' The password mail carries no attachment, and the payee counts as sent only when
                    ' both mails went out.
                    If emailControl.rbSendInSeparateMail.Checked = True And emailControl.ChkSendPassword.Checked = True Then
                        gBody = Replace(Replace(emailControl.txtPwdBody.Text, "<Form Name>", gFormName), "<Password>", dtDeductee.Rows(ctr).Item("Deductee_PAN").ToString)
                        ' The password mail chooses Outlook by the control's radio button, not by
                        ' gIsFromOutLook.
                        If emailControl.rbMSOutlook.Checked Then
                            resultMail = sendMAPImail(gFromEmailAddress, gFromEmailName, sToAddress, dtDeductee.Rows(ctr).Item("Deductee_Name").ToString, emailControl.txtPwdSubject.Text, gBody, "", emailControl.txtCCAddress.Text) And resultMail
                        Else
                            If emailControl.CheckBoxSMPTPServerCredentials.Checked = False Then
                                resultMail = sendSMTPMAil(gFromEmailAddress, gFromEmailName, sToAddress, dtDeductee.Rows(ctr).Item("Deductee_Name").ToString, emailControl.txtPwdSubject.Text, gBody, "", Trim(emailControl.TxtIP.Text), Trim(emailControl.TxtPort.Text), emailControl.txtCCAddress.Text) And resultMail
                            Else
                                resultMail = SendMailOneAttachment(gFromEmailAddress, gFromEmailName, sToAddress, dtDeductee.Rows(ctr).Item("Deductee_Name").ToString, emailControl.txtPwdSubject.Text, gBody, "", Trim(emailControl.TxtIP.Text), Trim(emailControl.TxtPort.Text), emailControl.txtCCAddress.Text) And resultMail
                            End If
                        End If
                    End If
                    Dim updRow As DataRow = gUpdateTable.Rows.Add()
                    ' The key column matches the one CreateUpdateTable named from the same
                    ' gIsRecordWise flag.
                    updRow.Item(0) = IIf(gIsRecordWise, dtDeductee.Rows(ctr).Item("PID").ToString, dtDeductee.Rows(ctr).Item("Internal_Identifier").ToString)
                    updRow.Item(1) = Now
                    ' A failed status carries gErrMail's text, which may be empty.
                    updRow.Item(2) = IIf(resultMail, "Success", "Failed, Error:" & gErrMail)
                    If resultMail = False Then
                        File.AppendAllText(My.Computer.FileSystem.GetParentPath(gOptionsFilePath) & "\EmailSendLog.Log", "Mail was not sent to " & dtDeductee.Rows(ctr).Item("Deductee_Name").ToString & "[" & dtDeductee.Rows(ctr).Item("Email").ToString & "] on " & Date.Now & IIf(gErrMail <> "", vbNewLine & " Error:" & gErrMail, "") & vbNewLine)
                    Else
                        File.AppendAllText(My.Computer.FileSystem.GetParentPath(gOptionsFilePath) & "\EmailSendLog.Log", dtDeductee.Rows(ctr).Item("Deductee_Name").ToString & " Mail Sent Successfully." & vbNewLine)
                    End If
                    ' Cleared so one payee's error text does not show up in the next payee's
                    ' status or log line.
                    gErrMail = ""
                    ' Runs on the UI thread; because ctr is zero-based the label adds one, so row
                    ' index 2 of 5 shows "Sent 3/5". Failed payees are counted too.
                    Me.Invoke(Sub()
                                  ProgressBar1.Value = ctr
                                  lblStatus.Text = "Sent " & ProgressBar1.Value + 1 & "/" & dtDeductee.Rows.Count
                              End Sub)
                    If BackgroundWorker1.CancellationPending Then
                        e.Cancel = True
                        Exit Sub
                    Else
                        Application.DoEvents()
                    End If
                Catch ex As Exception
                    ' Uses gErrMail when a send routine left text there, otherwise the exception's
                    ' own message.
                    File.AppendAllText(My.Computer.FileSystem.GetParentPath(gOptionsFilePath) & "\EmailSendLog.Log", dtDeductee.Rows(ctr).Item("Deductee_Name").ToString & " -  Sending Mail Failed." & vbNewLine & " Error:" & IIf(gErrMail <> "", gErrMail, ex.Message) & vbNewLine)
                    gErrMail = ""
                End Try
            End If

        Next ctr
    End Sub
    ''' <summary>
    ''' Reads the options file's EmailOptions table and copies its first row into the mailing
    ''' globals. It returns False with a message when the file has no tables or reading throws,
    ''' including when the EmailOptions table is absent. When the table has no rows it falls through
    ''' and returns False with no message.
    ''' </summary>
    Function Email_Options() As Boolean
        Try
            If ReadXMLToDT(gOptionsFilePath).Tables.Count > 0 Then
                gdtEmail = ReadXMLToDT(gOptionsFilePath).Tables("EmailOptions")
            Else
                MsgBox("Unable to get email options. Please try again", MsgBoxStyle.Critical)
                Return False
            End If
            If gdtEmail.Rows.Count > 0 Then
                gFromEmailAddress = gdtEmail.Rows(0).Item("EmailFrom").ToString
                gFromEmailName = gdtEmail.Rows(0).Item("EmailFromName").ToString
                gSubject = gdtEmail.Rows(0).Item("Subject").ToString
                gBody = gdtEmail.Rows(0).Item("Body").ToString
                If File.Exists(gdtEmail.Rows(0).Item("BodyHtmlPath").ToString) Then
                    gHTMLPath = gdtEmail.Rows(0).Item("BodyHtmlPath").ToString
                Else
                    gHTMLPath = ""
                End If
                ' CBool raises an exception on an empty or non-Boolean value, which the Catch
                ' turns into the failure message.
                gIsFromOutLook = CBool(gdtEmail.Rows(0).Item("IsFromOutlook"))
                gIsFromSmtp = CBool(gdtEmail.Rows(0).Item("IsFromSmtp"))
                gSMTPIP = gdtEmail.Rows(0).Item("SMTPIP").ToString
                gSMTPPort = gdtEmail.Rows(0).Item("SMTPPort").ToString
                gIsSMTPCred = CBool(gdtEmail.Rows(0).Item("IsSMTPCredentials"))
                Return True
            End If
        Catch ex As Exception
            MsgBox("Unable to get email options. Please try again", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears the rows and columns, then rebuilds three text columns: a key column named by
    ''' gIsRecordWise, the mailed time and the status, in the order DoWork fills them by index.
    ''' </summary>
    Public Sub CreateUpdateTable()
        gUpdateTable.TableName = "F16AMailLog"
        gUpdateTable.Rows.Clear()
        gUpdateTable.Columns.Clear()
        If gIsRecordWise = False Then
            gUpdateTable.Columns.Add("Internal_Identifier")
        Else
            gUpdateTable.Columns.Add("PID")
        End If

        gUpdateTable.Columns.Add("Form16AMailedOn")
        gUpdateTable.Columns.Add("Status")
    End Sub

    ''' <summary>
    ''' Filled from the creation log at the start of each DoWork run.
    ''' </summary>
    Private dtPDF As New DataTable
    ''' <summary>
    ''' Runs after completion, cancel, an error or an early exit, says which, and always closes the form.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' An error is reported first, then cancellation, and anything else, early exits included,
        ' is reported as completed; every case points the user to the log file.
        MsgBox(If(e.Error IsNot Nothing, "Sending mails failed. Error: " & e.Error.Message & ". ", If(e.Cancelled, "Sending mails was cancelled. ", "Sending mails was completed. ")) & "Please see log " & My.Computer.FileSystem.GetParentPath(gOptionsFilePath) & "\EmailSendLog.Log for all mails.", MsgBoxStyle.Information)
        btnStart.Enabled = True
        Application.DoEvents()
        Me.Close()
    End Sub
End Class
