Imports System.IO
Imports SBPDF
Imports SBPDFSecurity
Imports SBWinCertStorage
Imports SBX509
Imports SBCustomCertStorage

Partial Public Class Dallalin_Form16
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Each column of the options table becomes one row, with its name in cell 0 and the first data
    ''' row's value in cell 1. Two more rows hold the space totals. For example, a table with 30
    ''' columns gives 32 grid rows, and rows 30 and 31 hold the free and required space.
    ''' </summary>
    Public Sub ShowSummary()

        Load_Options()
        Me.dt = gOptionsDt
        ' The two rows beyond the column count make room for the free-space and required-space
        ' lines written after the loop.
        Dim iRowC As Integer = (dt.Columns.Count + 2)
        dgvSummary.Rows.Clear()
        dgvSummary.Rows.Add(iRowC)
        Dim svalue As String
        For i = 0 To dt.Columns.Count - 1

            dgvSummary.Rows(i).Cells(0).Value = dt.Columns(i).ColumnName
            ' Only the first data row is shown. An options table with no rows gives blank values
            ' instead of an index error.
            If dt.Rows.Count > 0 Then
                svalue = dt.Rows(0).Item(dt.Columns(i).ColumnName).ToString()
            Else
                svalue = ""
            End If

            dgvSummary.Rows(i).Cells(1).Value = svalue

        Next

        ' Index Columns.Count is the first row past the loop, so these two labels sit just below
        ' the option rows.
        dgvSummary.Rows(dt.Columns.Count).Cells(0).Value = "Total Free Space"
        dgvSummary.Rows(dt.Columns.Count + 1).Cells(0).Value = "Required Space"

        dgvSummary.Rows(dt.Columns.Count).Cells(1).Value = sTotalFreespace
        dgvSummary.Rows(dt.Columns.Count + 1).Cells(1).Value = sTotalReqSpace

    End Sub
    ''' <summary>
    ''' Resets the progress grid to six fixed rows, with labels in cell 0 and a placeholder in cell
    ''' 1. Code that updates progress must address these rows by the indexes 0 to 5 set here.
    ''' </summary>
    Public Sub ProcessGrid()
        dgvProcess.Rows.Clear()
        dgvProcess.Rows.Add(6)

        'start
        dgvProcess.Rows(0).Cells(0).Value = "Present Record"
        dgvProcess.Rows(1).Cells(0).Value = "Total Records"
        dgvProcess.Rows(2).Cells(0).Value = "Start Time"
        dgvProcess.Rows(3).Cells(0).Value = "Time Left"
        dgvProcess.Rows(4).Cells(0).Value = "Expected End Time"
        dgvProcess.Rows(5).Cells(0).Value = "Time Elapsed"

        dgvProcess.Rows(0).Cells(1).Value = "Processing..."
        dgvProcess.Rows(1).Cells(1).Value = "Processing..."
        dgvProcess.Rows(2).Cells(1).Value = "Processing..."
        dgvProcess.Rows(3).Cells(1).Value = "Processing..."
        dgvProcess.Rows(4).Cells(1).Value = "Processing..."
        dgvProcess.Rows(5).Cells(1).Value = "Processing..."

    End Sub
    ''' <summary>
    ''' Copies the state of the option controls into every row of gOptionsDt, then writes the table
    ''' to gOptionsPath. Errors are shown in a message box and not thrown, so a caller cannot tell
    ''' whether the save worked.
    ''' </summary>
    Public Sub SaveOptions()
        Dim tbl As DataTable

        tbl = gOptionsDt


        Try
            ' With the password box unchecked, an empty Pwd is stored, so any text left in cmbPwd
            ' is not kept.
            Dim pwd As String
            If CheckBoxAddPassword.Checked = False Then
                pwd = ""
            Else
                pwd = cmbPwd.Text
            End If

            ' With neither the 17(1) nor the 17(2) box checked, the annexure box is cleared on
            ' screen, so IsSalaryAnnx is saved as False.
            If (check17_1.Checked = False) And (check17_2.Checked = False) Then
                CheckS10.Checked = False
            End If


            ' Every row gets the same values, and fillExistingOptions reads back only row 0.
            For Each r As DataRow In tbl.Rows
                r.Item("Covering_Page_Text") = Me.TxtCoveringText.Text

                r.Item("PageFooterName") = UCase(Trim(Me.txtFooterName.Text))

                r.Item("IsSalaryAnnxOrTable") = rbAnnxAsTable.Checked
                r.Item("UnsignedPDFPath") = tbSourceFolder.Text
                r.Item("SignedPDFPath") = tbDestFolder.Text

                r.Item("IsForm12BA") = Check12BA.Checked
                r.Item("IsSalaryAnnx") = Me.CheckS10.Checked
                r.Item("IsSalaryAnnxOrTable") = rbAnnxAsTable.Checked
                r.Item("IsSign") = CheckDSC.Checked
                r.Item("IsAddPwd") = CheckBoxAddPassword.Checked
                r.Item("Pwd") = pwd
                r.Item("Form16TextHeader") = TxtForm16DecHeader.Text
                r.Item("Form16Text") = TxtForm16Dec.Text
                r.Item("Form_12BA_Text") = txtForm12BAText.Text

                r.Item("IsCreate17_1") = check17_1.Checked
                r.Item("IsCreate17_2") = check17_2.Checked
                r.Item("Sec_80G") = chk80G.Checked
                r.Item("Sec_80GG") = chk80GG.Checked
                r.Item("IsShow_Form16_Note") = chkForm16Note.Checked
                r.Item("IsShow_Form12BA_Note") = chkForm12BANote.Checked
                r.Item("Covering_Page_Text") = Me.TxtCoveringText.Text
                r.Item("Form16_Note") = Me.txtForm16Note.Text
                r.Item("Form12BA_Note") = Me.txtForm12BANote.Text
                r.Item("PageFooterName") = UCase(Trim(Me.txtFooterName.Text))
                r.Item("PdfName") = Me.cmbPdfName.Text
                r.Item("IsShowTDSDeclaration") = chkPreEmplr.Checked
                r.Item("TDSDeclaration") = Me.txtTDSPrevDecText.Text
                r.Item("IsShowHCess") = Me.chkHCess.Checked
                r.Item("Is80Cert") = Me.chk80Cert.Checked
                'save subject and body
                r.Item("Cert80GBody") = Me.txt80GBody.Text
                r.Item("Cert80GSubject") = Me.txt80GSubject.Text
                r.Item("IsShareData") = Me.CheckBoxSharedata.Checked
                r.Item("IsShowSYDETROBrand") = Me.CheckBoxAllowMITRBranding.Checked
            Next
            ' AcceptChanges marks the rows as unchanged, and WriteSchema stores the column types
            ' with the data, so the flags read back as Boolean values.
            tbl.AcceptChanges()

            tbl.WriteXml(gOptionsPath, XmlWriteMode.WriteSchema)

        Catch ex As Exception
            MsgBox("Unable to save options. Error: " & ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Sets the wizard to its first stage, registers the security library's license key, lists the
    ''' store certificates and then loads the saved options. The default PdfName index set here is
    ''' replaced by the saved text when the options load.
    ''' </summary>
    Private Sub Dallalin_Form16_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.lblVersion.Text = "Version: " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        Me.Text = "Configure your Form 16"
        Me.cmbPdfName.SelectedIndex = 3
        ButtonNext.Text = "&Next >"
        ButtonBack.Text = "< &Back"
        ProgressBar1.Visible = False
        groupStage = 1
        sWchbtnPressed = "Next"
        ShowGroup()
        chkTurbo.Checked = True
        ' The license key is set before any SecureBlackbox object is used, such as the certificate
        ' store read next and the PDF objects in SignPDF.
        SBUtils.__Global.SetLicenseKey(SBUtils.__Global.BytesOfString("YOUR_SECUREBLACKBOX_LICENSE_KEY"))

        'populate list of system certificates
        RefreshSystemCertificateList()
        fillExistingOptions()
    End Sub

    ''' <summary>
    ''' Pushes row 0 of the options table into the controls, then resets the sharing, branding and
    ''' footer controls according to gRegKeyVal. A read error, such as an empty table or a missing
    ''' column, stops the loading at that point with a message. The PIN details and the gRegKeyVal
    ''' settings after the Try still run.
    ''' </summary>
    Public Sub fillExistingOptions()
        Dim sDeductorLegalName As String = ""
        Try

            If AYear = "" Then
                AYear = "2010-11"
            End If
            ' dt is replaced only when Load_Options returns an empty string. Otherwise dt keeps
            ' the table it already held.
            If Load_Options() = "" Then
                dt = gOptionsDt
            End If

            gdtDeductor = gSchemaTableDeductor

            Me.txt12BAText1.Text = "I," & UCase(gAuthSignatory) & "," & _
            SignerSonDaughter & "of " & UCase(gAuthPersonFather) & _
            ", working as " & UCase(gAuthPersonDesignation) & _
            ", do hereby declare on behalf of " & UCase(DeductorName)
            ' With no deductor table the name stays empty. Otherwise it is the upper-cased
            ' employer name with a trailing backslash.
            If gdtDeductor Is Nothing Then
                sDeductorLegalName = ""
            Else
                sDeductorLegalName = UCase(gdtDeductor.Rows(0)("NameofDeductorSellerEmployer").ToString) & "\"
            End If

            Me.tbDestFolder.Text = dt.Rows(0)("SignedPDFPath").ToString
            Me.tbSourceFolder.Text = dt.Rows(0)("UnsignedPDFPath").ToString

            Me.Check12BA.Checked = CBool(dt.Rows(0)("IsForm12BA"))
            Me.CheckS10.Checked = CBool(dt.Rows(0)("IsSalaryAnnx"))

            Me.CheckDSC.Checked = CBool(dt.Rows(0)("IsSign"))
            Me.CheckBoxAddPassword.Checked = CBool(dt.Rows(0)("IsAddPwd"))
            Me.cmbPwd.Text = dt.Rows(0)("Pwd").ToString

            Me.TxtForm16Dec.Text = dt.Rows(0)("Form16Text").ToString
            Me.txtForm12BAText.Text = dt.Rows(0)("Form_12BA_Text").ToString

            ' The 17(1), 17(2) and annexure-style controls are enabled only when IsSalaryAnnx is
            ' set, so those choices are locked while the annexure is off.
            Me.CheckS10.Checked = CBool(dt.Rows(0)("IsSalaryAnnx"))
            Me.check17_2.Enabled = CBool(dt.Rows(0)("IsSalaryAnnx"))
            Me.check17_1.Enabled = CBool(dt.Rows(0)("IsSalaryAnnx"))
            Me.rbAnnxAsTable.Enabled = CBool(dt.Rows(0)("IsSalaryAnnx"))
            Me.rbAnAnnexure.Enabled = CBool(dt.Rows(0)("IsSalaryAnnx"))

            ' Exactly one radio button ends up checked: the table style when the stored flag is
            ' True, and the annexure style otherwise.
            If dt.Rows(0)("IsSalaryAnnxOrTable") = True Then
                Me.rbAnnxAsTable.Checked = True
            Else
                Me.rbAnAnnexure.Checked = True
            End If

            Me.chk80G.Checked = CBool(dt.Rows(0)("Sec_80G"))
            Me.chk80GG.Checked = CBool(dt.Rows(0)("Sec_80GG"))
            Me.check17_1.Checked = CBool(dt.Rows(0)("IsCreate17_1"))
            Me.check17_2.Checked = CBool(dt.Rows(0)("IsCreate17_2"))


            Me.txtAuthEmpCode.Text = gAuthEmpCode

            Me.chkForm16Note.Checked = CBool(dt.Rows(0)("IsShow_Form16_Note"))
            Me.chkForm12BANote.Checked = CBool(dt.Rows(0)("IsShow_Form12BA_Note"))
            Me.TxtCoveringText.Text = dt.Rows(0)("Covering_Page_Text").ToString
            Me.txtForm16Note.Text = dt.Rows(0)("Form16_Note").ToString
            Me.txtForm12BANote.Text = dt.Rows(0)("Form12BA_Note").ToString
            Me.txtFooterName.Text = dt.Rows(0)("PageFooterName").ToString
            Me.cmbPdfName.Text = dt.Rows(0)("PdfName").ToString

            Me.chkPreEmplr.Checked = CBool(dt.Rows(0)("IsShowTDSDeclaration"))

            Me.txtTDSPrevDecText.Text = dt.Rows(0)("TDSDeclaration").ToString
            Me.chkHCess.Checked = CBool(dt.Rows(0)("IsShowHCess"))

            Me.CheckBoxAddPassword.Checked = CBool(dt.Rows(0)("IsAddPwd"))
            Me.chk80Cert.Checked = CBool(dt.Rows(0)("Is80Cert"))
            Me.CheckBoxSharedata.Checked = CBool(dt.Rows(0)("IsShareData"))
            Me.CheckBoxAllowMITRBranding.Checked = CBool(dt.Rows(0)("IsShowSYDETROBrand"))
            Me.txt80GBody.Text = dt.Rows(0)("Cert80GBody").ToString
            Me.txt80GSubject.Text = dt.Rows(0)("Cert80GSubject").ToString

            ' DoEvents lets the form repaint after the many control updates, before the rest of
            ' the loading runs.
            Get_AH()
            Application.DoEvents()
        Catch ex As Exception
            MsgBox("Error while loading control. Error: " & ex.ToString)
        End Try

        Get_PIN_Details()

        ' These defaults replace the IsShareData and IsShowSYDETROBrand values loaded above. The
        ' footer box stays disabled unless a case below enables it.
        Me.CheckBoxSharedata.Checked = True
        Me.CheckBoxAllowMITRBranding.Checked = True
        Me.txtFooterName.Enabled = False
        Dim k As Integer = gRegKeyVal

        ' The values 25000, 5000 and 2000 each set their own visibility for the sharing and
        ' branding boxes and decide whether the footer name can be edited. Any other value keeps
        ' the defaults set just above.
        Select Case k
            Case 25000
                Me.CheckBoxSharedata.Visible = True
                Me.CheckBoxAllowMITRBranding.Visible = True
                Me.txtFooterName.Text = "sample-tax-portal.example"
                Me.txtFooterName.Enabled = True
            Case 5000
                Me.CheckBoxSharedata.Visible = True
                Me.txtFooterName.Enabled = True
                Me.CheckBoxAllowMITRBranding.Visible = False
            Case 2000
                Me.txtFooterName.Text = "sample-tax-portal.example"
                Me.txtFooterName.Enabled = False
                Me.CheckBoxSharedata.Visible = False
                Me.CheckBoxAllowMITRBranding.Visible = False
        End Select
    End Sub
    ''' <summary>
    ''' Points SystemStore at the Windows personal store "MY" and adds one grid row per certificate,
    ''' in store order. A grid row index therefore equals the index in SystemStore.Certificates,
    ''' which Cert relies on when it reads the selected row.
    ''' </summary>
    Public Sub RefreshSystemCertificateList()
        Dim i As Integer
        DGCertList.Rows.Clear()

        ' Clear and Add are grouped into one update. The Finally makes sure EndUpdate runs even if
        ' Add throws.
        SystemStore.SystemStores.BeginUpdate()
        Try
            SystemStore.SystemStores.Clear()
            SystemStore.SystemStores.Add("MY")
        Finally
            SystemStore.SystemStores.EndUpdate()
        End Try

        i = 0
        Do While i < SystemStore.Count
            DGCertList.Rows.Add()
            ' All three columns show the subject's common name.
            DGCertList.Item(0, i).Value = SystemStore.Certificates(i).SubjectName.CommonName
            DGCertList.Item(1, i).Value = SystemStore.Certificates(i).SubjectName.CommonName
            DGCertList.Item(2, i).Value = SystemStore.Certificates(i).SubjectName.CommonName
            i = (i + 1)
        Loop
    End Sub

    ''' <summary>
    ''' Signs and password-protects a PDF by working on a temporary copy. The copy goes to
    ''' OutFileName only after SignAndEncrypt succeeds, so a failed run leaves the output file as it
    ''' was. The function returns True only on that path. A Nothing or missing input returns the
    ''' default False, and any exception while opening or signing is caught and also gives False.
    ''' </summary>
    Public Function SignPDF(ByVal InputFileName As String, ByVal OutFileName As String, Optional ByVal passStr As String = "") As Boolean
        Dim IsOk As Boolean
        Dim TempFile As String

        IsOk = False
        TempFile = System.IO.Path.GetTempFileName

        If InputFileName Is Nothing Then
        Else
            If Not System.IO.File.Exists(InputFileName) Then
                Exit Function
            End If
            Try
                My.Resources.ResourceManager.ReleaseAllResources()
                System.IO.File.Copy(InputFileName, TempFile, True)

                Document = New TElPDFDocument

                ' The stream is opened for reading and writing because SignAndEncrypt writes the
                ' signed and encrypted document back into it.
                F = New FileStream(TempFile, FileMode.Open, FileAccess.ReadWrite)

                Try

                    Document.Open(F)
                    Try
                        If Document.Encrypted Then
                            MessageBox.Show("The document is encrypted and cannot be signed", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            SignPDF = False
                            Exit Function
                        End If
                        ' The signature and the encryption handler are both set up before
                        ' SignAndEncrypt, which applies them together in one pass.
                        AddSignature(Document)
                        ' A password that contains a colon is cut to its first ten characters. For
                        ' example, "abcdefghij:k" becomes "abcdefghij".
                        If InStr(passStr, ":") > 0 Then
                            passStr = Mid(passStr, 1, 10)
                        End If
                        SetEncryptionHandler(Document, passStr)

                        Document.SignAndEncrypt()
                        IsOk = True
                    Finally
                        ' Close saves the changes only when IsOk is True. After a failure the
                        ' document is closed without saving.
                        Document.Close(IsOk)
                    End Try
                Finally
                    F.Close()
                    F.Dispose()
                End Try
            Catch ex As Exception
                IsOk = False
            End Try

            ' The temporary copy is deleted on every branch below. When the copy to OutFileName
            ' fails, the user is told the file may be open, and False is returned.
            If IsOk Then
                Try

                    System.IO.File.Copy(TempFile, OutFileName, True)
                    System.IO.File.Delete(TempFile)
                    SignPDF = True
                Catch ex As Exception
                    MsgBox("Unable to create/update " & OutFileName & _
                     ". The file may be opened/using by another process.")
                    System.IO.File.Delete(TempFile)
                    SignPDF = False
                    Exit Function
                End Try
            Else
                System.IO.File.Delete(TempFile)
                SignPDF = False
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the signing certificate, either from the file in tbCert or from the store row
    ''' selected in DGCertList. For a file, the code detects DER, PEM or PFX, and PEM and PFX are
    ''' read with tbCertPassword. An unknown format shows a message and returns Nothing. A read
    ''' error disposes the object and rethrows. For a store certificate, the code also records its
    ''' expiry, holder, issuer and serial number in globals, and it returns a clone rather than the
    ''' store's own object.
    ''' </summary>
    Public Function Cert() As TElX509Certificate
        Dim result As TElX509Certificate


        result = Nothing
        If rbUseCertFile.Checked Then
            Dim Stream As FileStream
            Dim Fmt As Integer

            result = New TElX509Certificate
            Try
                Stream = New FileStream(tbCert.Text, FileMode.Open)
                Try
                    Fmt = TElX509Certificate.DetectCertFileFormat(Stream)
                    ' Detecting the format reads from the stream, so the position is set back to 0
                    ' before loading.
                    Stream.Position = 0

                    Select Case Fmt

                        Case TSBCertFileFormat.cfDER
                            result.LoadFromStream(Stream, 0)
                        Case TSBCertFileFormat.cfPEM
                            result.LoadFromStreamPEM(Stream, tbCertPassword.Text, 0)
                        Case TSBCertFileFormat.cfPFX
                            result.LoadFromStreamPFX(Stream, tbCertPassword.Text, 0)
                        Case Else
                            MessageBox.Show("Failed to load certificate", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            'Dispose of the result before exiting the function.
                            result.Dispose()
                            Return Nothing
                    End Select
                Finally
                    Stream.Close()
                End Try
            Catch
                'Dispose of the result in the event of an exception.
                result.Dispose()
                result = Nothing
                Throw
            End Try
        Else
            Dim theCert As TElX509Certificate

            If DGCertList.Rows.Count = 0 Then
                Cert = Nothing
                Exit Function
            End If
            ' The current grid row picks the certificate, which works because the grid rows were
            ' added in store order.
            theCert = SystemStore.Certificates(DGCertList.CurrentCell.RowIndex)

            If Not theCert Is Nothing Then
                gCertValidTo = theCert.ValidTo
                Dim subName As TName = theCert.SubjectName
                gDSCHolder = subName.CommonName.ToString
                subName = theCert.IssuerName
                gDSCIssuer = subName.CommonName.ToString
                For i As Integer = 0 To theCert.SerialNumber.Length - 1
                    gDSCSerialNo = gDSCSerialNo + theCert.SerialNumber(i)
                Next

                result = New TElX509Certificate
                ' Clone with True also copies the private key, which signing needs.
                theCert.Clone(result, True)

            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Adds a visible signature field and prepares PublicKeyHandler with the certificate from Cert,
    ''' the RSA-SHA1 signature type and a fixed custom name. Nothing is signed here;
    ''' Document.SignAndEncrypt in SignPDF does that later. Errors are shown and not rethrown, so
    ''' SignPDF carries on.
    ''' </summary>
    Public Sub AddSignature(ByVal Document As TElPDFDocument)
        Try
            Dim SigIndex As Integer = Document.AddSignature()

            Dim SigItem As TElPDFSignature = Document.Signatures(SigIndex)

            SigItem.Handler = PublicKeyHandler
            SigItem.SigningTime = DateTime.Now
            SigItem.Reason = cbReason.Text

            SigItem.Invisible = False
            SigItem.WidgetProps.Print = True
            If chkShowSignOnAllPages.Checked Then
                SigItem.WidgetProps.ShowOnAllPages = True
            Else
                SigItem.WidgetProps.ShowOnAllPages = False
            End If
            SigItem.WidgetProps.AutoSize = False
            SigItem.WidgetProps.AutoFontSize = False
            SigItem.WidgetProps.NoView = False
            SigItem.WidgetProps.ToggleNoView = True
            SigItem.WidgetProps.AutoPos = False

            ' AutoPos and AutoSize are off, so the fixed offset of 338,159 and the 200 by 45 box
            ' are used exactly as given.
            SigItem.WidgetProps.OffsetX = 338
            SigItem.WidgetProps.OffsetY = 159
            SigItem.WidgetProps.Width = 200
            SigItem.WidgetProps.Height = 45

            SigItem.WidgetProps.TitleFontSize = 8
            SigItem.WidgetProps.SectionTextFontSize = 5
            SigItem.WidgetProps.SectionTitleFontSize = 5
            SigItem.WidgetProps.BackgroundStyle = TSBPDFWidgetBackgroundStyle.pbsCustom
            SigItem.WidgetProps.Background.Height = 32
            SigItem.WidgetProps.Background.Width = 140
            ' The store is cleared first so that only this certificate is in it. True makes Add
            ' copy the certificate's private key as well.
            CertStorage.Clear()
            PublicKeyHandler.SignatureType = TSBPDFPublicKeySignatureType.pstX509RSASHA1

            CertStorage.Add(Cert(), True)
            PublicKeyHandler.CertStorage = CertStorage
            PublicKeyHandler.CustomName = "Adobe.PPKMS"

        Catch ex As Exception
            MsgBox("Error while adding signature. Desc:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Attaches a password handler that uses the given user password, a fixed owner password and
    ''' 128-bit keys for both streams and strings. Metadata is encrypted too. Annotations, changes,
    ''' page assembly, extraction and form filling are turned off. Printing is allowed only when
    ''' chkEnablePrint is checked. Any error is silently ignored.
    ''' </summary>
    Public Sub SetEncryptionHandler(ByVal Document1 As TElPDFDocument, ByVal password As String)
        Try
            Dim Handler As TElPDFSecurityHandler
            Dim PwdHandler As TElPDFPasswordSecurityHandler
            Dim Algorithm As Integer
            Dim KeyBits As Integer
            ' The same object is used as Handler for the general encryption settings and as
            ' PwdHandler for the password and permission settings.
            PwdHandler = New TElPDFPasswordSecurityHandler
            Handler = PwdHandler
            Document1.EncryptionHandler = Handler
            Handler.EncryptMetadata = True
            Algorithm = 28673
            KeyBits = 128
            Handler.StreamEncryptionAlgorithm = Algorithm
            Handler.StringEncryptionAlgorithm = Algorithm
            Handler.StreamEncryptionKeyBits = KeyBits
            Handler.StringEncryptionKeyBits = KeyBits
            PwdHandler.UserPassword = password
            PwdHandler.OwnerPassword = "OWNER_PASSWORD"
            ' EnableAll runs first, so the lines after it only need to switch off what is taken
            ' away.
            PwdHandler.Permissions.EnableAll()
            If Not chkEnablePrint.Checked Then
                PwdHandler.Permissions.HighQualityPrint = False
                PwdHandler.Permissions.LowQualityPrint = False
            End If
            PwdHandler.Permissions.Annotations = False
            PwdHandler.Permissions.Modify = False
            PwdHandler.Permissions.Assemble = False
            PwdHandler.Permissions.Extract = False
            PwdHandler.Permissions.ExtractAcc = False
            PwdHandler.Permissions.FillInForms = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Cuts the batch PDF of a turbo run into one file per employee, in the order of arrOrgFiles. Each
    ''' employee has RecCounter pages (one fewer when bExtraF16, whose count holds a page that the
    ''' report does not print), plus the 80G certificate page when his Section 80G amount is not zero.
    ''' </summary>
    Private Sub Main_Split(ByVal sTempPdfPath As String, ByVal arrOrgFiles() As String, ByVal RecCounter As Integer, ByVal sSection80G_GrossAmount1() As String, ByVal rowCount As Integer, ByVal arrPans() As String, ByVal bExtraF16 As Boolean)
        ' iPage carries on across employees, so each file starts where the previous one stopped.
        ' For example, with RecCounter 4 and bExtraF16 True, an 80G amount of "1500" gives 4 - 1 +
        ' 1 = 4 pages. An amount of "0" or an empty one gives 3 pages, because Val returns 0 for
        ' both.
        Dim iPage As Integer = 0
        ' The batch is opened in Import mode so that its pages can be copied into other documents
        ' with AddPage.
        Using source = PdfSharp.Pdf.IO.PdfReader.Open(sTempPdfPath, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            For iFile As Integer = 0 To rowCount - 1
                Dim iPages As Integer = RecCounter - IIf(bExtraF16, 1, 0) + IIf(Val(sSection80G_GrossAmount1(iFile)) <> 0, 1, 0)
                Using target As New PdfSharp.Pdf.PdfDocument
                    For j As Integer = 1 To iPages
                        ' A batch PDF that runs out of pages raises an error that names the
                        ' employee's PAN. Files saved before that point stay on disk.
                        If iPage >= source.PageCount Then Throw New Exception("The batch PDF has too few pages for employee " & arrPans(iFile) & ".")
                        target.AddPage(source.Pages(iPage))
                        iPage += 1
                    Next
                    target.Save(arrOrgFiles(iFile))
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Turns the http links in the PDF (the e-filing link among them) into https.</summary>
    Private Sub ChangeToHttps(ByVal Ifile As String)
        If Not File.Exists(Ifile) Then Exit Sub
        Dim bChanged As Boolean = False
        Using doc = PdfSharp.Pdf.IO.PdfReader.Open(Ifile, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)
            For Each page As PdfSharp.Pdf.PdfPage In doc.Pages
                For Each annot As PdfSharp.Pdf.Annotations.PdfAnnotation In page.Annotations
                    Dim action = annot.Elements.GetDictionary("/A")
                    If action IsNot Nothing AndAlso action.Elements.GetString("/URI").StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                        action.Elements.SetString("/URI", "https://" & action.Elements.GetString("/URI").Substring(7))
                        bChanged = True
                    End If
                Next
            Next
            If bChanged Then doc.Save(Ifile)
        End Using
    End Sub

    ''' <summary>Attaches the employee's own file (PDFAttach with his code for &lt;EmpNo&gt;) to his PDF.</summary>
    Private Sub AttachPDF(ByVal sEmpCode As String, ByVal Ifile As String)
        ' Nothing happens when PDFAttach is empty, when the PDF is missing or when the expanded
        ' attachment path does not exist. For example, a pattern of "D:\Docs\<EmpNo>.pdf" with the
        ' code " E101 " gives "D:\Docs\E101.pdf". The file is embedded under its own name, and the
        ' PDF is saved in place.
        If PDFAttach = "" OrElse Not File.Exists(Ifile) Then Exit Sub
        Dim sAttach As String = Replace(PDFAttach, "<EmpNo>", Trim(sEmpCode))
        If Not File.Exists(sAttach) Then Exit Sub
        Using doc = PdfSharp.Pdf.IO.PdfReader.Open(Ifile, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)
            doc.AddEmbeddedFile(Path.GetFileName(sAttach), sAttach)
            doc.Save(Ifile)
        End Using
    End Sub

End Class
