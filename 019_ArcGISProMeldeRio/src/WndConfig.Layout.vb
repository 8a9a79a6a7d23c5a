Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The settings window's controls, laid out in code (the window has no markup): general options,
''' the area, perimeter and length fields (name, length, precision), the portal account, OK and
''' Cancel.
''' </summary>
Partial Class WndConfig

    Private Sub InitializeComponent()
        Title = My.Resources.Configuration
        SizeToContent = SizeToContent.WidthAndHeight
        ResizeMode = ResizeMode.NoResize

        chkDefQuery = New CheckBox() With {.Content = My.Resources.TenirCompteDesEnsemblesDeDéfinitionLorsDeLAffichageDuNombreDEntitésNAffectePasLeCalcul, .Margin = New Thickness(5)}
        chkCustomTemp = New CheckBox() With {.Content = My.Resources.UtiliserUnDossierTemporairePersonnalisé, .Margin = New Thickness(5)}
        txtCustomTemp = New TextBox() With {.MinWidth = 250, .Margin = New Thickness(5)}
        btnSelectOutputPath = New Button() With {.Content = "...", .Width = 25, .Margin = New Thickness(5)}
        Dim general As New StackPanel()
        general.Children.Add(chkDefQuery)
        general.Children.Add(chkCustomTemp)
        general.Children.Add(Row(My.Resources.DossierTemporaire, txtCustomTemp, btnSelectOutputPath))

        txtAreaField = New TextBox() : txtAreaLen = New TextBox() : txtAreaPreci = New TextBox()
        txtPerimeter = New TextBox() : txtPerimeterLen = New TextBox() : txtPerimeterPreci = New TextBox()
        txtLength = New TextBox() : txtLengthLen = New TextBox() : txtLengthPreci = New TextBox()
        Dim fields As New Grid()
        For Each columnWidth In {120, 150, 60, 60}
            fields.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(columnWidth)})
        Next
        AddFieldRow(fields, 0, "", New Label() With {.Content = My.Resources.Champs3}, New Label() With {.Content = My.Resources.Longueur}, New Label() With {.Content = My.Resources.Précision})
        AddFieldRow(fields, 1, My.Resources.SuperficieHa, txtAreaField, txtAreaLen, txtAreaPreci)
        AddFieldRow(fields, 2, My.Resources.Périmètre, txtPerimeter, txtPerimeterLen, txtPerimeterPreci)
        AddFieldRow(fields, 3, My.Resources.Longueur, txtLength, txtLengthLen, txtLengthPreci)

        txtPortailVALVOBEXUsername = New TextBox() With {.MinWidth = 250, .Margin = New Thickness(5)}
        pswPortailVALVOBEX = New PasswordBox() With {.MinWidth = 250, .Margin = New Thickness(5)}
        chkPortailDev = New CheckBox() With {.Content = "Dev", .Margin = New Thickness(5)}
        Dim portal As New StackPanel()
        portal.Children.Add(Row(My.Resources.Usager, txtPortailVALVOBEXUsername))
        portal.Children.Add(Row(My.Resources.MotDePasse, pswPortailVALVOBEX))
        portal.Children.Add(chkPortailDev)

        BtnOK = New Button() With {.Content = My.Resources.OK, .Width = 60, .Margin = New Thickness(5), .IsDefault = True}
        BtnCancel = New Button() With {.Content = My.Resources.Annuler, .Width = 60, .Margin = New Thickness(5), .IsCancel = True}
        Dim buttons As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        buttons.Children.Add(BtnOK)
        buttons.Children.Add(BtnCancel)

        Dim content As New StackPanel() With {.Margin = New Thickness(5)}
        content.Children.Add(New GroupBox() With {.Header = My.Resources.Général, .Content = general})
        content.Children.Add(New GroupBox() With {.Header = My.Resources.CalculDeSuperficie, .Content = fields})
        content.Children.Add(New GroupBox() With {.Header = My.Resources.ConfigurationDuPortail, .Content = portal})
        content.Children.Add(buttons)
        Me.Content = content
    End Sub

    Private Shared Function Row(caption As String, ParamArray controls As FrameworkElement()) As StackPanel
        Dim panel As New StackPanel() With {.Orientation = Orientation.Horizontal}
        panel.Children.Add(New Label() With {.Content = caption, .MinWidth = 120})
        For Each control In controls
            panel.Children.Add(control)
        Next
        Return panel
    End Function

    Private Shared Sub AddFieldRow(grid As Grid, index As Integer, caption As String, ParamArray cells As FrameworkElement())
        grid.RowDefinitions.Add(New RowDefinition())
        Dim label As New Label() With {.Content = caption}
        Grid.SetRow(label, index)
        grid.Children.Add(label)
        For column = 0 To cells.Length - 1
            cells(column).Margin = New Thickness(2)
            Grid.SetRow(cells(column), index)
            Grid.SetColumn(cells(column), column + 1)
            grid.Children.Add(cells(column))
        Next
    End Sub

End Class
