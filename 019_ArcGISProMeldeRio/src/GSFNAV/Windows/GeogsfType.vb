' Two record kinds: Tracklog is zero and Waypoint is one.
Namespace GSFNAV.Windows
Public Enum GeogsfType
    Tracklog
    Waypoint
End Enum
End Namespace
