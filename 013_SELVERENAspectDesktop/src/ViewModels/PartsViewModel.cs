/*
 * Exposes one part type's catalog rows as a DataView for a grid and keeps an attributes view model
 * in step with the selected row. Setting CurrentPartsViewRow reads PartId and PartClientId into a
 * Key. That sets SelectedPart, which builds a new PartCatalogAttributesViewModel, and edits that
 * model raises are written back into the current row. Columns and rows are changed directly on the
 * view's underlying DataTable.
 */
using System;
using GalaSoft.MvvmLight;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Symbology;
using Ninject;
using System.Data;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
  public class PartsViewModel : ViewModelBase
  {
    private readonly ICatalogStorage _catalogStorage;
    private CatalogFeatureValues _catalogFeatures;
    private PartCatalogAttributesViewModel _attributes;
    private readonly string _partTypeName;
    private DataView _partsView;
    private Key _selectedPart;
    private DataRowView _partsViewRow;

    public PartsViewModel(string partTypeName)
    {
      _partTypeName = partTypeName;
      // The storage of the catalog that is current at construction is captured once. This instance
      // keeps using it.
      _catalogStorage = App.Kernel.Get<CatalogManager>().CurrentCatalog.Storage;
      UpdateView();
    }

    private void UpdateView()
    {
      _catalogFeatures = new CatalogFeatureValues(_catalogStorage, _partTypeName);
      PartsView = _catalogFeatures.GetDataView;
    }

    public DataView PartsView
    {
      get
      {
        return _partsView;
      }
      private set
      {
        _partsView = value;
        RaisePropertyChanged("PartsView");
      }
    }

    public DataRowView CurrentPartsViewRow
    {
      get
      {
        return _partsViewRow;
      }
      set
      {
        _partsViewRow = value;
        // A null row clears SelectedPart, which in turn drops SelectedPartAttributes.
        SelectedPart = _partsViewRow != null ? GetPartKeyFromRow(_partsViewRow) : null;
        RaisePropertyChanged("CurrentPartsViewRow");
      }
    }

    public Key SelectedPart
    {
      get
      {
        return _selectedPart;
      }
      private set
      {
        _selectedPart = value;
        SelectedPartAttributes = _selectedPart != null ? new PartCatalogAttributesViewModel(_partTypeName, _selectedPart) : null;
        RaisePropertyChanged("SelectedPart");
      }
    }

    public PartCatalogAttributesViewModel SelectedPartAttributes
    {
      get
      {
        return _attributes;
      }
      private set
      {
        // Detaches the old model first, so an abandoned attributes model can no longer write into
        // whichever row is current.
        if (_attributes != null)
        {
          _attributes.AttributeValueChanged -= OnAttributeValueChanged;
        }
        _attributes = value;
        if (_attributes != null)
        {
          _attributes.AttributeValueChanged += OnAttributeValueChanged;
        }
        RaisePropertyChanged("SelectedPartAttributes");
      }
    }

    public void AddAttribute(string attributeName)
    {
      // Adds a column to the live table. The attributes model for the selected part is then
      // rebuilt after the change.
      PartsView.Table.Columns.Add(attributeName);
      if (_selectedPart != null)
      {
        SelectedPartAttributes = new PartCatalogAttributesViewModel(_partTypeName, _selectedPart);
      }
    }

    public void RemoveAttribute(string attributeName)
    {
      PartsView.Table.Columns.Remove(attributeName);
      if (_selectedPart != null)
      {
        SelectedPartAttributes = new PartCatalogAttributesViewModel(_partTypeName, _selectedPart);
      }
    }

    public void AddPart(Key partKey)
    {
      // The table must have PartId and PartClientId columns. The Guid is stored as a string, which
      // GetPartKeyFromRow parses back.
      var partRow = PartsView.Table.NewRow();
      partRow["PartId"] = partKey.Id;
      partRow["PartClientId"] = partKey.ClientId.ToString();
      PartsView.Table.Rows.Add(partRow);
    }

    public void RemoveSelectedPart()
    {
      if (CurrentPartsViewRow != null)
      {
        // DataRowView.Delete removes a newly added row outright and marks an existing row as
        // Deleted.
        CurrentPartsViewRow.Delete();
      }
    }

    private void OnAttributeValueChanged(object sender, PartCatalogAttributeValueChangedEventArgs e)
    {
      if (CurrentPartsViewRow != null)
      {
        CurrentPartsViewRow[e.AttributeName] = e.AttributeValue;
        RaisePropertyChanged("SelectedPartAttributes");
      }
    }

    /// <summary>
    /// The casts assume PartId holds a boxed int and PartClientId a Guid string, as AddPart writes
    /// them. Other contents throw.
    /// </summary>
    private static Key GetPartKeyFromRow(DataRowView dataRow)
    {
      var partId = (int)dataRow["PartId"];
      var partClientGuid = Guid.Parse((string)dataRow["PartClientId"]);
      return new Key(partId, partClientGuid);
    }
  }
}
