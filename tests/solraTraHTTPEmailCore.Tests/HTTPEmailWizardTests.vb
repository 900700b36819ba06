Public Class HTTPEmailWizardTests
    Implements IDisposable

    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "wizard-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Outbox As String = Path.Combine(Root, "outbox")
    ''' <summary>
    ''' FreePort lets the OS pick an unused port by binding port 0, then releases it so the server
    ''' can bind it later.
    ''' </summary>
    Private ReadOnly Port As Integer = FreePort()
    Private ReadOnly Url As String = "http://127.0.0.1:" & Port & "/mail/"
    Private Server As Process
    Private ReadOnly Wizard As New HTTPEmailWizard
    ''' <summary>
    ''' A BlockingCollection lets the asynchronous test wait with TryTake for an event raised on
    ''' another thread.
    ''' </summary>
    Private ReadOnly Events As New Concurrent.BlockingCollection(Of Tuple(Of Integer, String))

    Public Sub New()
        Directory.CreateDirectory(Root)
        AddHandler Wizard.StatusChange, Sub(n, d) Events.Add(Tuple.Create(n, d))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed and then waited for, so its port and open files are released
        ' before the folder is deleted.
        If Server IsNot Nothing Then Server.Kill() : Server.WaitForExit()
        Directory.Delete(Root, True)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Sub StartServer(Optional ByVal user As String = Nothing, Optional ByVal password As String = "")
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MailServer.exe")
        ' The prefix listens on every host name of the port. With no user, both trailing arguments
        ' format as empty, so the server gets only two arguments and runs without authentication.
        Server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" http://*:{1}/mail/ ""{2}"" {3} {4}", exe, Port, Outbox, user, password)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The stand-in prints its first line once it listens.
        Server.StandardOutput.ReadLine()
    End Sub

    Private Sub Compose()
        Wizard.From = "me@example.com"
        ' Two addresses are separated by "; ". The server splits on ";" and "," and trims each
        ' address.
        Wizard.ToEmail = "a@example.com; b@example.com"
        Wizard.Subject = "Report"
    End Sub

    Private Function Statuses() As String()
        Return Events.Select(Function(e) e.Item1 & " " & e.Item2).ToArray()
    End Function

    <Fact>
    Public Sub ComposeStoresFieldsInOrderEscapedOnce()
        Wizard.From = "me@example.com"
        Wizard.ToEmail = "a@example.com"
        Wizard.CC = "c@example.com"
        Wizard.BCC = "d@example.com"
        Wizard.Subject = "Tom & ""Jerry"""
        Wizard.Body = "<b>it's</b>"
        Wizard.Importance = HTTPEmailWizard.emailImportance.impHigh
        Wizard.BodyFormat = HTTPEmailWizard.emailBodyFormat.bfHTML
        Dim message As XmlElement = Wizard.DOM40.DocumentElement
        Assert.Equal("EMailMessage", message.Name)
        ' All seven children are expected in this order, including an empty Attachments element
        ' before any file is attached.
        Assert.Equal({"From", "To", "CC", "BCC", "Subject", "Body", "Attachments"}, message.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.Name))
        ' Enum values are stored as numbers. impHigh is "2" and bfHTML is "0", and the server maps
        ' these to High priority and an HTML body.
        Assert.Equal("2", message.GetAttribute("Importance"))
        Assert.Equal("0", message.GetAttribute("BodyFormat"))
        Assert.Equal(HTTPEmailWizard.emailImportance.impHigh, Wizard.Importance)
        Assert.Equal("Tom & ""Jerry""", message("Subject").InnerText)
        Assert.Equal("<b>it's</b>", Wizard.Body)
        ' Markup in the body is stored as text and escaped exactly once, so OuterXml shows &lt;
        ' and not &amp;lt;.
        Assert.Contains("<Body>&lt;b&gt;it's&lt;/b&gt;</Body>", Wizard.DOM40.OuterXml)
        Assert.Equal("d@example.com", message("BCC").InnerText)
    End Sub

    <Fact>
    Public Sub AttachAddsNamedBase64ElementsAndReportsMissingFiles()
        File.WriteAllText(Path.Combine(Root, "a.txt"), "first")
        File.WriteAllBytes(Path.Combine(Root, "b.bin"), {0, 1, 255})
        ' A path joined with "\" keeps only the part after the last backslash as FileName
        ' ("a.txt"). The Path.Combine path uses "/" on this platform, so its full path is kept
        ' (see the assertions below).
        Wizard.AttachFile(Root & "\a.txt")
        Wizard.AttachFile(Path.Combine(Root, "b.bin"))
        Wizard.AttachFile(Path.Combine(Root, "missing.txt"))
        Dim attachments As XmlNodeList = Wizard.DOM40.SelectNodes("/EMailMessage/Attachments/Attachment")
        Assert.Equal(2, attachments.Count)
        Assert.Equal("a.txt", attachments(0).Attributes("FileName").Value)
        Assert.Equal("Zmlyc3Q=", attachments(0).InnerText)
        Assert.Equal(Path.Combine(Root, "b.bin"), attachments(1).Attributes("FileName").Value)
        Assert.Equal("AAH/", attachments(1).InnerText)
        ' A missing file adds no element and raises one status numbered 1 whose text names the
        ' file.
        Dim failure As Tuple(Of Integer, String) = Assert.Single(Events)
        Assert.Equal(1, failure.Item1)
        Assert.Contains("missing.txt", failure.Item2)
    End Sub

    <Fact>
    Public Sub SendDeliversThroughTheServer()
        StartServer()
        Compose()
        Wizard.CC = "c@example.com"
        Wizard.Body = "Tom & <Jerry>"
        File.WriteAllText(Path.Combine(Root, "a.txt"), "first")
        File.WriteAllText(Path.Combine(Root, "b.txt"), "second")
        Wizard.AttachFile(Root & "\a.txt")
        Wizard.AttachFile(Root & "\b.txt")
        Wizard.Send(Url)
        ' A synchronous Send raises exactly one status: the HTTP code followed by the server's
        ' reply, which counts the CC recipient too.
        Assert.Equal({"200 Delivered ""Report"" to a@example.com, b@example.com, c@example.com with 2 attachment(s)."}, Statuses())
        Dim eml As String = File.ReadAllText(Assert.Single(Directory.GetFiles(Outbox, "*.eml")))
        Assert.Contains("To: a@example.com, b@example.com", eml)
        Assert.Contains("Subject: Report", eml)
        Assert.Contains("Tom & <Jerry>", eml)
        Assert.Contains("b.txt", eml)
        ' "c2Vjb25k" is the base64 of "second", the content of the attached b.txt.
        Assert.Contains("c2Vjb25k", eml)
    End Sub

    <Fact>
    Public Sub SendReportsEachServerError()
        StartServer("joe", "secret")
        Compose()
        Wizard.Send(Url, "joe", "wrong")
        ' Every failure below raises its own status: wrong password, then an unknown path, then a
        ' From the server cannot parse, then a port with no server.
        Wizard.Send("http://127.0.0.1:" & Port & "/other/", "joe", "secret")
        Wizard.From = "bad"
        Wizard.Send(Url, "joe", "secret")
        Wizard.Send("http://127.0.0.1:" & FreePort() & "/mail/")
        Dim s As String() = Statuses()
        ' The wizard stores "bad" without checking it, so the refusal, reported as 500, comes from
        ' the server.
        Assert.Equal("bad", Wizard.DOM40.DocumentElement("From").InnerText)
        ' For 401 and 500 the wizard reports its own fixed text rather than the server's reply.
        Assert.Equal("401 Access denied. The username/password is incorrect for the web server.", s(0))
        Assert.StartsWith("404 The Web server cannot find the file", s(1))
        Assert.Equal("500 Some internal error occurred at the web server.", s(2))
        Assert.StartsWith("1 ", s(3))
        Assert.Empty(Directory.GetFiles(Outbox))
    End Sub

    <Fact>
    Public Sub SendRaisesANumberForEachEmptyMandatoryValue()
        ' A blank URL with no From, To or Subject is expected to raise four statuses, numbered 3,
        ' 4, 2 and 1 in that order.
        Wizard.Send("  ")
        Assert.Equal({3, 4, 2, 1}, Events.Take(4).Select(Function(e) e.Item1))
    End Sub

    <Fact>
    Public Sub SendGoesThroughAProxy()
        StartServer()
        Compose()
        Wizard.ProxyServer = "127.0.0.1"
        Wizard.ProxyServerPort = Port
        Wizard.Send("http://mail.test/mail/")
        Assert.StartsWith("200 Delivered", Assert.Single(Statuses()))
    End Sub

    <Fact>
    Public Sub AsyncronousSendAnswersLater()
        StartServer()
        Compose()
        Wizard.Asyncronous = True
        ' In asynchronous mode, Send returns before the answer arrives. TryTake waits up to 30 s
        ' for the 200 event.
        Wizard.Send(Url)
        Dim answer As Tuple(Of Integer, String) = Nothing
        Assert.True(Events.TryTake(answer, 30000))
        Assert.Equal(200, answer.Item1)
        Assert.StartsWith("Delivered ""Report""", answer.Item2)
        Assert.Single(Directory.GetFiles(Outbox, "*.eml"))
    End Sub
End Class
