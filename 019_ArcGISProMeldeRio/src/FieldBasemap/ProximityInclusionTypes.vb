' Four proximity choices; None is zero, so it is the default.
Namespace FieldBasemap
Public Enum ProximityInclusionTypes
    None
    Proximity
    Inclusion
    Exclusion
End Enum
End Namespace
