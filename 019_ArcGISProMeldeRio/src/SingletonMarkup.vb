Imports System.Windows.Markup

''' <summary>
''' Classe générique abstraite fournissant une instance unique de T comme extension de balisage
''' </summary>
Public MustInherit Class SingletonMarkup(Of T As New)
    Inherits MarkupExtension
#Region "Attributs"
    ''' <summary>
    ''' Shared per closed type T, so every XAML use of one subclass gets the same object. T must
    ''' hold no per-use state.
    ''' </summary>
    Private Shared _converter As T = Nothing
#End Region

#Region "Fonctions"
    ''' <summary>
    ''' Méthode requise par Markup
    ''' </summary>
    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        If _converter Is Nothing Then _converter = New T()

        Return _converter
    End Function
#End Region

End Class
