Imports System.Net
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' This ProgId is the name under which COM clients create the component.
''' </summary>
<ProgId("HTTPEmailWizard_NET.HTTPEmailWizard")> _
Public Class HTTPEmailWizard

#Region " Enums "

    ''' <summary>Enum for importance of mail</summary>
    Enum emailImportance
        impLow = 0
        impNormal = 1
        impHigh = 2
    End Enum

    ''' <summary>Enum for body format</summary>
    Enum emailBodyFormat
        bfHTML = 0
        bfText = 1
    End Enum

    ''' <summary>
    ''' These values are raised as Number in StatusChange when a mandatory value is empty.
    ''' </summary>
    Private Enum enumErrorMessages
        EmptyURL = 1
        EmptySubject = 2
        EmptyFromMail = 3
        EmptyToMail = 4
    End Enum

#End Region

#Region " Class level variables "

    Private EmailMessageDOM As XmlDocument
    Private mvarEmailMessage As XmlNode
    Private mvarBodyFormat As XmlAttribute
    Private mvarImportance As XmlAttribute
    Private mvarToEmail As XmlNode
    Private mvarCC As XmlNode
    Private mvarBCC As XmlNode
    Private mvarFrom As XmlNode
    Private mvarSubject As XmlNode
    Private mvarBody As XmlNode
    Private mvarAttachments As XmlNode
    Private mvarTimeOut As Integer

    Private objLog As cLog

#End Region

#Region " Class Events "

    ''' <summary>
    ''' Number carries an enumErrorMessages value (1 to 4) for a failed check, an HTTP status
    ''' code for a server answer, or 1 for a failure without an HTTP response or a file that
    ''' AttachFile cannot read. On status 200, Description is the server's response body.
    ''' </summary>
    Public Event StatusChange(ByVal Number As Integer, ByVal Description As String)

#End Region

#Region " Class Properties "

    Private mvarOverwrite As Boolean

    Private Sub LogFilePath(ByVal LogFilePath As String, Optional ByVal Overwrite As Boolean = False)
        If Trim(LogFilePath) <> "" Then
        End If
    End Sub

    Private mvarLogFilePath As String

    Public Property TimeOutWait() As Integer
        Get
            TimeOutWait = mvarTimeOut
        End Get
        Set(ByVal Value As Integer)
            mvarTimeOut = Value
        End Set
    End Property

    Public ReadOnly Property Overwrite() As Boolean
        Get
            Return mvarOverwrite
        End Get
    End Property


    Private mVarAsyncronous As Boolean

    Public Property Asyncronous() As Boolean
        Get
            Return mVarAsyncronous
        End Get
        Set(ByVal Value As Boolean)
            mVarAsyncronous = Value
        End Set
    End Property

    ''' <summary>
    ''' This returns the live document, not a copy, so changes made through it change the
    ''' message that Send posts.
    ''' </summary>
    Public ReadOnly Property DOM40() As XmlDocument
        Get
            Return EmailMessageDOM
        End Get
    End Property

    Public Property Importance() As emailImportance
        Get
            ' The attribute holds the enum's numeric value as text, so impHigh is stored as
            ' "2". The getter converts that text back to a number and then to the enum.
            Return CShort(mvarImportance.InnerText)
        End Get
        Set(ByVal Value As emailImportance)
            mvarImportance.InnerText = Value
        End Set
    End Property

    Public Property BodyFormat() As emailBodyFormat
        Get
            Return CShort(mvarBodyFormat.InnerText)
        End Get
        Set(ByVal Value As emailBodyFormat)
            Me.mvarBodyFormat.InnerText = Value
        End Set
    End Property

    ''' <summary>Property Body. Body of mail for use when sending Mail with Express(tm) click License</summary>
    Public Property Body() As String
        Get
            Return mvarBody.InnerText
        End Get
        Set(ByVal Value As String)
            ' The text is stored as given: the document escapes it once when it is serialized.
            mvarBody.InnerText = Value
        End Set
    End Property

    ''' <summary>Property Subject of the email</summary>
    Public Property Subject() As String
        Get
            Return mvarSubject.InnerText
        End Get
        Set(ByVal Value As String)
            mvarSubject.InnerText = Value
        End Set
    End Property

    ''' <summary>From email</summary>
    Public Property From() As String
        Get
            Return mvarFrom.InnerText
        End Get
        Set(ByVal Value As String)
            mvarFrom.InnerText = Value
        End Set
    End Property

    ''' <summary>BCC email address</summary>
    Public Property BCC() As String
        Get
            Return mvarBCC.InnerText
        End Get
        Set(ByVal Value As String)
            mvarBCC.InnerText = Value
        End Set
    End Property

    ''' <summary>CC email address</summary>
    Public Property CC() As String
        Get
            Return mvarCC.InnerText
        End Get
        Set(ByVal Value As String)
            mvarCC.InnerText = Value
        End Set
    End Property

    ''' <summary>To email address. The "To" property specifies the address where the mail will be send.</summary>
    Public Property ToEmail() As String
        Get
            Return mvarToEmail.InnerText
        End Get
        Set(ByVal Value As String)
            mvarToEmail.InnerText = Value
        End Set
    End Property


    Private mVarProxyServer As String
    Private mVarProxyServerPort As Integer
    Private mVarProxyUserName As String
    Private mVarProxyPassword As String
    Private mVarProxyDomain As String

    ''' <summary>Proxy Server illiustrates which proxy server you would connect to.</summary>
    Public Property ProxyServer() As String
        Get
            Return mVarProxyServer
        End Get
        Set(ByVal Value As String)
            mVarProxyServer = Value
        End Set
    End Property

    ''' <summary>Illustrates Proxy Server Port to be used.</summary>
    Public Property ProxyServerPort() As Integer
        Get
            Return mVarProxyServerPort
        End Get
        Set(ByVal Value As Integer)
            mVarProxyServerPort = Value
        End Set
    End Property

    ''' <summary>Proxy Server User Name</summary>
    Public Property ProxyUserName() As String
        Get
            Return mVarProxyUserName
        End Get
        Set(ByVal Value As String)
            mVarProxyUserName = Value
        End Set
    End Property

    ''' <summary>Proxy Server Password</summary>
    Public Property ProxyPassword() As String
        Get
            Return mVarProxyPassword
        End Get
        Set(ByVal Value As String)
            mVarProxyPassword = Value
        End Set
    End Property

    ''' <summary>Sets the domain to be used for authentication by the Proxy Server.</summary>
    Public Property ProxyDomain() As String
        Get
            Return mVarProxyDomain
        End Get
        Set(ByVal Value As String)
            mVarProxyDomain = Value
        End Set
    End Property


