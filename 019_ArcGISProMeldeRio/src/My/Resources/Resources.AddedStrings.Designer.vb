Option Strict On
Option Explicit On

Namespace My.Resources

    Partial Friend Module Resources

        Friend ReadOnly Property ExportLayersFromGSFNAV14ToGSFNAV30BasedOnMyteAndroid() As String
            Get
                Return ResourceManager.GetString("ExportLayersFromGSFNAV14ToGSFNAV30BasedOnMyteAndroid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ModifierLeNomDeFichier() As String
            Get
                Return ResourceManager.GetString("ModifierLeNomDeFichier", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NomDeFichier() As String
            Get
                Return ResourceManager.GetString("NomDeFichier", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NomDuFichier() As String
            Get
                Return ResourceManager.GetString("NomDuFichier", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Nom_de_la_carte() As String
            Get
                Return ResourceManager.GetString("Nom_de_la_carte", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NutiliserQueLesElementsSélectionné() As String
            Get
                Return ResourceManager.GetString("NutiliserQueLesElementsSélectionné", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OK() As String
            Get
                Return ResourceManager.GetString("OK", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RafraichirLaListeDesPériphériques() As String
            Get
                Return ResourceManager.GetString("RafraichirLaListeDesPériphériques", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TaillDuFichier() As String
            Get
                Return ResourceManager.GetString("TaillDuFichier", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TypeDeSortie() As String
            Get
                Return ResourceManager.GetString("TypeDeSortie", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
