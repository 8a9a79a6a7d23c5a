' Three priority levels; High is zero, so the default is High, not None.
Namespace GSFNAV.Windows
Public Enum PriorityValue
    High
    Low
    None
End Enum
End Namespace
