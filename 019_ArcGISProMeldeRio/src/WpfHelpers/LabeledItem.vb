' Pairs a display label with an item, in an untyped form and a generic form. Both properties are
' read-only and can only be set through a constructor. The parameterless constructors leave Label
' as Nothing and Item at its default.
Namespace WpfHelpers

    Public Class LabeledItem

        Public Sub New()

        End Sub

        Public Sub New(label As String, item As Object)
            Me.Label = label
            Me.Item = item
        End Sub

        Public ReadOnly Property Label As String

        Public ReadOnly Property Item As Object

    End Class

    Public Class LabeledItem(Of T)

        Public Sub New()

        End Sub

        Public Sub New(label As String, item As T)
            Me.Label = label
            Me.Item = item
        End Sub

        Public ReadOnly Property Label As String

        Public ReadOnly Property Item As T

    End Class

End Namespace
