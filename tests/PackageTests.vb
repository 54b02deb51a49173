Public Class PackageTests
    Private Shared Function NewTempDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "veltalix-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub UnPack_RefusesFileThatIsNoPackage()
        Dim dir As String = NewTempDir()
        Dim source As String = Path.Combine(dir, "note.txt")
        File.WriteAllText(source, "just some text, no package header")
        Dim target As String = Path.Combine(dir, "out")
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() Package.UnPack(source, target))
        Assert.Equal("The file is not a standard Talvalia package file.", ex.Message)
        Assert.False(Directory.Exists(target))
    End Sub
End Class
