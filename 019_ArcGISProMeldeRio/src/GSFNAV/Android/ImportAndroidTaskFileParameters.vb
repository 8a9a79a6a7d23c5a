' Holds the settings for importing Android data from files already on disk. Photo and audio each
' have an optional source folder, and an empty path turns that import off. The GeoGSF path and the
' photo/audio output path are passed to the base class.
Namespace GSFNAV.Android

    Public Class ImportAndroidTaskFileParameters
        Inherits ImportAndroidTaskParameters

        Sub New(geogsfPath As String,
                Optional photoImportPath As String = "",
                Optional audioImportPath As String = "",
                Optional photoAudioOutputPath As String = "")
            ' The geodatabase path is not forwarded, so the base class keeps its default for it.
            MyBase.New(geogsfPath, photoAudioOutputPath)

            _photoImportPath = photoImportPath
            _audioImportPath = audioImportPath
        End Sub

        Public ReadOnly Property PhotoImportPath As String
            Get
                Return _photoImportPath
            End Get
        End Property

        Public Overrides ReadOnly Property ImportPhoto As Boolean
            Get
                ' VB string comparison treats Nothing as equal to "", so both disable the import.
                ' A path made only of spaces still counts as set.
                Return _photoImportPath <> ""
            End Get
        End Property

        Public ReadOnly Property AudioImportPath As String
            Get
                Return _audioImportPath
            End Get
        End Property

        Public Overrides ReadOnly Property ImportAudio As Boolean
            Get
                Return _audioImportPath <> ""
            End Get
        End Property

        Private _photoImportPath As String
        Private _audioImportPath As String
    End Class

End Namespace
