/*
 * Defines a geoprocessing tool that builds an Arc Hydro groundwater document (.ahd) for a named
 * project. ParameterInfo declares four parameters: a raster folder workspace, a vector feature
 * dataset, a project name and an output .ahd path. Validate caches those definitions in
 * m_Parameters and checks the user's values against them. Execute relies on that cache, copies the
 * template document from GWConfig to the output path, adds a project entry built from the
 * template's layers, records the raster and vector locations, saves the file and publishes the
 * document and project as geoprocessing environment values.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geometry;
using System.IO;
using MSXML2;
using ApFramework9;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DisplayUI;
using ESRI.ArcGIS.CartoUI;
using ESRI.ArcGIS.Carto;
using ESRI.APWR.ArcHydroGPTools;
using ESRI.ArcGIS.Geoprocessor;
using ArcHydroGW.GPFactory;
using ArcHydroGW.Utilities;
using GWConfig;

namespace ArcHydroGW.ArcHydro.GPtoolkit.Setup
{
    [Guid("4b9275c8-d82f-49e8-b750-be03bee1c204")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ArcHydro.GPtoolkit.Setup.CreateGWConfigFunction")]
    public class CreateGWConfigFunction : IGPFunction
    {
        /// <summary>
        /// Parameter definitions, filled lazily by Validate and then reused by Execute's
        /// revalidation; Execute never fills it itself.
        /// </summary>
        private IArray m_Parameters;
        private IGPUtilities m_GPUtilities;
        /// <summary>
        /// Both Name and the factory lookup in FullName use this string, so it must match the name
        /// AHFunctionFactory knows.
        /// </summary>
        private string m_ToolName = "CreateGroundwaterConfig";
        private string m_metadatafile = "CreateGroundwaterConfig.xml";
        private int m_HelpContextID = 7310000;
        private string m_szHelpFile = "ArcHydroGW.chm";

        public CreateGWConfigFunction()
        {
            // Shared utilities object used for validation, unpacking parameter values, testing
            // whether the output exists and deleting it.
            m_GPUtilities = new GPUtilitiesClass();
        }

        #region IGPFunction Members

        public UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Create Arc Hydro GW Configuration"; }
        }

        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            try
            {
                // Messages are read by position below, 0 to 3, matching the order in which
                // ParameterInfo adds the four parameters.
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                // Cast to IGPMessage to read the overall error state, which decides whether any
                // work is done.
                IGPMessage gpMsg = ((IGPMessage)(gpMessages));
                if (gpMessages.GetMessage(0).IsError())
                {
                    message.AddError(2, "Invalid raster workspace input");
                }
                if (gpMessages.GetMessage(1).IsError())
                {
                    message.AddError(2, "Invalid vector workspace dataset input");
                }
                if (gpMessages.GetMessage(2).IsError())
                {
                    message.AddError(2, "Invalid project name input");
                }
                if (gpMessages.GetMessage(3).IsError())
                {
                    message.AddError(2, "Invalid groundwater AHD file location output");
                }
                // Per-parameter errors are only reported; the document is built only when the
                // combined message carries no error.
                if (!gpMsg.IsError())
                {
                    string rasterworkspace;
                    string vectorworkspace;
                    string curProjName;
                    string ahdfile;
                    string ahfile;
                    IGPValue inputGpValue;
                    ApProgWorkMgr ahWorkspace;
                    string result;
                    IGPParameter pParam = ((IGPParameter)(paramvalues.get_Element(0)));
                    rasterworkspace = m_GPUtilities.UnpackGPValue(pParam).GetAsText();

                    pParam = ((IGPParameter)(paramvalues.get_Element(1)));
                    vectorworkspace = m_GPUtilities.UnpackGPValue(pParam).GetAsText();

                    pParam = ((IGPParameter)(paramvalues.get_Element(2)));
                    curProjName = m_GPUtilities.UnpackGPValue(pParam).GetAsText();

                    pParam = ((IGPParameter)(paramvalues.get_Element(3)));
                    inputGpValue = m_GPUtilities.UnpackGPValue(pParam);
                    ahdfile = inputGpValue.GetAsText();
                    // Path of the template document supplied by GWConfig; its contents are the
                    // starting point of the new file.
                    ahfile = GWConfig.GWConfig.GWXMlFile();

                    ahWorkspace = new ApProgWorkMgrClass();
                    // An existing output file is loaded and then deleted, because FileInfo.CopyTo
                    // without overwrite throws an IOException when the destination already exists.
                    if (m_GPUtilities.Exists(inputGpValue))
                    {
                        string tmpFile = inputGpValue.GetAsText();
                        result = ahWorkspace.LoadXml(ref tmpFile);
                        m_GPUtilities.Delete(inputGpValue);
                    }

                    // Copy the AHGW.ahd file to the new location
                    FileInfo m_fileInfo = new FileInfo(ahfile);
                    // When the template is missing nothing is copied, and the load below works on
                    // whatever is at ahdfile.
                    if (m_fileInfo.Exists)
                    {
                        m_fileInfo.CopyTo(ahdfile);
                    }
            
                    // A fresh manager discards the state of the earlier load; LoadXml returns the
                    // root element name, which prefixes every XPath query below.
                    ahWorkspace = new ApProgWorkMgrClass();              
                    result = ahWorkspace.LoadXml(ref ahdfile);
                    // The project's element under MapViews has the XML form of its name.
                    string projElement = ahWorkspace.pUtils.GetMapElementName(null, curProjName, null);
    
                    // Deep clone of the template layers, so inserting the copy does not move the
                    // original node out of TemplateView. If TemplateView/ApLayers is absent,
                    // selectSingleNode returns null, cloneNode throws, and the catch reports the
                    // error.
                    IXMLDOMNode xmlNode = ahWorkspace.pXMLMgr.DOMDoc.selectSingleNode("//" + result + "/TemplateView/ApLayers").cloneNode(true);
                    IXMLDOMNode xmlMapViews = ahWorkspace.pXMLMgr.DOMDoc.selectSingleNode("//" + result + "/MapViews");
                    IXMLDOMNode xmlMain = ahWorkspace.pXMLMgr.DOMDoc.selectSingleNode("//" + result);

                    IXMLDOMNode mapNode;
                    // A document with no MapViews gets one created under the root, then a project
                    // element inside it, with the cloned layers placed as its first child.
                    if (xmlMapViews == null)
                    {
                        mapNode = ApConfigGP.CreateAndInsertNode(ApConfigGP.CreateAndInsertNode(xmlMain, "MapViews"), projElement);
                        mapNode.insertBefore(xmlNode, mapNode.firstChild);
                    }
                    else
                    {
                        // When MapViews exists, a new child holding the cloned layers is added
                        // only if no element for this project exists; an existing project entry is
                        // left as it is.
                        if (ahWorkspace.pXMLMgr.DOMDoc.selectSingleNode("//" + result + "/MapViews/" + projElement) == null)
                        {
                            mapNode = ApConfigGP.CreateAndInsertNode(xmlMapViews, "MapView");
                            mapNode.insertBefore(xmlNode, mapNode.firstChild);
                        }
                    }

                    // The locations are written under the project element, and then the whole root
                    // node named by result is saved back to ahdfile.
                    ahWorkspace.SetRasterLocation(result, rasterworkspace, projElement);
                    ahWorkspace.SetVectorLocation(result, vectorworkspace, projElement);
                    ahWorkspace.pXMLMgr.SaveNode2File(ref ahdfile, ref result);

                    Geoprocessor geoprocessor;
                    string bname;

                    // Now call the geoprocessor to set the environment variables
                    geoprocessor = new Geoprocessor();
                    // These environment values carry the document path and project name to later
                    // tools run through the geoprocessor.
                    geoprocessor.SetEnvironmentValue("ahgwdocument", ahdfile);
                    geoprocessor.SetEnvironmentValue("ahgwprojectname", curProjName);
                    // Base name of the document, for example "Project.ahd" from a full path ending
                    // in that file name, passed alongside the full path.
                    bname = StringHelper.StripPathFromFilename(ahdfile);
                       
                    GWConfig.GWConfig.GPEnvironmentSettingsChanged(geoprocessor, ahdfile, bname, curProjName);
                }
            }
            catch (Exception ex)
            {
                // Any failure, including missing XML nodes or file errors, becomes a single error
                // message instead of escaping to the geoprocessing framework.
                message.AddError(2, ex.Message);
            }
        }

        public IName FullName
        {
            get
            {
                // The name object comes from the tool factory, so it resolves only if the factory
                // registers m_ToolName.
                IGPFunctionFactory functionFactory = new AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName(m_ToolName);
            }
        }

        public object GetRenderer(ESRI.ArcGIS.Geoprocessing.IGPParameter pParam)
        {
            return null;
        }

        public int HelpContext
        {
            get { return m_HelpContextID; }
        }

        public string HelpFile
        {
            get { return m_szHelpFile; }
        }

        public bool IsLicensed()
        {
            // No license check is made, so the tool is always available.
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return m_ToolName; }
        }

        /// <summary>
        /// A new array is built on every call; its order fixes the indices Execute reads with
        /// get_Element.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {

                try
                {
                    IArray paramArray = new ESRI.ArcGIS.esriSystem.ArrayClass();

                    IGPParameterEdit3 param;
                    // First parameter
                    param = new GPParameterClass();
                    param.DataType = new DEWorkspaceType();
                    param.Value = new DEWorkspace();
                    IGPWorkspaceDomain pWorkspaceDomain = new GPWorkspaceDomain();

                    // Restricting the domain to file system workspaces limits the raster location
                    // to a folder.
                    pWorkspaceDomain.AddType(esriWorkspaceType.esriFileSystemWorkspace);
                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "Raster Location Workspace";
                    param.Name = "rasterworkspace";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    param.Domain = (IGPDomain)pWorkspaceDomain;
                    paramArray.Add(param);

                    // 2nd parameter
                    param = new GPParameterClass();
                    // The vector input has no domain, so any feature dataset is accepted.
                    param.DataType = new DEFeatureDatasetType();
                    param.Value = new DEFeatureDataset();
                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "Vector Location Dataset";
                    param.Name = "vectorworkspace_dataset";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    paramArray.Add(param);

                    // 3rd parameter
                    param = new GPParameterClass();
                    param.DataType = new GPStringType();
                    param.Value = new GPString();
                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "Project Name";
                    param.Name = "ahProjName";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    paramArray.Add(param);



                    // 4th parameter
                    param = new GPParameterClass();
                    param.DataType = new DEFileType();
                    // Default output is the temp folder plus "UntitledGW.ahd"; GetTempPath ends
                    // with a separator, so "C:\Temp\" becomes "C:\Temp\UntitledGW.ahd".
                    param.Value = m_GPUtilities.CreateParameterValue(System.IO.Path.GetTempPath() + "UntitledGW.ahd", new DEFileType(), esriGPParameterDirection.esriGPParameterDirectionOutput);
                    IGPFileDomain gPFileDomain = new GPFileDomain();
                    // The file domain limits the output to the .ahd extension.
                    gPFileDomain.AddType("ahd");
                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    param.DisplayName = "Save Arc Hydro Groundwater Document As";
                    param.Name = "ahdfile";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    param.Domain = (IGPDomain)gPFileDomain;
                    paramArray.Add(param);

                    return paramArray;
                }
                catch (Exception)
                {
                    // A failure returns null, so Validate's cache stays null and the definitions
                    // are rebuilt on the next call.
                    return null;
                }
            }
        }

        public IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            try
            {
                // Definitions are built once and reused, so both Validate and Execute check values
                // against the same parameter set.
                if (m_Parameters == null)
                {
                    m_Parameters = ParameterInfo;
                }

                // updateValues is passed through from the caller, unlike Execute, which always
                // passes false.
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                IGPMessage gpMsg = ((IGPMessage)(gpMessages));
                if (gpMsg.IsError())
                {
                    return gpMessages;
                }

                // The full message set is returned in every case; callers read per-parameter
                // errors from it.
                return gpMessages;
            }
            catch (Exception)
            {
                // An exception yields null rather than a message set.
                return null;
            }
        }
        
    
    #endregion
    
    }
}
