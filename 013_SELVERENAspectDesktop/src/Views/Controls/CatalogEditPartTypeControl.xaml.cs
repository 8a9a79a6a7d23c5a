/*
 * Code-behind for the part type editing control. Three handlers on the DevExpress combo replace a
 * null text or edit value with empty strings. A mouse handler on PartTypePropertyControl children
 * turns the clicked button's text into exactly one of four section flags on the
 * CatalogPartTypesViewModel.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using SELVEREN.Aspect.Desktop.ViewModels;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for CatalogEditPartTypeControl.xaml
    /// </summary>
    public partial class CatalogEditPartTypeControl
    {
        private CatalogPartTypesViewModel _viewModel;

        public CatalogEditPartTypeControl()
        {
            InitializeComponent();
            // DataContext may not be set yet at this point, so the click handler reads it again
            // rather than relying on this value.
            _viewModel = DataContext as CatalogPartTypesViewModel;
        }

        private void PartTypeEditCombo_EditValueChanged(object sender, DevExpress.Xpf.Editors.EditValueChangedEventArgs e)
        {
            // Each of the three combo handlers swaps null for empty strings, so the editor is left
            // with empty text instead of null after these events.
            if (PartTypeEditCombo.Text == null)
            {
                PartTypeEditCombo.EditValue = string.Empty;
                PartTypeEditCombo.Text = string.Empty;
            }
        }

        private void PartTypeEditCombo_EditValueChanging(object sender, DevExpress.Xpf.Editors.EditValueChangingEventArgs e)
        {
            if (PartTypeEditCombo.Text == null)
            {
                PartTypeEditCombo.EditValue = string.Empty;
                PartTypeEditCombo.Text = string.Empty;
            }
        }

        private void PartTypeEditCombo_SelectedIndexChanged(object sender, RoutedEventArgs e)
        {
            if (PartTypeEditCombo.EditValue == null)
            {
                PartTypeEditCombo.EditValue = string.Empty;
                PartTypeEditCombo.Text = string.Empty;
            }
        }

        private void OnSelectedPartTypePropertyChange(object sender, MouseButtonEventArgs e)
        {
            _viewModel = DataContext as CatalogPartTypesViewModel;

            // Clicks do nothing until a part type is selected.
            if (_viewModel == null || _viewModel.SelectedPartType == null) return;

            // Senders of any other type are ignored; the cast below relies on this check.
            if (sender is PartTypePropertyControl)
            {
                var control = (PartTypePropertyControl)sender;

                // Exactly one flag ends up true. For example, "Catalog Attributes" sets
                // CatalogAttributesSelected and clears the other three. Unrecognized button text
                // falls back to the Symbology section.
                switch (control.ButtonText)
                {
                    case "Symbology":
                        _viewModel.SymbologySelected = true;
                        _viewModel.PartBrowserAttributesSelected = false;
                        _viewModel.CatalogAttributesSelected = false;
                        _viewModel.InFieldAttributesSelected = false;
                        break;
                    case "Object Browser Attributes":
                        _viewModel.SymbologySelected = false;
                        _viewModel.PartBrowserAttributesSelected = true;
                        _viewModel.CatalogAttributesSelected = false;
                        _viewModel.InFieldAttributesSelected = false;
                        break;
                    case "Catalog Attributes":
                        _viewModel.SymbologySelected = false;
                        _viewModel.PartBrowserAttributesSelected = false;
                        _viewModel.CatalogAttributesSelected = true;
                        _viewModel.InFieldAttributesSelected = false;
                        break;
                    case "In-Field Attributes":
                        _viewModel.SymbologySelected = false;
                        _viewModel.PartBrowserAttributesSelected = false;
                        _viewModel.CatalogAttributesSelected = false;
                        _viewModel.InFieldAttributesSelected = true;
                        break;
                    default:
                        _viewModel.SymbologySelected = true;
                        _viewModel.PartBrowserAttributesSelected = false;
                        _viewModel.CatalogAttributesSelected = false;
                        _viewModel.InFieldAttributesSelected = false;
                        break;
                }
            }
        }
    }
}
