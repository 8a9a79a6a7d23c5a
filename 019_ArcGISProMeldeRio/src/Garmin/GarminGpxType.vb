' Three GPX content kinds; an unset value defaults to ActiveTrack, zero.
Namespace Garmin
Public Enum GarminGpxType
    ActiveTrack
    Track
    Waypoint
End Enum
End Namespace
