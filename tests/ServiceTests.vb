''' <summary>The built service started by mono-service, as a user starts it.</summary>
Public Class ServiceTests
    ReadOnly Subject As String = "Test " & Guid.NewGuid.ToString("N")
    ''' <summary>
    ''' Each test gets its own empty folder, into which the service is copied and run.
    ''' </summary>
    ReadOnly Folder As String = NewFolder()

    <Fact>
    Sub StartsChecksAtOnceAndEveryIntervalAndStops()
        Prepare()
        ' With Interval=1 the second mail, inserted after start, can only go out on a later timer
        ' run.
        WriteConfig(Folder, "Interval=1")
        InsertMailIntoDatabase("a@example.test", Subject & " first", "body", "", "al@example.test")
        StartService(Folder)
        Assert.True(WaitFor(Function() Mails("Subject: " & Subject & " first").Length = 1))
        InsertMailIntoDatabase("a@example.test", Subject & " second", "body", "", "al@example.test")
        Assert.True(WaitFor(Function() Mails("Subject: " & Subject & " second").Length = 1))
        Assert.True(StopService(Folder))
        Assert.Contains(": start", LogText(Folder))
    End Sub

    <Fact>
    Sub WithoutConfigLogsAndFailsToStart()
        Prepare()
        InsertMailIntoDatabase("a@example.test", Subject, "body", "", "al@example.test", emID:="unsent")
        StartService(Folder)
        Assert.True(WaitFor(Function() LogText(Folder).Contains("config not found")))
        ' mono-service removes its lock file when the start fails
        Assert.True(WaitFor(Function() Not File.Exists(Folder & "/lock")))
        Assert.Empty(Mails("Subject: " & Subject))
        Assert.IsType(Of DBNull)(Row("SendeDatum", "unsent"))
    End Sub

    <Fact>
    Sub LogsInWithTheDecryptedPassword()
        Dim server As New FakeSmtp
        Prepare()
        ' PWD "secret", encrypted with openssl as README shows
        WriteConfig(Folder, "Port=" & server.Port, "Interval=0", "Username=user", "PWD=U2FsdGVkX181eauYb+ZSfzjiFO8mJFABRqOUCjhDumo=")
        InsertMailIntoDatabase("a@example.test", Subject, "body", "", "al@example.test")
        StartService(Folder)
        Assert.True(WaitFor(Function() server.Mails.Any(Function(m) m.Contains("Subject: " & Subject))))
        ' The login must use the decrypted password, not the text stored in the config.
        Assert.Equal("user:secret", server.Login)
        Assert.True(StopService(Folder))
        ' Without UseSSL the client never asks for STARTTLS.
        Assert.False(server.StartTls)

        ' UseSSL=1 makes the in-process client ask for STARTTLS; FakeSmtp refuses it, so the mail
        ' fails and ec becomes 1.
        Prepare("Port=" & server.Port, "UseSSL=1")
        InsertMailIntoDatabase("a@example.test", Subject & " tls", "body", "", "al@example.test", emID:="tls")
        SendAllMails()
        Assert.True(server.StartTls)
        Assert.Equal(1, Row("ec", "tls"))
    End Sub

    <Fact>
    Sub SendDirectReachesEachDomainsBestMx()
        Prepare()
        ' Brings up the network that the service below runs in, with Maildirs under Folder/a and
        ' Folder/b.
        Run("bash " & Path.Combine(Here, "mxnet.sh") & " up " & Folder)
        Try
            WriteConfig(Folder, "Interval=0", "SendDirect=1",
                        "Datenconnect=Provider=MSDASQL;Driver={PostgreSQL Unicode};Servername=/var/run/postgresql;Database=frmail;UID=frmail")
            ' The BCC domain c.test has no MX, so that recipient fails while the other two are
            ' delivered.
            InsertMailIntoDatabase("""Ann, A"" <ann@a.test>; bob@b.test", Subject, "body", "", "al@example.test", emBCC:="cy@c.test", emID:="direct")
            StartService(Folder, "frmx")
            Assert.True(WaitFor(Function() Mails("Subject: " & Subject, Folder & "/b/new").Length = 1))
            Assert.True(StopService(Folder))
        Finally
            ' Tears the network down even when a wait or assertion fails.
            Run("bash " & Path.Combine(Here, "mxnet.sh") & " down")
        End Try
        Assert.Contains("X-RcptTo: ann@a.test", Assert.Single(Mails("Subject: " & Subject, Folder & "/a/new")))
        Assert.Contains("X-RcptTo: bob@b.test", Assert.Single(Mails("Subject: " & Subject, Folder & "/b/new")))
        ' DeliveredTo keeps only the recipients that were reached, as written; the failed BCC
        ' counts one error.
        Assert.Equal("""Ann, A"" <ann@a.test>;bob@b.test;", Row("DeliveredTo", "direct"))
        Assert.Equal(1, Row("ec", "direct"))
        Assert.Contains("SendMailDirect(cy@c.test): Mx Server  not found.", Row("LetzterFehler", "direct"))
    End Sub
End Class
