' Extracts a zip archive into a folder with System.IO.Compression.
Imports System.IO.Compression

Namespace Zip
Public Class ZipManager

#Region "Fonctions"
    Public Shared Sub Compress(filePaths As IEnumerable(Of String), zipOutputPath As String)
    End Sub

    Public Shared Sub Decompress(zipPath As String, outputFolder As String)
        Using archive As ZipArchive = ZipFile.OpenRead(zipPath)
            ' Throws if a file being extracted already exists in outputFolder; Using still closes
            ' the archive.
            archive.ExtractToDirectory(outputFolder)
        End Using
    End Sub

#End Region
End Class

End Namespace
