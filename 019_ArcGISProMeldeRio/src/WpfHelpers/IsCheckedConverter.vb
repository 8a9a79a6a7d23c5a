Imports System.Globalization
Imports System.Windows.Data

Namespace WpfHelpers
''' <summary>
''' A radio button bound to a number setting: checked when the setting equals the button's value
''' (ConverterParameter, an enum member); checking it stores that value.
''' </summary>
Public Class IsCheckedConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return value IsNot Nothing AndAlso parameter IsNot Nothing AndAlso CInt(value) = CInt(parameter)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf value Is Boolean AndAlso CBool(value) Then Return CInt(parameter)
        Return Binding.DoNothing
    End Function
End Class
End Namespace
