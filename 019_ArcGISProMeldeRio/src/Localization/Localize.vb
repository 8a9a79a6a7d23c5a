Imports System.Windows.Markup

Namespace Localization
''' <summary>Text of the add-in's resources under a key (the key itself when there is none), as a markup extension.</summary>
Public Class Localize
    Inherits MarkupExtension

    Public Property Key As String

    Public Sub New()
    End Sub

    Public Sub New(key As String)
        Me.Key = key
    End Sub

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return If(My.Resources.ResourceManager.GetString(Key, My.Resources.Culture), Key)
    End Function
End Class
End Namespace
