''' <summary>
''' Collects hardware identifiers, builds an encoded computer ID for the user to copy, and submits
''' the entered PIN and registration ID to register the product. On load it clears the fields, shows
''' a loading panel and starts a background worker. The worker fills in the CPU, BIOS and base IDs
''' and then the computer ID. When the worker finishes, the panel is hidden and the Accept button
''' appears. Registering and checking both go through DallalinUtilsLibrary, using the certificate
''' path and product ID held in this form's public fields, so those should be set before Accept is
''' clicked or a check runs.
''' </summary>
Public Class Dallalin_Registration

    Public gIsRegistration As Boolean = False
    Public gDallalinCertPath As String
    Private Sub Dallalin_Registration_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblVersion.Text = "Version: " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Me.Text = "Register software on this computer"
        PanelLoad.Visible = True
        ' ClearFields also empties txtProductID, so the product ID must be written back after it.
        ClearFields()
        txtProductID.Text = gDallalinProductID
        ' Lets the form paint the loading panel before the worker starts.
        System.Windows.Forms.Application.DoEvents()
        ' RunWorkerAsync throws if the worker is already running, hence the guard.
        If Not BackgroundWorker1.IsBusy Then
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub

    Public Sub ClearFields()

        TextBox2.Text = ""
        TextBox6.Text = ""
        TextBox7.Text = ""
        txtProductID.Text = ""
    End Sub

    Private Sub ButtonCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCopy.Click
        ' Copy the Encoded Computer ID to clipboard 
        System.Windows.Forms.Clipboard.SetText(TextBoxECID.Text)
        MsgBox("The Encoded Computer ID has been copied to the clipboard.", vbInformation)
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        System.Diagnostics.Process.Start(LinkLabel1.Text)

    End Sub

    Private Sub ButtonAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAccept.Click
        ' The library call's outcome is not examined here.
        DallalinUtilsLibrary.Dallalin_Class_Register.Sko_DoRegistration(TextBoxPIN.Text, TextBoxRID.Text, gDallalinCertPath, My.Application.Info.ProductName, gDallalinProductID)

    End Sub
    Public Function Check_Registration(ByVal DallalinProductID As String) As Boolean
        Try
            ' Uses the stored certificate path, product name and stored product ID; any exception
            ' is reported as not registered.
            Return DallalinUtilsLibrary.Dallalin_Class_Register.Sko_Check_is_Registered(gDallalinCertPath, My.Application.Info.ProductName, gDallalinProductID, Nothing)
        Catch ex As Exception
            Return False
        End Try

    End Function
    Public Property DallalinProductID() As String
        Get
            Return gDallalinProductID
        End Get
        Set(ByVal value As String)
            gDallalinProductID = value
            ' Setting the ID also refreshes the box that shows it.
            txtProductID.Text = gDallalinProductID
            Application.DoEvents()
        End Set

    End Property

    Public Property Dallalin_CertificatePath() As String
        Get
            Return gDallalinCertPath
        End Get
        Set(ByVal value As String)
            gDallalinCertPath = value

        End Set

    End Property
    Default Public Property CheckRegistration(ByVal DallalinProductID As String) As Boolean
        Get
            Return Check_Registration(DallalinProductID)
        End Get
        Set(ByVal value As Boolean)
            ' The getter always asks the library, so a value stored here is never read back
            ' through this property.
            gIsRegistration = value
        End Set

    End Property

    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork


        ' The worker writes to form controls from its own thread, and this setting stops those
        ' writes from raising cross-thread exceptions.
        Control.CheckForIllegalCrossThreadCalls = False
        System.Threading.Thread.Sleep(500)
        ' Get the CPU ID into TextBox7
        lblLoading.Text = "Getting CPU Details..."
        Application.DoEvents()
        TextBox7.Text = DallalinUtilsLibrary.Dallalin_Class_Register.cpuId()

        ' Get the BIOS ID into TextBox6
        lblLoading.Text = "Getting BIOS Details..."
        Application.DoEvents()
        System.Threading.Thread.Sleep(500)
        TextBox6.Text = DallalinUtilsLibrary.Dallalin_Class_Register.biosId()

        ' Get the BASE ID into TextBox2
        lblLoading.Text = "Getting BASE Details..."
        Application.DoEvents()
        System.Threading.Thread.Sleep(500)
        TextBox2.Text = DallalinUtilsLibrary.Dallalin_Class_Register.baseId()

        ' The following command creates the Encoded Computer ID and displays it in TextboxECID
        lblLoading.Text = "Generating Computer ID..."
        Application.DoEvents()
        System.Threading.Thread.Sleep(500)
        TextBoxECID.Text = DallalinUtilsLibrary.Dallalin_Class_Register.Sko_GetComputerID().ToString

    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        PanelLoad.Visible = False
        ' RunWorkerCompleted fires even if DoWork threw, so Accept appears in that case too.
        ButtonAccept.Visible = True
        Application.DoEvents()
    End Sub

End Class
