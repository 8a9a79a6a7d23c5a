Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace WpfConverters
    ''' <summary>
    ''' One-way converter that negates the bound value. Unlike the others it does not inherit
    ''' SingletonMarkup, so XAML must create an instance of it.
    ''' </summary>
    Public Class ReverseBoolConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

            ' Not is applied late-bound to the boxed value: True gives False. An Integer is
            ' complemented bit by bit instead, so 0 gives -1.
            Return Not value
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
            As Object _
            Implements IValueConverter.ConvertBack

            Throw New System.InvalidOperationException("Converter cannot convert back.")
        End Function
    End Class
End Namespace
