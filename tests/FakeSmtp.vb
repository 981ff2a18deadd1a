Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' An SMTP server for what README's server can't show: it offers AUTH LOGIN and keeps the login it gets,
''' offers STARTTLS but refuses it once asked, refuses each recipient whose address starts with "refused",
''' and keeps the text of each mail.
''' </summary>
Public Class FakeSmtp
    ''' <summary>
    ''' Read from the listener after Start, because binding to port 0 lets the operating system pick
    ''' a free port, so parallel servers never collide.
    ''' </summary>
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Holds "user:password" from the last AUTH LOGIN exchange, with both halves base64-decoded;
    ''' stays empty if no client logs in.
    ''' </summary>
    Public Login As String = ""
    ''' <summary>
    ''' Becomes True once any client sends STARTTLS and never goes back, so a test can tell whether
    ''' TLS was attempted.
    ''' </summary>
    Public StartTls As Boolean
    ''' <summary>
    ''' The text of each DATA section, excluding the closing "." line; each connection runs on its
    ''' own thread, so additions are made under SyncLock on this list.
    ''' </summary>
    Public ReadOnly Mails As New List(Of String)
    ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)

    Sub New()
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' The accept loop runs on a background thread so the constructor returns at once, and the
        ' test process can exit without stopping it; each client also gets its own background
        ' thread.
        Dim t As New Threading.Thread(Sub()
                                          While True
                                              Dim client = listener.AcceptTcpClient()
                                              Dim s As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
                                              s.Start()
                                          End While
                                      End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Shared Function Decode(ByVal line As String) As String
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(line))
    End Function

    Sub Serve(ByVal client As TcpClient)
        Dim reader As New StreamReader(client.GetStream())
        ' AutoFlush sends each reply as soon as it is written, and the CRLF line ending is the one
        ' SMTP expects.
        Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
        writer.WriteLine("220 fake")
        Dim line = reader.ReadLine()
        While line IsNot Nothing
            ' Commands are compared upper-cased, so "rcpt to:<refused@x>" matches the refusal
            ' branch too.
            Dim command = line.ToUpper
            If command.StartsWith("EHLO") Then
                ' A multi-line EHLO reply: "250-" lines continue it and the "250 " line ends it,
                ' advertising STARTTLS and AUTH LOGIN.
                writer.WriteLine("250-fake" & vbCrLf & "250-STARTTLS" & vbCrLf & "250 AUTH LOGIN")
            ElseIf command = "STARTTLS" Then
                StartTls = True
                ' The 454 refusal makes a client that insists on TLS give up on the mail.
                writer.WriteLine("454 TLS not available")
            ElseIf command = "AUTH LOGIN" Then
                ' After each 334 prompt, the next line read is the client's base64 answer: user
                ' name first, then password.
                writer.WriteLine("334 VXNlcm5hbWU6")
                Dim user = Decode(reader.ReadLine())
                writer.WriteLine("334 UGFzc3dvcmQ6")
                Login = user & ":" & Decode(reader.ReadLine())
                writer.WriteLine("235 ok")
            ElseIf command.StartsWith("RCPT TO:<REFUSED") Then
                writer.WriteLine("550 no such user")
            ElseIf command = "DATA" Then
                writer.WriteLine("354 go on")
                Dim mail As New Text.StringBuilder
                line = reader.ReadLine()
                ' Collects lines until a lone ".", keeping them exactly as sent.
                While line <> "."
                    mail.AppendLine(line)
                    line = reader.ReadLine()
                End While
                SyncLock Mails
                    Mails.Add(mail.ToString)
                End SyncLock
                writer.WriteLine("250 ok")
            ElseIf command = "QUIT" Then
                writer.WriteLine("221 bye")
                client.Close()
                Return
            Else
                ' MAIL FROM, other RCPT TO and any other command are simply accepted.
                writer.WriteLine("250 ok")
            End If
            line = reader.ReadLine()
        End While
    End Sub
End Class
