' Strongly typed access to Support/Messages.resx (the library's message texts).
Namespace Support

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Class Messages

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Support.Messages", GetType(Messages).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property


        Friend Shared ReadOnly Property AdresseWebSite() As String
            Get
                Return ResourceManager.GetString("AdresseWebSite", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Aucune() As String
            Get
                Return ResourceManager.GetString("Aucune", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AucuneLicenceActive() As String
            Get
                Return ResourceManager.GetString("AucuneLicenceActive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErreurImpossibleDActiverLaLicence() As String
            Get
                Return ResourceManager.GetString("ErreurImpossibleDActiverLaLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErreurLeNuméroDeLicenceEstInvalideVeuillezContacterSupportValvobexCa() As String
            Get
                Return ResourceManager.GetString("ErreurLeNuméroDeLicenceEstInvalideVeuillezContacterSupportValvobexCa", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErreurMauvaisNuméroDeLicence() As String
            Get
                Return ResourceManager.GetString("ErreurMauvaisNuméroDeLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Espace() As String
            Get
                Return ResourceManager.GetString("Espace", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Expiration() As String
            Get
                Return ResourceManager.GetString("Expiration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Expirée() As String
            Get
                Return ResourceManager.GetString("Expirée", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImpossibleDInitialiserLeGestionnaireDeLicence() As String
            Get
                Return ResourceManager.GetString("ImpossibleDInitialiserLeGestionnaireDeLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ImpossibleDeCréerLeRépertoirePourEnregistrerLaLicence() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeCréerLeRépertoirePourEnregistrerLaLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property JoursRestantsAvantDeDevoirValiderLaLicenceParInternet() As String
            Get
                Return ResourceManager.GetString("JoursRestantsAvantDeDevoirValiderLaLicenceParInternet", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LeDélaiDeValidationDeLicenceEstExpiréVousDevezVousConnecterÀInternetPourRéactiverLaLicence() As String
            Get
                Return ResourceManager.GetString("LeDélaiDeValidationDeLicenceEstExpiréVousDevezVousConnecterÀInternetPourRéactiverLaLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LeNuméroDeLicenceDoitÊtreDansLeFormatSuivant() As String
            Get
                Return ResourceManager.GetString("LeNuméroDeLicenceDoitÊtreDansLeFormatSuivant", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LeProduitAÉtéEnregistréAvecSuccès() As String
            Get
                Return ResourceManager.GetString("LeProduitAÉtéEnregistréAvecSuccès", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LeTypeDeLicenseEstInvalide() As String
            Get
                Return ResourceManager.GetString("LeTypeDeLicenseEstInvalide", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Perpétuelle() As String
            Get
                Return ResourceManager.GetString("Perpétuelle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Protocole_mailto() As String
            Get
                Return ResourceManager.GetString("Protocole_mailto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UneNouvelleVersionDe0EstDisponible1() As String
            Get
                Return ResourceManager.GetString("UneNouvelleVersionDe0EstDisponible1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VotreLicenceAÉtéDésactivéeVeuillezContacter0() As String
            Get
                Return ResourceManager.GetString("VotreLicenceAÉtéDésactivéeVeuillezContacter0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VotreLicenceAÉtéSuppriméeVeuillezContacter0() As String
            Get
                Return ResourceManager.GetString("VotreLicenceAÉtéSuppriméeVeuillezContacter0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VotreLicenceDÉvaluationEstExpirée() As String
            Get
                Return ResourceManager.GetString("VotreLicenceDÉvaluationEstExpirée", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VotreLicenceDÉvaluationExpireDans0Jour1() As String
            Get
                Return ResourceManager.GetString("VotreLicenceDÉvaluationExpireDans0Jour1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VotreLicenceEstExpirée() As String
            Get
                Return ResourceManager.GetString("VotreLicenceEstExpirée", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VotreLicenceEstInactiveVeuillezContacter0() As String
            Get
                Return ResourceManager.GetString("VotreLicenceEstInactiveVeuillezContacter0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VotreLicenceExpireDans0Jour1() As String
            Get
                Return ResourceManager.GetString("VotreLicenceExpireDans0Jour1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VousDevezSaisirLeNuméroDeLicence() As String
            Get
                Return ResourceManager.GetString("VousDevezSaisirLeNuméroDeLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VousDevezÊtreConnectéÀInternetPourDésactiverVotreLicence() As String
            Get
                Return ResourceManager.GetString("VousDevezÊtreConnectéÀInternetPourDésactiverVotreLicence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VousNAvezPasDeConnexionInternetVotreLicenceNePeutPasÊtreVérifiée() As String
            Get
                Return ResourceManager.GetString("VousNAvezPasDeConnexionInternetVotreLicenceNePeutPasÊtreVérifiée", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WndLicense_PremièreUtilisation() As String
            Get
                Return ResourceManager.GetString("WndLicense_PremièreUtilisation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _1JourRestantAvantDeDevoirValiderLaLicenceParInternet() As String
            Get
                Return ResourceManager.GetString("_1JourRestantAvantDeDevoirValiderLaLicenceParInternet", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ÀProposDe() As String
            Get
                Return ResourceManager.GetString("ÀProposDe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Évaluation0Jour1Restant1() As String
            Get
                Return ResourceManager.GetString("Évaluation0Jour1Restant1", resourceCulture)
            End Get
        End Property

    End Class

End Namespace
