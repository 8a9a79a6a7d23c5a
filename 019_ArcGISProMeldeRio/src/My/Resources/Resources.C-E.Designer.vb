Option Strict On
Option Explicit On

Namespace My.Resources

    Partial Friend Module Resources

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Convertit une classe d&apos;entités ayant une géométrie de type M ou Z en une géométrie simple. La valeur Z ou M contenue dans la géométrie peut être stockée dans un attribut..
        '''</summary>
        Friend ReadOnly Property ConvertitUneClasseDEntitésAyantUneGéométrieDeTypeMOuZEnUneGéométrieSimpleLaValeurZOuMContenueDansLaGéométriePeutÊtreStockéeDansUnAttribut() As String
            Get
                Return ResourceManager.GetString("ConvertitUneClasseDEntitésAyantUneGéométrieDeTypeMOuZEnUneGéométrieSimpleLaValeurZOuMContenueDansLaGéométriePeutÊtreStockéeDansUnAttribut", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property coordinates_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("coordinates_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Copie des entités Géométrie et attributs d&apos;une couche dans un autre. Une option permet de créer les champs manquants dans la couche de destination..
        '''</summary>
        Friend ReadOnly Property CopieDesEntitésGéométrieEtAttributsDUneCoucheDansUnAutreUneOptionPermetDeCréerLesChampsManquantsDansLaCoucheDeDestination() As String
            Get
                Return ResourceManager.GetString("CopieDesEntitésGéométrieEtAttributsDUneCoucheDansUnAutreUneOptionPermetDeCréerLesChampsManquantsDansLaCoucheDeDestination", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Copie du modèle.
        '''</summary>
        Friend ReadOnly Property CopieDuModèle() As String
            Get
                Return ResourceManager.GetString("CopieDuModèle", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Copie du résultat.
        '''</summary>
        Friend ReadOnly Property CopieDuRésultat() As String
            Get
                Return ResourceManager.GetString("CopieDuRésultat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property copy_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("copy_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Correction de la distance entre les sommets.
        '''</summary>
        Friend ReadOnly Property CorrectionDeLaDistanceEntreLesSommets() As String
            Get
                Return ResourceManager.GetString("CorrectionDeLaDistanceEntreLesSommets", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Correspondance.
        '''</summary>
        Friend ReadOnly Property Correspondance() As String
            Get
                Return ResourceManager.GetString("Correspondance", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Corriger.
        '''</summary>
        Friend ReadOnly Property Corriger() As String
            Get
                Return ResourceManager.GetString("Corriger", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couche.
        '''</summary>
        Friend ReadOnly Property Couche() As String
            Get
                Return ResourceManager.GetString("Couche", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couche (2).
        '''</summary>
        Friend ReadOnly Property Couche2() As String
            Get
                Return ResourceManager.GetString("Couche2", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couche à utiliser pour l&apos;importation.
        '''</summary>
        Friend ReadOnly Property CoucheÀUtiliserPourLImportation() As String
            Get
                Return ResourceManager.GetString("CoucheÀUtiliserPourLImportation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couche cible.
        '''</summary>
        Friend ReadOnly Property CoucheCible() As String
            Get
                Return ResourceManager.GetString("CoucheCible", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couche de placettes.
        '''</summary>
        Friend ReadOnly Property CoucheDePlacettes() As String
            Get
                Return ResourceManager.GetString("CoucheDePlacettes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couche des polygones.
        '''</summary>
        Friend ReadOnly Property CoucheDesPolygones() As String
            Get
                Return ResourceManager.GetString("CoucheDesPolygones", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couche de superposition.
        '''</summary>
        Friend ReadOnly Property CoucheDeSuperposition() As String
            Get
                Return ResourceManager.GetString("CoucheDeSuperposition", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couche qui sera mise à jour.
        '''</summary>
        Friend ReadOnly Property CoucheQuiSeraMiseajour() As String
            Get
                Return ResourceManager.GetString("CoucheQuiSeraMiseajour", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couches à analyser.
        '''</summary>
        Friend ReadOnly Property CouchesÀAnalyser() As String
            Get
                Return ResourceManager.GetString("CouchesÀAnalyser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couches à transférer.
        '''</summary>
        Friend ReadOnly Property CouchesÀTransférer() As String
            Get
                Return ResourceManager.GetString("CouchesÀTransférer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couches individuelles &lt;1, 1&gt;.
        '''</summary>
        Friend ReadOnly Property CouchesIndividuellesUnParUn() As String
            Get
                Return ResourceManager.GetString("CouchesIndividuellesUnParUn", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couche vide.
        '''</summary>
        Friend ReadOnly Property CoucheVide() As String
            Get
                Return ResourceManager.GetString("CoucheVide", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couleur.
        '''</summary>
        Friend ReadOnly Property Couleur() As String
            Get
                Return ResourceManager.GetString("Couleur", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Couleur (2).
        '''</summary>
        Friend ReadOnly Property Couleur2() As String
            Get
                Return ResourceManager.GetString("Couleur2", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Cours d&apos;eau linéaire.
        '''</summary>
        Friend ReadOnly Property CoursDEauLinéaire() As String
            Get
                Return ResourceManager.GetString("CoursDEauLinéaire", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property creation_placettes_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("creation_placettes_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property creation_placettes_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("creation_placettes_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Création de la couche des erreurs.
        '''</summary>
        Friend ReadOnly Property CréationDeLaCoucheDesErreurs() As String
            Get
                Return ResourceManager.GetString("CréationDeLaCoucheDesErreurs", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Création de la couche de sortie.
        '''</summary>
        Friend ReadOnly Property CréationDeLaCoucheDeSortie() As String
            Get
                Return ResourceManager.GetString("CréationDeLaCoucheDeSortie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Création de la nouvelle couche.
        '''</summary>
        Friend ReadOnly Property CréationDeLaNouvelleCouche() As String
            Get
                Return ResourceManager.GetString("CréationDeLaNouvelleCouche", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Création des entités.
        '''</summary>
        Friend ReadOnly Property CréationDesEntités() As String
            Get
                Return ResourceManager.GetString("CréationDesEntités", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Création des fichiers temporaires.
        '''</summary>
        Friend ReadOnly Property CréationDesFichiersTemporaires() As String
            Get
                Return ResourceManager.GetString("CréationDesFichiersTemporaires", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Création du fichier.
        '''</summary>
        Friend ReadOnly Property CréationDuFichier() As String
            Get
                Return ResourceManager.GetString("CréationDuFichier", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Création du fichier MP.
        '''</summary>
        Friend ReadOnly Property CréationDuFichierMp() As String
            Get
                Return ResourceManager.GetString("CréationDuFichierMp", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Création du fichier Tile.
        '''</summary>
        Friend ReadOnly Property CréationDuFichierTiles() As String
            Get
                Return ResourceManager.GetString("CréationDuFichierTiles", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Création d&apos;une couche de points pour localiser les centroïdes des polygones. Les attributs des polygones sont transférés dans la couche de points..
        '''</summary>
        Friend ReadOnly Property CréationDUneCoucheDePointsPourLocaliserLesCentroïdesDesPolygonesLesAttributsDesPolygonesSontTransférésDansLaCoucheDePoints() As String
            Get
                Return ResourceManager.GetString("CréationDUneCoucheDePointsPourLocaliserLesCentroïdesDesPolygonesLesAttributsDesPolygonesS" &
                        "ontTransférésDansLaCoucheDePoints", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Création du projet Android.
        '''</summary>
        Friend ReadOnly Property CréationDuProjetAndroid() As String
            Get
                Return ResourceManager.GetString("CréationDuProjetAndroid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer Carte Android.
        '''</summary>
        Friend ReadOnly Property CréerCarteAndroid() As String
            Get
                Return ResourceManager.GetString("CréerCarteAndroid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer Carte Cloud.
        '''</summary>
        Friend ReadOnly Property CréerCarteCloud() As String
            Get
                Return ResourceManager.GetString("CréerCarteCloud", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer Carte GSFNAV Android.
        '''</summary>
        Friend ReadOnly Property CréerCarteGSFNAVAndroid() As String
            Get
                Return ResourceManager.GetString("CréerCarteGSFNAVAndroid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer Carte GSFNAV Windows.
        '''</summary>
        Friend ReadOnly Property CréerCarteGSFNAVWindows() As String
            Get
                Return ResourceManager.GetString("CréerCarteGSFNAVWindows", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer un centroïde.
        '''</summary>
        Friend ReadOnly Property CréerCentroïde() As String
            Get
                Return ResourceManager.GetString("CréerCentroïde", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer une couche de trouées.
        '''</summary>
        Friend ReadOnly Property CréerCoucheDeTrouées() As String
            Get
                Return ResourceManager.GetString("CréerCoucheDeTrouées", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer des fichiers IMG.
        '''</summary>
        Friend ReadOnly Property CréerFichiersImg() As String
            Get
                Return ResourceManager.GetString("CréerFichiersImg", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer des fichiers IMG Garmin.
        '''</summary>
        Friend ReadOnly Property CréerFichiersIMGGarmin() As String
            Get
                Return ResourceManager.GetString("CréerFichiersIMGGarmin", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer un fond de carte.
        '''</summary>
        Friend ReadOnly Property CréerFondDeCarte() As String
            Get
                Return ResourceManager.GetString("CréerFondDeCarte", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer un fond de carte pour VALVOBEXLog.
        '''</summary>
        Friend ReadOnly Property CréerFondDeCarteVALVOBEXLog() As String
            Get
                Return ResourceManager.GetString("CréerFondDeCarteVALVOBEXLog", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer un fond de carte image pour VALVOBEXLog.
        '''</summary>
        Friend ReadOnly Property CréerFondDeCarteImageVALVOBEXLog() As String
            Get
                Return ResourceManager.GetString("CréerFondDeCarteImageVALVOBEXLog", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer un fond de carte image pour DALNORELMobilePro.
        '''</summary>
        Friend ReadOnly Property CréerFondDeCarteImagePourDALNORELMobilePro() As String
            Get
                Return ResourceManager.GetString("CréerFondDeCarteImagePourDALNORELMobilePro", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer un fond de carte pour DALNORELMobilePro.
        '''</summary>
        Friend ReadOnly Property CréerFondDeCarteDALNORELMobilePro() As String
            Get
                Return ResourceManager.GetString("CréerFondDeCarteDALNORELMobilePro", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer les champs non présents dans la couche Destination.
        '''</summary>
        Friend ReadOnly Property CréerLesChampsNonPrésentsDansLaCoucheDestination() As String
            Get
                Return ResourceManager.GetString("CréerLesChampsNonPrésentsDansLaCoucheDestination", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer les images une à une.
        '''</summary>
        Friend ReadOnly Property CréerLesImagesUneÀUne() As String
            Get
                Return ResourceManager.GetString("CréerLesImagesUneÀUne", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer placettes.
        '''</summary>
        Friend ReadOnly Property CréerPlacettes() As String
            Get
                Return ResourceManager.GetString("CréerPlacettes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer tuiles.
        '''</summary>
        Friend ReadOnly Property CréerTuiles() As String
            Get
                Return ResourceManager.GetString("CréerTuiles", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer une carte de type Basemap utilisée par VALVOBEXLog, VALVOBEXMobilePro et le portail..
        '''</summary>
        Friend ReadOnly Property CréerUneCarteDeTypeBasemapUtiliséParVALVOBEXLogVALVOBEXMobileProEtLePortail() As String
            Get
                Return ResourceManager.GetString("CréerUneCarteDeTypeBasemapUtiliséParVALVOBEXLogVALVOBEXMobileProEtLePortail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer une carte et le projet compatible avec la version Android.
        '''</summary>
        Friend ReadOnly Property CréerUneCarteEtLeProjetCompatibleAvecLaVersionAndroid() As String
            Get
                Return ResourceManager.GetString("CréerUneCarteEtLeProjetCompatibleAvecLaVersionAndroid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer une carte et le projet compatible avec la version Windows..
        '''</summary>
        Friend ReadOnly Property CréerUneCarteEtLeProjetCompatibleAvecLaVersionWindows() As String
            Get
                Return ResourceManager.GetString("CréerUneCarteEtLeProjetCompatibleAvecLaVersionWindows", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Créer un fond de cartes en format Garmin IMG à partir des couches présentes dans la Carte..
        '''</summary>
        Friend ReadOnly Property CréerUnFondDeCartesEnFormatGarminIMGÀPartirDesCouchesPrésentesDansLaCarte() As String
            Get
                Return ResourceManager.GetString("CréerUnFondDeCartesEnFormatGarminIMGÀPartirDesCouchesPrésentesDansLaCarte", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property cut_geometry_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cut_geometry_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property cut_geometry_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cut_geometry_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à De.
        '''</summary>
        Friend ReadOnly Property De() As String
            Get
                Return ResourceManager.GetString("De", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Décision.
        '''</summary>
        Friend ReadOnly Property Décision() As String
            Get
                Return ResourceManager.GetString("Décision", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Découper une image en tuiles selon la taille spécifiée. Chaque tuile est enregistrée dans un fichier distinct..
        '''</summary>
        Friend ReadOnly Property DécouperUneImageEnTuilesSelonLaTailleSpécifiéeChaqueTuileEstEnregistréeDansUnFichierDistinct() As String
            Get
                Return ResourceManager.GetString("DécouperUneImageEnTuilesSelonLaTailleSpécifiéeChaqueTuileEstEnregistréeDansUnFichierDisti" &
                        "nct", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property delete_vertex_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete_vertex_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Désactivé.
        '''</summary>
        Friend ReadOnly Property Désactivé() As String
            Get
                Return ResourceManager.GetString("Désactivé", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Des fichiers avec le nom de la couche à exporter existe déjà dans le dossier de sortie. L&apos;outil risque d&apos;échouer. Voulez-vous continuer ?.
        '''</summary>
        Friend ReadOnly Property DesFichiersAvecLeNomDeLaCoucheÀExporterExisteDéjàDansLeDossierDeSortieLOutilRisqueDÉchouerVoulezVousContinuer() As String
            Get
                Return ResourceManager.GetString("DesFichiersAvecLeNomDeLaCoucheÀExporterExisteDéjàDansLeDossierDeSortieLOutilRisqueDÉchou" &
                        "erVoulezVousContinuer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Détails.
        '''</summary>
        Friend ReadOnly Property Détails() As String
            Get
                Return ResourceManager.GetString("Détails", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Détecter.
        '''</summary>
        Friend ReadOnly Property Détecter() As String
            Get
                Return ResourceManager.GetString("Détecter", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Détecter des superpositions.
        '''</summary>
        Friend ReadOnly Property DétecterDesSuperpositions() As String
            Get
                Return ResourceManager.GetString("DétecterDesSuperpositions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Déviation maximale.
        '''</summary>
        Friend ReadOnly Property DéviationMaximale() As String
            Get
                Return ResourceManager.GetString("DéviationMaximale", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Device.
        '''</summary>
        Friend ReadOnly Property Device() As String
            Get
                Return ResourceManager.GetString("Device", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Deviendra.
        '''</summary>
        Friend ReadOnly Property Deviendra() As String
            Get
                Return ResourceManager.GetString("Deviendra", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Disponible.
        '''</summary>
        Friend ReadOnly Property Disponible() As String
            Get
                Return ResourceManager.GetString("Disponible", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Dissolution des entitées.
        '''</summary>
        Friend ReadOnly Property DissolutionDesEntitées() As String
            Get
                Return ResourceManager.GetString("DissolutionDesEntitées", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property dissolve_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dissolve_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property dissolve_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dissolve_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Distance maximale.
        '''</summary>
        Friend ReadOnly Property DistanceMaximale() As String
            Get
                Return ResourceManager.GetString("DistanceMaximale", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Distance maximale de sommets.
        '''</summary>
        Friend ReadOnly Property DistanceMaximaleDeSommets() As String
            Get
                Return ResourceManager.GetString("DistanceMaximaleDeSommets", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Distance maximale entre les sommets.
        '''</summary>
        Friend ReadOnly Property DistanceMaximaleEntreLesSommets() As String
            Get
                Return ResourceManager.GetString("DistanceMaximaleEntreLesSommets", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Distance minimale de sommets.
        '''</summary>
        Friend ReadOnly Property DistanceMinimaleDeSommets() As String
            Get
                Return ResourceManager.GetString("DistanceMinimaleDeSommets", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Distance minimale entre les sommets.
        '''</summary>
        Friend ReadOnly Property DistanceMinimaleEntreLesSommets() As String
            Get
                Return ResourceManager.GetString("DistanceMinimaleEntreLesSommets", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Distance minimum entre 2 placettes.
        '''</summary>
        Friend ReadOnly Property DistanceMinimumEntre2Placettes() As String
            Get
                Return ResourceManager.GetString("DistanceMinimumEntre2Placettes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Diviser une image en tuiles.
        '''</summary>
        Friend ReadOnly Property DivisierUneImageEnTuiles() As String
            Get
                Return ResourceManager.GetString("DivisierUneImageEnTuiles", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property domain_export_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("domain_export_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property domain_import_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("domain_import_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property domain_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("domain_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property domain_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("domain_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Dossier de sortie.
        '''</summary>
        Friend ReadOnly Property DossierDeSortie() As String
            Get
                Return ResourceManager.GetString("DossierDeSortie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Dossier d&apos;exportation.
        '''</summary>
        Friend ReadOnly Property DossierDExportation() As String
            Get
                Return ResourceManager.GetString("DossierDExportation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Dossier d&apos;exportation pour les fichiers IMG.
        '''</summary>
        Friend ReadOnly Property DossierDExportationPourFichiersIMG() As String
            Get
                Return ResourceManager.GetString("DossierDExportationPourFichiersIMG", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Dossier pour les fichiers audio.
        '''</summary>
        Friend ReadOnly Property DossierPourLesFichiersAudio() As String
            Get
                Return ResourceManager.GetString("DossierPourLesFichiersAudio", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Dossier pour les photos.
        '''</summary>
        Friend ReadOnly Property DossierPourLesPhotos() As String
            Get
                Return ResourceManager.GetString("DossierPourLesPhotos", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Dossier pour les pièces jointes.
        '''</summary>
        Friend ReadOnly Property DossierPourLesPiècesJointes() As String
            Get
                Return ResourceManager.GetString("DossierPourLesPiècesJointes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Dossier pour les résultats.
        '''</summary>
        Friend ReadOnly Property DossierPourLesRésultats() As String
            Get
                Return ResourceManager.GetString("DossierPourLesRésultats", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Dossier temporaire.
        '''</summary>
        Friend ReadOnly Property DossierTemporaire() As String
            Get
                Return ResourceManager.GetString("DossierTemporaire", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Échec du geoprocessing.
        '''</summary>
        Friend ReadOnly Property ÉchecDuGeoprocessing() As String
            Get
                Return ResourceManager.GetString("ÉchecDuGeoprocessing", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Échelle.
        '''</summary>
        Friend ReadOnly Property Échelle() As String
            Get
                Return ResourceManager.GetString("Échelle", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Écran à couleur TFT.
        '''</summary>
        Friend ReadOnly Property ÉcranÀCouleurTFT() As String
            Get
                Return ResourceManager.GetString("ÉcranÀCouleurTFT", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property edit_geometry_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_geometry_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property edit_geometry_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("edit_geometry_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Éditable.
        '''</summary>
        Friend ReadOnly Property Éditable() As String
            Get
                Return ResourceManager.GetString("Éditable", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Effacement de l&apos;intersection.
        '''</summary>
        Friend ReadOnly Property EffacementDeLIntersection() As String
            Get
                Return ResourceManager.GetString("EffacementDeLIntersection", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property eleminate_gaps_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("eleminate_gaps_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property eleminate_gaps_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("eleminate_gaps_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Élevée.
        '''</summary>
        Friend ReadOnly Property Élevée() As String
            Get
                Return ResourceManager.GetString("Élevée", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property eliminate_gaps_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("eliminate_gaps_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property eliminate_gaps_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("eliminate_gaps_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Emplacement.
        '''</summary>
        Friend ReadOnly Property Emplacement() As String
            Get
                Return ResourceManager.GetString("Emplacement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Emplacement de la couche de hauteur de canopée.
        '''</summary>
        Friend ReadOnly Property EmplacementDeLaCoucheDeHauteurDeCanopée() As String
            Get
                Return ResourceManager.GetString("EmplacementDeLaCoucheDeHauteurDeCanopée", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Emplacement de la nouvelle couche.
        '''</summary>
        Friend ReadOnly Property EmplacementDeLaNouvelleCouche() As String
            Get
                Return ResourceManager.GetString("EmplacementDeLaNouvelleCouche", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Emplacement de l&apos;espace de travail.
        '''</summary>
        Friend ReadOnly Property EmplacementDeLEspaceDeTravail() As String
            Get
                Return ResourceManager.GetString("EmplacementDeLEspaceDeTravail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Emplacement des couches de pentes.
        '''</summary>
        Friend ReadOnly Property EmplacementDesCouchesDePentes() As String
            Get
                Return ResourceManager.GetString("EmplacementDesCouchesDePentes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Emplacement des nouvelles couches.
        '''</summary>
        Friend ReadOnly Property EmplacementDesNouvellesCouches() As String
            Get
                Return ResourceManager.GetString("EmplacementDesNouvellesCouches", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Emplacement en sortie.
        '''</summary>
        Friend ReadOnly Property EmplacementEnSortie() As String
            Get
                Return ResourceManager.GetString("EmplacementEnSortie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à En attente.
        '''</summary>
        Friend ReadOnly Property EnAttente() As String
            Get
                Return ResourceManager.GetString("EnAttente", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Enregistrer.
        '''</summary>
        Friend ReadOnly Property Enregistrer() As String
            Get
                Return ResourceManager.GetString("Enregistrer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Entités.
        '''</summary>
        Friend ReadOnly Property Entités() As String
            Get
                Return ResourceManager.GetString("Entités", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Entités sélectionnées seulement.
        '''</summary>
        Friend ReadOnly Property EntitésSélectionnéesSeulement() As String
            Get
                Return ResourceManager.GetString("EntitésSélectionnéesSeulement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à En traitement.
        '''</summary>
        Friend ReadOnly Property EnTraitement() As String
            Get
                Return ResourceManager.GetString("EnTraitement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Entrée.
        '''</summary>
        Friend ReadOnly Property Entrée() As String
            Get
                Return ResourceManager.GetString("Entrée", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Envoyer le rapport d&apos;erreur.
        '''</summary>
        Friend ReadOnly Property EnvoyerLeRapportDErreur() As String
            Get
                Return ResourceManager.GetString("EnvoyerLeRapportDErreur", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur.
        '''</summary>
        Friend ReadOnly Property Erreur() As String
            Get
                Return ResourceManager.GetString("Erreur", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur d&apos;angle interne.
        '''</summary>
        Friend ReadOnly Property ErreurAngleInterne() As String
            Get
                Return ResourceManager.GetString("ErreurAngleInterne", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur d&apos;angle interne de bordure inférieur à 0°.
        '''</summary>
        Friend ReadOnly Property ErreurAngleInterneDeBordureInférieurÀ0() As String
            Get
                Return ResourceManager.GetString("ErreurAngleInterneDeBordureInférieurÀ0", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur de connexion.
        '''</summary>
        Friend ReadOnly Property ErreurDeConnexion() As String
            Get
                Return ResourceManager.GetString("ErreurDeConnexion", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur lors de l&apos;opération.
        '''</summary>
        Friend ReadOnly Property ErreurLorsDeLOpération() As String
            Get
                Return ResourceManager.GetString("ErreurLorsDeLOpération", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur lors du geoprocessing.
        '''</summary>
        Friend ReadOnly Property ErreurLorsDuGeoprocessing() As String
            Get
                Return ResourceManager.GetString("ErreurLorsDuGeoprocessing", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur lors du transfert MTP, veuillez redémarrer l&apos;appareil Android et essayer à nouveau..
        '''</summary>
        Friend ReadOnly Property ErreurLorsDuTransfertMTPVeuillezRedémarrerLAppareilAndroidEtEssayerÀNouveau() As String
            Get
                Return ResourceManager.GetString("ErreurLorsDuTransfertMTPVeuillezRedémarrerLAppareilAndroidEtEssayerÀNouveau", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur de proximité intergéométrie.
        '''</summary>
        Friend ReadOnly Property ErreurProximitéIntergéométrie() As String
            Get
                Return ResourceManager.GetString("ErreurProximitéIntergéométrie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur de proximité intragéométrie.
        '''</summary>
        Friend ReadOnly Property ErreurProximitéIntragéométrie() As String
            Get
                Return ResourceManager.GetString("ErreurProximitéIntragéométrie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreurs d&apos;importation.
        '''</summary>
        Friend ReadOnly Property ErreursDImportation() As String
            Get
                Return ResourceManager.GetString("ErreursDImportation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur : segment à moins de 0 mètres.
        '''</summary>
        Friend ReadOnly Property ErreurSegmentÀMoinsDe0Mètres() As String
            Get
                Return ResourceManager.GetString("ErreurSegmentÀMoinsDe0Mètres", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur : sommet à moins de 0 mètres.
        '''</summary>
        Friend ReadOnly Property ErreurSommetÀMoinsDe0Mètres() As String
            Get
                Return ResourceManager.GetString("ErreurSommetÀMoinsDe0Mètres", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Erreur : sommet à plus de 0 mètres.
        '''</summary>
        Friend ReadOnly Property ErreurSommetÀPlusDe0Mètres() As String
            Get
                Return ResourceManager.GetString("ErreurSommetÀPlusDe0Mètres", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property error_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("error_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Espace de travail.
        '''</summary>
        Friend ReadOnly Property EspaceDeTravail() As String
            Get
                Return ResourceManager.GetString("EspaceDeTravail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Espace de travail (2).
        '''</summary>
        Friend ReadOnly Property EspaceDeTravail2() As String
            Get
                Return ResourceManager.GetString("EspaceDeTravail2", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Espacement fixe.
        '''</summary>
        Friend ReadOnly Property EspacementFixe() As String
            Get
                Return ResourceManager.GetString("EspacementFixe", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à et.
        '''</summary>
        Friend ReadOnly Property Et() As String
            Get
                Return ResourceManager.GetString("Et", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Étendue.
        '''</summary>
        Friend ReadOnly Property Étendue() As String
            Get
                Return ResourceManager.GetString("Étendue", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Étendue à extraire.
        '''</summary>
        Friend ReadOnly Property ÉtendueÀExtraire() As String
            Get
                Return ResourceManager.GetString("ÉtendueÀExtraire", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Étendue de la vue.
        '''</summary>
        Friend ReadOnly Property ÉtendueDeLaVue() As String
            Get
                Return ResourceManager.GetString("ÉtendueDeLaVue", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Étiquette.
        '''</summary>
        Friend ReadOnly Property Étiquette() As String
            Get
                Return ResourceManager.GetString("Étiquette", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property excel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("excel", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property excel_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("excel_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property exclamation() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("exclamation", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Existant.
        '''</summary>
        Friend ReadOnly Property Existant() As String
            Get
                Return ResourceManager.GetString("Existant", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property expand() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("expand", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Expédier au GPS.
        '''</summary>
        Friend ReadOnly Property ExpédierAuGPS() As String
            Get
                Return ResourceManager.GetString("ExpédierAuGPS", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_geogsf_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_geogsf_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_img_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_img_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_img_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_img_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_ips_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_ips_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_ips_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_ips_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_map_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_map_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_map_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_map_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_nav_android_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_nav_android_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_nav_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_nav_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_nav_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_nav_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property export_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("export_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Exportation des couches.
        '''</summary>
        Friend ReadOnly Property ExportationDesCouches() As String
            Get
                Return ResourceManager.GetString("ExportationDesCouches", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Exportation du projet GSFNAV Windows.
        '''</summary>
        Friend ReadOnly Property ExportationDuProjetGSFNAVWindows() As String
            Get
                Return ResourceManager.GetString("ExportationDuProjetGSFNAVWindows", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Exporter des fichiers IMG au GPS.
        '''</summary>
        Friend ReadOnly Property ExporterDesFichiersIMGAuGPS() As String
            Get
                Return ResourceManager.GetString("ExporterDesFichiersIMGAuGPS", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Exporter un fond de carte.
        '''</summary>
        Friend ReadOnly Property ExporterFondDeCarte() As String
            Get
                Return ResourceManager.GetString("ExporterFondDeCarte", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une chaîne localisée semblable à Exporter un fond de carte vers le portail VALVOBEX.
        '''</summary>
        Friend ReadOnly Property ExporterFondDeCarteVersLePortailVALVOBEX() As String
            Get
                Return ResourceManager.GetString("ExporterFondDeCarteVersLePortailVALVOBEX", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Recherche une ressource localisée de type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property extract_canopee_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("extract_canopee_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
