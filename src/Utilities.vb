Imports System.Xml
Imports System.Collections
Imports System.Windows.Forms
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Reflection

Module Utilities

    '-- Variables, Enums, and Structures
    Public Const CUSTOMDEBUGAPPPATHNOTSPECIFIED As Int16 = 7

    Friend Const HKEY_LOCAL_MACHINE As Int32 = &H80000002
    Private Const REG_SZ As Short = 1 ' Unicode null-terminated string 
    Private Const REG_EXPAND_SZ As Short = 2 ' Unicode null-terminated string ' (with environment variable references) 
    Private Const REG_BINARY As Short = 3 ' Free form binary 
    Private Const REG_DWORD As Short = 4 ' 32-bit number 
    Private Const REG_MULTI_SZ As Short = 7 ' Multiple Unicode strings 
    Private Const ERROR_MORE_DATA As Short = 234
    Private Const KEY_READ As Integer = &H20019 '(READ CONTROL) |(KEY_QUERY_VALUE) |(KEY_ENUMERATE_SUB_KEYS) |(KEY_NOTIFY) & ~SYNCHRONIZE;


    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Int32, ByVal lpSubKey As String, ByVal ulOptions As Int32, ByVal samDesired As Int32, ByRef phkResult As Int32) As Int32
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Int32) As Int32
    Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Int32, ByVal lpValueName As String, ByVal lpReserved As Int32, ByRef lpType As Int32, ByRef lpData As Byte, ByRef lpcbData As Int32) As Int32
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal dest As String, ByRef Source As Byte, ByVal numBytes As Integer)
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef dest As Integer, ByRef Source As Byte, ByVal numBytes As Integer)

    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Object) As Integer
    Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Private Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    Enum DebugApp
        Notepad         '-- Default
        InternetExplorer
        CustomDebugApp
        XMLSpy
    End Enum

    Enum EnumDelimiters
        Dash
        Dot
        Underscore
        Colon
    End Enum

    Enum EnumFileType
        xml
        htm
    End Enum

    Enum EnumOpenMode
        File
        Text
    End Enum

    Public Function DateNow(Optional ByRef Delimiter As EnumDelimiters = EnumDelimiters.Dot) As String

        Dim strDelimiter As String

        If Delimiter = EnumDelimiters.Dash Then
            strDelimiter = "-"
        ElseIf Delimiter = EnumDelimiters.Underscore Then
            strDelimiter = "_"
        Else
            strDelimiter = "."
        End If

        ' The result is year, two-digit month and two-digit day, in that order, so names built
        ' from it sort by date. Colon is not handled here and falls back to a dot.
        DateNow = CStr(DateTime.Today.Year) & strDelimiter
        DateNow = DateNow & Pad0(CStr(DateTime.Today.Month), 2) & strDelimiter
        DateNow = DateNow & Pad0(CStr(DateTime.Today.Day), 2)

    End Function

    Public Function TimeNow(Optional ByRef Delimiter As EnumDelimiters = EnumDelimiters.Colon) As String

        Dim strDelimiter As String

        If Delimiter = EnumDelimiters.Underscore Then
            strDelimiter = "_"
        Else
            strDelimiter = ":"
        End If

        ' Only minutes and seconds are padded, so 9:05:07 comes out as "9:05:07", not "09:05:07".
        TimeNow = CStr(DateTime.Now.Hour) & strDelimiter
        TimeNow = TimeNow & Pad0(CStr(DateTime.Now.Minute), 2) & strDelimiter
        TimeNow = TimeNow & Pad0(CStr(DateTime.Now.Second), 2)

    End Function

    Public Function RandomFile(Optional ByRef Delimiter As EnumDelimiters = EnumDelimiters.Underscore) As String

        Dim strDelimiter As String

        If Delimiter = EnumDelimiters.Dash Then
            strDelimiter = "-"
        ElseIf Delimiter = EnumDelimiters.Dot Then
            strDelimiter = "."
        Else
            strDelimiter = "_"
        End If

        ' The parts are not zero-padded, so the length of the result varies with the current time.
        RandomFile = CStr(DateTime.Now.Year) & strDelimiter & CStr(DateTime.Now.Month) & strDelimiter & CStr(DateTime.Now.Day) & strDelimiter & CStr(DateTime.Now.Hour) & _
            strDelimiter & CStr(DateTime.Now.Minute) & strDelimiter & CStr(DateTime.Now.Second)

    End Function

    Public Function OpenTextFileAsString(ByRef strPathAndFileName As String) As String

        Return File.ReadAllText(strPathAndFileName)

    End Function

    Public Function OpenTextFileAsTextStream(ByRef strPathAndFileName As String) As String

        Return File.ReadAllText(strPathAndFileName)

    End Function

    Public Sub OpenInNotepad(ByRef strDocument As String, ByRef OpenMode As EnumOpenMode)

        Dim strPath As String
        Dim strFilename As String
        Dim strCommand As String

        If OpenMode = EnumOpenMode.File Then
            Shell("notepad.exe " & strDocument, vbNormalFocus)

        ElseIf OpenMode = EnumOpenMode.Text Then

            '-- Save doc to disk
            strPath = My.Application.Info.DirectoryPath & "\Temp\"
            ' The same temp file name is used on every call, so each call overwrites the previous
            ' text.
            strFilename = "OpenTextInNotePad.txt"
            strCommand = strPath & strFilename
            SaveTextFile(strPath, strFilename, strDocument)

            '-- Open Notepad with file loaded
            Shell("notepad.exe " & strCommand, vbNormalFocus)

        End If

    End Sub

    Public Sub OpenInExplorer(ByRef strText As String, ByRef FileType As EnumFileType)

        Dim strPath As String
        Dim strFilename As String
        Dim strExtension As String
        Dim strCommand As String

        strExtension = ""
        If FileType = EnumFileType.xml Then
            strExtension = ".xml"
        ElseIf FileType = EnumFileType.htm Then
            strExtension = ".htm"
        End If

        strPath = My.Application.Info.DirectoryPath & "\Temp"
        ' One file per type, overwritten on every call.
        strFilename = "OpenInExplorer" & strExtension
        strCommand = strPath & "\" & strFilename

        SaveTextFile(strPath, strFilename, strText)

        Shell("C:\Program Files\Internet Explorer\IEXPLORE.exe " & strCommand, vbNormalFocus)

    End Sub

    Public Sub SaveTextFile(ByRef strPath As String, ByRef strFilename As String, ByRef strText As String)

        Dim strFullPath As String
        Dim intFile As Short
        Dim bCreateDir As Boolean
        Dim intStatus As Short
        Dim strMessage As String

        strMessage = ""

        '-- Create directory if it doesn't already exist
        If Directory.Exists(strPath) Then
            '-- No op
        Else
            '-- Create new directory
            bCreateDir = CreateDirectory3(strPath, intStatus, strMessage)
            If bCreateDir = True Then

                '-- Path created, no errors
            Else
                '-- Path not created, error
                MessageBox.Show("Directory could not be created." & strMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)

                ' When the folder cannot be created, the message is shown and no file is written.
                Exit Sub
            End If
        End If


        '-- Create file
        strFullPath = strPath & "\" & strFilename
        intFile = CShort(FreeFile())
        ' OpenMode.Output replaces any existing file. PrintLine adds a line break after the text.
        FileOpen(intFile, strFullPath, OpenMode.Output)

        '-- Save data to file
        PrintLine(intFile, strText)
        FileClose(intFile)

    End Sub

    Public Sub SaveTextFile2(ByVal strFullPath As String, ByVal strDrive As String, ByVal strDirectory As String, ByVal strFilename As String, ByVal strText As String)

        Dim intFile As Short

        Try
            '-- Add closing backslashes to drive and directory
            strDrive = CStr(IIf(EndsWith(strDrive, "\") = True, strDrive, strDrive & "\"))
            strDirectory = CStr(IIf(EndsWith(strDirectory, "\") = True, strDirectory, strDirectory & "\"))

            '-- Create directory if it doesn't already exist
            If Directory.Exists(strDrive & strDirectory) = True Then
                '-- No op
            Else
                '-- Create new directory
                CreateDirectory2(strDrive & strDirectory)
            End If

            '-- Create file
            strFullPath = strDrive & strDirectory & strFilename
            intFile = CShort(FreeFile())
            FileOpen(intFile, strFullPath, OpenMode.Output)

            '-- Save data to file
            PrintLine(intFile, strText)
            FileClose(intFile)

        Catch ex As Exception
            '-- On error
            MessageBox.Show("ERROR: SaveTextFile - Could not save the text file.", Application.ProductName)
        End Try

    End Sub

    Public Sub SaxonXSLT(ByRef XMLInput As Object, ByRef XSLT As Object, ByRef XMLOutput As Object)

    End Sub

    Public Function CreateDirectory(ByVal strSaveDrive As String, ByVal strSaveRoot As String, ByVal strSavePath As String) As Boolean

        Dim strPath As String
        Dim strTestPath As String
        Dim intLoop As Short
        Dim intBackSlash As Short
        Dim i As Short

        Try
            '-- Add proper slashes to directory paths
            strSaveDrive = CStr(IIf(EndsWith(strSaveDrive, "\") = True, strSaveDrive, strSaveDrive & "\"))
            strSaveRoot = CStr(IIf(EndsWith(strSaveRoot, "\") = True, strSaveRoot, strSaveRoot & "\"))
            strSavePath = CStr(IIf(EndsWith(strSavePath, "\") = True, strSavePath, strSavePath & "\"))

            '-- Create full path
            strPath = strSaveDrive & strSaveRoot & strSavePath

            '-- Create directory, if necessary
            intBackSlash = CountCharactersInString(strPath, "\")
            ' A path with no backslash never enters the loop, so the function returns False.
            intLoop = 0
            For i = 1 To intBackSlash

                ' Each pass moves to the next backslash, and the prefix up to it, minus the slash,
                ' is tested. For "C:\A\B\" the prefixes are "C:", "C:\A" and "C:\A\B". The first
                ' one is the drive and is skipped.
                intLoop = CShort(InStr(intLoop + 1, strPath, "\"))
                strTestPath = Left(strPath, intLoop)
                strTestPath = Left(strTestPath, Len(strTestPath) - 1)
                If i = 1 Then
                    '-- No operation on drive
                Else
                    If Directory.Exists(strTestPath) Then
                        '-- Directory exists
                        CreateDirectory = True
                    Else
                        '-- directory does not exist, create it
                        Directory.CreateDirectory(strTestPath)
                        CreateDirectory = True

                        If Directory.Exists(strTestPath) Then
                            '-- No op
                        Else
                            CreateDirectory = False
                            Exit Function
                        End If

                    End If
                End If

            Next

        Catch ex As Exception
            '-- Do nothing for now
            CreateDirectory = False

        End Try

    End Function

    Public Function CreateDirectory2(ByVal strPath As String) As Boolean

        Dim strTestPath As String
        Dim intLoop As Short
        Dim intBackSlash As Short
        Dim i As Short

        Try

            '-- Create directory, if necessary
            strPath = CStr(IIf(EndsWith(strPath, "\") = True, strPath, strPath & "\"))
            intBackSlash = CountCharactersInString(strPath, "\")
            intLoop = 0
            For i = 1 To intBackSlash

                ' Walks the same backslash prefixes as CreateDirectory. The trailing backslash
                ' added above makes the last folder a prefix too.
                intLoop = CShort(InStr(intLoop + 1, strPath, "\"))
                strTestPath = Left(strPath, intLoop)
                strTestPath = Left(strTestPath, Len(strTestPath) - 1)
                If i = 1 Then
                    '-- No operation on drive
                Else
                    If Directory.Exists(strTestPath) Then
                        '-- Directory exists
                        CreateDirectory2 = True
                    Else
                        '-- directory does not exist, create it
                        Directory.CreateDirectory(strTestPath)
                        CreateDirectory2 = True

                        If Directory.Exists(strTestPath) Then
                            '-- No op
                        Else
                            CreateDirectory2 = False
                            Exit Function
                        End If

                    End If
                End If

            Next

        Catch ex As Exception
            '-- Do nothing for now
            CreateDirectory2 = False

        End Try

    End Function

    Public Function CreateDirectory3(ByVal strPath As String, ByRef ErrorStatus As Short, ByRef ErrorMessage As String) As Boolean
        Dim strTestPath As String
        Dim intLoop As Short
        Dim intBackSlash As Short
        Dim i As Short

        Try
            '-- Create proper slashes
            strPath = Replace(strPath, "/", "\")

            '-- Truncate filename, if applicable
            strPath = TruncateFileName(strPath)

            '-- Create directory, if necessary
            intBackSlash = CountCharactersInString(strPath, "\")
            intLoop = 0
            For i = 1 To intBackSlash
                intLoop = CShort(InStr(intLoop + 1, strPath, "\"))
                strTestPath = Left(strPath, intLoop)
                strTestPath = Left(strTestPath, Len(strTestPath) - 1)
                If i = 1 Then
                    '-- No operation on drive
                Else
                    If Directory.Exists(strTestPath) Then
                        '-- Directory exists
                        CreateDirectory3 = True
                    Else
                        '-- directory does not exist, create it
                        Directory.CreateDirectory(strTestPath)
                        CreateDirectory3 = True

                        If Directory.Exists(strTestPath) Then
                            '-- No op
                        Else
                            CreateDirectory3 = False
                            Exit Function
                        End If
                    End If
                End If
            Next

            '-- Default
            CreateDirectory3 = True
            ErrorStatus = 1
            ErrorMessage = ""

        Catch ex As Exception
            '-- Do nothing for now
            CreateDirectory3 = False
            ' Status 99 means an exception. The message carries the exception text.
            ErrorStatus = 99
            ErrorMessage = "Could not create directory for, " & ex.Message

        End Try

    End Function

    Public Function CountCharactersInString(ByRef strParseText As String, ByRef strParseCharacter As String) As Short

        Dim intCharCount As Short
        Dim strCharacter As String
        Dim intLen As Short
        Dim I As Short


        intCharCount = 0
        intLen = Len(strParseText)
        For I = 1 To intLen
            strCharacter = Mid(strParseText, I, 1)
            If strCharacter = strParseCharacter Then
                ' The count is a Short, so more than 32767 matches overflows. Each single
                ' character is compared, so a multi-character strParseCharacter never matches.
                intCharCount = CShort(intCharCount + 1)
            End If
        Next
        CountCharactersInString = intCharCount

    End Function

    Public Sub Timer_Renamed()

    End Sub

    Public Sub ParseBrackets()


    End Sub

    Public Function Pad0(ByRef strInput As String, ByRef intLength As Short)

        Dim strTemp As String

        strTemp = strInput
        ' Adds zeros only to the left, up to intLength. Input that is already longer is returned
        ' unchanged. The function has no declared type, so it returns Object.
        While intLength > Len(strTemp)
            strTemp = "0" & strTemp
        End While

        Return strTemp
    End Function

    Public Function EndsWith(ByVal strToSearch As String, ByRef strToMatch As String) As Boolean

        '-- This Boolean function replicates the Instr-function
        '-- ... except that it looks at the end of the file.
        '-- Returns TRUE  if the last characters in strToSearch,
        '-- ... matches strToMatch.
        '-- Returns FALSE if the last characters in strToSearch,
        '-- ... do not match strToMatch.


        '-- Upcase both source and target
        strToSearch = UCase(strToSearch)
        ' strToMatch is ByRef, so a variable passed by the caller comes back upper-cased. The
        ' comparison is case-insensitive.
        strToMatch = UCase(strToMatch)

        ' The last occurrence of strToMatch must start exactly Len(strToMatch) characters from the
        ' end. For "C:\DATA\" and "\", InStrRev gives 8, which equals 8 - 1 + 1.
        If InStrRev(strToSearch, strToMatch) = (Len(strToSearch) - Len(strToMatch) + 1) Then
            '-- last characters matched the strToMatch
            Return True
        Else
            '-- last characters didn't match, or
            '-- strToMatch longer than strToSearch
            Return False
        End If

    End Function

    Public Function AppPath() As String

        ' Drops the first three characters, the drive root, so "C:\Apps\Tool" gives "Apps\Tool".
        ' This needs a path of at least three characters.
        AppPath = Right(My.Application.Info.DirectoryPath, Len(My.Application.Info.DirectoryPath) - 3)

    End Function

    Public Function TextContainsKeyWord(ByRef strSearchString As String, ByRef strKeyWord As String) As Boolean

        Dim intResult As Short

        intResult = InStr(1, strSearchString, strKeyWord)

        If intResult = 0 Then
            '-- Search string not found 
            TextContainsKeyWord = False

        Else
            '-- Search string found 
            TextContainsKeyWord = True

        End If


    End Function

    Public Function TextContainsKeyWords(ByRef strSearchString As String, ByRef arrKeyWords() As String) As Boolean

        Dim intLoop As Short
        Dim intUpperBound As Short

        ' An empty array gives an upper bound of -1, and the function returns False. An empty
        ' keyword matches any text, because InStr returns 1 for an empty search string.
        intUpperBound = CShort(arrKeyWords.GetUpperBound(0))
        For intLoop = 0 To intUpperBound
            If (TextContainsKeyWord(strSearchString, arrKeyWords(intLoop))) = True Then
                TextContainsKeyWords = True
                Exit For
            Else
                '-- Not found or an error was encountered
                TextContainsKeyWords = False
            End If
        Next intLoop

    End Function

    Public Function TruncateFileExtension(ByVal strFilename As String, ByRef strFileExtension As String) As String

        Dim intFileLen As Int16

        '-- Remove file extension
        TruncateFileExtension = strFilename

        intFileLen = Len(TruncateFileExtension)

        If Not Len(strFileExtension) = 3 Then
            strFileExtension = Right(TruncateFileExtension, 3)
        End If

        If (intFileLen > 4) Then
            ' Always removes the last four characters, assuming a dot plus a three-letter
            ' extension. "log.txt" becomes "log". A name of four characters or fewer is returned
            ' whole after the message.
            TruncateFileExtension = Left(TruncateFileExtension, (intFileLen - 4))
        Else
            MessageBox.Show("Could not truncate the filename.")
        End If

    End Function

    Public Function TruncateFileName(ByVal strPath As String) As String

        Dim strNewPath As String
        Dim strFilename As String

        '-- Create proper slashes
        strPath = Replace(strPath, "/", "\")

        '-- Truncate filename, if applicable
        If Right(strPath, Len(strPath) - Len(strPath) + 1) = "\" Then
            strNewPath = strPath
        Else
            ' "C:\A\b.xml" becomes "C:\A\". "C:\A\B" has no dot in its last segment, so it is
            ' treated as a folder and becomes "C:\A\B\".
            strFilename = Right(strPath, Len(strPath) - InStrRev(strPath, "\"))
            strNewPath = Left(strPath, InStrRev(strPath, "\"))
            If InStr(1, strFilename, ".") = 0 Then
                strNewPath = strPath & "\"
            End If
            '-- strPath contained a filename
        End If

        TruncateFileName = strNewPath

    End Function

    Public Function GetFileName(ByVal strPath As String) As String

        Dim strDirectory As String
        Dim strFilename As String

        ' With no backslash, InStrRev returns 0, the directory part is empty, and the whole input
        ' is returned as the file name.
        strDirectory = Left(strPath, InStrRev(strPath, "\"))
        strFilename = Right(strPath, Len(strPath) - Len(strDirectory))

        GetFileName = strFilename

    End Function

    Public Function BackupFile(ByVal strOldFullPath As String, ByRef strOldDrive As String, ByRef strOldPath As String, ByRef strOldFileName As String, _
                                ByVal strNewFullPath As String, ByRef strNewDrive As String, ByRef strNewPath As String, ByRef strNewFileName As String _
                                ) As Boolean

        On Error GoTo L0

        Dim strFileExtension As String = ""
        Dim strFileDateTimeStamp As String
        Dim strFileDateStamp As String

        '-- Create the date time stamp to attach to backup file
        strFileDateStamp = "_" & DateNow(EnumDelimiters.Underscore)
        strFileDateTimeStamp = strFileDateStamp & "_" & TimeNow(EnumDelimiters.Underscore)

        '-- Create old file path
        If strOldFullPath = "" Then
            '-- No full path provided, create it
            strOldFullPath = strOldDrive & strOldPath & strOldFileName
            If File.Exists(strOldFullPath) Then
                '-- No op
            Else
                '-- Error, file not found
            End If

        Else
            If File.Exists(strOldFullPath) Then
                '-- No op
            Else
                '-- Error, file not found
            End If

        End If

        '-- Create new file path
        If strNewFullPath = "" Then
            '-- No full path found, create it.
            If strNewDrive = "" Then strNewDrive = strOldDrive
            If strNewPath = "" Then strNewPath = strOldPath
            If strNewFileName = "" Then strNewFileName = strOldFileName
            strNewFullPath = strNewDrive & strNewPath & TruncateFileExtension(strNewFileName, strFileExtension) & strFileDateTimeStamp & "." & strFileExtension
        Else
            '-- No op
            strNewFullPath = TruncateFileExtension(strNewFullPath, strFileExtension) & strFileDateTimeStamp & "." & strFileExtension
        End If

        '-- Copy and backup old file
        File.Copy(strOldFullPath, strNewFullPath)
        BackupFile = True

L0:
        Exit Function

    End Function

    Public Function BackupFile2(ByVal strOldFullPath As String, ByRef strOldDrive As String, ByRef strOldPath As String, ByRef strOldFileName As String, _
                                ByVal strNewFullPath As String, ByRef strNewDrive As String, ByRef strNewPath As String, ByRef strNewFileName As String, _
                                ByRef strReturnBackupPath As String, ByRef ErrorStatus As Short, ByRef ErrorMessage As String) As Boolean

        Dim strFileExtension As String = ""
        Dim strFileDateTimeStamp As String

        Try
            '-- Create the date time stamp to attach to backup file
            strFileDateTimeStamp = "_" & DateNow(EnumDelimiters.Underscore) & "_" & TimeNow(EnumDelimiters.Underscore)

            '-- Create old file path
            If strOldFullPath = "" Then
                '-- No full path provided, create it
                strOldFullPath = strOldDrive & strOldPath & strOldFileName
                If File.Exists(strOldFullPath) Then
                    '-- No op
                Else
                    '-- Error, file not found
                End If
            Else
                If File.Exists(strOldFullPath) Then
                    '-- No op
                Else
                    '-- Error, file not found
                End If
            End If

            '-- Create new file path
            If strNewFullPath = "" Then
                '-- No full path found, create it.
                If strNewDrive = "" Then strNewDrive = strOldDrive
                If strNewPath = "" Then strNewPath = strOldPath
                If strNewFileName = "" Then strNewFileName = strOldFileName
                strNewFullPath = strNewDrive & strNewPath & TruncateFileExtension(strNewFileName, strFileExtension) & strFileDateTimeStamp & "." & strFileExtension
            Else
                '-- No op
                strNewFullPath = TruncateFileExtension(strNewFullPath, strFileExtension) & strFileDateTimeStamp & "." & strFileExtension
            End If

            '-- Copy and backup old file
            File.Copy(strOldFullPath, strNewFullPath)
            strReturnBackupPath = strNewFullPath
            BackupFile2 = True
            ErrorStatus = 0
            ErrorMessage = ""
            Exit Function

        Catch ex As Exception
            BackupFile2 = False
            ErrorStatus = 99
            ErrorMessage = "Could not backup file.  Error Number: " & ex.Message
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' The parameters are untyped, so strPath is converted with CStr before File.Delete.
    ''' blnShowWarning must convert to Boolean.
    ''' </summary>
    Public Function DeleteFile(ByRef strPath, ByRef blnShowWarning, ByRef ErrorStatus, ByRef ErrorMessage) As Boolean

        Dim intReturnCode As Int16

        Try
            If File.Exists(strPath) Then
                '-- No op, file will be deleted
                If blnShowWarning Then
                    '-- Show warning and then delete
                    intReturnCode = CShort(MessageBox.Show("You are about to delete the selected file.  Click OK to proceed. Click Cancel to abort." & Environment.NewLine & Environment.NewLine & strPath, Application.ProductName, MessageBoxButtons.OKCancel))
                    ' Cancelling returns False with status 0. Callers tell a cancel apart from a
                    ' failure by the status: 1 is a missing file, 99 an exception.
                    If intReturnCode = DialogResult.OK Then
                        '-- Delete File
                        File.Delete(CStr(strPath))
                    Else
                        '-- Deletion aborted
                        DeleteFile = False
                        ErrorStatus = 0
                        ErrorMessage = ""
                        Exit Function
                    End If
                Else
                    '-- Delete File
                    File.Delete(CStr(strPath))
                End If

            Else
                '-- File does not exists, there is nothing to delete
                ErrorStatus = 1
                ErrorMessage = "File does not exists.  The path and file provided is: " & Environment.NewLine & strPath

                '-- Don't set DeleteFile = True as the function will be exited either way
                '-- Setting DeleteFile to False prevents an error later on execution, DeleteFile was not marked as False nor True
                DeleteFile = False
                Exit Function

            End If

            '-- Return values
            DeleteFile = True
            ErrorStatus = 0
            ErrorMessage = ""


        Catch ex As Exception
            DeleteFile = False
            ErrorStatus = 99
            ErrorMessage = "Could not delete file.  Error Number: " & ex.Message

        End Try

    End Function

    Public Function IsInteger(ByRef strCharacter As String) As Boolean

        If strCharacter = "0" Or _
            strCharacter = "1" Or _
            strCharacter = "2" Or _
            strCharacter = "3" Or _
            strCharacter = "4" Or _
            strCharacter = "5" Or _
            strCharacter = "6" Or _
            strCharacter = "7" Or _
            strCharacter = "8" Or _
            strCharacter = "9" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function IsCharacter(ByRef strCharacter As String) As Boolean

        If strCharacter = "a" Or strCharacter = "A" Or _
                strCharacter = "b" Or strCharacter = "B" Or _
                strCharacter = "c" Or strCharacter = "C" Or _
                strCharacter = "d" Or strCharacter = "D" Or _
                strCharacter = "e" Or strCharacter = "E" Or _
                strCharacter = "f" Or strCharacter = "F" Or _
                strCharacter = "g" Or strCharacter = "G" Or _
                strCharacter = "h" Or strCharacter = "H" Or _
                strCharacter = "i" Or strCharacter = "I" Or _
                strCharacter = "j" Or strCharacter = "J" Or _
                strCharacter = "k" Or strCharacter = "K" Or _
                strCharacter = "l" Or strCharacter = "L" Or _
                strCharacter = "m" Or strCharacter = "M" Or _
                strCharacter = "n" Or strCharacter = "N" Or _
                strCharacter = "o" Or strCharacter = "O" Or _
                strCharacter = "p" Or strCharacter = "P" Or _
                strCharacter = "q" Or strCharacter = "Q" Or _
                strCharacter = "r" Or strCharacter = "R" Or _
                strCharacter = "s" Or strCharacter = "S" Or _
                strCharacter = "t" Or strCharacter = "T" Or _
                strCharacter = "u" Or strCharacter = "U" Or _
                strCharacter = "v" Or strCharacter = "V" Or _
                strCharacter = "w" Or strCharacter = "W" Or _
                strCharacter = "x" Or strCharacter = "X" Or _
                strCharacter = "y" Or strCharacter = "Y" Or _
                strCharacter = "z" Or strCharacter = "Z" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function IsValidDrive(ByRef strDrive As String) As Boolean

        Dim bLen As Boolean
        Dim bIsCharacter As Boolean

        '-- Anatomy of a drive: C:\
        '-- Test for characters
        bLen = (Len(strDrive) = 3)
        bIsCharacter = IsCharacter(Left(strDrive, 1))
        ' Exactly three characters are required: a letter, a colon and a backslash. "C:\" passes
        ' and "C:" does not.
        If bLen And bIsCharacter And Left(Right(strDrive, 2), 1) = ":" And Right(strDrive, 1) = "\" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function ConvertDateTime(ByRef strRawDateTime As String, ByRef strYear As String, ByRef strMonth As String, ByRef strDay As String, ByRef strHour As String, ByRef strMinute As String, _
                                    ByRef strSecond As String, ByRef strFileNameSuffix As String) As Boolean

        Dim arrDateTime() As String
        Dim arrDate() As String
        Dim arrTime() As String

        Dim strDate As String = ""
        Dim strTime As String = ""
        Dim strAmPm As String = ""
        Dim intDateTimeLen As Short
        Dim I As Short

        Try
            '-- Split DateTime
            arrDateTime = strRawDateTime.Split(" ")

            '-- Set Date, Time, AmPm strings
            intDateTimeLen = CShort(arrDateTime.GetUpperBound(0))
            ' One space-separated part means date only, two means a 24-hour time, and three means
            ' the third part is AM or PM.
            For I = 0 To intDateTimeLen
                Select Case I
                    Case 0
                        strDate = arrDateTime(0)
                    Case 1
                        strTime = arrDateTime(1)
                        strAmPm = "Military"
                    Case 2
                        strAmPm = arrDateTime(2)
                End Select
            Next

            '-- Seperate Date
            arrDate = strDate.Split("/")

            '-- Seperate Time
            arrTime = strTime.Split(":")

            '-- Return values
            strMonth = Pad0(arrDate(0), 2)
            strDay = Pad0(arrDate(1), 2)
            ' A two-digit year gets "20" in front. Any other length is used as given.
            If Len(arrDate(2)) = 2 Then
                strYear = "20" & arrDate(2)
            Else
                strYear = arrDate(2)
            End If

            If UCase(strAmPm) = "PM" Then
                ' A PM hour below 12 has 12 added, so "4" PM becomes "16" and "12" PM stays "12".
                ' "12" AM becomes "00". Other AM and 24-hour hours are only padded.
                strHour = Pad0(CStr(CShort(arrTime(0)) Mod 12 + 12), 2)
            ElseIf UCase(strAmPm) = "AM" Then
                strHour = Pad0(CStr(CShort(arrTime(0)) Mod 12), 2)
            Else
                strHour = Pad0(arrTime(0), 2)
            End If

            ' A date with no time leaves arrTime with one element, so this index throws and the
            ' function returns False.
            strMinute = Pad0(arrTime(1), 2)
            strSecond = Pad0(arrTime(2), 2)

            '-- Return values
            strFileNameSuffix = strYear & "_" & strMonth & "_" & strDay & "_" & strHour & "_" & strMinute & "_" & strSecond

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function GetFileExtension(ByRef strFilename As String) As String

        Try

            ' Returns the text after the last dot, so "a.b.xml" gives "xml". With no dot, InStrRev
            ' returns 0 and the whole name comes back.
            GetFileExtension = Mid(strFilename, InStrRev(strFilename, ".") + 1)

        Catch ex As Exception

            GetFileExtension = ""

        End Try

    End Function

    Public Sub DeleteFileExtension(ByRef strFilename As String)

        Dim intPosition As Short

        Try
            intPosition = CShort(InStrRev(strFilename, "."))
            ' With no dot the length is -1. Mid then throws, and the name is left unchanged.
            strFilename = Mid(strFilename, 1, intPosition - 1)

        Catch ex As Exception

            Exit Sub

        End Try

    End Sub

    Public Function GetDirectoryPath() As Boolean

    End Function

    Function GetApplicationPath(ByVal ExeName As String) As String

        Dim objReg As New CReg

        GetApplicationPath = objReg.ReadValue(objReg.HKeyLocalMachine, "Software\Microsoft\Windows\CurrentVersion\App Paths\" & ExeName, "", "")

    End Function

    Public Sub DebugMe(ByRef xmlDOM As XmlDocument, Optional ByVal DebugApp As Utilities.DebugApp = Utilities.DebugApp.Notepad, Optional ByVal CustomDebugAppPath As String = "")

        Dim strTempFile As String

        '-- Checl the debugging app type
        Select Case DebugApp
            Case Utilities.DebugApp.CustomDebugApp
                '-- Check to see if the DebugAppPath has been provided
                If CustomDebugAppPath = "" Then Err.Raise(vbObjectError + CUSTOMDEBUGAPPPATHNOTSPECIFIED, My.Application.Info.AssemblyName, "DebugAppPath property not set")
            Case Utilities.DebugApp.InternetExplorer
                '-- IE
                CustomDebugAppPath = GetApplicationPath("iexplore.exe")
            Case Utilities.DebugApp.Notepad
                '-- notepad.exe is compatible with all windows types and should be found in the default windows environment path
                CustomDebugAppPath = "notepad.exe"
            Case Utilities.DebugApp.XMLSpy
                '-- XMLSpy
                CustomDebugAppPath = GetApplicationPath("xmlspy.exe")
        End Select

        '-- Get the temp directory
        strTempFile = Trim(Environ("TMP"))
        If strTempFile = "" Then strTempFile = Trim(Environ("TEMP"))
        If strTempFile = "" Then strTempFile = My.Application.Info.DirectoryPath
        strTempFile = strTempFile & "\" & My.Application.Info.AssemblyName & ".xml"

        '-- Save the file
        xmlDOM.Save(strTempFile)

        Shell(CustomDebugAppPath & " " & strTempFile, AppWinStyle.MaximizedFocus)

    End Sub

    Public Function GetRegistryValue(ByVal hKey As Integer, ByVal KeyName As String, _
            ByVal ValueName As String, Optional ByRef DefaultValue As Object = Nothing) As Object
        Dim lRes As Integer
        Dim phkResult As Integer
        Dim lDataBufSize As Integer
        Dim lValueType As Integer
        Dim sBuf As String
        Dim lBuf As Integer

        Try
            ' The caller's default is the result whenever the key cannot be opened or the value
            ' type is not handled.
            GetRegistryValue = IIf(DefaultValue = Nothing, Nothing, DefaultValue)
            ' A nonzero return from RegOpenKeyEx means the key could not be opened. The function
            ' returns the default without querying.
            If RegOpenKeyEx(hKey, KeyName, 0, KEY_READ, phkResult) Then Exit Function

            ' Determine the byte size required: 
            lDataBufSize = 1024
            Dim byBuf() As Byte = New Byte(lDataBufSize - 1) {}   ' this array will hold the value
            ' The first query uses a 1024-byte buffer. On ERROR_MORE_DATA, lDataBufSize holds the
            ' size actually needed, and the buffer is grown to it for a second query.
            lRes = RegQueryValueEx(phkResult, ValueName, 0, lValueType, byBuf(0), lDataBufSize)
            If lRes = ERROR_MORE_DATA Then
                ' Selected value exceeds 1024 bytes. Increase the buffer size to the returned byte count and try again 
                ReDim byBuf(lDataBufSize - 1)
                lRes = RegQueryValueEx(phkResult, ValueName, 0, lValueType, byBuf(0), lDataBufSize)
            End If

            Select Case lValueType
                Case REG_SZ, REG_EXPAND_SZ
                    ' For string types the reported size includes the terminating null, so one
                    ' byte is dropped. A 6-byte result gives a 5-character string.
                    sBuf = Space(lDataBufSize - 1)   '  lDataBufsize returns the string length + 1 
                    CopyMemory(sBuf, byBuf(0), lDataBufSize - 1)  ' the last character is Chr$(0) 
                    GetRegistryValue = sBuf
                Case REG_BINARY
                    ' Binary data is trimmed to the reported size, so the array length matches the
                    ' stored value rather than the 1024-byte buffer.
                    If lDataBufSize <> byBuf.GetUpperBound(0) + 1 Then ReDim Preserve byBuf(lDataBufSize - 1)
                    GetRegistryValue = byBuf
                Case REG_DWORD
                    CopyMemory(lBuf, byBuf(0), 4)
                    GetRegistryValue = lBuf
                Case REG_MULTI_SZ
                    ' Multi-string data ends with two nulls, so two bytes are dropped. The
                    ' separating nulls between the strings remain in the result.
                    sBuf = Space(lDataBufSize - 2)   ' lDataBufsize returns the string length + 2 
                    '  The last two character are Chr$(0) & Chr$(0) 
                    CopyMemory(sBuf, byBuf(0), lDataBufSize - 2)
                    GetRegistryValue = sBuf
                Case Else
                    ' all other values = we don't know what we are looking for! 
            End Select

            RegCloseKey(phkResult)
        Catch ex As Exception
            ' Any exception returns an empty string instead of the default.
            GetRegistryValue = ""
            If phkResult <> 0 Then RegCloseKey(phkResult)
        End Try

    End Function

    Private Function GetRelativePath(ByRef schemaFilePath As String) As String
        '-- Get the relative path for the expected content model .xsd file
        Dim intBackSlash As Short
        Dim k As Short

        intBackSlash = CountCharactersInString(schemaFilePath, "\")
        GetRelativePath = ""
        ' Gives one "../" for each backslash beyond two. "C:\a\b\c.xsd" has three backslashes and
        ' gives "../". Fewer than three backslashes give an empty string.
        For k = 1 To intBackSlash - 2
            GetRelativePath = GetRelativePath & "../"
        Next

    End Function

    Public Sub CreateFolderForPath(ByVal strPath As String)

        Dim strParentPath As String
        If Directory.Exists(strPath) Then Exit Sub

        ' Recurses on the parent first, so folders are created from the top down. The recursion
        ' stops at the first ancestor that already exists.
        strParentPath = Mid(strPath, 1, InStrRev(strPath, "\") - 1)
        CreateFolderForPath(strParentPath)
        '-- Check if current folder exists
        '-- If it exists we resume recursivity back to the first path folder
        '-- If it doesn't, we proceed creating the next folder in the queue from first FoldetNA to the last FolderNZ
        If Directory.Exists(strPath) Then Exit Sub
        '-- All parent folders have been created,
        '-- let's create the target folder.
        Directory.CreateDirectory(strPath)

    End Sub

    Public Function SaveToRepository(ByVal xmlDOM As XmlDocument, ByVal strRepositoryPath As String, _
                                ByVal strFilename As String, Optional ByVal strExtension As String = ".xml", _
                                Optional ByRef bCreateFolder As Boolean = False) As String

        '-- PUBLIC METHODS: Repository
        '-- Required Input Parameters: 
        '--    - Save path - This path is just a top level path, artbitrarily defined by you in the root directory of your c: drive
        Dim SavePath As String
        Dim newFileName As String

        '-- Local variables
        SavePath = strRepositoryPath
        newFileName = strFilename & strExtension
        SaveToRepository = ""

        '-- Check for existence of Save Path folder, create it if necessary
        If Directory.Exists(strRepositoryPath) Then
            '-- No op
        Else
            ' If the repository folder is missing and bCreateFolder is False, the function returns
            ' an empty string without saving.
            If bCreateFolder = False Then
                '-- Error, Folder not found
                GoTo EH
            Else
                CreateFolderForPath(strRepositoryPath)
            End If
        End If

        CreateFolderForPath(SavePath)

        '-- Save file to disk
        xmlDOM.Save(SavePath & "\" & newFileName)

        '-- Return the full path
        SaveToRepository = SavePath & "\" & newFileName

L0:
        Exit Function
EH:

    End Function

    Public Function ImportSchemas(ByRef strSource As String, ByRef strDriveAndRoot As String, ByRef ErrorStatus As Short, ByRef ErrorMessage As String) As ArrayList

        '-- Variables
        Dim objDOM As New XmlDocument
        Dim objNodeList As XmlNodeList
        Dim objNode As XmlNode
        Dim lngLoopCounter As Short
        Dim lngLoopCounter2 As Short
        ' The list and counter are Static, so they are shared by the recursive calls of one
        ' top-level call. A top-level call starts a new list.
        Static objArrImports As New ArrayList()
        ' Holds the index of the import most recently handed to a recursive call. The loop below
        ' resumes after it. It is zero outside a run, so every way out of a run sets it back.
        Static lngLoop As Short
        Dim strPath As String
        Dim strDupe As Short
        Dim lngFinalLoop As Short
        Dim strNamespaceName As String = ""

        If lngLoop = 0 Then objArrImports = New ArrayList()

        Try
            '-- Load the XML instance document
            objDOM.Load(strSource)
        Catch ex As Exception

            '-- The output from the XSLT is supposed to return a schema for an expected content model
            '-- Supress the error and display a warning in the event the xml file returned from an XSLT is this:
            '-- "unable to determine an expected content model..."
            '-- AKA The Validator returned the error:
            '-- Context: /messages/valid/operation_result/result_msg; Error: Element content is incomplete,
            '-- according to the DTD/Schema. Expected one of: (status_code, field).
            lngLoop = 0
            MessageBox.Show("Imported schema is not a valid schema.", Application.ProductName)
            Exit Function

        End Try

        objNodeList = objDOM.SelectNodes("//*[local-name()='import']")

        For Each objNode In objNodeList

            '-- Loop through attributes looking for the target namespace
            For lngLoopCounter = 0 To objNode.Attributes.Count - 1

                ' A namespace value is only paired with a schemaLocation that comes after it in
                ' attribute order. strNamespaceName is not cleared between import nodes, so an
                ' import without its own namespace reuses the previous import's value.
                If objNode.Attributes.Item(lngLoopCounter).Name = "namespace" Then
                    '' Preserve namespace
                    strNamespaceName = ""
                    If InStrRev(objNode.Attributes.Item(lngLoopCounter).InnerText, "Schema") > 0 Then strNamespaceName = Mid(objNode.Attributes.Item(lngLoopCounter).InnerText, InStrRev(objNode.Attributes.Item(lngLoopCounter).InnerText, "Schema"))
                End If

                If objNode.Attributes.Item(lngLoopCounter).Name = "schemaLocation" Then
                    '-- Get target namespace and schema directory path
                    strPath = Replace(strNamespaceName & Mid(objNode.Attributes.Item(lngLoopCounter).InnerText, InStrRev(objNode.Attributes.Item(lngLoopCounter).InnerText, "/") + 1), "/", "\")
                    strDupe = 0
                    ' Linear duplicate check over everything collected so far, including entries
                    ' from earlier calls, because the list is Static.
                    For lngLoopCounter2 = 1 To objArrImports.Count
                        If objArrImports(lngLoopCounter2 - 1) = strPath Then
                            strDupe = 1
                        End If
                    Next
                    If strDupe = 0 Then
                        objArrImports.Add(strPath)
                    End If

                End If

            Next

        Next

        '-- Keep track of the last call in the recursivity
        '-- thus keeping track of the last FileNA to have been added into the array
        lngFinalLoop = CShort(objArrImports.Count)

        '-- Schema import processing
        '-- Any schema referenced by the consuming schema is checked for
        '-- it's availability in the path created with the prefix of system drive and dbc root
        '-- (the system drive might not always be your C: drive. It is determined here by
        '-- which drive you have booted from.)
        For lngLoopCounter = lngLoop + 1 To lngFinalLoop

            If File.Exists(strDriveAndRoot & UCase(objArrImports(lngLoopCounter - 1))) Then

                '-- Process children schema imports
                lngLoop = lngLoopCounter
                ImportSchemas(strDriveAndRoot & objArrImports(lngLoopCounter - 1), strDriveAndRoot, ErrorStatus, ErrorMessage)
                ImportSchemas = objArrImports
                Exit Function

            Else

                ' Status 8 means an imported schema file was not found under strDriveAndRoot. The
                ' list collected so far is still returned.
                lngLoop = 0
                ErrorStatus = 8
                ErrorMessage = objArrImports(lngLoopCounter - 1) & Environment.NewLine & "Namespaces cannot be returned because the schemas for the instance document are not available."
                ImportSchemas = objArrImports
                Exit Function

                '-- doubt this will ever work as once a error is found, recursivity breaks for good
            End If

        Next

        '-- Recursive flag is switched back for it's original state
        lngLoop = 0

        '-- Set objects to nothing
        objDOM = Nothing
        ' The list is returned only from the early exits above. A call that runs through every
        ' remaining import returns Nothing.
        ImportSchemas = Nothing

    End Function

    Public Function GetSystemDrive() As String

        Dim strDirectory As String
        Dim returnLength As Integer
        Dim systemRoot As String

        'Assign spaces to the string
        strDirectory = Space(255)

        'Get the system directory
        returnLength = GetSystemDirectory(strDirectory, 255)

        'Get the part we want (Hard Drive)
        strDirectory = Left(strDirectory, returnLength)

        'Get the system root
        systemRoot = Mid(strDirectory, 1, 3)

        'Pass the system root to the calling procedure
        GetSystemDrive = systemRoot

    End Function

    Public Function GetMachineUserName() As String

        Dim intTempNum As Integer
        Dim strUserName As String
        Dim strComName As String

        On Error Resume Next

        '-- Get the user name
        strUserName = New String(Chr(0), 255)
        intTempNum = 255
        GetUserName(strUserName, intTempNum)
        strUserName = Left(strUserName, InStr(strUserName, Chr(0)) - 1)

        '-- Get the computer name
        strComName = New String(Chr(0), 255)
        intTempNum = 255
        GetComputerName(strComName, intTempNum)
        strComName = Left(strComName, InStr(1, strComName, Chr(0)) - 1)

        Return strComName & "_" & strUserName

    End Function

End Module
