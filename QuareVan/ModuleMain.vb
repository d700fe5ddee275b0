' Builds PDF certificates from a shared Crystal report and sends them by mail through Outlook or
' an SMTP server, keeping the settings both paths use as public module-level fields that forms set
' before calling. GenerateForm16A reads many of these fields (selection template, period,
' registration, signing and duplicate flags, DSC details, footer, acknowledgement numbers). It
' writes them into the already-loaded `report` object and then exports it to a PDF path. The three
' mail senders each split a comma-separated list of attachment paths and return True or False. On
' failure they leave the error text in gErrMail and open FormErrRecover when that text contains
' "80080005". SecondsToText and AutoS turn a seconds count into readable text, and ReadXMLToDT
' loads a settings XML file into a DataSet.
Imports System.Xml
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports CrystalDecisions.Shared
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Net.Mail
Imports System.Net
Imports System.Net.Mime
Imports QuareVan.ModuleMain
Module ModuleMain
    Public dtS As DataSet = New DataSet
    Public gOptionsDT As DataTable = New DataTable
    ''' <summary>
    ''' Options.xml is looked up in the application's own folder, not the current working directory.
    ''' </summary>
    Public gOptionsXMLPath As String = My.Application.Info.DirectoryPath & "\Options.xml"
    Public IsCancelled As Boolean = False
    Public gSignedPath As String = "C:\Dallalin\Form16A\Signed"
    Public gWhichForm As String = "Browse"
    Public gPwd, gPDFName As String
    Public gSign As Boolean
    Public gAddPwd As Boolean = False
    Public gDallalinProductSEF As String
    Public gCrystalReportPath As String
    ''' <summary>
    ''' One ReportDocument is shared by every GenerateForm16A call, so it must already be loaded
    ''' with the report file before the first call. Changes made to it, such as suppressed objects,
    ''' carry over to later calls.
    ''' </summary>
    Public report As New ReportDocument()
    Public connection As IConnectionInfo
    Public gDataBasePath As String
    Public gSelectedRecs As DataTable
    Public sConStr As String
    Public gDt As DataTable
    Public gIsRecordWise As Boolean = False
    Public gIsRegister As Boolean = False
    Public gFromEmailAddress, gToEmailAddress, gSubject, gBody, gAttachmentFilePath, gFromEmailName, gFileName As String
    Public dtSTemp As DataSet = New DataSet
    Public gRegisterForm As Form
    Public gLogfile As String = My.Application.Info.DirectoryPath & "\PDFCreationLog.log"
    Public gdtEmail As DataTable
    Public gCCEmailID As String
    Public gDeducteeDetails As DataTable
    Public gRecordSelectionFormula As String = ""
    Public gHTMLPath As String
    Public gUserName As String
    Public gDallalinProductID As String
    Public gIsShowLogo As Boolean = True
    Public gIsShowScannedSign As Boolean = True
    Public gIsMarkDuplicate As Boolean = False
    Public gDSCHolder, gDSCIssuer As String
    ''' <summary>
    ''' This holds the error description from the most recent failed send by any of the three mail
    ''' functions.
    ''' </summary>
    Public gErrMail As String
    Public gFooterName As String = "Dallalin"
    Public gUpdateTable As DataTable = New DataTable
    Public gOptionsFilePath As String = My.Application.Info.DirectoryPath & "\EmailOptions.xml"
    Public gLastSNo As Decimal
    Public gIsMakeSysLive As Boolean = False
    Public gIsbodyHtml As Boolean = False
    Public gStartMailing As Boolean = True
    Public gFormName As String = "Form16A"
    Public gEmptyArray() As String = {"", "", ""}
    Public gDallalinRegistrationForm As New Form
    Public sCertNo As String = ""
    Public gDallalin_GetGeneratingLog As String = ""
    ''' <summary>
    ''' Leaving these at the default Date (Nothing) means "no period". The date filter is added only
    ''' when both are set.
    ''' </summary>
    Public gPeriodFrom, gPeriodTo As Date
    Public gIsOriginal As Boolean = True
    Public gIsScanImgAvbl As Boolean = False
    ''' <summary>
    ''' Slots 0 to 3 feed txtQ1 to txtQ4 in GenerateForm16A. The "-" defaults print as dashes until
    ''' real numbers are stored.
    ''' </summary>
    Public gQuarterly_Ack_Nos() As String = {"-", "-", "-", "-"}
    Public gSerialNo As String = ""
    Public gDBPwd As String = ""
    Public gDeductorName As String = ""
    Public gIsFromOutLook As Boolean = False
    Public gIsFromSmtp As Boolean = False
    Public gAllowSigning As Boolean = False
    Public gAllowMailing As Boolean = False
    ''' <summary>
    ''' Returns "" on success, or the exception message after showing it in a message box. The
    ''' caller's PDF exists only when the result is empty.
    ''' </summary>
    Public Function GenerateForm16A(ByVal EmpCode As String, ByVal sPdfPath As String, ByVal sSec As String, ByVal sPan As String, ByVal sPID As String) As String
        Dim sPDFGen As New Dallalin_PDFGenerator
        Dim errMsg As String = ""
        Dim objBlobField As CrystalDecisions.CrystalReports.Engine.BlobFieldObject
        Dim TextObj As CrystalDecisions.CrystalReports.Engine.TextObject
        Try
            ' The report is checked against the database before the selection formula is set, so
            ' schema mismatches surface here and go to the Catch.
            report.VerifyDatabase()
            ' Non-record-wise mode filters by internal identifier, section and PAN. Record-wise
            ' mode filters by PID alone.
            If gRecordSelectionFormula = "" Then
                If Not gIsRecordWise Then
                    gRecordSelectionFormula = "{Payment.Internal_Identifier}='@1' and {Payment.TDS_Section}='@2' And {Payment.Deductee_PAN}='@3'"
                Else
                    gRecordSelectionFormula = "{Payment.PID}=@4"
                End If

            End If

            If gRecordSelectionFormula <> "" Then
                ' Each placeholder is replaced everywhere it occurs, and placeholders missing from
                ' the template are simply ignored. For example, EmpCode "E1", sSec "194C" and sPan
                ' "P1" turn the first template into "{Payment.Internal_Identifier}='E1' and
                ' {Payment.TDS_Section}='194C' And {Payment.Deductee_PAN}='P1'".
                report.RecordSelectionFormula = Replace(Replace(Replace(Replace(gRecordSelectionFormula, "@1", EmpCode, 1, -1), "@2", sSec, 1, -1), "@3", sPan, 1, -1), "@4", sPID, 1, -1)
            End If
            ' The inner test repeats the outer one. The date range is only applied outside
            ' record-wise mode.
            If gPeriodFrom <> Nothing AndAlso gPeriodTo <> Nothing AndAlso gIsRecordWise = False Then
                If Not gIsRecordWise Then
                    If report.RecordSelectionFormula <> "" Then
                        ' The dates are turned into text by VB's implicit Date-to-String
                        ' conversion, so their form inside the #...# literals follows the current
                        ' culture. When no formula exists, the clause at the else branch becomes
                        ' the whole formula.
                        report.RecordSelectionFormula += " And (date({Payment.Date_of_Payment}) in #" & gPeriodFrom & "# to #" & gPeriodTo & "#)"
                    Else
                        report.RecordSelectionFormula += " (date({Payment.Date_of_Payment}) in #" & gPeriodFrom & "# to #" & gPeriodTo & "#)"
                    End If
                End If
            End If

            ' Text10 in section 1 acts as a watermark. Unregistered copies are always marked.
            ' Registered copies are marked only when signing, and registered unsigned copies keep
            ' the design-time text. The "- Duplicate" suffix is added only when duplicates are
            ' being marked and this copy is not the original.
            If Not gIsRegister Then

                TextObj = report.ReportDefinition.Sections(1).ReportObjects("Text10")
                If gIsMarkDuplicate AndAlso Not gIsOriginal Then
                    TextObj.Text = "Unregistered Version - Duplicate"
                Else
                    TextObj.Text = "Unregistered Version"
                End If
                TextObj.Color = System.Drawing.Color.Red
            ElseIf gIsRegister And gSign Then
                TextObj = report.ReportDefinition.Sections(1).ReportObjects("Text10")
                If gIsMarkDuplicate AndAlso Not gIsOriginal Then
                    TextObj.Text = "Digitally Signed - Duplicate"
                Else
                    TextObj.Text = "Digitally Signed"

                End If
                TextObj.Color = System.Drawing.Color.Red

            End If
            Dim txt_DSCHolder As CrystalDecisions.CrystalReports.Engine.TextObject
            Dim txt_DSCIssuedBy As CrystalDecisions.CrystalReports.Engine.TextObject
            Dim txt_DSCSerialNo As CrystalDecisions.CrystalReports.Engine.TextObject
            Dim txt_PeriodFrom, txt_PeriodTo As CrystalDecisions.CrystalReports.Engine.TextObject
            Dim txtFooter As CrystalDecisions.CrystalReports.Engine.TextObject

            ' Section 5 holds the signer, issuer, period and footer text. These are overwritten on
            ' every call, even with empty values.
            txt_DSCHolder = CType(report.ReportDefinition.Sections(5).ReportObjects("txtSigner"), CrystalDecisions.CrystalReports.Engine.TextObject)
            txt_DSCHolder.Text = gDSCHolder
            txt_DSCIssuedBy = CType(report.ReportDefinition.Sections(5).ReportObjects("DSCIssuedBy"), CrystalDecisions.CrystalReports.Engine.TextObject)
            txt_DSCIssuedBy.Text = gDSCIssuer
            ' The serial number is written only when one is known. Otherwise whatever text the
            ' object already has remains.
            If gSerialNo <> "" Then
                txt_DSCSerialNo = CType(report.ReportDefinition.Sections(5).ReportObjects("DSCSerialNo"), CrystalDecisions.CrystalReports.Engine.TextObject)
                txt_DSCSerialNo.Text = gSerialNo
            End If
            txt_PeriodFrom = CType(report.ReportDefinition.Sections(5).ReportObjects("PeriodFrom"), CrystalDecisions.CrystalReports.Engine.TextObject)
            ' The Date is assigned to a text property through implicit conversion, giving its
            ' culture-dependent string form.
            txt_PeriodFrom.Text = gPeriodFrom
            txt_PeriodTo = CType(report.ReportDefinition.Sections(5).ReportObjects("PeriodTo"), CrystalDecisions.CrystalReports.Engine.TextObject)
            txt_PeriodTo.Text = gPeriodTo

            txtFooter = CType(report.ReportDefinition.Sections(5).ReportObjects("txtFooterName"), CrystalDecisions.CrystalReports.Engine.TextObject)
            txtFooter.Text = gFooterName


            ' Acknowledgement numbers are printed only for the product code "SkoryProd7". The
            ' length check keeps indexing safe if the array has been replaced with a shorter one,
            ' and Nothing entries leave their text object unchanged.
            If gDallalinProductSEF = "SkoryProd7" Then
                If gQuarterly_Ack_Nos.Length >= 4 Then
                    If Not gQuarterly_Ack_Nos(0) Is Nothing Then
                        Dim txt_q1 As CrystalDecisions.CrystalReports.Engine.TextObject = CType(report.ReportDefinition.Sections(5).ReportObjects("txtQ1"), CrystalDecisions.CrystalReports.Engine.TextObject)
                        txt_q1.Text = gQuarterly_Ack_Nos(0).ToString
                    End If
                    If Not gQuarterly_Ack_Nos(1) Is Nothing Then
                        Dim txt_q2 As CrystalDecisions.CrystalReports.Engine.TextObject = CType(report.ReportDefinition.Sections(5).ReportObjects("txtQ2"), CrystalDecisions.CrystalReports.Engine.TextObject)
                        txt_q2.Text = gQuarterly_Ack_Nos(1).ToString
                    End If
                    If Not gQuarterly_Ack_Nos(2) Is Nothing Then
                        Dim txt_q3 As CrystalDecisions.CrystalReports.Engine.TextObject = CType(report.ReportDefinition.Sections(5).ReportObjects("txtQ3"), CrystalDecisions.CrystalReports.Engine.TextObject)
                        txt_q3.Text = gQuarterly_Ack_Nos(2).ToString
                    End If
                    If Not gQuarterly_Ack_Nos(3) Is Nothing Then
                        Dim txt_Q4 As CrystalDecisions.CrystalReports.Engine.TextObject = CType(report.ReportDefinition.Sections(5).ReportObjects("txtQ4"), CrystalDecisions.CrystalReports.Engine.TextObject)
                        txt_Q4.Text = gQuarterly_Ack_Nos(3).ToString
                    End If
                End If
            End If

            ' Without signing, seven signature-related text objects in section 1 are hidden.
            ' Nothing here turns suppression back on, so it stays in effect for later calls on the
            ' same report object.
            If gSign = False Then

                TextObj = report.ReportDefinition.Sections(1).ReportObjects("Text13")

                TextObj.ObjectFormat.EnableSuppress = True


                TextObj = report.ReportDefinition.Sections(1).ReportObjects("Text75")

                TextObj.ObjectFormat.EnableSuppress = True

                TextObj = report.ReportDefinition.Sections(1).ReportObjects("Text76")

                TextObj.ObjectFormat.EnableSuppress = True

                TextObj = report.ReportDefinition.Sections(1).ReportObjects("Text77")

                TextObj.ObjectFormat.EnableSuppress = True

                TextObj = report.ReportDefinition.Sections(1).ReportObjects("Text80")

                TextObj.ObjectFormat.EnableSuppress = True

                TextObj = report.ReportDefinition.Sections(1).ReportObjects("Text81")

                TextObj.ObjectFormat.EnableSuppress = True

                TextObj = report.ReportDefinition.Sections(1).ReportObjects("Text82")

                TextObj.ObjectFormat.EnableSuppress = True
            End If

            ' The certificate number is written into two separate objects, txtCertNo and Text1,
            ' with the same prefix.
            If sCertNo <> "" Then
                Dim txtCertno As CrystalDecisions.CrystalReports.Engine.TextObject
                txtCertno = report.ReportDefinition.Sections(1).ReportObjects("txtCertNo")
                txtCertno.Text = "Certificate Number: " & sCertNo
                txtCertno = report.ReportDefinition.Sections(1).ReportObjects("Text1")
                txtCertno.Text = "Certificate Number: " & sCertNo
            End If
            ' Hiding the logo only suppresses the blob field; the image data is still read.
            If gIsShowLogo = False Then
                objBlobField = CType(report.ReportDefinition.Sections(1).ReportObjects("Logo1"), CrystalDecisions.CrystalReports.Engine.BlobFieldObject)
                objBlobField.ObjectFormat.EnableSuppress = True
            End If
            ' gIsScanImgAvbl is cleared as well, so other code reading it treats the scanned
            ' signature as unavailable.
            If gIsShowScannedSign = False Then
                gIsScanImgAvbl = False
                objBlobField = CType(report.ReportDefinition.Sections(1).ReportObjects("SignedImage1"), CrystalDecisions.CrystalReports.Engine.BlobFieldObject)
                objBlobField.ObjectFormat.EnableSuppress = True
            End If

            ' Export happens last, after every text and suppression change, so the PDF reflects
            ' all of them.
            report.ExportToDisk(ExportFormatType.PortableDocFormat, sPdfPath)
        Catch ex As Exception
            errMsg = ex.Message
            MsgBox("Error While Creating Form 16A. Error : " & ex.Message & vbCrLf, MsgBoxStyle.Critical)


        End Try
        Return errMsg
    End Function
    ''' <summary>
    ''' Breaks a count of seconds into days, hours, minutes and seconds and leaves out zero parts.
    ''' For example, 93784 gives 1 day (86400), then 2 hours from 7384, then 3 minutes from 184,
    ''' then 4 seconds, producing "1 day, 2 hours, 3 minutes, 4 seconds".
    ''' </summary>
    Public Function SecondsToText(ByVal Seconds) As String
        Dim sSecondsToText As String = ""
        Try
            Dim mDays, mHours, mMinutes As Integer
            Dim bAnd As Boolean
            ' Assigning to the function name sets the value that Exit Function returns. Zero or
            ' negative input gives "0 seconds" instead of an empty string.
            If Seconds <= 0 Or Not IsNumeric(Seconds) Then
                SecondsToText = "0 seconds"
                Exit Function
            End If
            ' Fractions are dropped before splitting, so 59.9 is treated as 59.
            Seconds = Fix(Seconds)
            If Seconds >= 86400 Then
                mDays = Fix(Seconds / 86400)
            Else
                mDays = 0
            End If
            If Seconds - (mDays * 86400) >= 3600 Then
                mHours = Fix((Seconds - (mDays * 86400)) / 3600)
            Else
                mHours = 0
            End If
            If Seconds - (mHours * 3600) - (mDays * 86400) >= 60 Then
                mMinutes = Fix((Seconds - (mHours * 3600) - (mDays * 86400)) / 60)
            Else
                mMinutes = 0
            End If
            ' Whatever remains after removing whole days, hours and minutes is the seconds part,
            ' which is always between 0 and 59.
            Seconds = Seconds - (mMinutes * 60) - (mHours * 3600) - (mDays * 86400)
            If Seconds > 0 Then
                ' The text is built from the smallest unit upward. Each larger unit is put in
                ' front and followed by ", " only when something already follows it.
                sSecondsToText = Seconds & " second" & AutoS(Seconds)
            End If
            If mMinutes > 0 Then
                bAnd = sSecondsToText <> ""
                Dim sTemp As String = mMinutes & " minute" & AutoS(mMinutes)
                If bAnd Then sTemp &= ", "
                sSecondsToText = sTemp & sSecondsToText
            End If
            If mHours > 0 Then
                bAnd = sSecondsToText <> ""
                Dim sTemp As String = mHours & " hour" & AutoS(mHours)
                If bAnd Then sTemp &= ", "
                sSecondsToText = sTemp & sSecondsToText
            End If
            If mDays > 0 Then
                bAnd = sSecondsToText <> ""
                Dim sTemp As String = mDays & " day" & AutoS(mDays)
                If bAnd Then sTemp &= ", "
                sSecondsToText = sTemp & sSecondsToText
            End If
        Catch ex As Exception
            ' On error the message box shows the input, and the function returns whatever text had
            ' been built so far.
            MsgBox("Error while changing seconds to text at SecondsToText(" & Seconds & ").Error:" & ex.Message & vbCrLf)
        End Try
        Return sSecondsToText
    End Function
    ''' <summary>
    ''' Any read failure, such as a missing file or malformed XML, gives an empty DataSet instead of
    ''' an exception. Callers must check the table count rather than catch errors.
    ''' </summary>
    Public Function ReadXMLToDT(ByVal sPath As String) As DataSet
        Dim dsSettings As New DataSet
        Try
            dsSettings.ReadXml(sPath)
            Return dsSettings
        Catch ex As Exception
            Return New DataSet
        End Try
    End Function
    ''' <summary>
    ''' The result is "" only for exactly 1, so 0 and 2 both get "s", as in "0 seconds".
    ''' </summary>
    Public Function AutoS(ByVal Number)
        If Number = 1 Then
            AutoS = ""
        Else
            AutoS = "s"
        End If
    End Function
    ''' <summary>
    ''' Sends through a new Outlook application instance and returns True once Send returns without
    ''' error. Whether the body goes in as plain text or HTML depends on gHTMLPath, not on the Body
    ''' argument.
    ''' </summary>
    <ComponentModel.Description("Set 'n' no of attachments file paths separated by comma")> Public Function sendMAPImail(ByVal FromEmail As String, ByVal FromEmailName As String, ByVal sendToEmail As String, ByVal sendToName As String, ByVal Subject As String, ByVal Body As String, Optional ByVal AttachmentFile As String = "", Optional ByVal CCEmailId As String = "") As Boolean
        Try
            Dim OutlookApp As Outlook._Application
            Dim myAttachment As Outlook.Attachment
            Dim myAttachments As Outlook.Attachments
            Dim myMailMessage As Outlook._MailItem
            Dim BL As Integer
            OutlookApp = New Outlook.ApplicationClass()
            myMailMessage = OutlookApp.CreateItem(Outlook.OlItemType.olMailItem)
            myMailMessage.Subject = Subject
            If gHTMLPath = "" Then
                myMailMessage.Body = Body
            Else
                myMailMessage.HTMLBody = Body
            End If

            ' The sender is given as "Name<address>" so Outlook sends on behalf of that mailbox
            ' instead of the profile's own account.
            myMailMessage.SentOnBehalfOfName = FromEmailName & "<" & FromEmail & ">"
            myMailMessage.To = sendToEmail
            ' The CC parameter is put into the blind-copy field, so the main recipient does not
            ' see it.
            If Not CCEmailId = "" Then
                myMailMessage.BCC = CCEmailId
            End If

            If gHTMLPath = "" Then
                ' The body length is used as the attachment position, so each attachment is placed
                ' after the end of the body text.
                BL = myMailMessage.Body.Length()
            Else
                BL = myMailMessage.HTMLBody.Length()
            End If
            myAttachments = myMailMessage.Attachments
            ' Empty entries are skipped, so "" attaches nothing and "a.pdf,,b.pdf" attaches two
            ' files. Every attachment gets gFormName as its display name.
            For Each a As String In Split(AttachmentFile, ",")
                If a <> "" Then
                    myAttachment = myAttachments.Add(a, , BL + 1, gFormName)
                End If
            Next
            myMailMessage.Send()

            ' The COM references are set to Nothing once the message is sent.
            OutlookApp = Nothing
            myMailMessage = Nothing
            myAttachment = Nothing
            myAttachments = Nothing
            Return True
        Catch
            gErrMail = Err.Description

            ' Only error text that contains this code opens the recovery dialog. Any other failure
            ' just returns False.
            If InStr(gErrMail, "80080005") > 0 Then
                FormErrRecover.ShowDialog()

            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends through SmtpClient to the given host with no credentials set. The body is always sent
    ''' as HTML, with each CRLF turned into "&lt;br /&gt;" so line breaks survive.
    ''' </summary>
    <ComponentModel.Description("Set n no of attachments file paths separated by comma")> Public Function sendSMTPMAil(ByVal FromEmail As String, ByVal FromEmailName As String, ByVal sendToEmail As String, ByVal sendToName As String, ByVal Subject As String, ByVal Body As String, Optional ByVal AttachmentFile As String = "", Optional ByVal SMTPServerString As String = "", Optional ByVal SMTPServerPort As String = "", Optional ByVal CCEmailID As String = "") As Boolean
        Dim myMailMessage As MailMessage
        Dim MySmtp As SmtpClient
        Dim New_mail_address As MailAddress
        Dim send_to_address As MailAddress
        Dim MyAttach As Attachment
        Try
            MySmtp = New SmtpClient(SMTPServerString)
            New_mail_address = New MailAddress(FromEmail, FromEmailName)
            send_to_address = New MailAddress(sendToEmail, sendToName)
            myMailMessage = New MailMessage(New_mail_address, send_to_address)
            ' The CC address is added as blind copy, in the same way as the Outlook path.
            If Not CCEmailID = "" Then
                myMailMessage.Bcc.Add(CCEmailID)
            End If
            myMailMessage.Subject = Subject
            myMailMessage.IsBodyHtml = True
            myMailMessage.Body = Replace(Body, vbCrLf, "<br />")
            For Each file_path As String In Split(AttachmentFile, ",")
                If file_path <> "" Then
                    ' Each path is opened as a file here, so a missing file raises an error and
                    ' the whole send returns False.
                    MyAttach = New Attachment(file_path)
                    myMailMessage.Attachments.Add(MyAttach)
                End If
            Next
            ' The message is handed to the given SMTP host, on the given port when there is one.
            MySmtp.DeliveryMethod = SmtpDeliveryMethod.Network
            ' The port text is converted to a number implicitly, and non-numeric text fails into
            ' the Catch. When it is empty, the SmtpClient port is left unchanged.
            If SMTPServerPort <> "" Then MySmtp.Port = SMTPServerPort
            MySmtp.Send(myMailMessage)
            Return True
        Catch
            ' The error text is also left in gErrMail, as the other senders do.
            gErrMail = Err.Description
            If InStr(gErrMail, "80080005") > 0 Then
                FormErrRecover.ShowDialog()
            End If
            Return False
        Finally
            ' Releases the attached files.
            If myMailMessage IsNot Nothing Then myMailMessage.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Like the other SMTP sender, it accepts a comma-separated list of attachments. It differs by
    ''' logging in with the trimmed gUserName and gPwd over TLS and by using the sender address
    ''' without a display name.
    ''' </summary>
    <ComponentModel.Description("Set n no of attachments file paths separated by comma")> Public Function SendMailOneAttachment(ByVal FromEmail As String, ByVal FromEmailName As String, ByVal sendToEmail As String, ByVal sendToName As String, ByVal Subject As String, ByVal Body As String, Optional ByVal AttachmentFile As String = "", Optional ByVal SMTPServerString As String = "", Optional ByVal SMTPServerPort As String = "", Optional ByVal CCEmailID As String = "") As Boolean
        Dim msg As System.Net.Mail.MailMessage = New System.Net.Mail.MailMessage
        Dim sc As System.Net.Mail.SmtpClient = New System.Net.Mail.SmtpClient
        Dim basicAuth As System.Net.NetworkCredential
        ' The credentials are built before the Try block, from whatever the globals hold at call
        ' time.
        basicAuth = New System.Net.NetworkCredential(Trim(gUserName), Trim(gPwd))
        Try
            msg.To.Add(sendToEmail)
            If Not CCEmailID = "" Then
                msg.Bcc.Add(CCEmailID)
            End If
            msg.IsBodyHtml = True
            msg.From = New System.Net.Mail.MailAddress(FromEmail)
            ' The body is marked as HTML, and its CRLFs become "<br/>" so plain-text line breaks
            ' still show.
            msg.Body = Replace(Body, vbCrLf, "<br/>")
            msg.Subject = Subject
            Dim AttachmentFiles() As String
            Dim MyAttch As System.Net.Mail.Attachment
            AttachmentFiles = Split(AttachmentFile, ",")
            For Each file_path As String In AttachmentFiles
                If file_path <> "" Then
                    MyAttch = New System.Net.Mail.Attachment(file_path)
                    msg.Attachments.Add(MyAttch)
                End If
            Next
            sc.Host = SMTPServerString
            ' The port is always assigned here, so the empty default fails conversion, lands in
            ' the Catch and returns False. A numeric port must be supplied.
            sc.Port = SMTPServerPort
            sc.Credentials = basicAuth
            ' The login goes over an encrypted (STARTTLS) connection only.
            sc.EnableSsl = True
            sc.Send(msg)
            Return True
        Catch
            ' As in the other senders, the error text is kept in gErrMail and the recovery dialog
            ' opens only for "80080005".
            gErrMail = Err.Description
            If InStr(gErrMail, "80080005") > 0 Then
                FormErrRecover.ShowDialog()
            End If
            Return False
        Finally
            ' Releases the attached files.
            msg.Dispose()
        End Try
    End Function
End Module
