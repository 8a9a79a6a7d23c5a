/*
 * Maps a tool name to its tool: GetFunction builds the tool object, and GetFunctionName builds a
 * name object. That name object carries the display name and description from the resources, plus
 * the category and help entries from the tool's own constants. Both methods switch on the same two
 * names and give null for any other name. A tool added to one switch therefore has to be added to
 * the other as well.
 */
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Mobile.GP.Properties;

namespace ESRI.ArcGIS.Mobile.GP
{
  /// <summary>
  /// The factory of the mobile tools: the host finds the create mobile map and synchronize mobile
  /// cache tools, and what its toolbox shows of them, by their names.
  /// </summary>
  public class MobileToolsFactory : IGPFunctionFactory
  {
    /// <summary>
    /// Each call constructs a fresh tool; nothing is cached between calls.
    /// </summary>
    public IGPFunction2 GetFunction(string Name)
    {
      switch (Name)
      {
        case CreateMobileMapTool.C_ToolName:
          return new CreateMobileMapTool();
        case SynchronizeMobileCacheTool.C_ToolName:
          return new SynchronizeMobileCacheTool();
        default:
          return null;
      }
    }

    public IGPFunctionName GetFunctionName(string Name)
    {
      switch (Name)
      {
        case CreateMobileMapTool.C_ToolName:
          return CreateFunctionName(Name, Resources.CreateMobileCacheDisplayName, Resources.CreateMobileCacheDescription,
            CreateMobileMapTool.C_Category, CreateMobileMapTool.C_HelpFile, CreateMobileMapTool.C_HelpContext);
        case SynchronizeMobileCacheTool.C_ToolName:
          return CreateFunctionName(Name, Resources.SynchronizeMobileCacheDisplayName, Resources.SynchronizeMobileCacheDescription,
            SynchronizeMobileCacheTool.C_Category, SynchronizeMobileCacheTool.C_HelpFile, SynchronizeMobileCacheTool.C_HelpContext);
        default:
          return null;
      }
    }

    /// <summary>
    /// The name object keeps this factory as its Factory, so it points back to the factory whose
    /// GetFunction builds the tool.
    /// </summary>
    private IGPFunctionName CreateFunctionName(string name, string displayName, string description, string category, string helpFile, int helpContext)
    {
      IGPFunctionName functionName = new GPFunctionNameClass();
      functionName.Name = name;
      functionName.DisplayName = displayName;
      functionName.Description = description;
      functionName.Category = category;
      functionName.HelpFile = helpFile;
      functionName.HelpContext = helpContext;
      functionName.Factory = this;
      return functionName;
    }
  }
}
