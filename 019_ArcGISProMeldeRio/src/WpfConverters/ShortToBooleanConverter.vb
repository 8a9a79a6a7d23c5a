' Maps a Short flag to a Boolean and back, with 1 meaning True.
Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace WpfConverters
    Public Class ShortToBooleanConverter
        Inherits SingletonMarkup(Of ShortToBooleanConverter)
        Implements IValueConverter

#Region "Singleton"

        ''' <summary>
        ''' Backing field for GetInstance. It is created on first request and reused afterwards.
        ''' </summary>
        Private Shared _shortToBooleanConverter As ShortToBooleanConverter

        Public Shared Function GetInstance() As Object
            If _shortToBooleanConverter Is Nothing Then
                _shortToBooleanConverter = New ShortToBooleanConverter()
            End If
            Return _shortToBooleanConverter
        End Function

#End Region
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

            ' Equals(1S) matches only a boxed Short 1. An Integer 1 or a Short 2 both give False.
            Return value.Equals(1S)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
            As Object _
            Implements IValueConverter.ConvertBack

            ' True writes 1S and False writes 0S. A source value other than 0 or 1 shows as False
            ' and comes back as 0.
            Return If(CBool(value), 1S, 0S)
        End Function
    End Class
End Namespace
