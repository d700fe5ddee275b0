' The control edits the sender and delivery settings for mailing signed PDF certificates, sends a
' test message for the deductee records, and on confirmation saves the settings and hands over to
' FormProcess. State moves through g-prefixed variables: the host fills them through the Dallalin_
' properties before Load, and Load and GetOptions fill more from two XML files. The OK handler
' copies the form's values into them before showing FormProcess. SaveEmailOptions writes into row
' 0 of gdtEmail, which Load fills from the email options file. The Outlook and SMTP radio buttons
' and the credentials check box keep each other consistent through their CheckedChanged handlers.
#Region "Imports"

Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Reflection

#End Region

Public Class DallalinEmailControl

#Region " Variables & Property"

    ''' <summary>
    ''' Used only by btnTestSendMail_Click. When mailing is not record-wise, it collapses the
    ''' deductee rows to one per Internal_Identifier.
    ''' </summary>
    Dim dshHelper As New DataSetHelper
    Private Sub DallalinEmailControl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A table handed in through Dallalin_OutputTable before Load is emptied here, both rows and
        ' columns.
        gUpdateTable.Rows.Clear()
        gUpdateTable.Columns.Clear()
        ' Takes the version of the assembly that holds this control, not of the host program.
        lblVersion.Text = "Version: " + Assembly.GetExecutingAssembly.GetName().Version.ToString()
        ' Unregistered copies show the note and the register link. CheckBoxLive_CheckedChanged
        ' shows the note again whenever an unregistered user tries to go live.
        If gIsRegister = False Then
            txtNoteUnregistered.Visible = True
            LinkLabelRegister.Visible = True
        Else
            txtNoteUnregistered.Visible = False
            LinkLabelRegister.Visible = False

        End If
        Try
            ' On first run this writes a default options file so the read below finds an
            ' EmailOptions row. The body escapes the name placeholder as &lt; and &gt;, so after
            ' reading it is the literal <Deductee Name> text that btnTestSendMail_Click replaces
            ' for each record.
            If Not File.Exists(gOptionsFilePath) Then
                File.WriteAllText(gOptionsFilePath, "<?xml version=""1.0"" encoding=""UTF-8""?><dataroot><EmailOptions><EmailFrom>test@company.example</EmailFrom><EmailFromName>Tester</EmailFromName><Subject>AY:2009-10 (FY:2008-09)</Subject><Body>Dear &lt;Deductee Name&gt;," & vbCrLf & "Please find attached herewith this form 16A has been signed and certified using a Digital Signature Certificate as specified under section 119 of the Income-tax Act, 1961.(Please refer Circular No.2/2007,dated 21-5-2007)." & vbCrLf & "Regards," & vbCrLf & "Accounts Team.</Body><IsBodyHml>0</IsBodyHml><BodyHtmlPath></BodyHtmlPath><IsFromOutlook>1</IsFromOutlook><IsFromSmtp>0</IsFromSmtp><SMTPIP></SMTPIP><SMTPPort></SMTPPort><IsSMTPCredentials>0</IsSMTPCredentials></EmailOptions></dataroot>")
            End If
            ' If the file yields no tables, the field filling is skipped but execution still
            ' reaches GetOptions at LoadCompleted.
            If ReadXMLToDT(gOptionsFilePath).Tables.Count > 0 Then
                gdtEmail = ReadXMLToDT(gOptionsFilePath).Tables("EmailOptions")
            Else
                GoTo LoadCompleted
            End If
            If gdtEmail.Rows.Count > 0 Then
                TxtEmailAddress.Text = gdtEmail.Rows(0)("EmailFrom").ToString()
                TxtEmailName.Text = gdtEmail.Rows(0)("EmailFromName").ToString()
                TxtEmailSubject.Text = gdtEmail.Rows(0)("Subject").ToString()
                TxtEmailBody.Text = gdtEmail.Rows(0)("Body").ToString()
                ' A stored HTML path is shown only if the file still exists. A non-empty
                ' TextFileHTML makes both send paths read that file as the body, so a stale path
                ' is cleared here.
                If File.Exists(gdtEmail.Rows(0)("BodyHtmlPath").ToString()) Then
                    TextFileHTML.Text = gdtEmail.Rows(0)("BodyHtmlPath").ToString()
                Else
                    TextFileHTML.Text = ""
                End If
                ' The flags are stored as text, 1 or 0 in the default file or the Boolean text
                ' SaveEmailOptions writes. Visual Basic's implicit conversion turns either form
                ' into a Boolean.
                rbMSOutlook.Checked = gdtEmail.Rows(0)("IsFromOutlook")
                ' Each assignment that changes a button fires its CheckedChanged handler, which
                ' sets the other button to the opposite value.
                rbSMTP.Checked = gdtEmail.Rows(0)("IsFromSmtp")
                TxtIP.Text = gdtEmail.Rows(0)("SMTPIP").ToString()
                TxtPort.Text = gdtEmail.Rows(0)("SMTPPort").ToString()
                ' This assignment can fire CheckBoxSMPTPServerCredentials_CheckedChanged, which
                ' forces SMTP when checked and Outlook when unchecked. When it fires, it overrides
                ' the choice restored on the two lines above.
                CheckBoxSMPTPServerCredentials.Checked = gdtEmail.Rows(0)("IsSMTPCredentials")
            End If
