' One-way converter that reports whether the bound value is above zero, using a late-bound
' comparison. A bound 3 gives True, while 0 or -2 gives False.
Imports System.Globalization
Imports System.Windows.Data

Namespace WpfConverters
    Public Class IsGreaterThanZeroConverter
        Inherits SingletonMarkup(Of IsGreaterThanZeroConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return value > 0
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class

End Namespace
