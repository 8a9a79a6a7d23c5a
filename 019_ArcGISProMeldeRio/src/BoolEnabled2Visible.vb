Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>True (enabled) shows, False collapses.</summary>
Public Class BoolEnabled2Visible
    Implements IValueConverter

    ''' <summary>
    ''' Only a boxed Boolean True gives Visible. Nothing, a string such as "True" or any other type
    ''' gives Collapsed, because the type test runs before CBool.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Visible, Visibility.Collapsed)
    End Function

    ''' <summary>
    ''' Visible gives True. Hidden, Collapsed and any value that is not a Visibility all give False.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible
    End Function
End Class

''' <summary>The other way round: Visible gives True (enabled), anything else False.</summary>
Public Class BoolEnabled2Visible2
    Implements IValueConverter

    ''' <summary>
    ''' These are the two tests of the class above with their directions swapped, so a Boolean
    ''' passed to Convert always gives False.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible
    End Function

    ''' <summary>
    ''' Hidden is never produced here: True gives Visible and everything else gives Collapsed.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Visible, Visibility.Collapsed)
    End Function
End Class
