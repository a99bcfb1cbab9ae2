''' <summary>
''' File and folder operations. An IO failure is rethrown as DataAccessException naming what the
''' caller describes.
''' </summary>
Friend Class FileUtil

    ''' <summary>
    ''' Not routed through Run: File.Exists answers False rather than throwing for a bad path or a
    ''' denied folder, so no DataAccessException comes from here.
    ''' </summary>
    Friend Shared Function FileExists(path As String, description As String) As Boolean
        Return File.Exists(path)
    End Function

    Friend Shared Function FolderExists(path As String, description As String) As Boolean
        Return Directory.Exists(path)
    End Function

    Friend Shared Sub CreateFolder(path As String, description As String)
        Run(description, Sub() Directory.CreateDirectory(path))
    End Sub

    Friend Shared Sub CopyFile(source As String, destination As String, description As String)
        ' The True argument lets an existing destination file be overwritten.
        Run(description, Sub() File.Copy(source, destination, True))
    End Sub

    Friend Shared Sub DeleteFile(path As String, description As String)
        Run(description, Sub() File.Delete(path))
    End Sub

    Friend Shared Sub DeleteFolder(path As String, description As String)
        ' Recursive: the folder goes with everything in it.
        Run(description, Sub() Directory.Delete(path, True))
    End Sub

    Friend Shared Function ReadFile(path As String, description As String) As String
        Dim text As String = Nothing
        ' When the read fails, Run throws, so a returned value always comes from a completed read.
        Run(description, Sub() text = File.ReadAllText(path, System.Text.Encoding.UTF8))
        Return text
    End Function

    ''' <summary>
    ''' The path itself when nothing is there, else the first free one with a number appended.
    ''' </summary>
    Friend Shared Function SetFolderNameBango(path As String) As String
        ' Example: when "C:\work\out" exists as a folder or a file, "C:\work\out1" is tried, then
        ' "out2", and so on. The number is appended with no separator.
        Dim candidate As String = path
        Dim bango As Integer = 1
        While Directory.Exists(candidate) OrElse File.Exists(candidate)
            candidate = path & bango.ToString
            bango += 1
        End While
        Return candidate
    End Function

    Private Shared Sub Run(description As String, action As Action)
        Try
            action()
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Throw New DataAccessException(description & "にアクセスできません。" & ex.Message)
        End Try
    End Sub
End Class
