''' <summary>
''' Writes an application log as an XML file and writes the closing root tag back after each entry,
''' so the file on disk stays complete between writes. The constructor must run first: it creates a
''' dated folder and loads or creates the recent-files list. OpenLog then chooses a file by
''' frequency (one per day, or one per start) and writes the root and an "opened" entry. WriteToLog
''' and CloseLog each call RemoveEndTag, which rewrites the file without its closing tag, then
''' append their element and the tag again. OnCommand ends the current file and starts a new one,
''' and Dispose closes the log if CloseLog has not run.
''' </summary>
Public Class cLog
    Implements IDisposable
    Public Enum LogOptions As Int32
        NONE = 0
        ShowMsgBox = 1
        RaiseStatus = 2
    End Enum
    Public Enum EmailOption As Int32
        Autometic = 0
        Outlook_Mail = 1
        OutlookExpress_Mail = 2
    End Enum
    ''' <summary>
    ''' Daily makes every OpenLog call on the same day share one file. AppStart includes the time to
    ''' the second in the name, so each start gets its own file.
    ''' </summary>
    Public Enum FileFrequency As Int32

        AppStart = 0
        Daily = 1
    End Enum

    ''' <summary>
    ''' Writer on the current log file. RemoveEndTag replaces it with a new writer, so callers must
    ''' use this field after that call and not keep an earlier copy.
    ''' </summary>
    Private TS As IO.TextWriter
    Private strFileName As String
    Private strWrite As String
    Private mvarLogLevel As Integer   'local copy
    Private mvarLogFrequency As FileFrequency
    Private mstrPath As String
    Private mstrRecentFilesPath As String
    ''' <summary>
    ''' Set by CloseLog and cleared by OpenLog. Dispose checks it so the closing entry is not
    ''' written twice.
    ''' </summary>
    Private LogClosed As Boolean = False
    Private disposed As Boolean = False
    ''' <summary>
    ''' DisabledLog reads and writes this same field, so both are one setting.
    ''' </summary>
    Public mDisableLog As Boolean

    Private LogFileDOM As Xml.XmlDocument
    Private MailSent As Boolean
    ''' <summary>
    ''' Appended to the base log path rather than the dated folder, so one list spans all days.
    ''' </summary>
    Private Const RECENTFILES As String = "\Log\RecentFiles.xml"
    Private Const RECENTFILECOUNT As Integer = 10
    Private Const MAILTO As String = "help@support.example"

    'API declarations for the ShellExecute and FindWindow functions.
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As IntPtr, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As IntPtr
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr

    ''' <summary>
    ''' If no writer is open, because OpenLog failed or was never called, this only marks the log as
    ''' closed. Setting TS to Nothing makes a second call skip the write.
    ''' </summary>
    Public Sub CloseLog()
        If Not TS Is Nothing Then
            RemoveEndTag()
            TS.WriteLine("<cl><c>Log closed at:</c><dt>" & Date.Today.ToString("yyyy-MM-dd") & "</dt><t>" & Date.Now.ToString("HH:mm:ss") & "</t></cl>")
            TS.WriteLine("</Log:Log>")
            TS.Flush()
            TS.Close()
            TS = Nothing
        End If
        LogClosed = True
    End Sub
    Public Property LogFrequency() As FileFrequency
        Get
            Return mvarLogFrequency
        End Get
        Set(ByVal value As FileFrequency)
            mvarLogFrequency = value
        End Set
    End Property
    Public Property DisabledLog() As Boolean
        Get
            Return mDisableLog
        End Get
        Set(ByVal Value As Boolean)
            mDisableLog = Value
        End Set
    End Property


    Public Property LogLevel() As Integer
        Get
            Return mvarLogLevel
        End Get
        Set(ByVal Value As Integer)
            mvarLogLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the open writer, or Nothing when any step throws, for example when the folder cannot
    ''' be written or the constructor has not set the paths.
    ''' </summary>
    Public Function OpenLog() As IO.TextWriter
        LogClosed = False
        Dim boolExistAppendLog As Boolean = False

        'Open a log file (if doesn't exist create one)
        Try
            If mvarLogFrequency = FileFrequency.Daily Then
                strFileName = mstrPath & "\" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & "_" & Date.Now.ToString("yyyy_MM_dd") & ".xml"
                If IO.File.Exists(strFileName) Then
                    boolExistAppendLog = True
                    ' The whole file is read and written back without its closing tag, so new
                    ' entries land inside the existing root. TrimEnd drops the line break that was
                    ' left behind.
                    Dim fileReader As New IO.StreamReader(strFileName)
                    Dim textlog As String = fileReader.ReadToEnd()
                    fileReader.Close()
                    If textlog.IndexOf("</Log:Log>") > -1 Then
                        textlog = textlog.Replace("</Log:Log>", "").TrimEnd
                    End If
                    Dim fileWriter As New IO.StreamWriter(strFileName)
                    fileWriter.Write(textlog)
                    fileWriter.Close()
                End If
            ElseIf mvarLogFrequency = FileFrequency.AppStart Then
                strFileName = mstrPath & "\" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & Date.Now.ToString("_yyyy_MM_dd_HH_mm_ss") & ".xml"
            End If
            ' AppendText creates the file if it is missing and otherwise writes after its current
            ' end.
            TS = IO.File.AppendText(strFileName)
            ' A reopened daily file already has its root element and its recent-list entry. Only a
            ' new file gets both.
            If (boolExistAppendLog = False) Or (mvarLogFrequency = FileFrequency.AppStart) Then
                RecentFileEntry()
                Dim versionInfo As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version
                TS.WriteLine("<Log:Log app=""" & System.Reflection.Assembly.GetExecutingAssembly.GetName().Name & " " & versionInfo.Major.ToString & "." & versionInfo.Minor.ToString & "." & versionInfo.Build.ToString & """ xmlns:Log=""http://logs.example/Schema/Programs/xmlLogger/Log/Test01/"">")
            End If
            TS.WriteLine("<sl><o>Log opened at:</o><dt>" & Date.Today.ToString("yyyy-MM-dd") & "</dt><t>" & Date.Now.ToString("HH:mm:ss") & "</t></sl>")
            ' Writing the closing tag straight away leaves the file as complete XML even if the
            ' program stops before the next entry.
            TS.WriteLine("</Log:Log>")
            TS.Flush()
            Return TS
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Needs an open writer from OpenLog, because TS is used without a check. The old file is ended
    ''' with a "closed" entry. The new file gets an "_OC" suffix, its own root and its own
    ''' recent-list entry.
    ''' </summary>
    Public Sub OnCommand()
        'Remove last line and write to a new file
        strWrite = "<cl><c>Log closed at:</c><dt>" & Date.Today.ToString("yyyy-MM-dd") & "</dt><t>" & Date.Now.ToString("HH:mm:ss") & "</t></cl>"
        RemoveEndTag()
        TS.WriteLine(strWrite)
        TS.WriteLine("</Log:Log>")
        TS.Close()
        TS = Nothing

        strFileName = mstrPath & "\" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & "_" & Date.Now.ToString("yyyy_MM_dd_HH_mm_ss") & "_OC.xml"
        TS = IO.File.AppendText(strFileName)
        RecentFileEntry()
        Dim versionInfo As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName().Version
        TS.WriteLine("<Log:Log app=""" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & " " & versionInfo.Major.ToString & "." & versionInfo.Minor.ToString & "." & versionInfo.Revision.ToString & """ xmlns:Log=""http://logs.example/Schema/Programs/xmlLogger/Log/Test02/"">")
        strWrite = "<sl><o>Log opened at:</o><dt>" & Date.Today.ToString("yyyy-MM-dd") & "</dt><t>" & Date.Now.ToString("HH:mm:ss") & "</t></sl>"
        TS.WriteLine(strWrite)
        TS.WriteLine("</Log:Log>")
        TS.Flush()
    End Sub

    ''' <summary>
    ''' Uses the document loaded by the constructor. It adds the current file name as the last File
    ''' element and saves the list to disk on every call.
    ''' </summary>
    Private Sub RecentFileEntry()
        Dim xmlFileList As Xml.XmlElement = LogFileDOM.DocumentElement
        Dim xmlFile As Xml.XmlElement = LogFileDOM.CreateElement("File")
        xmlFile.InnerText = strFileName
        xmlFileList.AppendChild(xmlFile)
        ' For example, with 9 entries the append makes 10, which meets RECENTFILECOUNT, so the
        ' oldest (first) entry is removed and 9 remain.
        If Not (xmlFileList.ChildNodes.Count < RECENTFILECOUNT Or xmlFileList.ChildNodes.Count = 0) Then
            xmlFileList.RemoveChild(xmlFileList.FirstChild)
        End If
        xmlFile = Nothing
        xmlFileList = Nothing
        LogFileDOM.Save(mstrRecentFilesPath)
    End Sub

    ''' <summary>
    ''' Disposing the writer flushes it and releases the file so it can be read. A Nothing writer
    ''' throws here, and the error is ignored.
    ''' </summary>
    Private Sub RemoveEndTag()
        Try
            TS.Dispose()
        Catch
        End Try
        Dim filereader As New IO.StreamReader(strFileName)
        Dim textlog As String = filereader.ReadToEnd()
        filereader.Close()
        If textlog.IndexOf("</Log:Log>") > -1 Then
            textlog = textlog.Replace("</Log:Log>", "").Trim
        End If
        ' CreateText overwrites the file, and TS is left positioned after the trimmed text, so the
        ' caller's next WriteLine follows the last entry.
        TS = IO.File.CreateText(strFileName)
        TS.Write(textlog)
        TS.Flush()
    End Sub

    ''' <summary>
    ''' Takes the last one or two File entries from the recent list, builds a mailto command, and
    ''' opens it through the shell. It then waits for the compose window and sends keystrokes to
    ''' attach the files. With a count of 0, both paths stay empty.
    ''' </summary>
    Private Sub MailFromOutlookExpress(ByVal intRecentFilecount As Integer, ByVal strhtmlBody As String)
        Dim strMailLatestLogFilePath As String = ""
        Dim strMailPreviousLogFilePath As String = ""
        If intRecentFilecount = 1 Then
            strMailLatestLogFilePath = LogFileDOM.SelectNodes("//RecentLogFiles/File").Item(0).InnerText
        End If
        If intRecentFilecount >= 2 Then
            ' RecentFileEntry appends newest last. With 3 entries, item 2 is the latest file and
            ' item 1 the previous one.
            strMailLatestLogFilePath = LogFileDOM.SelectNodes("//RecentLogFiles/File").Item(intRecentFilecount - 1).InnerText
            strMailPreviousLogFilePath = LogFileDOM.SelectNodes("//RecentLogFiles/File").Item(intRecentFilecount - 2).InnerText
        End If
        'Use the windows API to send the mail.
        '... ShellExecute() returns a long value greater than 32 if successful,
        '... so check that the value is greater than 32 if not then there was an
        '... error.
        Dim lngRet As Long
        Dim stCommand As String

        Dim stBodyLines As String = " Hello Support Team," & Environment.NewLine & "This email has been sent from the CLog Class,Which is used in the <" & Application.ProductName & Application.ProductVersion & "> application." & Environment.NewLine & "Which sends last two most recent log files in the Application."

        ' %0D%0A is the URI encoding of a carriage return and line feed, which a mailto body needs
        ' for line breaks.
        stBodyLines = stBodyLines.Replace(Environment.NewLine, "%0D%0A")

        'Use ; to separate recipients. No spaces.
        stCommand = "mailto:" & MAILTO
        stCommand = stCommand & "?Subject=Logfile generated from <" & Application.ProductName & Application.ProductVersion & ">"
        stCommand = stCommand & "&Body=" & stBodyLines
        stCommand = stCommand & "&Attach=""" & strMailLatestLogFilePath & """"
        'Launch the email app.
        ShellExecute(IntPtr.Zero, "Open", stCommand, "", "", 1)

        'Wait for the send window to show.
        Dim dtGiveUp As Date = Date.Now.AddSeconds(30)
        ' lngRet starts at 0, so the loop runs until a window is found or 30 seconds pass.
        Do While lngRet = 0 And Date.Now < dtGiveUp
            ' Give windows a chance to process.
            Application.DoEvents()
            ' Pumps messages and polls, for 30 seconds at most, until a window of any class
            ' titled with the mail subject exists.
            lngRet = FindWindow(Nothing, "Logfile generated from <" & Application.ProductName & Application.ProductVersion & ">")
        Loop
        ' If the window never appears, no keystrokes are sent.
        If lngRet = 0 Then Exit Sub
        'Automate the send.
        '... % = alt.
        SendKeys.Send("%ia" & strMailLatestLogFilePath & "{TAB}{TAB}{ENTER}")
        If intRecentFilecount >= 2 Then
            SendKeys.Send("%ia" & strMailPreviousLogFilePath & "{TAB}{TAB}{ENTER}")
        End If
    End Sub
    ''' <summary>
    ''' Matches the signature of an async-completed handler. It reports the result in a message box
    ''' and through WriteToLog, which needs an open log.
    ''' </summary>
    Private Sub SendCompletedCallback(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        MailSent = True
        If e.Error Is Nothing Then
            MessageBox.Show("Document sent successfully", "Send Completed")
            Call WriteToLog("cLog", "SendCompletedCallback", "Document sent successfully")
        Else
            Call WriteToLog("cLog", "SendCompletedCallback", e.Error.Message)
            MessageBox.Show("Error while sending mail. Reason: " & e.Error.Message, "Mail Document")
        End If

    End Sub
    ''' <summary>
    ''' The parameters are ByRef, so the escaping also changes the caller's variable. "&amp;" is
    ''' replaced first so that the "&amp;lt;" and "&amp;gt;" produced next stay intact. For example,
    ''' "a&lt;b &amp; c" becomes "a&amp;lt;b and c". Module and procedure names are not escaped.
    ''' </summary>
    Public Sub WriteToLog(ByRef strModuleName As String, ByRef strProcedureName As String, ByRef strMsg As String)
        strMsg = strMsg.Replace("&", "and")
        strMsg = strMsg.Replace("<", "&lt;")
        strMsg = strMsg.Replace(">", "&gt;")
        Dim strLogXML As String = "<l><t>" & Date.Now.ToString("HH:mm:ss") & "</t><m>" & strModuleName & "</m><p>" & strProcedureName & "</p><d>" & strMsg & "</d></l>"
        Call RemoveEndTag()
        TS.WriteLine(strLogXML)
        TS.WriteLine("</Log:Log>")
        TS.Flush()
    End Sub

    ''' <summary>
    ''' An empty path falls back to the application base directory. A failure to create the log
    ''' folder or to save the recent list is thrown to the caller.
    ''' </summary>
    Public Sub New(ByVal strLogPath As String)
        'constructor
        Try
            ' Initialize
            mvarLogLevel = 1
            If strLogPath = "" Then strLogPath = System.AppDomain.CurrentDomain.BaseDirectory

            ' In the format string, each doubled backslash yields one literal backslash, so the
            ' dates form nested year, month and day folders.
            mstrPath = strLogPath & "\Log\" & Date.Today.ToString("yyyy\\MM\\dd")
            mstrRecentFilesPath = strLogPath & RECENTFILES
            ' CreateDirectory builds every missing level, including the Log folder that holds the
            ' recent list.
            If IO.Directory.Exists(mstrPath) = False Then IO.Directory.CreateDirectory(mstrPath)

            LogFileDOM = New Xml.XmlDocument()
            Try
                ' Loading fails when the file is missing or malformed. A new empty list is then
                ' saved over it.
                LogFileDOM.Load(mstrRecentFilesPath)
            Catch
                LogFileDOM.LoadXml("<?xml version='1.0' encoding='UTF-8'?><RecentLogFiles/>")
                LogFileDOM.Save(mstrRecentFilesPath)
            End Try

        Catch ex As Exception
            ' A bare Throw rethrows the exception with its original stack trace.
            Throw
        End Try
    End Sub

#Region "Dispose Pattern Implementation"

    ' Implement IDisposable.
    ' Do not make this method virtual.
    ' A derived class should not be able to override this method.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' This object will be cleaned up by the Dispose method.
        ' Therefore, you should call GC.SupressFinalize to
        ' take this object off the finalization queue 
        ' and prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

    ' Closes the log and releases the recent files document.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        ' Check to see if Dispose has already been called.
        If Not (Me.disposed) Then
            ' Ensures the closing entry and root tag are written before the object is released.
            If Not LogClosed Then
                CloseLog()
            End If
            LogFileDOM = Nothing

            ' Note that this is not thread safe.
            ' Adjust your implementation as needed.
        End If
        disposed = True
    End Sub
#End Region

End Class
