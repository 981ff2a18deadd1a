''' <summary>Delivery through SendAllMails, as the service's timer calls it.</summary>
Public Class SendAllMailsTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so Id and Subject are unique per test and keep
    ''' its mails apart from others in the shared Maildir.
    ''' </summary>
    ReadOnly Id As String = Guid.NewGuid.ToString("N")
    ReadOnly Subject As String = "Test " & Id

    <Fact>
    Sub DueMailIsDeliveredWithRecipientsPictureAndAttachment()
        Prepare()
        Dim folder = NewFolder()
        File.WriteAllText(Path.Combine(folder, "x_name.txt"), "attached")
        ' The EMailpfad option names the folder where the attachment file is looked up; the mail
        ' is expected to call it "name.txt", not "x_name.txt".
        Sql("INSERT INTO Optionen(Name, Wert) VALUES ('EMailpfad', ?)", folder)
        ' Recipients are separated by semicolons and may carry display names; the inline data:
        ' image is expected to turn into a cid:image1 part with a matching Content-ID.
        InsertMailIntoDatabase("a@example.test; ""Bob Bee"" <b@example.test>", Subject, "plain",
                               "<p>Hi</p><img src=""data:image/png;base64,iVBORw0KGgo=""/>", """Al Ice"" <al@example.test>",
                               emAttachments:="x_name.txt", emCC:="c@example.test", emBCC:="d@example.test", emID:="due")
        ' The planned date is inserted under de-DE culture, and the value read back later must
        ' still be exactly 2 January 2100 10:00.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        InsertMailIntoDatabase("a@example.test", Subject, "later", "", "al@example.test", SendeDatumGeplant:=#1/2/2100 10:00#, emID:="later")
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        ' Freigabe 0 holds this mail back, so it stays at Status 2 with no SendeDatum, as does the
        ' one planned for 2100.
        InsertMailIntoDatabase("a@example.test", Subject, "held", "", "al@example.test", Freigabe:=0, emID:="held")
        ' The same image with a single-quoted src must also go out. Its subject starts with
        ' "Quoted ", so the Single check below does not see it.
        InsertMailIntoDatabase("a@example.test", "Quoted " & Subject, "plain", "<img src='data:image/png;base64,iVBORw0KGgo='>", "al@example.test", emID:="quoted")

        ' Running on a task with a 60-second wait turns a hang into a failed assertion instead of
        ' a blocked test run.
        Assert.True(Task.Run(AddressOf SendAllMails).Wait(60000))

        Dim mail = Assert.Single(Mails("Subject: " & Subject))
        Assert.Contains("From: ""Al Ice"" <al@example.test>", mail)
        Assert.Contains("""Bob Bee"" <b@example.test>", mail)
        ' X-RcptTo lists every envelope recipient (To, CC and BCC) as bare addresses joined by ",
        ' ".
        Assert.Contains("X-RcptTo: a@example.test, b@example.test, c@example.test, d@example.test", mail)
        Assert.Contains("cid:image1", mail)
        Assert.Contains("content-id: <image1>", mail.ToLower)
        Assert.Contains("filename=name.txt", mail)
        ' Status 0 together with a Date in SendeDatum is how a sent row looks.
        Assert.Equal(0, Row("Status", "due"))
        Assert.IsType(Of Date)(Row("SendeDatum", "due"))
        Assert.Equal(#1/2/2100 10:00#, Row("SendeDatumGeplant", "later"))
        Assert.Equal(0, Row("Status", "quoted"))
        For Each emID In {"later", "held"}
            Assert.Equal(2, Row("Status", emID))
            Assert.IsType(Of DBNull)(Row("SendeDatum", emID))
        Next
    End Sub

    <Fact>
    Sub InvalidAndRefusedRecipientsGoIntoAnNdrToTheSender()
        Dim server As New FakeSmtp
        Prepare("Port=" & server.Port)
        ' One recipient cannot be parsed and one is refused by FakeSmtp with 550; both must be
        ' named in a single bounce to the sender.
        InsertMailIntoDatabase("not-an-address; refused@example.test", Subject, "body", "", """Se Nder"" <se@sender.test>", emID:="ndr")

        SendAllMails()

        Dim ndr = Assert.Single(server.Mails.Where(Function(m) m.Contains("Subject: Unzustellbare Mail")))
        ' The bounce comes from postmaster at the sender's own domain.
        Assert.Contains("From: postmaster@sender.test", ndr)
        Assert.Contains("To: ""Se Nder"" <se@sender.test>", ndr)
        ' The body starts after the first blank line and is base64; base64 decoding skips the line
        ' breaks around it.
        Dim body = FakeSmtp.Decode(ndr.Substring(ndr.IndexOf(vbLf & vbLf)))
        Assert.Contains("not-an-address", body)
        Assert.Contains("refused@example.test", body)
        ' The mail still counts as done once the bounce is sent.
        Assert.Equal(0, Row("Status", "ndr"))
    End Sub

    <Fact>
    Sub FailedMailCountsErrorsAndReportsTheFourth()
        Prepare()
        InsertMailIntoDatabase("a@example.test", Subject, "body", "", "first" & Id & "@sender.test", emAttachments:="missing.txt", emID:="first")
        InsertMailIntoDatabase("a@example.test", Subject, "body", "", "fourth" & Id & "@sender.test", emAttachments:="missing.txt", emID:="fourth")
        ' With ec already 3, this run's failure is the fourth. It is rescheduled 8 hours ahead and
        ' reported to its sender, while the first failure waits 1 hour and sends no report.
        Sql("UPDATE EMailsToSend SET ec=3 WHERE emID='fourth'")

        SendAllMails()

        Assert.Equal(1, Row("ec", "first"))
        Assert.Equal(4, Row("ec", "fourth"))
        Assert.Contains("File not found", Row("LetzterFehler", "first"))
        Assert.InRange(CDate(Row("SendeDatumGeplant", "first")), Now.AddMinutes(59), Now.AddMinutes(61))
        Assert.InRange(CDate(Row("SendeDatumGeplant", "fourth")), Now.AddHours(8).AddMinutes(-1), Now.AddHours(8).AddMinutes(1))
        Assert.Empty(Mails("To: first" & Id))
        Assert.Single(Mails("To: fourth" & Id))
        Assert.All({"first", "fourth"}, Sub(emID) Assert.IsType(Of DBNull)(Row("SendeDatum", emID)))
    End Sub

    <Fact>
    Sub RunStopsWithoutDatabaseOrAnsweringServer()
        Prepare()
        InsertMailIntoDatabase("a@example.test", Subject, "body", "", "al@example.test", emID:="waiting")
        ' Nothing listens on port 1, so the run logs the unanswering server and stops without
        ' touching the row; ec stays NULL.
        WriteConfig(Here, "Port=1")
        SendAllMails()
        Assert.Contains("SMTP-Server localhost:1 reagiert nicht!", LogText(Here))

        ' Clearing dbConn makes SendAllMails connect again from the config; the database on port 1
        ' fails, so dbConn stays Nothing and the next Prepare reconnects.
        dbConn = Nothing
        WriteConfig(Here, "Datenconnect=Provider=MSDASQL;Driver={PostgreSQL Unicode};Servername=localhost;Port=1")
        SendAllMails()
        Assert.Null(dbConn)
        Assert.Contains("Datenbank konnte nicht geöffnet werden!", LogText(Here))

        Assert.IsType(Of DBNull)(Row("SendeDatum", "waiting"))
        Assert.IsType(Of DBNull)(Row("ec", "waiting"))
    End Sub

    <Fact>
    Sub SplitRecipientsSendsBatchesAndSkipsTheDelivered()
        ' SplitRecipients=2 sends the not-yet-delivered recipients in batches of two addresses.
        Prepare("SplitRecipients=2")
        InsertMailIntoDatabase("s1@example.test; s2@example.test; s3@example.test", Subject, "body", "", "al@example.test",
                               emCC:="s4@example.test", emBCC:="""Doe, Jo"" <s5@example.test>", emID:="split")
        ' s1 is marked as delivered and must be skipped, leaving s2/s3 and s4/s5 as the two
        ' batches.
        Sql("UPDATE EMailsToSend SET DeliveredTo='s1@example.test;' WHERE emID='split'")

        SendAllMails()

        Dim rcpts = Mails("Subject: " & Subject).Select(Function(m) m.Substring(m.IndexOf("X-RcptTo: ")).Split({vbLf}, 2, StringSplitOptions.None)(0)).ToList
        Assert.Equal(2, rcpts.Count)
        Assert.Contains("X-RcptTo: s2@example.test, s3@example.test", rcpts)
        Assert.Contains("X-RcptTo: s4@example.test, s5@example.test", rcpts)
        ' Each delivered recipient is appended as written, display name and comma included, each
        ' followed by ";".
        Assert.Equal("s1@example.test;s2@example.test;s3@example.test;s4@example.test;""Doe, Jo"" <s5@example.test>;", Row("DeliveredTo", "split"))
        Assert.Equal(0, Row("Status", "split"))
    End Sub

    <Fact>
    Sub SaveToEmlKeepsTheSentMailInTheConfigsElseTheOptionsFolder()
        Dim folder = NewFolder()
        Dim optionFolder = NewFolder()
        ' The config's EMailpfad takes precedence over the one in Optionen.
        Prepare("SaveToEML=1", "EMailpfad=" & folder)
        Sql("INSERT INTO Optionen(Name, Wert) VALUES ('EMailpfad', ?)", optionFolder)
        InsertMailIntoDatabase("a@example.test", Subject, "body", "", "al@example.test", emID:="saved")

        SendAllMails()

        ' The saved copy is named after the mail's emID.
        Assert.Contains("Subject: " & Subject, File.ReadAllText(Path.Combine(folder, "saved.eml")))
        ' With only SaveToEML in the rewritten config, the folder now comes from the Optionen
        ' table.
        WriteConfig(Here, "SaveToEML=1")
        InsertMailIntoDatabase("a@example.test", Subject, "body", "", "al@example.test", emID:="option")
        SendAllMails()
        Assert.True(File.Exists(Path.Combine(optionFolder, "option.eml")))
    End Sub
End Class
