Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>A small SMTP server on 127.0.0.1 for the tests: EHLO, STARTTLS, AUTH LOGIN/PLAIN, MAIL, RCPT, DATA, QUIT.</summary>
Public Class SmtpTestServer
    Implements IDisposable

    ''' <summary>
    ''' One record per completed DATA command. Login and Encrypted are copied from the connection's
    ''' state when MAIL arrives, so a later AUTH or STARTTLS in the same session does not change a
    ''' message already begun.
    ''' </summary>
    Public Class Message
        Public Property Login As String = ""
        ''' <summary>Whether the connection was encrypted (STARTTLS) when the message came.</summary>
        Public Property Encrypted As Boolean
        Public Property Recipients As New List(Of String)
        Public Property Data As String = ""
    End Class

    ''' <summary>
    ''' The serving thread adds to this list under SyncLock Messages, so a test that reads it while
    ''' a session may still be running should lock the same object.
    ''' </summary>
    Public ReadOnly Messages As New List(Of Message)
    ''' <summary>
    ''' Port 0 lets the operating system pick a free loopback port; Port reads the chosen number
    ''' once Start has run.
    ''' </summary>
    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Checked only between connections, so clearing it alone does not stop the thread. Dispose
    ''' also calls Stop, which makes a blocked AcceptTcpClient throw a SocketException, and that
    ''' ends the loop.
    ''' </summary>
    Private _running As Boolean = True
    ''' <summary>The server's own self-signed certificate, which the test's client side trusts alone.</summary>
    Public Shared ReadOnly Certificate As System.Security.Cryptography.X509Certificates.X509Certificate2 = MakeServerCertificate()

    ''' <summary>A certificate whose private key Mono keeps (a few random keys lose it on loading).</summary>
    Private Shared Function MakeServerCertificate() As System.Security.Cryptography.X509Certificates.X509Certificate2
        ' Keeps building certificates until one still has its private key after loading.
        ' AuthenticateAsServer cannot complete the handshake without that key.
        Do
            Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(MakePfx("localhost", "server"), "server")
            If cert.HasPrivateKey AndAlso cert.PrivateKey IsNot Nothing Then Return cert
        Loop
    End Function

    ''' <summary>
    ''' The callback is process-wide and compares certificate hashes, so only this exact certificate
    ''' passes, whatever chain errors are reported. The listener starts before the thread, so Port
    ''' is valid as soon as the constructor returns.
    ''' </summary>
    Public Sub New()
        ' The senders' side trusts this server's own certificate alone.
        ServicePointManager.ServerCertificateValidationCallback = Function(s, cert, chain, errors) cert IsNot Nothing AndAlso cert.GetCertHashString() = Certificate.GetCertHashString()
        _listener.Start()
        ' A background thread does not keep the test process alive after the tests end.
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Serves one connection at a time. A second client waits in the listener's backlog until the
    ''' current session sends QUIT or closes its stream.
    ''' </summary>
    Private Sub Serve()
        Do While _running
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch ex As SocketException
                Exit Do
            End Try
            Using connection As TcpClient = client
                Dim stream As Stream = client.GetStream()
                Dim reader As New StreamReader(stream)
                Dim writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                Dim current As New Message
                Dim login As String = ""
                Dim encrypted As Boolean = False
                writer.WriteLine("220 localhost test SMTP")
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    ' Only the first word decides the branch, in upper case: "mail FROM:<a@x>"
                    ' becomes "MAIL".
                    Dim verb = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "EHLO"
                            writer.WriteLine("250-localhost")
                            writer.WriteLine("250-STARTTLS")
                            writer.WriteLine("250 AUTH LOGIN PLAIN")
                        Case "STARTTLS"
                            writer.WriteLine("220 Ready to start TLS")
                            ' The TLS handshake runs on the same network stream after the 220
                            ' reply. No client certificate is asked for and revocation is not
                            ' checked. The reader and writer are rebuilt so that every later line
                            ' goes through the encrypted stream.
                            Dim tls As New System.Net.Security.SslStream(stream)
                            tls.AuthenticateAsServer(Certificate, False, System.Security.Authentication.SslProtocols.Tls Or System.Security.Authentication.SslProtocols.Tls11 Or System.Security.Authentication.SslProtocols.Tls12, False)
                            stream = tls
                            reader = New StreamReader(stream)
                            writer = New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                            encrypted = True
                        Case "HELO"
                            writer.WriteLine("250 localhost")
                        Case "AUTH"
                            Dim parts = line.Split(" "c)
                            If parts(1).ToUpperInvariant() = "PLAIN" Then
                                Dim plain = If(parts.Length > 2, parts(2), Nothing)
                                If plain Is Nothing Then writer.WriteLine("334 ") : plain = reader.ReadLine()
                                ' The PLAIN payload is authzid NUL authcid NUL password, and index
                                ' 1 takes the authcid: for example, NUL "alice" NUL "secret"
                                ' splits into "", "alice", "secret", giving "alice".
                                login = Text.Encoding.UTF8.GetString(Convert.FromBase64String(plain)).Split(ChrW(0))(1)
                            Else
                                ' The user name may come inline or after a prompt. The password
                                ' line is read and discarded, and any credentials get the 235
                                ' reply below.
                                Dim user = If(parts.Length > 2, parts(2), Nothing)
                                If user Is Nothing Then writer.WriteLine("334 VXNlcm5hbWU6") : user = reader.ReadLine()
                                writer.WriteLine("334 UGFzc3dvcmQ6")
                                reader.ReadLine()
                                login = Text.Encoding.UTF8.GetString(Convert.FromBase64String(user))
                            End If
                            writer.WriteLine("235 2.7.0 Authentication successful")
                        Case "MAIL"
                            ' Starts a fresh message, dropping recipients from an earlier
                            ' transaction. The sender address is not kept.
                            current = New Message With {.Login = login, .Encrypted = encrypted}
                            writer.WriteLine("250 OK")
                        Case "RCPT"
                            current.Recipients.Add(line.Substring(line.IndexOf(":"c) + 1).Trim(" "c, "<"c, ">"c))
                            writer.WriteLine("250 OK")
                        Case "DATA"
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim data As New Text.StringBuilder
                            ' Reads until a lone "." or end of stream. Lines are stored as sent,
                            ' with no dot-unstuffing, each ended by AppendLine's newline.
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
                        ' Other verbs, such as RSET or NOOP, get 250 and have no effect.
                        Case Else
                            writer.WriteLine("250 OK")
                    End Select
                Loop
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' Clearing the callback affects the whole process, not only this server.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _running = False
        _listener.Stop()
        ServicePointManager.ServerCertificateValidationCallback = Nothing
    End Sub
End Class
