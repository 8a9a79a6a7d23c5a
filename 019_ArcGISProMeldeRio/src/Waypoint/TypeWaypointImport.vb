Namespace Waypoint
''' <summary>Where the waypoint files come from (kept in the lastTypeGPSImport setting): local files or the cloud.</summary>
Public Enum TypeWaypointImport
    Local
    Cloud
End Enum
End Namespace
