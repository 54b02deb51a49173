' Packs a folder tree into one stream and unpacks it again as a flat run of records. Each record
' is a sign byte (1 for a folder, 2 for a file), then a 2-byte little-endian length and the UTF-8
' relative name. A file record then adds a 4-byte length and the file's bytes. Derived classes
' supply Pack, Unpack and the raw file read and write, while PackPath and UnpackPath walk an open
' FileStream given by the caller, add one to FileCurrentCount per file and raise the matching
' progress event.
Imports System.IO
Imports System.Text
Imports System.Math

Friend MustInherit Class PackageBase
    Implements IDisposable

#Region "事件"
    ''' <summary>
    ''' Record sign bytes. UnpackPath stops at a sign of 0 or below, so neither value may be 0.
    ''' </summary>
    Enum BagSign As Byte
        Dir = 1
        File = 2
    End Enum

    ''' <summary>
    ''' 包操作——打包文件发生改变 事件代理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event PackFileChanged(ByVal sender As Object, ByVal e As PackageEventArgs)

    ''' <summary>
    ''' 包操作——解包文件发生改变 事件代理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event UnpackFileChanged(ByVal sender As Object, ByVal e As PackageEventArgs)

#End Region

#Region "变量"
    ''' <summary>
    ''' Incremented once per file by PackPath and UnpackPath. Nothing in this class resets it, so a
    ''' second run keeps counting from the previous total unless it is reset first.
    ''' </summary>
    Protected Property FileCurrentCount As Long
    ''' <summary>
    ''' Passed unchanged into unpack progress events; this class never sets it.
    ''' </summary>
    Protected Property FileAllCount As Long

    ''' <summary>
    ''' Used for names and strings in both directions, so packing and unpacking must agree on it.
    ''' </summary>
    Private MyEnc As Encoding = Encoding.UTF8
#End Region

#Region "公开方法——继承实现"
    ''' <summary>
    ''' 打包文件
    ''' </summary>
    ''' <param name="SourceDir">源文件路径</param>
    ''' <param name="TargetPath">目标文件路径，需要包含扩展名</param>
    ''' <remarks></remarks>
    Public MustOverride Sub Pack(ByVal SourceDir As String, ByVal TargetPath As String)
    ''' <summary>
    ''' 解包文件
    ''' </summary>
    ''' <param name="SourcePath">源文件路径，需要包含扩展名</param>
    ''' <param name="TargetDir">目标文件路径</param>
    ''' <remarks></remarks>
    Public MustOverride Sub Unpack(ByVal SourcePath As String, ByVal TargetDir As String)

#End Region

#Region "私有方法"
    ''' <summary>
    ''' 读文件——获取文件字节数组
    ''' </summary>
    ''' <param name="FilePath">文件路径</param>
    ''' <param name="TheBytes">字节数组值；传址传参</param>
    ''' <remarks></remarks>
    Protected MustOverride Sub ReadFileBytes(ByVal FilePath As String, ByRef TheBytes As Byte())
    ''' <summary>
    ''' 写文件——将文件字节数组写入指定路径的文件中
    ''' </summary>
    ''' <param name="FilePath">文件路径</param>
    ''' <param name="TheBytes">字节数组值；传址传参</param>
    ''' <remarks></remarks>
    Protected MustOverride Sub WriteFileBytes(ByVal FilePath As String, ByRef TheBytes As Byte())

#End Region

#Region "保护方法"

    ''' <summary>
    ''' 读取字符串
    ''' </summary>
    ''' <param name="fs"></param>
    ''' <param name="Pos"></param>
    ''' <param name="Len"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function ReadString(ByVal fs As FileStream, ByVal Pos As Long, ByVal Len As Long) As String
        ' Reads exactly Len bytes at Pos and strips NUL characters, which suits fixed-width fields
        ' padded with zeros. Len 0 gives an empty array and returns "".
        Dim TheBytes As Byte() = New Byte(Len - 1) {}
        fs.Position = Pos
        fs.Read(TheBytes, 0, Len)
        Return MyEnc.GetString(TheBytes).Replace(vbNullChar, "")
    End Function

    ''' <summary>
    ''' 写入字符串
    ''' </summary>
    ''' <param name="fs"></param>
    ''' <param name="Pos"></param>
    ''' <param name="Content"></param>
    ''' <remarks></remarks>
    Protected Sub WriteString(ByVal fs As FileStream, ByVal Pos As Long, ByVal Content As String)
        ' Writes only the encoded bytes, with no length prefix and no padding, so the caller must
        ' know the field width when reading it back with ReadString.
        Dim TheBytes As Byte() = MyEnc.GetBytes(Content)
        fs.Position = Pos
        fs.Write(TheBytes, 0, TheBytes.Length)
    End Sub

    ''' <summary>
    ''' 读取一个数字
    ''' </summary>
    ''' <param name="fs"></param>
    ''' <param name="Pos"></param>
    ''' <param name="Len"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function ReadNumber(ByVal fs As FileStream, ByVal Pos As Long, ByVal Len As Long) As Long
        ' Little-endian: byte i is weighted by 256^i. For example, bytes 52, 18 with Len 2 give 52
        ' + 18*256 = 4660.
        Dim ReadOut As Long = 0L
        fs.Position = Pos

        For i As Long = 0 To Len - 1
            Dim cnum As Integer = fs.ReadByte
            ReadOut += cnum * Pow(256, i)
        Next

        Return ReadOut
    End Function

    ''' <summary>
    ''' 写入一个数字
    ''' </summary>
    ''' <param name="fs"></param>
    ''' <param name="Pos"></param>
    ''' <param name="Len"></param>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Protected Sub WriteNumber(ByVal fs As FileStream, ByVal Pos As Long, ByVal Len As Long, ByVal value As Long)
        ' Little-endian inverse of ReadNumber. For 4660 and Len 2: 4660 Mod 256 = 52 is written,
        ' value becomes 18, then 18 is written. Any part of value beyond Len bytes is dropped.
        fs.Position = Pos
        Dim saveLng As Long
        Dim saveByt As Byte
        For i As Long = 0 To Len - 1
            saveLng = value Mod 256
            saveByt = saveLng   '实测：这样可以截断信息
            fs.WriteByte(saveByt)  '第1个256余数
            value \= 256
        Next
    End Sub

    ''' <summary>
    ''' 将文件夹内所有文件打包到文件流
    ''' </summary>
    ''' <param name="fs"></param>
    ''' <param name="ThePath"></param>
    ''' <param name="LocalPathLen"></param>
    ''' <remarks></remarks>
    Protected Sub PackPath(ByVal fs As FileStream, ByVal ThePath As String, ByVal LocalPathLen As Integer)
        ' Subfolders are written first, each Dir record before its contents, so UnpackPath creates
        ' every folder before any file inside it is written.
        Dim PathList As String() = Directory.GetDirectories(ThePath)
        Dim LocalPath As String
        Dim ByteNames As Byte()
        For i As Integer = 0 To UBound(PathList)
            ' Strips the first LocalPathLen characters. For a root "C:\src" (length 6),
            ' "C:\src\a\b.txt" becomes "\a\b.txt".
            LocalPath = PathList(i).Substring(LocalPathLen, Len(PathList(i)) - LocalPathLen)
            fs.WriteByte(BagSign.Dir)
            ByteNames = MyEnc.GetBytes(LocalPath)
            ' A 2-byte length caps names at 65535 encoded bytes; longer names would be cut by
            ' WriteNumber and break the stream.
            WriteNumber(fs, fs.Position, 2, ByteNames.Length)
            fs.Write(ByteNames, 0, ByteNames.Length)
            PackPath(fs, PathList(i), LocalPathLen)
        Next

        Dim FileList As String() = Directory.GetFiles(ThePath)
        For i As Integer = 0 To UBound(FileList)
            LocalPath = FileList(i).Substring(LocalPathLen, Len(FileList(i)) - LocalPathLen)

            FileCurrentCount += 1L
            Dim e As PackageEventArgs = New PackageEventArgs(LocalPath, FileCurrentCount, FileCurrentCount)
            RaiseEvent PackFileChanged(Me, e)

            fs.WriteByte(BagSign.File)
            ByteNames = MyEnc.GetBytes(LocalPath)
            WriteNumber(fs, fs.Position, 2, ByteNames.Length)
            fs.Write(ByteNames, 0, ByteNames.Length)

            ' ByteNames is reused here to receive the file's contents through the ByRef parameter.
            ReadFileBytes(FileList(i), ByteNames)

            ' A 4-byte length field; content larger than 4294967295 bytes would be truncated in
            ' the header.
            WriteNumber(fs, fs.Position, 4, ByteNames.Length)
            fs.Write(ByteNames, 0, ByteNames.Length)
        Next
    End Sub

    ''' <summary>
    ''' 将文件流重新解压到文件夹
    ''' </summary>
    ''' <param name="fs"></param>
    ''' <param name="ThePath"></param>
    ''' <remarks></remarks>
    Protected Sub UnpackPath(ByVal fs As FileStream, ByVal ThePath As String)
        Dim ByteSign As Integer ' ReadByte gives -1 at the end of the file
        Dim ByteFiles As Byte()

        ' Reads one record per pass. A sign byte other than 1 or 2 but above 0 is skipped and the
        ' next byte is read as a new sign.
        Do
            ByteSign = fs.ReadByte
            Dim ReadL As Long = 0L
            Dim ReadS As String = ""
            Dim ReadN As Long = 0L
            ByteFiles = Nothing

            Select Case ByteSign
                Case BagSign.Dir '2个字节
                    ReadL = ReadNumber(fs, fs.Position, 2)

                    ByteFiles = New Byte(ReadL - 1) {}
                    fs.Read(ByteFiles, 0, ReadL)
                    Dim path As String = ResolveEntryPath(ThePath, MyEnc.GetString(ByteFiles))
                    If Not Directory.Exists(path) Then Directory.CreateDirectory(path)

                Case BagSign.File '2个字节+4个字节
                    ReadL = ReadNumber(fs, fs.Position, 2)
                    ByteFiles = New Byte(ReadL - 1) {}
                    fs.Read(ByteFiles, 0, ReadL)
                    ReadS = MyEnc.GetString(ByteFiles)
                    Dim path As String = ResolveEntryPath(ThePath, ReadS)

                    ' The event is raised before the file's content is read or written.
                    Me.FileCurrentCount += 1
                    Dim e As New PackageEventArgs(ReadS, Me.FileCurrentCount, Me.FileAllCount)
                    RaiseEvent UnpackFileChanged(Me, e)

                    ReadN = ReadNumber(fs, fs.Position, 4)
                    ByteFiles = New Byte(ReadN - 1) {}
                    fs.Read(ByteFiles, 0, ReadN)

                    ' ReadN bytes follow the name; the stream is then positioned at the next sign
                    ' byte.
                    WriteFileBytes(path, ByteFiles)

            End Select
        Loop Until ByteSign <= 0
    End Sub

    ''' <summary>
    ''' Rejects names that hold a volume separator (where it differs from the directory separator) or a ".." segment. When ThePath is not empty, it
    ''' also rejects names whose full path does not begin with ThePath's full path.
    ''' </summary>
    Private Shared Function ResolveEntryPath(ByVal ThePath As String, ByVal EntryName As String) As String
        ' On Windows this rejects names containing ':'. Where the volume separator equals the
        ' directory separator, the check is skipped.
        If Path.VolumeSeparatorChar <> Path.DirectorySeparatorChar AndAlso EntryName.IndexOf(Path.VolumeSeparatorChar) >= 0 Then
            Throw New InvalidDataException("Invalid entry name: " & EntryName)
        End If
        ' Trim also catches segments such as " .. ".
        For Each part As String In EntryName.Split(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            If part.Trim() = ".." Then Throw New InvalidDataException("Invalid entry name: " & EntryName)
        Next
        ' Plain concatenation with no separator added. Names made by PackPath keep the leading
        ' separator when LocalPathLen ends before it, e.g. "C:\out" & "\a\b.txt".
        Dim combined As String = ThePath & EntryName
        ' With an empty ThePath the result is relative to the current directory and only the two
        ' checks above apply.
        If Not String.IsNullOrEmpty(ThePath) Then
            Dim baseFull As String = Path.GetFullPath(ThePath)
            If Not Path.GetFullPath(combined).StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Invalid entry name: " & EntryName)
            End If
        End If
        Return combined
    End Function

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Nothing is released here; the flag only records that Dispose ran.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' 请勿更改此代码。将清理代码放入上面的 Dispose(disposing As Boolean) 中。
        Dispose(True)
        ' Stops the finalizer from running for an object already disposed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
