/*
 * Implements a geoprocessing tool that checks a point feature layer, a target table and three
 * MODFLOW model datasets (Cell2D features, Basic table, CellIndex table), then passes them with
 * their field indexes to an external worker routine. ParameterInfo reads the environment and loads
 * the configuration manager, and defines ten parameters in a fixed index order. Validate and
 * Execute both depend on that index order. Validate caches the definitions on its first call,
 * fills any invalid model dataset parameter from its configured layer and copies the target table
 * into the derived output. Execute repeats that repair, checks spatial references, required fields
 * and the target table's index fields, optionally clears the table, calls the worker and saves the
 * configuration back to file.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;

using ApFramework9;
using ESRI.APWR.ArcHydroGPTools;
using ArcHydroGW.Utilities;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables
{
    /// <summary>
    /// The fixed Guid and ProgId register the tool as a COM class, so it can be created by those
    /// identifiers rather than by its .NET type.
    /// </summary>
    [Guid("bcb344b8-a258-4f60-bc5a-10e5c5b191e8")]
        [ClassInterface(ClassInterfaceType.None)]
        [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables.PointsToMODFLOW")]
        public class PointsToMODFLOW : IGPFunction
    {
        /// <summary>
        /// Holds the parameter definitions from ParameterInfo. Validate fills it on its first call,
        /// and Execute passes it straight to InternalValidate, so Execute assumes Validate has
        /// already run.
        /// </summary>
        private IArray m_Parameters;  //exposed parameters
        private IGPUtilities m_GPUtilities;  // GPUtilities

        /// <summary>
        /// Document path and project name, both read from the geoprocessing environment in
        /// ParameterInfo. An empty document falls back to the configured XML file, and an empty or
        /// null project name becomes "".
        /// </summary>
        private string m_ahdName, m_ahProjName;
        /// <summary>
        /// Configuration manager created and loaded in ParameterInfo. It is passed by ref to every
        /// ApConfigGP lookup, and Execute saves its XML node back to the document only after a
        /// successful run.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Name of the configuration node returned by LoadXml. It identifies where layer settings
        /// are read from and where SaveNode2File writes them back.
        /// </summary>
        private string m_configNodeName;
        /// <summary>
        /// Used only to read the "ahgwdocument" and "ahgwprojectname" environment values in
        /// ParameterInfo.
        /// </summary>
        private Geoprocessor m_gp;

        /// <summary>
        /// Assigned to MustExist on every field that Execute registers for the CELL2D, CELLINDEX
        /// and BASIC layers.
        /// </summary>
        private const short MustExistTrue = 3;

        /// <summary>
        /// The worker receives the objects untyped together with pre-resolved field indexes.
        /// </summary>
        private static bool fnPointsToMODFLOW([MarshalAs(UnmanagedType.IUnknown)] object a_InputFC
                                                   , string szUniqueIDFld
                                                   , [MarshalAs(UnmanagedType.IUnknown)] object a_TargetTable
                                                   , int lLayerNum
                                                   , int lActiveCells
                                                   , int lAppend
                                                   , [MarshalAs(UnmanagedType.IUnknown)] object a_BasicTable
                                                   , [MarshalAs(UnmanagedType.IUnknown)] object a_CellIndexTable
                                                   , [MarshalAs(UnmanagedType.IUnknown)] object a_TrackCancel
                                                   , [MarshalAs(UnmanagedType.IUnknown)] object a_Message
                                                   , int basic_idx_ijk
                                                   , int basic_idx_ibound
                                                   , int cellindex_idx_ij
                                                   , int cellindex_idx_ijk
                                                   , [MarshalAs(UnmanagedType.IUnknown)] object a_Cell2DFC
                                                   , int cell2d_idx_ij
                                                   , int target_sourceid
                                                   , [MarshalAs(UnmanagedType.IUnknown)] object a_InputQF) => AHGW_Worker.Worker.fnPointsToMODFLOW(a_InputFC, szUniqueIDFld, a_TargetTable, lLayerNum, lActiveCells, lAppend, a_BasicTable, a_CellIndexTable, a_TrackCancel, a_Message, basic_idx_ijk, basic_idx_ibound, cellindex_idx_ij, cellindex_idx_ijk, a_Cell2DFC, cell2d_idx_ij, target_sourceid, a_InputQF);

        #region Constructor

        /// <summary>
        /// Returned unchanged by the MetadataFile, HelpContext and HelpFile properties.
        /// </summary>
        private string m_metadatafile = "PointsToMODFLOW.xml";
        private int m_HelpContextID = 7350025;
        private string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Creates only the utility and geoprocessor helpers. The configuration state is not loaded
        /// until ParameterInfo is read.
        /// </summary>
        public PointsToMODFLOW()
        {
            // Create our Geoprocessor object
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
        }

        #endregion Constructor

        #region IGPFunction Members

        public UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Points To MODFLOW"; }
        }

        /// <summary>
        /// Parameter indexes used throughout: 0 points, 1 unique ID field, 2 target table, 3 layer
        /// K, 4 active cells, 5 overwrite, 6 Cell2D, 7 Basic, 8 CellIndex, 9 derived output. Every
        /// failure adds an error message and returns early. The target table is changed only after
        /// all checks pass, and the configuration is saved only after the worker succeeds.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                // Validation messages are read by position below, so message 6 belongs to
                // parameter 6, and so on. The updateValues argument is false here, unlike in
                // Validate.
                IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                bool bError = false;
                if (validateMsgs.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    bError = true;
                }

                string strErrMsg = "";

                //cell2d
                IGPMessage getMessage = validateMsgs.GetMessage(6);
                // If the chosen Cell2D value is invalid, it is replaced with the value of the
                // CELL2D layer stored in the configuration. bError then forces a second validation
                // pass so that the replacement is judged. The Basic and CellIndex blocks below
                // work the same way with their own tags.
                if (getMessage.IsError())
                {
                    IGPParameter getParam = (IGPParameter)paramvalues.get_Element(6);
                    IGPValue getGPValue = m_GPUtilities.UnpackGPValue(getParam);
                    {
                        ApLayer curLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELL2D", ref strErrMsg);
                        IGPValue valueOutput3 = ApConfigGP.GPValueFromApLayer(strErrMsg, curLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                        m_GPUtilities.PackGPValue(valueOutput3, getParam);
                        bError = true;
                    }
                }

                //basic
                getMessage = validateMsgs.GetMessage(7);
                if (getMessage.IsError())
                {
                    IGPParameter getParam = (IGPParameter)paramvalues.get_Element(7);
                    IGPValue getGPValue = m_GPUtilities.UnpackGPValue(getParam);
                    {
                        ApLayer curLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref strErrMsg);
                        IGPValue valueOutput3 = ApConfigGP.GPValueFromApLayer(strErrMsg, curLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                        m_GPUtilities.PackGPValue(valueOutput3, getParam);
                        bError = true;
                    }
                }

                //cellindex

                getMessage = validateMsgs.GetMessage(8);
                if (getMessage.IsError())
                {
                    IGPParameter getParam = (IGPParameter)paramvalues.get_Element(8);
                    IGPValue getGPValue = m_GPUtilities.UnpackGPValue(getParam);
                    {
                        ApLayer curLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref strErrMsg);
                        IGPValue valueOutput3 = ApConfigGP.GPValueFromApLayer(strErrMsg, curLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                        m_GPUtilities.PackGPValue(valueOutput3, getParam);
                        bError = true;
                    }
                }

                // Revalidation runs once, and only when at least one substitution happened. Its
                // result replaces the first set of messages.
                if (bError) //try to modify input error
                {
                    validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                // From here, bError means that an error is still present after the substitutions,
                // not that a substitution was made.
                bError = false;

                //check cell2d
                IGPMessage getMessage2 = validateMsgs.GetMessage(6);
                // All three dataset checks run before returning, so the user sees every failing
                // input at once instead of only the first.
                if (getMessage2.IsError())
                {
                    message.AddError(2, "in_cell2d is not defined properly");

                    bError = true;
                }

                getMessage2 = validateMsgs.GetMessage(7);
                if (getMessage2.IsError())
                {
                    message.AddError(2, "in_basic is not defined properly");

                    bError = true;
                }

                getMessage2 = validateMsgs.GetMessage(8);
                if (getMessage2.IsError())
                {
                    message.AddError(2, "in_cellindex Table not defined properly");

                    bError = true;
                }

                if (bError)
                    return;

                //check input point feature class
                IGPParameter pInputFcParam = (IGPParameter)paramvalues.get_Element(0);
                IGPValue inputFcParam = m_GPUtilities.UnpackGPValue(pInputFcParam);
                ESRI.ArcGIS.Geodatabase.IFeatureClass pInputFeatClass;
                ESRI.ArcGIS.Geodatabase.IQueryFilter pQf = new ESRI.ArcGIS.Geodatabase.QueryFilterClass();
                // DecodeFeatureLayer replaces the new QueryFilter with the one taken from the
                // layer. That filter is later passed to the worker, so it limits which points the
                // worker reads.
                m_GPUtilities.DecodeFeatureLayer(inputFcParam, out pInputFeatClass, out pQf);

                //check unique ID field
                string uniqueIDfld = GPUtils.GetParamString(paramvalues, 1);


                //get target model cells table
                IGPValue gpvOutput;
                // The target table and its GP value are fetched together. Validate copies the same
                // parameter 2 value into the derived output parameter 9.
                ITable outputTable = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out gpvOutput);

                //get layer ID (K)
                int layer_id = GPUtils.GetParamInt(paramvalues, 3);

                //get parameter ACTIVE_CELLS
                bool activecells = GPUtils.GetParamBool(paramvalues, 4);

                //get parameter overwrite
                bool pAppend = GPUtils.GetParamBool(paramvalues, 5);

                //check cell2d
                IGPValue gpvCell2d;
                // The Cell2D GP value is kept along with the feature class. It is later put in the
                // hashtable so the configuration layers can be matched to the datasets the user
                // chose.
                IFeatureClass cell2dFc = GPUtils.GetParamFeatureClassAndGPValue(paramvalues, 6, out gpvCell2d);

                //get basic
                IGPValue gpvBasic;
                ITable basicTable = GPUtils.GetParamTableAndGPValue(paramvalues, 7, out gpvBasic);

                //get cellindex
                IGPValue gpvCellIndex;
                ITable cellindexTable = GPUtils.GetParamTableAndGPValue(paramvalues, 8, out gpvCellIndex);

                //get output table
                IGPParameter outputParam = (IGPParameter)paramvalues.get_Element(9);
                m_GPUtilities.UnpackGPValue(outputParam);

                //Check spatial ref
                IGeoDataset putIGeoDset;
                IGeoDataset pinputIGeoDset;
                ISpatialReference putIGeoDsetSpaRef;
                ISpatialReference pinputIGeoDsetSpaRef;

                // Both inputs are cast to IGeoDataset to read their spatial references. A mismatch
                // stops the run before any field mapping or table change.
                putIGeoDset = (IGeoDataset)pInputFeatClass;
                pinputIGeoDset = (IGeoDataset)cell2dFc;
                putIGeoDsetSpaRef = putIGeoDset.SpatialReference;
                pinputIGeoDsetSpaRef = pinputIGeoDset.SpatialReference;

                if (GPUtils.CompareSpatialRefs(putIGeoDsetSpaRef, pinputIGeoDsetSpaRef) == false)
                {
                    message.AddError(2, "Input Points should have the same spatial reference as Cell2D features");
                    return;
                }

                //FieldMastering
                Hashtable ht = new Hashtable();
                // Builds three configuration layers (CELL2D, CELLINDEX, BASIC), each listing the
                // fields it must have. The hashtable maps each tag name to the dataset the user
                // chose, which GetApLayersByGPValueCollection uses to resolve the actual field
                // names.
                ApFramework9.ApLayers pls = new ApLayers();
                ApLayer pl = null;
                ApField pf = null;
                ApFields pfs;
                string key = "";

                pl = new ApLayerClass();

                pl.TagName = "CELL2D";
                pl.ForInput = true;
                pfs = pl.Fields;
                key = "IJ";
                pf = new ApFieldClass();
                pf.TagName = "IJ";
                pf.MustExist = MustExistTrue;
                // The key passed with each field is its tag name. That is how the SharedFeatures
                // index lookups find the field again in pls.
                pfs.Add(ref pf, ref key);

                key = "HydroID";
                pf = new ApFieldClass();
                pf.TagName = "HydroID";
                pf.MustExist = MustExistTrue;
                pfs.Add(ref pf, ref key);

                key = "HYDROCODE";
                pf = new ApFieldClass();
                pf.TagName = "HYDROCODE";
                pf.MustExist = MustExistTrue;
                pfs.Add(ref pf, ref key);

                key = pl.TagName;
                pls.Add(ref pl, ref key);
                // The hashtable key is the same tag name used for the ApLayers entry. This pairs
                // each configuration layer with its parameter value. Adding a tag twice would
                // throw, which the outer catch reports.
                ht.Add(pl.TagName, gpvCell2d);

                pl = new ApLayerClass();

                // CellIndex needs I, J, K and both composite indexes IJ and IJK. Each field's
                // TagName is set from the key just assigned.
                pl.TagName = "CELLINDEX";
                pl.ForInput = true;
                pfs = pl.Fields;
                key = "I";
                pf = new ApFieldClass();
                pf.TagName = key;
                pf.MustExist = MustExistTrue;
                pfs.Add(ref pf, ref key);
                key = "J";
                pf = new ApFieldClass();
                pf.TagName = key;
                pf.MustExist = MustExistTrue;
                pfs.Add(ref pf, ref key);
                key = "K";
                pf = new ApFieldClass();
                pf.TagName = key;
                pf.MustExist = MustExistTrue;
                pfs.Add(ref pf, ref key);
                key = "IJ";
                pf = new ApFieldClass();
                pf.TagName = key;
                pf.MustExist = MustExistTrue;
                pfs.Add(ref pf, ref key);
                key = "IJK";
                pf = new ApFieldClass();
                pf.TagName = key;
                pf.MustExist = MustExistTrue;
                pfs.Add(ref pf, ref key);

                key = pl.TagName;
                pls.Add(ref pl, ref key);
                ht.Add(pl.TagName, gpvCellIndex);

                pl = new ApLayerClass();

                // Basic needs IBOUND, STRT and IJK.
                pl.TagName = "BASIC";
                pl.ForInput = true;
                pfs = pl.Fields;
                key = "IBOUND";
                pf = new ApFieldClass();
                pf.TagName = key;
                pf.MustExist = MustExistTrue;
                pfs.Add(ref pf, ref key);
                key = "STRT";
                pf = new ApFieldClass();
                pf.TagName = key;
                pf.MustExist = MustExistTrue;
                pfs.Add(ref pf, ref key);
                key = "IJK";
                pf = new ApFieldClass();
                pf.TagName = key;
                pf.MustExist = MustExistTrue;
                pfs.Add(ref pf, ref key);
                key = pl.TagName;
                pls.Add(ref pl, ref key);
                ht.Add(pl.TagName, gpvBasic);


                string straErrMsg = "";
                // Any problem in matching the configured fields is reported through straErrMsg. A
                // non-empty string stops the run before field indexes are looked up.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pls, ht, ref straErrMsg);
                if (straErrMsg.Length > 0)
                {
                    message.AddError(2, straErrMsg);
                    return;
                }

                //check cell2d fields
                int cell2d_idx_ij, cell2d_idx_ijk;
                // An index of -1 means the field was not found. For Cell2D, only a missing IJ
                // index stops the run.
                SharedFeatures.GetCell2DFieldIdx(pls, cell2dFc, out cell2d_idx_ijk, out cell2d_idx_ij);
                if (cell2d_idx_ij == -1)
                {
                    message.AddError(2, "Could not find Cell2D feature class fields.");
                    return;
                }

                //check basic fields
                int basic_ibound, basic_strt, basic_idx_ijk;
                // A Basic table is rejected if either IBOUND or STRT is missing.
                SharedFeatures.GetBasicFieldIdx(pls, basicTable, out basic_ibound, out basic_strt, out basic_idx_ijk);
                if (basic_ibound == -1 || basic_strt == -1)
                {
                    message.AddError(2, "Could not find Basic table fields.");
                    return;
                }

                //check cell index fields
                int cellindex_idx_i, cellindex_idx_j, cellindex_idx_k, cellindex_idx_ijk, cellindex_idx_ij;
                SharedFeatures.GetCellIndexFieldIdx(pls, cellindexTable, out cellindex_idx_i, out cellindex_idx_j
                                                                        , out cellindex_idx_k, out cellindex_idx_ijk
                                                                        , out cellindex_idx_ij);
                // Every one of the five CellIndex indexes must be found. One -1 is enough to stop
                // the run.
                if (cellindex_idx_i == -1 || cellindex_idx_j == -1 || cellindex_idx_k == -1
                    || cellindex_idx_ijk == -1 || cellindex_idx_ij == -1)
                {
                    message.AddError(2, "Could not find CellIndex table fields.");
                    return;
                }

                //check targettable field: sourceid
                int target_sourceid = outputTable.FindField("SourceID");
                // A missing SourceID field does not stop the run. The field is added as an integer
                // field, with a warning.
                if (target_sourceid == -1)
                {
                    message.AddWarning("Target Table should include a SourceID field");
                    message.AddMessage("Adding SourceID field to Target Table");
                    GPUtils.AddField(outputTable, "SourceID", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger);
                }

                // The index is looked up again because the table's field list has changed after
                // AddField. A second -1 means the field could not be added.
                target_sourceid = outputTable.FindField("SourceID");
                if (target_sourceid == -1)
                {
                    message.AddError(2, "Could not add SourceID field");
                    return;
                }

                // The target must have exactly one index field. For example, IJK only works with
                // any layer ID; IJ only is rejected if the layer ID is not 1; a table with both
                // fields, or with neither, is rejected.
                int target_idx_ijk = outputTable.FindField("IJK");
                int target_idx_ij = outputTable.FindField("IJ");
                if (target_idx_ijk == -1 && target_idx_ij == -1)
                {
                    message.AddError(2, "Target table should have an IJK or IJ field.");
                    return;
                }
                if (target_idx_ijk != -1 && target_idx_ij != -1)
                {
                    message.AddError(2, "Target table has both IJ and IJK fileds. Target table should have only one index field.");
                    return;
                }
                if (target_idx_ijk == -1 && target_idx_ij != -1 && layer_id != 1)
                {
                    message.AddError(2, "Target MODFLOW Table has IJ index. MODFLOW Layer ID(K) parameter must be 1");
                    return;
                }

                // Parameter 5 is the "overwrite" choice, and true means OVERWRITE. In that case
                // the target table is emptied here, once every check has passed, so a refused
                // run keeps its rows. With APPEND, existing rows are kept.
                if (pAppend == true)
                {
                    // Clearing only deletes rows; the SourceID field added above stays.
                    GPUtils.ClearTable(outputTable);
                    message.AddMessage("Clearing target table");
                }

                // The worker takes integer flags, so true becomes 1 and false becomes 0. With the
                // default ACTIVE_CELLS choice, lActiveCells is 1.
                int lActiveCells;
                if (activecells == true)
                    lActiveCells = 1;
                else
                    lActiveCells = 0;

                int pAppend2;
                if (pAppend == true)
                    pAppend2 = 1;
                else
                    pAppend2 = 0;


                // The worker gets the resolved field indexes, the cancel tracker and the message
                // object, so it can report progress itself. A false return adds a generic error
                // and skips saving the configuration.
                if (!fnPointsToMODFLOW(pInputFeatClass, uniqueIDfld, outputTable, layer_id, lActiveCells, pAppend2
                                    , basicTable, cellindexTable, trackcancel, message
                                    , basic_ibound, basic_strt, cellindex_idx_ijk, cellindex_idx_ij, cell2dFc, cell2d_idx_ij
                                    , target_sourceid,pQf))
                {
                    message.AddError(2, "Could not write run Points To MODFLOW.");
                    return;
                }

                //save ApLayers inforamtion back to file
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception ex)
            {
                // Any exception from the lookups, casts or worker becomes one error message with
                // the exception text, and the configuration is not saved.
                message.AddError(2, ex.Message);
                return;
            }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // The name is resolved through the tool's function factory using the same string
                // that the Name property returns.
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory() as IGPFunctionFactory;
                return (IName)functionFactory.GetFunctionName("PointsToMODFLOW");
            }
        }

        public object GetRenderer(IGPParameter pParam)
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

        /// <summary>
        /// No license check is made, so the tool always reports itself as licensed.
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
            get { return "PointsToMODFLOW"; }
        }

        /// <summary>
        /// Each read reloads the environment and configuration into the shared fields before
        /// building the parameter list. Validate therefore reads this property only once, when
        /// m_Parameters is still null.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    #region AO init

                    // The environment values are cast to string directly. A value that is not set
                    // arrives as null, which the checks below handle.
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

                    if ((m_ahdName == null) || (m_ahdName.Length == 0))
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();

                    if ((m_ahProjName == null) || (m_ahProjName.Length == 0))
                        m_ahProjName = "";

                    // A new manager is created on every read, so any configuration state held by a
                    // previous manager is replaced.
                    m_apProgMgr = new ApProgWorkMgrClass();
                    //Load APEOpts and ApProjects from config file to memory
                    //ApConfigGP hides the details about parent xml path from public interface
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    #endregion AO init

                    IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();

                    string strErrMsg = "";
                    IGPParameterEdit param;

                    //in_points domain
                    param = new GPParameterClass();
                    // Parameter 0 takes a feature layer, so Execute can obtain both a feature
                    // class and the layer's query filter from it.
                    param.DataType = new GPFeatureLayerTypeClass() as IGPDataType;
                    param.Value = new GPFeatureLayerClass();

                    // The domain allows only simple features with point geometry.
                    IGPFeatureClassDomain in_pointdomain = new GPFeatureClassDomainClass();
                    (in_pointdomain as IGPFeatureClassDomain).AddFeatureType(esriFeatureType.esriFTSimple);
                    (in_pointdomain as IGPFeatureClassDomain).AddType(esriGeometryType.esriGeometryPoint);

                    param.Domain = in_pointdomain as IGPDomain;
                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "Input Point Features";
                    param.Name = "in_points";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    param.DisplayOrder = 1;
                    param.Domain = (in_pointdomain as IGPDomain);

                    parameters.Add(param);

                    //uniqueid_field
                    param = new GPParameterClass();
                    // Parameter 1 is a field chosen from in_points, through the dependency below.
                    // It is limited to integer, single, small integer or string types.
                    IGPDataType m_GPDataType = new FieldTypeClass();
                    param.DataType = m_GPDataType;
                    param.Value = (IGPValue)new FieldClass();
                    IGPFieldDomain fielddomain1 = new GPFieldDomainClass();
                    (fielddomain1 as IGPFieldDomain).AddType(esriFieldType.esriFieldTypeInteger);
                    (fielddomain1 as IGPFieldDomain).AddType(esriFieldType.esriFieldTypeSingle);
                    (fielddomain1 as IGPFieldDomain).AddType(esriFieldType.esriFieldTypeSmallInteger);
                    (fielddomain1 as IGPFieldDomain).AddType(esriFieldType.esriFieldTypeString);


                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "Unique ID Field";
                    param.Name = "uniqueid_field";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    param.AddDependency("in_points");
                    param.Domain = (fielddomain1 as IGPDomain);

                    param.DisplayOrder = 2;
                    parameters.Add(param);

                    //in_target_table

                    param = new GPParameterClass();
                    // Parameter 2 is the table the run writes to. Validate copies its value into
                    // parameter 9.
                    param.DataType = (new GPTableViewTypeClass() as IGPDataType);
                    param.Value = (new GPTableViewClass() as IGPValue);

                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "Target MODFLOW Table";
                    param.Name = "in_target_table";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;

                    param.DisplayOrder = 3;
                    parameters.Add(param);


                    //layer_id
                    param = new GPParameterClass();
                    param.DataType = (new GPLongTypeClass() as IGPDataType);
                    param.Value = (new GPLongClass() as IGPValue);

                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "MODFLOW Layer ID(K)";
                    param.Name = "layer_id";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;


                    // Layer K must be at least 1, with 1 itself allowed, and may not be left
                    // empty.
                    IGPNumericDomain layeriddomain = new GPNumericDomainClass();
                    layeriddomain.LowLimit = 1;
                    layeriddomain.LowLimitInclusive = true;
                    layeriddomain.AllowEmpty = false;
                    param.Domain = (layeriddomain) as IGPDomain;

                    param.DisplayOrder = 4;
                    parameters.Add(param);

                    //active_cells
                    param = new GPParameterClass();
                    param.DataType = (new GPBooleanTypeClass() as IGPDataType);
                    param.Value = (new GPBooleanClass() as IGPValue);

                    // Coded values map true to ACTIVE_CELLS and false to ALL_CELLS. Execute turns
                    // the choice into the 1 or 0 flag for the worker.
                    IGPBoolean activecell1 = new GPBooleanClass();
                    IGPBoolean activecell2 = new GPBooleanClass();
                    activecell1.Value = true;
                    activecell2.Value = false;

                    IGPCodedValueDomain activecellsdomain = new GPCodedValueDomainClass();
                    activecellsdomain.AddCode((IGPValue)activecell1, "ACTIVE_CELLS");
                    activecellsdomain.AddCode((IGPValue)activecell2, "ALL_CELLS");

                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "Only Active Cells";
                    param.Name = "active_cells";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    param.Domain = activecellsdomain as IGPDomain;
                    // Replaces the empty value set above, so the default is ACTIVE_CELLS.
                    param.Value = new GPBooleanTypeClass().CreateValue("true");

                    param.DisplayOrder = 5;
                    parameters.Add(param);

                    //overwrite
                    param = new GPParameterClass();
                    // The coded domain maps true to OVERWRITE and false to APPEND, and the default
                    // is true. In Execute, true clears the target table before the worker runs.
                    param.DataType = (new GPBooleanTypeClass() as IGPDataType);
                    param.Value = (new GPBooleanClass() as IGPValue);

                    activecell1 = new GPBooleanClass();
                    activecell2 = new GPBooleanClass();
                    activecell1.Value = true;
                    activecell2.Value = false;

                    activecellsdomain = new GPCodedValueDomainClass();
                    activecellsdomain.AddCode((IGPValue)activecell1, "OVERWRITE");
                    activecellsdomain.AddCode((IGPValue)activecell2, "APPEND");

                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "Overwrite";
                    param.Name = "overwrite";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    param.Domain = activecellsdomain as IGPDomain;
                    param.Value = new GPBooleanTypeClass().CreateValue("true");

                    param.DisplayOrder = 6;
                    parameters.Add(param);

                    //cell2d
                    ApLayer pl;

                    // The three model dataset parameters are built from configuration layers. If
                    // any tag is missing from the configuration, the whole parameter list is null.
                    pl = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELL2D", ref strErrMsg);
                    if (pl == null)
                        return null;

                    param = ApConfigGP.GetGPParameterFromApLayer(strErrMsg, pl, "in_cell2d", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input Cell2D Features";
                    param.Category = "MODFLOW Layers/Tables";

                    param.DisplayOrder = 7;
                    parameters.Add(param);

                    //basic
                    pl = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref strErrMsg);
                    if (pl == null)
                        return null;

                    param = ApConfigGP.GetGPParameterFromApLayer(strErrMsg, pl, "in_basic", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input Basic Table";
                    param.Category = "MODFLOW Layers/Tables";

                    param.DisplayOrder = 8;
                    parameters.Add(param);

                    //cellindex
                    pl = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref strErrMsg);
                    if (pl == null)
                        return null;

                    param = ApConfigGP.GetGPParameterFromApLayer(strErrMsg, pl, "in_cellindex", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input CellIndex Table";

                    param.DisplayOrder = 9;
                    param.Category = "MODFLOW Layers/Tables";
                    parameters.Add(param);

                    // Out_Table
                    param = new GPParameterClass();
                    // Parameter 9 is a derived output. Its value is never entered by the user;
                    // Validate sets it from the target table.
                    param.DataType = (new GPTableViewTypeClass() as IGPDataType);
                    param.Value = (new GPTableViewClass() as IGPValue);

                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    param.DisplayName = "Output Target Table";
                    param.Name = "out_table";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;

                    param.DisplayOrder = 10;
                    parameters.Add(param);


                    return parameters;
                }
                catch (Exception)
                {
                    // Any exception during setup also returns null instead of a partial parameter
                    // list.
                    return null;
                }
            }
        }

        /// <summary>
        /// This function internally calls geoprocessor's Validate for all Geoprocessign functions
        /// </summary>
        /// <param name="paramvalues"></param>
        /// <param name="updateValues"></param>
        /// <param name="envMgr"></param>
        /// <returns></returns>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            // ParameterInfo runs here only once, and that also loads the configuration state that
            // Execute later uses.
            if (m_Parameters == null)
                m_Parameters = ParameterInfo;

            IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            bool bError = false;

            //cell2d
            IGPMessage getMessage = validateMsgs.GetMessage(6);
            string strErrMsg = "";
            // This repeats Execute's repair of the three model dataset parameters, packing the
            // configured layer's value into any parameter whose message is an error, so the dialog
            // shows the configured dataset.
            if (getMessage.IsError())
            {
                IGPParameter getParam = (IGPParameter)paramvalues.get_Element(6);
                IGPValue getGPValue = m_GPUtilities.UnpackGPValue(getParam);
                {
                    ApLayer curLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELL2D", ref strErrMsg);
                    IGPValue valueOutput3 = ApConfigGP.GPValueFromApLayer(strErrMsg, curLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(valueOutput3, getParam);
                    bError = true;
                }
            }

            //basic
            getMessage = validateMsgs.GetMessage(7);
            if (getMessage.IsError())
            {
                IGPParameter getParam = (IGPParameter)paramvalues.get_Element(7);
                IGPValue getGPValue = m_GPUtilities.UnpackGPValue(getParam);
                {
                    ApLayer curLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref strErrMsg);
                    IGPValue valueOutput3 = ApConfigGP.GPValueFromApLayer(strErrMsg, curLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(valueOutput3, getParam);
                    bError = true;
                }
            }

            //cellindex

            getMessage = validateMsgs.GetMessage(8);
            if (getMessage.IsError())
            {
                IGPParameter getParam = (IGPParameter)paramvalues.get_Element(8);
                IGPValue getGPValue = m_GPUtilities.UnpackGPValue(getParam);
                {
                    ApLayer curLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref strErrMsg);
                    IGPValue valueOutput3 = ApConfigGP.GPValueFromApLayer(strErrMsg, curLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(valueOutput3, getParam);
                    bError = true;
                }
            }

            // Revalidation runs only after a substitution, and it keeps the caller's updateValues
            // flag.
            if (bError) //try to modify input error
            {
                validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            }



            //copy the target table value to the derived output table
            IGPParameter outputParam = (IGPParameter)paramvalues.get_Element(2);
            // The derived output (9) is set from the target table (2) on every validation, so it
            // always names the table that will be written.
            IGPValue opvSourceID = m_GPUtilities.UnpackGPValue(outputParam);

            // A clone is packed, not the same value object, so parameters 2 and 9 hold separate
            // values.
            IClone pop1 = (IClone)opvSourceID;
            IGPValue opSourceIDclone = (IGPValue)pop1.Clone();

            outputParam = (IGPParameter)paramvalues.get_Element(9);
            m_GPUtilities.PackGPValue(opSourceIDclone, outputParam);


            IGPMessage validateErrorMsg = (IGPMessage)validateMsgs;
            if (validateErrorMsg.IsError())
            {
                // return validateMsgs since it has the error
                return validateMsgs;
            }
            // The messages are returned whether or not they contain an error. Per-parameter errors
            // stay in this message set for the caller to read.
            return validateMsgs;
        }

        #endregion IGPFunction Members
    }
}
