' Generates sample points (placettes) inside the polygons of a peuplement layer and turns them
' into point features for an output feature class. BuildListOfOutputFeatures drives the flow.
' GetListOfPolygons reads, optionally groups, shrinks and filters the polygons. Each polygon is
' then filled either by a randomized search for a grid size that hits a target count or by one
' fixed grid, with SondageManager.GetPointsOnGridInPolygon placing the points. Per-polygon results
' are queued in _listOfResults, which feeds both the attribute dictionaries and the ListOfResults
' snapshot, and count mismatches in target mode are drawn on a graphics layer in the map.
Imports System.Collections.Concurrent
Imports System.Threading
Imports ArcGIS.Core.CIM
Imports ArcGIS.Core.Data
Imports ArcGIS.Core.Geometry
Imports ArcGIS.Desktop.Catalog
Imports ArcGIS.Desktop.Editing
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Framework.Threading.Tasks
Imports ArcGIS.Desktop.Layouts
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.Processing
Imports ArcGISPro_MeldeRio.FeatureClassHelper
Imports ArcGISPro_MeldeRio.Geometry
Imports System.Windows


Namespace Sondage
	''' <summary>
	''' The runtime subtype of the PlanSondageTaskParameters picks the strategy:
	''' NbPlacettePlanSondageTaskParameters for a target count, GridSizePlanSondageTaskParameters
	''' for a fixed grid; any other subtype makes BuildListOfOutputFeatures throw
	''' NotImplementedException.
	''' </summary>
	Public Class PlanSondageTask
		Inherits CreateOrUpdateFeatureLayerProcessingTask

		Protected Overrides ReadOnly Property TaskDisplayName As String
			Get
				Return My.Resources.CréerPlacettes
			End Get
		End Property

		Protected Overrides ReadOnly Property OutputGeometry As Geometry.Geometry
			Get
				Return New Geometry.Geometry(esriGeometryType.esriGeometryPoint)
			End Get
		End Property

		''' <summary>
		''' BuildListOfOutputFeatures fills exactly these four keys for every point, so renaming a
		''' field here requires the same change there.
		''' </summary>
		Protected Overrides ReadOnly Property FieldsToCreate As List(Of FeatureClassFieldPairing)
			Get
				Return New List(Of FeatureClassFieldPairing) From {
					New FeatureClassFieldPairing(FieldType.String, "NO_PE", 0, -1),
					New FeatureClassFieldPairing(FieldType.String, "NO_UE", 0, -1),
					New FeatureClassFieldPairing(FieldType.String, "AIRE_COM", 0, -1),
					New FeatureClassFieldPairing(FieldType.String, "SAISON", 0, -1)
				}
			End Get
		End Property

		''' <summary>
		''' Returns a copy of the queue's current contents, so callers can enumerate it while
		''' results are still being enqueued.
		''' </summary>
		Public ReadOnly Property ListOfResults As List(Of PlacettesPlacementResult)
			Get
				Return _listOfResults.ToList()
			End Get
		End Property

		''' <summary>
		''' Polygons are projected to this same map reference before placement, so the points and
		''' the output features agree.
		''' </summary>
		Protected Overrides ReadOnly Property SpatialReference As SpatialReference
			Get
				Return Map.SpatialReference
			End Get
		End Property

		Public Overrides ReadOnly Property Map As Map
			Get
				Return _map
			End Get
		End Property

		''' <summary>
		''' The search loop runs iterations 0 through NB_ITERATIONS inclusive, so up to 501 passes
		''' per polygon.
		''' </summary>
		Private Const NB_ITERATIONS As Integer = 500
		Private _random As New Random()
		''' <summary>
		''' Relative standard deviation of each random grid-size step: with 0.05, a size of 100
		''' moves by about 5 per standard deviation.
		''' </summary>
		Private Const GRID_SIZE_DEVIATION As Double = 0.05

