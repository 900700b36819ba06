''' <summary>
''' Tests cLog against a fresh temporary root per test, deleted again in Dispose. The helpers read
''' what a run leaves behind: the log files in today's Log/yyyy/MM/dd folder, parsed as XML, and the
''' paths listed in Log/RecentFiles.xml. The tests cover well-formed output with escaped text, daily
''' mode appending to one file, the recent list capped at nine, and OnCommand splitting a run into a
''' second _OC.xml file.
''' </summary>
Public Class CLogTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the GUID gives every test its own root, and
    ''' Dispose removes it recursively.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "clog-" & Guid.NewGuid.ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Function LogFiles() As String()
        ' The folder is computed from the date at assertion time, so it must match the date cLog
        ' used when it opened the file.
        Dim folder As String = Path.Combine(Root, "Log", Date.Today.ToString("yyyy"), Date.Today.ToString("MM"), Date.Today.ToString("dd"))
        Dim files As String() = Directory.GetFiles(folder)
        ' Directory.GetFiles guarantees no order. Sorting lets the OnCommand test match the recent
        ' list as first file, then _OC file.
        Array.Sort(files)
        Return files
    End Function

    Private Shared Function Parse(ByVal file As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(file)
        Return doc
    End Function

    Private Function Recent() As String()
        ' Entries are compared with paths from Directory.GetFiles, so backslashes are turned into
        ' forward slashes before comparing.
        Return Parse(Path.Combine(Root, "Log", "RecentFiles.xml")).SelectNodes("//File").Cast(Of XmlNode).Select(Function(n) n.InnerText.Replace("\", "/")).ToArray()
    End Function

    <Fact>
    Public Sub LogARunWritesAWellFormedFileAndListsIt()
        Dim log As New cLog(Root)
        Assert.NotNull(log.OpenLog())
        log.WriteToLog("Mod", "Proc", "first")
        log.WriteToLog("Mod", "Proc", "a & b <c>")
        log.Dispose()
        Dim file As String = Assert.Single(LogFiles())
        Dim doc As XmlDocument = Parse(file)
        Assert.Equal("Log:Log", doc.DocumentElement.Name)
        ' The test expects "&" to be written as "and" while "<c>" comes back intact as text, so
        ' the file still parses.
        Assert.Equal({"first", "a and b <c>"}, doc.SelectNodes("//l/d").Cast(Of XmlNode).Select(Function(n) n.InnerText))
        Assert.Equal("Mod", doc.SelectSingleNode("//l/m").InnerText)
        ' OpenLog and Dispose are each expected to leave a marker element, sl and cl, around the
        ' entries.
        Assert.NotNull(doc.SelectSingleNode("//sl"))
        Assert.NotNull(doc.SelectSingleNode("//cl"))
        Assert.Equal({file}, Recent())
    End Sub

    <Fact>
    Public Sub DailyModeAppendsToTheSameFile()
        For i As Integer = 1 To 2
            Dim log As New cLog(Root)
            log.LogFrequency = cLog.FileFrequency.Daily
            log.OpenLog()
            log.WriteToLog("Mod", "Proc", "run " & i)
            log.Dispose()
        Next
        Dim doc As XmlDocument = Parse(Assert.Single(LogFiles()))
        Assert.Equal({"run 1", "run 2"}, doc.SelectNodes("//l/d").Cast(Of XmlNode).Select(Function(n) n.InnerText))
        ' Two runs in daily mode write into one file, so there are two sl markers but only one
        ' recent-list entry.
        Assert.Equal(2, doc.SelectNodes("//sl").Count)
        Assert.Single(Recent())
    End Sub

    <Fact>
    Public Sub RecentListKeepsNineDroppingTheOldest()
        Directory.CreateDirectory(Path.Combine(Root, "Log"))
        ' Seeds a recent list that is already full, with nine entries old1 to old9.
        File.WriteAllText(Path.Combine(Root, "Log", "RecentFiles.xml"),
            "<RecentLogFiles>" & String.Concat(Enumerable.Range(1, 9).Select(Function(i) "<File>old" & i & "</File>")) & "</RecentLogFiles>")
        Dim log As New cLog(Root)
        log.OpenLog()
        log.Dispose()
        Dim names As String() = Recent()
        Assert.Equal(9, names.Length)
        ' After one more run, old1 has been dropped, old2 moves to the front and the new file is
        ' appended last.
        Assert.Equal("old2", names(0))
        Assert.Equal(Assert.Single(LogFiles()), names(8))
    End Sub

    <Fact>
    Public Sub OnCommandStartsANewWellFormedFileInTheLogFolder()
        Dim log As New cLog(Root)
        log.OpenLog()
        log.WriteToLog("Mod", "Proc", "before")
        ' OnCommand is expected to close the current file with its cl marker and continue in a
        ' second file ending _OC.xml. Both files go on the recent list in that order.
        log.OnCommand()
        log.WriteToLog("Mod", "Proc", "after")
        log.CloseLog()
        Dim files As String() = LogFiles()
        Assert.Equal(2, files.Length)
        Dim oc As String = files.Single(Function(f) f.EndsWith("_OC.xml"))
        Dim first As String = files.Single(Function(f) f <> oc)
        Assert.Equal("before", Parse(first).SelectSingleNode("//l/d").InnerText)
        Assert.NotNull(Parse(first).SelectSingleNode("//cl"))
        Dim doc As XmlDocument = Parse(oc)
        Assert.Equal("Log:Log", doc.DocumentElement.Name)
        Assert.Equal("after", doc.SelectSingleNode("//l/d").InnerText)
        Assert.NotNull(doc.SelectSingleNode("//cl"))
        Assert.Equal({first, oc}, Recent())
    End Sub
End Class
