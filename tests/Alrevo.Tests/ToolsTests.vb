''' <summary>Files and web helpers (Tools.File, Tools.Web) and the Google Maps menu item.</summary>
Public Class ToolsTests

    <Fact>
    Public Sub FileNamesAndSizes()
        ' With True, FileOnly drops the extension ("dive.db" becomes "dive"), and PathOnly returns
        ' the folder without a trailing slash.
        Assert.Equal({"dive.db", "dive", "/logs"}, {Tools.File.FileOnly("/logs/dive.db"), Tools.File.FileOnly("/logs/dive.db", True), Tools.File.PathOnly("/logs/dive.db")})
        ' A backslash is added only when it is missing, so "Logs\" comes back unchanged.
        Assert.Equal({"Logs\", "Logs\"}, {Tools.File.AddBackSlash("Logs"), Tools.File.AddBackSlash("Logs\")})
        ' Units step by 1024 and show two decimals: 1536/1024 gives 1.50 KB, 1048576 is 1024², and
        ' 500 stays in bytes.
        Assert.Equal({"500.00 B", "1.50 KB", "1.00 MB"}, {Tools.File.FormatFileSize(500), Tools.File.FormatFileSize(1536), Tools.File.FormatFileSize(1048576)})
        Assert.Equal(5L, Tools.File.GetFileSize(WriteFile("size.txt", "12345")))
        ' A missing file raises an exception instead of returning a size.
        Assert.Throws(Of FileNotFoundException)(Sub() Tools.File.GetFileSize(Path.Combine(TempDir, "missing.txt")))
    End Sub

    <Fact>
    Public Sub CompressThenDecompressGivesTheSameBytes()
        ' Repeating the text 500 times makes it redundant enough for the size check below to hold.
        Dim source As String = WriteFile("log.txt", String.Concat(Enumerable.Repeat("Blue Hole 27°34'12""N;", 500)))
        Dim packed As String = Path.Combine(TempDir, "log.gz")
        Dim unpacked As String = Path.Combine(TempDir, "log.out")
        Assert.True(Tools.File.Compress(source, packed))
        Assert.True(New FileInfo(packed).Length < New FileInfo(source).Length)
        Assert.True(Tools.File.Decompress(packed, unpacked))
        Assert.Equal(System.IO.File.ReadAllBytes(source), System.IO.File.ReadAllBytes(unpacked))
        ' Compress and Decompress report a missing source by returning False instead of throwing.
        Assert.False(Tools.File.Compress(Path.Combine(TempDir, "missing"), packed))
        Assert.False(Tools.File.Decompress(Path.Combine(TempDir, "missing"), unpacked))
    End Sub

    <Fact>
    Public Sub EmailPatternAndTheBrowserFallback()
        Assert.All({"diver.one@sea-club.example.com", "a_b@[10.0.0.1]"}, Sub(m) Assert.True(Tools.Web.IsEmail(m)))
        ' The test expects a missing @, a host with no dot, a six-letter top-level domain and a
        ' space to all fail.
        Assert.All({"diver", "diver@host", "diver@club.museum", "di ver@club.com"}, Sub(m) Assert.False(Tools.Web.IsEmail(m)))
        Assert.StartsWith("Your browser could not be started.", MessageOf(Sub() Tools.Web.OpenWebsite("")))
    End Sub

    <Fact>
    Public Sub GoogleMapsMenuHandsTheFixToTheHandheldsMapsApp()
        Using form As frmMain = OpenMainForm()
            Assert.Equal({"Speed Unit", "Distance Unit", "Show in Google Maps"}, form.mnuMenu.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text).ToArray())
            ' Past its first line ShowInGoogleMaps needs the handheld's coredll.dll.
            Dim ex As Exception = Assert.Throws(Of DllNotFoundException)(Sub() form.mnuGoogle.PerformClick())
            ' The stack trace shows the DLL failure came from inside ShowInGoogleMaps and not from
            ' some earlier step of the click.
            Assert.Contains("Converter.Geo.ShowInGoogleMaps", ex.StackTrace)
        End Using
    End Sub

End Class
