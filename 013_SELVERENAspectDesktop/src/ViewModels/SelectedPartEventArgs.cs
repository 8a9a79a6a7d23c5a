/*
 * Carries the feature type and key of a part picked in the part browser. PartBrowserViewModel
 * fills it from its browser's current state when raising BrowserPartSelected. Both values are
 * fixed at construction.
 */
using System;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
  using SELVEREN.Aspect.DataStorage;
  using SELVEREN.Aspect.Features.Catalog;

  public class SelectedPartEventArgs : EventArgs
  {
    private readonly CatalogFeatureType _selectedFeatureType;
    private readonly Key _selectedPartKey;

    public SelectedPartEventArgs(CatalogFeatureType selectedFeatureType, Key selectedPartKey)
    {
      _selectedFeatureType = selectedFeatureType;
      _selectedPartKey = selectedPartKey;
    }

    public CatalogFeatureType SelectedFeatureType
    {
      get
      {
        return _selectedFeatureType;
      }
    }

    public Key SelectedPartKey
    {
      get
      {
        return _selectedPartKey;
      }
    }
  }
}
