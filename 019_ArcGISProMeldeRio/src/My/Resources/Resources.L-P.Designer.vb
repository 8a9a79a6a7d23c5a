Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    Partial Friend Module Resources

        Friend ReadOnly Property LeNomDesCouchesSuivantesContiennentDesCaractèresInvalidesEllesSerontRenomméeCommeSuitContinuer() As String
            Get
                Return ResourceManager.GetString("LeNomDesCouchesSuivantesContiennentDesCaractèresInvalidesEllesSerontRenomméeCommeSuitContinuer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeNomDUnDesChampsEstVideVeuillezInscrireUnNomPourTousLesChamps() As String
            Get
                Return ResourceManager.GetString("LeNomDUnDesChampsEstVideVeuillezInscrireUnNomPourTousLesChamps", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeNomDuProjetContientDesCaractèresInvalidesIlSeraRenommé0Continuer() As String
            Get
                Return ResourceManager.GetString("LeNomDuProjetContientDesCaractèresInvalidesIlSeraRenommé0Continuer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LEntité0EtLEntité1SeSuperposent() As String
            Get
                Return ResourceManager.GetString("LEntité0EtLEntité1SeSuperposent", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeRasterSélectionnéeAUneProjectionIndéfinieImpossibleDeContinuer() As String
            Get
                Return ResourceManager.GetString("LeRasterSélectionnéeAUneProjectionIndéfinieImpossibleDeContinuer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeRépertoireDesEnregistrementsAudioSpécifiéNExistePas() As String
            Get
                Return ResourceManager.GetString("LeRépertoireDesEnregistrementsAudioSpécifiéNExistePas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeRépertoireDeSortiePhotoAudioSpécifiéNExistePas() As String
            Get
                Return ResourceManager.GetString("LeRépertoireDeSortiePhotoAudioSpécifiéNExistePas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeRépertoireDesPhotosSpécifiéNExistePas() As String
            Get
                Return ResourceManager.GetString("LeRépertoireDesPhotosSpécifiéNExistePas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesChampsDateDansLaCouche0SontVides() As String
            Get
                Return ResourceManager.GetString("LesChampsDateDansLaCouche0SontVides", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouches0SerontRemplacéesParLesCouchesDeGSFNAV() As String
            Get
                Return ResourceManager.GetString("LesCouches0SerontRemplacéesParLesCouchesDeGSFNAV", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesAyantLesNomsSuivantSerontDifférenciéesContinuer() As String
            Get
                Return ResourceManager.GetString("LesCouchesAyantLesNomsSuivantSerontDifférenciéesContinuer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesDEntréeEtDeSortieDoiventÊtreDifférentes() As String
            Get
                Return ResourceManager.GetString("LesCouchesDEntréeEtDeSortieDoiventÊtreDifférentes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSélectionnéesDoiventÊtreÉditableImpossibleDeContinuer() As String
            Get
                Return ResourceManager.GetString("LesCouchesSélectionnéesDoiventÊtreÉditableImpossibleDeContinuer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSélectionnéesNeDoiventPasÊtreÀLaRacineVeuillezDéplacerLesCouchesDEntréesPourQuEllesSoientDansUnDossier() As String
            Get
                Return ResourceManager.GetString("LesCouchesSélectionnéesNeDoiventPasÊtreÀLaRacineVeuillezDéplacerLesCouchesDEntréesPour" &
                        "QuEllesSoientDansUnDossier", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSélectionnéesNeSontPasConnectées() As String
            Get
                Return ResourceManager.GetString("LesCouchesSélectionnéesNeSontPasConnectées", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSélectionnéesSuivantesNeSontPasÉditable() As String
            Get
                Return ResourceManager.GetString("LesCouchesSélectionnéesSuivantesNeSontPasÉditable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSélectionnéesSuivantesNeSontPasProjetées() As String
            Get
                Return ResourceManager.GetString("LesCouchesSélectionnéesSuivantesNeSontPasProjetées", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSélectionnéesSuivantesOntUneGéométrieZM() As String
            Get
                Return ResourceManager.GetString("LesCouchesSélectionnéesSuivantesOntUneGéométrieZM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSélectionnéesSuivantesOntUneProjectionIndéfinie() As String
            Get
                Return ResourceManager.GetString("LesCouchesSélectionnéesSuivantesOntUneProjectionIndéfinie", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSélectionnéesSuivantesOntUneProjectionPersonnalisée() As String
            Get
                Return ResourceManager.GetString("LesCouchesSélectionnéesSuivantesOntUneProjectionPersonnalisée", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSélectionnéesSuivantesPossèdentUnChampDeTypeRaster() As String
            Get
                Return ResourceManager.GetString("LesCouchesSélectionnéesSuivantesPossèdentUnChampDeTypeRaster", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSélectionnéesSuivantesSontVides() As String
            Get
                Return ResourceManager.GetString("LesCouchesSélectionnéesSuivantesSontVides", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSuivantesNontAucuneSélectionEtNeSerontPasTraitées() As String
            Get
                Return ResourceManager.GetString("LesCouchesSuivantesNontAucuneSélectionEtNeSerontPasTraitées", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSuivantesPossèdentDéjàUnChamps() As String
            Get
                Return ResourceManager.GetString("LesCouchesSuivantesPossèdentDéjàUnChamps", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSuivantesPossèdentUnChamps0QuiNEstPasDeTypeDouble() As String
            Get
                Return ResourceManager.GetString("LesCouchesSuivantesPossèdentUnChamps0QuiNEstPasDeTypeDouble", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesCouchesSuivantesSontDéjàPrésente() As String
            Get
                Return ResourceManager.GetString("LesCouchesSuivantesSontDéjàPrésente", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesDonnéesDeCesChampsSerontÉcraséesVoulezVousContinuer() As String
            Get
                Return ResourceManager.GetString("LesDonnéesDeCesChampsSerontÉcraséesVoulezVousContinuer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesEntitésAvecIDSuivantsOntDesGéométriesInvalidesEtNOntPasPuÊtreTraitées() As String
            Get
                Return ResourceManager.GetString("LesEntitésAvecIDSuivantsOntDesGéométriesInvalidesEtNOntPasPuÊtreTraitées", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesFichersECWNeSontPasSupportésEnCeMoment() As String
            Get
                Return ResourceManager.GetString("LesFichersECWNeSontPasSupportésEnCeMoment", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesFondsDeCarteSuivantsVontÊtreSupprimésContinuer() As String
            Get
                Return ResourceManager.GetString("LesFondsDeCarteSuivantsVontÊtreSupprimésContinuer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesImagesSuivantesNOntPasDeGéoréférenceEtNeSerontPasTraitéesContinuer() As String
            Get
                Return ResourceManager.GetString("LesImagesSuivantesNOntPasDeGéoréférenceEtNeSerontPasTraitéesContinuer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesImagesSuivantesNOntPasDeGéoréférenceEtNOntPasÉtéExportés() As String
            Get
                Return ResourceManager.GetString("LesImagesSuivantesNOntPasDeGéoréférenceEtNOntPasÉtéExportés", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LesNomsDeChampsIndiquésSontInvalidesLesNomsDeChampsDoiventContenirUniquementDesLettresChiffresOuUnTiretBasLesChampsDoiventCommencerParUneLettreVoulezVousChangerAutomatiquementLesNoms() As String
            Get
                Return ResourceManager.GetString("LesNomsDeChampsIndiquésSontInvalidesLesNomsDeChampsDoiventContenirUniquementDesLettres" &
                        "ChiffresOuUnTiretBasLesChampsDoiventCommencerParUneLettreVoulezVousChangerAuto" &
                        "matiquementLesNoms", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeTransfertDesAttributsDeLaCouche0VersLaCouche1NAPasFonctionné() As String
            Get
                Return ResourceManager.GetString("LeTransfertDesAttributsDeLaCouche0VersLaCouche1NAPasFonctionné", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeTypeDeGéométrieEnSortieNePeutPasÊtreLeMêmeQueCeluiEnEntrée() As String
            Get
                Return ResourceManager.GetString("LeTypeDeGéométrieEnSortieNePeutPasÊtreLeMêmeQueCeluiEnEntrée", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeTypeDeGéométrieEstInvalide() As String
            Get
                Return ResourceManager.GetString("LeTypeDeGéométrieEstInvalide", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeTypeDuFichierDeSortieEstIncompatible() As String
            Get
                Return ResourceManager.GetString("LeTypeDuFichierDeSortieEstIncompatible", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LiDARNonDisponibleUtiliserLeServiceWMS() As String
            Get
                Return ResourceManager.GetString("LiDARNonDisponibleUtiliserLeServiceWMS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LitsDÉcoulementPotentiels() As String
            Get
                Return ResourceManager.GetString("LitsDÉcoulementPotentiels", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property lock_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lock_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LogDate() As String
            Get
                Return ResourceManager.GetString("LogDate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property logo_valvobex() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("logo_valvobex", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property logo_gsfgis() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("logo_gsfgis", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Longueur() As String
            Get
                Return ResourceManager.GetString("Longueur", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LongueurM() As String
            Get
                Return ResourceManager.GetString("LongueurM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LongueurMinimaleÀConsidérerDansLesTraitementsSurLesPolylignes() As String
            Get
                Return ResourceManager.GetString("LongueurMinimaleÀConsidérerDansLesTraitementsSurLesPolylignes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LongueurTotale() As String
            Get
                Return ResourceManager.GetString("LongueurTotale", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Machine() As String
            Get
                Return ResourceManager.GetString("Machine", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MachineID() As String
            Get
                Return ResourceManager.GetString("MachineID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Marin() As String
            Get
                Return ResourceManager.GetString("Marin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MauvaiseGéométriePourLEntité() As String
            Get
                Return ResourceManager.GetString("MauvaiseGéométriePourLEntité", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property measure_polygon_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("measure_polygon_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property measure_polygon_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("measure_polygon_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property measure_polyline_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("measure_polyline_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property measure_polyline_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("measure_polyline_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property merge_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("merge_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property merge_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("merge_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Mètres() As String
            Get
                Return ResourceManager.GetString("Mètres", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MettreÀJourLesChampsContenantLaSuperficieEtLePérimètre() As String
            Get
                Return ResourceManager.GetString("MettreÀJourLesChampsContenantLaSuperficieEtLePérimètre", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Mince() As String
            Get
                Return ResourceManager.GetString("Mince", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MiseÀJourDesEntités() As String
            Get
                Return ResourceManager.GetString("MiseÀJourDesEntités", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Mode() As String
            Get
                Return ResourceManager.GetString("Mode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ModeHautePrécision() As String
            Get
                Return ResourceManager.GetString("ModeHautePrécision", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ModèleDeHauteurDeCanopée() As String
            Get
                Return ResourceManager.GetString("ModèleDeHauteurDeCanopée", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ModèleNumériqueDePentes() As String
            Get
                Return ResourceManager.GetString("ModèleNumériqueDePentes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ModèleNumériqueDeTerrain() As String
            Get
                Return ResourceManager.GetString("ModèleNumériqueDeTerrain", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ModèleReliefOmbré() As String
            Get
                Return ResourceManager.GetString("ModèleReliefOmbré", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Modérée() As String
            Get
                Return ResourceManager.GetString("Modérée", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Montrer() As String
            Get
                Return ResourceManager.GetString("Montrer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MotDePasse() As String
            Get
                Return ResourceManager.GetString("MotDePasse", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property move_layer_bottom_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("move_layer_bottom_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property move_layer_top_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("move_layer_top_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property multipart_to_singlepart_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("multipart_to_singlepart_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property multipart_to_singlepart_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("multipart_to_singlepart_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NbPlacettesParPolygone() As String
            Get
                Return ResourceManager.GetString("NbPlacettesParPolygone", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property new_geodatabase_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("new_geodatabase_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property new_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("new_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property new_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("new_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property newGeodatabase() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("newGeodatabase", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property next_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("next_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property next_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("next_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Nom() As String
            Get
                Return ResourceManager.GetString("Nom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Nom2() As String
            Get
                Return ResourceManager.GetString("Nom2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NombreDeTuiles() As String
            Get
                Return ResourceManager.GetString("NombreDeTuiles", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NomDeLaCarte() As String
            Get
                Return ResourceManager.GetString("NomDeLaCarte", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NomDeLaCouche() As String
            Get
                Return ResourceManager.GetString("NomDeLaCouche", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NomDeLaNouvelleCouche() As String
            Get
                Return ResourceManager.GetString("NomDeLaNouvelleCouche", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NomDeLaTuile() As String
            Get
                Return ResourceManager.GetString("NomDeLaTuile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NomDesCouches() As String
            Get
                Return ResourceManager.GetString("NomDesCouches", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NomDuFichierImg() As String
            Get
                Return ResourceManager.GetString("NomDuFichierImg", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NomDuProjet() As String
            Get
                Return ResourceManager.GetString("NomDuProjet", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NordSud() As String
            Get
                Return ResourceManager.GetString("NordSud", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property north_arrow_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("north_arrow_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Nouveau() As String
            Get
                Return ResourceManager.GetString("Nouveau", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Nouveau2() As String
            Get
                Return ResourceManager.GetString("Nouveau2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NouvelleCouche() As String
            Get
                Return ResourceManager.GetString("NouvelleCouche", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Numérique() As String
            Get
                Return ResourceManager.GetString("Numérique", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NumérotationDesPlacettes() As String
            Get
                Return ResourceManager.GetString("NumérotationDesPlacettes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property okGreen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("okGreen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property open_geodatabase_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("open_geodatabase_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property open_geodatabase_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("open_geodatabase_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property open_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("open_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property open_photo_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("open_photo_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property open_photo_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("open_photo_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property open_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("open_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OpérationEnCours() As String
            Get
                Return ResourceManager.GetString("OpérationEnCours", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OpérationInterrompue() As String
            Get
                Return ResourceManager.GetString("OpérationInterrompue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OpérationTerminée() As String
            Get
                Return ResourceManager.GetString("OpérationTerminée", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OptimisationDesGéométries() As String
            Get
                Return ResourceManager.GetString("OptimisationDesGéométries", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Options2() As String
            Get
                Return ResourceManager.GetString("Options2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OuestEst() As String
            Get
                Return ResourceManager.GetString("OuestEst", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property pan_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pan_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property pan_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pan_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ParamètresGéométriques() As String
            Get
                Return ResourceManager.GetString("ParamètresGéométriques", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ParamètresGéométriquesDesTraitements() As String
            Get
                Return ResourceManager.GetString("ParamètresGéométriquesDesTraitements", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property pause() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pause", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property pdf_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pdf_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Pentes_fortes() As String
            Get
                Return ResourceManager.GetString("Pentes_fortes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Périmètre() As String
            Get
                Return ResourceManager.GetString("Périmètre", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PérimètreLongueur() As String
            Get
                Return ResourceManager.GetString("PérimètreLongueur", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PermetDeCalculerLesSuperficiesPérimètresEtLongueursDesEntitésSélectionnésOuNonLeRésultatEstStockéDansLesChampsDéfinisDansLeMenuConfigurationDeMeldeRio() As String
            Get
                Return ResourceManager.GetString("PermetDeCalculerLesSuperficiesPérimètresEtLongueursDesEntitésSélectionnésOuNonLeRé" &
                        "sultatEstStockéDansLesChampsDéfinisDansLeMenuConfigurationDeMeldeRio", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PermetDeConfigurerLesParamètresUtilisésParCertainesFonctions() As String
            Get
                Return ResourceManager.GetString("PermetDeConfigurerLesParamètresUtilisésParCertainesFonctions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PermetDeConvertirUneCoucheDePointsDeLignesOuDePolygonesVersNImporteQuelAutreTypeDeGéométrieEnGénérantAutomatiquementLesEntitésCorrespondantes() As String
            Get
                Return ResourceManager.GetString("PermetDeConvertirUneCoucheDePointsDeLignesOuDePolygonesVersNImporteQuelAutreTypeDeGéo" &
                        "métrieEnGénérantAutomatiquementLesEntitésCorrespondantes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PermetDeCréerDesPointsDansUneCoucheEnLesPlaçantDeFaçonÉquidistanteSelonLÉtendueDUneCoucheDePolygones() As String
            Get
                Return ResourceManager.GetString("PermetDeCréerDesPointsDansUneCoucheEnLesPlaçantDeFaçonÉquidistanteSelonLÉtendueDUneCou" &
                        "cheDePolygones", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PermetDeGérerLesCartesDisponiblesSurLeDépôtVALVOBEXCloudEtDeLesGérerPourLesApplicationsVALVOBEXLogVALVOBEXMobileProEtLePortailVALVOBEX() As String
            Get
                Return ResourceManager.GetString("PermetDeGérerLesCartesDisponiblesSurLeDépôtVALVOBEXCloudEtDeLesGérerPourLesApplicationsGSFL" &
                        "ogVALVOBEXMobileProEtLePortailVALVOBEX", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PeuplementsÉcoforestiers() As String
            Get
                Return ResourceManager.GetString("PeuplementsÉcoforestiers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PhotosEtEnregistrementsAudio() As String
            Get
                Return ResourceManager.GetString("PhotosEtEnregistrementsAudio", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PlacettesEnTrop() As String
            Get
                Return ResourceManager.GetString("PlacettesEnTrop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PlacettesManquantes() As String
            Get
                Return ResourceManager.GetString("PlacettesManquantes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PlusieursPhotosNOntPasÉtéImportéesCorrectementVeuillezRedémarrerLAppareilAndroidEtLeRebrancherDansLOrdinateurPourCorrigerLeProblème() As String
            Get
                Return ResourceManager.GetString("PlusieursPhotosNOntPasÉtéImportéesCorrectementVeuillezRedémarrerLAppareilAndroidEtLeR" &
                        "ebrancherDansLOrdinateurPourCorrigerLeProblème", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Point() As String
            Get
                Return ResourceManager.GetString("Point", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Polygone() As String
            Get
                Return ResourceManager.GetString("Polygone", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Polygones() As String
            Get
                Return ResourceManager.GetString("Polygones", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Polyligne() As String
            Get
                Return ResourceManager.GetString("Polyligne", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Polylignes() As String
            Get
                Return ResourceManager.GetString("Polylignes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Portail() As String
            Get
                Return ResourceManager.GetString("Portail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property postgis_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("postgis_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property postgis_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("postgis_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PotentielAcéricole() As String
            Get
                Return ResourceManager.GetString("PotentielAcéricole", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Précision() As String
            Get
                Return ResourceManager.GetString("Précision", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property preparation_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("preparation_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property preparation_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("preparation_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PréparationDesPolygones() As String
            Get
                Return ResourceManager.GetString("PréparationDesPolygones", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property previous_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("previous_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property previous_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("previous_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
