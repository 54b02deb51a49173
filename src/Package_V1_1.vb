Imports System.IO

''' <summary>
''' Version 1.01 adds a file count at header offset 16 and, after the entries, a zero byte followed
''' by "End", while file bytes are still copied unchanged.
''' </summary>
Friend Class Package_V1_1
    Inherits PackageBase
    '新版打包类
    Public Overrides Sub Pack(ByVal SourceDir As String, ByVal TargetPath As String)
        If Not SourceDir.EndsWith(Path.DirectorySeparatorChar) Then SourceDir += Path.DirectorySeparatorChar
        Using fs As System.IO.FileStream = File.Open(TargetPath, FileMode.Create, FileAccess.Write) 'When creating files, set to lock the file.
            WriteString(fs, 0, "lpf") '写文件头标记
            WriteString(fs, 8, "1.01") '写文件版本
            fs.Position = 32 '预留头空间
            FileCurrentCount = 0 '预先将该值归零，遍历目录时自动递增
            PackPath(fs, SourceDir, SourceDir.Length) '只打包目录中的内容, 排除根目录路径
            ' The marker and keyword go after the last entry, so PackPath must finish first;
            ' Unpack later checks the final three bytes for "End".
            fs.WriteByte(0) '写文件中止标记
            WriteString(fs, fs.Position, "End") '写结尾关键字
            ' The count is written last, after traversal has finished incrementing
            ' FileCurrentCount, by seeking back into header bytes 16 to 19.
            WriteNumber(fs, 16, 4, FileCurrentCount) '写文件数目
            fs.Flush()
        End Using
    End Sub
    Protected Overrides Sub ReadFileBytes(ByVal FilePath As String, ByRef TheBytes As Byte())
        Using fs As Stream = File.Open(FilePath, FileMode.Open, FileAccess.Read)
            ReDim TheBytes(fs.Length - 1)
            fs.Position = 0
            fs.Read(TheBytes, 0, fs.Length)
            fs.Close()
        End Using
    End Sub
    '解包
    Public Overrides Sub Unpack(ByVal SourcePath As String, ByVal TargetDir As String)
        If Not TargetDir.EndsWith(Path.DirectorySeparatorChar) Then TargetDir += Path.DirectorySeparatorChar
        Using fs As System.IO.FileStream = File.Open(SourcePath, FileMode.Open, FileAccess.Read)
            If ReadString(fs, 0, 8) <> "lpf" Then Throw New Exception("The file is not a standard Talvalia package file.")
            If ReadString(fs, 8, 8) <> "1.01" Then Throw New Exception("The version of file is not ""V1.01"".")
            ' A file cut short loses its final "End" and fails here before any directory or file
            ' is created.
            If ReadString(fs, fs.Length - 3, 3) <> "End" Then Throw New Exception("The file has been corrupted.")
            ' FileAllCount gets the total that Pack wrote, and FileCurrentCount is reset below so
            ' a reused instance counts from zero.
            FileAllCount = ReadNumber(fs, 16, 4)
            fs.Position = 32 '跳过包头
            If Not Directory.Exists(TargetDir) Then Directory.CreateDirectory(TargetDir) '建立顶层目标文件夹
            FileCurrentCount = 0
            UnpackPath(fs, TargetDir)
        End Using
    End Sub
    Protected Overrides Sub WriteFileBytes(ByVal FilePath As String, ByRef TheBytes As Byte())
        Using fs As Stream = File.Open(FilePath, FileMode.Create, FileAccess.Write) 'When creating files, set to lock the file.
            fs.Write(TheBytes, 0, TheBytes.Length)
            fs.Flush()
            fs.Close()
        End Using
    End Sub
End Class
