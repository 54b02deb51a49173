''' <summary>
''' 包事件参数
''' </summary>
''' <remarks></remarks>
Public Class PackageEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Counts and name default to zero and empty, but the only constructor always overwrites them.
    ''' </summary>
    Private gFileAllCount As Long = 0L
    Private gFileCurrentCount As Long = 0L
    Private gFileName As String = ""

    ''' <summary>
    ''' Counts arrive as Integer and are widened to the Long fields. current is the running file
    ''' number and all is the total shown alongside it.
    ''' </summary>
    Sub New(ByVal path As String, ByVal current As Integer, ByVal all As Integer)
        gFileAllCount = all
        gFileCurrentCount = current
        gFileName = path
    End Sub

    ''' <summary>
    ''' 文件名
    ''' </summary>
    Public ReadOnly Property FileName As String
        Get
            Return gFileName
        End Get
    End Property

    ''' <summary>
    ''' 当前文件序号
    ''' </summary>
    Public ReadOnly Property FileCurrentCount As Long
        Get
            Return gFileCurrentCount
        End Get
    End Property

    ''' <summary>
    ''' 所有文件总数
    ''' </summary>
    Public ReadOnly Property FileAllCount As Long
        Get
            Return gFileAllCount
        End Get
    End Property
End Class
