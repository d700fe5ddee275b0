' Stand-in for the mail client's interop (Microsoft.Office.Interop.Outlook). It is not a mail client:
' Send writes the message and its attachments into a folder of its own under the outbox folder,
' which the OUTLOOK_OUTBOX environment setting names (default: "OutlookOutbox" beside the program).
' When that folder cannot be made, creating the application fails as the real client does when it
' cannot be started (80080005).
Imports System.IO

Namespace Microsoft.Office.Interop.Outlook
    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Interface _Application
        Function CreateItem(itemType As OlItemType) As Object
    End Interface

    Public Class Application
        Implements _Application
        Private ReadOnly _outbox As String

        Public Sub New()
            _outbox = Environment.GetEnvironmentVariable("OUTLOOK_OUTBOX")
            If String.IsNullOrEmpty(_outbox) Then _outbox = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OutlookOutbox")
            Try
                Directory.CreateDirectory(_outbox)
            Catch ex As Exception
                Throw New System.Runtime.InteropServices.COMException("Retrieving the COM class factory for the mail client failed with 80080005 Server execution failed (" & ex.Message & ").", &H80080005)
            End Try
        End Sub

        Public Function CreateItem(itemType As OlItemType) As Object Implements _Application.CreateItem
            Return New _MailItem(_outbox)
        End Function
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Attachment
        Public Property Source As String
        Public Property DisplayName As String
    End Class

    Public Class Attachments
        Inherits List(Of Attachment)
        Public Overloads Function Add(source As Object, Optional type As Object = Nothing, Optional position As Object = Nothing, Optional displayName As Object = Nothing) As Attachment
            If Not File.Exists(CStr(source)) Then Throw New FileNotFoundException("Cannot add the attachment; the file was not found.", CStr(source))
            Dim a As New Attachment With {.Source = CStr(source), .DisplayName = CStr(displayName)}
            MyBase.Add(a)
            Return a
        End Function
    End Class

    Public Class _MailItem
        Private ReadOnly _outbox As String
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property HTMLBody As String = ""
        Public Property SentOnBehalfOfName As String = ""
        Public Property [To] As String = ""
        Public Property BCC As String = ""
        Public ReadOnly Property Attachments As New Attachments

        Friend Sub New(outbox As String)
            _outbox = outbox
        End Sub

        ''' <summary>Writes message.txt and a copy of each attachment into a new folder of the outbox.</summary>
        Public Sub Send()
            If [To] = "" Then Throw New InvalidOperationException("There must be at least one name or contact group in the To box.")
            Dim folder = Path.Combine(_outbox, DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") & "-" & Guid.NewGuid().ToString("N").Substring(0, 8))
            Directory.CreateDirectory(folder)
            Dim text As New Text.StringBuilder
            text.AppendLine("From: " & SentOnBehalfOfName)
            text.AppendLine("To: " & [To])
            text.AppendLine("BCC: " & BCC)
            text.AppendLine("Subject: " & Subject)
            text.AppendLine("Attachments: " & String.Join(", ", Attachments.Select(Function(a) Path.GetFileName(a.Source))))
            text.AppendLine()
            text.Append(If(HTMLBody <> "", HTMLBody, Body))
            File.WriteAllText(Path.Combine(folder, "message.txt"), text.ToString())
            For Each a In Attachments
                File.Copy(a.Source, Path.Combine(folder, Path.GetFileName(a.Source)), True)
            Next
        End Sub
    End Class
End Namespace
