Namespace My.Resources

    Partial Friend Module Resources

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property extract_canopee_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("extract_canopee_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property extract_pentes_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("extract_pentes_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property extract_pentes_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("extract_pentes_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property extract_raster_tiles_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("extract_raster_tiles_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property extract_raster_tiles_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("extract_raster_tiles_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ExtractionDeLImage() As String
            Get
                Return ResourceManager.GetString("ExtractionDeLImage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ExtraireLaHauteurDeCanopée() As String
            Get
                Return ResourceManager.GetString("ExtraireLaHauteurDeCanopée", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ExtraireLesPentes() As String
            Get
                Return ResourceManager.GetString("ExtraireLesPentes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property ExtraireLesPentesFortes() As String
            Get
                Return ResourceManager.GetString("ExtraireLesPentesFortes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Faible() As String
            Get
                Return ResourceManager.GetString("Faible", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Fermer() As String
            Get
                Return ResourceManager.GetString("Fermer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Feuillets120000() As String
            Get
                Return ResourceManager.GetString("Feuillets120000", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Fichier() As String
            Get
                Return ResourceManager.GetString("Fichier", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FichierBasemap() As String
            Get
                Return ResourceManager.GetString("FichierBasemap", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FichierGeogsf() As String
            Get
                Return ResourceManager.GetString("FichierGeogsf", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FichierGPSAdmGpxGeogsfCsvAccelerometerGsflogLogpkgAdmGpxGeogsfCsvAccelerometerGsflogLogpkg() As String
            Get
                Return ResourceManager.GetString("FichierGPSAdmGpxGeogsfCsvAccelerometerGsflogLogpkgAdmGpxGeogsfCsvAccelerometerGs"& _ 
                        "flogLogpkg", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FichierVALVOBEXMobile() As String
            Get
                Return ResourceManager.GetString("FichierVALVOBEXMobile", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Fichiers() As String
            Get
                Return ResourceManager.GetString("Fichiers", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FichiersGeogsfGeogsf() As String
            Get
                Return ResourceManager.GetString("FichiersGeogsfGeogsf", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FichiersGPXGpx() As String
            Get
                Return ResourceManager.GetString("FichiersGPXGpx", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FichiersImgGarmin() As String
            Get
                Return ResourceManager.GetString("FichiersImgGarmin", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FichiersImgGarminImg() As String
            Get
                Return ResourceManager.GetString("FichiersImgGarminImg", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FichiersLocaux() As String
            Get
                Return ResourceManager.GetString("FichiersLocaux", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FileSize() As String
            Get
                Return ResourceManager.GetString("FileSize", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property folder() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("folder", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FondDeCarteImageTilesTiles() As String
            Get
                Return ResourceManager.GetString("FondDeCarteImageTilesTiles", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property font_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("font_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property foreground_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("foreground_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FormaterLeNoPÉGt100001() As String
            Get
                Return ResourceManager.GetString("FormaterLeNoPÉGt100001", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FormatGeogsfInvalide() As String
            Get
                Return ResourceManager.GetString("FormatGeogsfInvalide", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property frame_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("frame_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FuseauxMTM() As String
            Get
                Return ResourceManager.GetString("FuseauxMTM", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property FuseauxUTM() As String
            Get
                Return ResourceManager.GetString("FuseauxUTM", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GarderUneCopieLocale() As String
            Get
                Return ResourceManager.GetString("GarderUneCopieLocale", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Garmin() As String
            Get
                Return ResourceManager.GetString("Garmin", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Général() As String
            Get
                Return ResourceManager.GetString("Général", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GénéraliserDesVertex() As String
            Get
                Return ResourceManager.GetString("GénéraliserDesVertex", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property generalize_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("generalize_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property generalize_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("generalize_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GénérationDeLaGrille() As String
            Get
                Return ResourceManager.GetString("GénérationDeLaGrille", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GénérationDeLaListeDesEntités() As String
            Get
                Return ResourceManager.GetString("GénérationDeLaListeDesEntités", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GénérationDesTuiles() As String
            Get
                Return ResourceManager.GetString("GénérationDesTuiles", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GénérerLaGrille() As String
            Get
                Return ResourceManager.GetString("GénérerLaGrille", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GénèreUneCopieDeLaCoucheEnÉliminantDesSommetsVertexDansLesGéométriesSelonUneToléranceMaximaleDeDéplacement() As String
            Get
                Return ResourceManager.GetString("GénèreUneCopieDeLaCoucheEnÉliminantDesSommetsVertexDansLesGéométriesSelonUneTolé"& _ 
                        "ranceMaximaleDeDéplacement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GénèreUneNouvelleCoucheDePointsLignesOuPolygonesDontLesGéométriesSerontModifiéesOuSuppriméesSiEllesSontGéographiquementSuperposéesÀUneAutreCoucheDePolygones() As String
            Get
                Return ResourceManager.GetString("GénèreUneNouvelleCoucheDePointsLignesOuPolygonesDontLesGéométriesSerontModifiéesOuS"& _ 
                        "uppriméesSiEllesSontGéographiquementSuperposéesÀUneAutreCoucheDePolygones", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geo_convert_geometry_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_convert_geometry_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geo_convert_geometry_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_convert_geometry_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geo_select_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_select_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geo_select_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_select_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geo_transferattributes_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_transferattributes_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geo_transferattributes_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_transferattributes_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geo_transferfeatures_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_transferfeatures_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geo_transferfeatures_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_transferfeatures_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geodatabase() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geodatabase", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GéodatabaseModèleManquante() As String
            Get
                Return ResourceManager.GetString("GéodatabaseModèleManquante", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GeogsfIncompatible() As String
            Get
                Return ResourceManager.GetString("GeogsfIncompatible", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geolocalisation_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geolocalisation_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geolocalisation_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geolocalisation_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Géométrie() As String
            Get
                Return ResourceManager.GetString("Géométrie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Géométrie2() As String
            Get
                Return ResourceManager.GetString("Géométrie2", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GéométrieEnSortie() As String
            Get
                Return ResourceManager.GetString("GéométrieEnSortie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GéométrieInvalide() As String
            Get
                Return ResourceManager.GetString("GéométrieInvalide", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GéométriesZALDABEX() As String
            Get
                Return ResourceManager.GetString("GéométriesZALDABEX", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geoprocessing_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoprocessing_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property geoprocessing_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoprocessing_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GérerLesFondsDeCarte() As String
            Get
                Return ResourceManager.GetString("GérerLesFondsDeCarte", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property goto_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("goto_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property goto_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("goto_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_buffer_off_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_buffer_off_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_buffer_off_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_buffer_off_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_buffer_on_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_buffer_on_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_buffer_on_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_buffer_on_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_capture_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_capture_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_capture_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_capture_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_config_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_config_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_config_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_config_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_connected_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_connected_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_connected_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_connected_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_connecting_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_connecting_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_connecting_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_connecting_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_off_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_off_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_off_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_off_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_pausecapture_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_pausecapture_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_pausecapture_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_pausecapture_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_stopcapture_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_stopcapture_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_stopcapture_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_stopcapture_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_tracklog_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_tracklog_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_tracklog_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_tracklog_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_tracklogoff_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_tracklogoff_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gps_tracklogoff_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gps_tracklogoff_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property GPSFileGpxGeogsfLogpkgGpxGeogsfLogpkg() As String
            Get
                Return ResourceManager.GetString("GPSFileGpxGeogsfLogpkgGpxGeogsfLogpkg", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Graphique() As String
            Get
                Return ResourceManager.GetString("Graphique", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property group_layer_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("group_layer_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property VALVOBEX_Outils() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("VALVOBEX_Outils", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon.
        '''</summary>
        Friend ReadOnly Property MeldeRio() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("MeldeRio", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Haute() As String
            Get
                Return ResourceManager.GetString("Haute", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Hauteur_Canopee() As String
            Get
                Return ResourceManager.GetString("Hauteur_Canopee", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property HauteurMinimale() As String
            Get
                Return ResourceManager.GetString("HauteurMinimale", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Hectares() As String
            Get
                Return ResourceManager.GetString("Hectares", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property hide_layer_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hide_layer_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property hole_geometry_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hole_geometry_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property hole_geometry_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("hole_geometry_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property HttpsNordaRelHelpdocsonlineComAgproImagesrvb() As String
            Get
                Return ResourceManager.GetString("HttpsNordaRelHelpdocsonlineComAgproImagesrvb", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Hypsométrie() As String
            Get
                Return ResourceManager.GetString("Hypsométrie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property identify_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("identify_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property identify_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("identify_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property IgnorerPolygonesAvecSuperficieLt() As String
            Get
                Return ResourceManager.GetString("IgnorerPolygonesAvecSuperficieLt", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property IlExistePlusieursCouchesAvecLeNom0() As String
            Get
                Return ResourceManager.GetString("IlExistePlusieursCouchesAvecLeNom0", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property IlYATropDErreursPourLesAfficherVeuillezVérifierVosParamètres() As String
            Get
                Return ResourceManager.GetString("IlYATropDErreursPourLesAfficherVeuillezVérifierVosParamètres", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Image() As String
            Get
                Return ResourceManager.GetString("Image", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_adm_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_adm_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_adm_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_adm_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_backup_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_backup_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_backup_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_backup_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_basemap_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_basemap_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_basemap_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_basemap_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_gdb_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_gdb_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_gdb_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_gdb_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Import_geogsf_android_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Import_geogsf_android_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_geogsf_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_geogsf_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_geogsf_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_geogsf_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_gpx_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_gpx_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_gpx_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_gpx_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_ips_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_ips_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_lidar_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_lidar_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_lidar_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_lidar_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_nav_android_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_nav_android_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_nav_win_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_nav_win_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_qgis_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_qgis_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_qgis_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_qgis_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_raster_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_raster_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property import_raster_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("import_raster_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
