''' <summary>
''' Public constants for names and formats.
''' </summary>
Public Class Constants
    ' Formats
    Public Const DATE_FORMAT As String = "yyyy-MM-dd"
    ''' <summary>
    ''' HH is the 24-hour clock, so 2 PM renders as 14, and the date parts are split by spaces
    ''' rather than the hyphens of DATE_FORMAT.
    ''' </summary>
    Public Const TIME_FORMAT As String = "yyyy MM dd HH:mm:ss"

    ' Column header names
    Public Const X_COORD_COLUMN_NAME As String = "X_coord"
    ''' <summary>
    ''' Public Const values are compiled into each assembly that references them, so renaming a
    ''' column takes effect there only after that assembly is rebuilt.
    ''' </summary>
    Public Const Y_COORD_COLUMN_NAME As String = "Y_coord"
    Public Const TIME_COLUMN_NAME As String = "Time_"
    Public Const CMT_COLUMN_NAME As String = "CMT"
    Public Const MACHINE_COLUMN_NAME As String = "Machine"
    Public Const OPERATEUR_COLUMN_NAME As String = "Operateur"
    Public Const FONCTION_COLUMN_NAME As String = "Fonction"
    Public Const SEMAINE_COLUMN_NAME As String = "Semaine"
    Public Const QUART_COLUMN_NAME As String = "Quart"
    Public Const JOUR_COLUMN_NAME As String = "Jour"
    Public Const HEURE_COLUMN_NAME As String = "Heure"
    Public Const INTERVAL_HRS_COLUMN_NAME As String = "Interval_HRS"
    Public Const DEBUT_COLUMN_NAME As String = "Debut"
    Public Const FIN_COLUMN_NAME As String = "Fin"
    Public Const COUCHE_COLUMN_NAME As String = "Couche"
    Public Const DATE_COLUMN_NAME As String = "Date"

    ''' <summary>
    ''' Values keep the case shown, such as DENSITE in capitals beside Speed.
    ''' </summary>
    Public Const SPEED_COLUMN_NAME As String = "Speed"
    Public Const DISTANCE_COLUMN_NAME As String = "Distance"
    Public Const FREQUENCE_COLUMN_NAME As String = "Frequence"
    Public Const RAISON_COLUMN_NAME As String = "Raison"
    Public Const ANGLE_COLUMN_NAME As String = "Angle"
    Public Const DENSITY_COLUMN_NAME As String = "DENSITE"
    Public Const SHAKE_COLUMN_NAME As String = "Shake"
    Public Const SHAKE_COLUMN_COUNT As Integer = 15

    ''' <summary>
    ''' Fonction labels are plain strings; the space and lowercase second word in GPS inactif are
    ''' part of the value.
    ''' </summary>
    Public Const FONCTION_GPS_INACTIF As String = "GPS inactif"
    Public Const FONCTION_PAUSE As String = "Pause"
    Public Const FONCTION_PRODUCTION As String = "Production"
    Public Const FONCTION_TRACTION As String = "Traction"
End Class
