Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Threading

Module modSendMail
    ''' <summary>
    ''' Re-entry guard for SendAllMails: set at its start and cleared on each exit path, so a run
    ''' that starts while another is still going only logs and returns.
    ''' </summary>
    Public fInProgress As Boolean = False
    Enum AuthTypes
        AuthNone
        AuthPlain
        AuthLogin
        AuthAuto
    End Enum

    ''' <summary>
    ''' Server, port, SSL flag, user and password for the relay server; LoadConfig fills them and
    ''' SendAllMails and SendNDR pass them to SendMail.
    ''' </summary>
    Private glbServer As String
    Private glbPort As Long
    Private glbUseSSL As Boolean
    Private glbPWD As String
    Private glbUsername As String
    ''' <summary>
    ''' Errors gathered by LogError, separated by ";". SendAllMails clears it before each mail and
    ''' uses a non-empty value to count the mail as failed and to store the text as its last error.
    ''' </summary>
    Private glbLasterror As String
    Private glbSendDirect As Boolean
    ''' <summary>
    ''' Largest number of recipients per message in SendMailSplit. SendAllMails splits only when
    ''' this is above zero and the mail has more recipients than this.
    ''' </summary>
    Private glbSplitRecipients As String
    Private glbSaveToEML As Boolean
    Private glbEmailpfad As String
    Private glbSystemMail As String
    Public glbInterval As Long
    ''' <summary>
    ''' Addresses that could not be delivered, separated by ";". Several functions append to it
    ''' while one mail is handled. SendAllMails clears it before each mail, and a non-empty value
    ''' makes it send a report to the sender.
    ''' </summary>
    Private glbUndelivered As String
    Public Function GetAppPath() As String
        ' Trailing slashes and backslashes are trimmed first, so the result always ends in exactly
        ' one backslash whatever form BaseDirectory has.
        Return System.AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c) + "\"
    End Function
    ''' <summary>
    ''' Relies on the MailAddress constructor throwing on bad input, so display-name forms such as a
    ''' quoted name followed by an address in angle brackets also count as valid.
    ''' </summary>
    Public Function IsValidEmailFormat(ByVal s As String) As Boolean
        Try
            Dim mailaddress As New MailAddress(s)
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes the message as an .eml file by letting SmtpClient deliver it into a pickup directory
    ''' instead of the network. The directory is a new GUID-named temp folder, so it holds only this
    ''' message's file. Any failure is swallowed: no file is written and nothing is logged.
    ''' </summary>
    Sub SaveMail(ByVal m As MailMessage, ByVal Filename As String)
        Try
            Dim SmtpServer As New SmtpClient
            SmtpServer.UseDefaultCredentials = True
            Dim td As String = System.IO.Path.GetTempPath()
            Dim g As Guid = Guid.NewGuid()
            MkDir(td + g.ToString())
            SmtpServer.PickupDirectoryLocation = td + g.ToString()
            SmtpServer.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
            SmtpServer.Send(m)
            ' Dir returns the first matching file name. The folder is fresh, so this is the file
            ' Send just wrote.
            Dim fn As String = Dir(td + g.ToString() + "\*.eml")
            FileCopy(td + g.ToString() + "\" + fn, Filename)
            Kill(td + g.ToString() + "\" + fn)
            RmDir(td + g.ToString())
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Turns a string into an SQL literal. Empty gives an unquoted Null. Anything else is
    ''' single-quoted with its inner quotes doubled, so O'Neil becomes 'O''Neil'.
    ''' </summary>
    Function tTN(ByVal s As String)
        If (s = "") Then
            Return "Null"
        Else
            Return "'" + s.Replace("'", "''") + "'"
        End If
    End Function

    ''' <summary>
    ''' Returns def when s is DBNull, otherwise s as a string. If the conversion throws, def is
    ''' returned as well.
    ''' </summary>
    Function tNZ(ByVal s As Object, ByVal def As Object) As String
        Dim rv As String
        Try
            rv = def
            If TypeOf s Is DBNull = False Then rv = s
        Catch ex As Exception
            rv = def
        End Try
        Return rv
    End Function

    ''' <summary>
    ''' Queues a mail as a row with Status 2, which is what SendAllMails selects. The defaults are
    ''' Freigabe -1 (the released value SendAllMails filters on) and a planned date in 2000, which
    ''' is already past, so a row with defaults goes out on the next run. Returns without a word if
    ''' there is no connection.
    ''' </summary>
    Sub InsertMailIntoDatabase(ByVal emTo As String, ByVal emSubject As String, ByVal emBody As String, ByVal emHTMLBody As String, ByVal emFrom As String,
                                Optional ByVal emAttachments As String = "",
                                Optional ByVal emPrioritaet As Long = 5,
                                Optional ByVal emCC As String = "",
                                Optional ByVal emBCC As String = "",
                                Optional ByVal SendeDatumGeplant As Date = #1/1/2000#,
                                Optional ByVal Code As String = "", Optional ByVal Name As String = "", Optional ByVal AdressenName As String = "", Optional ByVal Freigabe As Integer = -1, Optional ByVal emID As String = "")
        'neue Mail in Datenbank schreiben
        If dbConn Is Nothing Then Exit Sub
        ' The table name gets its owner as a prefix when getTableOwner returns one. SendAllMails
        ' resolves the table the same way, so both read and write the same table.
        Dim tbl = getTableOwner("EMailsToSend")
        If (tbl <> "") Then
            tbl = tbl & ".EMailsToSend"
        Else
            tbl = "EMailsToSend"
        End If
        If dbConn.State <> ConnectionState.Open Then dbConn.Open()
        If dbConn.State <> ConnectionState.Open Then Exit Sub
        ' emID is the key that the later UPDATEs in SendMailSplit, SendMailDirect and SendAllMails
        ' use, so every row needs one.
        If emID = "" Then emID = System.Guid.NewGuid.ToString
        ' String values go through tTN. Priority and Freigabe are inserted as plain numbers, and
        ' the literal 2 sets the queued Status.
        Dim query As String = "INSERT INTO " & tbl & "(emID,emTo,emSubject,emBody,emHTMLBody,emAttachments,emPrioritaet,emCC,emBCC,emFrom,SendeDatumGeplant,Status,Code,Name,AdressenName,Freigabe) VALUES (" &
                            tTN(emID) & "," &
                            tTN(emTo) & "," &
                            tTN(emSubject) & "," &
                            tTN(emBody) & "," &
                            tTN(emHTMLBody) & "," &
                            tTN(emAttachments) & "," &
                            emPrioritaet & "," &
                            tTN(emCC) & "," &
                            tTN(emBCC) & "," &
                            tTN(emFrom) & "," &
                            toSQLDate(SendeDatumGeplant) & ",2," &
                            tTN(Code) & "," &
                            tTN(Name) & "," &
                            tTN(AdressenName) & "," &
                            Freigabe & ")"

        Dim SQLins As New System.Data.OleDb.OleDbCommand
        SQLins.CommandText = query
        SQLins.Connection = dbConn
        SQLins.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Polls the socket every 100 ms for up to 10 seconds. It then reads what has arrived and
    ''' parses the first three characters as the SMTP reply code. For example, a greeting starting
    ''' "220 " gives 220. The result is False on a timeout or a different code, and a non-numeric
    ''' start throws.
    ''' </summary>
    Function CheckResponse(ByVal s As Socket, ByVal expectedCode As Integer)
        Dim StartTime As Date = Date.Now
        While (s.Available = 0 And (Date.Now() - StartTime).TotalSeconds < 10)
            Thread.Sleep(100)
        End While
        If s.Available = 0 Then Return False
        Dim bytes(1024) As Byte
        s.Receive(bytes, 0, s.Available, SocketFlags.None)
        Dim sResponse As String = System.Text.Encoding.ASCII.GetString(bytes)
        Dim code As Integer = Convert.ToInt32(sResponse.Substring(0, 3))
        If code = expectedCode Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' ASCII encoding turns any character outside ASCII into "?" before sending.
    ''' </summary>
    Sub SendData(ByVal s As Socket, ByVal data As String)
        'an Socket senden
        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(data)
        s.Send(bytes, 0, bytes.Length, SocketFlags.None)
    End Sub

    ''' <summary>
    ''' Resolves the host, connects to its first address and expects the 220 greeting. Any
    ''' exception, including a failed parse in CheckResponse, gives False, and Using closes the
    ''' socket on every path.
    ''' </summary>
    Function TestMailserver(ByVal smtpServeraddress As String, ByVal port As Integer)
        'IP des Mailservers bestimmen und testen, ob er auf Mails reagiert
        Try
            Dim sip As IPHostEntry = Dns.GetHostEntry(smtpServeraddress)
            Dim IPep As New IPEndPoint(sip.AddressList(0), port)
            Using Mailsocket As New Socket(IPep.AddressFamily, SocketType.Stream, ProtocolType.Tcp)

                Mailsocket.Connect(IPep)
                If (Not CheckResponse(Mailsocket, 220)) Then Return False
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True only when DNS resolves the name to at least one address; a failed lookup gives False
    ''' instead of an exception.
    ''' </summary>
    Function CheckDomain(ByVal hostname As String)
        'Domain testen
        Try
            Dim s As IPHostEntry = Dns.GetHostEntry(hostname)
            If s.AddressList.Length > 0 Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Accepts either a domain or a full address; for an address only the host part is looked up.
    ''' Returns the first entry GetMXRecords gives, or "" when there is none or the lookup throws.
    ''' </summary>
    Function GetMailserver(ByVal dom As String)
        Try
            If dom.Contains("@") Then dom = New MailAddress(dom).Host
            Dim mxl As String() = DnsMx.GetMXRecords(dom)
            If mxl.Length > 0 Then Return mxl(0)
            Return ""
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Manual test: asks for the password, sends through a fixed provider on port 587 with SSL,
    ''' then saves the same message with SaveMail.
    ''' </summary>
    Sub SendTest()
        Dim pwd As String = InputBox("strato pwd:")
        Dim smtpClient As New SmtpClient()
        Dim mailObj As New MailMessage()
        smtpClient.Credentials = New System.Net.NetworkCredential("postmaster@mailtest.example", pwd)
        smtpClient.Port = 587
        smtpClient.Timeout = 30000
        smtpClient.EnableSsl = True
        smtpClient.Host = "smtp.strato.de"
        mailObj = New MailMessage()
        mailObj.From = New MailAddress("info@mailtest.example")
        mailObj.ReplyToList.Add(mailObj.From)
        mailObj.Bcc.Add("test@mailtest.example")
        mailObj.Subject = "Test Mail"
        mailObj.Headers.Add("X-Company", "My Company")
        mailObj.Headers.Add("Subject", "My Company")
        mailObj.Headers.Add("Cc", "<super@mailtest.example>")
        Dim sPlainText As String = "plain Text"
        Dim sHtmlText As String = "<b> Test bold </b><br><img src='cid:ID1234' /> <br>not bold"
        ' The plain view is created but not added; the plain text reaches the message through
        ' Body, and only the HTML view is added as an alternate view.
        Dim OriginalText As AlternateView = AlternateView.CreateAlternateViewFromString(sPlainText, Nothing, "text/plain")
        Dim HtmlText As AlternateView = AlternateView.CreateAlternateViewFromString(sHtmlText, Nothing, "text/html")
        Dim image As New LinkedResource("c:\daten\kartei\logo.gif", "image/gif")
        ' This ContentId must match the cid in the HTML img src for the image to show inline.
        image.ContentId = "ID1234"
        HtmlText.LinkedResources.Add(image)
        mailObj.Body = sPlainText
        mailObj.AlternateViews.Add(HtmlText)
        mailObj.Attachments.Add(New Attachment("c:\daten\kartei\frprog.mdb.config"))
        smtpClient.Send(mailObj)

        ' Any earlier test file is deleted before SaveMail copies the new one to that path.
        If Dir("c:\temp\test.eml") <> "" Then Kill("c:\temp\test.eml")
        SaveMail(mailObj, "c:\temp\test.eml")
        MsgBox("mail send")
    End Sub

    ''' <summary>
    ''' Gives Nothing instead of an exception for an address MailAddress cannot parse.
    ''' </summary>
    Function CreateMailAddress(ByVal sMail As String) As Net.Mail.MailAddress
        Try
            Dim ma As New MailAddress(sMail)
            Return ma
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends a mail in batches of at most glbSplitRecipients recipients. Addresses already in the
    ''' row's DeliveredTo column are skipped, and that column is written after each batch that is
    ''' sent, so a later retry picks up after the batches that went out. For example, 7 pending
    ''' recipients with a limit of 3 give batches of 3, 3 and 1. A fourth pass finds nobody and ends
    ''' the loop.
    ''' </summary>
    Function SendMailSplit(ByVal m As MailMessage, ByVal MailServer As String, Optional ByVal MailPort As Integer = 25, Optional ByVal EnableSSL As Boolean = True,
                              Optional ByVal AuthUsername As String = Nothing,
                              Optional ByVal AuthPassword As String = Nothing, Optional ByVal tbl As String = "", Optional ByVal emID As String = "") As Boolean

        'Alle Empfänger einzeln senden
        Dim c As Integer = 1
        Dim n As Integer = 0
        Dim sv, sm, mn As String
        Dim sDeliveredTo As String = ""
        Try
            ' Reads what earlier attempts delivered. If the database cannot be read, the function
            ' gives up before anything is sent.
            Dim sql As String = "SELECT DeliveredTo FROM " & tbl & " WHERE emID=?"
            Dim sqlSel As New Data.OleDb.OleDbCommand(sql, dbConn)
            sqlSel.Parameters.AddWithValue("?", emID)
            sDeliveredTo = sqlSel.ExecuteScalar & ""
        Catch ex As Exception
            LogError("SendMailSplit: kein Datenbankzugriff")
            Return False
        End Try
        ' Each address gets a TO:, CC: or BCC: tag, so the message's three lists can be cleared
        ' and rebuilt for every batch and each address keeps its original kind.
        Dim sTo = m.To.Select(Function(a) "TO:" & a.ToString)
        Dim sCC = m.CC.Select(Function(a) "CC:" & a.ToString)
        Dim sBC = m.Bcc.Select(Function(a) "BCC:" & a.ToString)
        Dim sMail() As String = sTo.Concat(sCC).Concat(sBC).ToArray()

        Do
            m.To.Clear()
            m.CC.Clear()
            m.Bcc.Clear()
            c = 0
            ' A pass ends when the batch is full or the array is used up. A pass that adds nobody
            ' has therefore reached the end, which is what lets Loop Until c = 0 stop.
            While (n <= sMail.GetUpperBound(0)) And (c < glbSplitRecipients)
                sv = sMail(n)
                n += 1
                If sv <> "" Then
                    ' Part 0 is the tag and part 1 the address text.
                    sm = sv.Split(":")(0)
                    mn = sv.Split(":")(1)
                    ' The address goes into sDeliveredTo as soon as it joins a batch, so an
                    ' address listed twice is sent only once.
                    If Not sDeliveredTo.Split(";"c).Any(Function(d) Trim(d) = mn) Then
                        If sm = "TO" Then
                            Try
                                m.To.Add(New MailAddress(mn))
                                sDeliveredTo += mn + ";"
                                c += 1
                            Catch ex As Exception
                                ' An address MailAddress rejects is recorded as undelivered and
                                ' does not count toward the batch size.
                                glbUndelivered += mn + ";"
                                Log("SendMailSplit: " & mn)
                            End Try
                        End If
                        If sm = "CC" Then
                            Try
                                m.CC.Add(New MailAddress(mn))
                                sDeliveredTo += mn + ";"
                                c += 1
                            Catch ex As Exception
                                glbUndelivered += mn + ";"
                                Log("SendMailSplit: " & mn)
                            End Try
                        End If
                        If sm = "BCC" Then
                            Try
                                m.Bcc.Add(New MailAddress(mn))
                                sDeliveredTo += mn + ";"
                                c += 1
                            Catch ex As Exception
                                glbUndelivered += mn + ";"
                                Log("SendMailSplit: " & mn)
                            End Try
                        End If

                    End If
                End If
            End While
            ' A batch that is sent and stored continues the loop. A failed send or a failed
            ' database write returns False, and the batches stored before it stay recorded.
            If c > 0 Then
                Dim r As Boolean = SendMail(m, MailServer, MailPort, EnableSSL, AuthUsername, AuthPassword)
                If r Then
                    Try
                        Dim sqlStr As String = "UPDATE " & tbl & " SET DeliveredTo=? WHERE emID=?"
                        Dim sqlUpd As New Data.OleDb.OleDbCommand(sqlStr, dbConn)
                        sqlUpd.Parameters.AddWithValue("?", sDeliveredTo)
                        sqlUpd.Parameters.AddWithValue("?", emID)
                        sqlUpd.ExecuteNonQuery()
                    Catch ex As Exception
                        LogError("SendMailSplit: Fehler beim Schreiben in Datenbank")
                        Return False
                    End Try
                Else
                    Return False
                End If

            End If
            'evtl. restliche Empfänger senden
        Loop Until c = 0
        Return True
    End Function

    ''' <summary>
    ''' Builds a failure report for the current row and sends it to the row's sender through the
    ''' relay server. It lists glbUndelivered and, if set, glbLasterror. Errors are only logged, and
    ''' SendMail may add to glbUndelivered again while the report is being sent.
    ''' </summary>
    Sub SendNDR(ByVal dt As System.Data.OleDb.OleDbDataReader)
        'NDR über nicht versendbare Mails senden
        Try
            Dim m As New MailMessage
            m.To.Add(New MailAddress(dt("emFrom")))
            Dim sSenderAddress As String
            ' Without a configured system address, the report comes from postmaster at the
            ' sender's own host.
            If glbSystemMail <> "" Then sSenderAddress = glbSystemMail Else sSenderAddress = "postmaster@" + m.To(0).Host
            m.From = New MailAddress(sSenderAddress)
            m.Subject = "Unzustellbare Mail"
            Dim sBody As String = "MAILVERSAND FEHLERBERICHT" & vbCrLf & vbCrLf & "Ihre Mail " & dt("emID") & vbCrLf
            sBody = sBody & "Betreff: " & dt("emSubject") & vbCrLf
            sBody = sBody & "Datum: " & dt("SendeDatumGeplant") & vbCrLf & vbCrLf
            sBody += "konnte an folgende Empfänger nicht zugestellt werden:" & vbCrLf
            ' Each ";" becomes a line break, so the report lists one address per line.
            sBody += glbUndelivered.Replace(";", vbCrLf) & vbCrLf
            If glbLasterror <> "" Then
                sBody += "Fehler:" & vbCrLf
                sBody += glbLasterror & vbCrLf
            End If
            m.Body = sBody
            SendMail(m, glbServer, glbPort, glbUseSSL, glbUsername, glbPWD)
        Catch ex As Exception
            Log("SendNDR: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Searches an SMTP error message for a recipient's full address text or its domain. It removes
    ''' at most the first match from each of To, CC and Bcc and returns True if anything was
    ''' removed, which makes SendMail try again. An address without "@" makes Split(...)(1) throw,
    ''' and that gives False.
    ''' </summary>
    Function RemoveInvalidAddress(ByRef m As MailMessage, msg As String) As Boolean
        'Ungültige Adresse aus Mail entfernen
        Try
            Dim c As MailAddress
            Dim [rem] As Boolean = False
            For Each c In m.To
                Log("TO:" & c.ToString)
                If msg.Contains(c.ToString) Or msg.Contains(c.ToString.Split("@")(1)) Then
                    m.To.Remove(c)
                    If c.ToString <> "" Then glbUndelivered += c.ToString + ";"
                    [rem] = True
                    ' Leaving the loop right after Remove is needed, because going on enumerating
                    ' a collection that has just changed would throw.
                    Exit For
                End If
            Next
            If m.CC.Count > 0 Then
                For Each c In m.CC
                    Log("CC:" & c.ToString)
                    If msg.Contains(c.ToString) Or msg.Contains(c.ToString.Split("@")(1)) Then
                        m.CC.Remove(c)
                        If c.ToString <> "" Then glbUndelivered += c.ToString + ";"
                        [rem] = True
                        Exit For
                    End If
                Next
            End If
            If m.Bcc.Count > 0 Then
                For Each c In m.Bcc
                    Log("BCC:" & c.ToString)
                    If msg.Contains(c.ToString) Or msg.Contains(c.ToString.Split("@")(1)) Then
                        m.Bcc.Remove(c)
                        If c.ToString <> "" Then glbUndelivered += c.ToString + ";"
                        [rem] = True
                        Exit For
                    End If
                Next
            End If
            Return [rem]
        Catch ex As Exception
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Rows whose error count has reached this value no longer match the SendAllMails query, and
    ''' the report goes out when the count reaches it exactly.
    ''' </summary>
    Const MAIL_MAX_ERRORS = 4
    ''' <summary>
    ''' Looks for the code followed by ";" in the list. For example 550 finds "550;" and is
    ''' critical, while 250 is not in the list and is not.
    ''' </summary>
    Function IsStatusCritical(ByVal s As Integer)
        Return "503;421;454;502;504;500;552;452;-1;451;450;553;550;530;501;554;".Contains(s.ToString & ";")
    End Function
    ''' <summary>
    ''' Sends once per loop pass and repeats only when RemoveInvalidAddress removed a recipient
    ''' named in the error. Rejected recipients and non-critical SMTP codes still count as sent
    ''' (True), with the addresses recorded in glbUndelivered. Critical codes and other exceptions
    ''' give False.
    ''' </summary>
    Function SendMail(ByVal m As MailMessage, ByVal MailServer As String, Optional ByVal MailPort As Integer = 25, Optional ByVal EnableSSL As Boolean = True,
                             Optional ByVal AuthUsername As String = Nothing,
                             Optional ByVal AuthPassword As String = Nothing) As Boolean

        Dim tryAgain As Boolean = False
        Dim rv As Boolean = False

        Do
            Try
                Dim SMTPServer As New SmtpClient
                SMTPServer.DeliveryMethod = SmtpDeliveryMethod.Network
                SMTPServer.Host = MailServer
                SMTPServer.Port = MailPort
                ' 300000 ms is five minutes per send.
                SMTPServer.Timeout = 300000
                SMTPServer.EnableSsl = EnableSSL
                ' Credentials are set only when both user and password are given. The TLS 1.2
                ' setting is process-wide and affects every later connection, not just this
                ' client.
                If AuthPassword IsNot Nothing And AuthUsername IsNot Nothing Then
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    Dim credential As New NetworkCredential(AuthUsername, AuthPassword)
                    SMTPServer.Credentials = credential
                Else
                    SMTPServer.UseDefaultCredentials = True
                End If

                Log("Sendmail: To:" + m.To.ToString + " CC:" + m.CC.ToString + " BCC:" + m.Bcc.ToString)
                SMTPServer.Send(m)
                rv = True
                tryAgain = False
            Catch ex3 As SmtpFailedRecipientsException
                tryAgain = False
                Log("SendMail (SEFRS): " & ex3.Message & "(" & ex3.StatusCode & "):" & ex3.FailedRecipient & "/" & ex3.InnerExceptions.Length)
                glbUndelivered += ex3.FailedRecipient & ";"
                For x As Integer = 0 To ex3.InnerExceptions.Length - 1
                    Log("SendMail (SEFRS): " + ex3.InnerExceptions(x).FailedRecipient)
                    glbUndelivered += ex3.InnerExceptions(x).FailedRecipient & ";"
                Next
                rv = True
            Catch ex2 As Net.Mail.SmtpFailedRecipientException
                tryAgain = False
                Log("SendMail (SEFR): " & ex2.Message & "(" & ex2.StatusCode & "):" & ex2.FailedRecipient)
                glbUndelivered += ex2.FailedRecipient & ";"
                rv = True
            Catch ex As SmtpException
                tryAgain = False
                Log("SendMail (SE): " & ex.Message & "(" & ex.StatusCode & ")")
                ' For code 521 or a general failure, a recipient named in the message is removed
                ' and the send repeats. If none can be found, the code decides the result like any
                ' other SMTP error.
                If ex.StatusCode = 521 Or ex.StatusCode = SmtpStatusCode.GeneralFailure Then
                    If Not RemoveInvalidAddress(m, ex.Message) Then
                        If IsStatusCritical(ex.StatusCode) Then
                            rv = False
                            ' A critical failure marks every remaining To, CC and Bcc recipient as
                            ' undelivered.
                            glbUndelivered = glbUndelivered + m.To.ToString + ";" + m.CC.ToString + ";" + m.Bcc.ToString
                        Else
                            rv = True
                        End If
                    Else
                        Log("Try again...")
                        tryAgain = True
                    End If
                Else
                    If IsStatusCritical(ex.StatusCode) Then
                        rv = False
                        glbUndelivered = glbUndelivered + m.To.ToString + ";" + m.CC.ToString + ";" + m.Bcc.ToString
                    Else
                        rv = True
                    End If
                End If
            Catch ex As Exception
                ' Unlike the SMTP branches, this uses LogError. It sets glbLasterror, which
                ' SendAllMails treats as a failed attempt.
                tryAgain = False
                LogError("SendMail (E): " & ex.Message)
                rv = False
            End Try
        Loop While (tryAgain)
        Return rv
    End Function

    ''' <summary>
    ''' Delivers one copy per recipient straight to that recipient's MX host on port 25, without
    ''' credentials. DeliveredTo is written after each success, so a retry skips those recipients. A
    ''' failed recipient sets the result to False but does not stop the others.
    ''' </summary>
    Function SendMailDirect(ByVal m As MailMessage, ByVal tbl As String, ByVal emID As String) As Boolean
        'direkt versenden an jeden Empfänger über seinen Mailserver
        Dim rv As Boolean = True
        Dim mx, DeliveredTo As String
        Try
            Dim sql As String = "SELECT DeliveredTo FROM " & tbl & " WHERE emID=?"
            Dim sqlSel As New Data.OleDb.OleDbCommand(sql, dbConn)
            sqlSel.Parameters.AddWithValue("?", emID)
            DeliveredTo = sqlSel.ExecuteScalar & ""
        Catch ex As Exception
            LogError("SendMailDirect: kein Datenbankzugriff")
            Return False
        End Try

        Try
            Dim SmtpClient As New SmtpClient
            SmtpClient.DeliveryMethod = SmtpDeliveryMethod.Network
            Dim s As String
            ' All addresses are taken in Bcc, CC, To order. CC and Bcc are cleared once and To is
            ' refilled with a single address per pass, so each copy names only its own recipient.
            Dim sMail() As String = m.Bcc.Concat(m.CC).Concat(m.To).Select(Function(a) a.ToString).ToArray()
            m.CC.Clear()
            m.Bcc.Clear()
            For Each s In sMail
                m.To.Clear()
                s = Trim(s)
                If s <> "" And Not DeliveredTo.Split(";"c).Any(Function(d) Trim(d) = s) Then
                    m.To.Add(New MailAddress(s))
                    mx = GetMailserver(s)
                    If mx <> "" Then
                        SmtpClient.Host = mx
                        SmtpClient.Port = 25
                        SmtpClient.Timeout = 30000
                        SmtpClient.UseDefaultCredentials = True
                        Try
                            SmtpClient.Send(m)
                            ' The address is added to DeliveredTo only after Send returned without
                            ' an exception.
                            DeliveredTo += s + ";"
                            Dim sqlStr As String = "UPDATE " & tbl & " SET DeliveredTo=? WHERE emID=?"
                            Dim sqlUpd As New Data.OleDb.OleDbCommand(sqlStr, dbConn)
                            sqlUpd.Parameters.AddWithValue("?", DeliveredTo)
                            sqlUpd.Parameters.AddWithValue("?", emID)
                            sqlUpd.ExecuteNonQuery()
                        Catch ex As Exception
                            LogError("SendMailDirect (" & s & "): " & ex.Message)
                            rv = False
                        End Try
                    Else
                        LogError("SendMailDirect(" & s & "): Mx Server  not found.")
                        rv = False
                    End If
                End If
            Next
        Catch ex As Exception
            LogError("SendMailDirect: " & ex.Message)
            rv = False
        End Try
        Return rv
    End Function
    ''' <summary>
    ''' Decodes the base64 text into a memory stream that becomes the resource content; text that is
    ''' not valid base64 throws a FormatException.
    ''' </summary>
    Function LinkedResourceFromBase64String(ByVal b64 As String, Optional CID As String = "") As LinkedResource
        Dim b() As Byte = Convert.FromBase64String(b64)
        Dim bm As New MemoryStream
        bm.Write(b, 0, b.Length)
        ' The stream is rewound after writing, so the resource is read from the first byte.
        bm.Seek(0, SeekOrigin.Begin)
        Dim lr As New LinkedResource(bm)
        If CID <> "" Then lr.ContentId = CID
        Return lr
    End Function


    ''' <summary>
    ''' Replaces each inline data-URI image with a cid: reference and returns the HTML as an
    ''' alternate view carrying the images as linked resources. For example,
    ''' src="data:image/png;base64,..." becomes src="cid:image1", with a resource of type image/png
    ''' and ContentId image1.
    ''' </summary>
    Function ConvertImagesToLinkedResources(ByVal htmlBody) As AlternateView
        'convert <img src="data:image/png;base64,...> to <img src="cid:image1">
        Dim rv As New Collection
        Dim sHTML As String = htmlBody
        Dim id As Integer = 1
        While sHTML.Contains("data:image")
            Dim openImg As Integer = sHTML.IndexOf("data:image")
            Dim closeImg As Integer = sHTML.IndexOf("""", openImg)
            ' The URI must be followed by a double quote. If no quote follows it, the loop stops
            ' and the rest of the HTML is left as it is.
            If closeImg > openImg Then
                Dim semi As Integer = sHTML.IndexOf(";", openImg)
                ' +5 skips "data:", so the type runs from there up to the first ";" (for example
                ' image/png).
                Dim imgType As String = sHTML.Substring(openImg + 5, semi - openImg - 5)
                ' +7 skips the seven characters of "base64,", so the data runs from there to the
                ' closing quote.
                Dim b64start As Integer = sHTML.IndexOf("base64,", openImg) + 7
                Dim b64 As String = sHTML.Substring(b64start, closeImg - b64start)
                ' Splicing the cid in removes this "data:image" from the text, so the While
                ' condition moves on to the next one.
                sHTML = sHTML.Substring(0, openImg) + "cid:image" & id & sHTML.Substring(closeImg)
                Dim lr As LinkedResource = LinkedResourceFromBase64String(b64, "image" & id)
                lr.ContentType = New System.Net.Mime.ContentType(imgType)
                lr.ContentId = "image" & id
                rv.Add(lr, Nothing)
                id += 1
            Else
                Exit While
            End If
        End While
        Dim html As AlternateView = AlternateView.CreateAlternateViewFromString(sHTML, Nothing, "text/html")
        For Each l As LinkedResource In rv
            html.LinkedResources.Add(l)
        Next
        Return html
    End Function

    Structure MailRecipient
        Dim Address As String
        Dim RecipientType As String
    End Structure
    ''' <summary>
    ''' Builds a MailMessage from the reader's current row. Recipient entries that fail
    ''' IsValidEmailFormat go to glbUndelivered and the rest are still used. A missing attachment or
    ''' any exception logs an error and returns Nothing, so the whole mail is counted as failed.
    ''' </summary>
    Function CreateMailMessageFromDatabase(ByVal dt As System.Data.OleDb.OleDbDataReader) As MailMessage
        'MailMessage aus DB-Datensatz erstellen
        Try
            Dim s As String
            Dim m() As String

            Dim nm As New MailMessage

            Dim n As String = dt("emFrom")
            If dt("emFrom") <> "" Then
                ' A sender in the form name <address> is split by hand: the text before "<"
                ' becomes the display name without its surrounding quotes, and the text up to ">"
                ' becomes the address. For example, "Sales Team" <…> gives the display name Sales
                ' Team.
                If n.Contains("<") Then
                    Dim ad As String = n.Split("<")(1)
                    ad = ad.Split(">")(0)
                    Dim na As String = n.Split("<")(0).Trim
                    If na.StartsWith("""") Then na = na.Substring(1)
                    If na.EndsWith("""") Then na = na.Substring(0, na.Length - 1)
                    nm.From = New MailAddress(ad, Trim(na))
                Else
                    nm.From = New MailAddress(dt("emFrom"))
                End If
            End If
            ' Recipient columns are ";"-separated lists, and ToString turns a null column into an
            ' empty string, which gives no recipients.
            m = dt("emTo").ToString.Split(";")
            For Each t In m
                s = Trim(t)
                If s <> "" Then
                    If IsValidEmailFormat(s) Then
                        If s.Contains("<") Then
                            Dim ad As String = s.Split("<")(1)
                            ad = ad.Split(">")(0)
                            Dim na As String = s.Split("<")(0).Trim
                            If na.StartsWith("""") Then na = na.Substring(1)
                            If na.EndsWith("""") Then na = na.Substring(0, na.Length - 1)
                            nm.To.Add(New MailAddress(ad, Trim(na)))
                        Else
                            nm.To.Add(New MailAddress(s))
                        End If
                    Else
                        glbUndelivered = glbUndelivered + s + ";"
                    End If
                End If
            Next
            m = dt("emCC").ToString.Split(";")
            For Each t In m
                s = Trim(t)
                If s <> "" Then
                    If IsValidEmailFormat(s) Then
                        ' CC and BCC entries go straight to MailAddress, which parses any display
                        ' name itself.
                        nm.CC.Add(New MailAddress(s))
                    Else
                        glbUndelivered = glbUndelivered + s + ";"
                    End If
                End If
            Next
            m = dt("emBCC").ToString.Split(";")
            For Each t In m
                s = Trim(t)
                If s <> "" Then
                    If IsValidEmailFormat(s) Then
                        nm.Bcc.Add(New MailAddress(s))
                    Else
                        glbUndelivered = glbUndelivered + s + ";"
                    End If
                End If
            Next
            nm.ReplyToList.Add(nm.From)
            If dt("emSubject") & "" <> "" Then nm.Subject = dt("emSubject")
            Dim sHTML As String = ""
            sHTML = tNZ(dt("emHTMLBody"), "")
            Dim smail As String = tNZ(dt("emBody"), "")
            ' Only plain text: it becomes the body. When HTML is present, the plain text (possibly
            ' empty) stays the body and the HTML is added as an alternate view with its images
            ' embedded.
            If sHTML = "" And smail <> "" Then
                nm.Body = smail
                nm.IsBodyHtml = False
            End If
            If sHTML <> "" Then
                'replace all b64 images with cid
                nm.Body = smail & ""
                nm.IsBodyHtml = False
                Dim html As AlternateView = ConvertImagesToLinkedResources(sHTML)
                nm.AlternateViews.Add(html)
            End If
            m = dt("emAttachments").ToString.Split(";")

            For Each mAnhang In m
                Dim anhnam As String
                mAnhang = Trim(mAnhang)
                If mAnhang <> "" Then
                    ' A name without a backslash is looked up in glbEmailpfad. The trailing
                    ' backslash added here stays on the setting for later mails.
                    If Not mAnhang.Contains("\") Then
                        If Not glbEmailpfad.EndsWith("\") Then
                            glbEmailpfad = glbEmailpfad + "\"
                        End If
                        mAnhang = glbEmailpfad + mAnhang
                    End If
                    If FileIO.FileSystem.FileExists(mAnhang) Then
                        Dim att As New Attachment(Trim(mAnhang))
                        anhnam = Trim(mAnhang)
                        anhnam = anhnam.Substring(anhnam.LastIndexOf("\") + 1)
                        ' Stored files are expected as prefix_name, and the part after the first
                        ' underscore is used as the display name. For example, abc_report.pdf is
                        ' attached as report.pdf.
                        If anhnam.Contains("_") Then
                            anhnam = anhnam.Substring(anhnam.IndexOf("_") + 1)
                            att.Name = anhnam
                        End If
                        nm.Attachments.Add(att)
                    Else
                        LogError("CreateMail: File not found: " & mAnhang)
                        ' One missing attachment stops the whole mail instead of sending it
                        ' without the file.
                        Return Nothing
                    End If
                End If
            Next
            Return nm
        Catch ex As Exception
            LogError("CreateMail:" & ex.Message)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the INI-style file frMailSvc.config in section Einstellungen into the module settings.
    ''' Each value is updated only when its key has a non-empty value, so a key later removed from
    ''' the file keeps its earlier value for the life of the process. Returns False when the file is
    ''' missing or a value cannot be converted.
    ''' </summary>
    Function LoadConfig()
        Try
            Dim p As String = GetAppPath()
            ' GetAppPath ends in a backslash, so cutting at the last one only drops that
            ' backslash. The file is therefore looked up in the application directory itself.
            p = p.Substring(0, p.LastIndexOf("\"))
            p = p + "\frMailSvc.config"
            If Not FileIO.FileSystem.FileExists(p) Then
                LogError("Konfigurationsdatei " + p + " nicht gefunden.")
                Return False
            End If
            glbConfigFile = p

            Dim ll As Long
            ' A 160-character buffer; GetPrivateProfileString returns how many characters it
            ' copied, and only that many are used.
            Dim r As String = Space(160)
            Dim s As String = "Einstellungen"
            Dim es As String = "Server"
            Dim ds As String = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                glbServer = r.Substring(0, ll).Trim
            End If

            s = "Einstellungen"
            es = "Port"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                ' The string is converted to a number without checking. Text that is not a number
                ' throws, and the catch below makes LoadConfig return False.
                glbPort = r.Substring(0, ll).Trim
            End If

            s = "Einstellungen"
            es = "UseSSL"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                ' Val reads a leading number, so "1" gives True while "0", "yes" or an empty value
                ' give False.
                glbUseSSL = (Val(r.Substring(0, ll)) <> 0)
            End If

            s = "Einstellungen"
            es = "Username"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                glbUsername = r.Substring(0, ll).Trim
            End If

            s = "Einstellungen"
            es = "PWD"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                glbPWD = r.Substring(0, ll).Trim
            End If
            ' The stored password is decrypted with AES_Decrypt before it is used.
            glbPWD = AES_Decrypt(glbPWD, "YOUR_AES_KEY")

            s = "Einstellungen"
            es = "SendDirect"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                glbSendDirect = (Val(r.Substring(0, ll).Trim) <> 0)
            End If

            s = "Einstellungen"
            es = "SplitRecipients"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                ' Missing, zero or non-numeric values give 0, which turns batch splitting off in
                ' SendAllMails.
                glbSplitRecipients = Val(r.Substring(0, ll).Trim)
            End If

            s = "Einstellungen"
            es = "SaveToEML"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                glbSaveToEML = (Val(r.Substring(0, ll).Trim) <> 0)
            End If

            s = "Einstellungen"
            es = "Interval"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                glbInterval = Val(r.Substring(0, ll).Trim)
            End If
            s = "Einstellungen"
            es = "Datenanbindung"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                ' Unlike Server and the other values above, these database values are stored
                ' without trimming.
                glbDatenanbindung = r.Substring(0, ll)
            End If
            s = "Einstellungen"
            es = "Datenconnect"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                glbDatenconnect = r.Substring(0, ll)
            End If
            s = "Einstellungen"
            es = "Datenpfad"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                glbDatenpfad = r.Substring(0, ll)
            End If
            s = "Einstellungen"
            es = "Database Password"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                glbDatabasePassword = r.Substring(0, ll).Trim
            End If
            glbDatabasePassword = AES_Decrypt(glbDatabasePassword, "YOUR_AES_KEY")

            s = "Einstellungen"
            es = "SystemMail"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                glbSystemMail = r.Substring(0, ll)
            End If


            s = "Einstellungen"
            es = "EMailpfad"
            ds = ""
            ll = GetPrivateProfileString(s, es, ds, r, Len(r), p)
            If ll > 0 Then
                glbEmailpfad = r.Substring(0, ll)
            Else
                glbEmailpfad = ""
            End If
            ' Without a path in the file, the EMailpfad option is used.
            If glbEmailpfad = "" Then glbEmailpfad = GetOption("EMailpfad")
            Return True
        Catch
            LogError("Konfigurationsdatei  nicht lesbar.")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lowers the priority of the current thread and of the whole process.
    ''' </summary>
    Sub SetThreadPriorityLow()
        Threading.Thread.CurrentThread.Priority = System.Threading.ThreadPriority.BelowNormal
        Dim oProcess As System.Diagnostics.Process
        oProcess = System.Diagnostics.Process.GetCurrentProcess()
        oProcess.PriorityClass = System.Diagnostics.ProcessPriorityClass.BelowNormal
    End Sub
    ''' <summary>
    ''' One sending run. It loads the settings, opens the database and reads all due rows oldest
    ''' first. Each row is built, sent in the configured way, reported to its sender if needed, and
    ''' then marked as sent or rescheduled with a longer delay.
    ''' </summary>
    Sub SendAllMails()
        Log("SendAllMails")
        If fInProgress Then
            Log("voriger Versand läuft noch!")
            Exit Sub
        End If
        fInProgress = True

        If Not LoadConfig() Then
            fInProgress = False
            LogError("Konfigurationsdatei nicht gefunden")
            Exit Sub
        End If

        If dbConn Is Nothing Then
            Connect()
        End If
        If dbConn Is Nothing Then
            fInProgress = False
            LogError("Datenbank konnte nicht geöffnet werden!" & vbCrLf)
            Exit Sub
        End If

        ' Path to store mails
        If glbEmailpfad = "" Then glbEmailpfad = GetOption("EMailpfad")
        If glbEmailpfad = "" Then glbEmailpfad = GetOption("Vorlagenpfad")
        If glbEmailpfad = "" Then glbEmailpfad = GetAppPath.Substring(0, GetAppPath.LastIndexOf("\"))
        If glbEmailpfad <> "" And Not glbEmailpfad.EndsWith("\") Then
            glbEmailpfad += "\"
        End If
        Log("Emailpfad:" & glbEmailpfad)

        Log("Open database ")
        Dim tbl = getTableOwner("EMailsToSend")
        If (tbl <> "") Then
            tbl = tbl & ".EMailsToSend"
        Else
            tbl = "EMailsToSend"
        End If
        If dbConn.State <> ConnectionState.Open Then dbConn.Open()
        If dbConn.State <> ConnectionState.Open Then
            fInProgress = False
            LogError("Datenbank: Zugriff auf Mails nicht möglich!" & vbCrLf)
            Exit Sub
        End If

        Log("Execute query")

        ' Selects rows that are due, released (-1), queued (Status 2), below the error limit and
        ' not yet sent.
        Dim query As String = "SELECT * FROM " & tbl & " WHERE " &
                    "(SendeDatumGeplant<" & toSQLDate(Now) & ") AND " &
                    "(Freigabe=-1) AND " &
                    "(Status=2) AND " &
                    "((ec<" & MAIL_MAX_ERRORS & ") or (ec Is Null)) AND " &
                    "(SendeDatum Is Null)  ORDER BY SendeDatumGeplant"
        Dim command As New System.Data.OleDb.OleDbCommand()
        command.CommandText = query
        command.Connection = dbConn

        Dim reader As System.Data.OleDb.OleDbDataReader
        Try
            reader = command.ExecuteReader()
        Catch ex As Exception
            LogError("Fehler beim Datenbankzugriff:" + ex.Message)
            fInProgress = False
            Exit Sub
        End Try
        ' The relay server is tested once, only when at least one row exists and only when not
        ' sending directly. If the test fails, the loop stops and the rows stay queued.
        Dim checkserver As Boolean = True
        While reader.Read()
            If checkserver Then
                Log("Check mail server " & glbServer & ":" & glbPort)
                If Not glbSendDirect Then
                    If Not TestMailserver(glbServer, glbPort) Then
                        fInProgress = False
                        LogError("SMTP-Server " & glbServer & ":" & glbPort & " reagiert nicht!" & vbCrLf)
                        Exit While
                    End If
                End If
                checkserver = False
            End If
            Log("---")
            Log("bearbeite " & reader("emID"))

            ' Error text and undelivered list are reset for each mail, so reports and error
            ' updates describe only this row.
            glbLasterror = ""
            Dim ec As Long = 0
            Dim res As Boolean
            Dim updateq As String
            Dim ErrDate As Date
            glbUndelivered = ""

            Dim nm As MailMessage = CreateMailMessageFromDatabase(reader)

            If nm IsNot Nothing Then
                Log("Mail from " & reader("emFrom") & " to " & reader("emTo") & " : " & reader("emSubject"))
                If glbSendDirect Then
                    res = SendMailDirect(nm, tbl, reader("emID"))
                Else
                    ' Splitting applies only when the limit is positive and exceeded. For example,
                    ' with a limit of 50, 120 recipients go out as 50, 50 and 20.
                    If (nm.To.Count + nm.CC.Count + nm.Bcc.Count > glbSplitRecipients) And (glbSplitRecipients > 0) Then
                        res = SendMailSplit(nm, glbServer, glbPort, glbUseSSL, glbUsername, glbPWD, tbl, reader("emID"))
                    Else
                        res = SendMail(nm, glbServer, glbPort, glbUseSSL, glbUsername, glbPWD)
                    End If
                End If
                ' The report is sent even when the mail itself counts as sent, because rejected
                ' addresses end up here.
                If glbUndelivered <> "" Then
                    Log("Undelivered:" + glbUndelivered)
                    SendNDR(reader)
                End If
                If Not res Then
                    ' If a failure left no error text, an error is logged here, so the update
                    ' below always reschedules a failed mail.
                    If glbLasterror = "" Then LogError("Mail " & reader("emID") & " nicht gesendet.")
                    ec = 1
                Else
                    If glbSaveToEML Then
                        ' The .eml file is named after emID. The message is rebuilt because
                        ' splitting and direct sending changed its recipient lists.
                        Dim s As String = glbEmailpfad & reader("emID") & ".eml"
                        nm.Dispose()
                        nm = CreateMailMessageFromDatabase(reader)
                        SaveMail(nm, s)
                    End If
                End If
                If nm IsNot Nothing Then nm.Dispose()
            Else
                If glbLasterror = "" Then LogError("Mail " & reader("emID") & " konnte nicht erzeugt werden.")
                ec = 1
            End If
            Try
                Dim sqlupd As New System.Data.OleDb.OleDbCommand()
                sqlupd.Connection = dbConn
                ' The outcome is judged by glbLasterror, not by res, so any mail that logged an
                ' error is rescheduled.
                If glbLasterror <> "" Then
                    ec = ec + Val(reader("ec") & "")
                    ' The delay doubles with each failure: counts 1 to 4 give 1, 2, 4 and 8 hours.
                    ' At 4 the row stops matching the query and the sender gets the report.
                    ErrDate = Now().AddHours(2 ^ (ec - 1))
                    updateq = "UPDATE " & tbl &
                            " SET ec=" & ec & ",LetzterFehler=?,Status=2, SendeDatumGeplant=" & toSQLDate(ErrDate) &
                            " WHERE emID=?"
                    sqlupd.Parameters.AddWithValue("?", glbLasterror)
                    If ec = MAIL_MAX_ERRORS Then
                        SendNDR(reader)
                    End If
                Else
                    updateq = "UPDATE " & tbl &
                            " SET SendeDatum=" & toSQLDate(Now) & ",Status=0 WHERE emID=?"
                End If
                ' OleDb placeholders are positional, so emID must be added last to match WHERE
                ' emID=?.
                sqlupd.Parameters.AddWithValue("?", reader("emID"))
                sqlupd.CommandText = updateq
                ' A failed update is ignored. The row keeps its old values and is picked up again
                ' on the next run.
                sqlupd.ExecuteNonQuery()
            Catch ex As Exception

            End Try
        End While
        reader.Close()
        fInProgress = False
    End Sub
    ''' <summary>
    ''' Appends a time-stamped line to a daily file named mail plus the date. The path is joined to
    ''' pth without a separator, so pth must end in a backslash. Write errors are swallowed.
    ''' </summary>
    Public Sub WriteToFile(ByVal Inhalt As String, Optional ByVal pth As String = "")
        'In Datei schreiben

        Try
            Dim fl As String = GetAppPath() + "mail" + Now.ToString("yyyyMMdd") + ".log"
            If pth <> "" Then fl = pth + "mail" + Now.ToString("yyyyMMdd") + ".log"
            Dim writer As IO.TextWriter = New IO.StreamWriter(fl, True)
            writer.Write(Now.ToString("HH:mm:ss") & ": " & Inhalt & vbCrLf)
            writer.Close()
            writer.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    Sub Log(ByVal msg)
        WriteToFile(msg)
    End Sub
    ''' <summary>
    ''' Besides writing to the log, it appends the message to glbLasterror, which is how callers
    ''' mark the current mail as failed.
    ''' </summary>
    Sub LogError(ByVal msg)
        WriteToFile(msg)
        glbLasterror = glbLasterror & msg & ";"
    End Sub
End Module