LoadCompleted:
            ' GetOptions runs on both paths because the password group's visibility below depends
            ' on the gAddPwd value it sets.
            GetOptions()
            If gAddPwd = False Then
                GroupBox3.Visible = False
                Label16.Visible = True
            Else
                GroupBox3.Visible = True
                Label16.Visible = False

            End If
            ' Lets pending window messages be handled so the filled fields paint before Load
            ' returns.
            Application.DoEvents()
        Catch ex As Exception
            MsgBox("Error while loading email options. Error: " & ex.Message)

        End Try
       
    End Sub

#End Region

#Region " Get Options "

    ''' <summary>
    ''' Reads row 0 of the Options table from a second file, gOptionsXMLPath, and creates the
    ''' signed-PDF folder if it is missing. A missing file, table, row or column stops at the
    ''' failing line, leaving the later globals unchanged, and shows a message.
    ''' </summary>
    Public Sub GetOptions()
        Try
            Dim dtOptions As DataTable = ReadXMLToDT(gOptionsXMLPath).Tables("Options")
            gSignedPath = dtOptions.Rows(0).Item("SignedPDFPath").ToString
            If My.Computer.FileSystem.DirectoryExists(gSignedPath) = False Then
                My.Computer.FileSystem.CreateDirectory(gSignedPath)
            End If
            gSign = dtOptions.Rows(0).Item("IsSign")
            gAddPwd = dtOptions.Rows(0).Item("IsAddPassword")
            gPDFName = dtOptions.Rows(0).Item("PdfName").ToString

            ' CBool accepts the text forms True/False as well as numeric text such as 1 or 0.
            gIsRecordWise = CBool(dtOptions.Rows(0).Item("IsRecordwise").ToString)
        Catch ex As Exception
            MsgBox("Error While Getting Options before creating Form16A at GetOptions(). " & _
                   "Error:" & ex.Message)
        End Try

    End Sub

#End Region

#Region " Start of Email Options Code "

    ''' <summary>
    ''' Server credentials are only used with SMTP, so checking the box selects SMTP. Unchecking it
    ''' switches back to Outlook, even if SMTP had been chosen without credentials.
    ''' </summary>
    Private Sub CheckBoxSMPTPServerCredentials_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxSMPTPServerCredentials.CheckedChanged
        If CheckBoxSMPTPServerCredentials.Checked = True Then
            rbSMTP.Checked = True
            rbMSOutlook.Checked = False
        Else
            rbSMTP.Checked = False
            rbMSOutlook.Checked = True
        End If
    End Sub

    Private Sub LinkLabelWhat_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelWhat.LinkClicked
        MsgBox("If you are ready to start sending the emails to your employees then check the box on the left." & _
               " Incase the box is unchecked then all the emails will go to  your email mentioned above.", _
               MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' For an unregistered copy, the box is unchecked here. That re-enters this handler with
    ''' Checked False, which hides the note, so the note is made visible again after the dialog.
    ''' </summary>
    Private Sub CheckBoxLive_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxLive.CheckedChanged
        If gIsRegister = False AndAlso CheckBoxLive.Checked = True Then
            CheckBoxLive.Checked = False
            If MsgBox("You cannot make the system live in an unregistered version." & vbCrLf _
                      & "Do you wish to make the register now?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical) = MsgBoxResult.Yes Then
                gDallalinRegistrationForm.ShowDialog()
            End If
            txtNoteUnregistered.Visible = True
        Else
            txtNoteUnregistered.Visible = False
        End If
       
    End Sub

    Private Sub LinkLabelRegister_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelRegister.LinkClicked
        gDallalinRegistrationForm.ShowDialog()
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        MsgBox("If you wish to send a BCC Email to an account then write the Email Address here. This can be also used for confirming that every Email has been sent." & vbCrLf & "Remember: Every Email that is sent will be BCC'd to this Email Account", _
               MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' Cancelling the dialog clears the path, so the typed body text is used instead of an HTML
    ''' file.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        OpenFileDialog1.Filter = "HTM files (*.htm) |*.htm"
        OpenFileDialog1.Title = "Select Html File For Mail Body"
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TextFileHTML.Text = OpenFileDialog1.FileName
        Else
            TextFileHTML.Text = ""
        End If
    End Sub

    Private Sub rbMSOutlook_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbMSOutlook.CheckedChanged
        rbSMTP.Checked = Not rbMSOutlook.Checked
    End Sub

    ''' <summary>
    ''' Validates the sender, asks for confirmation, saves the settings and runs FormProcess
    ''' modally. Whatever the answer, it then closes the form that hosts this control.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If gAllowMailing = False Then
            MsgBox("Service not available for you. Contact 1800-555-0100 to enable this option.", MsgBoxStyle.Information)
            Exit Sub
        End If
        ' The live flag is captured before validation, so it is set even when the handler exits
        ' early.
        gIsMakeSysLive = CheckBoxLive.Checked
        If TxtEmailAddress.Text = "" Or TxtEmailName.Text = "" Then
            MsgBox("Please fill the email address and email name of the sender before continuing.", MsgBoxStyle.Information)
            Exit Sub
        Else
            Dim regex As Regex = New Regex("\S+@\S+\.\S+")
            If regex.IsMatch(TxtEmailAddress.Text) = False Then
                MsgBox("Please fill the email address and email name of the sender before continuing.", MsgBoxStyle.Information)
                TxtEmailAddress.Focus()
                Exit Sub
            Else
                ' The BCC address is optional and is checked with the same pattern only when
                ' filled in.
                If txtCCAddress.Text <> "" Then
                    If regex.IsMatch(txtCCAddress.Text) = False Then
                        MsgBox("Please fill the email address and email name of the BCC before continuing.", MsgBoxStyle.Information)
                        txtCCAddress.Focus()
                        Exit Sub
                    End If
                End If

            End If


        End If
        ' A chosen HTML file takes precedence over the typed body and marks the body as HTML for
        ' the sender.
        If TextFileHTML.Text <> "" Then
            gBody = My.Computer.FileSystem.ReadAllText(TextFileHTML.Text)
            gIsbodyHtml = True
        Else
            gBody = TxtEmailBody.Text
            gIsbodyHtml = False
        End If


        If TxtEmailName.Text = "" Then
            Return
        End If

        ' Yes saves the settings and starts mailing. No and Cancel both clear the start flag and
        ' the BCC address, and the parent form still closes below.
        Dim i As MsgBoxResult = MsgBox("Do you want to save the changes and start sending  certificate(s)?", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel + MsgBoxStyle.Critical)
        If i = MsgBoxResult.Yes Then
            If TextFileHTML.Text <> "" Then
                gBody = My.Computer.FileSystem.ReadAllText(TextFileHTML.Text)
                gIsbodyHtml = True
            Else
                gBody = TxtEmailBody.Text
                gIsbodyHtml = False
            End If
            gFromEmailAddress = TxtEmailAddress.Text
            gFormName = TxtEmailName.Text
            ' The SMTP user name and password are passed on through globals.
            gUserName = txtUserName.Text : gPwd = txtPwd.Text
            gStartMailing = True
            gCCEmailID = txtCCAddress.Text
            SaveEmailOptions()

        ElseIf i = MsgBoxResult.No Then
            gStartMailing = False
            gCCEmailID = ""
        ElseIf i = MsgBoxResult.Cancel Then
            gStartMailing = False
            gCCEmailID = ""
        End If
        ' The Outlook/SMTP choice is copied to globals just before FormProcess opens, and
        ' FormProcess receives a reference to this control.
        If gStartMailing = True Then
            gIsFromOutLook = rbMSOutlook.Checked
            gIsFromSmtp = rbSMTP.Checked
            FormProcess.emailControl = Me
            FormProcess.ShowDialog()
        End If
        
        ' Needs the control to sit on a form, because ParentForm is dereferenced here.
        Me.ParentForm.Close()
    End Sub

    ''' <summary>
    ''' Sends the test to the sender's own address and uses the live deductee data for the body and
    ''' attachments.
    ''' </summary>
    Private Sub btnTestSendMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestSendMail.Click
        If gAllowMailing = False Then
            MsgBox("Service not available for you. Contact 1800-555-0100 to enable this option.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim isSend As Boolean
        gUserName = txtUserName.Text : gPwd = txtPwd.Text
        Dim dt As New DataTable
        Dim i As Integer
        Dim errMsg As String = ""
        Dim attachpath As String = gSignedPath
        Dim ds As New DataSet
        If gDeducteeDetails Is Nothing Then
            MsgBox("No record available.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Try
            ' When not record-wise, rows are grouped by Internal_Identifier into a DeducteeList
            ' table with the listed columns, so one person yields one test mail rather than one
            ' per record.
            If gIsRecordWise = False Then
                dt = dshHelper.SelectGroupByInto("DeducteeList", gDeducteeDetails, "PID,Deductee_PAN,Internal_Identifier,Deductee_Name," & _
                                               "TDS_Section,Certificate_Number,PDF_Filepath", "", "Internal_Identifier")
            Else
                dt = gDeducteeDetails
            End If
            ' Each pass either exits the handler after a successful send or leaves the loop after
            ' a failed one, so only the first row's mail is attempted. A missing PDF also stops
            ' the handler, before any send.
            For i = 0 To (dt.Rows.Count - 1)
                ' The attachment argument is a comma-separated list: the row's PDF first, then the
                ' extra files, for example a.pdf,notes.txt.
                attachpath = dt.Rows(i)("PDF_Filepath").ToString
                If Not My.Computer.FileSystem.FileExists(attachpath) Then
                    MsgBox("Unable to attach file.'" & attachpath & "'" & vbCrLf & _
                           " may be deleted/open." & vbCrLf & "System exiting sending test mail.", MsgBoxStyle.Critical)
                    Exit Sub
                End If
                For Each fileName As String In ListBoxFileNames.Items
                    attachpath = attachpath + "," + fileName
                Next
                If TextFileHTML.Text <> "" Then
                    gBody = My.Computer.FileSystem.ReadAllText(TextFileHTML.Text)
                Else
                    ' Column index 3 is Deductee_Name in the grouped column list. In the
                    ' record-wise case it is the fourth column of the host's table. An HTML body
                    ' gets no placeholder replacement.
                    gBody = Replace(Trim(TxtEmailBody.Text), "<Deductee Name>", dt.Rows(i).Item(3).ToString)
                End If
                ' Inline password text fills <Form Name> from gFormName and <Password> from the
                ' deductee's PAN, then is appended to the body.
                If rbSendWithInMail.Checked = True And ChkSendPassword.Checked = True Then
                    gBody = gBody & Replace(Replace(txtPwdBody.Text, "<Form Name>", gFormName), "<Password>", dt.Rows(i)("Deductee_PAN").ToString)
                End If
                ' Outlook goes through sendMAPImail. SMTP uses sendSMTPMAil without credentials or
                ' SendMailOneAttachment with them, with the IP and port trimmed.
                If rbMSOutlook.Checked = True And rbSMTP.Checked = False Then
                    isSend = sendMAPImail(TxtEmailAddress.Text, TxtEmailName.Text, TxtEmailAddress.Text, "Test Mail", TxtEmailSubject.Text, gBody, attachpath, txtCCAddress.Text)

                ElseIf rbSMTP.Checked = True Then
                    If CheckBoxSMPTPServerCredentials.Checked = False Then
                        isSend = sendSMTPMAil(TxtEmailAddress.Text, TxtEmailName.Text, TxtEmailAddress.Text, "Test Mail", TxtEmailSubject.Text, gBody, attachpath, Trim(TxtIP.Text), Trim(TxtPort.Text), txtCCAddress.Text)
                    Else
                        isSend = SendMailOneAttachment(TxtEmailAddress.Text, TxtEmailName.Text, TxtEmailAddress.Text, "Test Mail", TxtEmailSubject.Text, gBody, attachpath, Trim(TxtIP.Text), Trim(TxtPort.Text), txtCCAddress.Text)

                    End If
                End If
                ' A separate password mail overwrites isSend, so the outcome reported below is
                ' that of the password mail.
                If rbSendInSeparateMail.Checked = True And ChkSendPassword.Checked = True Then
                    gBody = Replace(Replace(txtPwdBody.Text, "<Form Name>", gFormName), "<Password>", dt.Rows(i)("Deductee_PAN").ToString)
                    If rbMSOutlook.Checked = True Then
                        isSend = sendMAPImail(TxtEmailAddress.Text, TxtEmailName.Text, TxtEmailAddress.Text, "Test Password Mail", txtPwdSubject.Text, gBody, attachpath, txtCCAddress.Text)

                    Else
                        If CheckBoxSMPTPServerCredentials.Checked = False Then
                            isSend = sendSMTPMAil(TxtEmailAddress.Text, TxtEmailName.Text, TxtEmailAddress.Text, "Test Password Mail", txtPwdSubject.Text, gBody, attachpath, Trim(TxtIP.Text), Trim(TxtPort.Text), txtCCAddress.Text)
                        Else
                            isSend = SendMailOneAttachment(TxtEmailAddress.Text, TxtEmailName.Text, TxtEmailAddress.Text, "Test Password Mail", txtPwdSubject.Text, gBody, attachpath, Trim(TxtIP.Text), Trim(TxtPort.Text), txtCCAddress.Text)
                        End If
                    End If

                End If


                If isSend = True Then
                    MsgBox("Test mail(s) was sent to " & Trim(TxtEmailAddress.Text) & " on " & Date.Now, MsgBoxStyle.Information)
                    Exit Sub
                Else
                    ' Shows gErrMail when it holds text, otherwise names the service that was
                    ' tried. It then clears gErrMail so the next attempt starts empty.
                    MsgBox("Unable to send mail. If you are using MS Outlook or any other mail client " & _
                           "please make sure that the mail client is running." & IIf(gErrMail <> "", _
                                                                 vbCrLf & " Error:" & gErrMail, "Service tried to use: " & IIf(rbMSOutlook.Checked, "MS Outlook", "SMTP Server") _
                                                     ) _
                           , MsgBoxStyle.Information)
                    gErrMail = ""
                    Exit For
                End If

            Next i

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

#Region " PDF Processing Options "

    ''' <summary>
    ''' Each Dallalin_ property reads and writes a g-prefixed variable directly. The host sets these
    ''' before Load, and Load, GetOptions, the test mail and the OK handler read them.
    ''' </summary>
    <System.ComponentModel.Description("Sets PDF Files Source Folder")> _
    Public Property Dallalin_AttachmentFolder() As String
        Get
            Return gAttachmentFilePath
        End Get
        Set(ByVal Value As String)
            gAttachmentFilePath = Value
        End Set
    End Property

    <System.ComponentModel.Description("Sets Dallalin Product ID")> _
    Public Property Dallalin_ProductID() As String
        Get
            Return gDallalinProductID
        End Get
        Set(ByVal Value As String)
            gDallalinProductID = Value
        End Set
    End Property

    <System.ComponentModel.Description("Sets the PDF Name of the field")> _
    Public Property Dallalin_FilenameField() As String
        Get
            Return gFileName
        End Get
        Set(ByVal Value As String)
            gFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' The test mail reads the PDF_Filepath, Deductee_PAN and Internal_Identifier columns from this
    ''' table. When grouping, it also reads PID, Deductee_Name, TDS_Section and Certificate_Number.
    ''' </summary>
    <System.ComponentModel.Description("Sets Deatails of Recipients which includes" & _
                                       " PID,DID,Identifier,Email and Name of the field " & _
                                       "which user for PDF name")> _
    Public Property Dallalin_Details() As DataTable
        Get
            Return gDeducteeDetails
        End Get
        Set(ByVal Value As DataTable)

            gDeducteeDetails = Value
        End Set
    End Property

    <System.ComponentModel.Description("Set Whether " & _
                                        "Software Registered Or Not returns boolean")> _
    Public Property Dallalin_IsRegistered() As Boolean
        Get
            Return gIsRegister
        End Get
        Set(ByVal Value As Boolean)
            gIsRegister = Value
        End Set
    End Property

    <System.ComponentModel.Description("Sets Dallalin Registration Form")> _
    Public Property Dallalin_RegistrationForm() As Form
        Get
            Return gDallalinRegistrationForm
        End Get
        Set(ByVal Value As Form)
            gDallalinRegistrationForm = Value

        End Set
    End Property


    <System.ComponentModel.Description("Gets Output Updates Table Files Source Folder")> _
    Public Property Dallalin_OutputTable() As DataTable
        Get
            Return gUpdateTable
        End Get
        Set(ByVal Value As DataTable)
            gUpdateTable = Value
        End Set
    End Property

    ''' <summary>
    ''' When False, both the OK button and the test-mail button stop with a message before doing
    ''' anything else.
    ''' </summary>
    <System.ComponentModel.Description("Sets permission to mail")> _
    Public Property Dallalin_AllowMailing() As Boolean
        Get
            Return gAllowMailing
        End Get
        Set(ByVal Value As Boolean)
            gAllowMailing = Value
        End Set
    End Property

#End Region

#Region " Server and Attachment Fields "

    ''' <summary>
    ''' Typed characters other than digits and dots are discarded by marking the key as handled.
    ''' </summary>
    Private Sub TxtIP_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtIP.KeyPress
        Dim allowed As String = "0123456789."
        If allowed.IndexOf(e.KeyChar) = -1 Then
            e.Handled = True
        End If
    End Sub

    Private Sub TxtPort_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TxtPort.KeyPress
        Dim allowed As String = "0123456789"
        If allowed.IndexOf(e.KeyChar) = -1 Then
            e.Handled = True
        End If
    End Sub

    Private Sub llWhatisPwdInSeparateMail_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llWhatisPwdInSeparateMail.LinkClicked
        MsgBox("The password will be sent in separate mail. The user would get 2 emails" & vbCrLf & "(One with the attachment and other with the password but no attachment.)", MsgBoxStyle.Information)
    End Sub


    ''' <summary>
    ''' The password delivery choices and texts are editable only while sending a password is
    ''' selected.
    ''' </summary>
    Private Sub ChkSendPassword_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ChkSendPassword.CheckedChanged
        rbSendWithInMail.Enabled = ChkSendPassword.Checked
        rbSendInSeparateMail.Enabled = ChkSendPassword.Checked
        txtPwdSubject.Enabled = ChkSendPassword.Checked
        txtPwdBody.Enabled = ChkSendPassword.Checked
    End Sub

    ''' <summary>
    ''' Holds at most 10 extra files and skips paths already listed. With 9 listed and 3 new files
    ''' chosen, only the first new one is added.
    ''' </summary>
    Private Sub btnBrowseForOtherFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseForOtherFiles.Click
        OpenFileDialog1.Filter = "All files (*.*)|*.*"
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            For Each file As String In OpenFileDialog1.FileNames
                If ListBoxFileNames.Items.Count = 10 Then
                    Exit For
                Else
                    If ListBoxFileNames.FindStringExact(file) = -1 Then ListBoxFileNames.Items.Add(file)
                End If
            Next file
        End If
        lblFileCount.Text = "File Count: " & ListBoxFileNames.Items.Count
    End Sub

    ''' <summary>
    ''' The list's Text is empty when nothing is selected, which guards RemoveAt against an index of
    ''' -1.
    ''' </summary>
    Private Sub LinkLabelRemoveSelectedFile_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelRemoveSelectedFile.LinkClicked
        If ListBoxFileNames.Text <> "" Then
            ListBoxFileNames.Items.RemoveAt(ListBoxFileNames.SelectedIndex)
        End If
        lblFileCount.Text = "File Count: " & ListBoxFileNames.Items.Count
    End Sub