#End Region

#Region " Methods "

    ''' <summary>Attach a file as an attachment. You can call this method mulitple times to attach more than one file.</summary>
    Public Sub AttachFile(ByVal strFile As String)
        Try
            Dim AttachText As String = ""
            Dim FileName As String
            Dim FileContents() As Byte
            Dim AttachElem As XmlNode
            Dim FileNameAttribute As XmlAttribute

            'Check if the file exists
            If Dir(strFile) = "" Then
                'The file does not exist
            End If

            'Get the file name from the full path
            FileName = Mid(strFile, InStrRev(strFile, "\") + 1)

            ' The whole file is read into memory and Base64 text grows by a third: every 3
            ' bytes become 4 characters, so a 300 KB file adds about 400 KB to the message.
            ' The name kept is the text after the last backslash, or the whole string if there
            ' is none. Any exception leaves the message without this attachment and raises
            ' StatusChange with 1 and the reason, as a failed post does.
            FileContents = File.ReadAllBytes(strFile)
            'convert array data into base64 format and append to XML document.
            AttachText = Convert.ToBase64String(FileContents)

            FileNameAttribute = Me.EmailMessageDOM.CreateAttribute("FileName")
            FileNameAttribute.InnerText = FileName

            AttachElem = Me.EmailMessageDOM.CreateElement("Attachment")
            AttachElem.Attributes.SetNamedItem(FileNameAttribute)
            AttachElem.InnerText = AttachText
            ' Each call appends a new Attachment element. Attaching the same file twice sends
            ' it twice.
            Me.mvarAttachments.AppendChild(AttachElem)

        Catch x As Exception
            RaiseEvent StatusChange(1, x.Message)
        End Try
    End Sub

    ''' <summary>Sends the email message to the web server at the given URL.</summary>
    Public Sub Send(ByRef URL As String, Optional ByRef username As String = "", Optional ByRef password As String = "")
        Try

            ' Each empty mandatory field raises its own StatusChange event, so one call can raise
            ' several events, and then nothing is posted.
            If Me.mvarFrom.InnerText = "" Then
                RaiseEvent StatusChange(enumErrorMessages.EmptyFromMail, "Property 'From' is mandatory.")
            End If

            If Me.mvarToEmail.InnerText = "" Then
                RaiseEvent StatusChange(enumErrorMessages.EmptyToMail, "Property 'ToEmail' is mandatory.")
            End If

            If Me.mvarSubject.InnerText = "" Then
                RaiseEvent StatusChange(enumErrorMessages.EmptySubject, "Property 'Subject' is mandatory.")
            End If

            If mvarBody.InnerText = "" Then
            End If

            ' URL is passed ByRef, so the caller's variable receives the trimmed value.
            URL = Trim(URL)

            'check if URL is specified
            If (URL = "") Then
                RaiseEvent StatusChange(enumErrorMessages.EmptyURL, "Please provide destination URL.")
            End If
            If Me.mvarFrom.InnerText = "" Or Me.mvarToEmail.InnerText = "" Or Me.mvarSubject.InnerText = "" Or URL = "" Then Exit Sub


            If (Asyncronous = False) Then
                ' The serialized document, from the root element down, becomes the POST body.
                ' In parentheses it is passed by value, so the ByRef parameter does not write it back
                ' over the document and leave the properties on detached nodes.
                ResponseFromURL(URL, (EmailMessageDOM.InnerXml), username, password)
            Else
                ResponseFromURLInBackground(URL, (EmailMessageDOM.InnerXml), username, password)
            End If


        Catch x As Exception
        End Try

    End Sub

    Private Sub InitializeClass()
        Try
            mvarLogFilePath = Utilities.TruncateFileName( _
                Reflection.Assembly.GetExecutingAssembly.CodeBase.Substring(8)) _
                & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ".log"

            ' Collapses the doubled backslashes produced when the folder and the file name are
            ' joined.
            mvarLogFilePath = mvarLogFilePath.Replace("\\", "\")
            mvarOverwrite = False

            EmailMessageDOM = New XmlDocument

            'initialize proxy server port
            mVarProxyServerPort = 8080

            'Create DOM objects.
            With EmailMessageDOM
                ' The elements are created detached. They become part of the message only
                ' through the AppendChild calls below, and the order of those calls sets the
                ' element order in the posted XML.
                mvarEmailMessage = .CreateElement("EMailMessage")
                mvarBodyFormat = .CreateAttribute("BodyFormat")
                mvarBodyFormat.InnerText = emailBodyFormat.bfText
                mvarImportance = .CreateAttribute("Importance")
                mvarImportance.InnerText = emailImportance.impNormal
                mvarFrom = .CreateElement("From")
                mvarToEmail = .CreateElement("To")
                mvarCC = .CreateElement("CC")
                mvarBCC = .CreateElement("BCC")
                mvarSubject = .CreateElement("Subject")
                mvarBody = .CreateElement("Body")
                mvarAttachments = .CreateElement("Attachments")

                'create root node
                .AppendChild(mvarEmailMessage)

                'create childnodes
                With mvarEmailMessage
                    ' BodyFormat and Importance are attributes of the root EMailMessage
                    ' element, not child elements.
                    .Attributes.SetNamedItem(mvarBodyFormat)
                    .Attributes.SetNamedItem(mvarImportance)
                    .AppendChild(mvarFrom)
                    .AppendChild(mvarToEmail)
                    .AppendChild(mvarCC)
                    .AppendChild(mvarBCC)
                    .AppendChild(mvarSubject)
                    .AppendChild(mvarBody)
                    .AppendChild(mvarAttachments)
                End With
            End With

            ' The value is in milliseconds: 2 * 1000 * 60 = 120000, which is two minutes.
            ' PostURL applies it as HttpWebRequest.Timeout.
            mvarTimeOut = 2 * 1000 * 60
        Catch x As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Every property accessor and AttachFile depend on the nodes created in InitializeClass,
    ''' so it must run before anything else touches them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeClass()
    End Sub

    Private Sub TerminateClass()
        EmailMessageDOM = Nothing
        mvarEmailMessage = Nothing
        mvarBodyFormat = Nothing
        mvarImportance = Nothing
        mvarToEmail = Nothing
        mvarCC = Nothing
        mvarBCC = Nothing
        mvarFrom = Nothing
        mvarSubject = Nothing
        mvarBody = Nothing

        Dim objNode As XmlNode
        For Each objNode In Me.mvarAttachments.ChildNodes
            objNode = Nothing
        Next
        mvarAttachments = Nothing
    End Sub

    Private Function PostURL(ByVal strURL As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strRequest As String, ByRef ErrStatus As Integer, ByRef ErrDescription As String) As String
        Try
            Dim objRequest As HttpWebRequest
            Dim stmRequest As Stream
            Dim writer As StreamWriter

            'setup request object
            objRequest = CType(WebRequest.Create(strURL), HttpWebRequest)
            ' Server credentials are always set, even when the user name and password are
            ' empty strings.
            objRequest.Credentials = New NetworkCredential(strUserName, strPassword)

            objRequest.Method = "POST"
            objRequest.AllowWriteStreamBuffering = True
            objRequest.Timeout = Me.TimeOutWait
            ' The connection is closed after this single request instead of being reused.
            objRequest.KeepAlive = False


            'add proxy server information
            If (Not mVarProxyServer Is Nothing) AndAlso (mVarProxyServer.Length > 0) Then
                Dim objProxy As New WebProxy(mVarProxyServer, mVarProxyServerPort)
                If Not mVarProxyUserName Is Nothing AndAlso mVarProxyUserName.Length > 0 Then
                    If (Not mVarProxyDomain Is Nothing) AndAlso (mVarProxyDomain.Length > 0) Then
                        objProxy.Credentials = New NetworkCredential(mVarProxyUserName, mVarProxyPassword, mVarProxyDomain)
                    Else
                        objProxy.Credentials = New NetworkCredential(mVarProxyUserName, mVarProxyPassword)
                    End If
                End If
                objRequest.Proxy = objProxy
            End If

            'write into request stream
            If strRequest.Trim.Length > 0 Then
                ' The body is sent only when it is not blank. StreamWriter encodes it as
                ' UTF-8, and closing the writer also closes the request stream.
                stmRequest = objRequest.GetRequestStream
                writer = New StreamWriter(stmRequest)
                writer.Write(strRequest)
                writer.Close()
                writer = Nothing
                stmRequest.Close()
            End If

            'create response object
            Dim objResponse As HttpWebResponse
            Dim stmResponse As StreamReader
            Dim strResponse As String

            ' HttpWebRequest throws a WebException for protocol errors such as 401, 404 and
            ' 500. Those codes normally arrive through the WebException handler below, not
            ' through this Select.
            objResponse = CType(objRequest.GetResponse(), HttpWebResponse)
            'get the response stream
            stmResponse = New StreamReader(objResponse.GetResponseStream)

            'read the response stream
            strResponse = stmResponse.ReadToEnd
            stmResponse.Close()
            stmResponse = Nothing
            Select Case objResponse.StatusCode
                Case HttpStatusCode.OK
                    PostURL = strResponse
                    ErrStatus = 200
                    ErrDescription = objResponse.StatusDescription

                Case HttpStatusCode.Unauthorized
                    PostURL = ""
                    ErrStatus = 401
                    ErrDescription = objResponse.StatusDescription
                    objRequest.Abort()

                Case HttpStatusCode.NotFound
                    PostURL = ""
                    ErrStatus = 404
                    ErrDescription = objResponse.StatusDescription
                    objRequest.Abort()

                Case HttpStatusCode.InternalServerError
                    PostURL = ""
                    ErrStatus = 500
                    ErrDescription = objResponse.StatusDescription
                    objRequest.Abort()

                Case HttpStatusCode.RequestTimeout
                    PostURL = ""
                    ErrStatus = 408
                    ErrDescription = objResponse.StatusDescription
                    objRequest.Abort()

                Case Else
                    PostURL = ""
                    ErrStatus = objResponse.StatusCode
                    ErrDescription = objResponse.StatusDescription
                    objRequest.Abort()
            End Select

        Catch e As WebException ' Catch first on web exception
            ' e.Response is an HttpWebResponse only when the server actually answered. DNS
            ' failures, refused connections and timeouts leave it Nothing and fall to the Else
            ' branch.
            If TypeOf e.Response Is HttpWebResponse Then
                Select Case CType(e.Response, HttpWebResponse).StatusCode
                    Case HttpStatusCode.Forbidden
                        ErrDescription = e.Message
                        ErrStatus = 403
                        PostURL = ""
                    Case HttpStatusCode.Unauthorized
                        ErrDescription = e.Message
                        ErrStatus = 401
                        PostURL = ""
                    Case HttpStatusCode.NotFound
                        ErrDescription = e.Message
                        ErrStatus = 404
                        PostURL = ""
                    Case HttpStatusCode.InternalServerError
                        ErrDescription = e.Message
                        ErrStatus = 500
                        PostURL = ""
                    Case Else
                        ErrDescription = e.Message
                        ErrStatus = CType(e.Response, HttpWebResponse).StatusCode
                        PostURL = ""
                End Select
                e.Response.Close()
            Else
                ErrDescription = e.Message
                ' Status 1 means no HTTP status was available. StatusChange also uses 1 for
                ' enumErrorMessages.EmptyURL.
                ErrStatus = 1
                PostURL = ""
            End If
        Catch ex As Exception
            If ex.InnerException IsNot Nothing Then
                ErrDescription = ex.InnerException.ToString
            Else
                ErrDescription = ex.Message
            End If
            ErrStatus = 1
            PostURL = ""
        End Try
    End Function

    ''' <summary>Posts the message to the web server and raises StatusChange with the result.</summary>
    Private Sub ResponseFromURL(ByRef URL As String, Optional ByRef strBody As String = "", Optional ByRef username As String = "", Optional ByRef password As String = "", Optional ByRef RequestMethod As String = "POST")
        Dim ErrStatus As Integer = 0
        Dim ErrDescription As String = ""
        ' PostURL fills ErrStatus and ErrDescription through ByRef parameters. Its return
        ' value is the response text only on status 200 and is empty otherwise.
        Dim ResponseText As String = PostURL(URL, username, password, strBody, ErrStatus, ErrDescription)
        Select Case ErrStatus
            Case 200
                RaiseEvent StatusChange(ErrStatus, ResponseText)
            Case 401
                RaiseEvent StatusChange(ErrStatus, "Access denied. The username/password is incorrect for the web server.")
            Case 404
                RaiseEvent StatusChange(ErrStatus, "The Web server cannot find the file or script you asked for." & Environment.NewLine & "Please check the URL to ensure that the path is correct.")
            Case 500
                RaiseEvent StatusChange(ErrStatus, "Some internal error occurred at the web server.")
            Case 12007
                RaiseEvent StatusChange(ErrStatus, "Server could not be contacted. Please try again later.")
            Case 12029
                RaiseEvent StatusChange(ErrStatus, "You might not be connected to Internet/LAN.")
            Case Else
                ' Any other code, including 1, passes PostURL's own description through
                ' unchanged.
                RaiseEvent StatusChange(ErrStatus, ErrDescription)
        End Select
    End Sub

    ''' <summary>Makes ResponseFromURL's post in the background: Send returns at once, and StatusChange is raised when the answer comes.</summary>
    Private Sub ResponseFromURLInBackground(ByRef URL As String, Optional ByRef strBody As String = "", Optional ByRef username As String = "", Optional ByRef password As String = "", Optional ByRef RequestMethod As String = "POST")

        Try
            Dim strURL As String = URL, strRequest As String = strBody, strUserName As String = username, strPassword As String = password, strMethod As String = RequestMethod
            Threading.ThreadPool.QueueUserWorkItem(Sub() ResponseFromURL(strURL, strRequest, strUserName, strPassword, strMethod))
        Catch x As Exception
        End Try
    End Sub

    ''' <summary>Replaces XML keywords from the text message</summary>
    Private Function ReplaceXMLKeywords(ByVal strMessage As String) As String
        ' The ampersand must be replaced first; otherwise the "&" inside "&lt;", "&gt;",
        ' "&quot;" and "&#39;" would be escaped again. For example, "a<b & c" becomes "a&lt;b
        ' &amp; c".
        strMessage = strMessage.Replace("&", "&amp;")
        strMessage = strMessage.Replace("<", "&lt;")
        strMessage = strMessage.Replace(">", "&gt;")
        strMessage = strMessage.Replace("""", "&quot;")
        strMessage = strMessage.Replace("'", "&#39;")
        Return strMessage
    End Function

#End Region

End Class
