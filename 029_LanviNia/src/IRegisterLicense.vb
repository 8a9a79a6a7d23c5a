' Defines the contract that license-entry controls implement to perform registration.
Imports LicenseSpring

Namespace LanviNia
Public Interface IRegisterLicense
    Sub RegisterLicense()
End Interface
End Namespace
