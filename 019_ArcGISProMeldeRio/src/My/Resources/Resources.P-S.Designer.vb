Option Strict On
Option Explicit On

Namespace My.Resources

    Partial Friend Module Resources

        Friend ReadOnly Property print_100_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_100_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property print_fullpage_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_fullpage_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property print_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property print_pagewidth_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_pagewidth_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property print_raster_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_raster_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property print_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property print_zoomin_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_zoomin_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property print_zoomout_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_zoomout_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PrioritéDAffichage() As String
            Get
                Return ResourceManager.GetString("PrioritéDAffichage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProductName() As String
            Get
                Return ResourceManager.GetString("ProductName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Projection() As String
            Get
                Return ResourceManager.GetString("Projection", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Projection2() As String
            Get
                Return ResourceManager.GetString("Projection2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProjectionDeLaCouche() As String
            Get
                Return ResourceManager.GetString("ProjectionDeLaCouche", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProjectionDeLaVue() As String
            Get
                Return ResourceManager.GetString("ProjectionDeLaVue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProjectionUtilisée() As String
            Get
                Return ResourceManager.GetString("ProjectionUtilisée", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property projet_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("projet_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ProjetGSFNAVNavNav() As String
            Get
                Return ResourceManager.GetString("ProjetGSFNAVNavNav", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProtocoleUSB() As String
            Get
                Return ResourceManager.GetString("ProtocoleUSB", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Proximité() As String
            Get
                Return ResourceManager.GetString("Proximité", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProximitéDesSegmentsInterGéométrie() As String
            Get
                Return ResourceManager.GetString("ProximitéDesSegmentsInterGéométrie", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProximitéDesSegmentsInterGéométrie2() As String
            Get
                Return ResourceManager.GetString("ProximitéDesSegmentsInterGéométrie2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProximitéDesSegmentsIntraGéométrie() As String
            Get
                Return ResourceManager.GetString("ProximitéDesSegmentsIntraGéométrie", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProximitéDesSegmentsIntraGéométrie2() As String
            Get
                Return ResourceManager.GetString("ProximitéDesSegmentsIntraGéométrie2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ProximitéInclusion() As String
            Get
                Return ResourceManager.GetString("ProximitéInclusion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property quitter() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("quitter", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Rafraîchir() As String
            Get
                Return ResourceManager.GetString("Rafraîchir", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property rasterLayer() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rasterLayer", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RasterNonSupportéSeulementLesRastersAvecBandes8BitEt16BitSontSupportés() As String
            Get
                Return ResourceManager.GetString("RasterNonSupportéSeulementLesRastersAvecBandes8BitEt16BitSontSupportés", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RasterTifJpgJp2EcwPngSidTifEcwJpgJpegPngJp2Sid() As String
            Get
                Return ResourceManager.GetString("RasterTifJpgJp2EcwPngSidTifEcwJpgJpegPngJp2Sid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property zaldabex_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zaldabex_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property zaldabex_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zaldabex_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RecentFiles() As String
            Get
                Return ResourceManager.GetString("RecentFiles", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RécupérerLesFichiersDeWaypointsEtDeTracésProvenantDeVALVOBEXMobilePro() As String
            Get
                Return ResourceManager.GetString("RécupérerLesFichiersDeWaypointsEtDeTracésProvenantDeVALVOBEXMobilePro", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property redo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redo", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property redo_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redo_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property redo_mask() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redo_mask", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property redo_mask_blue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redo_mask_blue", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property redo_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redo_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RéférencesHydrographiquesAvecSensÉcoulementDeLEau() As String
            Get
                Return ResourceManager.GetString("RéférencesHydrographiquesAvecSensÉcoulementDeLEau", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property refresh() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("refresh", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Regroupement() As String
            Get
                Return ResourceManager.GetString("Regroupement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RegroupementDesCouches() As String
            Get
                Return ResourceManager.GetString("RegroupementDesCouches", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RegroupementSur() As String
            Get
                Return ResourceManager.GetString("RegroupementSur", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RegrouperEtFiltrer() As String
            Get
                Return ResourceManager.GetString("RegrouperEtFiltrer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RegrouperParMachine() As String
            Get
                Return ResourceManager.GetString("RegrouperParMachine", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property remove_intersection_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remove_intersection_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property remove_intersection_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("remove_intersection_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RenommeLeNomDesCouchesAyantLeMêmeNomSiPlusieursCouchesOntLeMêmeNomDataEllesSerontRenommésData1Data2Data3EtcLesChangementsNAffectentPasLeNomPhysiqueDesCouchesSurLeDisqueDur() As String
            Get
                Return ResourceManager.GetString("RenommeLeNomDesCouchesAyantLeMêmeNomSiPlusieursCouchesOntLeMêmeNomDataEllesSerontR" &
                        "enommésData1Data2Data3EtcLesChangementsNAffectentPasLeNomPhysiqueDesCouchesSurLeD" &
                        "isqueDur", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RenommerLesCouchesDeMêmeNom() As String
            Get
                Return ResourceManager.GetString("RenommerLesCouchesDeMêmeNom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RépertoireAudioSurLAppareil() As String
            Get
                Return ResourceManager.GetString("RépertoireAudioSurLAppareil", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RépertoireDeSortie() As String
            Get
                Return ResourceManager.GetString("RépertoireDeSortie", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RépertoireDeSortiePhotoAudio() As String
            Get
                Return ResourceManager.GetString("RépertoireDeSortiePhotoAudio", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RépertoirePhotosSurLAppareil() As String
            Get
                Return ResourceManager.GetString("RépertoirePhotosSurLAppareil", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property replace_photo_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("replace_photo_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property report_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("report_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property report_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("report_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property resam_add_data_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("resam_add_data_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property resam_add_data_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("resam_add_data_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property resam_add_proprietaires_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("resam_add_proprietaires_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property resam_consultation_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("resam_consultation_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property resam_consultation_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("resam_consultation_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property resam_proprietaires_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("resam_proprietaires_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property resam_proprietaires_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("resam_proprietaires_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RéseauHydriquesLacs() As String
            Get
                Return ResourceManager.GetString("RéseauHydriquesLacs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property reshape_mask() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reshape_mask", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reshape_mask_invert() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("reshape_mask_invert", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Résultat() As String
            Get
                Return ResourceManager.GetString("Résultat", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Résultat2() As String
            Get
                Return ResourceManager.GetString("Résultat2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property save() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("save", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property save_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("save_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property save_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("save_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property saveConsultationVentes() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("saveConsultationVentes", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property saveedit_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("saveedit_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property saveedit_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("saveedit_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property scale_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("scale_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property search() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Secteur() As String
            Get
                Return ResourceManager.GetString("Secteur", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SegmentsRoutiers() As String
            Get
                Return ResourceManager.GetString("SegmentsRoutiers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property select_graphic_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_graphic_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property select_graphic_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_graphic_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property select_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property select_large_off() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_large_off", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property select_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SélectionnerGPX() As String
            Get
                Return ResourceManager.GetString("SélectionnerGPX", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnerImg() As String
            Get
                Return ResourceManager.GetString("SélectionnerImg", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnerLeDossierContenantLesFichiersAudio() As String
            Get
                Return ResourceManager.GetString("SélectionnerLeDossierContenantLesFichiersAudio", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnerLeDossierContenantLesPhotos() As String
            Get
                Return ResourceManager.GetString("SélectionnerLeDossierContenantLesPhotos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnerLeDossierDEnregistrementPourLesPiècesJointes() As String
            Get
                Return ResourceManager.GetString("SélectionnerLeDossierDEnregistrementPourLesPiècesJointes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnerLeDossierPourLesRésultats() As String
            Get
                Return ResourceManager.GetString("SélectionnerLeDossierPourLesRésultats", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnerLesEntitéesSuperposéesAprèsLeTraitement() As String
            Get
                Return ResourceManager.GetString("SélectionnerLesEntitéesSuperposéesAprèsLeTraitement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnerUnFichierVALVOBEXMobile() As String
            Get
                Return ResourceManager.GetString("SélectionnerUnFichierVALVOBEXMobile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnerUnFichierRaster() As String
            Get
                Return ResourceManager.GetString("SélectionnerUnFichierRaster", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnerUnGeogsf() As String
            Get
                Return ResourceManager.GetString("SélectionnerUnGeogsf", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnezLeDossierDExportation() As String
            Get
                Return ResourceManager.GetString("SélectionnezLeDossierDExportation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnezLeDossierDExportationPourLesFichiersIMG() As String
            Get
                Return ResourceManager.GetString("SélectionnezLeDossierDExportationPourLesFichiersIMG", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnezUnFichierBasemap() As String
            Get
                Return ResourceManager.GetString("SélectionnezUnFichierBasemap", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnezUnFichierGPS() As String
            Get
                Return ResourceManager.GetString("SélectionnezUnFichierGPS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SélectionnezUnFichierNav() As String
            Get
                Return ResourceManager.GetString("SélectionnezUnFichierNav", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property service_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("service_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property service_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("service_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ServiceWMS() As String
            Get
                Return ResourceManager.GetString("ServiceWMS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property settings_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("settings_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property settings_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("settings_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Sévérité() As String
            Get
                Return ResourceManager.GetString("Sévérité", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property shp_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("shp_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property shp_new_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("shp_new_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property shp_new_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("shp_new_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property shp_open_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("shp_open_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property shp_open_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("shp_open_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property snap_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("snap_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property snap_mask() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("snap_mask", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property snap_mask_invert() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("snap_mask_invert", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property snap_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("snap_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Sortie() As String
            Get
                Return ResourceManager.GetString("Sortie", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property spatialreference_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("spatialreference_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SpécifierLÉtendue() As String
            Get
                Return ResourceManager.GetString("SpécifierLÉtendue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property specify_extent_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("specify_extent_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property split_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("split_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property split_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("split_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property startedit_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("startedit_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property startedit_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("startedit_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property statistics_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("statistics_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Statut() As String
            Get
                Return ResourceManager.GetString("Statut", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property stop_goto_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("stop_goto_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property stop_goto_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("stop_goto_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property stopedit_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("stopedit_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property stopedit_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("stopedit_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property structure_matches_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("structure_matches_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property structure_shp_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("structure_shp_large", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property structure_shp_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("structure_shp_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property subtitle_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("subtitle_small", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Superficie() As String
            Get
                Return ResourceManager.GetString("Superficie", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SuperficieHa() As String
            Get
                Return ResourceManager.GetString("SuperficieHa", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SuperficieMaximum() As String
            Get
                Return ResourceManager.GetString("SuperficieMaximum", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SuperficieMinimaleÀConsidérerDansLesTraitementsSurLesPolygones() As String
            Get
                Return ResourceManager.GetString("SuperficieMinimaleÀConsidérerDansLesTraitementsSurLesPolygones", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SuperficieMinimum() As String
            Get
                Return ResourceManager.GetString("SuperficieMinimum", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SuperficieTotale() As String
            Get
                Return ResourceManager.GetString("SuperficieTotale", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SupprimerLeFichierSélectionné() As String
            Get
                Return ResourceManager.GetString("SupprimerLeFichierSélectionné", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SurLaSélection() As String
            Get
                Return ResourceManager.GetString("SurLaSélection", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Symbole() As String
            Get
                Return ResourceManager.GetString("Symbole", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
