Imports System.Net
Imports System.Net.Sockets
Imports MELRADEXLicenseLib4

Public Class RalriViaTests
    ''' <summary>A small SMTP receiver on 127.0.0.1 that accepts every session and keeps each line the client sends.</summary>
    Friend Class SmtpReceiver
        Implements IDisposable
        ''' <summary>
        ''' Port 0 lets the operating system pick a free port. Port reads it back from LocalEndpoint
        ''' after Start, so two receivers never need the same fixed port.
        ''' </summary>
        Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
        ''' <summary>
        ''' Session tasks write to this queue at the same time, so it is a concurrent queue. Each
        ''' line is enqueued before its reply is written, so once a client has its last reply, all
        ''' of its lines are here.
        ''' </summary>
        Public ReadOnly Lines As New Concurrent.ConcurrentQueue(Of String)

        Public Sub New()
            Listener.Start()
            ' The accept loop runs on its own task, so the constructor returns as soon as the
            ' listener is bound.
            Task.Run(AddressOf AcceptLoop)
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(Listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        ''' <summary>
        ''' Each accepted client gets its own session task, and the loop goes straight back to
        ''' accepting. Listener.Stop in Dispose makes AcceptTcpClient throw, and the empty Catch
        ''' blocks turn that into the end of the loop.
        ''' </summary>
        Private Sub AcceptLoop()
            Try
                Do
                    Dim Client = Listener.AcceptTcpClient()
                    Task.Run(Sub() Session(Client))
                Loop
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Private Sub Session(Client As TcpClient)
            Using Client
                ' AutoFlush sends each reply at once, and the CRLF line ends are what SMTP uses.
                ' Without the flush, the client would wait on a reply that is still buffered.
                Dim Stream = Client.GetStream(), Reader As New IO.StreamReader(Stream), Writer As New IO.StreamWriter(Stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                Writer.WriteLine("220 localhost ready")
                ' InData is True from DATA until the lone "." line. Auth counts the lines still
                ' expected after AUTH LOGIN.
                Dim InData = False, Auth = 0
                Do
                    Dim Line = Reader.ReadLine()
                    If Line Is Nothing Then Exit Do
                    Lines.Enqueue(Line)
                    If InData Then
                        ' Lines of the message itself get no reply; only the closing "." is
                        ' answered.
                        If Line = "." Then InData = False : Writer.WriteLine("250 queued")
                    ElseIf Auth > 0 Then
                        ' AUTH LOGIN sets Auth to 2. The first line after it (the user name) drops
                        ' it to 1 and gets the second 334 prompt. The next line (the password)
                        ' drops it to 0 and gets 235.
                        Auth -= 1
                        Writer.WriteLine(If(Auth > 0, "334 UGFzc3dvcmQ6", "235 accepted"))
                    Else
                        Dim Verb = Line.Split(" "c)(0).ToUpperInvariant()
                        Select Case Verb
                            ' The three 250 lines form one multi-line EHLO reply, written in a
                            ' single call, that offers LOGIN and PLAIN.
                            Case "EHLO" : Writer.WriteLine("250-localhost" & vbCrLf & "250-AUTH LOGIN PLAIN" & vbCrLf & "250 OK")
                            Case "AUTH"
                                ' Any other AUTH form, such as AUTH PLAIN with its credentials on
                                ' the same line, is accepted at once.
                                If Line.ToUpperInvariant() = "AUTH LOGIN" Then Auth = 2 : Writer.WriteLine("334 VXNlcm5hbWU6") Else Writer.WriteLine("235 accepted")
                            Case "DATA" : InData = True : Writer.WriteLine("354 go ahead")
                            ' QUIT ends the session after its reply. A closed connection, where
                            ' ReadLine returns Nothing, ends it too.
                            Case "QUIT" : Writer.WriteLine("221 bye") : Exit Do
                            ' Every other command, MAIL FROM and RCPT TO included, gets 250, so
                            ' the receiver refuses no address.
                            Case Else : Writer.WriteLine("250 OK")
                        End Select
                    End If
                Loop
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' Strips any "AUTH PLAIN " prefix and turns each line that is valid base64 into its UTF-8
    ''' text, so credentials and base64 message parts become searchable. Lines that aren't base64
    ''' throw FormatException and are kept as they are.
    ''' </summary>
    Private Shared Function Decoded(Lines As IEnumerable(Of String)) As String
        Return String.Join(vbLf, Lines.Select(Function(l)
                                                  Try
                                                      Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(l.Replace("AUTH PLAIN ", "")))
                                                  Catch ex As FormatException
                                                      Return l
                                                  End Try
                                              End Function))
    End Function

    <Fact>
    Public Sub SendEmailSendsAnAttachmentToTwoRecipientsWithTheStoredCredentials()
        Dim Folder = NewFolder()
        Dim AttachmentPath = IO.Path.Combine(Folder, "report.txt")
        IO.File.WriteAllText(AttachmentPath, "attached text")
        Using Server As New SmtpReceiver, Mail As New RalriVia.SendEmail(NewCommon())
            Mail.CopyToSender = False
            ' The file is written first, so AddAttachment has something to find.
            Assert.True(Mail.AddAttachment(AttachmentPath))
            Dim ErrorMessage As String = "", NumSent As Integer
            ' The recipients are separated by a semicolon, and one has a display name. Both must
            ' get a RCPT TO with the bare address, and the body's characters &H93 and &H94 are
            ' expected to arrive as plain double quotes.
            Assert.True(Mail.SendEmail(ErrorMessage, "body text " & ChrW(&H93) & "quoted" & ChrW(&H94), "one@example.test; Two <two@example.test>", Nothing, "Alert", "sender@example.test", "Sender", Nothing, "127.0.0.1",
                                       MELRADEXCrypto.Symmetric.TranslateTo("mailuser", 1), MELRADEXCrypto.Symmetric.TranslateTo("mailpass", 2), Server.Port, "", NumSent), ErrorMessage)
            Assert.Equal(2, NumSent)
            Dim Text = Decoded(Server.Lines)
            Assert.Contains("RCPT TO:<one@example.test>", Text)
            Assert.Contains("RCPT TO:<two@example.test>", Text)
            ' The user and password went in through MELRADEXCrypto.Symmetric.TranslateTo, but
            ' these checks look for them in plain form on the wire.
            Assert.Contains("mailuser", Text)
            Assert.Contains("mailpass", Text)
            Assert.Contains("report.txt", Text)
            Assert.Contains("attached text", Text)
            Assert.Contains("body text ""quoted""", Text)
        End Using
    End Sub

    <Fact>
    Public Sub SendEmailSendsTheHtmlTextAsAnAlternateViewOfItsOwnCharset()
        Using Server As New SmtpReceiver, Mail As New RalriVia.SendEmail(NewCommon())
            Mail.CopyToSender = False
            Mail.HTMLText = "<p>caf" & ChrW(&HE9) & "</p>"
            Dim ErrorMessage As String = "", NumSent As Integer
            Assert.True(Mail.SendEmail(ErrorMessage, "body text", "one@example.test", Nothing, "Alert", "sender@example.test", Nothing, Nothing, "127.0.0.1", Nothing, Nothing, Server.Port, "", NumSent), ErrorMessage)
            ' The view is sent quoted-printable: its characters as the bytes of the charset it names.
            Dim Text = String.Join(vbLf, Server.Lines)
            ' Raw lines are searched because the view is quoted-printable, not base64. For
            ' example, é (U+00E9) is the two UTF-8 bytes C3 A9, which become caf=C3=A9.
            Assert.Contains("text/html; charset=utf-8", Text)
            Assert.Contains("<p>caf=C3=A9</p>", Text)
        End Using
    End Sub

    <Fact>
    Public Sub SendEmailRefusesAMalformedAddressAndSendsTheRest()
        Using Server As New SmtpReceiver, Mail As New RalriVia.SendEmail(NewCommon())
            Mail.CopyToSender = False
            Dim ErrorMessage As String = "", NumSent As Integer
            ' "bad..name" has two dots in a row. The address list is comma-separated here.
            ' SendEmail must return False with its error text, yet still deliver to the good
            ' address.
            Assert.False(Mail.SendEmail(ErrorMessage, "body", "bad..name@example.test, good@example.test", Nothing, "Alert", "sender@example.test", Nothing, Nothing, "127.0.0.1", Nothing, Nothing, Server.Port, "", NumSent))
            Assert.Contains("Message 4419", ErrorMessage)
            Assert.Equal(1, NumSent)
            ' The receiver would accept any RCPT, so the single RCPT line shows that SendEmail
            ' drops the malformed address before it starts the SMTP conversation.
            Assert.Equal({"RCPT TO:<good@example.test>"}, Server.Lines.Where(Function(l) l.StartsWith("RCPT")).ToArray())
        End Using
    End Sub
End Class
