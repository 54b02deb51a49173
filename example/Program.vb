' Usage: Pack_V1 DIR FILE | Pack_V1_1 DIR FILE | Pack_V2 DIR FILE | UnPack FILE DIR
Module Program
    Function Main(ByVal args As String()) As Integer
        ' Both pack and unpack progress go to ShowFile, which prints each file as its name
        ' followed by the current count over the total, for example "a.txt 1/4".
        AddHandler Package.PackFileChanged, AddressOf ShowFile
        AddHandler Package.UnpackFileChanged, AddressOf ShowFile
        Try
            ' With no arguments, args(0) throws as well, so a missing command ends in the Catch
            ' like any other failure: the message is printed and the exit code is 1.
            Select Case args(0)
                Case "Pack_V1" : Package.Pack_V1(args(1), args(2))
                Case "Pack_V1_1" : Package.Pack_V1_1(args(1), args(2))
                Case "Pack_V2" : Package.Pack_V2(args(1), args(2))
                Case "UnPack" : Package.UnPack(args(1), args(2))
                Case Else : Throw New ArgumentException("Unknown command: " & args(0))
            End Select
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function

    Private Sub ShowFile(ByVal sender As Object, ByVal e As PackageEventArgs)
        Console.WriteLine(e.FileName & " " & e.FileCurrentCount & "/" & e.FileAllCount)
    End Sub
End Module
