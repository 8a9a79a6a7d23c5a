' Three import sources; Files is zero, so it is the default.
Namespace VALVOBEXMobile
Public Enum VALVOBEXMobileImportType
    Files
    MTP
    Cloud
End Enum
End Namespace
