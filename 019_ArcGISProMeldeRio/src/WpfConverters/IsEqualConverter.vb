' Equality converters for both single and multi-bindings. The single form compares the bound value
' with the converter parameter. The multi form checks that every bound value is equal to the
' others.
Namespace WpfConverters
    Public Class IsEqualConverter
        Inherits SingletonMarkup(Of IsEqualConverter)
        Implements Windows.Data.IValueConverter

        Implements Windows.Data.IMultiValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
            ' Uses the value's own Equals, so the types must match. A bound Integer 5 against a
            ' parameter written as text "5" in XAML gives False.
            Return value IsNot Nothing AndAlso value.Equals(parameter)
        End Function

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IMultiValueConverter.Convert
            ' Any Nothing makes the result False before the values are compared.
            If values.Any(Function(val) val Is Nothing) Then Return False
            ' Distinct uses default equality: {1, 1, 1} leaves one distinct value and gives True.
            ' An empty array leaves zero and gives False.
            Return values.Distinct.Count = 1
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
            ' Returns the parameter when the incoming value is true; otherwise the source is left as it is.
            If TypeOf value Is Boolean AndAlso CBool(value) Then Return parameter
            Return Windows.Data.Binding.DoNothing
        End Function
        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements Windows.Data.IMultiValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
