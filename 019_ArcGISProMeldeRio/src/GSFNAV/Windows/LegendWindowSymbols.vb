' Holds the data behind a legend window: plain descriptions of point, polygon and polyline
' symbols, and entries that pair each description with a text label. Each symbol entry passes its
' label to the SymbolEntry base and keeps its own typed symbol, so legend code can read Symbol
' without a cast. Priority and scale entries build their label text from a stored value, and a
' unique-values entry wraps an ArcGIS CIM renderer as given.
Imports System.Windows.Media
Imports ArcGIS.Core.CIM

Namespace GSFNAV.Windows
Public Class PointSymbol
    Inherits Symbol
    Public ReadOnly Property Color As System.Drawing.Color
    Public ReadOnly Property Size As Double
    ''' <summary>
    ''' ImageSource is the only settable member here, so the image can be replaced after
    ''' construction while Color and Size stay fixed.
    ''' </summary>
    Public Property ImageSource As ImageSource
    Public Sub New(color As System.Drawing.Color, size As Double, imageSource As ImageSource)
        Me.Color = color
        Me.Size = size
        Me.ImageSource = imageSource
    End Sub
End Class

''' <summary>
''' The label goes to the base class and the point symbol is kept in a read-only field, so neither
''' can change after construction.
''' </summary>
Public Class PointSymbolEntry
    Inherits SymbolEntry
    Private ReadOnly _symbol As PointSymbol
    Public ReadOnly Property Symbol() As PointSymbol
        Get
            Return Me._symbol
        End Get
    End Property
    Public Sub New(ByVal label As String, ByVal symbol As PointSymbol)
        MyBase.New(label)
        Me._symbol = symbol
    End Sub
End Class

Public Class PolygonSymbol
    Inherits Symbol
    Public ReadOnly Property Color As System.Drawing.Color
    Public Sub New(color As System.Drawing.Color)
        Me.Color = color
    End Sub
End Class

Public Class PolygonSymbolEntry
    Inherits SymbolEntry
    Private ReadOnly _symbol As PolygonSymbol
    Public ReadOnly Property Symbol() As PolygonSymbol
        Get
            Return Me._symbol
        End Get
    End Property
    Public Sub New(ByVal label As String, ByVal symbol As PolygonSymbol)
        MyBase.New(label)
        Me._symbol = symbol
    End Sub
End Class

Public Class PolylineSymbol
    Inherits Symbol
    Public ReadOnly Property Color As System.Drawing.Color
    Public ReadOnly Property Width As Double
    Public ReadOnly Property Dash As Boolean
    Public Sub New(color As System.Drawing.Color, width As Double, dash As Boolean)
        Me.Color = color
        Me.Width = width
        Me.Dash = dash
    End Sub
End Class

Public Class PolylineSymbolEntry
    Inherits SymbolEntry
    Private ReadOnly _symbol As PolylineSymbol
    Public ReadOnly Property Symbol() As PolylineSymbol
        Get
            Return Me._symbol
        End Get
    End Property
    Public Sub New(ByVal label As String, ByVal symbol As PolylineSymbol)
        MyBase.New(label)
        Me._symbol = symbol
    End Sub
End Class

Public Class PriorityEntry
    Private _value As PriorityValue
    Public ReadOnly Property Value As PriorityValue
        Get
            Return _value
        End Get
    End Property
    ''' <summary>
    ''' The label is worked out on each read by mapping the stored enum to a resource string. Any
    ''' value other than the three handled throws, so each new PriorityValue member needs a case
    ''' here.
    ''' </summary>
    Public ReadOnly Property Label() As String
        Get
            Select Case Me.Value
                Case PriorityValue.High
                    Return My.Resources.Haute
                Case PriorityValue.Low
                    Return My.Resources.Faible
                Case PriorityValue.None
                    Return My.Resources.Aucune
                Case Else
                    Throw New NotSupportedException()
            End Select
        End Get
    End Property
    Public Sub New(value As PriorityValue)
        Me._value = value
    End Sub
End Class

Public Class ValueScaleEntry
    Inherits ScaleEntry
    Private _value As Integer
    Public ReadOnly Property Value As Integer
        Get
            Return _value
        End Get
    End Property
    Public Overrides ReadOnly Property Label As String
        Get
            ' The custom format pads to at least five digits with a literal space: 500 gives "00
            ' 500", 12345 gives "12 345", and 1234567 gives "1234 567".
            Return $"{_value:00 000}"
        End Get
    End Property
    Public Sub New(value As Integer)
        Me._value = value
    End Sub
End Class

Public Class UniqueValuesSymbolEntry
    Inherits SymbolEntry
    Public ReadOnly Property UniqueValueRenderer As CIMUniqueValueRenderer
    Public Sub New(uniqueValueRenderer As CIMUniqueValueRenderer)
        ' This label is a fixed literal, not a My.Resources string like the priority labels, so it
        ' does not follow the resource lookup.
        MyBase.New("Valeurs uniques")
        Me.UniqueValueRenderer = uniqueValueRenderer
    End Sub
End Class

''' <summary>
''' The label is set once by each subclass constructor and is read-only afterwards.
''' </summary>
Public MustInherit Class SymbolEntry
    Public ReadOnly Property Label As String
    Public Sub New(label As String)
        Me.Label = label
    End Sub
End Class
End Namespace
