''' <summary>Delivery through SendAllMails, as the service's timer calls it (J2, J4, J5, J7).</summary>
Public Class SendAllMailsTests
    ReadOnly Subject As String = "Test " & Guid.NewGuid.ToString("N")

    Function Row(ByVal column As String, ByVal emID As String) As Object
        Return Sql("SELECT " & column & " FROM EMailsToSend WHERE emID=?", emID)
    End Function

    <Fact>
    Sub DueMailIsDeliveredWithRecipientsPictureAndAttachment()
        Prepare()
        Dim folder = NewFolder()
        File.WriteAllText(Path.Combine(folder, "x_name.txt"), "attached")
        Sql("INSERT INTO Optionen(Name, Wert) VALUES ('EMailpfad', ?)", folder)
        InsertMailIntoDatabase("a@example.test; ""Bob Bee"" <b@example.test>", Subject, "plain",
                               "<p>Hi</p><img src=""data:image/png;base64,iVBORw0KGgo=""/>", """Al Ice"" <al@example.test>",
                               emAttachments:="x_name.txt", emCC:="c@example.test", emBCC:="d@example.test", emID:="due")
        InsertMailIntoDatabase("a@example.test", Subject, "later", "", "al@example.test", SendeDatumGeplant:=Now.AddHours(1), emID:="later")
        InsertMailIntoDatabase("a@example.test", Subject, "held", "", "al@example.test", Freigabe:=0, emID:="held")

        SendAllMails()

        Dim mail = Assert.Single(Mails("Subject: " & Subject))
        Assert.Contains("From: ""Al Ice"" <al@example.test>", mail)
        Assert.Contains("""Bob Bee"" <b@example.test>", mail)
        Assert.Contains("X-RcptTo: a@example.test, b@example.test, c@example.test, d@example.test", mail)
        Assert.Contains("cid:image1", mail)
        Assert.Contains("content-id: <image1>", mail.ToLower)
        Assert.Contains("filename=name.txt", mail)
        Assert.Equal(0, Row("Status", "due"))
        Assert.IsType(Of Date)(Row("SendeDatum", "due"))
        For Each id In {"later", "held"}
            Assert.Equal(2, Row("Status", id))
            Assert.IsType(Of DBNull)(Row("SendeDatum", id))
        Next
    End Sub
End Class
