Imports System.Globalization
Imports System.Text
Imports ArcGIS.Core.Data
Imports ArcGIS.Desktop.Core.Geoprocessing
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Mapping

Namespace FeatureClassHelper
''' <summary>
''' Names and fields of feature classes: valid names (letters, digits and underscores, starting
''' with a letter), the output names of copied fields, and fields added to an output layer.
''' </summary>
Public Module FeatureClassHelper

    ''' <summary>
    ''' Letters, digits and underscores are kept, anything else becomes an underscore; a name not
    ''' starting with a letter gets an "F" in front. "2e coupe" becomes "F2e_coupe".
    ''' </summary>
    Public Function GetValidFieldName(name As String) As String
        Dim result As New StringBuilder()
        For Each c In If(name, "")
            result.Append(If(Char.IsLetterOrDigit(c) OrElse c = "_"c, c, "_"c))
        Next
        If result.Length = 0 OrElse Not Char.IsLetter(result(0)) Then result.Insert(0, "F")
        Return result.ToString()
    End Function

    ''' <summary>
    ''' Same rule as field names; with removeAccents, accented letters lose their accent ("é" gives
    ''' "e"), for readers that take plain ASCII names only.
    ''' </summary>
    Public Function GetValidFeatureClassName(name As String, removeAccents As Boolean) As String
        If removeAccents Then
            Dim plain As New StringBuilder()
            For Each c In If(name, "").Normalize(NormalizationForm.FormD)
                If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then plain.Append(c)
            Next
            name = plain.ToString().Normalize(NormalizationForm.FormC)
        End If
        Return GetValidFieldName(name)
    End Function

    ''' <summary>
    ''' Gives each field the name it takes in the output layer: its valid name, kept when the layer
    ''' already has a field of that name and type (the values go there), else made unique with a
    ''' number ("Ident_1"). A field named twice is kept once.
    ''' </summary>
    Public Function ValidateOutputFieldNames(fields As IEnumerable(Of FeatureClassFieldPairing), outputLayer As FeatureLayer) As List(Of FeatureClassFieldPairing)
        Dim existing = outputLayer.GetTable().GetDefinition().GetFields()
        Dim result As New List(Of FeatureClassFieldPairing)
        For Each field In If(fields, Enumerable.Empty(Of FeatureClassFieldPairing)).Distinct(New FeatureClassFieldPairingComparer)
            Dim baseName = GetValidFieldName(field.InputFieldName)
            Dim outputName = baseName
            Dim index = 1
            While existing.Any(Function(f) String.Equals(f.Name, outputName, StringComparison.OrdinalIgnoreCase) AndAlso (f.FieldType <> field.FieldType OrElse Not f.IsEditable)) OrElse
                  result.Any(Function(r) String.Equals(r.OutputFieldName, outputName, StringComparison.OrdinalIgnoreCase))
                outputName = baseName & "_" & index.ToString()
                index += 1
            End While
            field.SetOutputFieldName(outputName)
            result.Add(field)
        Next
        Return result
    End Function

    ''' <summary>The validated fields the output layer holds (and can write).</summary>
    Public Function GetFieldsToWrite(validatedFields As List(Of FeatureClassFieldPairing), outputLayer As FeatureLayer) As List(Of FeatureClassFieldPairing)
        Dim outputFields = outputLayer.GetTable().GetDefinition().GetFields()
        Return If(validatedFields, New List(Of FeatureClassFieldPairing)).Where(Function(v) outputFields.Any(Function(f) f.IsEditable AndAlso String.Equals(f.Name, v.OutputFieldName, StringComparison.OrdinalIgnoreCase))).ToList()
    End Function

    ''' <summary>Adds to the layer's feature class (geoprocessing tool AddField) the fields it lacks.</summary>
    Public Async Function AddFieldsToFeatureClass(fields As List(Of FeatureClassFieldPairing), outputLayer As FeatureLayer) As Task
        For Each field In fields
            Dim exists = Await QueuedTask.Run(Function() outputLayer.GetTable().GetDefinition().FindField(field.OutputFieldName) >= 0)
            If exists Then Continue For
            Dim parameters = Geoprocessing.MakeValueArray(outputLayer, field.OutputFieldName, GetFieldTypeName(field.FieldType),
                                                          If(field.FieldPrecision < 0, "", field.FieldPrecision.ToString()), "",
                                                          If(field.FieldLength > 0, field.FieldLength.ToString(), ""))
            Dim result = Await Geoprocessing.ExecuteToolAsync("management.AddField", parameters, Nothing, Nothing, GPExecuteToolFlags.None)
            If result.IsFailed Then
                Throw New ApplicationException(String.Format(My.Resources.LAjoutDesChampsDansLaCouche0NAPasFonctionné1, outputLayer.Name,
                                                             String.Join(vbNewLine, result.ErrorMessages.Select(Function(m) m.Text))))
            End If
        Next
    End Function

    Private Function GetFieldTypeName(fieldType As FieldType) As String
        Select Case fieldType
            Case FieldType.SmallInteger : Return "SHORT"
            Case FieldType.Integer : Return "LONG"
            Case FieldType.Single : Return "FLOAT"
            Case FieldType.Double : Return "DOUBLE"
            Case FieldType.Date : Return "DATE"
            Case FieldType.Blob : Return "BLOB"
            Case FieldType.GUID : Return "GUID"
            Case Else : Return "TEXT"
        End Select
    End Function

    ''' <summary>
    ''' Turns the layer's label expressions written with bracketed fields ("[NOM] &amp; [NO]") into
    ''' the expression language the mobile map reads ("$feature.NOM + $feature.NO").
    ''' </summary>
    Public Async Function ConvertLabelExpressionAsync(featureLayer As FeatureLayer) As Task
        Await QueuedTask.Run(Sub()
                                 For Each labelClass In featureLayer.LabelClasses
                                     Dim expression = If(labelClass.Expression, "")
                                     If Not expression.Contains("[") Then Continue For
                                     expression = Text.RegularExpressions.Regex.Replace(expression, "\[([^\]]+)\]", "$$feature.$1")
                                     labelClass.SetExpression(expression.Replace(" & ", " + "))
                                 Next
                             End Sub)
    End Function

End Module

''' <summary>Two pairings are the same field when their input names match, whatever the case.</summary>
Public Class FeatureClassFieldPairingComparer
    Implements IEqualityComparer(Of FeatureClassFieldPairing)

    Public Overloads Function Equals(x As FeatureClassFieldPairing, y As FeatureClassFieldPairing) As Boolean Implements IEqualityComparer(Of FeatureClassFieldPairing).Equals
        Return String.Equals(x?.InputFieldName, y?.InputFieldName, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Overloads Function GetHashCode(obj As FeatureClassFieldPairing) As Integer Implements IEqualityComparer(Of FeatureClassFieldPairing).GetHashCode
        Return If(obj?.InputFieldName, "").ToUpperInvariant().GetHashCode()
    End Function
End Class
End Namespace
