' A Windows Forms user control that declares its child controls, a Dispose override, a kernel32
' working-set call, and long-lived PDF, certificate and password objects from the imported SB
' libraries. Field initializers create those objects once per control instance, before the
' constructor builds the controls. A ManualResetEvent shared with a background worker lets the UI
' thread hold that worker at its record or batch boundaries.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Threading
Imports DallalinUtilsLibrary.modFileLogReport
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports SBWinCertStorage
Imports SBX509
Imports SBCustomCertStorage
Imports SBPDF
Imports SBPDFSecurity
Imports SBUtils

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Dallalin_Form16
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only on an explicit dispose, not from a finalizer, and only if
        ' the container exists, since it stays Nothing when the designer added no components.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base dispose runs on every path, so the control's window and child controls are
        ' released even when there is no component container.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls; assigning a new instance to a field
    ''' moves its handlers to that instance.
    ''' </summary>
    Friend WithEvents cmbPdfName As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtFooterName As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbPwd As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxAddPassword As System.Windows.Forms.CheckBox
    Friend WithEvents cbReason As System.Windows.Forms.ComboBox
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
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents txt80GSubject As System.Windows.Forms.TextBox
    Friend WithEvents txt80GBody As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxAllowMITRBranding As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSharedata As System.Windows.Forms.CheckBox
    Friend WithEvents chkTurbo As System.Windows.Forms.CheckBox
    Friend WithEvents llbWhatisTurbo As System.Windows.Forms.LinkLabel
    Friend WithEvents RadioButtonD As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonS As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox12 As System.Windows.Forms.GroupBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents cmbEmp1 As System.Windows.Forms.ComboBox
    Friend WithEvents chkFile1 As System.Windows.Forms.CheckBox
    Friend WithEvents txtAFileS1 As System.Windows.Forms.TextBox
    Friend WithEvents txtAFileF1 As System.Windows.Forms.TextBox
    Friend WithEvents btnFolderBrowse As System.Windows.Forms.Button
    Friend WithEvents txtDynaFilePath As System.Windows.Forms.TextBox
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog

    ''' <summary>
    ''' Declared Public, so code outside the control can call it; passing -1 for both sizes asks
    ''' Windows to trim the process working set.
    ''' </summary>
    Public Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal process As IntPtr, _
          ByVal minimumWorkingSetSize As Integer, ByVal maximumWorkingSetSize As Integer) As Integer

    ''' <summary>
    ''' Starts at 0 for every new control instance.
    ''' </summary>
    Private groupStage As Integer = 0
    Private sTotalFreespace As String
    Private sTotalReqSpace As String
    Private thrBackground As Threading.Thread
    Private sWchbtnPressed As String
    Private Ifile As String
    Private Ofile As String
    Private sEmpCode As String
    ''' <summary>
    ''' Despite its prefix this is an Integer counter, starting at 0.
    ''' </summary>
    Private sRptCount As Integer = 0
    ''' <summary>
    ''' These objects are built when the control is constructed, before InitializeComponent runs,
    ''' and the same instances live for the control's lifetime unless reassigned.
    ''' </summary>
    Dim SystemStore As New TElWinCertStorage
    Dim Document As New TElPDFDocument
    Dim PublicKeyHandler As New TElPDFPublicKeySecurityHandler
    Dim WidgetProps As New TElPDFSignatureWidgetProps
    Dim Background As New TElPDFImage
    Dim CertStorage As New SBCustomCertStorage.TElMemoryCertStorage
    Dim Passkey As New TElPDFPasswordSecurityHandler
    Dim aCert As New TElX509Certificate
    ''' <summary>
    ''' Holds Nothing until a stream is assigned.
    ''' </summary>
    Dim F As Stream

    ''' <summary>
    ''' Dim at class level declares Private fields, shared by every method of the control.
    ''' </summary>
    Dim dtTemp As DataTable
    Dim i As Integer
    Dim sSQL As String

    Dim dt As DataTable
    Dim PassStr As String
    ' Closed while the confirm box of Cancel is open; the worker waits on it before each record or batch.
    Private pauseCreating As New System.Threading.ManualResetEvent(True)

    ''' <summary>
    ''' Field initializers have already run when InitializeComponent creates and lays out the
    ''' controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
