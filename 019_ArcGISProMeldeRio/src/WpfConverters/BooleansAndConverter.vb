' Multi-binding converter that returns True only when every bound value converts to True. A value
' that is not yet set counts as False.
Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace WpfConverters
    Public Class BooleansAndConverter
        Inherits SingletonMarkup(Of BooleansAndConverter)
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert

            ' The result starts as True, so an empty values array gives True.
            Dim result = True
            For Each value In values
                Dim boolValue = False

                If Not (value Is DependencyProperty.UnsetValue) Then
                    ' CBool turns Nothing into False and a nonzero number into True. It throws for
                    ' a value it cannot convert, such as the text "yes".
                    boolValue = CBool(value)
                End If

                ' A plain And keeps evaluating every value instead of stopping at the first False.
                result = (result And boolValue)
            Next

            Return result
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) _
            As Object() _
            Implements IMultiValueConverter.ConvertBack

            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
