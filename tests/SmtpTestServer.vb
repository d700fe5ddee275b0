Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>A small SMTP server on 127.0.0.1 for the tests: EHLO, AUTH LOGIN/PLAIN, MAIL, RCPT, DATA, QUIT.</summary>
Public Class SmtpTestServer
    Implements IDisposable

    Public Class Message
        Public Property Login As String = ""
        Public Property Recipients As New List(Of String)
        Public Property Data As String = ""
    End Class

    Public ReadOnly Messages As New List(Of Message)
    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    Private _running As Boolean = True

    Public Sub New()
        _listener.Start()
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Serve()
        Do While _running
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch ex As SocketException
                Exit Do
            End Try
            Using connection As TcpClient = client, stream As NetworkStream = client.GetStream(), reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                Dim current As New Message
                Dim login As String = ""
                writer.WriteLine("220 localhost test SMTP")
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim verb = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "EHLO"
                            writer.WriteLine("250-localhost")
                            writer.WriteLine("250 AUTH LOGIN PLAIN")
                        Case "HELO"
                            writer.WriteLine("250 localhost")
                        Case "AUTH"
                            Dim parts = line.Split(" "c)
                            If parts(1).ToUpperInvariant() = "PLAIN" Then
                                Dim plain = If(parts.Length > 2, parts(2), Nothing)
                                If plain Is Nothing Then writer.WriteLine("334 ") : plain = reader.ReadLine()
                                login = Text.Encoding.UTF8.GetString(Convert.FromBase64String(plain)).Split(ChrW(0))(1)
                            Else
                                Dim user = If(parts.Length > 2, parts(2), Nothing)
                                If user Is Nothing Then writer.WriteLine("334 VXNlcm5hbWU6") : user = reader.ReadLine()
                                writer.WriteLine("334 UGFzc3dvcmQ6")
                                reader.ReadLine()
                                login = Text.Encoding.UTF8.GetString(Convert.FromBase64String(user))
                            End If
                            writer.WriteLine("235 2.7.0 Authentication successful")
                        Case "MAIL"
                            current = New Message With {.Login = login}
                            writer.WriteLine("250 OK")
                        Case "RCPT"
                            current.Recipients.Add(line.Substring(line.IndexOf(":"c) + 1).Trim(" "c, "<"c, ">"c))
                            writer.WriteLine("250 OK")
                        Case "DATA"
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim data As New Text.StringBuilder
                            Do
                                Dim l = reader.ReadLine()
                                If l Is Nothing OrElse l = "." Then Exit Do
                                data.AppendLine(l)
                            Loop
                            current.Data = data.ToString()
                            SyncLock Messages
                                Messages.Add(current)
                            End SyncLock
                            writer.WriteLine("250 OK queued")
                        Case "QUIT"
                            writer.WriteLine("221 Bye")
                            Exit Do
                        Case Else
                            writer.WriteLine("250 OK")
                    End Select
                Loop
            End Using
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _running = False
        _listener.Stop()
    End Sub
End Class
