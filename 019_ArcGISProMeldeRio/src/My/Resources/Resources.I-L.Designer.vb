Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    Partial Friend Module Resources

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_shp_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_shp_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_shp_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_shp_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_tatuk_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_tatuk_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_tatuk_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_tatuk_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_wms_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_wms_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_wms_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_wms_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDeCouchesVALVOBEXMobile() As String
            Get
                Return ResourceManager.GetString("ImportationDeCouchesVALVOBEXMobile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDeLaCoucheGSFNAV() As String
            Get
                Return ResourceManager.GetString("ImportationDeLaCoucheGSFNAV", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDesDonnéesDAccéléromètre() As String
            Get
                Return ResourceManager.GetString("ImportationDesDonnéesDAccéléromètre", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDesDonnéesGPX() As String
            Get
                Return ResourceManager.GetString("ImportationDesDonnéesGPX", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDesDonnéesValvobexLog() As String
            Get
                Return ResourceManager.GetString("ImportationDesDonnéesValvobexLog", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDesPhotos() As String
            Get
                Return ResourceManager.GetString("ImportationDesPhotos", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDesTracésDeMachinesProvenantDuCloudOuDeFichiersEnFormatGeogsfGsflogdbGpx() As String
            Get
                Return ResourceManager.GetString("ImportationDesTracésDeMachinesProvenantDuCloudOuDeFichiersEnFormatGeogsfGsflogdbGpx", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDesWaypointsDeMachinesProvenantDuCloudOuDeFichiersEnFormatGeogsfLogkgOuGpx() As String
            Get
                Return ResourceManager.GetString("ImportationDesWaypointsDeMachinesProvenantDuCloudOuDeFichiersEnFormatGeogsfLogkgOuGpx", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDeTracés() As String
            Get
                Return ResourceManager.GetString("ImportationDeTracés", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDeWaypoints() As String
            Get
                Return ResourceManager.GetString("ImportationDeWaypoints", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDuFichierCSV() As String
            Get
                Return ResourceManager.GetString("ImportationDuFichierCSV", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImportationDuFichierGeogsf() As String
            Get
                Return ResourceManager.GetString("ImportationDuFichierGeogsf", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImporterCoucheGSFNAVAndroid() As String
            Get
                Return ResourceManager.GetString("ImporterCoucheGSFNAVAndroid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImporterCouchesVALVOBEXMobile() As String
            Get
                Return ResourceManager.GetString("ImporterCouchesVALVOBEXMobile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImporterDansLaCoucheGlobale() As String
            Get
                Return ResourceManager.GetString("ImporterDansLaCoucheGlobale", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImporterGPX() As String
            Get
                Return ResourceManager.GetString("ImporterGPX", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImporterLesEnregistrementsAudio() As String
            Get
                Return ResourceManager.GetString("ImporterLesEnregistrementsAudio", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImporterLesFichiersGeogsfEtEnregistrerLeRésultatDansUneCouche() As String
            Get
                Return ResourceManager.GetString("ImporterLesFichiersGeogsfEtEnregistrerLeRésultatDansUneCouche", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImporterLesGéométriesContenuesDansUnOuPlusieursFichiersGPXDansUneCoucheDePointsLignesOuPolygones() As String
            Get
                Return ResourceManager.GetString("ImporterLesGéométriesContenuesDansUnOuPlusieursFichiersGPXDansUneCoucheDePointsLignesOuP" & _
                        "olygones", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImporterLesPhotos() As String
            Get
                Return ResourceManager.GetString("ImporterLesPhotos", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDAccéderAuDossierSurLeCloud() As String
            Get
                Return ResourceManager.GetString("ImpossibleDAccéderAuDossierSurLeCloud", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeCréerLeFichierDeSortie() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeCréerLeFichierDeSortie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeDécompresserLArchive0() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeDécompresserLArchive0", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeListerLesAppareilsMTP() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeListerLesAppareilsMTP", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeListerLesFichiersSurLeCloud() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeListerLesFichiersSurLeCloud", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeRemplacerLeFichierExistant() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeRemplacerLeFichierExistant", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeSeConnecterAuCloud() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeSeConnecterAuCloud", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeSeConnecterAuCloudAvecLeFichierDeConfigurationSpécifié() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeSeConnecterAuCloudAvecLeFichierDeConfigurationSpécifié", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeSeConnecterAuGPS() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeSeConnecterAuGPS", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeSeConnecterAuPortail() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeSeConnecterAuPortail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeSeConnecterAuPortailAvecLUsagerEtLeMotDePasseSpécifiés() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeSeConnecterAuPortailAvecLUsagerEtLeMotDePasseSpécifiés", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeSeConnecterAuServiceWMSLeServiceEstPeutÊtreTemporairementIndisponibleSinonVérifiezVotreConnectionInternet() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeSeConnecterAuServiceWMSLeServiceEstPeutÊtreTemporairementIndisponibleSinonVérifi" & _
                        "ezVotreConnectionInternet", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTéléverserLeFichierVersLeCloud() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTéléverserLeFichierVersLeCloud", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeChamp0DansLaCouche1() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeChamp0DansLaCouche1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeChampGéométrieDansLeFichierGeoVALVOBEX() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeChampGéométrieDansLeFichierGeoVALVOBEX", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeDossierSuivant() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeDossierSuivant", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeFichier() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeFichier", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeFichier0DansLeDossier1() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeFichier0DansLeDossier1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeFichierAccelerometerSpécifié() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeFichierAccelerometerSpécifié", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeFichierGeogsf() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeFichierGeogsf", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeFichierGeogsfSpécifié() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeFichierGeogsfSpécifié", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeFichierSuivant() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeFichierSuivant", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeLecteurSélectionné() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeLecteurSélectionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLEmplacementDuRésultatSpécifié() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLEmplacementDuRésultatSpécifié", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLEmplacementSpécifiéPourLesCopiesLocales() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLEmplacementSpécifiéPourLesCopiesLocales", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeRépertoire0SurLAppareil() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeRépertoire0SurLAppareil", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLeRépertoirePourLeRésultat() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLeRépertoirePourLeRésultat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverLesFichiersSuivants() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverLesFichiersSuivants", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDeTrouverToutesLesCouchesSélectionnées() As String
            Get
                Return ResourceManager.GetString("ImpossibleDeTrouverToutesLesCouchesSélectionnées", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDObtenirLeFichierSurLAppareilVeuillezRedémarrerLAppareilAndroidEtEssayerDeNouveau() As String
            Get
                Return ResourceManager.GetString("ImpossibleDObtenirLeFichierSurLAppareilVeuillezRedémarrerLAppareilAndroidEtEssayerDeNouveau" & _
                        "", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ImpossibleDOuvrirLeFichierAdm() As String
            Get
                Return ResourceManager.GetString("ImpossibleDOuvrirLeFichierAdm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Inactif() As String
            Get
                Return ResourceManager.GetString("Inactif", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Inclusion() As String
            Get
                Return ResourceManager.GetString("Inclusion", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Inconnu() As String
            Get
                Return ResourceManager.GetString("Inconnu", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property IndiceDHumiditéTopographique() As String
            Get
                Return ResourceManager.GetString("IndiceDHumiditéTopographique", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property InterfaceInteractivePermettantDAfficherLaSuperficieDesPolygonesEtLaLongueurDesLignesDUneOuPlusieursCouches() As String
            Get
                Return ResourceManager.GetString("InterfaceInteractivePermettantDAfficherLaSuperficieDesPolygonesEtLaLongueurDesLignesDUneOu" & _
                        "PlusieursCouches", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property InterGéométrie() As String
            Get
                Return ResourceManager.GetString("InterGéométrie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property intersect_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("intersect_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property intersect_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("intersect_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property InterventionsForestières() As String
            Get
                Return ResourceManager.GetString("InterventionsForestières", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property IntraGéométrie() As String
            Get
                Return ResourceManager.GetString("IntraGéométrie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property InventaireÉcoforestier() As String
            Get
                Return ResourceManager.GetString("InventaireÉcoforestier", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property ips_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ips_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Itération() As String
            Get
                Return ResourceManager.GetString("Itération", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaConversionDeRasterVersPolygoneNAPasFonctionné() As String
            Get
                Return ResourceManager.GetString("LaConversionDeRasterVersPolygoneNAPasFonctionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCopieDesEntitésNAPasFonctionné() As String
            Get
                Return ResourceManager.GetString("LaCopieDesEntitésNAPasFonctionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCouche0CommenceParUnCaractèreInvalide() As String
            Get
                Return ResourceManager.GetString("LaCouche0CommenceParUnCaractèreInvalide", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCouche0EtLaCouche1NOntPasLesMêmePropriétésZMImpossibleDeTransférerDesEntitésDUneCoucheÀLAutre() As String
            Get
                Return ResourceManager.GetString("LaCouche0EtLaCouche1NOntPasLesMêmePropriétésZMImpossibleDeTransférerDesEntitésDUneCoucheÀLA" & _
                        "utre", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCouche0SeraRemplacéeParLaCoucheGabaritDeGSFNAV() As String
            Get
                Return ResourceManager.GetString("LaCouche0SeraRemplacéeParLaCoucheGabaritDeGSFNAV", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCoucheDEntréeNePossèdePasDeValeurMImpossibleDÉcrireUneValeurMDeLeChampsSélectionné() As String
            Get
                Return ResourceManager.GetString("LaCoucheDEntréeNePossèdePasDeValeurMImpossibleDÉcrireUneValeurMDeLeChampsSélectionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCoucheDEntréeNePossèdePasDeValeurZImpossibleDÉcrireUneValeurZDeLeChampsSélectionné() As String
            Get
                Return ResourceManager.GetString("LaCoucheDEntréeNePossèdePasDeValeurZImpossibleDÉcrireUneValeurZDeLeChampsSélectionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCoucheNePeutPasÊtreCrééeÀLaRacineVeuillezSpécifiezUnCheminPourLaCoucheContenantAuMoinsUnDossier() As String
            Get
                Return ResourceManager.GetString("LaCoucheNePeutPasÊtreCrééeÀLaRacineVeuillezSpécifiezUnCheminPourLaCoucheContenantAuMoinsUnDo" & _
                        "ssier", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCoucheSélectionnéeNeContientAucunChampsDeSuperficieOuDePérimètre() As String
            Get
                Return ResourceManager.GetString("LaCoucheSélectionnéeNeContientAucunChampsDeSuperficieOuDePérimètre", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCoucheXNaAucunÉlémentDeSélectionné() As String
            Get
                Return ResourceManager.GetString("LaCoucheXNaAucunÉlémentDeSélectionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCoucheXPossèdeUneSymbologieRéférantÀUnChampYQuiNexistePas() As String
            Get
                Return ResourceManager.GetString("LaCoucheXPossèdeUneSymbologieRéférantÀUnChampYQuiNexistePas", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCréationDeLaCouche0ÀLEmplacementSuivant1NAPasFonctionné() As String
            Get
                Return ResourceManager.GetString("LaCréationDeLaCouche0ÀLEmplacementSuivant1NAPasFonctionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCréationDeLaCoucheTemporaire0NAPasFonctionné() As String
            Get
                Return ResourceManager.GetString("LaCréationDeLaCoucheTemporaire0NAPasFonctionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCréationDeLaGDBTemporaireNAPasFonctionné() As String
            Get
                Return ResourceManager.GetString("LaCréationDeLaGDBTemporaireNAPasFonctionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaCréationDeLaGéodatabaseTemporaireNAPasFonctionné() As String
            Get
                Return ResourceManager.GetString("LaCréationDeLaGéodatabaseTemporaireNAPasFonctionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaDateDeDébutDoitÊtreAvantLaDateDeFin() As String
            Get
                Return ResourceManager.GetString("LaDateDeDébutDoitÊtreAvantLaDateDeFin", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaDateDesDonnéesÀTéléchargerEstPlusAncienneQueLaDateDuDernierPointDansLaCoucheSélectionnéeLesDonnéesPrédatantLe0NeSerontPasTraitéesContinuer() As String
            Get
                Return ResourceManager.GetString("LaDateDesDonnéesÀTéléchargerEstPlusAncienneQueLaDateDuDernierPointDansLaCoucheSélectionnéeL" & _
                        "esDonnéesPrédatantLe0NeSerontPasTraitéesContinuer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaGéométrieDesCouchesSélectionnéesNontPasLaMêmePropriétéZ() As String
            Get
                Return ResourceManager.GetString("LaGéométrieDesCouchesSélectionnéesNontPasLaMêmePropriétéZ", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LAjoutDeLaCouleurNAPasFonctionné0() As String
            Get
                Return ResourceManager.GetString("LAjoutDeLaCouleurNAPasFonctionné0", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LAjoutDesAttributsNAPasFonctionné() As String
            Get
                Return ResourceManager.GetString("LAjoutDesAttributsNAPasFonctionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LAjoutDesChampsDansLaCouche0NAPasFonctionné1() As String
            Get
                Return ResourceManager.GetString("LAjoutDesChampsDansLaCouche0NAPasFonctionné1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LAjoutDesChampsNAPasFonctionné() As String
            Get
                Return ResourceManager.GetString("LAjoutDesChampsNAPasFonctionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LAjoutDesEntitésNAPasFonctionné() As String
            Get
                Return ResourceManager.GetString("LAjoutDesEntitésNAPasFonctionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LAjoutDesEntitésNAPasFonctionnéDansLesCouchesSuivantes0() As String
            Get
                Return ResourceManager.GetString("LAjoutDesEntitésNAPasFonctionnéDansLesCouchesSuivantes0", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaListeDeCouchesÀExporterEstVide() As String
            Get
                Return ResourceManager.GetString("LaListeDeCouchesÀExporterEstVide", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaModificationDuRasterNAPasFonctionné() As String
            Get
                Return ResourceManager.GetString("LaModificationDuRasterNAPasFonctionné", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Large() As String
            Get
                Return ResourceManager.GetString("Large", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Largeur() As String
            Get
                Return ResourceManager.GetString("Largeur", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LargeurDeBandeÀExclure() As String
            Get
                Return ResourceManager.GetString("LargeurDeBandeÀExclure", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaSélectionSurLaCoucheSuivanteNAPasFonctionné0() As String
            Get
                Return ResourceManager.GetString("LaSélectionSurLaCoucheSuivanteNAPasFonctionné0", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaSuperficieMaximumDoitÊtreSupérieureÀ0() As String
            Get
                Return ResourceManager.GetString("LaSuperficieMaximumDoitÊtreSupérieureÀ0", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaSuperficieMinimumDoitÊtreInférieureÀLaSuperficieMaximum() As String
            Get
                Return ResourceManager.GetString("LaSuperficieMinimumDoitÊtreInférieureÀLaSuperficieMaximum", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaSuperficieMinimumDoitÊtreSupérieureÀ0() As String
            Get
                Return ResourceManager.GetString("LaSuperficieMinimumDoitÊtreSupérieureÀ0", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LaSuppressionDesChampsDeLaCouche0NAPasFonctionné1() As String
            Get
                Return ResourceManager.GetString("LaSuppressionDesChampsDeLaCouche0NAPasFonctionné1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property layer_delete_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("layer_delete_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property layer_delete_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("layer_delete_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property layer_extent_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("layer_extent_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property layer_hidden_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("layer_hidden_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property layer_hidden_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("layer_hidden_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property layer_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("layer_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property layer_new_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("layer_new_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property layer_new_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("layer_new_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property layer_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("layer_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeDossierSélectionnéContientDéjàDesFichiers() As String
            Get
                Return ResourceManager.GetString("LeDossierSélectionnéContientDéjàDesFichiers", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeDossierTemporaireSélectionnéNExistePasImpossibleDeContinuer() As String
            Get
                Return ResourceManager.GetString("LeDossierTemporaireSélectionnéNExistePasImpossibleDeContinuer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFichier0NeContientPasDeDonnéesValvobexLog() As String
            Get
                Return ResourceManager.GetString("LeFichier0NeContientPasDeDonnéesValvobexLog", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFichierGeogsfEstInvalide() As String
            Get
                Return ResourceManager.GetString("LeFichierGeogsfEstInvalide", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFichierGeogsfEstVide() As String
            Get
                Return ResourceManager.GetString("LeFichierGeogsfEstVide", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFondDeCarteSuivantVaÊtreSuppriméContinuer() As String
            Get
                Return ResourceManager.GetString("LeFondDeCarteSuivantVaÊtreSuppriméContinuer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFormatDuFichierAccelerometerEstInvalide() As String
            Get
                Return ResourceManager.GetString("LeFormatDuFichierAccelerometerEstInvalide", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFormatDuFichierAdmEstIncompatible() As String
            Get
                Return ResourceManager.GetString("LeFormatDuFichierAdmEstIncompatible", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFormatDuFichierDeConfigurationCloudEstInvalide() As String
            Get
                Return ResourceManager.GetString("LeFormatDuFichierDeConfigurationCloudEstInvalide", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFormatDuFichierDeParamètresCloudEstInvalide() As String
            Get
                Return ResourceManager.GetString("LeFormatDuFichierDeParamètresCloudEstInvalide", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFormatDuFichierGeogsfEstIncompatible() As String
            Get
                Return ResourceManager.GetString("LeFormatDuFichierGeogsfEstIncompatible", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFormatDuFichierGeogsfEstIncompatibleImpossibleDeTrouverLaTableTracklog() As String
            Get
                Return ResourceManager.GetString("LeFormatDuFichierGeogsfEstIncompatibleImpossibleDeTrouverLaTableTracklog", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFormatDuFichierGeogsfEstIncompatibleImpossibleDeTrouverLaTableWaypoint() As String
            Get
                Return ResourceManager.GetString("LeFormatDuFichierGeogsfEstIncompatibleImpossibleDeTrouverLaTableWaypoint", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeFormatDuFichierNEstPasSupporté() As String
            Get
                Return ResourceManager.GetString("LeFormatDuFichierNEstPasSupporté", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property legend_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("legend_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeGeogsfNeProvientPasDUnePlateFormeAndroidChoisirUnAutreGeogsf() As String
            Get
                Return ResourceManager.GetString("LeGeogsfNeProvientPasDUnePlateFormeAndroidChoisirUnAutreGeogsf", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeModeÉditionDuProjetEstDésactivé() As String
            Get
                Return ResourceManager.GetString("LeModeÉditionDuProjetEstDésactivé", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeModeHautePrécisionAugmenteLeTempsDeCréationEtLaTailleDuRésultat() As String
            Get
                Return ResourceManager.GetString("LeModeHautePrécisionAugmenteLeTempsDeCréationEtLaTailleDuRésultat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeModeSélectionManuelleDeLEspaceDeTravailNEstPasCompatibleAvecMeldeRioPro() As String
            Get
                Return ResourceManager.GetString("LeModeSélectionManuelleDeLEspaceDeTravailNEstPasCompatibleAvecMeldeRioPro", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LEmplacementDesRésultatsNePeutPasÊtreVideChoisirUnAutreEmplacement() As String
            Get
                Return ResourceManager.GetString("LEmplacementDesRésultatsNePeutPasÊtreVideChoisirUnAutreEmplacement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LEmplacementDesRésultatsNExistePasChoisirUnAutreEmplacement() As String
            Get
                Return ResourceManager.GetString("LEmplacementDesRésultatsNExistePasChoisirUnAutreEmplacement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeNombreDeTuilesDépasseLaLimiteMaximum() As String
            Get
                Return ResourceManager.GetString("LeNombreDeTuilesDépasseLaLimiteMaximum", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property LeNomDeChamp0EstUnNomDeChampRéservéVeuillezChangerLeNomDeCeChampPourContinuer() As String
            Get
                Return ResourceManager.GetString("LeNomDeChamp0EstUnNomDeChampRéservéVeuillezChangerLeNomDeCeChampPourContinuer", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
