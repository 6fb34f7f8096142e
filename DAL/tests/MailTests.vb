Imports System.IO
Imports DAL
Imports SmtpStandIn
Imports Xunit

''' <summary>
''' Shared by every test in MailTests through IClassFixture: one server on port 25, started before
''' the first test and stopped after the last. The tests expect SendEmail's mail to arrive here.
''' </summary>
Public Class SmtpFixture
    Implements IDisposable
    Public ReadOnly Server As New SmtpServer(25)

    Public Sub New()
        Server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class

Public Class MailTests
    Implements IClassFixture(Of SmtpFixture)

    Private ReadOnly server As SmtpServer
    ''' <summary>
    ''' xUnit builds a new MailTests for each test, so each test gets its own name, log file and
    ''' unique subjects.
    ''' </summary>
    Private ReadOnly name As String = LoggerTests.NewName()
    Private ReadOnly logger As New AdvancedLogger(name)

    Public Sub New(ByVal fixture As SmtpFixture)
        server = fixture.Server
    End Sub

    ''' <summary>
    ''' The server stores a message on its own thread, possibly after Send has returned. Polling up
    ''' to 100 times at 100 ms waits about 10 s before giving up. The trailing CRLF makes the
    ''' subject match the whole header line.
    ''' </summary>
    Private Function WaitFor(ByVal subject As String) As ReceivedMessage
        For i As Integer = 1 To 100
            Dim m = server.Messages.FirstOrDefault(Function(x) x.Data.Contains("Subject: " & subject & vbCrLf))
            If m IsNot Nothing Then Return m
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException("No message with subject " & subject)
    End Function

    ''' <summary>
    ''' The decoded content of the MIME part whose headers contain the given text.
    ''' </summary>
    Private Shared Function Part(ByVal m As ReceivedMessage, ByVal header As String) As String
        ' Relies on the message's MIME boundary containing "--boundary". The part's body is
        ' whatever follows its first blank line, and it is expected to be base64.
        Dim section = m.Data.Split({"--boundary"}, StringSplitOptions.None).First(Function(p) p.Contains(header))
        Dim body = section.Split({vbCrLf & vbCrLf}, StringSplitOptions.None)(1)
        ' Strips the byte-order mark that the UTF-8 text may start with. For example, the bytes
        ' 37, 80, 68, 70 decode to "%PDF".
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(body)).TrimStart(ChrW(&HFEFF))
    End Function

    <Fact>
    Public Sub SendDeliversToEveryRecipientWithBodyAndAttachments()
        Dim file = Path.Combine(Path.GetTempPath(), "report-" & name & ".txt")
        IO.File.WriteAllText(file, "report body")
        Dim attachments = {New SendMailAttachment With {.Name = "report.txt", .FileName = file},
                           New SendMailAttachment With {.Name = "data.pdf", .Bytes = New Byte() {37, 80, 68, 70}, .ContentType = SendEmail.ContentType_PDF},
                           New SendMailAttachment With {.Name = "nothing"}}
        Dim err As String = "unset"
        Assert.True(SendEmail.Send("a@x.example;; b@x.example;", "<b>Grüße</b>", "Send " & name, err, logger, "c@x.example", "d@x.example,e@x.example", attachments))
        Assert.Equal("", err)

        Dim m = WaitFor("Send " & name)
        Assert.Equal("donotreply@sysavia.example", m.From)
        Assert.Equal({"a@x.example", "b@x.example", "c@x.example", "d@x.example", "e@x.example", "licensingmonitor@sysavia.example"}, m.Recipients)
        Assert.Contains("To: a@x.example, b@x.example" & vbCrLf, m.Data)
        Assert.Contains("Cc: c@x.example" & vbCrLf, m.Data)
        Assert.DoesNotContain("d@x.example", m.Data)
        Assert.Equal("<b>Grüße</b>", Part(m, "text/html"))
        Assert.Equal("report body", Part(m, "filename=report.txt"))
        Assert.Equal("%PDF", Part(m, "application/pdf; name=data.pdf"))
        Assert.Contains("Invalid attachment. FileName = nothing and Bytes = nothing.", LoggerTests.LogOf(name))
    End Sub

    <Fact>
    Public Sub SendAsTextWithoutCopies()
        Dim err As String = ""
        Assert.True(SendEmail.Send("solo@x.example", "plain words", "Text " & name, err, logger, isHtml:=False))
        Dim m = WaitFor("Text " & name)
        Assert.Equal({"solo@x.example", "licensingmonitor@sysavia.example"}, m.Recipients)
        Assert.Contains("content-type: text/plain; charset=utf-8", m.Data.ToLower)
        Assert.DoesNotContain("Cc:", m.Data)
    End Sub

    <Fact>
    Public Sub SendFailuresComeBackInErr()
        Dim err As String = ""
        Assert.False(SendEmail.Send("", "x", "x", err, logger))
        Assert.Equal("No destination email given", err)
        ' An attachment file that cannot be read makes Send return False with a message in err.
        Assert.False(SendEmail.Send("a@x.example", "x", "x", err, logger, attachments:={New SendMailAttachment With {.FileName = "/no/such/file"}}))
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub SendAsyncDeliversAndItsCallbackLogsFailures()
        ' SendAsync returns at once and has no err to fill. A failure, such as the blank
        ' destination below, is reported only through the logger, so the log is polled the same
        ' way as WaitFor polls the server.
        SendEmail.SendAsync("async@x.example", "<p>later</p>", "Async " & name, "", logger)
        Assert.Equal({"async@x.example", "licensingmonitor@sysavia.example"}, WaitFor("Async " & name).Recipients)

        SendEmail.SendAsync(" ", "x", "x", "", logger)
        For i As Integer = 1 To 100
            If LoggerTests.LogOf(name).Contains("SendMail() failed. Error: No destination email given") Then Return
            Threading.Thread.Sleep(100)
        Next
        Assert.Fail("The failed send was not logged")
    End Sub

    <Fact>
    Public Sub Email2NameAndIsEmailValid()
        Dim first = "x", last = "x"
        ' The local part must have exactly two dot-separated words, which come back capitalised.
        ' On failure both outputs are set to "".
        Assert.True(SendEmail.Email2Name("JOHN.smith@domain.com", first, last, logger))
        Assert.Equal({"John", "Smith"}, {first, last})
        Assert.False(SendEmail.Email2Name("john@domain.com", first, last, logger))
        Assert.Equal({"", ""}, {first, last})
        Assert.False(SendEmail.Email2Name("a.b.c@domain.com", first, last, logger))
        Assert.False(SendEmail.Email2Name(Nothing, first, last, logger))

        Assert.True(SendEmail.IsEmailValid("ann.lee+x@mail.domain.com"))
        ' A domain without a dot is rejected.
        Assert.False(SendEmail.IsEmailValid("ann.lee@domain"))
    End Sub
End Class
