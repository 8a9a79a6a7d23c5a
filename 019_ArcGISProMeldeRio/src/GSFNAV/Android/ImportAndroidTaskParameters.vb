' Stores the settings for an Android import task. An abstract base keeps the GeoGSF file path, the
' photo/audio output path and the geodatabase path, and each subclass decides whether photos and
' audio are imported. The MTP variant takes both flags directly, together with the MtpDrive to
' read from. The file-based variant instead derives the flags from whether its source paths are
' set. Every value is set once in a constructor and then exposed read-only.
Imports ArcGISPro_MeldeRio.MTP

Namespace GSFNAV.Android


    Public Class ImportAndroidTaskMtpParameters
        Inherits ImportAndroidTaskParameters

        Sub New(geogsfPath As String,
                mtpDrive As MtpDrive,
                importPhoto As Boolean,
                importAudio As Boolean,
                Optional photoAudioOutputPath As String = "")
            ' The geodatabase path is not passed on, so it stays at the base default.
            MyBase.New(geogsfPath, photoAudioOutputPath)

            _mtpDrive = mtpDrive
            _importPhoto = importPhoto
            _importAudio = importAudio

        End Sub

        Public ReadOnly Property MtpDrive As MtpDrive
            Get
                Return _mtpDrive
            End Get
        End Property

        Public Overrides ReadOnly Property ImportPhoto As Boolean
            Get
                Return _importPhoto
            End Get
        End Property

        Public Overrides ReadOnly Property ImportAudio As Boolean
            Get
                Return _importAudio
            End Get
        End Property

        Private _mtpDrive As MtpDrive

        Private _importPhoto As Boolean
        Private _importAudio As Boolean

    End Class

    Public MustInherit Class ImportAndroidTaskParameters
        Sub New(geogsfPath As String,
                Optional photoAudioOutputPath As String = "",
                Optional geodatabasePath As String = "")
            _geodatabasePath = geodatabasePath
            _geogsfPath = geogsfPath
            _photoAudioOutputPath = photoAudioOutputPath
        End Sub

        ''' <summary>
        ''' Each source answers these differently. The MTP subclass returns the flags it was built
        ''' with, and the file subclass checks for non-empty source paths.
        ''' </summary>
        Public MustOverride ReadOnly Property ImportPhoto As Boolean
        Public MustOverride ReadOnly Property ImportAudio As Boolean

        Public ReadOnly Property GeodatabasePath As String
            Get
                Return _geodatabasePath
            End Get
        End Property

        ''' <summary>
        ''' This property returns the value given as the geogsfPath constructor argument.
        ''' </summary>
        Public ReadOnly Property GeoValvobexPath As String
            Get
                Return _geogsfPath
            End Get
        End Property

        Public ReadOnly Property PhotoAudioOutputPath As String
            Get
                Return _photoAudioOutputPath
            End Get
        End Property

        Private _geodatabasePath As String
        Private _geogsfPath As String
        Private _photoAudioOutputPath As String
    End Class


End Namespace
