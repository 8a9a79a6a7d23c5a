/*
 * Turns an ArcMap document into a mobile project folder as a geoprocessing tool. It declares seven
 * parameters, fills in defaults while they are edited, checks the map document path, and on
 * execution prepares the output folder, copies an .amp template into it and passes the extraction
 * to Utility.Extract. UpdateParameters stores the parameter array in m_params, and UpdateExtent
 * and UpdateLayerDomain read that field by index, so they only work after it has been set. To
 * learn the map's extent and layer names, UpdateParameters builds a temporary mobile cache from
 * the document in a random temp folder. Every method reads parameters by position 0 to 6, so the
 * order set in ParameterInfo is shared by all of them.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.ComponentModel;
using System.Reflection;
using System.Resources;
using System.Diagnostics;
using ESRI.ArcGIS;
 
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;
using ESRI.ArcGIS.Mobile.DesktopConnection;
using ESRI.ArcGIS.esriSystem;
using Path = System.IO.Path;

namespace ESRI.ArcGIS.Mobile.GP
{
    /// <summary>
    /// Arcobject Geoprocessor tool that creates a mobile project from a Desktop ArcMap document
    /// </summary>
    public class CreateMobileMapTool : IGPFunction2
    {
        internal const string C_Category = "Mobile Extraction";
        internal const string C_ToolName = "CreateMobileMap";
        internal const string C_HelpFile = "ArcInfoMain.chm";
        internal const int C_HelpContext = 20000002;
        private const string C_Metadatafile = "CreateMobileMap_mobile.xml";
        private const string C_TemplateAmpFileName = "CreateMobileMapTemplate.amp";
        /// <summary>
        /// Relative to the install directory; Execute combines it with Utility.GetInstallDir and
        /// C_TemplateAmpFileName to find the template.
        /// </summary>
        private const string C_TemplatePath = @"bin\Templates\GP";
        /// <summary>
        /// Subfolder of the chosen output folder that Utility.Extract writes the cache into; with
        /// overwrite on it is deleted recursively before extraction.
        /// </summary>
        private const string C_MobileCacheFolder = "MobileCache";
        /// <summary>
        /// The presence of this file inside the MobileCache folder is what Execute treats as an
        /// existing cache when overwrite is off.
        /// </summary>
        private const string C_MapSchemaFileName = "MapSchema.bin";

        /// <summary>
        /// Created once per tool instance and used by every method to unpack a parameter into its
        /// underlying value object.
        /// </summary>
        private IGPUtilities m_gpUtilities;
        /// <summary>
        /// Set only in UpdateParameters, so it is null until UpdateParameters has been called on
        /// this instance.
        /// </summary>
        private IArray m_params;

        public CreateMobileMapTool()
        {
            m_gpUtilities = new GPUtilitiesClass();
        }

        public string Name
        {
            get { return C_ToolName; }
        }

        public string DisplayName
        {
            get { return Properties.Resources.CreateMobileCacheDisplayName; }
        }

        public IArray ParameterInfo
        {
            get
            {
                // The order of the Add calls below fixes indices 0 to 6, which get_Element uses
                // throughout this class; inserting or reordering a parameter shifts every one of
                // those lookups.
                IArray parameters = new ESRI.ArcGIS.esriSystem.Array();

                // first parameter
                IGPParameterEdit3 inputMapDocument = new GPParameterClass();
                DEMapDocumentType demdt = new DEMapDocumentTypeClass();
                inputMapDocument.DataType = demdt;
                DEMapDocument demd = new DEMapDocumentClass();
                // Starts with a fresh DEMapDocument value; UpdateParameters only builds a cache
                // once this has non-empty text and is marked Altered.
                inputMapDocument.Value = demd;
                inputMapDocument.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputMapDocument.DisplayName = Properties.Resources.MapDocument;
                inputMapDocument.Name = "input_mapDocument";
                inputMapDocument.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;

                parameters.Add( inputMapDocument);

                // second parameter
                IGPParameterEdit3 outputFolder = new GPParameterClass();
                DEFolderType defolderType = new DEFolderTypeClass();
                outputFolder.DataType = defolderType;
                DEFolder defolder = new DEFolderClass();
                outputFolder.Value = defolder;
                outputFolder.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                outputFolder.DisplayName = Properties.Resources.OutputProjectFolder;
                outputFolder.Name = "input_outputFolder";
                outputFolder.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;

                parameters.Add(outputFolder);

                // third parameter
                IGPParameterEdit3 mapSchemaOnly = new GPParameterClass();
                // Execute reads IGPBoolean.Value from this parameter and passes it to
                // Utility.Extract as mapSchemaOnly.
                GPBooleanTypeClass gpbtc = new GPBooleanTypeClass();
                mapSchemaOnly.DataType = gpbtc;
                GPBooleanClass gpb = new GPBooleanClass();
                mapSchemaOnly.Value = gpb;
                mapSchemaOnly.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                mapSchemaOnly.DisplayName = Properties.Resources.MapSchemaOnly;
                mapSchemaOnly.Name = "input_mapSchemaOnly";
                mapSchemaOnly.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;

                parameters.Add(mapSchemaOnly);

                // fourth parameter
                IGPParameterEdit3 extent = new GPParameterClass();
                GPEnvelopeTypeClass extentType = new GPEnvelopeTypeClass();
                extent.DataType = extentType;
                // The envelope starts empty. UpdateExtent fills it only while it is still empty,
                // and Execute passes a null extent to Utility.Extract when it is empty at run
                // time.
                GPEnvelopeClass extentEnvelope = new GPEnvelopeClass();
                extent.Value = extentEnvelope;
                extent.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                extent.DisplayName = Properties.Resources.Extent;
                extent.Name = "input_extent";
                extent.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;

                parameters.Add(extent);

                // fifth parameter
                IGPParameterEdit3 layers = new GPParameterClass();
                // The member type is shared by the type and the value, so every entry is a string;
                // UpdateLayerDomain later restricts the choices to layer names found in the cache.
                IGPMultiValueType mvt = new GPMultiValueTypeClass();
                mvt.MemberDataType = new GPStringTypeClass();
                IGPMultiValue mv = new GPMultiValueClass();
                mv.MemberDataType = mvt.MemberDataType;
                layers.DataType = (IGPDataType)mvt;
                layers.Value = (IGPValue)mv;
                layers.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                layers.DisplayName = Properties.Resources.Layers;
                layers.Name = "input_layers";
                layers.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                // Chooses the UI control used to show this parameter's choices; the CLSID is used
                // exactly as given.
                UID checkboxListControlCLSID = new UIDClass();
                checkboxListControlCLSID.Value = ("{38C34610-C7F7-11D5-A693-0008C711C8C1}");
                layers.ControlCLSID = checkboxListControlCLSID;

                parameters.Add(layers);

                // sixth parameter
                IGPParameterEdit3 version = new GPParameterClass();
                // Execute passes this text on as the version whenever the unpacked value is an
                // IGPString, even if the text is empty.
                GPStringTypeClass vType = new GPStringTypeClass();
                version.DataType = vType;
                GPStringClass vString = new GPStringClass();
                version.Value = vString;
                version.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                version.DisplayName = Properties.Resources.Version;
                version.Name = "input_version";
                version.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;

                parameters.Add(version);

                // the output parameter
                // needed for tool to be used in model builder
                IGPParameterEdit3 outFolder = new GPParameterClass();
                DEFolderType detDEFolder = new DEFolderTypeClass();
                outFolder.DataType = detDEFolder;
                DEFolder deDEFolder = new DEFolderClass();
                outFolder.Value = deDEFolder;
                outFolder.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                outFolder.DisplayName = Properties.Resources.OutputProjectFolder;
                outFolder.Name = "output_outputFolder";
                outFolder.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;

                parameters.Add(outFolder);

                return parameters;
            }
        }

        /// <summary>
        /// Only logs. The checks on the map document path are made in UpdateMessages.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            Utility.Log("validate");
            return null;
        }

        /// <summary>
        /// Called as parameters are edited. When the map document has changed, it rebuilds a
        /// temporary cache to refresh the extent and layer choices; then, if the user has not
        /// edited the extent, it copies in the Extent environment. Exceptions are logged and not
        /// rethrown.
        /// </summary>
        public void UpdateParameters(IArray paramvalues, IGPEnvironmentManager pEnvMgr)
        {
            try
            {
                Utility.Log("update params begin");

                m_params = paramvalues;

                string path;
                // The same element is taken through two interfaces: one is unpacked to read the
                // path, the other supplies the Altered flag.
                IGPParameterEdit3 inMapDoc = (IGPParameterEdit3)paramvalues.get_Element(0);
                IGPParameter3 param0 = (IGPParameter3)paramvalues.get_Element(0);
                IGPValue gpval0 = m_gpUtilities.UnpackGPValue(inMapDoc);
                path = gpval0.GetAsText();

                // Requiring Altered keeps the expensive cache build from running on every call; it
                // runs only after the user has changed the document.
                if (!string.IsNullOrEmpty(path) && param0.Altered == true)
                {
                    // open the desktop connection
                    string tempPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
                    MobileCache mc = new MobileCache(tempPath);
                    MobileDesktopConnection mdc = new MobileDesktopConnection();
                    try
                    {
                        // create a new desktop connection and mobile cache
                        mdc.Initialize(path, tempPath);

                        // delete the mobile cache if it exists
                        if (mc.CacheExists) mc.DeleteCache();

                        mdc.CreateCache(mc);

                        mc.Open();

                        // set the extent for the tool
                        UpdateExtent(mc);

                        // set the layers list for the tool
                        UpdateLayerDomain(mc);
                    }
                    catch (Exception ex)
                    {
                        // A failure while building the cache is only logged; the extent and layer
                        // parameters keep their previous state, and the environment-extent step
                        // below still runs.
                        Utility.Log("update params catch");
                        Utility.Log(ex.Message);
                        Utility.Log(ex.StackTrace);
                    }
                    finally
                    {
                        // close the desktop connection and mobile cache
                        mdc.Dispose();
                        if (mc != null)
                        {
                            mc.Close();
                            mc.Dispose();
                            mc = null;
                        }
                    }
                }

                // if the extent was not assigned explicitly
                // default to the extent environment setting
                IGPParameter3 param3 = (IGPParameter3)m_params.get_Element(3);

                // This runs after UpdateExtent. If the user never edited the extent and the
                // environment gives an envelope, that envelope replaces the cache extent written
                // just before.
                if (param3.Altered == false)
                {
                    IGPEnvironment env = pEnvMgr.FindEnvironment("Extent");
                    IGPExtent gpEnvExtent = (IGPExtent)m_gpUtilities.UnpackGPValue(env.Value);
                    esriGPExtentEnum extentEnum = esriGPExtentEnum.esriGPExtentValue;
                    // extentEnum receives the kind of extent the environment holds; only the
                    // returned envelope is used, and null is treated as no extent to copy.
                    IEnvelope pEnv = gpEnvExtent.GetExtent(out extentEnum);

                    // don't set the extent to an empty envelope
                    if (pEnv != null)
                    {
                        // The coordinates are written into the envelope unpacked from the
                        // parameter's value, which is how the parameter picks up the environment
                        // extent.
                        IGPEnvelope extent = (IGPEnvelope)m_gpUtilities.UnpackGPValue(param3.Value);
                        extent.XMin = pEnv.XMin;
                        extent.XMax = pEnv.XMax;
                        extent.YMin = pEnv.YMin;
                        extent.YMax = pEnv.YMax;
                    }
                }
            }
            catch (Exception ex)
            {
                Utility.Log("update params catch 2");
                Utility.Log(ex.Message);
                Utility.Log(ex.StackTrace);
            }
            Utility.Log("update params end");
        }

        /// <summary>
        /// Copies the cache's full extent into the extent parameter only while that parameter is
        /// empty. An extent already set, such as 0,0 to 100,100, is kept when a new map document is
        /// chosen.
        /// </summary>
        private void UpdateExtent(MobileCache mc)
        {
            Utility.Log("update extent begin");

            // Relies on m_params having been set by UpdateParameters in the same call.
            IGPParameterEdit3 param = (IGPParameterEdit3)m_params.get_Element(3);
            IGPEnvelope extent = m_gpUtilities.UnpackGPValue(param) as IGPEnvelope;

            ESRI.ArcGIS.Mobile.Geometries.Envelope envelope = mc.GetExtent();

            // Only IsEmpty is tested; the envelope's current coordinates are not compared with the
            // cache extent.
            if (extent.Extent.IsEmpty)
            {
                extent.XMin = envelope.XMin;
                extent.XMax = envelope.XMax;
                extent.YMin = envelope.YMin;
                extent.YMax = envelope.YMax;
            }
            Utility.Log("update extent end");
        }

        /// <summary>
        /// Rebuilds the layers checklist from the opened cache, using each layer name as both code
        /// and label.
        /// </summary>
        private void UpdateLayerDomain(MobileCache mc)
        {
            Utility.Log("update layer domain begin");

            IGPParameterEdit3 param = (IGPParameterEdit3)m_params.get_Element(4);
            IGPParameter3 param4 = (IGPParameter3)m_params.get_Element(4);

            IGPCodedValueDomain domain = new GPCodedValueDomainClass();
            foreach (MobileCacheLayer layer in mc.Layers)
            {
                domain.AddStringCode(layer.Name, layer.Name);
            }

            // When the cache has no layers, the parameter is disabled and its domain removed, so
            // the list offers nothing to pick.
            if (domain.CodeCount > 0)
            {
                param.Enabled = true;
                param.Domain = (IGPDomain)domain;
            }
            else
            {
                param.Enabled = false;
                param.Domain = null;
            }

            Utility.Log("update layer domain end");
        }

        /// <summary>
        /// Always removes index 0, because each removal shifts the remaining entries down; the loop
        /// ends when Count reaches zero and does nothing on an already empty value.
        /// </summary>
        private void ClearMultiValue(IGPMultiValue mv)
        {
            while (mv.Count > 0)
            {
                mv.Remove(0);
            }
        }

        /// <summary>
        /// Logs every current message, then checks the map document path. A missing file is
        /// reported before the extension is checked; for example, an empty path fails File.Exists
        /// and gets the does-not-exist error.
        /// </summary>
        public void UpdateMessages(IArray paramvalues, IGPEnvironmentManager pEnvMgr, IGPMessages Messages)
        {
            try
            {
                Utility.Log("update messages begin");

                for (int i = 0; i < Messages.Count; i++)
                {
                    IGPMessage msg = Messages.GetMessage(i);
                    string msgString = String.Format("  Message: {0} - {1} - {2}", i, msg.IsError(), msg.Description);
                    Utility.Log(msgString);
                }

                string path;
                IGPParameterEdit3 inMapDoc = (IGPParameterEdit3)paramvalues.get_Element(0);
                IGPValue gpval0 = m_gpUtilities.UnpackGPValue(inMapDoc);
                path = gpval0.GetAsText();
                if (System.IO.File.Exists(path) == false)
                {
                    // Index 0 lines up with the map document parameter; its message is replaced by
                    // an error with code 0 and the text from Utility.
                    Messages.ReplaceError(0, 0, Utility.GetErrorWarningString((int)Utility.ErrorWarning.MapDocumentDoesNotExist));
                }
                else if (path.EndsWith(".mxd") == false)
                {
                    Messages.ReplaceError(0, 0, Utility.GetErrorWarningString((int)Utility.ErrorWarning.InvalidMapDocument));
                }
            }
            catch (Exception ex)
            {
                Utility.Log(ex.Message);
            }
            Utility.Log("update messages end");
        }

        /// <summary>
        /// Reads the parameters by index, prepares the output folder, copies the template, then
        /// runs the extraction. Any exception is logged and reported as an abort through the
        /// messages.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            Utility.Log("execute begin");
            try
            {
                // The progressor is shown only when it supports IStepProgressor; later progress
                // text is set through trackcancel.Progressor directly.
                IStepProgressor progressor = trackcancel.Progressor as IStepProgressor;
                if (progressor != null)
                {
                    progressor.Show();
                }

                // get the input first parameter
                string path;
                IGPParameterEdit3 inMapDoc = (IGPParameterEdit3)paramvalues.get_Element(0);
                IGPValue gpval0 = m_gpUtilities.UnpackGPValue(inMapDoc);
                path = gpval0.GetAsText();

                // get the second parameter
                string output;
                IGPParameterEdit3 gpout = (IGPParameterEdit3)paramvalues.get_Element(1);
                IGPValue gpval1 = m_gpUtilities.UnpackGPValue(gpout);
                output = gpval1.GetAsText();

                // get the third parameter
                bool mapSchemaOnly = false;
                IGPParameterEdit3 mapSchemaOnlyParam = (IGPParameterEdit3)paramvalues.get_Element(2);
                IGPBoolean mapSchemaOnlyValue = m_gpUtilities.UnpackGPValue(mapSchemaOnlyParam) as IGPBoolean;
                mapSchemaOnly = mapSchemaOnlyValue.Value;

                // get the fourth parameter
                ESRI.ArcGIS.Mobile.Geometries.Envelope extent = null;
                IGPParameterEdit3 extentParam = (IGPParameterEdit3)paramvalues.get_Element(3);
                IGPEnvelope extentValue = m_gpUtilities.UnpackGPValue(extentParam) as IGPEnvelope;
                // Only a non-empty envelope becomes a mobile Envelope; the constructor takes XMin,
                // YMin, XMax, YMax in that order. Otherwise extent stays null for Utility.Extract.
                if (extentValue != null && extentValue.Extent != null && !extentValue.Extent.IsEmpty)
                {
                    extent = new ESRI.ArcGIS.Mobile.Geometries.Envelope(extentValue.XMin, extentValue.YMin, extentValue.XMax, extentValue.YMax);
                }

                // get the fifth parameter
                List<string> layers = null;
                IGPParameterEdit3 gparray4 = (IGPParameterEdit3)paramvalues.get_Element(4);
                IGPMultiValue gparray4m = m_gpUtilities.UnpackGPValue(gparray4) as IGPMultiValue;
                // layers is null only when the value does not unpack to a multivalue; a checklist
                // with nothing ticked yields an empty list, not null.
                if (gparray4m != null)
                {
                    layers = new List<string>();
                    for (int i = 0; i < gparray4m.Count; i++)
                    {
                        layers.Add(gparray4m.get_Value(i).GetAsText());
                    }
                }

                // get the sixth parameter
                string version = null;
                IGPParameterEdit3 gpsParam = (IGPParameterEdit3)paramvalues.get_Element(5);
                IGPString gpsvalue = m_gpUtilities.UnpackGPValue(gpsParam) as IGPString;
                if (gpsvalue != null)
                {
                    version = gpsvalue.Value;
                }

                // now we have all the parameters
                // get the installed location of the tool
                // and build path to amp file template
                string installDir = Utility.GetInstallDir();
                // For an install directory C:\Tool this gives
                // C:\Tool\bin\Templates\GP\CreateMobileMapTemplate.amp.
                string ampTemplatePath = Path.Combine(Path.Combine(installDir, C_TemplatePath), C_TemplateAmpFileName);

                // build path to folder MobileCache
                string mobileCachePath = Path.Combine(output, C_MobileCacheFolder);

                // build path to the amp file
                DirectoryInfo diO = new DirectoryInfo(output);
                // The .amp file is named after the output folder itself: for output D:\proj\Roads
                // it is D:\proj\Roads\Roads.amp, next to D:\proj\Roads\MobileCache.
                string ampPath = Path.Combine(output, diO.Name + ".amp");

                // The environment manager is cast to read the Overwrite Output setting, which
                // decides between deleting old output and refusing to run.
                IGeoProcessorSettings gpSettings = (IGeoProcessorSettings)envMgr;
                if (gpSettings.OverwriteOutput)
                {
                    // delete the MobileCache folder if overwrite output is true
                    try
                    {
                        // Only the MobileCache folder and this tool's .amp file are deleted; other
                        // files in the output folder are left. A failed delete ends the run with
                        // an error before anything is copied.
                        trackcancel.Progressor.Message = Properties.Resources.DeletingOutputFolderContents;
                        if (Directory.Exists(mobileCachePath)) Directory.Delete(mobileCachePath, true);
                        if (System.IO.File.Exists(ampPath)) System.IO.File.Delete(ampPath);
                    }
                    catch (Exception ex)
                    {
                        message.AddError((int)Utility.ErrorWarning.CouldNotDeleteAndReCreateOutputFolder, Utility.GetErrorWarningString((int)Utility.ErrorWarning.CouldNotDeleteAndReCreateOutputFolder));
                        message.AddMessage(ex.Message);
                        return;
                    }
                }
                else
                {
                    // error condition: a MobileCache folder already exists
                    if (System.IO.File.Exists(Path.Combine(mobileCachePath, C_MapSchemaFileName)))
                    {
                        message.AddError((int)Utility.ErrorWarning.OutputCacheFolderAlreadyExists, Utility.GetErrorWarningString((int)Utility.ErrorWarning.OutputCacheFolderAlreadyExists));
                        return;
                    }
                    if (System.IO.File.Exists(ampPath))
                    {
                        message.AddError((int)Utility.ErrorWarning.OutputCacheFolderAlreadyExists, Utility.GetErrorWarningString((int)Utility.ErrorWarning.OutputCacheFolderAlreadyExists));
                        return;
                    }
                }

                // copy the amp file template to the output folder
                message.AddMessage(Properties.Resources.CopyingAmpFile);
                // A missing template or a failed copy gives only a warning, and the extraction
                // still goes ahead; the copy overwrites any file already at ampPath.
                if (File.Exists(ampTemplatePath))
                {
                    try
                    {
                        System.IO.File.Copy(ampTemplatePath, ampPath, true);
                    }
                    catch (Exception ex)
                    {
                        Utility.Log(ex.Message);
                        message.AddWarning(Utility.GetErrorWarningString((int)Utility.ErrorWarning.ProblemCopyingAmpTemplateFile));
                    }

                }
                else
                {
                    message.AddWarning(Utility.GetErrorWarningString((int)Utility.ErrorWarning.CannotFindAmpTemplateFile));
                }

                // perform the extraction
                Utility.Extract(path, mobileCachePath, mapSchemaOnly, extent, layers, version, message, envMgr, trackcancel);

                // save the output folder to the output param
                IGPParameterEdit3 gpout1 = (IGPParameterEdit3)paramvalues.get_Element(6);
                IGPValue gpval2 = m_gpUtilities.UnpackGPValue(gpout1);
                gpval2.SetAsText(output);
            }
            catch (Exception ex)
            {
                Utility.Log("execute catch");
                Utility.Log(ex.Message);
                Utility.Log(ex.StackTrace);
                // Any exception not caught earlier ends up as an abort message carrying the
                // exception text, after its details are logged.
                message.AddAbort(ex.Message);
                return;
            }
            Utility.Log("execute end");
        }

        public IName FullName
        {
            get 
            {
                // The name object is looked up through MobileToolsFactory using C_ToolName, the
                // same string Name returns.
                MobileToolsFactory toolfactory = new MobileToolsFactory();
                return toolfactory.GetFunctionName(C_ToolName) as IName;
            }
        }

        public object GetRenderer(IGPParameter pParam)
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

        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            get { return null; } 
        }
    }
}
