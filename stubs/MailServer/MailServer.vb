''' <summary>
''' Stand-in for the web server that HTTPEmailWizard posts to, which does the mailing. It reads the
''' posted EMailMessage, delivers it as an .eml file into an outbox folder through SmtpClient, and
''' answers 200 with what it delivered, 401 for wrong credentials, 404 for another path or 500
''' with the reason.
''' Started as: MailServer.exe PREFIX OUTBOX [USER PASSWORD], e.g. PREFIX http://*:8025/mail/
''' </summary>
Module MailServer
    Public Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: MailServer.exe PREFIX OUTBOX [USER PASSWORD]")
            Environment.Exit(2)
        End If
        Dim prefix As String = args(0), outbox As String = Path.GetFullPath(args(1))
        Dim user As String = If(args.Length > 2, args(2), Nothing), password As String = If(args.Length > 3, args(3), "")
        Directory.CreateDirectory(outbox)
        Dim listener As New HttpListener
        ' Mono's listener answers 400 for a path outside its prefixes, so it listens on the whole
        ' port and answers 404 itself for any path other than the prefix's.
        Dim root As String = prefix.Substring(0, prefix.IndexOf("/"c, prefix.IndexOf("//") + 2) + 1)
        Dim mailPath As String = prefix.Substring(root.Length - 1)
        listener.Prefixes.Add(root)
        If user IsNot Nothing Then listener.AuthenticationSchemes = AuthenticationSchemes.Basic
        listener.Start()
        Console.WriteLine("Listening on " & prefix & ", delivering to " & outbox)
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(context, mailPath, outbox, user, password))
        End While
    End Sub

    Private Sub Serve(ByVal context As HttpListenerContext, ByVal mailPath As String, ByVal outbox As String, ByVal user As String, ByVal password As String)
        Dim status As Integer = 200
        Dim answer As String
        Dim body As String
        Using reader As New StreamReader(context.Request.InputStream, context.Request.ContentEncoding)
            body = reader.ReadToEnd()
        End Using
        Dim identity As HttpListenerBasicIdentity = If(context.User Is Nothing, Nothing, TryCast(context.User.Identity, HttpListenerBasicIdentity))
        If Not context.Request.Url.AbsolutePath.StartsWith(mailPath) Then
            status = 404
            answer = "No such path: " & context.Request.Url.AbsolutePath
        ElseIf user IsNot Nothing AndAlso (identity Is Nothing OrElse identity.Name <> user OrElse identity.Password <> password) Then
            status = 401
            answer = "Wrong user name or password."
            context.Response.AddHeader("WWW-Authenticate", "Basic realm=""mail""")
        Else
            Try
                answer = Deliver(body, outbox)
            Catch ex As Exception
                status = 500
                answer = ex.Message
            End Try
        End If
        context.Response.StatusCode = status
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(answer)
        context.Response.ContentType = "text/plain; charset=utf-8"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Function Field(ByVal message As XmlElement, ByVal name As String) As String
        Dim node As XmlNode = message.SelectSingleNode(name)
        Return If(node Is Nothing, "", node.InnerText)
    End Function

    Private Sub AddAddresses(ByVal list As MailAddressCollection, ByVal addresses As String)
        For Each address As String In addresses.Split(";"c, ","c)
            If address.Trim() <> "" Then list.Add(New MailAddress(address.Trim()))
        Next
    End Sub

    Private Function Deliver(ByVal body As String, ByVal outbox As String) As String
        Dim doc As New XmlDocument
        doc.LoadXml(body)
        Dim message As XmlElement = doc.DocumentElement
        If message.Name <> "EMailMessage" Then Throw New FormatException("The body is not an EMailMessage.")
        If Field(message, "From") = "" Then Throw New FormatException("The message has no From address.")
        If Field(message, "To") = "" Then Throw New FormatException("The message has no To address.")
        Using mail As New MailMessage()
            mail.From = New MailAddress(Field(message, "From").Trim())
            AddAddresses(mail.To, Field(message, "To"))
            AddAddresses(mail.CC, Field(message, "CC"))
            AddAddresses(mail.Bcc, Field(message, "BCC"))
            mail.Subject = Field(message, "Subject")
            mail.Body = Field(message, "Body")
            mail.IsBodyHtml = message.GetAttribute("BodyFormat") = "0"
            Select Case message.GetAttribute("Importance")
                Case "0" : mail.Priority = MailPriority.Low
                Case "2" : mail.Priority = MailPriority.High
                Case Else : mail.Priority = MailPriority.Normal
            End Select
            For Each attachment As XmlElement In message.SelectNodes("Attachments/Attachment")
                mail.Attachments.Add(New Attachment(New MemoryStream(Convert.FromBase64String(attachment.InnerText)), attachment.GetAttribute("FileName")))
            Next
            Dim client As New SmtpClient()
            client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
            client.PickupDirectoryLocation = outbox
            client.Send(mail)
            Dim recipients = mail.To.Concat(mail.CC).Concat(mail.Bcc).Select(Function(a) a.Address)
            Return "Delivered """ & mail.Subject & """ to " & String.Join(", ", recipients) & " with " & mail.Attachments.Count & " attachment(s)."
        End Using
    End Function
End Module
