''' <summary>
''' Sends one e-mail message the way a COM client does. Usage:
''' SendMail.exe URL Name=Value ... where Name is a property of HTTPEmailWizard, Attach=FILE attaches
''' a file, User= and Password= go to Send, and Log=FOLDER also writes each status through cLog.
''' </summary>
Module SendMail
    Private WithEvents Wizard As HTTPEmailWizard
    Private Log As cLog
    Private Answered As New Threading.ManualResetEvent(False)
    Private Sending As Boolean

    Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("Usage: SendMail.exe URL Name=Value ... [Attach=FILE] [User=U Password=P] [Log=FOLDER]")
            Environment.Exit(2)
        End If
        Wizard = CreateObject("HTTPEmailWizard_NET.HTTPEmailWizard")
        Dim url As String = args(0), user As String = "", password As String = ""
        For Each arg As String In args.Skip(1)
            Dim name As String = arg.Split("="c)(0), value As String = arg.Substring(name.Length + 1)
            Select Case name
                Case "Attach" : Wizard.AttachFile(value)
                Case "User" : user = value
                Case "Password" : password = value
                Case "Log"
                    Log = New cLog(value)
                    Log.OpenLog()
                Case Else : CallByName(Wizard, name, CallType.Let, value)
            End Select
        Next
        Sending = True
        Wizard.Send(url, user, password)
        If Wizard.Asyncronous Then Answered.WaitOne(Wizard.TimeOutWait + 5000)
        If Log IsNot Nothing Then Log.Dispose()
    End Sub

    Private Sub Wizard_StatusChange(ByVal Number As Integer, ByVal Description As String) Handles Wizard.StatusChange
        Console.WriteLine("Status " & Number & ": " & Description)
        If Log IsNot Nothing Then Log.WriteToLog("SendMail", "StatusChange", "Status " & Number & ": " & Description)
        ' Once Send has begun, a status is the server's answer or the refusal of an empty value,
        ' after which nothing is posted: either one ends the wait of asynchronous mode.
        If Sending Then Answered.Set()
    End Sub
End Module