#End Region

    ''' <summary>
    ''' Copies the form fields into row 0 of gdtEmail and rewrites the options file without a
    ''' schema. The file keeps the element layout that Load reads.
    ''' </summary>
    Public Sub SaveEmailOptions()
        ' When the cached table has no rows, the table is re-read from the file before row 0 is
        ' written.
        If gdtEmail.Rows.Count = 0 Then gdtEmail = ReadXMLToDT(gOptionsFilePath).Tables(0)


        ''update records here
        gdtEmail.Rows(0)("EmailFrom") = TxtEmailAddress.Text
        gdtEmail.Rows(0)("EmailFromName") = TxtEmailName.Text
        gdtEmail.Rows(0)("Subject") = TxtEmailSubject.Text
        ' The body is stored as typed (trimmed), and Load reads it back exactly as stored.
        gdtEmail.Rows(0)("Body") = Trim(TxtEmailBody.Text)
        gdtEmail.Rows(0)("BodyHtmlPath") = TextFileHTML.Text
        gdtEmail.Rows(0)("IsFromOutlook") = rbMSOutlook.Checked
        gdtEmail.Rows(0)("IsFromSmtp") = rbSMTP.Checked
        gdtEmail.Rows(0)("SMTPIP") = TxtIP.Text
        gdtEmail.Rows(0)("SMTPPort") = TxtPort.Text
        gdtEmail.Rows(0)("IsSMTPCredentials") = CheckBoxSMPTPServerCredentials.Checked
        gIsMakeSysLive = CheckBoxLive.Checked
        gdtEmail.AcceptChanges()

        ' The old file is removed before the table is written back.
        If File.Exists(gOptionsFilePath) Then File.Delete(gOptionsFilePath)


        gdtEmail.WriteXml(gOptionsFilePath, XmlWriteMode.IgnoreSchema)
        ''end of update
        gOptionsDT = ReadXMLToDT(gOptionsFilePath).Tables(0)
    End Sub

    ''' <summary>
    ''' Mirrors rbMSOutlook_CheckedChanged. Together they leave the two buttons opposite after
    ''' either one changes.
    ''' </summary>
    Private Sub rbSMTP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSMTP.CheckedChanged
        rbMSOutlook.Checked = Not rbSMTP.Checked
    End Sub


    ''' <summary>
    ''' The files of the attachment folder (Dallalin_AttachmentFolder) whose names hold the employee's code
    ''' or PAN as a whole word, each with a leading comma, so that the caller can append them to its list.
    ''' </summary>
    Public Function Get_Dynamic_Files(ByVal EmpCode As String, ByVal PAN As String) As String
        Dim sFiles As String = ""
        ' An empty or missing folder returns an empty string, so the caller's list is left
        ' unchanged.
        If gAttachmentFilePath = "" OrElse Not Directory.Exists(gAttachmentFilePath) Then Return ""
        For Each sFile As String In Directory.GetFiles(gAttachmentFilePath)
            ' The name without extension is split on runs of non-alphanumeric characters. For
            ' example, _E102_report-final gives an empty word, then E102, report and final. It
            ' matches the code E102 but not E10, and the match is case-sensitive.
            Dim sWords() As String = Regex.Split(Path.GetFileNameWithoutExtension(sFile), "[^A-Za-z0-9]+")
            ' Blank codes are skipped so they cannot match the empty word that a leading separator
            ' produces.
            If (Trim(EmpCode) <> "" AndAlso sWords.Contains(Trim(EmpCode))) OrElse (Trim(PAN) <> "" AndAlso sWords.Contains(Trim(PAN))) Then sFiles &= "," & sFile
        Next
        ' Two matches give, for example, ,dir\E102_a.pdf,dir\E102_b.pdf, ready to append after an
        ' existing path.
        Return sFiles
    End Function
End Class