#Region "Properties"
		Private ReadOnly _planSondageTaskParameters As PlanSondageTaskParameters
		Private ReadOnly _resultsToUse As List(Of PlacettesPlacementResult)
		Private ReadOnly _outputName As String
		Private ReadOnly _outputLocation As String
		Private ReadOnly _map As Map
		Private _currentPreviewGraphics As GraphicsLayer
		''' <summary>
		''' Enqueue order is one result per polygon, in polygon order, which later sets the order of
		''' NO_PE numbering.
		''' </summary>
		Private _listOfResults As New ConcurrentQueue(Of PlacettesPlacementResult)
		''' <summary>
		''' Replaced with a red X symbol each time an error marker is drawn.
		''' </summary>
		Private Shared _errorMarkerSymbol As New CIMPointSymbol

#End Region

#Region "Constructors"

		''' <summary>
		''' Output is a new feature class identified by name and location.
		''' </summary>
		Public Sub New(planSondageTaskParameters As PlanSondageTaskParameters,
					   outputName As String,
					   outputLocation As String,
					   callerWindow As Window,
					   map As Map)
			MyBase.New(outputName, outputLocation, callerWindow)

			_planSondageTaskParameters = planSondageTaskParameters

			_outputName = outputName
			_outputLocation = outputLocation

			_map = map
		End Sub

		''' <summary>
		''' Output goes into an existing feature layer; _outputName and _outputLocation stay unset
		''' on this path.
		''' </summary>
		Public Sub New(planSondageTaskParameters As PlanSondageTaskParameters,
					   outputFeatureLayerReference As FeatureLayer,
					   callerWindow As Window,
					   map As Map)
			MyBase.New(outputFeatureLayerReference, callerWindow)

			_planSondageTaskParameters = planSondageTaskParameters

			_map = map
		End Sub

