<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Dallalin_PDFGenerator
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Dallalin_PDFGenerator))
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.dgvProcess = New System.Windows.Forms.DataGridView()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.CheckPrintAllow = New System.Windows.Forms.CheckBox()
        Me.chkPrintDSC = New System.Windows.Forms.CheckBox()
        Me.rbUseSystemCert = New System.Windows.Forms.RadioButton()
        Me.GroupBoxPFX = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lCertPassword = New System.Windows.Forms.Label()
        Me.tbCert = New System.Windows.Forms.TextBox()
        Me.tbCertPassword = New System.Windows.Forms.TextBox()
        Me.btnBrowseCert = New System.Windows.Forms.Button()
        Me.rbUseCertFile = New System.Windows.Forms.RadioButton()
        Me.DGCertList = New System.Windows.Forms.DataGridView()
        Me.IssuedTo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.IssuedBy = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Expiration = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tbDestFolder = New System.Windows.Forms.TextBox()
        Me.btnDestination = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.chkShowonAllPages = New System.Windows.Forms.CheckBox()
        Me.chkScannedSign = New System.Windows.Forms.CheckBox()
        Me.chkShowLogo = New System.Windows.Forms.CheckBox()
        Me.chkDuplicate = New System.Windows.Forms.CheckBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtNarrateCertNo = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.lblNote = New System.Windows.Forms.Label()
        Me.chkConolidate = New System.Windows.Forms.CheckBox()
        Me.chkRecord = New System.Windows.Forms.CheckBox()
        Me.CheckDSC = New System.Windows.Forms.CheckBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.dgvSummary = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbPdfname = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cbReason = New System.Windows.Forms.ComboBox()
        Me.txtFooterName = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.CheckBoxAddPassword = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.ButtonNext = New System.Windows.Forms.Button()
        Me.ButtonBack = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.openDialogCert = New System.Windows.Forms.OpenFileDialog()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.GroupBox6.SuspendLayout()
        CType(Me.dgvProcess, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox9.SuspendLayout()
        Me.GroupBoxPFX.SuspendLayout()
        CType(Me.DGCertList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        CType(Me.dgvSummary, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.lblStatus)
        Me.GroupBox6.Controls.Add(Me.dgvProcess)
        Me.GroupBox6.Controls.Add(Me.ProgressBar1)
        Me.GroupBox6.Location = New System.Drawing.Point(274, 203)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(67, 80)
        Me.GroupBox6.TabIndex = 48
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Processing"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(79, 65)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(240, 18)
        Me.lblStatus.TabIndex = 14
        Me.lblStatus.Text = "Processing ..."
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'dgvProcess
        '
        Me.dgvProcess.AllowUserToAddRows = False
        Me.dgvProcess.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvProcess.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvProcess.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column3, Me.Column4})
        Me.dgvProcess.Location = New System.Drawing.Point(57, 90)
        Me.dgvProcess.Name = "dgvProcess"
        Me.dgvProcess.Size = New System.Drawing.Size(309, 168)
        Me.dgvProcess.TabIndex = 13
        '
        'Column3
        '
        Me.Column3.FillWeight = 101.5228!
        Me.Column3.HeaderText = "Header"
        Me.Column3.Name = "Column3"
        '
        'Column4
        '
        Me.Column4.FillWeight = 98.47715!
        Me.Column4.HeaderText = "Value"
        Me.Column4.Name = "Column4"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(79, 45)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(240, 15)
        Me.ProgressBar1.TabIndex = 11
        Me.ProgressBar1.Visible = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.GroupBox9)
        Me.GroupBox2.Location = New System.Drawing.Point(375, 182)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(91, 92)
        Me.GroupBox2.TabIndex = 44
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Choose Signature"
        '
        'GroupBox9
        '
        Me.GroupBox9.Controls.Add(Me.CheckPrintAllow)
        Me.GroupBox9.Controls.Add(Me.chkPrintDSC)
        Me.GroupBox9.Controls.Add(Me.rbUseSystemCert)
        Me.GroupBox9.Controls.Add(Me.GroupBoxPFX)
        Me.GroupBox9.Controls.Add(Me.rbUseCertFile)
        Me.GroupBox9.Controls.Add(Me.DGCertList)
        Me.GroupBox9.Location = New System.Drawing.Point(13, 20)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(400, 279)
        Me.GroupBox9.TabIndex = 15
        Me.GroupBox9.TabStop = False
        Me.GroupBox9.Text = "Choose Digital Signature"
        '
        'CheckPrintAllow
        '
        Me.CheckPrintAllow.AutoSize = True
        Me.CheckPrintAllow.Checked = True
        Me.CheckPrintAllow.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckPrintAllow.Location = New System.Drawing.Point(13, 223)
        Me.CheckPrintAllow.Name = "CheckPrintAllow"
        Me.CheckPrintAllow.Size = New System.Drawing.Size(139, 17)
        Me.CheckPrintAllow.TabIndex = 38
        Me.CheckPrintAllow.Text = "Allow Printing Certificate"
        Me.CheckPrintAllow.UseVisualStyleBackColor = True
        '
        'chkPrintDSC
        '
        Me.chkPrintDSC.AutoSize = True
        Me.chkPrintDSC.Checked = True
        Me.chkPrintDSC.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPrintDSC.Location = New System.Drawing.Point(35, 244)
        Me.chkPrintDSC.Name = "chkPrintDSC"
        Me.chkPrintDSC.Size = New System.Drawing.Size(253, 17)
        Me.chkPrintDSC.TabIndex = 37
        Me.chkPrintDSC.Text = "Print Digital Signature on hard copy of certificate"
        Me.chkPrintDSC.UseVisualStyleBackColor = True
        '
        'rbUseSystemCert
        '
        Me.rbUseSystemCert.Checked = True
        Me.rbUseSystemCert.Location = New System.Drawing.Point(15, 32)
        Me.rbUseSystemCert.Name = "rbUseSystemCert"
        Me.rbUseSystemCert.Size = New System.Drawing.Size(336, 16)
        Me.rbUseSystemCert.TabIndex = 33
        Me.rbUseSystemCert.TabStop = True
        Me.rbUseSystemCert.Text = "Use certificate from system certificate store:"
        '
        'GroupBoxPFX
        '
        Me.GroupBoxPFX.Controls.Add(Me.Label1)
        Me.GroupBoxPFX.Controls.Add(Me.lCertPassword)
        Me.GroupBoxPFX.Controls.Add(Me.tbCert)
        Me.GroupBoxPFX.Controls.Add(Me.tbCertPassword)
        Me.GroupBoxPFX.Controls.Add(Me.btnBrowseCert)
        Me.GroupBoxPFX.Location = New System.Drawing.Point(13, 99)
        Me.GroupBoxPFX.Name = "GroupBoxPFX"
        Me.GroupBoxPFX.Size = New System.Drawing.Size(375, 95)
        Me.GroupBoxPFX.TabIndex = 36
        Me.GroupBoxPFX.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(133, 13)
        Me.Label1.TabIndex = 35
        Me.Label1.Text = "Select Certificate file (*.pfx)"
        '
        'lCertPassword
        '
        Me.lCertPassword.Location = New System.Drawing.Point(6, 55)
        Me.lCertPassword.Name = "lCertPassword"
        Me.lCertPassword.Size = New System.Drawing.Size(90, 20)
        Me.lCertPassword.TabIndex = 28
        Me.lCertPassword.Text = "Password:"
        '
        'tbCert
        '
        Me.tbCert.Location = New System.Drawing.Point(9, 32)
        Me.tbCert.Name = "tbCert"
        Me.tbCert.Size = New System.Drawing.Size(266, 20)
        Me.tbCert.TabIndex = 29
        '
        'tbCertPassword
        '
        Me.tbCertPassword.Location = New System.Drawing.Point(118, 55)
        Me.tbCertPassword.Name = "tbCertPassword"
        Me.tbCertPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbCertPassword.Size = New System.Drawing.Size(157, 20)
        Me.tbCertPassword.TabIndex = 30
        '
        'btnBrowseCert
        '
        Me.btnBrowseCert.Location = New System.Drawing.Point(286, 29)
        Me.btnBrowseCert.Name = "btnBrowseCert"
        Me.btnBrowseCert.Size = New System.Drawing.Size(75, 23)
        Me.btnBrowseCert.TabIndex = 31
        Me.btnBrowseCert.Text = "Browse..."
        '
        'rbUseCertFile
        '
        Me.rbUseCertFile.Location = New System.Drawing.Point(15, 60)
        Me.rbUseCertFile.Name = "rbUseCertFile"
        Me.rbUseCertFile.Size = New System.Drawing.Size(352, 18)
        Me.rbUseCertFile.TabIndex = 32
        Me.rbUseCertFile.Text = "Use certificate from file: (.pfx file)"
        '
        'DGCertList
        '
        Me.DGCertList.AllowUserToAddRows = False
        Me.DGCertList.AllowUserToDeleteRows = False
        Me.DGCertList.AllowUserToResizeRows = False
        Me.DGCertList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGCertList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.IssuedTo, Me.IssuedBy, Me.Expiration})
        Me.DGCertList.Location = New System.Drawing.Point(15, 93)
        Me.DGCertList.MultiSelect = False
        Me.DGCertList.Name = "DGCertList"
        Me.DGCertList.ReadOnly = True
        Me.DGCertList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DGCertList.ShowEditingIcon = False
        Me.DGCertList.Size = New System.Drawing.Size(371, 118)
        Me.DGCertList.TabIndex = 34
        '
        'IssuedTo
        '
        Me.IssuedTo.HeaderText = "IssuedTo"
        Me.IssuedTo.Name = "IssuedTo"
        Me.IssuedTo.ReadOnly = True
        Me.IssuedTo.Width = 130
        '
        'IssuedBy
        '
        Me.IssuedBy.HeaderText = "Issued By"
        Me.IssuedBy.Name = "IssuedBy"
        Me.IssuedBy.ReadOnly = True
        Me.IssuedBy.Width = 125
        '
        'Expiration
        '
        Me.Expiration.HeaderText = "Expiration"
        Me.Expiration.Name = "Expiration"
        Me.Expiration.ReadOnly = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label8)
        Me.GroupBox4.Controls.Add(Me.tbDestFolder)
        Me.GroupBox4.Controls.Add(Me.btnDestination)
        Me.GroupBox4.Location = New System.Drawing.Point(282, 18)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(63, 63)
        Me.GroupBox4.TabIndex = 46
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Form16A Location"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(26, 87)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(354, 13)
        Me.Label8.TabIndex = 44
        Me.Label8.Text = "Choose the location where you want to save the digitally signed Form16A."
        '
        'tbDestFolder
        '
        Me.tbDestFolder.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.tbDestFolder.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.FileSystem
        Me.tbDestFolder.Location = New System.Drawing.Point(29, 51)
        Me.tbDestFolder.Name = "tbDestFolder"
        Me.tbDestFolder.ReadOnly = True
        Me.tbDestFolder.Size = New System.Drawing.Size(275, 20)
        Me.tbDestFolder.TabIndex = 23
        Me.tbDestFolder.Text = "C:\Dallalin\Form16A\SignedPDF\2008\"
        '
        'btnDestination
        '
        Me.btnDestination.Location = New System.Drawing.Point(310, 49)
        Me.btnDestination.Name = "btnDestination"
        Me.btnDestination.Size = New System.Drawing.Size(75, 23)
        Me.btnDestination.TabIndex = 25
        Me.btnDestination.Text = "Browse..."
        Me.btnDestination.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LinkLabel1)
        Me.GroupBox1.Controls.Add(Me.chkShowonAllPages)
        Me.GroupBox1.Controls.Add(Me.chkScannedSign)
        Me.GroupBox1.Controls.Add(Me.chkShowLogo)
        Me.GroupBox1.Controls.Add(Me.chkDuplicate)
        Me.GroupBox1.Controls.Add(Me.Label11)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.txtNarrateCertNo)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.lblNote)
        Me.GroupBox1.Controls.Add(Me.chkConolidate)
        Me.GroupBox1.Controls.Add(Me.chkRecord)
        Me.GroupBox1.Controls.Add(Me.CheckDSC)
        Me.GroupBox1.Location = New System.Drawing.Point(165, 119)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(85, 131)
        Me.GroupBox1.TabIndex = 42
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Creation options"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(345, 207)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(68, 13)
        Me.LinkLabel1.TabIndex = 46
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "What is this?"
        '
        'chkShowonAllPages
        '
        Me.chkShowonAllPages.AutoSize = True
        Me.chkShowonAllPages.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkShowonAllPages.Location = New System.Drawing.Point(77, 80)
        Me.chkShowonAllPages.Name = "chkShowonAllPages"
        Me.chkShowonAllPages.Size = New System.Drawing.Size(159, 17)
        Me.chkShowonAllPages.TabIndex = 45
        Me.chkShowonAllPages.Text = "Show signature on all pages"
        Me.chkShowonAllPages.UseVisualStyleBackColor = True
        '
        'chkScannedSign
        '
        Me.chkScannedSign.AutoSize = True
        Me.chkScannedSign.Checked = True
        Me.chkScannedSign.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkScannedSign.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkScannedSign.Location = New System.Drawing.Point(77, 151)
        Me.chkScannedSign.Name = "chkScannedSign"
        Me.chkScannedSign.Size = New System.Drawing.Size(207, 17)
        Me.chkScannedSign.TabIndex = 44
        Me.chkScannedSign.Text = "Show Scanned Signature on Form16A"
        Me.chkScannedSign.UseVisualStyleBackColor = True
        '
        'chkShowLogo
        '
        Me.chkShowLogo.AutoSize = True
        Me.chkShowLogo.Checked = True
        Me.chkShowLogo.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkShowLogo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkShowLogo.Location = New System.Drawing.Point(77, 128)
        Me.chkShowLogo.Name = "chkShowLogo"
        Me.chkShowLogo.Size = New System.Drawing.Size(136, 17)
        Me.chkShowLogo.TabIndex = 43
        Me.chkShowLogo.Text = "Show logo on Form16A"
        Me.chkShowLogo.UseVisualStyleBackColor = True
        '
        'chkDuplicate
        '
        Me.chkDuplicate.AutoSize = True
        Me.chkDuplicate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDuplicate.Location = New System.Drawing.Point(77, 103)
        Me.chkDuplicate.Name = "chkDuplicate"
        Me.chkDuplicate.Size = New System.Drawing.Size(178, 17)
        Me.chkDuplicate.TabIndex = 42
        Me.chkDuplicate.Text = "Mark as duplicate if regenerated"
        Me.chkDuplicate.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(74, 231)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(256, 17)
        Me.Label11.TabIndex = 41
        Me.Label11.Text = "Prefix will apply if certificate number not available"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(286, 207)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(60, 13)
        Me.Label10.TabIndex = 40
        Me.Label10.Text = "/SEC/IINO"
        '
        'txtNarrateCertNo
        '
        Me.txtNarrateCertNo.Location = New System.Drawing.Point(219, 204)
        Me.txtNarrateCertNo.Name = "txtNarrateCertNo"
        Me.txtNarrateCertNo.Size = New System.Drawing.Size(65, 20)
        Me.txtNarrateCertNo.TabIndex = 39
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(74, 209)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(132, 13)
        Me.Label6.TabIndex = 38
        Me.Label6.Text = "Certificate Number Prefix:  "
        '
        'lblNote
        '
        Me.lblNote.AutoSize = True
        Me.lblNote.Location = New System.Drawing.Point(74, 258)
        Me.lblNote.Name = "lblNote"
        Me.lblNote.Size = New System.Drawing.Size(0, 13)
        Me.lblNote.TabIndex = 37
        '
        'chkConolidate
        '
        Me.chkConolidate.AutoSize = True
        Me.chkConolidate.Checked = True
        Me.chkConolidate.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkConolidate.Location = New System.Drawing.Point(77, 174)
        Me.chkConolidate.Name = "chkConolidate"
        Me.chkConolidate.Size = New System.Drawing.Size(132, 17)
        Me.chkConolidate.TabIndex = 36
        Me.chkConolidate.Text = "Consolidated form 16A"
        Me.chkConolidate.UseVisualStyleBackColor = True
        '
        'chkRecord
        '
        Me.chkRecord.AutoSize = True
        Me.chkRecord.Location = New System.Drawing.Point(215, 174)
        Me.chkRecord.Name = "chkRecord"
        Me.chkRecord.Size = New System.Drawing.Size(130, 17)
        Me.chkRecord.TabIndex = 35
        Me.chkRecord.Text = "Record wise form 16A" & vbCrLf
        Me.chkRecord.UseVisualStyleBackColor = True
        '
        'CheckDSC
        '
        Me.CheckDSC.AutoSize = True
        Me.CheckDSC.Checked = True
        Me.CheckDSC.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckDSC.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckDSC.Location = New System.Drawing.Point(77, 57)
        Me.CheckDSC.Name = "CheckDSC"
        Me.CheckDSC.Size = New System.Drawing.Size(186, 17)
        Me.CheckDSC.TabIndex = 28
        Me.CheckDSC.Text = "Sign forms with a Digital Signature"
        Me.CheckDSC.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.dgvSummary)
        Me.GroupBox5.Location = New System.Drawing.Point(385, 45)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(122, 117)
        Me.GroupBox5.TabIndex = 47
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Summary"
        '
        'dgvSummary
        '
        Me.dgvSummary.AllowUserToAddRows = False
        Me.dgvSummary.AllowUserToDeleteRows = False
        Me.dgvSummary.BackgroundColor = System.Drawing.Color.White
        Me.dgvSummary.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvSummary.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2})
        Me.dgvSummary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvSummary.Location = New System.Drawing.Point(3, 16)
        Me.dgvSummary.Name = "dgvSummary"
        Me.dgvSummary.ReadOnly = True
        Me.dgvSummary.Size = New System.Drawing.Size(116, 98)
        Me.dgvSummary.TabIndex = 0
        '
        'Column1
        '
        Me.Column1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Column1.HeaderText = "Options"
        Me.Column1.Name = "Column1"
        Me.Column1.ReadOnly = True
        '
        'Column2
        '
        Me.Column2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Column2.HeaderText = "Value"
        Me.Column2.Name = "Column2"
        Me.Column2.ReadOnly = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label7)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.cmbPdfname)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.cbReason)
        Me.GroupBox3.Controls.Add(Me.txtFooterName)
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Controls.Add(Me.CheckBoxAddPassword)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Location = New System.Drawing.Point(184, 18)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(55, 72)
        Me.GroupBox3.TabIndex = 45
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Reason for Signing and Password protect PDF"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(97, 135)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(197, 13)
        Me.Label7.TabIndex = 51
        Me.Label7.Text = "(No password will be set for invalid PAN)"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(97, 185)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(250, 13)
        Me.Label3.TabIndex = 50
        Me.Label3.Text = "(Option available with only consolidated certificates)"
        '
        'cmbPdfname
        '
        Me.cmbPdfname.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPdfname.FormattingEnabled = True
        Me.cmbPdfname.Items.AddRange(New Object() {"Certificate Number", "Internal Identification Number", "Name", "PAN", "System"})
        Me.cmbPdfname.Location = New System.Drawing.Point(100, 160)
        Me.cmbPdfname.Name = "cmbPdfname"
        Me.cmbPdfname.Size = New System.Drawing.Size(174, 21)
        Me.cmbPdfname.TabIndex = 49
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(21, 163)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(73, 13)
        Me.Label4.TabIndex = 48
        Me.Label4.Text = "PDF file name"
        '
        'cbReason
        '
        Me.cbReason.FormattingEnabled = True
        Me.cbReason.Items.AddRange(New Object() {"I am the authorised signatory for Form 16A", "I have prepared the Document", "I have checked the Document"})
        Me.cbReason.Location = New System.Drawing.Point(100, 60)
        Me.cbReason.Name = "cbReason"
        Me.cbReason.Size = New System.Drawing.Size(234, 21)
        Me.cbReason.TabIndex = 47
        '
        'txtFooterName
        '
        Me.txtFooterName.Location = New System.Drawing.Point(100, 227)
        Me.txtFooterName.MaxLength = 40
        Me.txtFooterName.Name = "txtFooterName"
        Me.txtFooterName.Size = New System.Drawing.Size(236, 20)
        Me.txtFooterName.TabIndex = 43
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(23, 211)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(88, 13)
        Me.Label5.TabIndex = 42
        Me.Label5.Text = "Page Footer Title"
        '
        'CheckBoxAddPassword
        '
        Me.CheckBoxAddPassword.AutoSize = True
        Me.CheckBoxAddPassword.Location = New System.Drawing.Point(26, 116)
        Me.CheckBoxAddPassword.Name = "CheckBoxAddPassword"
        Me.CheckBoxAddPassword.Size = New System.Drawing.Size(259, 17)
        Me.CheckBoxAddPassword.TabIndex = 39
        Me.CheckBoxAddPassword.Text = "Add PAN as password for all  Form16A generated"
        Me.CheckBoxAddPassword.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(21, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(97, 13)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Reason for Signing"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Silver
        Me.Panel1.Location = New System.Drawing.Point(8, 341)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(552, 1)
        Me.Panel1.TabIndex = 43
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.LightGray
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(9, 27)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(133, 308)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 41
        Me.PictureBox1.TabStop = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonNext, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonBack, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnCancel, 2, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(333, 346)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(230, 29)
        Me.TableLayoutPanel1.TabIndex = 40
        '
        'ButtonNext
        '
        Me.ButtonNext.Location = New System.Drawing.Point(79, 3)
        Me.ButtonNext.Name = "ButtonNext"
        Me.ButtonNext.Size = New System.Drawing.Size(70, 23)
        Me.ButtonNext.TabIndex = 2
        Me.ButtonNext.Text = "&Next >"
        Me.ButtonNext.UseVisualStyleBackColor = True
        '
        'ButtonBack
        '
        Me.ButtonBack.Location = New System.Drawing.Point(3, 3)
        Me.ButtonBack.Name = "ButtonBack"
        Me.ButtonBack.Size = New System.Drawing.Size(70, 23)
        Me.ButtonBack.TabIndex = 3
        Me.ButtonBack.Text = "< &Back"
        Me.ButtonBack.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(155, 3)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 23)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'openDialogCert
        '
        Me.openDialogCert.Filter = "PKCS#12 certificate (*.pfx)|*.pfx|All files (*.*)|*.*"
        Me.openDialogCert.InitialDirectory = "."
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Location = New System.Drawing.Point(6, 354)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(39, 13)
        Me.lblVersion.TabIndex = 49
        Me.lblVersion.Text = "Label3"
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = My.Resources.Dallalin_Logo_Medium
        Me.PictureBox2.Location = New System.Drawing.Point(488, 0)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(84, 23)
        Me.PictureBox2.TabIndex = 50
        Me.PictureBox2.TabStop = False
        '
        'Dallalin_PDFGenerator
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "Dallalin_PDFGenerator"
        Me.Size = New System.Drawing.Size(572, 395)
        Me.GroupBox6.ResumeLayout(False)
        CType(Me.dgvProcess, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox9.ResumeLayout(False)
        Me.GroupBox9.PerformLayout()
        Me.GroupBoxPFX.ResumeLayout(False)
        Me.GroupBoxPFX.PerformLayout()
        CType(Me.DGCertList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        CType(Me.dgvSummary, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents dgvProcess As System.Windows.Forms.DataGridView
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents rbUseSystemCert As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxPFX As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lCertPassword As System.Windows.Forms.Label
    Friend WithEvents tbCert As System.Windows.Forms.TextBox
    Friend WithEvents tbCertPassword As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseCert As System.Windows.Forms.Button
    Friend WithEvents rbUseCertFile As System.Windows.Forms.RadioButton
    Friend WithEvents DGCertList As System.Windows.Forms.DataGridView
    Friend WithEvents IssuedTo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents IssuedBy As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Expiration As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents tbDestFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnDestination As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtNarrateCertNo As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblNote As System.Windows.Forms.Label
    Friend WithEvents chkConolidate As System.Windows.Forms.CheckBox
    Friend WithEvents chkRecord As System.Windows.Forms.CheckBox
    Friend WithEvents CheckDSC As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents dgvSummary As System.Windows.Forms.DataGridView
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbPdfname As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cbReason As System.Windows.Forms.ComboBox
    Friend WithEvents txtFooterName As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxAddPassword As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ButtonNext As System.Windows.Forms.Button
    Friend WithEvents ButtonBack As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents openDialogCert As System.Windows.Forms.OpenFileDialog
    Friend WithEvents chkDuplicate As System.Windows.Forms.CheckBox
    Friend WithEvents chkScannedSign As System.Windows.Forms.CheckBox
    Friend WithEvents chkShowLogo As System.Windows.Forms.CheckBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents chkShowonAllPages As System.Windows.Forms.CheckBox
    Friend WithEvents chkPrintDSC As System.Windows.Forms.CheckBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents CheckPrintAllow As System.Windows.Forms.CheckBox

End Class
