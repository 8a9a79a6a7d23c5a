Imports System.Runtime.CompilerServices
Imports ArcGIS.Core.Data

''' <summary>Reading features and feature classes the way the tasks copy them.</summary>
Public Module FeatureExtensions

    ''' <summary>
    ''' The value of a field, with a database null given as Nothing so it can be written to another
    ''' feature as is.
    ''' </summary>
    <Extension>
    Public Function ItemNotNull(row As Row, fieldName As String, fieldType As FieldType) As Object
        Dim value = row(fieldName)
        If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
        Return value
    End Function

    <Extension>
    Public Function GetShapeField(featureClass As FeatureClass) As String
        Using definition = featureClass.GetDefinition()
            Return definition.GetShapeField()
        End Using
    End Function

End Module