#End Region

		''' <summary>
		''' Difference is the absolute gap between the target count and Points.Count, and is always
		''' 0 for fixed-grid results.
		''' </summary>
		Public Class PlacettesPlacementResult

			Public Polygon As Polygon
			Public Difference As Integer
			Public GridSizeX As Double
			Public GridSizeY As Double
			Public Offset As Windows.Vector
			Public Angle As Double
			Public Points As List(Of MapPoint)

			Public Sub New(polygon As Polygon, difference As Integer, gridSizeX As Double,
						   gridSizeY As Double, offset As Windows.Vector, angle As Double, points As List(Of MapPoint))
				Me.Polygon = polygon
				Me.Difference = difference
				Me.GridSizeX = gridSizeX
				Me.GridSizeY = gridSizeY
				Me.Offset = offset
				Me.Angle = angle
				Me.Points = points
			End Sub
		End Class

		''' <summary>
		''' Draws a red X and a text label at labelPoint when the point count misses the target;
		''' nothing is drawn when the counts match.
		''' </summary>
		Private Sub VerifyAndAddErrorIfNecessary(targetNbPlacette As Integer, points As List(Of MapPoint), labelPoint As MapPoint)
			'Comparer le nombre de placettes par rapport à la cible
			If points.Count <> targetNbPlacette Then
				Dim ErrorAttributes As New Dictionary(Of String, Object)
				Dim labelErreur As String
				If points.Count < targetNbPlacette Then
					If targetNbPlacette - points.Count = 1 Then
						labelErreur = My.Resources._1PlacetteManquante
					Else
						' Example: target 5 with 3 points gives "2" followed by the
						' PlacettesManquantes text; a gap of exactly 1 uses the singular resource
						' instead.
						labelErreur = (targetNbPlacette - points.Count).ToString & My.Resources.PlacettesManquantes
					End If
				Else
					If points.Count - targetNbPlacette = 1 Then
						labelErreur = My.Resources._1PlacetteEnTrop
					Else
						labelErreur = (points.Count - targetNbPlacette).ToString & My.Resources.PlacettesEnTrop
					End If
				End If
				ErrorAttributes.Add("label", labelErreur)

				' The graphics layer is created once per task on the first mismatch and reused for
				' every later polygon.
				If _currentPreviewGraphics Is Nothing Then
					_currentPreviewGraphics = LayerFactory.Instance.CreateLayer(Of GraphicsLayer)(New GraphicsLayerCreationParams() With {.Name = "GraphicsErreur"}, Map)
				End If

				_errorMarkerSymbol = SymbolFactory.Instance.ConstructPointSymbol(ColorFactory.Instance.RedRGB, 12, SimpleMarkerStyle.X)
				Dim _errorLabelsymbol As CIMTextSymbol = SymbolFactory.Instance.ConstructTextSymbol(ColorFactory.Instance.RedRGB, 12)
				_errorLabelsymbol.OffsetX = 10
				_currentPreviewGraphics.AddElement(New CIMPointGraphic With {
				   .Location = labelPoint,
				   .Symbol = _errorMarkerSymbol.MakeSymbolReference(),
				   .Attributes = ErrorAttributes
					})
				' The label text comes from the dictionary's single "label" entry.
				_currentPreviewGraphics.AddElement(labelPoint, ErrorAttributes.Values.First.ToString, _errorLabelsymbol)
			End If
		End Sub

		''' <summary>
		''' OrderBy is stable, so among results with equal Difference the earliest one tried is
		''' returned.
		''' </summary>
		Private Function GetPointsInPolygonUsingTargetNumberOfPlacettes(polygon As Polygon,
																		targetNumberOfPlacettes As Integer) As PlacettesPlacementResult

			TaskProgress.IsMultiProgress = True
			SyncLock TaskProgress.Progress
				TaskProgress.ResetSubStep()
			End SyncLock

			Dim listOfResults = GetListOfResults(polygon, targetNumberOfPlacettes)

			Return listOfResults.OrderBy(Function(result) result.Difference).First()
		End Function

		Private Function GetListOfResults(polygon As Polygon, targetNumberOfPlacettes As Integer) As List(Of PlacettesPlacementResult)
			Dim listOfResults As New List(Of PlacettesPlacementResult)

			'Utiliser area/nbplacettes comme point de départ
			Dim gridSize As Double = Math.Sqrt(GeometryEngine.Instance.Area(polygon) / targetNumberOfPlacettes)

			TaskProgress.MaxNumberOfSubSteps = NB_ITERATIONS
			Dim iteration As Integer = 0
			While iteration <= NB_ITERATIONS
				TaskProgress.SubStatus = My.Resources.Itération & iteration.ToString
				TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()

				' Clamping to MinimumGridSize means repeated small steps can keep producing the
				' same size, which is then skipped below.
				gridSize = Math.Max(gridSize, _planSondageTaskParameters.MinimumGridSize)

				' An already-tried size is only perturbed; no points are computed and no substep
				' is counted for that pass.
				If Not listOfResults.Any(Function(result) result.GridSizeX = gridSize) Then
					' Nine offsets are tried per size: with gridSize 100, q is 25 and offsets are
					' every pairing of -25, 0 and 25.
					Dim quart As Double = gridSize / 4
					For offsetX = -quart To quart Step quart
						For offsetY = quart To -quart Step -quart
							Dim offset As New Windows.Vector(offsetX, offsetY)
							Dim listOfPoints As List(Of MapPoint) = SondageManager.GetPointsOnGridInPolygon(polygon, gridSize, gridSize, offset, _planSondageTaskParameters, Map)
							Dim difference As Integer = Math.Abs(targetNumberOfPlacettes - listOfPoints.Count)
							listOfResults.Add(New PlacettesPlacementResult(polygon, difference, gridSize, gridSize, offset, _planSondageTaskParameters.Angle, listOfPoints))

							' An exact match ends the search at once, and the caller then selects
							' this zero-difference result.
							If difference = 0 Then Return listOfResults
						Next
					Next

					' On every 25th pass (iterations 24, 49, ...), the size resets to the best one
					' so far. Since the next pass finds that size already tried, it perturbs from
					' the best instead of drifting.
					If (iteration + 1) Mod 25 = 0 Then
						gridSize = listOfResults.OrderBy(Function(result) result.Difference).First().GridSizeX
					Else
						gridSize = GetNextGridSize(gridSize)
					End If
					SyncLock TaskProgress.Progress
						TaskProgress.PerformSubStep()
					End SyncLock
				Else
					gridSize = GetNextGridSize(gridSize)
				End If
				iteration += 1
			End While

			Return listOfResults
		End Function

		''' <summary>
		''' Box–Muller transform gives a standard normal z, so the next size is gridSize × (1 + 0.05
		''' z): 100 with z = 1 gives 105, and with z = -2 gives 90.
		''' </summary>
		Private Function GetNextGridSize(gridSize As Double) As Double
			Dim u1 As Double = _random.NextDouble()
			Dim u2 As Double = _random.NextDouble()
			Dim z As Double = Math.Sqrt(-2.0 * Math.Log(u1)) * Math.Sin(2.0 * Math.PI * u2)
			Dim nextGridSize As Double = gridSize + GRID_SIZE_DEVIATION * gridSize * z
			Return nextGridSize
		End Function

		''' <summary>
		''' A single grid with zero offset; no count check is made in this mode.
		''' </summary>
		Private Function GetPointsInPolygonUsingFixedGridSize(polygon As Polygon, gridSizeX As Double, gridSizeY As Double) As PlacettesPlacementResult
			Dim listOfPoints = SondageManager.GetPointsOnGridInPolygon(polygon, gridSizeX, gridSizeY, New Windows.Vector(), _planSondageTaskParameters, Map)
			Return New PlacettesPlacementResult(polygon, 0, gridSizeX, gridSizeY, New Windows.Vector(), _planSondageTaskParameters.Angle, listOfPoints)
		End Function

		''' <summary>
		''' The peuplement layer must exist and contain polygons, because GetListOfPolygons casts
		''' every shape to Polygon.
		''' </summary>
		Protected Overrides Sub Validate()
			MyBase.Validate()

			Dim peuplementFeatureLayer = _planSondageTaskParameters.PeuplementLayer

			If peuplementFeatureLayer Is Nothing Then
				Throw New ArgumentNullException(NameOf(peuplementFeatureLayer))
			End If

			If peuplementFeatureLayer.ShapeType <> esriGeometryType.esriGeometryPolygon Then
				Throw New ArgumentException("PeuplementFeatureLayer geometryType <> Polygon")
			End If
		End Sub

		Protected Overrides Sub CleanUpAfterException()

			MyBase.CleanUpAfterException()
		End Sub

		''' <summary>
		''' Builds one attribute dictionary per placed point, keyed by the shape field and the four
		''' created fields.
		''' </summary>
		Protected Overrides Async Function BuildListOfOutputFeatures() As Task(Of ConcurrentQueue(Of Dictionary(Of String, Object)))

			Dim listOfAttributes As New ConcurrentQueue(Of Dictionary(Of String, Object))
			Dim shapeFieldName As String = OutputFeatureClass.GetShapeField

			' When precomputed results are present, they are queued as they are and no polygons
			' are read.
			If _resultsToUse IsNot Nothing Then
				For Each result As PlacettesPlacementResult In _resultsToUse
					_listOfResults.Enqueue(result)
				Next
			Else
				'Création des polygones
				TaskProgress.Status = My.Resources.PréparationDesPolygones
				TaskProgress.SetIndeterminate()
				Dim polygons As List(Of Polygon) = Await GetListOfPolygons()

				TaskProgress.Status = My.Resources.CalculDesPlacettes
				TaskProgress.MaxNumberOfSteps = polygons.Count + 1
				TaskProgress.ResetStep()
				For Each polygon In polygons
					TaskProgress.CancellationTokenSource?.Token.ThrowIfCancellationRequested()

					' Only the Wkid is compared; polygons already in the map's reference are used
					' unchanged.
					If polygon.SpatialReference.Wkid <> Map.SpatialReference.Wkid Then
						polygon = GeometryEngine.Instance.Project(polygon, Map.SpatialReference)
					End If

					Dim result As PlacettesPlacementResult
					If TypeOf _planSondageTaskParameters Is NbPlacettePlanSondageTaskParameters Then
						Dim targetNbPlacette As Integer = DirectCast(_planSondageTaskParameters, NbPlacettePlanSondageTaskParameters).TargetNumberInEachPeuplement
						result = GetPointsInPolygonUsingTargetNumberOfPlacettes(polygon, targetNbPlacette)
						' The polygon's label point anchors any error marker, so it falls inside
						' or near the polygon.
						VerifyAndAddErrorIfNecessary(targetNbPlacette, result.Points, GeometryEngine.Instance.LabelPoint(polygon))
					ElseIf TypeOf _planSondageTaskParameters Is GridSizePlanSondageTaskParameters Then
						result = GetPointsInPolygonUsingFixedGridSize(polygon,
																	  DirectCast(_planSondageTaskParameters, GridSizePlanSondageTaskParameters).GridX,
																	  DirectCast(_planSondageTaskParameters, GridSizePlanSondageTaskParameters).GridY)
					Else
						Throw New NotImplementedException
					End If

					_listOfResults.Enqueue(result)

					TaskProgress.PerformStep()
				Next
			End If

			TaskProgress.Status = My.Resources.CréationDesEntités
			TaskProgress.SetIndeterminate()
			' The counter runs across all polygons: if the first polygon gets 3 points (1–3), the
			' next starts at 4.
			Dim compteurPE = 1
			' Every feature of one run gets the current calendar year as SAISON.
			Dim saison As String = DateTime.Now.Year.ToString

			For Each result In _listOfResults
				For i = 0 To result.Points.Count - 1

					'Créer les attributs de la feature
					Dim attributes As New Dictionary(Of String, Object)

					'Ajouter la géométrie
					attributes.Add(shapeFieldName, result.Points(i))

					'Ajouter les autres champs

					Dim noPe As String
					If _planSondageTaskParameters.FormatPE Then
						' With FormatPE set, 7 becomes "00007"; otherwise it is "7".
						noPe = compteurPE.ToString("00000")
					Else
						noPe = compteurPE.ToString
					End If

					attributes.Add("NO_PE", noPe)
					attributes.Add("NO_UE", "00001") 'A calculer par rapport au placement de la placette
					attributes.Add("AIRE_COM", "00001") 'Calculer en fonction de la placette
					attributes.Add("SAISON", saison)

					compteurPE += 1

					'Créer la feature
					listOfAttributes.Enqueue(attributes)
				Next
			Next

			Return listOfAttributes
		End Function

		''' <summary>
		''' Returns the polygons to fill: selected or all peuplement features, optionally unioned by
		''' a field, shrunk inward and filtered by area.
		''' </summary>
		Private Async Function GetListOfPolygons() As Task(Of List(Of Polygon))
			Dim listOfPolygons As New List(Of Polygon)

			Dim peuplementQueryFilter As New QueryFilter
			If _planSondageTaskParameters.PeuplementLayerUseSelection Then
				peuplementQueryFilter.ObjectIDs = _planSondageTaskParameters.PeuplementLayer.GetSelection.GetObjectIDs
			End If

			Dim peuplementRows As New List(Of Row)
			Try
				' A non-recycling cursor gives a separate Row for each Current, which is why the
				' rows can be kept in a list and read after the loop.
				Using peuplementRowCursor = _planSondageTaskParameters.PeuplementLayer.GetTable.Search(peuplementQueryFilter, False)
					While peuplementRowCursor.MoveNext
						peuplementRows.Add(peuplementRowCursor.Current)
					End While
				End Using

				If _planSondageTaskParameters.GroupByPeuplementFieldName <> "" AndAlso peuplementRows.Count > 0 Then
					' The field index is taken from the first row and applied to all rows, since
					' they come from the same table.
					Dim indexOfGroupByField As Integer = peuplementRows.FirstOrDefault.FindField(_planSondageTaskParameters.GroupByPeuplementFieldName)

					' Rows sharing a value of the group-by field are unioned into one polygon, so
					' there is one output polygon per distinct value.
					For Each group In peuplementRows.GroupBy(Function(feature) DirectCast(feature, Feature)(indexOfGroupByField))
						listOfPolygons.Add(GeometryEngine.Instance.Union(group.Select(Function(f) DirectCast(f, Feature).GetShape)))
					Next
				Else
					For Each feature As Feature In peuplementRows.Cast(Of Feature)
						listOfPolygons.Add(DirectCast(feature.GetShape(), Polygon))
					Next
				End If
			Finally
				' Rows are disposed even when grouping or union throws; the shapes already
				' extracted stay in listOfPolygons.
				For Each peuplementRow As Row In peuplementRows
					peuplementRow.Dispose()
				Next
			End Try

			'Buffer
			If _planSondageTaskParameters.BufferWidth <> 0 Then
				' A negative distance shrinks each polygon inward by BufferWidth, keeping points
				' away from its edges.
				listOfPolygons = listOfPolygons.Select(Function(polygon) GeometryEngine.Instance.Buffer(polygon, -_planSondageTaskParameters.BufferWidth)).ToList
			End If

			' Area divided by 10000 must be strictly greater than MinimumPolygonArea: an area of
			' 25000 gives 2.5 and passes only when the minimum is below 2.5.
			listOfPolygons = listOfPolygons.Where(Function(polygon) GeometryEngine.Instance.Area(polygon) / 10000 > _planSondageTaskParameters.MinimumPolygonArea).ToList()

			Return listOfPolygons
		End Function

	End Class
End Namespace
