Imports System.Windows
Imports ArcGIS.Desktop.Framework
Imports ArcGIS.Desktop.Mapping
Imports ArcGISPro_MeldeRio.FileHelper
Imports ArcGISPro_MeldeRio.GSFNAV.Android
Imports System.Collections.ObjectModel
Imports LanviNia
Imports File = ArcGISPro_MeldeRio.FileHelper.File

Public Class WndCreateSymFileForShapefile
    Implements System.ComponentModel.INotifyPropertyChanged

    Public ReadOnly Property ListOfLayers As New ObservableCollection(Of AndroidLayer)
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public ReadOnly Property AppTheme As ApplicationTheme
        Get
            Return FrameworkApplication.ApplicationTheme
        End Get
    End Property

    ''' <summary>Constructeur de la classe WndCreateSymFileForShapefile</summary>
    Public Sub New()

        Me.InitializeComponent()
        Me.DataContext = Me
        'Populate list of layers
        For Each layer As FeatureLayer In MapView.Active.Map.GetLayersAsFlattenedList().OfType(Of FeatureLayer)()
            ' Only layers whose URI ends in ".shp" are listed, and the match is case-sensitive.
            If layer.URI.EndsWith(".shp") Then
                Dim shapefileLayer = New AndroidLayer(layer.IsVisible, layer, False, False)
                ' Every row change re-syncs the header box, so ticking rows one by one keeps it
                ' accurate.
                AddHandler shapefileLayer.PropertyChanged, Sub() UpdateHeaderCheckBox()
                ListOfLayers.Add(shapefileLayer)
            End If
        Next
    End Sub

    ''' <summary>
    ''' All rows exported gives checked, none gives unchecked, and a mix gives Nothing
    ''' (indeterminate). An empty list satisfies the first test, so the box shows checked.
    ''' </summary>
    Private Sub UpdateHeaderCheckBox()

        If ListOfLayers.All(Function(androidLayer) androidLayer.IsExported) Then
            Me.ChkExportHeader.IsChecked = True
        ElseIf ListOfLayers.All(Function(androidLayer) Not androidLayer.IsExported) Then
            Me.ChkExportHeader.IsChecked = False
        Else
            Me.ChkExportHeader.IsChecked = Nothing
        End If
    End Sub


    Private Sub ChkExportHeader_Click(sender As Object, e As RoutedEventArgs) Handles ChkExportHeader.Click

        ' A null state counts as unticked, so every row gets a definite value.
        Dim newSelectionState As Boolean = Me.ChkExportHeader.IsChecked.GetValueOrDefault()
        For Each layer In Me.ListOfLayers
            layer.IsExported = newSelectionState
        Next
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles BtnCancel.Click

        Me.Close()
    End Sub


    Private Sub CustomProWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' Runs after the constructor has filled the list, so the header matches the initial row
        ' states.
        UpdateHeaderCheckBox()
        'Default values for interface
        Me.TxtOutputPath.Text = If(My.Settings.LastSymOutputPath <> "", File.GetUniqueOutputPath(My.Settings.LastSymOutputPath), "")

    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles BtnOK.Click

        If LicenseManager.Instance("MeldeRioPro").ValidateLicense = False Then Return
        Try
            ' Throws ApplicationException when no row is ticked; its message is shown and the
            ' window stays open.
            Me.Validate()

            Me.IsEnabled = False

            Dim outputFolder As String = Me.TxtOutputPath.Text

            MessageBox.Show(Me, "Opération terminée.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            ' Saved only after success, so a failed or cancelled run keeps the previous folder.
            My.Settings.LastSymOutputPath = Me.TxtOutputPath.Text
            Me.Close()

        Catch ex As OperationCanceledException
            MessageBox.Show(Me, "Opération interrompue.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            Exceptions.WndUnexpectedException.Show(ex, Me)
        Finally
            Me.IsEnabled = True
        End Try

    End Sub

    Private Function Validate() As Task

        'Check that there are layer to export
        If Not Me.ListOfLayers.Any(Function(Shapefile) Shapefile.IsExported = True) Then
            Throw New ApplicationException("Vous devez spécifier au moins une couche à exporter.")
        End If

    End Function
End Class
