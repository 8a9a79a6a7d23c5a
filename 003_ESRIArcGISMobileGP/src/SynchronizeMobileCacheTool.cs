/*
 * Defines a geoprocessing tool that synchronizes a mobile cache folder with the data behind a map
 * document. ParameterInfo builds seven parameters in a fixed order, and UpdateParameters,
 * UpdateMessages and Execute read them back by that index. When the map document changes,
 * UpdateParameters generates a temporary cache in a fresh temp folder, fills the layer choices
 * from its feature sources, then deletes that cache. UpdateMessages flags a missing or non-.mxd
 * document and a folder without a cache, and Execute gathers the values and passes them to
 * Utility.Synchronize. UpdateParameters stores the parameter array in m_params for
 * UpdateLayerDomain to read.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Mobile.DesktopConnection;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Mobile.GP.Properties;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Mobile.GP
{
  public class  SynchronizeMobileCacheTool : ESRI.ArcGIS.Geoprocessing.IGPFunction2
  {      
      #region Members
      internal const string C_Category = null;
      internal const string C_ToolName = "SynchronizeMobileCache";
      internal const string C_HelpFile = "ArcInfoMain.chm";
      internal const int    C_HelpContext = 20000001;
      /// <summary>
      /// Unpacks parameter and environment values in UpdateParameters, UpdateLayerDomain,
      /// UpdateMessages and Execute; created once in the constructor.
      /// </summary>
      private ESRI.ArcGIS.Geoprocessing.IGPUtilities m_gpUtilities;
      private const string C_Metadatafile = "SynchronizeMobileCache_mobile.xml";

      /// <summary>
      /// Parameter array from the last UpdateParameters call. UpdateLayerDomain reads it, so it
      /// must be set before that method runs, and UpdateParameters does this on entry.
      /// </summary>
      private IArray m_params;
      #endregion Members

      #region Constructor

      public SynchronizeMobileCacheTool()
      {
          m_gpUtilities = new ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass();

          // Runs once per tool instance, before any of the Utility.Log calls made by the methods
          // below.
          Utility.AutoEnableLogging();
      }

      #endregion Constructor

      #region IGPFunction2 Members

      public string Name
      {
          get { return C_ToolName; }
      }

      public string DisplayName
      {
          get { return Resources.SynchronizeMobileCacheDisplayName; }
      }

      public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
      {
          get
          {
              // The Add calls at the end fix indices 0 to 6, which UpdateParameters,
              // UpdateMessages and Execute read with get_Element; reordering them here means
              // changing every index there.
              IArray parameters = new ArrayClass();

              //0 Map Document
              IGPParameterEdit3 pInputMapDocumenttParameter = new GPParameterClass();
              IGPDataType pInputMapDocumenttParameterType = new DEMapDocumentTypeClass();
              pInputMapDocumenttParameter.DataType = pInputMapDocumenttParameterType;
              pInputMapDocumenttParameter.Value = new DEMapDocumentClass();
              pInputMapDocumenttParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
              pInputMapDocumenttParameter.DisplayName = Resources.MapDocument;
              pInputMapDocumenttParameter.Name = "input_mapDocument";
              pInputMapDocumenttParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;

              //1 Mobile Cache Folder
              IGPParameterEdit3 pInputFolderParameter = new GPParameterClass();
              IGPDataType pInputFolderParameterType = new DEFolderTypeClass();
              pInputFolderParameter.DataType = pInputFolderParameterType;
              pInputFolderParameter.Value = new DEFolderClass();
              pInputFolderParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
              pInputFolderParameter.DisplayName = Resources.MobileCacheFolder;
              pInputFolderParameter.Name = "input_inputFolder";
              pInputFolderParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;

              //2 Upload Changes
              GPBooleanClass pDefaultParameter = new GPBooleanClass();
              pDefaultParameter.Value = true;
              IGPParameterEdit3 pUploadChangesParameter = new GPParameterClass();
              IGPCodedValueDomain pBooleanDomainType = new GPCodedValueDomainClass();
              IGPBoolean GPBooleanTrue = new GPBooleanClass();
              GPBooleanTrue.Value = true;
              IGPBoolean GPBooleanFalse = new GPBooleanClass();
              GPBooleanFalse.Value = false;
              // The coded domain maps true and false to keyword strings and limits the parameter
              // to these two values.
              pBooleanDomainType.AddCode(GPBooleanTrue, "UPLOAD_CHANGES");
              pBooleanDomainType.AddCode(GPBooleanFalse, "NO_UPLOAD_CHANGES");
              pUploadChangesParameter.Domain = pBooleanDomainType;
              pUploadChangesParameter.DataType = new GPBooleanTypeClass();
              pUploadChangesParameter.Value = pDefaultParameter;
              pUploadChangesParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
              pUploadChangesParameter.DisplayName = Resources.UploadChanges;
              pUploadChangesParameter.Name = "input_uploadChanges";
              pUploadChangesParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;

              // Download option, index 3, built like upload but with its own domain objects;
              // UpdateParameters enables or disables the version parameter from its value.
              IGPParameterEdit3 pDownloadChangesParameter = new GPParameterClass();
              IGPCodedValueDomain pBooleanDomainType1 = new GPCodedValueDomainClass();
              IGPBoolean GPBooleanTrue1 = new GPBooleanClass();
              GPBooleanTrue1.Value = true;
              IGPBoolean GPBooleanFalse1 = new GPBooleanClass();
              GPBooleanFalse1.Value = false;
              pBooleanDomainType1.AddCode(GPBooleanTrue1, "DOWNLOAD_CHANGES");
              pBooleanDomainType1.AddCode(GPBooleanFalse1, "NO_DOWNLOAD_CHANGES");
              pDownloadChangesParameter.Domain = pBooleanDomainType1;
              pDownloadChangesParameter.DataType = new GPBooleanTypeClass();
              pDownloadChangesParameter.Value = pDefaultParameter;
              pDownloadChangesParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
              pDownloadChangesParameter.DisplayName = Resources.DownloadChanges;
              pDownloadChangesParameter.Name = "input_downloadChanges";
              pDownloadChangesParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;

              // Layer list, index 4: a multi-value of strings whose choices UpdateLayerDomain
              // fills from the feature sources of a generated cache.
              IGPParameterEdit3 pInputNewFormatParameter = new GPParameterClass();
              IGPMultiValueType multiType = new GPMultiValueTypeClass();
              multiType.MemberDataType = new GPStringTypeClass();
              IGPMultiValue multiValue = new GPMultiValueClass();
              multiValue.MemberDataType = multiType.MemberDataType;
              pInputNewFormatParameter.DataType = multiType;
              pInputNewFormatParameter.Value = multiValue;
              pInputNewFormatParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
              pInputNewFormatParameter.DisplayName = Resources.Layers;
              pInputNewFormatParameter.Name = "input_layers";
              pInputNewFormatParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
              // The parameter is shown with the control whose class ID is set here, not with the
              // default editor.
              UID uid = new UIDClass();
              uid.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}";
              pInputNewFormatParameter.ControlCLSID = uid;

              // Version string, index 5; UpdateParameters keeps it enabled only while download is
              // true.
              IGPParameterEdit3 version = new GPParameterClass();
              version.DataType = new GPStringTypeClass();
              version.Value = new GPStringClass();
              version.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
              version.DisplayName = Resources.DownloadVersion;
              version.Name = "input_version";
              version.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;

              // Derived output, index 6, which Execute sets to the mobile cache folder after
              // synchronization returns.
              IGPParameterEdit3 pOutputFolderParameter = new GPParameterClass();
              IGPDataType pOutputFolderParameterType = new DEFolderTypeClass();
              pOutputFolderParameter.DataType = pOutputFolderParameterType;
              pOutputFolderParameter.Value = new DEFolderClass();
              pOutputFolderParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
              pOutputFolderParameter.DisplayName = Resources.OutputProjectFolder;
              pOutputFolderParameter.Name = "output_outputFolder";
              pOutputFolderParameter.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;

              parameters.Add(pInputMapDocumenttParameter);
              parameters.Add(pInputFolderParameter);
              parameters.Add(pUploadChangesParameter);
              parameters.Add(pDownloadChangesParameter);
              parameters.Add(pInputNewFormatParameter);
              parameters.Add(version);
              parameters.Add(pOutputFolderParameter);

              return parameters;
          }
      }

      public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
      {
          return null;
      }

      public void UpdateParameters(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager pEnvMgr)
      {
          try
          {
              // Stored first so that UpdateLayerDomain, called further down, reads this call's
              // parameters rather than older ones.
              m_params = paramvalues;
              string mapDocPath;
              IGPParameterEdit3 pInputMapDocumenttParameter = (IGPParameterEdit3)paramvalues.get_Element(0);
              IGPParameter inputtable_param = (IGPParameter)paramvalues.get_Element(0);
              IGPValue mapDocName = m_gpUtilities.UnpackGPValue(pInputMapDocumenttParameter);

              mapDocPath = mapDocName.GetAsText();
              // Only a non-empty map document path whose parameter is marked altered triggers the
              // temporary cache build below.
              if (!string.IsNullOrEmpty(mapDocPath))
              {
                  if (inputtable_param.Altered)
                  {
                      // A new random folder under the temp path keeps each build apart; the
                      // finally block deletes the cache built there.
                      string path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
                      Directory.CreateDirectory(path);
                      MobileCache mc = new MobileCache(path);
                      using (MobileDesktopConnection connection = new MobileDesktopConnection())
                      {
                          try
                          {
                              // Initialize binds the connection to the map document and the
                              // temporary folder, and GenerateReplicaMxd then writes the replica
                              // files into that same folder.
                              connection.Initialize(mapDocPath, path);
                              int optionFlags = 15;

                              string replicaName = string.Empty;
                              int databaseType;
                              connection.GenerateReplicaMxd(optionFlags, path, out replicaName, out databaseType);

                              // Only the first .bin file in the returned list is renamed to
                              // MapSchema.bin; if there is none, nothing is renamed and Open runs
                              // on the folder as it is.
                              string[] fileNames = Directory.GetFiles(path, "*.bin");
                              if (fileNames.Length > 0)
                                  File.Move(fileNames[0], path + Path.DirectorySeparatorChar + "MapSchema.bin");

                              // The cache must be open before UpdateLayerDomain enumerates its
                              // feature sources.
                              mc.Open();

                              // The layer domain is rebuilt only while the map document parameter
                              // has not yet been validated.
                              if (!inputtable_param.HasBeenValidated)
                                  UpdateLayerDomain(mc);
                          }
                          catch (Exception ex)
                          {
                              // Failures while building the temporary cache are only logged; the
                              // finally block still removes the cache.
                              Utility.Log("update params catch");
                              Utility.Log(ex.Message);
                              Utility.Log(ex.StackTrace);
                          }
                          finally
                          {
                              // mc is assigned before the try, so it is never null here; Close,
                              // DeleteCache and Dispose run in that order even after a failure,
                              // inside the using block, before the connection is disposed.
                              if (mc != null)
                              {
                                  mc.Close();
                                  mc.DeleteCache();
                                  mc.Dispose();
                                  mc = null;
                              }
                          }
                      }
                  }
              }

              // Index 3 is the download option; the variables from the map document block are
              // reused for it.
              pInputMapDocumenttParameter = (IGPParameterEdit3)paramvalues.get_Element(3);
              inputtable_param = (IGPParameter)paramvalues.get_Element(3);

              if (inputtable_param.Altered)
              {
                  IGPBoolean downloadChanges = (IGPBoolean)m_gpUtilities.UnpackGPValue(pInputMapDocumenttParameter);
                  IGPParameterEdit3 version = (IGPParameterEdit3)paramvalues.get_Element(5);
                  // For example, switching download to false disables the version parameter, and
                  // switching it back enables it.
                  version.Enabled = downloadChanges.Value;
              }

              inputtable_param = (IGPParameter)m_params.get_Element(4);
              if (!inputtable_param.Altered)
              {
                  IGPEnvironment env = pEnvMgr.FindEnvironment("Extent");
                  IGPExtent gpExtent = (IGPExtent)m_gpUtilities.UnpackGPValue(env.Value);
                  esriGPExtentEnum dummy;
                  IEnvelope extent = gpExtent.GetExtent(out dummy);
                  if (extent != null)
                  {
                      IGPEnvelope gpEnv = (IGPEnvelope)m_gpUtilities.UnpackGPValue(inputtable_param.Value);
                      gpEnv.XMin = extent.XMin;
                      gpEnv.XMax = extent.XMax;
                      gpEnv.YMin = extent.YMin;
                      gpEnv.YMax = extent.YMax;
                  }
              }
          }
          catch (Exception e)
          {
              Utility.Log(e.Message);
          }
      }

      /// <summary>
      /// Rebuilds the choices of the layer parameter (index 4) from the feature sources of the open
      /// cache. If the user has not altered the parameter, its values are replaced by every source
      /// name, so all layers start selected; an altered selection is kept. With no sources, the
      /// parameter is disabled and its domain removed.
      /// </summary>
      private void UpdateLayerDomain(MobileCache mc)
      {
          IGPParameterEdit3 param = (IGPParameterEdit3)m_params.get_Element(4);
          IGPParameter layerParameter = (IGPParameter)m_params.get_Element(4);
          IGPMultiValue mv = m_gpUtilities.UnpackGPValue(layerParameter) as IGPMultiValue;
          if (mv != null && mv.Values != null && layerParameter.Altered == false)
          {
              ClearMultiValue(mv);
          }

          IGPCodedValueDomain domainMap = new GPCodedValueDomainClass();
          foreach (FeatureSource fsrc in mc.FeatureSources)
          {
              // Each name is both code and label, so FindValue returns the value just added, which
              // is appended to the selection. For example, sources Roads and Parcels give two
              // codes and, if the parameter is unaltered, two selected values.
              domainMap.AddStringCode(fsrc.Name, fsrc.Name);
              if (mv != null && layerParameter.Altered == false)
              {
                  mv.AddValue(domainMap.FindValue(fsrc.Name));
              }
          }

          if (domainMap.CodeCount > 0)
          {
              param.Enabled = true;
              param.Domain = domainMap;
          }
          else
          {
              param.Enabled = false;
              param.Domain = null;
          }
      }

      /// <summary>
      /// Removes the first value until Count reaches zero. With three values this removes index 0
      /// three times; an empty list is left as it is.
      /// </summary>
      private void ClearMultiValue(IGPMultiValue mv)
      {
          while (mv.Count > 0)
          {
              mv.Remove(0);
          }
      }

      /// <summary>
      /// Sets errors for the map document (index 0) and cache folder (index 1) parameters, checking
      /// each only when it is altered. The first argument of ReplaceError is the parameter index,
      /// so each error is shown on its own parameter.
      /// </summary>
      public void UpdateMessages(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager pEnvMgr, ESRI.ArcGIS.Geodatabase.IGPMessages Messages)
      {
          try
          {
              string mapDocumentStr;

              IGPParameterEdit3 pInputMapDocumenttParameter = (IGPParameterEdit3)paramvalues.get_Element(0);
              IGPParameter inputtable_param = (IGPParameter)paramvalues.get_Element(0);
              if (inputtable_param.Altered)
              {
                  IGPValue mapDocName = m_gpUtilities.UnpackGPValue(pInputMapDocumenttParameter);
                  mapDocumentStr = mapDocName.GetAsText();

                  // Existence is tested first, so a missing path gets only the 70010 message. The
                  // extension test is case-sensitive, so an existing file ending in .MXD gets the
                  // 70009 message.
                  if (!File.Exists(mapDocumentStr))
                  {
                      Messages.ReplaceError(0, 0, Utility.GetErrorWarningString(70010));
                  }
                  else if (!mapDocumentStr.EndsWith(".mxd"))
                  {
                      Messages.ReplaceError(0, 0, Utility.GetErrorWarningString(70009));
                  }
              }

              pInputMapDocumenttParameter = (IGPParameterEdit3)paramvalues.get_Element(1);
              inputtable_param = (IGPParameter)paramvalues.get_Element(1);
              if (inputtable_param.Altered)
              {
                  string path;
                  IGPValue folder = m_gpUtilities.UnpackGPValue(inputtable_param);
                  path = folder.GetAsText();
                  // A MobileCache object is built here only to read CacheExists for the chosen
                  // folder; a folder without a cache gets the 70005 error on parameter 1.
                  MobileCache mc = new MobileCache(path);
                  if (!mc.CacheExists)
                  {
                      Messages.ReplaceError(1, 0, Utility.GetErrorWarningString(70005));
                  }
              }
          }
          catch (Exception e)
          {
              // Exceptions are only logged, and any messages set before the failure stay in place.
              Utility.Log(e.Message);
          }
      }

      /// <summary>
      /// Reads the parameters by index, returns early when neither upload nor download is chosen or
      /// when no layer is selected, then synchronizes. Any exception is logged and reported as an error, and the
      /// progressor is always hidden.
      /// </summary>
      public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
      {
          IStepProgressor stepProgressor = null;
          try
          {
              // The progressor is used only when trackcancel also implements IStepProgressor;
              // otherwise every progress call is skipped.
              if (trackcancel != null)
              {
                  stepProgressor = trackcancel as IStepProgressor;
                  if (stepProgressor != null)
                  {
                      stepProgressor.Show();
                  }
              }

              string mobileCacheFolder, mapDocumentName;
              IGPParameterEdit3 pInputMapDocumenttParameter = (IGPParameterEdit3)paramvalues.get_Element(0);
              IGPValue mapDocName = m_gpUtilities.UnpackGPValue(pInputMapDocumenttParameter);
              mapDocumentName = mapDocName.GetAsText();

              pInputMapDocumenttParameter = (IGPParameterEdit3)paramvalues.get_Element(1);
              IGPValue folder = m_gpUtilities.UnpackGPValue(pInputMapDocumenttParameter);
              mobileCacheFolder = folder.GetAsText();

              IGPParameterEdit3 pEditParam = (IGPParameterEdit3)paramvalues.get_Element(2);
              IGPBoolean GPBool = m_gpUtilities.UnpackGPValue(pEditParam) as IGPBoolean;
              bool uploadChanges = GPBool.Value;

              IGPParameterEdit3 pOutputParam = (IGPParameterEdit3)paramvalues.get_Element(3);
              GPBool = m_gpUtilities.UnpackGPValue(pOutputParam) as IGPBoolean;
              bool downloadChanges = GPBool.Value;

              // With both options false, the message is shown on the progressor and logged, and
              // the method returns before reading the extent or the layers.
              if (!uploadChanges && !downloadChanges)
              {
                  if (stepProgressor != null)
                  {
                      stepProgressor.Message = Resources.SynchotmizeOptionNotSelected;
                      stepProgressor.Step();
                  }
                  Utility.Log(Resources.SynchotmizeOptionNotSelected);
                  return;
              }

              // The envelope from the Extent environment is passed to Synchronize exactly as
              // GetExtent returns it.
              IGPEnvironment env = envMgr.FindEnvironment("Extent");
              IGPExtent gpExtent = (IGPExtent)m_gpUtilities.UnpackGPValue(env.Value);
              esriGPExtentEnum dummy;
              IEnvelope extent = gpExtent.GetExtent(out dummy);

              List<string> layersList = null;

              pEditParam = (IGPParameterEdit3)paramvalues.get_Element(4);
              if (pEditParam != null)
              {
                  IGPMultiValue inputLayers = m_gpUtilities.UnpackGPValue(pEditParam) as IGPMultiValue;
                  if (inputLayers != null)
                  {
                      // Each selected layer name is taken as text, in selection order; for
                      // example, a selection of Roads and Parcels gives a two-item list.
                      layersList = new List<string>();
                      for (int k = 0; k < inputLayers.Count; k++)
                      {
                          layersList.Add(inputLayers.get_Value(k).GetAsText());
                      }
                  }
              }

              // This return adds no message and no log entry, and the output parameter stays
              // unset.
              if (layersList == null || layersList.Count < 1)
              {
                  return;
              }

              pEditParam = (IGPParameterEdit3)paramvalues.get_Element(5);
              IGPString gpVersion = m_gpUtilities.UnpackGPValue(pEditParam) as IGPString;

              string version = gpVersion != null ? gpVersion.Value : "";

              Utility.Synchronize(mapDocumentName, mobileCacheFolder, layersList, extent, uploadChanges, downloadChanges, message, trackcancel);

              // The derived output (index 6) gets the input cache folder only after Synchronize
              // returns without throwing.
              IGPParameterEdit3 outputParam = (IGPParameterEdit3)paramvalues.get_Element(6);
              IGPValue mcFolder = m_gpUtilities.UnpackGPValue(outputParam);
              mcFolder.SetAsText(mobileCacheFolder);

          }
          catch (Exception e)
          {
              // Errors are logged and passed to the geoprocessing messages, so the caller sees
              // the failure.
              message.AddError(0, e.Message);
              Utility.Log("execute catch");
              Utility.Log(e.Message);
              Utility.Log(e.StackTrace);
              return;
          }
          finally
          {
              if (stepProgressor != null)
              {
                  stepProgressor.Hide();
              }
          }
          // Reached only when the try block completes; the early returns and the catch all leave
          // before this log line.
          Utility.Log("execute end");
      }

      public ESRI.ArcGIS.esriSystem.IName FullName
      {
          get
          {
              // The name is looked up through MobileToolsFactory with C_ToolName, the same
              // constant that Name returns, so both refer to the same tool.
              MobileToolsFactory mtbf = new MobileToolsFactory();
              IGPFunctionName fn = mtbf.GetFunctionName(C_ToolName);
              IName name = (IName)fn;
              return name;
          }
      }

      public object GetRenderer(ESRI.ArcGIS.Geoprocessing.IGPParameter pParam)
      {
          return null;
      }

      public int HelpContext
      {
          get { return C_HelpContext; }
      }

      public string HelpFile
      {
          get { return C_HelpFile; }
      }

      public bool IsLicensed()
      {
          // Licensing is decided entirely by Utility.IsLicensed.
          return Utility.IsLicensed();
      }

      public string MetadataFile
      {
          get { return C_Metadatafile; }
      }

      public UID DialogCLSID
      {
          get { return null; }
      }
      #endregion IGPFunction2 Members
  }
}
