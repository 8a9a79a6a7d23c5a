''' <summary>
''' File helpers of the wrapper: paths for the temporary files of the tiling steps.
''' </summary>
Public Class File

    ''' <summary>
    ''' Returns a path in the system temp folder, with the given extension (".vrt", ".mbtiles"),
    ''' where no file exists yet. The file is not created.
    ''' </summary>
    Public Shared Function GetUniqueTempFile(extension As String) As String
        Dim path As String
        Do
            path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
        Loop While IO.File.Exists(path) OrElse IO.Directory.Exists(path)
        Return path
    End Function

End Class
