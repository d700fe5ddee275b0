Imports System.IO
Imports System.Reflection

''' <summary>Helpers for driving the real controls in tests.</summary>
Public Module Ui
    Public ReadOnly HostFolder As String = Path.Combine(TestContext.CurrentContext.TestDirectory, "host")

    ''' <summary>Creates and shows the main window as the start does.</summary>
    Public Function OpenMainWindow(Optional ByVal host As String = Nothing) As Start.MainWindow
        Dim window As New Start.MainWindow(If(host, HostFolder))
        window.Show()
        Application.DoEvents()
        Return window
    End Function

    ''' <summary>Opens a job's dialog through open and, once it shows, drives its control; closes the dialog if drive left it open, and rethrows what drive threw.</summary>
    Public Sub WhileOpen(Of T As Control)(ByVal open As Action, ByVal drive As Action(Of T))
        Dim failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       Dim control = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).SelectMany(Function(f) f.Controls.OfType(Of T)()).FirstOrDefault()
                                       If control Is Nothing Then Return
                                       timer.Stop()
                                       Try
                                           drive(control)
                                       Catch ex As Exception
                                           failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                                       End Try
                                       If control.FindForm() IsNot Nothing Then control.FindForm().Close()
                                   End Sub
            timer.Start()
            open()
        End Using
        If failure IsNot Nothing Then failure.Throw()
    End Sub

    ''' <summary>Runs a control's background job (its DoWork handler) on this thread and returns the event's args.</summary>
    Public Function RunDoWork(ByVal owner As Object) As ComponentModel.DoWorkEventArgs
        Dim args As New ComponentModel.DoWorkEventArgs(Nothing)
        owner.GetType().GetMethod("BackgroundWorker1_DoWork", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(owner, {Nothing, args})
        Return args
    End Function

    ''' <summary>The files embedded in a PDF, as poppler's pdfdetach lists them.</summary>
    Public Function PdfAttachments(ByVal file As String) As String
        Dim info As New ProcessStartInfo("pdfdetach", "-list """ & file & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>The text of a PDF, read by poppler's pdftotext.</summary>
    Public Function PdfText(ByVal file As String, Optional ByVal password As String = "") As String
        Dim info As New ProcessStartInfo("pdftotext", If(password = "", "", "-upw " & password & " ") & """" & file & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(info)
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New IOException("pdftotext failed on " & file & ": " & p.StandardError.ReadToEnd())
            Return text
        End Using
    End Function

    ''' <summary>While in use, answers each message box that the code opens (on any thread) and keeps its text, and starts each mailing dialog.</summary>
    Public Class MessageBoxAnswerer
        Implements IDisposable
        Public ReadOnly Texts As New List(Of String)
        Private ReadOnly _answer As DialogResult
        Private ReadOnly _timer As Threading.Timer

        Public Sub New(Optional ByVal answer As DialogResult = DialogResult.No)
            _answer = answer
            _timer = New Threading.Timer(AddressOf AnswerOpenBoxes, Nothing, 200, 200)
        End Sub

        Private Sub AnswerOpenBoxes(ByVal state As Object)
            For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                If f.GetType().Name = "FormProcess" AndAlso f.Visible Then
                    ' The dialog is shown again for each mailing; its Start button is enabled until it is clicked.
                    Dim start = CType(f.GetType().GetProperty("btnStart", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(f), Button)
                    If start.Enabled Then f.BeginInvoke(Sub() If start.Enabled Then start.PerformClick())
                End If
                If (f.GetType().Name.Contains("MessageBox") OrElse f.GetType().Name = "FormErrRecover") AndAlso f.Visible Then
                    Dim field = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                    Dim text = If(field Is Nothing, f.GetType().Name & ": " & f.Text, CStr(field.GetValue(f)))
                    f.BeginInvoke(Sub() f.DialogResult = _answer)
                    SyncLock Texts
                        If Not Texts.Contains(text) Then Texts.Add(text)
                    End SyncLock
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _timer.Dispose()
        End Sub
    End Class

    Public Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "tds-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Removes what the program writes into its folder (option files and the default output folders), as on a fresh install.</summary>
    Public Sub UseAFreshProgramFolder()
        For Each optionsFile In {QuareVan.ModuleMain.gOptionsXMLPath, QuareVan.ModuleMain.gOptionsFilePath, CytaTra.ModuleMain.gOptionsPath, CytaTra.ModuleMain.gOptionsFilePath}
            File.Delete(optionsFile)
        Next
        If Directory.Exists("C:") Then Directory.Delete("C:", True)
    End Sub
End Module

''' <summary>The tests run in the program's folder, as the README's start command does, so that the default folders resolve there.</summary>
<SetUpFixture>
Public Class ProgramFolder
    <OneTimeSetUp>
    Public Sub UseTheProgramsFolder()
        Environment.CurrentDirectory = TestContext.CurrentContext.TestDirectory
    End Sub
End Class
