/*
 * Builds a 2D node feature class from 2D cell features as a geoprocessing tool driven by an
 * ArcHydro XML configuration. ParameterInfo reads the configuration document and project name from
 * the geoprocessing environment and builds one required input parameter for the CELL2D layer and
 * one required output for NODE2D; Validate caches that array on its first call. Execute
 * revalidates and, if the first parameter fails, substitutes the configured CELL2D layer. It then
 * resolves table and field names through the configuration, opens the NODE2D class and hands node
 * creation to the worker. After that it assigns HydroIDs through an ArcHydro tool, optionally adds
 * the result to the map and saves the configuration node back to the document.
 */
using System;
using ESRI.ArcGIS;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ADF;
using ESRI.APWR.ArcHydroGPTools;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using Microsoft.Win32;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Display;
using ApFramework9;
using SourceGrid;
using ArcHydroGW.Utilities;
namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{
    #region GUID
    [Guid("c1841521-6725-46ec-9b6d-11453122c959")]
    #endregion
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.CreateModflowNode2DFunction")]
    public class CreateModflowNode2DFunction : IGPFunction
    {
        #region Private Members
        /// <summary>
        /// Only Validate assigns this array; Execute passes it to InternalValidate as the parameter
        /// definitions.
        /// </summary>
        private IArray m_Parameters;
        private IGPUtilities m_GPUtilities;
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor  m_gp;
        private string m_ahdName;           //ArcHydro XML
        private string m_ahProjName;        //ArcHydro XML Project name
        /// <summary>
        /// Set by ParameterInfo and replaced again in Execute; the fallback in Execute reads the
        /// instance ParameterInfo left behind.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr;
        private string m_configNodeName;
        /// <summary>
        /// Forwards to the worker; a false result makes Execute return before HydroID assignment,
        /// map output and saving the configuration.
        /// </summary>
        private static bool fnCreateNodesFromCell2D(IFeatureClass ipCell2D, IFeatureClass ipNode, ITrackCancel ipTrackCancel, IGPMessages messages) => AHGW_Worker.Worker.fnCreateNodesFromCell2D(ipCell2D, ipNode, ipTrackCancel, messages);
        #endregion
        private string m_metadatafile = "CreateModflowNode2D.xml";
        private int m_HelpContextID = 7330005;
        private string m_szHelpFile = "ArcHydroGW.chm";
        public CreateModflowNode2DFunction()
        {
            // The utilities and geoprocessor created here are shared by every later member,
            // including ParameterInfo's environment reads.
            m_GPUtilities = new GPUtilitiesClass ();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #region Interface Implementations
        public UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Create MODFLOW Node2D"; }
        }

        public void Execute(IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            // Any exception escaping the steps below is reported as an error carrying the full
            // exception text instead of being thrown to the caller.
            try 
            {
                //validate output with default parameters
                IGPMessages valMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                // Here bError only means the values must be validated again, not that execution
                // stops.
                bool bError = false;
                if (valMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    bError = true;
            
                //If paramerter[0] in not correct, try get it from DB
                IGPParameter pGPparm;
                ApLayer pApLayer;
                IGPValue pParamValue;
                string TabName = "";
                // Only the message at index 0 is checked, which the code treats as the status of
                // the first parameter.
                IGPMessage msg = valMessages.GetMessage(0);
                if (msg.IsError()) 
                {   
                    pGPparm = (IGPParameter)paramvalues.get_Element(0);  
                    m_GPUtilities.UnpackGPValue(pGPparm);
                    // Uses m_apProgMgr and m_configNodeName as left by ParameterInfo, since
                    // Execute reloads them only further down.
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELL2D", ref TabName);
                    pParamValue = ApConfigGP.GPValueFromApLayer(TabName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pParamValue, pGPparm);
                    // Forces a second validation so the replaced CELL2D value is checked.
                    bError = true;
                }
                if (bError)
                    valMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            
                //check syntax        
                bError = false;
                // If the first parameter is still in error after the fallback, the tool reports it
                // and stops with nothing created.
                msg = valMessages.GetMessage(0);
                if (msg.IsError())
                {
                    message.AddError(2, "in_cell2d_features not defined properly");
                    bError = true;
                }
                if (bError)
                    return;

                IGPParameter pParam;
                // Parameter 0 is the cell input; its value, held in pNode2DVal, is decoded into
                // pCell2DFC, which becomes the source for node creation.
                pParam = (IGPParameter)paramvalues.get_Element(0);
                IGPValue pNode2DVal = m_GPUtilities.UnpackGPValue(pParam);
                IGPValue pCell2DVal;
                IQueryFilter pFilter;
                IFeatureClass pCell2DFC;
                m_GPUtilities.DecodeFeatureLayer(pNode2DVal, out pCell2DFC, out pFilter);
                // Parameter 1 is the node output; pParam keeps pointing at it and receives the
                // output layer value when adding to the map.
                pParam = (IGPParameter)paramvalues.get_Element(1);
                pCell2DVal = m_GPUtilities.UnpackGPValue(pParam);
                //get AH project
                m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                // A null or empty document name falls back to the default configuration file; a
                // null project name becomes an empty string.
                if (m_ahdName == null || m_ahdName.Length == 0)
                    m_ahdName = GWConfig.GWConfig.GWXMlFile();
                if (m_ahProjName == null || m_ahProjName.Length == 0)
                    m_ahProjName = "";
                m_apProgMgr = new ApProgWorkMgr();
                // LoadXml takes the document name by reference and returns the configuration node
                // name used for all later lookups and the final save.
                m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);
                //set up feature class informatioin
                System.Collections.Hashtable hInputTables;
                hInputTables = new System.Collections.Hashtable();
                ApLayers pApTables = new ApLayers();
                ApFields pApFields;
                string FieldName;
                //CELL2D table
                pApLayer = new ApLayer();
                pApLayer.TagName = "CELL2D";
                pApLayer.ForInput = true;
                pApFields = pApLayer.Fields;
                FieldName = "IJ";
                ApField pApField = new ApField();
                pApField.TagName = "IJ";
                pApField.MustExist = 1;
                pApFields.Add(ref pApField , ref FieldName);
                FieldName = "HydroID";
                pApField = new ApField();
                pApField.TagName = "HydroID";
                pApField.MustExist = 3;
                pApFields.Add(ref pApField, ref FieldName);
                FieldName = "HYDROCODE";
                pApField = new ApField();
                pApField.TagName = "HYDROCODE";
                pApField.MustExist = 3;
                pApFields.Add(ref pApField, ref FieldName);
                TabName = pApLayer.TagName;
                pApTables.Add(ref pApLayer, ref TabName);
                // The hashtable pairs each tag name with the parameter value of the same role, so
                // CELL2D maps to parameter 0.
                hInputTables.Add(pApLayer.TagName, pNode2DVal);
                //NODE2D
                pApLayer = new ApLayer();
                pApLayer.TagName = "NODE2D";
                pApLayer.ForInput = false;
                pApFields = pApLayer.Fields;
                FieldName = "IJ";
                pApField = new ApField();
                pApField.TagName = "IJ";
                pApField.MustExist = 3;
                pApFields.Add(ref pApField, ref FieldName);
                FieldName = "HydroID";
                pApField = new ApField();
                pApField.TagName = "HydroID";
                pApField.MustExist = 3;
                pApFields.Add(ref pApField, ref FieldName);
                FieldName = "HYDROCODE";
                pApField = new ApField();
                pApField.TagName = "HYDROCODE";
                pApField.MustExist = 3;
                pApFields.Add(ref pApField, ref FieldName);
                TabName = pApLayer.TagName;
                pApTables.Add(ref pApLayer, ref TabName);
                // NODE2D maps to parameter 1; the two tags are distinct, so the two Add calls
                // cannot collide.
                hInputTables.Add(pApLayer.TagName, pCell2DVal);
                //get correct table/field name from XML
                ApLayers pApTablesXML;
                string msg_string = "";
                // Resolves the configured table and field names for both layers against the
                // supplied values; any text returned in msg_string is treated as failure.
                pApTablesXML = ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr,
                    m_configNodeName, m_ahProjName,
                    pApTables, hInputTables, ref msg_string);
                //if still get error
                if (msg_string.Length > 0)
                {
                    message.AddError(2,msg_string);
                    return;
                }
                //NODE2D
                TabName = "NODE2D";
                // The NODE2D layer's TargetLocation and Name joined with a backslash form the path
                // reused for opening, HydroID assignment and adding to the map.
                pApLayer = pApTablesXML.GetApLayerByTagName(ref TabName);
                IFeatureClass pNode2DFC = null;
                try
                {
                    // A failure to open is reported as an error and execution stops before any
                    // nodes are written.
                    pNode2DFC = m_GPUtilities.OpenFeatureClassFromString(pApLayer.TargetLocation + "\\" + pApLayer.Name);
                }
                catch (System.Exception)
                {
                    pNode2DFC = null;
                    message.AddError(2, "Could not open Node2D feature class");
                    return;
                }
                //Program call
                Boolean bCreateNodes = fnCreateNodesFromCell2D(pCell2DFC, pNode2DFC, trackcancel, message);

                // When the worker reports failure, nothing further runs, so the configuration is
                // not saved.
                if (!bCreateNodes) return;

                //assign hydroid
                try
                {
                    // The tool receives two arguments, the node class path and an empty string.
                    IVariantArray pArray = new VarArrayClass();
                    pArray.Add(pApLayer.TargetLocation + @"\" + pApLayer.Name);
                    pArray.Add("");
                    // The toolbox must be added before the tool can be executed by its name.
                    GPUtils.AddSurfaceWaterToolbox(m_gp);
                    m_gp.Execute("AssignHydroID_archydro",  pArray, trackcancel); //call from archydro domain
                }
                catch  (System.Exception ex)
                {
                    // A HydroID failure is only a warning: the created nodes stay and the map step
                    // and configuration save still run.
                    message.AddWarning("AssignHydroID:  " + ex.Message);
                }
        
                //Add to map
                if (m_GPUtilities.CanAddToMap())
                {
                    // Wraps the node class path as an output feature layer value, packs it into
                    // parameter 1 and adds it to the map under the layer name.
                    pParamValue = m_GPUtilities.CreateParameterValue(pApLayer.TargetLocation + @"\" + pApLayer.Name,
                        new GPFeatureLayerTypeClass(),
                        esriGPParameterDirection.esriGPParameterDirectionOutput );
                    m_GPUtilities.PackGPValue(pParamValue, pParam);
                    m_GPUtilities.AddToMap(pParamValue, pApLayer.Name, false, null);
                }

                //save the config node to ahd file
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (System.Exception ex)
            {
                message.AddError(2, ex.ToString());
            }
        }
        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // Looks up the function name through the factory using the same string the Name
                // property returns.
                IGPFunctionFactory factory = new GPFactory.AHFunctionFactory();
                return (IName)factory.GetFunctionName("CreateModflowNode2D");
            }
        }

        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        public int HelpContext
        {
            get { return this.m_HelpContextID; }
        }

        public string HelpFile
        {
            get { return this.m_szHelpFile; }
        }

        public bool IsLicensed()
        {
            // Always reports the tool as licensed.
            return true;
        }

        public string MetadataFile
        {
            get
            {
                return m_metadatafile;
            }
        }

        public string Name
        {
            get { return "CreateModflowNode2D"; }
        }

        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    // Every call rebuilds the parameter array from scratch and reloads the
                    // configuration, resetting the shared manager and node name.
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    if (m_ahdName == null || m_ahdName.Length == 0)
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    {
                        m_ahProjName = "";
                    }
                    m_apProgMgr = new ApProgWorkMgrClass();
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);//config the directories with ah.xml
                    IArray pParams = new ArrayClass();
                    IGPParameterEdit pParam;
                    string TableName = "";
                    ApLayer pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,
                        m_configNodeName, m_ahProjName, "CELL2D", ref TableName);
                    // A missing CELL2D or NODE2D configuration makes the property return null, as
                    // does any exception below.
                    if (pApLayer == null) return null;
                    // The input parameter gets an empty table name so its name comes from the data
                    // source, whereas the output uses the TableName returned for NODE2D.
                    pParam = ApConfigGP.GetGPParameterFromApLayer(
                        "", //no table name, get from data source
                        pApLayer,
                        "in_cell2d",
                        esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    pParams.Add(pParam);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,
                        m_configNodeName, m_ahProjName, "NODE2D", ref TableName);
                    if (pApLayer == null) return null;
                    pParam = ApConfigGP.GetGPParameterFromApLayer(
                        TableName,
                        pApLayer,
                        "out_node2d",
                        esriGPParameterDirection.esriGPParameterDirectionOutput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    pParams.Add(pParam);
                    return pParams;
                }
                catch (System.Exception)
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Validation delegates to InternalValidate with the caller's updateValues flag; an
        /// exception yields null instead of messages.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            try
            {
                // ParameterInfo is built on first validation and then reused. Execute relies on
                // this cached array and on the configuration ParameterInfo loaded.
                if (m_Parameters == null)
                {
                    m_Parameters = ParameterInfo;
                }

                IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                return validateMessages;
            }
            catch (Exception)
            {
                return null;
            }
        }
        #endregion
    }
}
