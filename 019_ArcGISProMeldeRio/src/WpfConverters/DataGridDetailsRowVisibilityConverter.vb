' Converts a Visibility to a Boolean for a binding and converts a Boolean back to Visibility.
Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace WpfConverters
    Public Class DataGridDetailsRowVisibilityConverter
        Inherits SingletonMarkup(Of DataGridDetailsRowVisibilityConverter)
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

            ' True only for a boxed Visibility equal to Visible. Hidden, Collapsed, Nothing or any
            ' non-Visibility value all give False.
            Return value IsNot Nothing AndAlso TypeOf value Is Visibility AndAlso CByte(value) = Visibility.Visible
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
            As Object _
            Implements IValueConverter.ConvertBack

            ' Because False maps to Collapsed, Hidden is never produced, so a Hidden source does
            ' not round-trip.
            If CBool(value) Then
                Return Visibility.Visible
            End If

            Return Visibility.Collapsed
        End Function
    End Class
End Namespace
