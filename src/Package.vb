''' <summary>
''' Packs a directory into one package file through one of three format classes, and unpacks such a
''' file by reading its header to choose the matching class. Each call creates a short-lived format
''' instance inside Using and hooks its two progress events to private shared handlers. Those
''' handlers re-raise the events as the shared events declared here, so callers subscribe once on
''' Package whatever format is used.
''' </summary>
Public Class Package
    Public Shared Event PackFileChanged(ByVal sender As Object, ByVal e As PackageEventArgs) '打包文件进度状态改变时发生
    Public Shared Event UnpackFileChanged(ByVal sender As Object, ByVal e As PackageEventArgs) ' 解包文件进度状态改变时发生
    '创建打包文件
    '<param name="SourceDir">源目录</param>
    '<param name="TargetPath">目标路径</param>
    Public Shared Sub Pack_V1(ByVal SourceDir As String, ByVal TargetPath As String)
        Using pg As New Package_V1
            AddHandler pg.PackFileChanged, AddressOf Pg_PackFileChanged
            AddHandler pg.UnpackFileChanged, AddressOf Pg_UnpackFileChanged
            pg.Pack(SourceDir, TargetPath)
        End Using
    End Sub
    '创建打包文件
    '<param name="SourceDir">源目录</param>
    '<param name="TargetPath">目标路径</param>
    Public Shared Sub Pack_V1_1(ByVal SourceDir As String, ByVal TargetPath As String)
        Using pg As New Package_V1_1
            AddHandler pg.PackFileChanged, AddressOf Pg_PackFileChanged
            AddHandler pg.UnpackFileChanged, AddressOf Pg_UnpackFileChanged
            pg.Pack(SourceDir, TargetPath)
        End Using
    End Sub
    '创建打包文件
    '<param name="SourceDir">源目录</param>
    '<param name="TargetPath">目标路径</param>
    Public Shared Sub Pack_V2(ByVal SourceDir As String, ByVal TargetPath As String)
        Using pg As New Package_V2
            AddHandler pg.PackFileChanged, AddressOf Pg_PackFileChanged
            AddHandler pg.UnpackFileChanged, AddressOf Pg_UnpackFileChanged
            pg.Pack(SourceDir, TargetPath)
        End Using
    End Sub
    '解包文件
    '<param name="SourcePath">源文件路径</param>
    '<param name="TargetDir ">目标目录</param>
    Public Shared Sub UnPack(ByVal SourcePath As String, ByVal TargetDir As String)
        Dim PackageType As String = ""
        Dim PackageVer As String = ""
        ' The stream is opened only to read the two header tags, and it is closed before the
        ' chosen format class reopens the same path.
        Using fs As System.IO.FileStream = System.IO.File.Open(SourcePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            PackageType = ReadString(fs, 0, 8)
            PackageVer = ReadString(fs, 8, 8)
        End Using
        ' The type tag is tested before the version, so a file that is not a package fails with
        ' this message rather than the version one.
        If PackageType <> "lpf" Then Throw New Exception("The file is not a standard Talvalia package file.")
        ' For example, a version field holding "1.01" followed by four zero bytes reads as "1.01"
        ' once nulls are removed, and it selects Package_V1_1, which checks both tags again
        ' itself.
        Select Case PackageVer
            Case "1.00"
                Using pg As New Package_V1
                    AddHandler pg.PackFileChanged, AddressOf Pg_PackFileChanged
                    AddHandler pg.UnpackFileChanged, AddressOf Pg_UnpackFileChanged
                    pg.Unpack(SourcePath, TargetDir)
                End Using
            Case "1.01"
                Using pg As New Package_V1_1
                    AddHandler pg.PackFileChanged, AddressOf Pg_PackFileChanged
                    AddHandler pg.UnpackFileChanged, AddressOf Pg_UnpackFileChanged
                    pg.Unpack(SourcePath, TargetDir)
                End Using
            Case "2.00"
                Using pg As New Package_V2
                    AddHandler pg.PackFileChanged, AddressOf Pg_PackFileChanged
                    AddHandler pg.UnpackFileChanged, AddressOf Pg_UnpackFileChanged
                    pg.Unpack(SourcePath, TargetDir)
                End Using
            Case Else
                Throw New Exception("The version of file is not supported.")
        End Select
    End Sub
    ''' <summary>
    ''' The sender passed on is the format instance that raised the event, not Package.
    ''' </summary>
    Private Shared Sub Pg_PackFileChanged(ByVal sender As Object, ByVal e As PackageEventArgs)
        RaiseEvent PackFileChanged(sender, e)
    End Sub

    Private Shared Sub Pg_UnpackFileChanged(ByVal sender As Object, ByVal e As PackageEventArgs)
        RaiseEvent UnpackFileChanged(sender, e)
    End Sub

    Private Shared Function ReadString(ByVal fs As System.IO.FileStream, ByVal Pos As Long, ByVal Len As Long) As String
        ' VB array bounds are inclusive, so Len - 1 gives exactly Len bytes; Len 8 yields indices
        ' 0 to 7.
        Dim buffer(Len - 1) As Byte
        fs.Position = Pos
        fs.Read(buffer, 0, Len)
        ' Zero padding is dropped, so text shorter than its 8-byte slot still compares equal to
        ' the plain string.
        Return System.Text.Encoding.UTF8.GetString(buffer).Replace(vbNullChar, "") '消除空字符
    End Function
End Class
