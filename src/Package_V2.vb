Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Version 2.00 uses the same 32-byte header layout as 1.00, but it Deflate-compresses each file's
''' bytes when packing and inflates them when unpacking, through the two byte hooks.
''' </summary>
Friend Class Package_V2
    Inherits PackageBase
    Public Overrides Sub Pack(ByVal SourceDir As String, ByVal TargetPath As String)
        If Not SourceDir.EndsWith(Path.DirectorySeparatorChar) Then SourceDir += Path.DirectorySeparatorChar
        Using fs As System.IO.FileStream = File.Open(TargetPath, FileMode.Create, FileAccess.Write) 'when creating files, set to lock the file
            WriteString(fs, 0, "lpf") '写文件头标记
            WriteString(fs, 8, "2.00") '写文件版本
            fs.Position = 32 '预留头空间
            PackPath(fs, SourceDir, SourceDir.Length) '只打包目录中的内容, 排除根目录路径
            fs.Flush()
        End Using
    End Sub

    Protected Overrides Sub ReadFileBytes(ByVal FilePath As String, ByRef TheBytes As Byte())
        Using ms As New MemoryStream
            ' leaveOpen is True so ms survives the Close below; closing the DeflateStream flushes
            ' its last compressed block, so ms.Length is final only after that call.
            Using DefStream As New DeflateStream(ms, CompressionMode.Compress, True)
                Dim fs As FileStream = File.Open(FilePath, FileMode.Open, FileAccess.Read)
                Dim b(fs.Length - 1) As Byte
                fs.Read(b, 0, b.Length)
                DefStream.Write(b, 0, b.Length) '写压缩文件信息
                DefStream.Flush()
                DefStream.Close()
                ' TheBytes is sized to the compressed length, and ms is rewound because the writes
                ' left its position at the end.
                ReDim TheBytes(ms.Length - 1)
                ms.Position = 0
                ms.Read(TheBytes, 0, ms.Length) '写入数组
                fs.Close()
            End Using
            ms.Close()
        End Using
    End Sub

    Public Overrides Sub Unpack(ByVal SourcePath As String, ByVal TargetDir As String)
        If Not TargetDir.EndsWith(Path.DirectorySeparatorChar) Then TargetDir += Path.DirectorySeparatorChar
        Using fs As System.IO.FileStream = File.Open(SourcePath, FileMode.Open, FileAccess.Read)
            If ReadString(fs, 0, 8) <> "lpf" Then Throw New Exception("The file is not a standard Talvalia package file.")
            If ReadString(fs, 8, 8) <> "2.00" Then Throw New Exception("The version of file is not ""V2.00"".")
            fs.Position = 32 '跳过包头
            If Not Directory.Exists(TargetDir) Then Directory.CreateDirectory(TargetDir) '建立顶层目标文件夹
            UnpackPath(fs, TargetDir)
        End Using
    End Sub
    Protected Overrides Sub WriteFileBytes(ByVal FilePath As String, ByRef TheBytes As Byte())
        Using ms As New MemoryStream
            ' The stored bytes are copied into memory and rewound so the DeflateStream reads them
            ' from the start.
            ms.Write(TheBytes, 0, TheBytes.Length) '将字节数组加入流
            ms.Position = 0
            ' Without leaveOpen, this DeflateStream also disposes ms when it is disposed.
            Using DefStream As New DeflateStream(ms, CompressionMode.Decompress)
                Using fs As Stream = File.Open(FilePath, FileMode.Create, FileAccess.Write) 'When creating files, set to lock the file.
                Dim BV As Integer
                ' ReadByte returns -1 at the end of the inflated data, which ends the loop; every
                ' other value is one output byte.
                Do
                    BV = DefStream.ReadByte
                    If BV >= 0 Then fs.WriteByte(BV)
                Loop While BV >= 0
                fs.Flush()
                fs.Close()
                End Using
            End Using
            ms.Close()
        End Using
    End Sub
End Class
