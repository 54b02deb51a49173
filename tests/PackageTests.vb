''' <summary>
''' Round-trips each packing format through Package.UnPack and checks that the unpacked tree matches
''' the source byte for byte, including an empty directory and an empty file. Each test works in its
''' own fresh temp directory, where MakeTree builds the source tree. AssertSameTree compares
''' directory lists, then file lists, relative to each root, and only then compares contents. Event
''' handlers are attached only around the call under test and removed in Finally. Further tests feed
''' UnPack a plain text file, hand-built packages and a truncated package, checking the exact
''' exception type and message.
''' </summary>
Public Class PackageTests
    Private Shared Function NewTempDir() As String
        ' The GUID in "N" format is 32 hex digits without dashes, so each test gets its own
        ' directory and runs never collide.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "veltalix-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' a.txt, sub/b.txt, sub/inner/c.bin (200,000 random bytes), empty/ and an empty file
    Private Shared Function MakeTree(ByVal dir As String) As String
        Dim source As String = Path.Combine(dir, "src")
        Directory.CreateDirectory(Path.Combine(source, "sub", "inner"))
        Directory.CreateDirectory(Path.Combine(source, "empty"))
        File.WriteAllText(Path.Combine(source, "a.txt"), "hello")
        File.WriteAllText(Path.Combine(source, "sub", "b.txt"), "second file")
        ' The upper bound 199999 gives 200,000 bytes, and the fixed seed 1 makes the content
        ' identical on every run.
        Dim binary(199999) As Byte
        Call New Random(1).NextBytes(binary)
        File.WriteAllBytes(Path.Combine(source, "sub", "inner", "c.bin"), binary)
        File.WriteAllBytes(Path.Combine(source, "zero.dat"), New Byte() {})
        Return source
    End Function

    ' The files of MakeTree's tree, as the events name them.
    Private Shared ReadOnly TreeFiles As String() = {"a.txt", Path.Combine("sub", "b.txt"), Path.Combine("sub", "inner", "c.bin"), "zero.dat"}

    Private Shared Sub AssertSameTree(ByVal expected As String, ByVal actual As String)
        ' Substring(root.Length) keeps the leading separator, so "/tmp/x/src/sub/b.txt" becomes
        ' "/sub/b.txt". The sorted lists then compare equal across roots, and a name can be
        ' appended straight to either root to read its file.
        Dim relative = Function(root As String, items As String()) items.Select(Function(p) p.Substring(root.Length)).OrderBy(Function(p) p).ToArray()
        ' Directories are compared separately because the empty directory holds no files and would
        ' otherwise go unchecked.
        Assert.Equal(relative(expected, Directory.GetDirectories(expected, "*", SearchOption.AllDirectories)), relative(actual, Directory.GetDirectories(actual, "*", SearchOption.AllDirectories)))
        Dim files As String() = relative(expected, Directory.GetFiles(expected, "*", SearchOption.AllDirectories))
        Assert.Equal(files, relative(actual, Directory.GetFiles(actual, "*", SearchOption.AllDirectories)))
        For Each name As String In files
            Assert.Equal(File.ReadAllBytes(expected & name), File.ReadAllBytes(actual & name))
        Next
    End Sub

    ' A package of the given version: the header, then one file entry with the given name.
    Private Shared Function HandMadePackage(ByVal dir As String, ByVal version As String, ByVal entryName As String) As String
        ' The header is 32 zero-filled bytes, with "lpf" at offset 0 and the version text at
        ' offset 8.
        Dim header(31) As Byte
        Text.Encoding.UTF8.GetBytes("lpf").CopyTo(header, 0)
        Text.Encoding.UTF8.GetBytes(version).CopyTo(header, 8)
        Dim name As Byte() = Text.Encoding.UTF8.GetBytes(entryName)
        Dim content As Byte() = Text.Encoding.UTF8.GetBytes("evil")
        Dim package As New List(Of Byte)(header)
        ' After the header comes one byte 2 and then a two-byte name length, with the length in
        ' the first byte. Next are the UTF-8 name, a four-byte content length and the four content
        ' bytes; CByte limits both lengths to 255.
        package.Add(2)
        package.AddRange(New Byte() {CByte(name.Length), 0})
        package.AddRange(name)
        package.AddRange(New Byte() {CByte(content.Length), 0, 0, 0})
        package.AddRange(content)
        Dim file As String = Path.Combine(dir, "hand.lpf")
        IO.File.WriteAllBytes(file, package.ToArray())
        Return file
    End Function

    <Fact>
    Public Sub UnPack_RefusesFileThatIsNoPackage()
        Dim dir As String = NewTempDir()
        Dim source As String = Path.Combine(dir, "note.txt")
        File.WriteAllText(source, "just some text, no package header")
        Dim target As String = Path.Combine(dir, "out")
        ' xUnit's Assert.Throws matches the exact type, so a derived exception type would fail
        ' this test.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Package.UnPack(source, target))
        Assert.Equal("The file is not a standard Talvalia package file.", ex.Message)
        ' The header check must fail before the target directory is created.
        Assert.False(Directory.Exists(target))
    End Sub

    <Fact>
    Public Sub Pack_V1_ThenUnPack_GivesBackTheTree()
        Dim dir As String = NewTempDir()
        Dim source As String = MakeTree(dir)
        Package.Pack_V1(source, Path.Combine(dir, "p.lpf"))
        Package.UnPack(Path.Combine(dir, "p.lpf"), Path.Combine(dir, "out"))
        AssertSameTree(source, Path.Combine(dir, "out"))
    End Sub

    <Fact>
    Public Sub Pack_V1_1_ThenUnPack_GivesBackTheTreeAndReportsEachFile()
        Dim dir As String = NewTempDir()
        Dim source As String = MakeTree(dir)
        Dim events As New List(Of PackageEventArgs)
        Dim handler As Package.UnpackFileChangedEventHandler = Sub(sender, e) events.Add(e)
        ' The package is built before the handler is attached, so only unpack events are recorded.
        Package.Pack_V1_1(source, Path.Combine(dir, "p.lpf"))
        AddHandler Package.UnpackFileChanged, handler
        Try
            Package.UnPack(Path.Combine(dir, "p.lpf"), Path.Combine(dir, "out"))
        Finally
            RemoveHandler Package.UnpackFileChanged, handler
        End Try
        AssertSameTree(source, Path.Combine(dir, "out"))
        ' Names are sorted ordinally before comparing, so the test does not depend on the order of
        ' unpacking; the empty zero.dat must still be reported.
        Assert.Equal(TreeFiles, events.Select(Function(e) e.FileName).OrderBy(Function(n) n, StringComparer.Ordinal))
        ' The running count is not sorted and must climb 1 to 4 in event order. The total is 4
        ' because only the four files count, not the directories sub, inner or empty.
        Assert.Equal(New Long() {1, 2, 3, 4}, events.Select(Function(e) e.FileCurrentCount))
        Assert.All(events, Sub(e) Assert.Equal(4L, e.FileAllCount))
    End Sub

    <Fact>
    Public Sub Pack_V2_ThenUnPack_GivesBackTheTreeAndReportsEachFile()
        Dim dir As String = NewTempDir()
        Dim source As String = MakeTree(dir)
        Dim names As New List(Of String)
        Dim handler As Package.PackFileChangedEventHandler = Sub(sender, e) names.Add(e.FileName)
        ' Only pack events are recorded here; the later UnPack runs with no test handler attached.
        AddHandler Package.PackFileChanged, handler
        Try
            Package.Pack_V2(source, Path.Combine(dir, "p.lpf"))
        Finally
            RemoveHandler Package.PackFileChanged, handler
        End Try
        Package.UnPack(Path.Combine(dir, "p.lpf"), Path.Combine(dir, "out"))
        AssertSameTree(source, Path.Combine(dir, "out"))
        Assert.Equal(TreeFiles, names.OrderBy(Function(n) n, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub UnPack_RefusesBrokenPackages()
        Dim dir As String = NewTempDir()
        Dim target As String = Path.Combine(dir, "out")

        ' The magic is valid, but the version is one UnPack must reject with this exact message.
        Dim unknown As Exception = Assert.Throws(Of Exception)(Sub() Package.UnPack(HandMadePackage(dir, "9.99", "a.txt"), target))
        Assert.Equal("The version of file is not supported.", unknown.Message)

        Dim packed As String = Path.Combine(dir, "p.lpf")
        Package.Pack_V1_1(MakeTree(dir), packed)
        Dim bytes As Byte() = File.ReadAllBytes(packed)
        ' Dropping the last 10 bytes cuts off the tail of the final entry's data, so UnPack must
        ' notice the short content and report corruption.
        File.WriteAllBytes(packed, bytes.Take(bytes.Length - 10).ToArray())
        Dim cut As Exception = Assert.Throws(Of Exception)(Sub() Package.UnPack(packed, target))
        Assert.Equal("The file has been corrupted.", cut.Message)

        ' The name "../evil.txt" would resolve to dir, one level above target. UnPack must throw
        ' InvalidDataException, and the next check confirms that nothing was written there.
        Assert.Throws(Of InvalidDataException)(Sub() Package.UnPack(HandMadePackage(dir, "1.00", "../evil.txt"), target))
        Assert.False(File.Exists(Path.Combine(dir, "evil.txt")))
    End Sub
End Class
