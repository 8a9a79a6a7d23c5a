' Multi-binding converter that returns True when at least one bound value reads as True. Unset
' values and values that cannot be parsed count as False.
Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace WpfConverters
    Public Class BooleansOrConverter
        Inherits SingletonMarkup(Of BooleansOrConverter)
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
            Implements IMultiValueConverter.Convert

            ' The result starts as False, so an empty values array gives False.
            Dim result = False
            For Each value In values
                Dim boolValue = False

                If Not (value Is DependencyProperty.UnsetValue) Then
                    ' The value is converted to its text before parsing. Boolean True becomes
                    ' "True" and parses, but an Integer 1 becomes "1", fails to parse, and leaves
                    ' boolValue False.
                    Boolean.TryParse(value, boolValue)
                End If

                result = (result Or boolValue)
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
