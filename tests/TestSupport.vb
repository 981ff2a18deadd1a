Imports System.Data.Odbc

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: README's database and SMTP server (its Maildir), the config beside the program,
''' its log, and the built service started under mono-service in a folder of its own.
''' </summary>
Module TestSupport
    Public Const Database As String = "Driver={PostgreSQL Unicode};Servername=localhost;Port=5432;Database=frmail;UID=frmail;PWD=frmail"
    Public Const MailDir As String = "/tmp/frmail-mail/new"
    Public ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory

    Function Sql(ByVal query As String, ParamArray values() As Object) As Object
        Using conn As New OdbcConnection(Database)
            conn.Open()
            Dim cmd As New OdbcCommand(query, conn)
            For Each v In values
                cmd.Parameters.AddWithValue("?", v)
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The column of the mail emID in EMailsToSend.</summary>
    Function Row(ByVal column As String, ByVal emID As String) As Object
        Return Sql("SELECT " & column & " FROM EMailsToSend WHERE emID=?", emID)
    End Function

    ''' <summary>frMailSvc.config as shipped, with the given "Key=Value" settings in place of its own.</summary>
    Sub WriteConfig(ByVal folder As String, ParamArray settings() As String)
        Dim lines = File.ReadAllLines(Path.Combine(Here, "shipped", "frMailSvc.config")).ToList
        For Each s In settings
            lines.RemoveAll(Function(l) l.StartsWith(s.Substring(0, s.IndexOf("=") + 1)))
            lines.Add(s)
        Next
        File.WriteAllLines(Path.Combine(folder, "frMailSvc.config"), lines)
    End Sub

    ''' <summary>Config beside the program, a connection as the service makes it, empty tables and log.</summary>
    Sub Prepare(ParamArray settings() As String)
        WriteConfig(Here, settings)
        If dbConn Is Nothing Then
            LoadConfig()
            Connect()
        End If
        Sql("DELETE FROM EMailsToSend")
        Sql("DELETE FROM Optionen")
        File.Delete(LogFile(Here))
    End Sub

    Function LogFile(ByVal folder As String) As String
        Return Path.Combine(folder, "mail" & Now.ToString("yyyyMMdd") & ".log")
    End Function

    Function LogText(ByVal folder As String) As String
        Return If(File.Exists(LogFile(folder)), File.ReadAllText(LogFile(folder)), "")
    End Function

    ''' <summary>The mails in the Maildir that hold the text.</summary>
    Function Mails(ByVal text As String, Optional ByVal dir As String = MailDir) As String()
        Return Directory.GetFiles(dir).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains(text)).ToArray
    End Function

    Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "frmail-" & Guid.NewGuid.ToString("N"))).FullName
    End Function

    Function WaitFor(ByVal done As Func(Of Boolean)) As Boolean
        Dim until As Date = Now.AddSeconds(30)
        While Not done() And Now < until
            Threading.Thread.Sleep(200)
        End While
        Return done()
    End Function

    Sub Run(ByVal command As String)
        Dim p = Process.Start(New ProcessStartInfo("sh", "-c """ & command & """") With {.UseShellExecute = False})
        p.WaitForExit()
    End Sub

    ''' <summary>Starts the built service under mono-service in the folder (in a network namespace if given);
    ''' it has written its lock file by the time it logs "start".</summary>
    Sub StartService(ByVal folder As String, Optional ByVal netns As String = "")
        For Each f In {"rennoZa.exe", "DnsClient.dll", "System.Buffers.dll"}
            File.Copy(Path.Combine(Here, f), Path.Combine(folder, f))
        Next
        Dim cmd = "MONO_IOMAP=all mono-service -l:" & folder & "/lock -d:" & folder & " " & folder & "/rennoZa.exe"
        Run(If(netns = "", cmd, "ip netns exec " & netns & " env " & cmd))
        Assert.True(WaitFor(Function() LogText(folder).Contains(": start")))
    End Sub

    ''' <summary>SIGTERM to the pid in the lock file until the service has logged "stop": mono-service
    ''' only takes the signal once OnStart has returned, which with Interval=0 is after the sending.</summary>
    Function StopService(ByVal folder As String) As Boolean
        Return WaitFor(Function()
                           Run("kill -TERM $(cat " & folder & "/lock)")
                           Return LogText(folder).Contains(": stop")
                       End Function)
    End Function
End Module
