Imports ArcGIS.Core.CIM
Imports ArcGIS.Desktop.Mapping

Namespace ZALDABEX
''' <summary>Symbols of the error graphics the geometry checks draw: red marker, red circle outline, red arrow line.</summary>
Public Class ZALDABEXManager

    Public Shared Function GetPointSymbol() As CIMPointSymbol
        Return SymbolFactory.Instance.ConstructPointSymbol(ColorFactory.Instance.RedRGB, 8, SimpleMarkerStyle.X)
    End Function

    ''' <summary>Hollow circle around an error: no fill, red outline.</summary>
    Public Shared Function GetCircleSymbol() As CIMPolygonSymbol
        Return SymbolFactory.Instance.ConstructPolygonSymbol(ColorFactory.Instance.RedRGB, SimpleFillStyle.Null,
                                                             SymbolFactory.Instance.ConstructStroke(ColorFactory.Instance.RedRGB, 1, SimpleLineStyle.Dash))
    End Function

    Public Shared Function GetLineSymbol() As CIMLineSymbol
        Return SymbolFactory.Instance.ConstructLineSymbol(ColorFactory.Instance.RedRGB, 2, SimpleLineStyle.Solid)
    End Function

End Class
End Namespace
