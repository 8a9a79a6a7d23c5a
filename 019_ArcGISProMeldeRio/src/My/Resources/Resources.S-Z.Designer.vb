Namespace My.Resources

    Partial Friend Module Resources

        Friend ReadOnly Property symbology_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("symbology_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sync_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sync_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sync_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sync_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Taille() As String
            Get
                Return ResourceManager.GetString("Taille", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TailleDesPixels() As String
            Get
                Return ResourceManager.GetString("TailleDesPixels", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TailleDesTuiles() As String
            Get
                Return ResourceManager.GetString("TailleDesTuiles", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Téléchargement() As String
            Get
                Return ResourceManager.GetString("Téléchargement", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TéléversementDuFichierVersLeCloud() As String
            Get
                Return ResourceManager.GetString("TéléversementDuFichierVersLeCloud", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TenirCompteDesEnsemblesDeDéfinitionLorsDeLAffichageDuNombreDEntitésNAffectePasLeCalcul() As String
            Get
                Return ResourceManager.GetString("TenirCompteDesEnsemblesDeDéfinitionLorsDeLAffichageDuNombreDEntitésNAffectePasLeCalc" &
                        "ul", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Test() As String
            Get
                Return ResourceManager.GetString("Test", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property title_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("title_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tools_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tools_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tools_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tools_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ToujoursCréerLeCentroïdeÀLIntérieurDuPolygon() As String
            Get
                Return ResourceManager.GetString("ToujoursCréerLeCentroïdeÀLIntérieurDuPolygon", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ToutesLesImagesSélectionnéesNOntPasDeGéoréférenceImpossibleDeContinuer() As String
            Get
                Return ResourceManager.GetString("ToutesLesImagesSélectionnéesNOntPasDeGéoréférenceImpossibleDeContinuer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property tpk_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tpk_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tpk_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tpk_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property trace_circle_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trace_circle_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property trace_circle_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trace_circle_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property trace_geometry_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trace_geometry_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property trace_geometry_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trace_geometry_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property trace_point_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trace_point_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property trace_point_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trace_point_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property trace_polygon_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trace_polygon_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property trace_polygon_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("trace_polygon_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property transfer_img_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("transfer_img_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property transfer_img_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("transfer_img_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property TransférerEntités() As String
            Get
                Return ResourceManager.GetString("TransférerEntités", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TransférerLesFichiersIMGGarminVersLeGPS() As String
            Get
                Return ResourceManager.GetString("TransférerLesFichiersIMGGarminVersLeGPS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Transfert() As String
            Get
                Return ResourceManager.GetString("Transfert", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TransfertDesCouchesDansLaGDBTemporaire() As String
            Get
                Return ResourceManager.GetString("TransfertDesCouchesDansLaGDBTemporaire", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TransfertDuFichier() As String
            Get
                Return ResourceManager.GetString("TransfertDuFichier", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TransfertDuFichier0() As String
            Get
                Return ResourceManager.GetString("TransfertDuFichier0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TransfertMTP() As String
            Get
                Return ResourceManager.GetString("TransfertMTP", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TransfertVersLeCloud() As String
            Get
                Return ResourceManager.GetString("TransfertVersLeCloud", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnChampNomméXExisteDéjàDansLaCoucheYAvecLeTypeZ() As String
            Get
                Return ResourceManager.GetString("UnChampNomméXExisteDéjàDansLaCoucheYAvecLeTypeZ", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property undo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("undo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property undo_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("undo_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property undo_mask() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("undo_mask", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property undo_mask_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("undo_mask_blue", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property undo_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("undo_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UneCarteDuMêmeNomExisteDéjàSurLappareil() As String
            Get
                Return ResourceManager.GetString("UneCarteDuMêmeNomExisteDéjàSurLappareil", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UneCarteDuMêmeNomExisteDéjàSurLeCloud() As String
            Get
                Return ResourceManager.GetString("UneCarteDuMêmeNomExisteDéjàSurLeCloud", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UneCoucheNomméeXExisteDéja() As String
            Get
                Return ResourceManager.GetString("UneCoucheNomméeXExisteDéja", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnFichierDuMêmeNomExisteDéjàSurLAppareil0() As String
            Get
                Return ResourceManager.GetString("UnFichierDuMêmeNomExisteDéjàSurLAppareil0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnFichierExisteDéjàÀCetEndroit() As String
            Get
                Return ResourceManager.GetString("UnFichierExisteDéjàÀCetEndroit", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnFondDeCarteDuMêmeNomExisteDéjà() As String
            Get
                Return ResourceManager.GetString("UnFondDeCarteDuMêmeNomExisteDéjà", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnFondDeCarteDuMêmeNomExisteDéjàDansLEmplacementDesCopiesLocales() As String
            Get
                Return ResourceManager.GetString("UnFondDeCarteDuMêmeNomExisteDéjàDansLEmplacementDesCopiesLocales", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property union_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("union_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property union_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("union_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property UnitéDePérimètreLongueur() As String
            Get
                Return ResourceManager.GetString("UnitéDePérimètreLongueur", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnitéDeSuperficie() As String
            Get
                Return ResourceManager.GetString("UnitéDeSuperficie", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UnProjetDuMêmeNomExisteDéjàDansLEmplacementSpécifié() As String
            Get
                Return ResourceManager.GetString("UnProjetDuMêmeNomExisteDéjàDansLEmplacementSpécifié", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UploadImg() As String
            Get
                Return ResourceManager.GetString("UploadImg", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Usager() As String
            Get
                Return ResourceManager.GetString("Usager", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UtiliserDifférentsFormatsDImagesPourGénérerDesFichiersEnFormatTilesCompatibleAvecVALVOBEXLogEtVALVOBEXMobilePro() As String
            Get
                Return ResourceManager.GetString("UtiliserDifférentsFormatsDImagesPourGénérerDesFichiersEnFormatTilesCompatibleAvecVALVOBEXLogEt" &
                        "VALVOBEXMobilePro", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UtiliserLaProjectionDuBlocDeDonnées() As String
            Get
                Return ResourceManager.GetString("UtiliserLaProjectionDuBlocDeDonnées", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UtiliserLaSélection() As String
            Get
                Return ResourceManager.GetString("UtiliserLaSélection", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UtiliserLÉtendueDeLaVue() As String
            Get
                Return ResourceManager.GetString("UtiliserLÉtendueDeLaVue", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UtiliserLÉtendueGlobale() As String
            Get
                Return ResourceManager.GetString("UtiliserLÉtendueGlobale", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UtiliserUnDossierTemporairePersonnalisé() As String
            Get
                Return ResourceManager.GetString("UtiliserUnDossierTemporairePersonnalisé", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property UtiliserUneAutreProjection() As String
            Get
                Return ResourceManager.GetString("UtiliserUneAutreProjection", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VérificationDeLaDistanceEntreLesSommets() As String
            Get
                Return ResourceManager.GetString("VérificationDeLaDistanceEntreLesSommets", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Vérifier() As String
            Get
                Return ResourceManager.GetString("Vérifier", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VérifiezLeNomDesChampsLongueurEtPérimètreDansLesConfigurations() As String
            Get
                Return ResourceManager.GetString("VérifiezLeNomDesChampsLongueurEtPérimètreDansLesConfigurations", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VérifiezLeNomDuChampSuperficieDansLesConfigurations() As String
            Get
                Return ResourceManager.GetString("VérifiezLeNomDuChampSuperficieDansLesConfigurations", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VeuillezChoisirLaProjectionPourLeRésultat() As String
            Get
                Return ResourceManager.GetString("VeuillezChoisirLaProjectionPourLeRésultat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VeuillezIndiquerLeNomDeLaNouvelleCouche() As String
            Get
                Return ResourceManager.GetString("VeuillezIndiquerLeNomDeLaNouvelleCouche", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VeuillezZoomerEnDessousDe1100000PourPouvoirExtraireLesPentes() As String
            Get
                Return ResourceManager.GetString("VeuillezZoomerEnDessousDe1100000PourPouvoirExtraireLesPentes", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VolumesMarchandsBruts() As String
            Get
                Return ResourceManager.GetString("VolumesMarchandsBruts", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VotreCarteContientDesCouchesMultipointCesCoucheNeSontPasCompatibleAvecVALVOBEXNavWindowsEtNeSerontPasAffichéDansLaListe() As String
            Get
                Return ResourceManager.GetString("VotreCarteContientDesCouchesMultipointCesCoucheNeSontPasCompatibleAvecVALVOBEXNavWindowsEtN" &
                        "eSerontPasAffichéDansLaListe", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VotreCompteEstInactifSurLePortailVALVOBEX() As String
            Get
                Return ResourceManager.GetString("VotreCompteEstInactifSurLePortailVALVOBEX", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VotreCompteNeDisposePasDesDroitsNécessairesPourAccéderAuCloud() As String
            Get
                Return ResourceManager.GetString("VotreCompteNeDisposePasDesDroitsNécessairesPourAccéderAuCloud", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VotreCompteNeDisposePasDesDroitsNécessairesPourExporterUnFondDeCarteVersLePortail() As String
            Get
                Return ResourceManager.GetString("VotreCompteNeDisposePasDesDroitsNécessairesPourExporterUnFondDeCarteVersLePortail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VotreDossierTemporaireComporteUnOuPlusieursCaractèresInvalides() As String
            Get
                Return ResourceManager.GetString("VotreDossierTemporaireComporteUnOuPlusieursCaractèresInvalides", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousAvezDesDonnéesNonSauvegardées() As String
            Get
                Return ResourceManager.GetString("VousAvezDesDonnéesNonSauvegardées", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezAvoirAuMoinsUneCoucheDePolygonesDansLaCartePourUtiliserCetOutil() As String
            Get
                Return ResourceManager.GetString("VousDevezAvoirAuMoinsUneCoucheDePolygonesDansLaCartePourUtiliserCetOutil", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezAvoirAuMoinsUneCoucheValidePourUtiliserCetOutil() As String
            Get
                Return ResourceManager.GetString("VousDevezAvoirAuMoinsUneCoucheValidePourUtiliserCetOutil", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezAvoirAuMoinsUneEntitéesÀExporterImpossibleDeContinuer() As String
            Get
                Return ResourceManager.GetString("VousDevezAvoirAuMoinsUneEntitéesÀExporterImpossibleDeContinuer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezAvoirUneCarteOuvertePourUtiliserCetOutil() As String
            Get
                Return ResourceManager.GetString("VousDevezAvoirUneCarteOuvertePourUtiliserCetOutil", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezChoisirAuMoinsUneCoucheÀTransférer() As String
            Get
                Return ResourceManager.GetString("VousDevezChoisirAuMoinsUneCoucheÀTransférer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezChoisirAuMoinsUnFichierImgGarminÀTransférer() As String
            Get
                Return ResourceManager.GetString("VousDevezChoisirAuMoinsUnFichierImgGarminÀTransférer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezChoisirUneCouchePourEffectuerLeTraitement() As String
            Get
                Return ResourceManager.GetString("VousDevezChoisirUneCouchePourEffectuerLeTraitement", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezChoisirUneOptionPourLaCoucheRésultat() As String
            Get
                Return ResourceManager.GetString("VousDevezChoisirUneOptionPourLaCoucheRésultat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezEntrerLeNomDesNouveauxChampsÀAjouter() As String
            Get
                Return ResourceManager.GetString("VousDevezEntrerLeNomDesNouveauxChampsÀAjouter", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezEntrerUneDistanceMaximaleEntreLesPoints() As String
            Get
                Return ResourceManager.GetString("VousDevezEntrerUneDistanceMaximaleEntreLesPoints", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezÊtreEnModeCartePourUtiliserMeldeRio() As String
            Get
                Return ResourceManager.GetString("VousDevezÊtreEnModeCartePourUtiliserMeldeRio", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezExporterAuMoinsUneEntité() As String
            Get
                Return ResourceManager.GetString("VousDevezExporterAuMoinsUneEntité", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezFermerToutesLesFenêtresDeMeldeRioAvantDeChangerLeNomDesCouches() As String
            Get
                Return ResourceManager.GetString("VousDevezFermerToutesLesFenêtresDeMeldeRioAvantDeChangerLeNomDesCouches", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezIndiquerUnCheminPourLaCoucheDeSortie() As String
            Get
                Return ResourceManager.GetString("VousDevezIndiquerUnCheminPourLaCoucheDeSortie", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSélectionnerAuMoinsUneCoucheÀTraiter() As String
            Get
                Return ResourceManager.GetString("VousDevezSélectionnerAuMoinsUneCoucheÀTraiter", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSélectionnerAuMoinsUneCoucheÀTransférer() As String
            Get
                Return ResourceManager.GetString("VousDevezSélectionnerAuMoinsUneCoucheÀTransférer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSélectionnerAuMoinsUnFichierÀImporter() As String
            Get
                Return ResourceManager.GetString("VousDevezSélectionnerAuMoinsUnFichierÀImporter", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSélectionnerUnChampsExistant() As String
            Get
                Return ResourceManager.GetString("VousDevezSélectionnerUnChampsExistant", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSélectionnerUneCoucheDeSuperposition() As String
            Get
                Return ResourceManager.GetString("VousDevezSélectionnerUneCoucheDeSuperposition", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSélectionnerUneCoucheQuiSeraMiseajour() As String
            Get
                Return ResourceManager.GetString("VousDevezSélectionnerUneCoucheQuiSeraMiseajour", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSélectionnerUneProjectionPourContinuer() As String
            Get
                Return ResourceManager.GetString("VousDevezSélectionnerUneProjectionPourContinuer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierAuMoinsUneCoucheÀCalculer() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierAuMoinsUneCoucheÀCalculer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierAuMoinsUneCoucheÀExporter() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierAuMoinsUneCoucheÀExporter", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierAuMoinsUnFichierÀImporter() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierAuMoinsUnFichierÀImporter", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLaCarteMémoirePourTransférerLesFichiers() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLaCarteMémoirePourTransférerLesFichiers", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLaCoucheDeCorrespondanceÀUtiliser() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLaCoucheDeCorrespondanceÀUtiliser", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLaDateDeDébut() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLaDateDeDébut", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLaDateDeFin() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLaDateDeFin", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLaHauteurMinimale() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLaHauteurMinimale", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLappareilMTPPourLeRésultat() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLappareilMTPPourLeRésultat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeChampsPourLeRegroupement() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeChampsPourLeRegroupement", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeFichierGeogsfÀImporter() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeFichierGeogsfÀImporter", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLEmplacementÀUtiliserPourLesCopiesLocales() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLEmplacementÀUtiliserPourLesCopiesLocales", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLEmplacementDeLaCoucheRésultat() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLEmplacementDeLaCoucheRésultat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLEmplacementDuFichierGeogsf() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLEmplacementDuFichierGeogsf", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLemplacementDuRésultat() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLemplacementDuRésultat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeNomDeLaCarte() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeNomDeLaCarte", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeNomDeLaCoucheRegroupée() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeNomDeLaCoucheRegroupée", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeNomDeLaCoucheRésultat() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeNomDeLaCoucheRésultat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeNomDeLaNouvelleCouche() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeNomDeLaNouvelleCouche", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeNomDuFondDeCarte() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeNomDuFondDeCarte", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeNomDuProjet() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeNomDuProjet", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeNomDuRésultat() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeNomDuRésultat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeRépertoireDesEnregistrementsAudio() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeRépertoireDesEnregistrementsAudio", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeRépertoireDeSortiePhotoAudio() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeRépertoireDeSortiePhotoAudio", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLeRépertoireDesPhotos() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLeRépertoireDesPhotos", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLespaceDeTravail() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLespaceDeTravail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLÉtendueÀExtraire() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLÉtendueÀExtraire", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierLUsagerEtLeMotDePassePourLePortailDansLaConfiguration() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierLUsagerEtLeMotDePassePourLePortailDansLaConfiguration", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierUnEspaceDeTravailValide() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierUnEspaceDeTravailValide", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierUnFichierPourLeRésultat() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierUnFichierPourLeRésultat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezSpécifierUnNomPourLaCouche() As String
            Get
                Return ResourceManager.GetString("VousDevezSpécifierUnNomPourLaCouche", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezUtiliserUneCarteAvecUneRéférenceSpatialeNonPersonnalisée() As String
            Get
                Return ResourceManager.GetString("VousDevezUtiliserUneCarteAvecUneRéférenceSpatialeNonPersonnalisée", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousDevezUtiliserUneCarteAvecUneRéférenceSpatialeProjetée() As String
            Get
                Return ResourceManager.GetString("VousDevezUtiliserUneCarteAvecUneRéférenceSpatialeProjetée", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousNePouvezPasAvoirDesNomsDeChampsContenantUnEspaceImpossibleDeContinuer() As String
            Get
                Return ResourceManager.GetString("VousNePouvezPasAvoirDesNomsDeChampsContenantUnEspaceImpossibleDeContinuer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VousNePouvezPasUtiliserLaMêmeCoucheDentréeEtDeSortie() As String
            Get
                Return ResourceManager.GetString("VousNePouvezPasUtiliserLaMêmeCoucheDentréeEtDeSortie", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Waypoints() As String
            Get
                Return ResourceManager.GetString("Waypoints", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property word_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("word_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property XW() As String
            Get
                Return ResourceManager.GetString("XW", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ZoneAgricole() As String
            Get
                Return ResourceManager.GetString("ZoneAgricole", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property zoom_in() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zoom_in", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property zoom_in_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zoom_in_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property zoom_in_mask() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zoom_in_mask", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property zoom_in_mask_white() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zoom_in_mask_white", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
