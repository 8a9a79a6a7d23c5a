Imports System.Windows.Controls
Imports MessageBox = ArcGIS.Desktop.Framework.Dialogs.MessageBox

Namespace WpfHelpers
Partial Public Class LayerWindow

    ''' <summary>
    ''' Runs a tool window's job: a refused input (ApplicationException) or a cancellation is told
    ''' to the user, any other failure shown in the error window; the window is enabled again after.
    ''' </summary>
    Protected Async Function RunJobAsync(job As Func(Of Task)) As Task
        Try
            Await job()
        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title)
        Catch ex As OperationCanceledException
            MessageBox.Show(Me, My.Resources.OpérationInterrompue, Title)
        Catch ex As Exception
            Exceptions.WndUnexpectedException.Show(ex, Me, Nothing)
        Finally
            IsEnabled = True
        End Try
    End Function

    ''' <summary>The number typed in the box; anything else is refused.</summary>
    Protected Shared Function ParseNumber(box As TextBox) As Double
        Dim value As Double
        If Not Double.TryParse(box.Text, value) Then Throw New ApplicationException(My.Resources.ParamètresGéométriquesDesTraitements & " : " & box.Text)
        Return value
    End Function

    ''' <summary>The attribute fields of a layer, after an empty choice (none).</summary>
    Protected Shared Function AttributeFieldChoices(layer As ArcGIS.Desktop.Mapping.FeatureLayer) As List(Of String)
        Dim fields As New List(Of String) From {""}
        If layer IsNot Nothing Then
            fields.AddRange(layer.GetTable().GetDefinition().GetFields().
                            Where(Function(f) f.FieldType <> ArcGIS.Core.Data.FieldType.Geometry AndAlso f.FieldType <> ArcGIS.Core.Data.FieldType.OID).Select(Function(f) f.Name))
        End If
        Return fields
    End Function

End Class
End Namespace
