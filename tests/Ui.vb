Imports System.IO
Imports System.Reflection

''' <summary>Helpers for driving the real controls in tests.</summary>
Public Module Ui
    Public ReadOnly HostFolder As String = Path.Combine(TestContext.CurrentContext.TestDirectory, "host")

    ''' <summary>Creates and shows the main window as the start does, so that every control has loaded.</summary>
    Public Function OpenMainWindow(Optional ByVal beforeShow As Action(Of Start.MainWindow) = Nothing) As Start.MainWindow
        Dim window As New Start.MainWindow(HostFolder)
        If beforeShow IsNot Nothing Then beforeShow(window)
        window.Show()
        Application.DoEvents()
        Return window
    End Function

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
        Private ReadOnly _started As New List(Of Form)
        Private ReadOnly _timer As Threading.Timer

        Public Sub New(Optional ByVal answer As DialogResult = DialogResult.No)
            _answer = answer
            _timer = New Threading.Timer(AddressOf AnswerOpenBoxes, Nothing, 200, 200)
        End Sub

        Private Sub AnswerOpenBoxes(ByVal state As Object)
            For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                If f.GetType().Name = "FormProcess" AndAlso f.Visible Then
                    Dim start = CType(f.GetType().GetProperty("btnStart", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(f), Button)
                    SyncLock Texts
                        If Not _started.Contains(f) Then
                            _started.Add(f)
                            f.BeginInvoke(Sub() start.PerformClick())
                        End If
                    End SyncLock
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
End Module
