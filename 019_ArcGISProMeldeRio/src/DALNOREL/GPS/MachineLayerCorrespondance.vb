' Holds a machine's display name, its name as read, and the processing outputs offered for it, and
' signals a change whenever the chosen output is replaced.
Imports System.ComponentModel
Imports ArcGISPro_MeldeRio.Processing

Namespace DALNOREL.GPS
Public Class MachineLayerCorrespondance
    Implements INotifyPropertyChanged

    Public ReadOnly Property Machine As String
    Public ReadOnly Property RealMachineName As String
    Public ReadOnly Property ProcessingOutputs As List(Of ProcessingOutput)
    Private _selectedProcessingOutput As ProcessingOutput
    Public Property SelectedProcessingOutput As ProcessingOutput
        Get
            Return _selectedProcessingOutput
        End Get
        Set(ByVal value As ProcessingOutput)
            _selectedProcessingOutput = value
            ' Raised on every assignment, even when the same output is set again.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedProcessingOutput)))
        End Set
    End Property

    Public Sub New(ByVal readMachineName As String, ByVal displayMachineName As String, ByVal outputList As List(Of ProcessingOutput))
        RealMachineName = readMachineName
        Machine = displayMachineName
        ProcessingOutputs = outputList
    End Sub

    ''' <summary>
    ''' Only the SelectedProcessingOutput setter raises this; the other properties are set once in
    ''' the constructor.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
