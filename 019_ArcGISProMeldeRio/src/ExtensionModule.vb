' Provides extension methods for ArcGIS Pro add-in code. They find the WPF window that hosts an
' element, add graphics while keeping a per-map element limit, list field names usable for labels,
' read a feature class's shape field name, and read row or feature values with a type-based
' substitute for Nothing. The methods are independent of one another. AddElementsWithLimitCheck
' reads the active map view, so it needs one to be open.
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Layouts
Imports ArcGIS.Desktop.Mapping
Imports System.Windows
Imports System.Windows.Media

Module ExtensionModule

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetParentWindow(child As DependencyObject) As Window
        ' The method climbs the visual tree one parent per call, recursing until it reaches a
        ' Window. It returns Nothing at the tree's root, for example for an element not yet placed
        ' in any window.
        Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)

        If parentObject Is Nothing Then
            Return Nothing
        End If

        Dim parent As Window = TryCast(parentObject, Window)

        If parent Is Nothing Then
            Return GetParentWindow(parentObject)
        End If
        Return parent
    End Function

    ''' <summary>
    ''' Adds elements to the GraphicsLayer
    ''' </summary>
    ''' <param name="layer">Layer to add graphics to</param>
    ''' <param name="graphics">Collection of graphics to add</param>
    ''' <returns>A collection of GraphicElement corresponding to the graphics input parameter.</returns>
    ''' <ArcGISProVersion>1.2</ArcGISProVersion>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AddElementsWithLimitCheck(layer As GraphicsLayer, graphics As IEnumerable(Of CIMGraphic)) As IEnumerable(Of GraphicElement)

        ' The count covers every connected graphics layer in the active map, and the flattened
        ' list includes layers nested in group layers, so the limit applies to the whole map
        ' rather than to the target layer.
        Dim totalElements As Integer = MapView.Active.Map.GetLayersAsFlattenedList() _
                    .OfType(Of GraphicsLayer)() _
                    .Where(Function(x) x.ConnectionStatus = ConnectionStatus.Connected) _
                    .Sum(Function(x) x.GetElements().Count)

        ' With 3990 existing elements, adding 9 gives 3999 and succeeds, while adding 10 gives
        ' 4000 and throws. The thrown message, in French, asks the user to delete graphics or
        ' change settings to create fewer.
        If totalElements + graphics.Count < 4000 Then
            Return layer.AddElements(graphics)
        Else
            Throw New ApplicationException("La création d'éléments graphiques va dépasser la limite de 4000 par carte. Veuillez effacer des éléments graphiques existant ou vérifier vos paramètres pour réduire le nombre de graphiques créés. ")
        End If

    End Function


    <System.Runtime.CompilerServices.Extension()>
    Public Function GetFieldsForLabel(layer As FeatureLayer, Optional additionalExceptions As List(Of String) = Nothing) As List(Of String)
        ' Field names and extra exceptions are both upper-cased before comparison, so "Shape" or
        ' "objectid" are excluded too. Only exact names are excluded, so "SHAPE_Length" is kept.
        Dim exceptions As New List(Of String) From {"FID", "OBJECTID", "SHAPE"}
        If Not additionalExceptions Is Nothing Then
            exceptions.AddRange(additionalExceptions.Select(Function(x) x.ToUpper).ToList)
        End If
        Return layer.GetTable().GetDefinition().GetFields().Select(Function(x) x.Name).Where(Function(x) Not exceptions.Contains(x.ToUpper)).ToList()
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ItemNotNull(feature As Feature,
                                fieldName As String,
                                fieldType As FieldType)
        ' When the value is Nothing, String fields give an empty string and every other type gives
        ' 0. Unlike GetFieldTypeDefaultValue, Blob and XML fields also get 0 here.
        If Not IsNothing(feature(fieldName)) Then
            Return feature(fieldName)
        Else
            Select Case fieldType
                Case FieldType.String
                    Return ""
                Case Else
                    Return 0
            End Select
        End If
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetShapeField(ByVal featureClass As FeatureClass) As String
        ' The definition is disposed as soon as its shape field name has been read.
        Using fcDef = featureClass.GetDefinition()
            Return fcDef.GetShapeField()
        End Using
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ItemNotNull(row As Row,
                                fieldName As String,
                                fieldType As FieldType)
        ' This overload behaves like the Feature overload but applies to any Row.
        If Not IsNothing(row(fieldName)) Then
            Return row(fieldName)
        Else
            Select Case fieldType
                Case FieldType.String
                    Return ""
                Case Else
                    Return 0
            End Select
        End If
    End Function
End Module
