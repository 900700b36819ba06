''' <summary>
''' Tests Utilities helpers for saving XML, backing up files, turning a date-time string into a
''' file-name suffix, and collecting schema imports. Each test works in its own temporary folder,
''' which Dispose deletes. Several paths are built by appending "\", the form these helpers take and
''' return.
''' </summary>
Public Class UtilitiesTests
    Implements IDisposable

    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "utilities-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Sub WriteSchema(ByVal name As String, ByVal ParamArray schemaImports As String())
        ' Writes a minimal XSD containing one xs:import for each attribute string given.
        File.WriteAllText(Path.Combine(Root, name), "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
            String.Concat(schemaImports.Select(Function(i) "<xs:import " & i & "/>")) & "</xs:schema>")
    End Sub

    <Fact>
    Public Sub SaveToRepositorySavesUnderTheGivenName()
        Dim doc As New XmlDocument
        doc.LoadXml("<a>1</a>")
        Assert.Equal(Root & "\doc.xml", Utilities.SaveToRepository(doc, Root, "doc"))
        Assert.Contains("<a>1</a>", File.ReadAllText(Path.Combine(Root, "doc.xml")))
        ' A folder that does not exist gives "" rather than an exception.
        Assert.Equal("", Utilities.SaveToRepository(doc, Path.Combine(Root, "none"), "doc"))
    End Sub

    <Fact>
    Public Sub BackupFile2CopiesToAStampedNameWithTheSameExtension()
        Dim original As String = Path.Combine(Root, "data.txt")
        File.WriteAllText(original, "x")
        Dim backup As String = "", status As Short = -1, message As String = ""
        ' Status and message come back by reference. The message serves as the failure text if the
        ' call returns False.
        Assert.True(Utilities.BackupFile2(original, "", "", "", original, "", "", "", backup, status, message), message)
        ' The backup goes in the same folder as data_yyyy_MM_dd_ followed by a time part, and
        ' keeps the original extension.
        Assert.StartsWith(Path.Combine(Root, "data_" & Date.Today.ToString("yyyy_MM_dd") & "_"), backup)
        Assert.EndsWith(".txt", backup)
        Assert.Equal("x", File.ReadAllText(backup))
    End Sub

    <Fact>
    Public Sub ConvertDateTimeGivesTwentyFourHourSuffixes()
        Dim suffix As String = ""
        ' The suffix is always 24-hour and zero-padded. For example, 12:05 PM stays 12, 12:05 AM
        ' becomes 00, 4:05 PM becomes 16, and the year 26 with 1/2 becomes 2026_01_02.
        For Each c As String() In {({"12/16/2026 12:05:07 PM", "2026_12_16_12_05_07"}), ({"12/16/2026 12:05:07 AM", "2026_12_16_00_05_07"}),
                                   ({"1/2/26 4:05:07 PM", "2026_01_02_16_05_07"}), ({"12/16/2026 13:05:07", "2026_12_16_13_05_07"})}
            Assert.True(Utilities.ConvertDateTime(c(0), "", "", "", "", "", "", suffix))
            Assert.Equal(c(1), suffix)
        Next
        ' A date without a time fails the conversion.
        Assert.False(Utilities.ConvertDateTime("12/16/2026", "", "", "", "", "", "", suffix))
    End Sub

    <Fact>
    Public Sub ImportSchemasStartsEachTopLevelCallAnew()
        ' Upper-case names: the existence check upper-cases each import's path.
        WriteSchema("one.xsd", "namespace=""urn:a"" schemaLocation=""A.XSD""")
        WriteSchema("A.XSD", "namespace=""urn:a"" schemaLocation=""http://x/MISSING.XSD""")
        WriteSchema("two.xsd", "namespace=""urn:b"" schemaLocation=""B.XSD""")
        WriteSchema("B.XSD")
        Dim status As Short = 0, message As String = ""
        ' one.xsd imports A.XSD, which imports a URL. The list holds bare file names, so
        ' MISSING.XSD is taken from that URL, and the import that cannot be found sets status 8.
        Dim first As ArrayList = Utilities.ImportSchemas(Root & "\one.xsd", Root & "\", status, message)
        Assert.Equal(8S, status)
        Assert.Equal({"A.XSD", "MISSING.XSD"}, first.Cast(Of String))
        status = 0
        ' The second top-level call lists only B.XSD and returns status 0. The names found by the
        ' first call are not carried over.
        Dim second As ArrayList = Utilities.ImportSchemas(Root & "\two.xsd", Root & "\", status, message)
        Assert.Equal(0S, status)
        Assert.Equal({"B.XSD"}, second.Cast(Of String))
    End Sub
End Class
