''' <remarks>Class consist of methods similar to that of VB</remarks>
Public Class clsMyVB
    ''' <summary>
    ''' Units accepted by DateDiff.
    ''' </summary>
    Public Enum enuDateDiffInterval
        MilliSecond = 0
        Second = 1
        Minute = 2
        Hour = 3
    End Enum
    ''' <summary>
    ''' Substring throws when Length is negative or longer than the string, and also when str is
    ''' Nothing. Each case returns "", so Left("abc", 5) gives "" and not "abc".
    ''' </summary>
    Public Shared Function Left(ByVal str As Object, ByVal Length As Integer) As String
        Try
            Return str.ToString.Substring(0, Length)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Shared Function Right(ByVal str As Object, ByVal Length As Integer) As String
        'Returns the rightmost text of a string.
        Try
            ' The start index is the length minus Length. For example, Right("hello", 2) is
            ' Substring(3), which gives "lo". A Length that is too long returns "".
            Return str.ToString.Substring(str.Length - Length)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Overloads Shared Function Mid(ByVal str As String, ByVal Start As Integer, Optional ByVal Length As Integer = -1) As String
        'Returns a substring from the string.
        '... substring of the source string, beginning at Start(which is 1-based), and
        '... having length Length. If Length is omitted or exceeds string end, the
        '... returned string includes the rest of the source string.
        Try
            If Length < 0 Then
                Return str.ToString.Substring(Start - 1)
            ElseIf Length = 0 Then
                Return ""
            Else 'Length>0
                ' Worked example: Mid("abcdef", 3, 10) clamps Length to 6 - 3 + 1 = 4 and returns
                ' "cdef". A Start below 1 throws and returns "".
                If Length > str.Length - Start + 1 Then Length = str.Length - Start + 1
                Return str.ToString.Substring(Start - 1, Length)
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The character count is converted to String on return. A Nothing argument throws.
    ''' </summary>
    Public Shared Function Len(ByVal str As String) As String
        Return str.Length
    End Function
    ''' <summary>
    ''' A Nothing argument throws; the same holds for UCase.
    ''' </summary>
    Public Shared Function LCase(ByVal str As Object) As String
        Return str.ToString.ToLower
    End Function
    Public Shared Function UCase(ByVal str As Object) As String
        Return str.ToString.ToUpper
    End Function
    Public Shared Function InStr(ByVal strLookIn As Object, ByVal strLookFor As Object) As Integer
        Try
            ' IndexOf returns -1 when nothing is found, so adding 1 gives the 0 "not found" result
            ' and a 1-based position otherwise. For example, InStr("abc", "c") returns 3.
            Return strLookIn.ToString.IndexOf(strLookFor.ToString) + 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Shared Function InStr(ByVal Start As Integer, ByVal strLookIn As Object, ByVal strLookFor As Object) As Integer
        Try
            ' Start is 1-based. A Start beyond the string length plus one throws and returns 0.
            Return strLookIn.ToString.IndexOf(strLookFor.ToString, Start - 1) + 1
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Shared Function InStrRev(ByVal strLookIn As Object, ByVal strLookFor As Object, Optional ByVal Start As Integer = -1) As Integer
        'Syntax: InStrRev(string, stringcheck[, start])
        'Parameter - Description
        Try
            If Start > 0 Then
                'string - Required. String expression to be searched
                'stringcheck - Required. String expression to search for
                'start - Optional. Numeric expression that sets the starting position for each search. If omitted, -1 is used, which means that the search begins at the last character position.
                Return strLookIn.ToString.LastIndexOf(strLookFor.ToString, Start - 1) + 1
            Else
                ' Searches from the end and returns a 1-based position. InStrRev("abcabc", "b")
                ' returns 5.
                Return strLookIn.ToString.LastIndexOf(strLookFor.ToString) + 1
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' A Count of 0 replaces every match from Start onward. A positive Count counts words, not
    ''' matches: each word that contains Find has all its matches replaced and counts once. For
    ''' example, Replace("aa aa aa", "a", "b", 1, 2) returns "bb bb aa".
    ''' </summary>
    Public Shared Function Replace(ByVal Expression As String, ByVal Find As String, ByVal Replacement As String, Optional ByVal Start As Integer = 1, Optional ByVal Count As Integer = 0) As String
        Try
            If Count < 0 Then Count = 0
            Replace = Expression 'Initialize
            If Count = 0 Then
                If Start <= 1 Then
                    Replace = Expression.Replace(Find, Replacement)
                Else
                    Start -= 1
                    ' The first Start - 1 characters are kept unchanged. For example, with Start 3
                    ' the first two characters are not searched.
                    Replace = Expression.Substring(0, Start)
                    Replace &= Expression.Substring(Start).Replace(Find, Replacement)
                End If
            Else 'Count > 0
                Dim CountDone As Integer = 0
                If Start <= 1 Then
                    Dim arrWords() As String = Expression.Split(" ")
                    Dim arrIndex As Integer
                    For arrIndex = arrWords.GetLowerBound(0) To arrWords.Length - 1
                        If arrWords(arrIndex).IndexOf(Find) > -1 Then
                            arrWords(arrIndex) = arrWords(arrIndex).Replace(Find, Replacement)
                            CountDone += 1
                            If CountDone >= Count Then Exit For
                        End If
                    Next
                    Replace = String.Join(" ", arrWords)
                Else
                    Start -= 1
                    CountDone = 0
                    Dim arrString(1) As String
                    arrString(0) = Expression.Substring(0, Start) 'Left part
                    arrString(1) = Expression.Substring(Start) 'Right part
                    ' Split() with no separator splits on any whitespace, and the words are joined
                    ' back with single spaces.
                    Dim arrWords() As String = arrString(1).Split()
                    Dim arrIndex As Integer
                    For arrIndex = arrWords.GetLowerBound(0) To arrWords.Length - 1
                        If arrWords(arrIndex).IndexOf(Find) > -1 Then
                            arrWords(arrIndex) = arrWords(arrIndex).Replace(Find, Replacement)
                            CountDone += 1
                            If CountDone >= Count Then Exit For
                        End If
                    Next
                    arrString(1) = String.Join(" ", arrWords)
                    Replace = String.Join("", arrString)
                End If
            End If
        Catch ex As Exception
            ' Any exception, such as a Start past the end, returns the input unchanged.
            Replace = Expression 'Return parameter string if error
        End Try
    End Function
    ''' <summary>
    ''' Both parts are evaluated by the caller before the call and are returned untyped.
    ''' </summary>
    Public Shared Function IIF(ByVal Expression, ByVal TruePart, ByVal FalsePart)
        If CBool(Expression) Then
            Return TruePart
        Else
            Return FalsePart
        End If
    End Function
    ''' <summary>
    ''' Only whole numbers that fit Int32 pass, so "1.5" and "3000000000" return False.
    ''' </summary>
    Public Shared Function IsNumeric(ByVal value As String) As Boolean
        Try
            Int32.Parse(value)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public Shared Function Trim(ByVal Expression As String) As String
        If Expression Is Nothing Then
            Return ""
        End If
        Return Expression.Trim()
    End Function

    Public Shared Function LTrim(ByVal Expression As String) As String
        ' A Nothing argument throws here and in RTrim, unlike Trim.
        Return Expression.TrimStart
    End Function

    Public Shared Function RTrim(ByVal Expression As String) As String
        Return Expression.TrimEnd
    End Function
    Public Shared Function IsDate(ByVal Expression) As Boolean
        Try
            ' Parsing follows the current culture.
            Date.Parse(Expression)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Date1 minus Date2, rounded by Math.Round to the nearest even value on a tie. For example,
    ''' 150 seconds in Minute is 2.5 and becomes 2. Returns -1 when either value cannot be parsed.
    ''' </summary>
    Public Shared Function DateDiff(ByVal interval As enuDateDiffInterval, ByVal Date1 As Object, ByVal Date2 As Object) As Long
        'Syntax: DateDiff(DateInterval interval, DateTime Date1, DateTime Date2)
        Dim lngRet As Long = -1
        Try
            Date1 = Date.Parse(Date1)
            Date2 = Date.Parse(Date2)
            Dim diff As TimeSpan = Date1.Subtract(Date2)
            Select Case interval
                Case enuDateDiffInterval.MilliSecond : lngRet = Math.Round(diff.TotalMilliseconds)
                Case enuDateDiffInterval.Second : lngRet = Math.Round(diff.TotalSeconds)
                Case enuDateDiffInterval.Minute : lngRet = Math.Round(diff.TotalMinutes)
                Case enuDateDiffInterval.Hour : lngRet = Math.Round(diff.TotalHours)
            End Select
        Catch ex As Exception
            Return -1
        End Try
        Return lngRet
    End Function

    ''' <summary>
    ''' With UseShellExecute False the path must name an executable. The exit code is returned only
    ''' when bWait is True; otherwise the result is 0. On an error, a message box is shown and 0 is
    ''' returned.
    ''' </summary>
    Public Shared Function Shell(ByVal strFilePath As String, Optional ByVal WindowStyle As ProcessWindowStyle = ProcessWindowStyle.Normal, Optional ByVal bWait As Boolean = False, _
    Optional ByVal arguments As String = "") As Integer

        Shell = 0

        Try
            Dim stinfo As ProcessStartInfo = New ProcessStartInfo(strFilePath)
            stinfo.WindowStyle = WindowStyle
            stinfo.UseShellExecute = False
            stinfo.Arguments = arguments
            Dim myProcess As Process = Process.Start(stinfo)
            If bWait = True Then
                myProcess.WaitForExit()
                Shell = myProcess.ExitCode
            End If
            myProcess.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName)
            Return 0
        End Try

        Return Shell
    End Function
End Class
