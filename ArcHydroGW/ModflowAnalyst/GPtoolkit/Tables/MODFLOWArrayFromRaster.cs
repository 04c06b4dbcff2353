/*
 * Passes a raster, a MODFLOW table, a numeric target field, a Node2D point feature class, a
 * CellIndex table, a layer number and a stress period number to a worker routine; a false result
 * is reported as a failure to create a MODFLOW array from the raster. ParameterInfo builds the
 * eight parameters and loads the schema configuration into shared fields. Validate caches that
 * parameter list and fills empty Node2D or CellIndex inputs from the configuration. It also copies
 * the input table into the derived output and checks the layer and stress period inputs against
 * the table. Execute repeats the default filling, unpacks every parameter and checks the Node2D
 * and CellIndex datasets against the configured schema. It then runs the worker and saves the
 * configuration node back to its file. Execute never sets m_Parameters itself, so it relies on an
 * earlier Validate call having stored the parameter list.
 */
using System;
using System.Runtime.InteropServices;
using System.Configuration.Assemblies;
using System.Reflection;
using System.Collections;

using Microsoft.Win32;

using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Analyst3D;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.esriSystem;
using System.Windows.Forms;

using ApFramework9;
using ESRI.APWR.ArcHydroGPTools;

// ArcHydro GroundwaterToolkit Table Tools
namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables
{
    /// <summary>
    /// COM-visible geoprocessing function. The Guid and ProgId identify it for registration, and
    /// ClassInterfaceType.None exposes it only through the interfaces it implements, here
    /// IGPFunction.
    /// </summary>
    [Guid("51884cbc-549d-4eaa-8b87-1a0966cdf0ce")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables.MODFLOWArrayFromRaster")]
    public class MODFLOWArrayFromRaster : IGPFunction
    {
        //Member variables
        private IArray m_Parameters;
        /// <summary>
        /// Utility object that unpacks, packs, decodes and internally validates parameter values.
        /// It is created once in the constructor and reused by every later call.
        /// </summary>
        private IGPUtilities m_GPUtilities;
        /// <summary>
        /// Geoprocessor used here only to read the ahgwdocument and ahgwprojectname environment
        /// values.
        /// </summary>
        private Geoprocessor m_gp;
        /// <summary>
        /// Path of the schema configuration XML. It comes from the ahgwdocument environment value,
        /// or from GWConfig.GWXMlFile() when that value is null or empty.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name passed to every configuration lookup. It becomes an empty string when the
        /// environment value is null or empty.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Configuration manager loaded from m_ahdName. ParameterInfo and Execute each replace it
        /// with a fresh instance, and the default-filling code in Validate and Execute uses
        /// whichever instance was loaded last.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml. Execute passes it to SaveNode2File after a successful run
        /// so the same node is written back.
        /// </summary>
        private string m_configNodeName;
        /// <summary>
        /// Metadata file, help topic and help file are reported unchanged through MetadataFile,
        /// HelpContext and HelpFile.
        /// </summary>
        private string m_metadatafile = "MODFLOWArrayFromRaster.xml";
        private int m_HelpContextID = 7330029;
        private string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Creates the utility and geoprocessor objects up front, so that ParameterInfo, Validate
        /// and Execute can all use them directly.
        /// </summary>
        public MODFLOWArrayFromRaster()
        {
            //////////////////////////////////////////////////////
            //Do NOT remove this code block enclosed in the dashes
            //////////////////////////////////////////////////////
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
            //////////////////////////////////////////////////////
            //End
            //////////////////////////////////////////////////////
        }
        #region IGPFunction Members

        /// <summary>
        /// The worker library's entry point takes the objects untyped. Its parameter order must
        /// stay the same as in the worker library.
        /// </summary>
        static bool fnMODFLOWArrayFromRaster(
          [MarshalAs(UnmanagedType.IUnknown)] object ipRaster,
          [MarshalAs(UnmanagedType.IUnknown)]object ipTargetTable,
          String szTargetField,
          [MarshalAs(UnmanagedType.IUnknown)] object ipNode2D,
          [MarshalAs(UnmanagedType.IUnknown)] object ipCellIndexTable,
          int  nLayerID,
          int nSPID,
          [MarshalAs(UnmanagedType.IUnknown)]object ipTrackCancel,
          [MarshalAs(UnmanagedType.IUnknown)]object ipMessage) => AHGW_Worker.Worker.fnMODFLOWArrayFromRaster(ipRaster, ipTargetTable, szTargetField, ipNode2D, ipCellIndexTable, nLayerID, nSPID, ipTrackCancel, ipMessage);

        /// <summary>
        /// No custom dialog class is supplied for this tool.
        /// </summary>
        public UID DialogCLSID
        {
            get {return null; }
        }

        public string DisplayName
        {
            get { return "MODFLOW Array From Raster"; }
        }

        /// <summary>
        /// Runs in a fixed order. It repairs the Node2D and CellIndex defaults and stops if either
        /// still fails validation. It then unpacks and opens each input, checks their schemas
        /// against the configuration, calls the worker and saves the configuration. Every failure
        /// is added to message as a severity-2 error and ends the method. Any exception is caught
        /// and reported the same way, so nothing propagates to the caller.
        /// </summary>
        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues,
                  ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel,
                  ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr,
                  ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            try
            {
                //Refresh the cache
                IGPMessages validatemsgs = m_GPUtilities.InternalValidate(m_Parameters,
                                            paramvalues, false, false, envMgr);

                // Any error from this quick validation forces a second validation pass below, even
                // when neither Node2D nor CellIndex is the cause.
                bool bForceUpdate = false;
                if (validatemsgs.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    bForceUpdate = true;
                }

                IGPParameter pInNode2D;
                ApLayer pLayerNODE2D;
                IGPValue pGPValue;
                String sSchemaUsed = "";
                //in_node2d not defined properly, so get what is in the configuration
                IGPMessage pInNode2dMessage = validatemsgs.GetMessage(3);
                if (pInNode2dMessage.IsError())
                {
                    //set default to Node2D
                    pInNode2D = (IGPParameter)paramvalues.get_Element(3);
                    m_GPUtilities.UnpackGPValue(pInNode2D);
                    // Looks up the configured NODE2D layer with m_apProgMgr, m_configNodeName and
                    // m_ahProjName as left by the last ParameterInfo call. This method reloads
                    // those fields only further down.
                    pLayerNODE2D = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "NODE2D", ref sSchemaUsed);
                    pGPValue = ApConfigGP.GPValueFromApLayer(sSchemaUsed, pLayerNODE2D, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // Writes the configured dataset into the in_node2d parameter so that the
                    // revalidation below sees it.
                    m_GPUtilities.PackGPValue(pGPValue, pInNode2D);
                    //make sure control goes to Validate
                    bForceUpdate = true;
                }

                //The same check on cell index table

                IGPParameter pInCellIndexParam;
                //in_cellindex not defined properly, so get what is in the configuration
                IGPMessage pInCellIndexMessage = validatemsgs.GetMessage(4);
                // Same repair for in_cellindex at message index 4, this time using the configured
                // CELLINDEX layer.
                if (pInCellIndexMessage.IsError())
                {
                    //set default to CellIndex
                    pInCellIndexParam = (IGPParameter)paramvalues.get_Element(4);
                    m_GPUtilities.UnpackGPValue(pInCellIndexParam);
                    pLayerNODE2D = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref sSchemaUsed);
                    pGPValue = ApConfigGP.GPValueFromApLayer(sSchemaUsed, pLayerNODE2D, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pInCellIndexParam);
                    //make sure control goes to Validate
                    bForceUpdate = true;
                }

                if (bForceUpdate)
                {
                    // Revalidates after any repair so that the messages reflect the packed
                    // defaults rather than the user's empty inputs.
                    validatemsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                //see if Node2D and CellIndex params were correctly filled in
                bForceUpdate = false;

                // Second check after the repair. If a configured default still fails, both
                // problems are reported before returning, so the user sees each bad input in one
                // run.
                pInNode2dMessage = validatemsgs.GetMessage(3);
                if (pInNode2dMessage.IsError())
                {
                    message.AddError(2, "in_node2d not defined properly");
                    bForceUpdate = true;
                }

                pInCellIndexMessage = validatemsgs.GetMessage(4);
                if (pInCellIndexMessage.IsError())
                {
                    message.AddError(2, "in_cellindex not defined properly");
                    bForceUpdate = true;
                }

                if (bForceUpdate)
                {
                    return;
                }

                //Get parameters
                IGPParameter pParameter;
                pParameter = (IGPParameter)paramvalues.get_Element(0);
                pParameter.Value.GetAsText();
                IGPValue inputValue;
                // The raster parameter is decoded twice. DecodeRasterLayer gives the dataset used
                // for the null check, and DecodeRaster gives the raster object handed to the
                // worker.
                inputValue = m_GPUtilities.UnpackGPValue(pParameter);
                IRaster inRaster;
                IRasterDataset inRasterDs;
                m_GPUtilities.DecodeRasterLayer(inputValue, out inRasterDs);
                inRaster = m_GPUtilities.DecodeRaster(inputValue);

                // Only the dataset is tested here; inRaster is passed on as decoded.
                if (inRasterDs == null)
                {
                    message.AddError(2, "Could not open input raster dataset.");
                    return;
                }

                pParameter = (IGPParameter)paramvalues.get_Element(1);
                pParameter.Value.GetAsText();
                IGPValue modflowtableValue;
                modflowtableValue = m_GPUtilities.UnpackGPValue(pParameter);
                IDataset inputDataset;
                // The table view is opened as a dataset and cast to ITable. A null dataset casts
                // to null and is caught by the check below.
                inputDataset = m_GPUtilities.OpenDataset(modflowtableValue);
                ITable inputMODFLOWTable;
                inputMODFLOWTable = (ITable)inputDataset;

                if (inputMODFLOWTable == null)
                {
                    message.AddError(2, "Could not open input MODFLOW table.");
                    return;
                }

                pParameter = (IGPParameter)paramvalues.get_Element(2);
                // The target field is passed to the worker by name as text. Its domain in
                // ParameterInfo limits it to numeric fields of in_table.
                String sTargetField = pParameter.Value.GetAsText();

                pParameter = (IGPParameter)paramvalues.get_Element(3);
                pParameter.Value.GetAsText();
                IGPValue node2dValue;
                node2dValue = m_GPUtilities.UnpackGPValue(pParameter);
                IFeatureClass inputNode2D;
                IQueryFilter qfNode2D;
                // Yields the Node2D feature class that goes to the worker.
                m_GPUtilities.DecodeFeatureLayer(node2dValue, out inputNode2D, out qfNode2D);

                if (inputNode2D == null)
                {
                    message.AddError(2, "Could not open Node2D feature class.");
                    return;
                }

                pParameter = (IGPParameter)paramvalues.get_Element(4);
                pParameter.Value.GetAsText();
                IGPValue cellindextableValue;
                cellindextableValue = m_GPUtilities.UnpackGPValue(pParameter);
                IDataset cellindexInputDataset;
                cellindexInputDataset = m_GPUtilities.OpenDataset(cellindextableValue);
                ITable cellindexInputTable;
                cellindexInputTable = (ITable)cellindexInputDataset;

                if (cellindexInputTable == null)
                {
                    message.AddError(2, "Could not open CellIndex table.");
                    return;
                }

                pParameter = (IGPParameter)paramvalues.get_Element(5);
                String sLayerValue = pParameter.Value.GetAsText();
                int layerid;
                // A blank layer number becomes 0. Otherwise the text must parse as an Int32: for
                // example "2" gives 2, while "2a" stops the run with an error.
                if (sLayerValue == "")
                    layerid = 0;
                else if (!Int32.TryParse(sLayerValue, out layerid))
                {
                    message.AddError(2, "Could not read grid layer number.");
                    return;
                }

                pParameter = (IGPParameter)paramvalues.get_Element(6);
                String sSPValue = pParameter.Value.GetAsText();
                int nSPID;
                // The stress period follows the same rule: blank gives 0, and text that fails
                // Int32.TryParse ends the run.
                if (sSPValue == "")
                { nSPID = 0; }
                else if (!Int32.TryParse(sSPValue, out nSPID))
                {
                    message.AddError(2, "Could not read grid layer number.");
                    return;
                }
                //get Output table parameter
                IGPParameter pOutParameter = (IGPParameter)paramvalues.get_Element(7);
                // The worker receives the input table itself. Validate packs a clone of in_table
                // into this out_table parameter, so the output names the same table.
                IGPValue vOutParameter = m_GPUtilities.UnpackGPValue(pOutParameter);

                // Check that tables have proper schemas
                m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                if (string.IsNullOrEmpty(m_ahdName))
                {
                    m_ahdName = GWConfig.GWConfig.GWXMlFile();
                }
                if (string.IsNullOrEmpty(m_ahProjName))
                {
                    m_ahProjName = "";
                }

                m_apProgMgr = new ApProgWorkMgrClass();
                m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);
                // Maps each layer tag to the GP value the user chose, so the configuration check
                // can pair each chosen dataset with its schema description.
                Hashtable htInCollect = new Hashtable();

                ApLayers pLayers = new ApLayersClass();
                ApLayer pLayerToAdd;
                ApFields pFields;
                ApField pFieldToAdd;
                String sXMLfldTag = "";

                //inputs
                //cellindex
                pLayerToAdd = new ApLayerClass();
                pLayerToAdd.TagName = "CELLINDEX";
                pLayerToAdd.ForInput = true;
                pFields = pLayerToAdd.Fields;

                sXMLfldTag = "I";
                pFieldToAdd = new ApFieldClass();
                pFieldToAdd.TagName = "I";
                pFieldToAdd.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(ref pFieldToAdd, ref sXMLfldTag);

                sXMLfldTag = "J";
                pFieldToAdd = new ApFieldClass();
                pFieldToAdd.TagName = "J";
                pFieldToAdd.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(ref pFieldToAdd, ref sXMLfldTag);

                sXMLfldTag = "K";
                pFieldToAdd = new ApFieldClass();
                pFieldToAdd.TagName = "K";
                pFieldToAdd.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(ref pFieldToAdd, ref sXMLfldTag);

                sXMLfldTag = "IJ";
                pFieldToAdd = new ApFieldClass();
                pFieldToAdd.TagName = "IJ";
                pFieldToAdd.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(ref pFieldToAdd, ref sXMLfldTag);

                sXMLfldTag = "IJK";
                pFieldToAdd = new ApFieldClass();
                pFieldToAdd.TagName = "IJK";
                pFieldToAdd.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(ref pFieldToAdd, ref sXMLfldTag);

                sXMLfldTag = pLayerToAdd.TagName;
                pLayers.Add(ref pLayerToAdd, ref sXMLfldTag);
                // The same tag keys both pLayers and htInCollect.
                htInCollect.Add(pLayerToAdd.TagName, cellindextableValue);

                //NODE2D
                pLayerToAdd = new ApLayerClass();
                pLayerToAdd.TagName = "NODE2D";
                pLayerToAdd.ForInput = true;
                pFields = pLayerToAdd.Fields;

                sXMLfldTag = "IJ";
                pFieldToAdd = new ApFieldClass();
                pFieldToAdd.TagName = "IJ";
                pFieldToAdd.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(ref pFieldToAdd, ref sXMLfldTag);

                sXMLfldTag = "HydroID";
                pFieldToAdd = new ApFieldClass();
                pFieldToAdd.TagName = "HydroID";
                pFieldToAdd.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(ref pFieldToAdd, ref sXMLfldTag);

                sXMLfldTag = "HYDROCODE";
                pFieldToAdd = new ApFieldClass();
                pFieldToAdd.TagName = "HYDROCODE";
                pFieldToAdd.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(ref pFieldToAdd, ref sXMLfldTag);

                sXMLfldTag = pLayerToAdd.TagName;
                pLayers.Add(ref pLayerToAdd, ref sXMLfldTag);
                htInCollect.Add(pLayerToAdd.TagName, node2dValue);

                String sErrorReport = "";
                // Checks the chosen Node2D and CellIndex datasets against the configured schema.
                // Any text left in sErrorReport is reported as one error and stops the run before
                // the worker is called.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, htInCollect, ref sErrorReport);
                //if we are here run method
                if (sErrorReport.Length > 0)
                {
                    message.AddError(2, sErrorReport);
                    return;
                }

                //Perform the operation
                Object missing = Type.Missing;
                bool bRet = false;

                // The argument order must match the worker entry point: raster, table, field name,
                // Node2D, CellIndex, layer, stress period, cancel tracker and message list.
                bRet = fnMODFLOWArrayFromRaster(
                     inRaster, inputMODFLOWTable, sTargetField,
                     inputNode2D, cellindexInputTable, layerid, nSPID, trackcancel, message);
                // A false return adds a generic failure error and skips saving the configuration.
                if (!bRet)
                {
                    message.AddError(2, "Could not create MODFLOW array from raster.");
                    return;
                }
                // Writes the configuration node back to the document file, and only after the
                // worker succeeded.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception ex)
            {
                // The exception text, including its stack trace, becomes the error message.
                message.AddError(2, ex.ToString());
            }
        }

        /// <summary>
        /// Asks the tool factory for the function name registered under this tool's name.
        /// </summary>
        public IName FullName
        {
            get
            {
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName("MODFLOWArrayFromRaster");
            }
        }

        /// <summary>
        /// No custom renderer is supplied for any parameter.
        /// </summary>
        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        public int HelpContext
        {
            get
            { return m_HelpContextID; }
        }

        public String HelpFile
        {
            get { return m_szHelpFile; }
        }

        /// <summary>
        /// The tool is always reported as licensed.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return "MODFLOWArrayFromRaster"; }
        }

        /// <summary>
        /// Builds the eight parameters in the order that the index-based code in Validate and
        /// Execute relies on: in_raster, in_table, target_field, in_node2d, in_cellindex, layer_id,
        /// spid and out_table. As a side effect it reloads the configuration into the shared
        /// fields. It returns null if the configuration has no NODE2D or CELLINDEX layer, or if any
        /// step throws.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

                    if (string.IsNullOrEmpty(m_ahdName))
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    if (string.IsNullOrEmpty(m_ahProjName))
                    {
                        m_ahProjName = "";
                    }
                    //Get Schema configuration
                    m_apProgMgr = new ApProgWorkMgrClass();
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    //
                    //  Define parameters.
                    //
                    IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();

                    //  Raster Input DataSet
                    IGPParameterEdit3 pptRasterIn = new GPParameterClass();
                    // Required raster layer input.
                    pptRasterIn.DataType = new GPRasterLayerTypeClass();
                    pptRasterIn.Value = new GPRasterLayerClass();
                    pptRasterIn.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pptRasterIn.DisplayName = "Input Raster Dataset";
                    pptRasterIn.Name = "in_raster";
                    pptRasterIn.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(pptRasterIn);

                    //  Input MODFLOW Table
                    IGPParameterEdit3 pptMFTblIn = new GPParameterClass();
                    pptMFTblIn.DataType = new GPTableViewTypeClass();
                    pptMFTblIn.Value = new GPTableViewClass();
                    pptMFTblIn.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pptMFTblIn.DisplayName = "Input MODFLOW Table";
                    pptMFTblIn.Name = "in_table";
                    pptMFTblIn.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(pptMFTblIn);

                    // field to put the values
                    IGPParameterEdit3 pptAoin = new GPParameterClass();
                    // Target field is picked from the fields of in_table through the dependency
                    // added below. Its domain allows only the double, integer, single and small
                    // integer field types.
                    IGPChoiceList clChoices = new FieldTypeClass();
                    pptAoin.DataType = (IGPDataType)clChoices;
                    pptAoin.Value = new FieldClass();
                    IGPFieldDomain fdomain;
                    fdomain = new GPFieldDomainClass();
                    fdomain.AddType(esriFieldType.esriFieldTypeDouble);
                    fdomain.AddType(esriFieldType.esriFieldTypeInteger);
                    fdomain.AddType(esriFieldType.esriFieldTypeSingle);
                    fdomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                    pptAoin.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pptAoin.DisplayName = "Target Field";
                    pptAoin.Name = "target_field";
                    pptAoin.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pptAoin.AddDependency("in_table");
                    pptAoin.Domain = (IGPDomain)fdomain;

                    parameters.Add(pptAoin);

                    //NODE2D
                    String sTablesUsed = "";
                    //inputs
                    ApLayer pLayerToAdd;
                    // The Node2D parameter is built from the configured NODE2D layer, together
                    // with the text that GetApLayer returns in sTablesUsed. Without that layer the
                    // whole parameter list is null.
                    pLayerToAdd = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "NODE2D", ref sTablesUsed);
                    if (pLayerToAdd == null)
                    {
                        //something wrong here!!!need a NODE2d
                        return null;
                    }

                    IGPParameterEdit pOutputTS;
                    pOutputTS = ApConfigGP.GetGPParameterFromApLayer(sTablesUsed, pLayerToAdd, "in_node2d",
                          esriGPParameterDirection.esriGPParameterDirectionInput,
                          esriGPParameterType.esriGPParameterTypeRequired);
                    pOutputTS.DisplayName = "Input Node2D Feature Class";

                    //do domain for explicit DataSets
                    IGPFeatureClassDomain pGPFCDClasses;
                    // This domain restricts in_node2d to simple point feature classes.
                    pGPFCDClasses = new GPFeatureClassDomainClass();
                    pGPFCDClasses.AddFeatureType(esriFeatureType.esriFTSimple);
                    pGPFCDClasses.AddType(esriGeometryType.esriGeometryPoint);
                    pOutputTS.Domain = (IGPDomain)pGPFCDClasses;

                    //add it to parameterInfo
                    parameters.Add(pOutputTS);

                    //CellIndex
                    sTablesUsed = "";
                    //inputs
                    pLayerToAdd = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref sTablesUsed);
                    // A missing CELLINDEX configuration also makes the whole parameter list null.
                    if (pLayerToAdd == null)
                    {
                        //something wrong here!!!need a CellIndex
                        return null;
                    }

                    pOutputTS = ApConfigGP.GetGPParameterFromApLayer(sTablesUsed, pLayerToAdd, "in_cellindex",
                          esriGPParameterDirection.esriGPParameterDirectionInput,
                          esriGPParameterType.esriGPParameterTypeRequired);
                    pOutputTS.DisplayName = "Input CellIndex Table";

                    //add it to parameterInfo
                    parameters.Add(pOutputTS);

                    //  Layer ID parameter
                    IGPParameterEdit3 pptLayerID = new GPParameterClass();
                    // Layer and stress period are optional long values; Execute turns an empty
                    // value into 0.
                    pptLayerID.DataType = new GPLongTypeClass();
                    pptLayerID.Value = new GPLongClass();
                    pptLayerID.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pptLayerID.DisplayName = "Layer ID (K)";
                    pptLayerID.Name = "layer_id";
                    pptLayerID.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    parameters.Add(pptLayerID);

                    //  SPID ID parameter
                    IGPParameterEdit3 pptSPID = new GPParameterClass();
                    pptSPID.DataType = new GPLongTypeClass();
                    pptSPID.Value = new GPLongClass();
                    pptSPID.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pptSPID.DisplayName = "Stress Period ID (SPID)";
                    pptSPID.Name = "spid";
                    pptSPID.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    parameters.Add(pptSPID);

                    //  Output MODFLOW Table
                    IGPParameterEdit3 pptOutMFTbl = new GPParameterClass();
                    // Derived output: the user never enters it, and Validate fills it with a clone
                    // of in_table.
                    pptOutMFTbl.DataType = new GPTableViewTypeClass();
                    pptOutMFTbl.Value = new GPTableViewClass();
                    pptOutMFTbl.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pptOutMFTbl.DisplayName = "Output MODFLOW Table";
                    pptOutMFTbl.Name = "out_table";
                    pptOutMFTbl.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                    parameters.Add(pptOutMFTbl);

                    return parameters;
                }
                catch (Exception ex)
                {
                    // Any exception yields null instead of a partial parameter list.
                    return null;
                }
            }
        }

        /// <summary>
        /// Caches the parameter list on the first call and runs a full internal validation. It
        /// fills empty Node2D and CellIndex inputs from the configuration, keeps out_table in step
        /// with in_table, and checks the layer and stress period inputs. It returns the message
        /// list, or null if anything throws.
        /// </summary>
        public IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues,
                       bool updateValues,
                        ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            try
            {
                // The parameter list is built once and reused by every later Validate and by
                // Execute.
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;

                //
                // Internal Validate
                // Indicate that we are doing a full validate - which means
                // that for standard properties (AllowNulls, required, etc.)
                // errors will be returned.
                IGPMessages aoInternalMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                //Check messages to see if the Node2D and CellIndex inputs can be populated from the configuration
                IGPParameter pParameter;
                bool bForceUpdate = false;
                String sSchemaUsed = "";

                //in_node2d not defined properly, so get what is in the configuration
                IGPMessage pInNode2dMessage = aoInternalMessages.GetMessage(3);
                // As in Execute, message index 3 is taken as in_node2d, and an error there is
                // replaced by the configured NODE2D dataset.
                if (pInNode2dMessage.IsError())
                {                    //set default to Node2D
                    pParameter = (IGPParameter)paramvalues.get_Element(3);
                    m_GPUtilities.UnpackGPValue(pParameter);
                    // Uses the configuration manager last loaded by ParameterInfo or Execute. Once
                    // m_Parameters is cached, ParameterInfo is not called again from here.
                    ApLayer pLayerNODE2D = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "NODE2D", ref sSchemaUsed);
                    IGPValue pGPValue = ApConfigGP.GPValueFromApLayer(sSchemaUsed, pLayerNODE2D, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParameter);
                    //make sure control goes to Validate
                    bForceUpdate = true;
                }

                //same with cellindex
                IGPMessage pInIndexMessage = aoInternalMessages.GetMessage(4);
                if (pInIndexMessage.IsError())
                {                    //set default to CellIndex
                    pParameter = (IGPParameter)paramvalues.get_Element(4);
                    m_GPUtilities.UnpackGPValue(pParameter);
                    ApLayer pLayerCELLINDEX = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref sSchemaUsed);
                    IGPValue pGPValue = ApConfigGP.GPValueFromApLayer(sSchemaUsed, pLayerCELLINDEX, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParameter);
                    //make sure control goes to Validate
                    bForceUpdate = true;
                }

                // Revalidates after a repair so that the severity check below judges the packed
                // defaults.
                if (bForceUpdate)
                {
                    aoInternalMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }
                //re-do out_table
                if (aoInternalMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    // Only when no error remains is in_table cloned into out_table. The clone
                    // gives the output its own value object rather than sharing the input's.
                    pParameter = (IGPParameter)paramvalues.get_Element(1);
                    IGPValue pValue = m_GPUtilities.UnpackGPValue(pParameter);

                    // An empty in_table leaves out_table as it was.
                    if (!pValue.IsEmpty())
                    {
                    IClone pValueClone = (IClone)pValue;
                    IGPValue pGPValue = (IGPValue)pValueClone.Clone();
                    IGPParameter pOutTableParam = (IGPParameter)paramvalues.get_Element(7);
                    m_GPUtilities.PackGPValue(pGPValue, pOutTableParam);
                    }
                }

                //if SPID is provided, then input table has SPID field
                pParameter = (IGPParameter)paramvalues.get_Element(5);
                String sLayerValue = pParameter.Value.GetAsText();
                pParameter = (IGPParameter)paramvalues.get_Element(1);
                String InTableValue = pParameter.Value.GetAsText();
                // With a layer number and a table given, this only checks that the table opens. A
                // failure adds an error, but validation continues.
                if (sLayerValue != "" && InTableValue != "")
                {
                    IGPValue inputValue;
                    inputValue = m_GPUtilities.UnpackGPValue(pParameter);
                    IDataset inputDataset;

                    inputDataset = m_GPUtilities.OpenDataset(inputValue);
                    ITable inputMODFLOWTable;
                    inputMODFLOWTable = (ITable)inputDataset;

                    if (inputMODFLOWTable == null)
                    {
                        aoInternalMessages.AddError(2, "Could not open input MODFLOW table.");
                    }
                }


                pParameter = (IGPParameter)paramvalues.get_Element(6);
                String sSPValue = pParameter.Value.GetAsText();
                // With a stress period given, the table must open and, for a nonzero value, hold a
                // field named SPID. For example, spid 3 on a table without SPID makes FindField
                // return -1 and adds an error, while spid 0 passes. Text that fails to parse adds
                // its own error and leaves nSPID at 0.
                if (sSPValue != "" && InTableValue != "")
                {
                    pParameter = (IGPParameter)paramvalues.get_Element(1);//in table is index 1
                    IGPValue inputValue;
                    inputValue = m_GPUtilities.UnpackGPValue(pParameter);
                    IDataset inputDataset;

                    inputDataset = m_GPUtilities.OpenDataset(inputValue);
                    ITable inputMODFLOWTable;
                    inputMODFLOWTable = (ITable)inputDataset;

                    if (inputMODFLOWTable == null)
                    {
                        aoInternalMessages.AddError(2, "Could not open input MODFLOW table.");
                        // Returns early here because FindField needs an open table.
                        return aoInternalMessages;
                    }
                    int iSPIDFld = inputMODFLOWTable.FindField("SPID");
                    int nSPID;

                    if (sSPValue == "")
                        nSPID = 0;
                    else if (!Int32.TryParse(sSPValue, out nSPID))
                    {
                        aoInternalMessages.AddError(2, "Could not read SPID value.");
                    }
                    if (iSPIDFld == -1 && nSPID != 0)
                    {
                        aoInternalMessages.AddError(2, "No SPID field exists in MODFLOW Table. Stress Period parameter should be empty");
                    }

                }
                //
                return aoInternalMessages;
            }
            catch (Exception ex)
            {
                // Any exception returns null rather than a message list.
                return null;
            }
        }
        #endregion
    }
}
