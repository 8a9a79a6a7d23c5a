' Multi-binding converter that expects exactly two esriGeometryType values. It reports whether the
' first one, in binding order, is lower than the second.
Imports System.Globalization
Imports ArcGIS.Core.CIM
Imports System.Windows.Data
Imports System.Linq

Namespace WpfConverters
    Public Class IsGeometryTypeLowerDimension
        Inherits SingletonMarkup(Of IsGeometryTypeLowerDimension)
        Implements IMultiValueConverter

        Public Function Convert(values() As Object,
                         targetType As System.Type,
                         parameter As Object,
                         culture As CultureInfo) _
            As Object Implements IMultiValueConverter.Convert

            ' OfType drops Nothing and values of other types. So a missing or wrong-typed value
            ' makes the count differ from 2, and the result is False.
            If values.Count <> 2 OrElse
           values.OfType(Of esriGeometryType).Count <> 2 Then

                Return False
            End If

            ' Compares the underlying numeric values of the two enum members. With equal types,
            ' the result is False.
            Return values.OfType(Of esriGeometryType).First <
               values.OfType(Of esriGeometryType).Last
        End Function

        Public Function ConvertBack(value As Object,
                             targetTypes() As System.Type,
                             parameter As Object,
                             culture As CultureInfo) _
            As Object() Implements IMultiValueConverter.ConvertBack

            Throw New NotSupportedException()
        End Function

    End Class
End Namespace
