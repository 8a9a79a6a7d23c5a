' Multi-binding converter that ANDs all bound values like BooleansAndConverter, then maps the
' result to a Visibility. If all values are True it returns Visible; if any value is False,
' Nothing or unset it returns Collapsed.
Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace WpfConverters
    Public Class BooleansAndToVisibilityConverter
        Inherits SingletonMarkup(Of BooleansAndToVisibilityConverter)
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert

            ' Starting at True means an empty values array yields Visible.
            Dim result = True
            For Each value In values
                Dim boolValue = False

                ' Nothing and DependencyProperty.UnsetValue are both skipped, so each leaves the
                ' value as False instead of reaching CBool.
                If value IsNot Nothing AndAlso Not value.Equals(DependencyProperty.UnsetValue) Then
                    boolValue = CBool(value)
                End If

                result = (result And boolValue)
            Next

            If result Then
                Return Visibility.Visible
            Else
                ' Collapsed rather than Hidden, so the element also gives up its layout space.
                Return Visibility.Collapsed
            End If
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) _
            As Object() _
            Implements IMultiValueConverter.ConvertBack

            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
