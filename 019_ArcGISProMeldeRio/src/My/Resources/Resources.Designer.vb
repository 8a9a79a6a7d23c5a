Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ArcGISPro_MeldeRio.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property _0Avec1GéométriesInvalides() As String
            Get
                Return ResourceManager.GetString("_0Avec1GéométriesInvalides", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _0ErreurDAngleInterneDeBordureDétectéeSurLaCouche1() As String
            Get
                Return ResourceManager.GetString("_0ErreurDAngleInterneDeBordureDétectéeSurLaCouche1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _0ErreurDeDistanceEntreLesSommetsCorrigéeSurLaCouche1() As String
            Get
                Return ResourceManager.GetString("_0ErreurDeDistanceEntreLesSommetsCorrigéeSurLaCouche1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _0ErreurDeDistanceEntreLesSommetsDétectéeSurLaCouche1() As String
            Get
                Return ResourceManager.GetString("_0ErreurDeDistanceEntreLesSommetsDétectéeSurLaCouche1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _0ErreurDeProximitéDesSegmentsInterGéométrieDétectéeSurLaCouche1() As String
            Get
                Return ResourceManager.GetString("_0ErreurDeProximitéDesSegmentsInterGéométrieDétectéeSurLaCouche1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _0ErreurDeProximitéDesSegmentsIntraGéométrieDétectéeSurLaCouche1() As String
            Get
                Return ResourceManager.GetString("_0ErreurDeProximitéDesSegmentsIntraGéométrieDétectéeSurLaCouche1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _0ErreursDAngleInterneDeBordureDétectéesSurLaCouche1() As String
            Get
                Return ResourceManager.GetString("_0ErreursDAngleInterneDeBordureDétectéesSurLaCouche1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _0ErreursDeDistanceEntreLesSommetsCorrigéesSurLaCouche1() As String
            Get
                Return ResourceManager.GetString("_0ErreursDeDistanceEntreLesSommetsCorrigéesSurLaCouche1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _0ErreursDeDistanceEntreLesSommetsDétectéesSurLaCouche1() As String
            Get
                Return ResourceManager.GetString("_0ErreursDeDistanceEntreLesSommetsDétectéesSurLaCouche1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _0ErreursDeProximitéDesSegmentsInterGéométrieDétectéesSurLaCouche1() As String
            Get
                Return ResourceManager.GetString("_0ErreursDeProximitéDesSegmentsInterGéométrieDétectéesSurLaCouche1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _0ErreursDeProximitéDesSegmentsIntraGéométrieDétectéesSurLaCouche1() As String
            Get
                Return ResourceManager.GetString("_0ErreursDeProximitéDesSegmentsIntraGéométrieDétectéesSurLaCouche1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _1PlacetteEnTrop() As String
            Get
                Return ResourceManager.GetString("_1PlacetteEnTrop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _1PlacetteManquante() As String
            Get
                Return ResourceManager.GetString("_1PlacetteManquante", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _Corriger() As String
            Get
                Return ResourceManager.GetString("_Corriger", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _Date() As String
            Get
                Return ResourceManager.GetString("Date", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _error() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("_error", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property _new() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("_new", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property À() As String
            Get
                Return ResourceManager.GetString("À", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property about_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("about_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property about_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("about_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property add_missing_fields_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_missing_fields_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property add_missing_fields_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_missing_fields_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property add_multiple_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_multiple_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property add_pentes_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_pentes_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property add_pentes_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_pentes_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property add_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("add_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property AfficherLeModèleDePentesLiDAR() As String
            Get
                Return ResourceManager.GetString("AfficherLeModèleDePentesLiDAR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AfficherLesClassesDePentesNumériques() As String
            Get
                Return ResourceManager.GetString("AfficherLesClassesDePentesNumériques", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AjoutDesChamps() As String
            Get
                Return ResourceManager.GetString("AjoutDesChamps", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AjoutDesEntités() As String
            Get
                Return ResourceManager.GetString("AjoutDesEntités", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AjouterLaValeurM() As String
            Get
                Return ResourceManager.GetString("AjouterLaValeurM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AjouterLaValeurZ() As String
            Get
                Return ResourceManager.GetString("AjouterLaValeurZ", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AnalyseEtCorrectionGéométriqueBasésSurLesParamètresDeLaNormeDÉchangeNumériquePourLeRapportDActivitéTechniqueEtFinancierZALDABEX() As String
            Get
                Return ResourceManager.GetString("AnalyseEtCorrectionGéométriqueBasésSurLesParamètresDeLaNormeDÉchangeNumériquePourL" &
                        "eRapportDActivitéTechniqueEtFinancierZALDABEX", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AnalyseLesGéométriesPourIdentifierLesEntitésSeChevauchantEtGénèreUneCoucheDesZonesDeSuperposition() As String
            Get
                Return ResourceManager.GetString("AnalyseLesGéométriesPourIdentifierLesEntitésSeChevauchantEtGénèreUneCoucheDesZonesDe" &
                        "Superposition", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Angle2() As String
            Get
                Return ResourceManager.GetString("Angle2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AngleInterneDeBordure() As String
            Get
                Return ResourceManager.GetString("AngleInterneDeBordure", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AnglesInternesDeBordures() As String
            Get
                Return ResourceManager.GetString("AnglesInternesDeBordures", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Annuler() As String
            Get
                Return ResourceManager.GetString("Annuler", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ÀPartirDUneCoucheDePolygonesAyantDesTrouéesCréationDUneNouvelleCoucheQuiContiendraUniquementLesPolygonesDesTrouées() As String
            Get
                Return ResourceManager.GetString("ÀPartirDUneCoucheDePolygonesAyantDesTrouéesCréationDUneNouvelleCoucheQuiContiendraU" &
                        "niquementLesPolygonesDesTrouées", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Aperçu() As String
            Get
                Return ResourceManager.GetString("Aperçu", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Appareil() As String
            Get
                Return ResourceManager.GetString("Appareil", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AppareilAndroid() As String
            Get
                Return ResourceManager.GetString("AppareilAndroid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Archive() As String
            Get
                Return ResourceManager.GetString("Archive", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Attention() As String
            Get
                Return ResourceManager.GetString("Attention", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property attributes_table_all_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("attributes_table_all_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property attributes_table_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("attributes_table_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property attributes_table_selection_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("attributes_table_selection_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property attributes_table_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("attributes_table_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property AucunAvertissement() As String
            Get
                Return ResourceManager.GetString("AucunAvertissement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Aucune() As String
            Get
                Return ResourceManager.GetString("Aucune", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Aucune2() As String
            Get
                Return ResourceManager.GetString("Aucune2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AucuneCoucheAyantLeMêmeNomDétectée() As String
            Get
                Return ResourceManager.GetString("AucuneCoucheAyantLeMêmeNomDétectée", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AucuneCoucheZMDétectéeDansCetteCarte() As String
            Get
                Return ResourceManager.GetString("AucuneCoucheZMDétectéeDansCetteCarte", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AucuneDonnéeTrouvéeDansLeFichier() As String
            Get
                Return ResourceManager.GetString("AucuneDonnéeTrouvéeDansLeFichier", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AucuneEntitéTrouvéePourLaCouche0LaCoucheNAPasÉtéCréée() As String
            Get
                Return ResourceManager.GetString("AucuneEntitéTrouvéePourLaCouche0LaCoucheNAPasÉtéCréée", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AucuneErreur() As String
            Get
                Return ResourceManager.GetString("AucuneErreur", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AucuneErreurDétectéePourLaCouche() As String
            Get
                Return ResourceManager.GetString("AucuneErreurDétectéePourLaCouche", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AucuneGéométrie() As String
            Get
                Return ResourceManager.GetString("AucuneGéométrie", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AucunFichierPourLeTransfertMTP() As String
            Get
                Return ResourceManager.GetString("AucunFichierPourLeTransfertMTP", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property autopan_off_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("autopan_off_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property autopan_off_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("autopan_off_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property autopan_on_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("autopan_on_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property autopan_on_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("autopan_on_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property AvertissementCetOutilUtiliseUniquementLesBandesRougeVertBleuEtAlpha() As String
            Get
                Return ResourceManager.GetString("AvertissementCetOutilUtiliseUniquementLesBandesRougeVertBleuEtAlpha", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property background_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("background_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property BiDirectionnelle() As String
            Get
                Return ResourceManager.GetString("BiDirectionnelle", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property buffer_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("buffer_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property buffer_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("buffer_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property BuildDate() As String
            Get
                Return ResourceManager.GetString("BuildDate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property calculate_area_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("calculate_area_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property calculate_length_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("calculate_length_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property calculate_perimeter_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("calculate_perimeter_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property CalculDesPlacettes() As String
            Get
                Return ResourceManager.GetString("CalculDesPlacettes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CalculDeSuperficie() As String
            Get
                Return ResourceManager.GetString("CalculDeSuperficie", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CalculEnCours() As String
            Get
                Return ResourceManager.GetString("CalculEnCours", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CalculerSuperficieDesÉléments() As String
            Get
                Return ResourceManager.GetString("CalculerSuperficieDesÉléments", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CalculerSuperficieEtLongueur() As String
            Get
                Return ResourceManager.GetString("CalculerSuperficieEtLongueur", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property calendar_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("calendar_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property cancel_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cancel_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property cancel_mask() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cancel_mask", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property cancel_mask_red() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cancel_mask_red", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property cancel_mask_red2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cancel_mask_red2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property cancel_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cancel_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property cancelRed() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cancelRed", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property capture_waypoint_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("capture_waypoint_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property capture_waypoint_mask() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("capture_waypoint_mask", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property capture_waypoint_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("capture_waypoint_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property capture_waypoint_white() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("capture_waypoint_white", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Caractère() As String
            Get
                Return ResourceManager.GetString("Caractère", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CaractèreInvalide() As String
            Get
                Return ResourceManager.GetString("CaractèreInvalide", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Caractéristiques() As String
            Get
                Return ResourceManager.GetString("Caractéristiques", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CarteMémoire() As String
            Get
                Return ResourceManager.GetString("CarteMémoire", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Catégorie() As String
            Get
                Return ResourceManager.GetString("Catégorie", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property center_on_gps_off() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("center_on_gps_off", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property center_on_gps_off_white() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("center_on_gps_off_white", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property center_on_gps_on() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("center_on_gps_on", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property center_on_gps_on_white() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("center_on_gps_on_white", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property CertainsChampsDÉtiquetteOntUneLongueurDePlusDe50LesValeursDeCesChampsSerontTronquéesÀ50CaractèreMaximumVoulezVousContinuer() As String
            Get
                Return ResourceManager.GetString("CertainsChampsDÉtiquetteOntUneLongueurDePlusDe50LesValeursDeCesChampsSerontTronquée" &
                        "sÀ50CaractèreMaximumVoulezVousContinuer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CertainsGéométriesInvalidesNOntPasÉtéExportéesDansLesCouchesSuivantes() As String
            Get
                Return ResourceManager.GetString("CertainsGéométriesInvalidesNOntPasÉtéExportéesDansLesCouchesSuivantes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CetteOpérationVaFaireDépasserLeNombreMaximumDélémentsGraphiques() As String
            Get
                Return ResourceManager.GetString("CetteOpérationVaFaireDépasserLeNombreMaximumDélémentsGraphiques", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CetteOptionPeutRalentifSignificativementLAffichageDesCouches() As String
            Get
                Return ResourceManager.GetString("CetteOptionPeutRalentifSignificativementLAffichageDesCouches", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChampPourÉlévationZ() As String
            Get
                Return ResourceManager.GetString("ChampPourÉlévationZ", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChampPourItinéraireM() As String
            Get
                Return ResourceManager.GetString("ChampPourItinéraireM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Champs3() As String
            Get
                Return ResourceManager.GetString("Champs3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChangementsTerminés() As String
            Get
                Return ResourceManager.GetString("ChangementsTerminés", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChargementDesEnsemblesDeDéfinitionsPour() As String
            Get
                Return ResourceManager.GetString("ChargementDesEnsemblesDeDéfinitionsPour", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ChoisirLaDate() As String
            Get
                Return ResourceManager.GetString("ChoisirLaDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ClasseDePenteNumérique() As String
            Get
                Return ResourceManager.GetString("ClasseDePenteNumérique", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property clean_geodatabase_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("clean_geodatabase_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property clean_geodatabase_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("clean_geodatabase_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property clean_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("clean_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property clean_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("clean_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property clear_selection_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("clear_selection_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property clear_selection_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("clear_selection_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property clear_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("clear_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ClickHere() As String
            Get
                Return ResourceManager.GetString("ClickHere", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property clip_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("clip_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property clip_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("clip_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Cloud() As String
            Get
                Return ResourceManager.GetString("Cloud", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property collapse() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("collapse", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Configuration() As String
            Get
                Return ResourceManager.GetString("Configuration", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConfigurationDuPortail() As String
            Get
                Return ResourceManager.GetString("ConfigurationDuPortail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property confirm_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("confirm_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property confirm_mask() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("confirm_mask", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property confirm_mask_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("confirm_mask_green", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property confirm_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("confirm_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Confirmer() As String
            Get
                Return ResourceManager.GetString("Confirmer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property connect_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("connect_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property consult_catalog_large() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("consult_catalog_large", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property consult_catalog_small() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("consult_catalog_small", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ContraintesDeSolMince() As String
            Get
                Return ResourceManager.GetString("ContraintesDeSolMince", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ContraintesDOrniérage() As String
            Get
                Return ResourceManager.GetString("ContraintesDOrniérage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConversionDesPolygonesEnPolylignes() As String
            Get
                Return ResourceManager.GetString("ConversionDesPolygonesEnPolylignes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConversionZMVers2D() As String
            Get
                Return ResourceManager.GetString("ConversionZMVers2D", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConvertirDesGéométries() As String
            Get
                Return ResourceManager.GetString("ConvertirDesGéométries", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConvertirGéométries() As String
            Get
                Return ResourceManager.GetString("ConvertirGéométries", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConvertirVersHeureLocale() As String
            Get
                Return ResourceManager.GetString("ConvertirVersHeureLocale", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
