/*
 * Records a change of symbol settings on an attached-geometry graphic as an undoable edit. The
 * constructor keeps deep clones of the old and new settings. ExecuteEdit and UndoEdit apply a
 * fresh clone to the graphic, and CommitExecuted and CommitUndone write a fresh clone to project
 * storage. Each call clones again, so the kept snapshots are never handed to the graphic or to
 * storage. A save either adds a new settings record and links it to the geometry attribute, or
 * overwrites the record already linked.
 */
namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
  using System;

  using SELVEREN.Aspect.DataStorage;
  using SELVEREN.Aspect.Features.Attributes;
  using SELVEREN.Aspect.Projects;
  using SELVEREN.Aspect.Symbology;

  public class AttachedGeometrySymbologyEdit : Edit
  {
    readonly SymbolSettings _executeSymbology;
    readonly AttachedGeometryGraphic _graphic;
		readonly IProjectStorage _storage;
    readonly SymbolSettings _undoSymbology;

    public AttachedGeometrySymbologyEdit(IProjectStorage storage, AttachedGeometryGraphic graphic, SymbolSettings oldSettings, SymbolSettings newSymbolSettings)
    {
      if (storage == null)
        throw new ArgumentNullException("storage");

      if (graphic == null)
        throw new ArgumentNullException("graphic");

      _storage = storage;
      _graphic = graphic;
      // These are snapshots taken now, so later changes to the caller's objects do not alter what
      // execute or undo applies.
      _undoSymbology = SymbolSettings.DeepClone(oldSettings);
      _executeSymbology = SymbolSettings.DeepClone(newSymbolSettings);
    }

    protected override void CommitExecuted()
    {
      // Transaction SQLExceptions must be propagated up to the calling function so that they can be handled in the correct way.
      SaveSymbologySettings(SymbolSettings.DeepClone(_executeSymbology));
    }

    protected override void CommitUndone()
    {
      // Transaction SQLExceptions must be propagated up to the calling function so that they can be handled in the correct way.
      SaveSymbologySettings(SymbolSettings.DeepClone(_undoSymbology));
    }

    protected override void ExecuteEdit()
    {
      _graphic.LoadSymbolSettings(SymbolSettings.DeepClone(_executeSymbology));
    }

    protected override void UndoEdit()
    {
      _graphic.LoadSymbolSettings(SymbolSettings.DeepClone(_undoSymbology));
    }

    /// <summary>
    /// Does nothing when the graphic has no spatial feature, or when no geometry attribute named
    /// GeometryName exists for that feature.
    /// </summary>
    private void SaveSymbologySettings(SymbolSettings symbolSettings)
    {
      if (_graphic.SpatialFeature != null)
			{
				GeometryAttribute geometry = _storage.GetAttributeByName<GeometryAttribute>(_graphic.SpatialFeature.Key, _graphic.GeometryName);

        if (geometry != null)
        {
	        // Key.Empty means no settings record is linked yet. The settings are added first, then
	        // the attribute is pointed at symbolSettings.Key as it stands after Add, and the
	        // attribute is saved.
	        if (geometry.SymbolSettingsKey == Key.Empty)
	        {
		        _storage.Add(symbolSettings);
		        geometry.SymbolSettingsKey = symbolSettings.Key;
						_storage.Modify(geometry);
					}
	        else
	        {
						// Reusing the linked key makes Modify overwrite the existing record
						// instead of creating another one.
						symbolSettings.Key = geometry.SymbolSettingsKey;
						_storage.Modify(symbolSettings);
	        }
        }
      }
    }
  }
}
