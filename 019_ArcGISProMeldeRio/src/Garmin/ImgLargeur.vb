' Two width choices; Mince is zero, so it is the default.
Namespace Garmin
Public Enum ImgLargeur
    Mince
    Large
End Enum
End Namespace
