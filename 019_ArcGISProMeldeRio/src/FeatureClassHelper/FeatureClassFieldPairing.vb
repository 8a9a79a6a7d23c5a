' Describes one field's schema (type, input name, length, precision, scale) with an output name
' assigned later through SetOutputFieldName.
Imports ArcGIS.Core.Data

Namespace FeatureClassHelper
Public Class FeatureClassFieldPairing

    Public ReadOnly Property FieldType As FieldType

    Public ReadOnly Property InputFieldName As String

    Public ReadOnly Property FieldLength As Integer

    Public ReadOnly Property FieldPrecision As Integer

    Public ReadOnly Property FieldScale As Integer

    Private _outputFieldName As String

    Public ReadOnly Property OutputFieldName As String
        Get
            Return _outputFieldName
        End Get
    End Property


    ''' <summary>
    ''' Length defaults to 0 and precision to -1, and scale is always set to 0.
    ''' </summary>
    Public Sub New(fieldType As FieldType, fieldName As String, Optional fieldLength As Integer = 0, Optional fieldPrecision As Integer = -1)

        Me.FieldType = fieldType
        Me.InputFieldName = fieldName
        Me.FieldLength = fieldLength
        Me.FieldPrecision = fieldPrecision
        Me.FieldScale = 0

    End Sub

    ''' <summary>
    ''' OutputFieldName stays Nothing until this is called.
    ''' </summary>
    Public Sub SetOutputFieldName(name As String)
        _outputFieldName = name
    End Sub


End Class
End Namespace
