Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports ArcGISPro_MeldeRio.FileHelper

Namespace Converters
''' <summary>A file of a list (IFile) shown by its name.</summary>
Public Class FileClassToStringConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' This never returns Nothing: an IFile gives its Name, any other value gives its ToString,
        ' and Nothing gives the empty string.
        Return If(TryCast(value, IFile)?.Name, If(value?.ToString(), ""))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The converter is for display only; a two-way binding on it throws when the target
        ' changes.
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>A file (FileInfo) shown by its full path.</summary>
Public Class FileInfoToFilePathConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The fallbacks are the same as above, with the full path used for a FileInfo.
        Return If(TryCast(value, IO.FileInfo)?.FullName, If(value?.ToString(), ""))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Typed text becomes a FileInfo for that path, and the file need not exist. Nothing stays
        ' Nothing.
        Return If(value Is Nothing, Nothing, New IO.FileInfo(value.ToString()))
    End Function
End Class

''' <summary>Shows what belongs to track points (a count above zero), collapses it otherwise.</summary>
Public Class TrackPointVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Numbers and numeric text both count: 3 or "3" is shown, while 0, -1, "abc" and Nothing
        ' collapse.
        Return If(value IsNot Nothing AndAlso IsNumeric(value) AndAlso CDbl(value) > 0, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>A date shown in the current culture (short date and time); text typed back is read the same way.</summary>
Public Class DateTimeConverterControl
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The "g" format is the short date followed by the short time, in the binding's culture.
        ' Values that are not dates pass through unchanged.
        If TypeOf value Is DateTime Then Return CType(value, DateTime).ToString("g", culture)
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim result As DateTime
        ' Text that does not parse, including empty text, returns Binding.DoNothing, so the source
        ' keeps its previous date instead of receiving a bad one.
        If DateTime.TryParse(If(value?.ToString(), ""), culture, DateTimeStyles.None, result) Then Return result
        Return Binding.DoNothing
    End Function
End Class
End Namespace
