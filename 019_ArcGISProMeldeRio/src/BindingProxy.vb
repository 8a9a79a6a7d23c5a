' Holds one arbitrary object in its Data dependency property. Because it derives from Freezable,
' it can be declared as a resource and still take part in data binding.
Imports System.Windows

Public Class BindingProxy
    Inherits Freezable

    ''' <summary>
    ''' WPF calls this when it needs a fresh copy, for example when cloning or freezing. Returning a
    ''' new BindingProxy lets the property system copy Data onto it.
    ''' </summary>
    Protected Overrides Function CreateInstanceCore() As Freezable
        Return New BindingProxy()
    End Function

    Public Shared ReadOnly DataProperty _
        As DependencyProperty = DependencyProperty.Register("Data",
                                                            GetType(Object),
                                                            GetType(BindingProxy),
                                                            New UIPropertyMetadata(Nothing))

    Public Property Data() As Object
        Get
            Return GetValue(DataProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(DataProperty, value)
        End Set
    End Property

End Class
