''' <summary>
''' Mail (SMTP server on 127.0.0.1:2525, messages filed in .run/maildir), SMS (the provider stand-in,
''' /sms) and the agent's disconnection, for the companies of the configuration server stand-in.
''' </summary>
Public Class MailSmsTests
    Private ReadOnly Browser As New Site()

    ''' <summary>
    ''' The constructor runs before each test and puts report.txt in company-1's Download_Rubrique
    ''' folder, where SendAnEmail finds the file named in Attach.
    ''' </summary>
    Public Sub New()
        Dim Folder = Path.Combine(Site.SiteFolder, "Download_Rubrique", "company-1")
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "report.txt"), "report body")
    End Sub

    ''' <summary>
    ''' The addresses are fixed, with two recipients joined by ";"; only the subject, the company
    ''' and the server id change.
    ''' </summary>
    Private Function SendAnEmail(ByVal Subject As String, ByVal Company As String, ByVal ServerId As String) As String
        Return Browser.Post("data_access", "SendAnEmail", New With {.Sender = "agent@example.test", .Recipient = "a@example.test;b@example.test", .copyTo = "c@example.test",
            .copyCci = "d@example.test", .replyTo = "r@example.test", .Email_Object = Subject, .Body = "<p>Hello</p>", .Attach = "report.txt",
            .Guid_Company = Company, .extra = "", .plugin = "", .merge = "", .EmailServerIdSmtp = ServerId}).ToString()
    End Function

    ''' <summary>
    ''' Reads every delivered message, turns CRLF into LF, and picks the one whose Subject header
    ''' equals the subject; the result is Nothing when there is none, and it throws when there are
    ''' two, which is why each test uses a unique subject.
    ''' </summary>
    Private Function Delivered(ByVal Subject As String) As String
        Dim Maildir = Path.Combine(Site.SiteFolder, "../../.run/maildir/new")
        Return Directory.GetFiles(Maildir).Select(Function(f) File.ReadAllText(f).Replace(vbCrLf, vbLf)).SingleOrDefault(Function(m) m.Contains("Subject: " & Subject & vbLf))
    End Function

    <Fact>
    Public Sub SendAnEmail_DeliversThroughTheCompanyServer()
        Dim Subject = "Report " & Guid.NewGuid().ToString("N")

        ' An empty server id takes the company's server.
        Assert.Equal("Email successfully sent.", SendAnEmail(Subject, "company-1", ""))
        Dim Message = Delivered(Subject)
        ' The ";"-separated recipients come out in the To header joined by ", ".
        Assert.Contains("To: a@example.test, b@example.test" & vbLf & "Cc: c@example.test", Message)
        Assert.Contains("Reply-To: r@example.test", Message)
        ' The envelope holds every address, including the Cci one.
        Assert.Contains("X-RcptTo: a@example.test, b@example.test, c@example.test, d@example.test", Message)
        Assert.Contains("content-type: text/html", Message)
        Assert.Contains("<p>Hello</p>", Message)
        ' The attachment follows its filename header and a blank line, Base64-encoded, so it must
        ' equal the encoding of "report body".
        Assert.Contains("filename=report.txt" & vbLf & vbLf & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("report body")), Message)
    End Sub

    <Fact>
    Public Sub SendAnEmail_PicksTheServerById()
        ' Server 2 of company-1 does not answer; -1 means the first.
        Assert.Equal("An error occured : Message could not be sent.@ESCRIPTRUN@", SendAnEmail("To server 2", "company-1", "2"))
        Dim Subject = "First server " & Guid.NewGuid().ToString("N")
        ' The unique subject proves that the message sent through the first server was delivered.
        Assert.Equal("Email successfully sent.", SendAnEmail(Subject, "company-1", "-1"))
        Assert.NotNull(Delivered(Subject))
        ' A company with no mail server gets a plain message instead of an error.
        Assert.Equal("No email server available", SendAnEmail("None", "company-without-mail", ""))
    End Sub

    <Fact>
    Public Sub SendAnSMS_ReachesTheProviderOrGivesTheError()
        Dim Text = "Hello " & Guid.NewGuid().ToString("N")
        ' The lambda captures Text, so every send carries the same unique body and only the
        ' company changes.
        Dim Send = Function(Company As String) Browser.Post("data_access", "SendAnSMS", New With {.Sender = "eScript", .Recipient = "+33600000001", .Body = Text, .Guid_Company = Company}).ToString()

        Assert.Equal("SMS sent successfully.", Send("company-1"))
        Using Client As New WebClient()
            Dim Accepted = JArray.Parse(Client.DownloadString("http://127.0.0.1:9100/sms/messages")).Single(Function(m) m("text").ToString() = Text)
            ' The provider user name comes from the company's settings, while "from" is the Sender
            ' as posted.
            Assert.Equal({"escript", "eScript", "+33600000001"}, {Accepted("username").ToString(), Accepted("from").ToString(), Accepted("to").ToString()})
        End Using
        ' The provider's HTTP status and body are relayed, joined by <br>.
        Assert.Equal("An error occured : 401 Unauthorized<br>{""error"":""unknown user name or key""}@ESCRIPTRUN@", Send("company-badkey"))
        ' A company with no SMS provider gets its own error text.
        Assert.Equal("An error occured getting SMS Provider Information.", Send("company-without-sms"))
    End Sub

    <Fact>
    Public Sub Disconnections_AnswerEmpty()
        ' Both disconnection requests answer an empty string.
        Assert.Equal("", Browser.Post("data_access", "askServerToDisconnectUserInAFewSeconds", New With {.DELAY = 5, .HISTO = "history"}).ToString())
        Assert.Equal("", Browser.Post("data_access", "askAIServerToDisconnectUserInAFewSeconds", New With {.DELAY = 5}).ToString())
        ' With LOGOUTAGENT set, the READLIST is still answered; because no Table is given, the
        ' table part between the dashes is empty, hence the double space.
        Dim Answer = Browser.Post("data_access", "ReadWrite", New With {.READ = "", .WRITE = "", .READLIST = "{""one"":{""Cx"":""cx-maria"",""Fields"":""SELECT 1 AS one""}}", .READDATAGRID = "",
                                  .KEY_INDEX = "", .KEY_PLUGIN = "", .PK = "", .Guid_Company = "company-1", .LOGOUTAGENT = True, .HISTO = "history"})
        Assert.Equal("This query for Cx one -  - returns : [{""one"":1}].", Answer.Single().ToString())
    End Sub
End Class
