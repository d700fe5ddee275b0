Imports System.IO

''' <summary>Starts the program: the main window on the host's data (a folder named on the command line, or host/ beside the program).</summary>
Module Program
    <STAThread>
    Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Dim hostFolder As String = If(args.Length > 0, Path.GetFullPath(args(0)), Path.Combine(My.Application.Info.DirectoryPath, "host"))
        Application.Run(New MainWindow(hostFolder))
    End Sub
End Module
