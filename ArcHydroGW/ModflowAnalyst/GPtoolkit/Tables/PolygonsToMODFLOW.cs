/*
 * Implements an ArcGIS geoprocessing function that checks a polygon layer, a target table and the
 * Cell2D, Basic and CellIndex grid datasets, then passes them with resolved field indices to
 * AHGW_Worker.Worker.fnPolygonsToMODFLOW. ParameterInfo reads the groundwater document and project
 * name from the geoprocessing environment, loads that document into m_apProgMgr and builds eleven
 * parameters, the three grid datasets defaulting to the layers the document configures. Validate
 * caches those definitions on its first call, refills any grid parameter that fails validation
 * from the document, and copies the target table into the derived output. Execute repeats that
 * refill, checks spatial references, required fields and the target table's index field,
 * optionally clears the table, runs the worker and on success saves the document node. Execute
 * depends on the configuration fields that ParameterInfo sets, so the parameters must be built
 * before a run.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ApFramework9;
using System.Collections;
using ESRI.APWR.ArcHydroGPTools;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.DataManagementTools;
using ArcHydroGW.Utilities;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables
{
    /// <summary>
    /// ArcGIS locates and creates the tool through this COM class identity, so the Guid and ProgId
    /// must stay stable once registered.
    /// </summary>
    [Guid("c7543b78-549a-407a-a988-2a9fae1eeac2")]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables.PolygonsToMODFLOW")]
    [ClassInterface(ClassInterfaceType.None)]
    public class PolygonsToMODFLOW : IGPFunction
    {
        /// <summary>
        /// Parameter definitions cached by Validate on its first call; Execute validates incoming
        /// values against this array, and only Validate assigns it.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Helper for unpacking, packing and validating GP values, created once in the constructor
        /// and shared by Validate and Execute.
        /// </summary>
        private IGPUtilities m_GPUtilities;

        /// <summary>
        /// Path of the groundwater XML document, read from the ahgwdocument environment value or,
        /// when that is empty, from GWConfig; Execute writes the configuration node back to this
        /// file after a successful run.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name from the ahgwprojectname environment value, empty when unset; it is passed
        /// with the node name to every ApConfigGP lookup.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Holds the document loaded in ParameterInfo; it is passed by reference to every
        /// ApConfigGP lookup and saves the node after the worker succeeds.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml; together with m_ahProjName it locates the CELL2D, BASIC
        /// and CELLINDEX layers in the document.
        /// </summary>
        private string m_configNodeName;
        /// <summary>
        /// Used only to read the two environment values in ParameterInfo.
        /// </summary>
        private Geoprocessor m_gp;

        //declare the worker library function to call here
        private static bool fnPolygonsToMODFLOW([MarshalAs(UnmanagedType.IUnknown)] object a_InputFC, string szUniqueIDFld, [MarshalAs(UnmanagedType.IUnknown)] object a_TargetTable, string szTargetField, int lLayerNum, int lActiveCells, int lAppend, [MarshalAs(UnmanagedType.IUnknown)] object a_BasicTable, [MarshalAs(UnmanagedType.IUnknown)] object a_CellIndexTable, [MarshalAs(UnmanagedType.IUnknown)]  object a_TrackCancel, [MarshalAs(UnmanagedType.IUnknown)]  object a_Message, int basic_idx_ijk, int basic_idx_ibound, int cellindex_idx_ij, int cellindex_idx_ijk, [MarshalAs(UnmanagedType.IUnknown)] object a_Cell2DFC, int cell2d_idx_ij, int target_sourceid, [MarshalAs(UnmanagedType.IUnknown)] object a_InputQF) => AHGW_Worker.Worker.fnPolygonsToMODFLOW(a_InputFC, szUniqueIDFld, a_TargetTable, szTargetField, lLayerNum, lActiveCells, lAppend, a_BasicTable, a_CellIndexTable, a_TrackCancel, a_Message, basic_idx_ijk, basic_idx_ibound, cellindex_idx_ij, cellindex_idx_ijk, a_Cell2DFC, cell2d_idx_ij, target_sourceid, a_InputQF);

        //for new help implementation
        private string m_metadatafile = "PolygonsToMODFLOW.xml";
        /// <summary>
        /// Returned by HelpContext and HelpFile for the tool's help entry.
        /// </summary>
        private int m_HelpContextID = 7350026;
        private string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Only creates the helper objects; the document and the parameter definitions are loaded
        /// later, when ParameterInfo is read.
        /// </summary>
        public PolygonsToMODFLOW()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();

       }

        #region IGPFunction Members

        /// <summary>
        /// Null lets the framework use its default dialog for the parameters.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            get { return null; }
        }

        /// <summary>
        /// Label shown for the tool; Name and FullName use the unspaced PolygonsToMODFLOW instead.
        /// </summary>
        public string DisplayName
        {
            get { return "Polygons To MODFLOW"; }
        }

        /// <summary>
        /// Parameter indices follow the order ParameterInfo adds them: 0 polygons, 1 unique ID
        /// field, 2 target table, 3 target field, 4 layer, 5 active cells, 6 overwrite, 7 Cell2D, 8
        /// Basic, 9 CellIndex, 10 derived output. Each failed check before the clear adds an error
        /// and returns, leaving the target table as it was.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {

                // Re-validates the supplied values against the cached definitions; the resulting
                // messages are read back one per parameter, by the same index.
                IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                bool bError = false;
                if (validateMsgs.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    bError = true;
                }
                //
                IGPParameter pGPParameter;
                IGPValue pGPValue;
                ApLayer pApLayer;
                IGPValue pNewGPValue;
                //
                string sLayerPath="";
                // Message 7 belongs to in_cell2d. When it is an error, the parameter is replaced
                // by the CELL2D layer the document configures, so a missing or broken entry falls
                // back to the project default.
                IGPMessage igpmsg = validateMsgs.GetMessage(7);
                if (igpmsg.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(7);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                    //
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName,
                                                       m_ahProjName, "CELL2D", ref sLayerPath);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sLayerPath,
                                       pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bError = true;
                }
                // Same fallback for in_basic, using the BASIC layer of the document.
                igpmsg = validateMsgs.GetMessage(8);
                if (igpmsg.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(8);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                    //
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName,
                                                       m_ahProjName, "BASIC", ref sLayerPath);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sLayerPath,
                                       pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bError = true;
                }
                // Same fallback for in_cellindex, using the CELLINDEX layer of the document.
                igpmsg = validateMsgs.GetMessage(9);
                if (igpmsg.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(9);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                    //
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName,
                                                       m_ahProjName, "CELLINDEX", ref sLayerPath);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sLayerPath,
                                       pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bError = true;
                }

                // Messages are recomputed only if a parameter was replaced, so the checks below
                // see the values after the fallback.
                if (bError)
                {
                    validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);            
                }

                // From here bError means a grid parameter is still invalid after the fallback; all
                // three are checked before stopping, so every failing one is reported in the same
                // run.
                bError = false;
                igpmsg = validateMsgs.GetMessage(7);
                if (igpmsg.IsError())
                {
                    message.AddError(2, "in_cell2d is not defined properly");
                    bError = true;
                }
                igpmsg = validateMsgs.GetMessage(8);
                if (igpmsg.IsError())
                {
                    message.AddError(2, "in_basic is not defined properly");
                    bError = true;
                }
                igpmsg = validateMsgs.GetMessage(9);
                if (igpmsg.IsError())
                {
                    message.AddError(2, "in_cellindex Table not defined properly");
                    bError = true;
                }

                // Stops before any input is read if a grid dataset is still invalid.
                if (bError) return;

                //get the input parameter values         
                pGPParameter = (IGPParameter)paramvalues.get_Element(0);
                // Parameter 0 is a feature layer, so it is unpacked as a GP value and decoded
                // below rather than read through GPUtils.
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                IFeatureClass pInputFC;
                string in_uniqueidfld;
                ITable pOutputTable;
                string target_field;
                int layer_id;
                bool active_cells;
                bool overwrite;
                ITable pBasicTable;
                ITable pCellIndex;
                IFeatureClass pInputQueryFC;
                IGPValue pGPValueCellIndex;
                IGPValue pGPValueBasic;
                IGPValue pInputQueryFCValue;
                IQueryFilter pInputQF = new QueryFilterClass();
                // DecodeFeatureLayer yields both the feature class and the layer's query filter;
                // that filter travels to the worker as its last argument, so the worker receives
                // the same layer filter the user set.
                m_GPUtilities.DecodeFeatureLayer(pGPValue, out pInputFC, out pInputQF);
                // Get the rest of the parameters in plain ol' variables
                in_uniqueidfld = GPUtils.GetParamString(paramvalues, 1);
                // Remaining values are read by position, so these indices must match the order of
                // the array built in ParameterInfo.
                pOutputTable = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out pGPValueCellIndex);
                target_field = GPUtils.GetParamString(paramvalues, 3);
                layer_id = GPUtils.GetParamInt(paramvalues, 4);
                active_cells = GPUtils.GetParamBool(paramvalues,5);
                overwrite =GPUtils.GetParamBool(paramvalues, 6);
                // Parameter 7 is the Cell2D feature class; its GP value is kept because the
                // document field check below needs it under the CELL2D tag.
                pInputQueryFC= GPUtils.GetParamFeatureClassAndGPValue(paramvalues, 7, out pInputQueryFCValue);
                pBasicTable = GPUtils.GetParamTableAndGPValue(paramvalues, 8, out pGPValueBasic);
                pCellIndex = GPUtils.GetParamTableAndGPValue(paramvalues, 9, out pGPValueCellIndex);
                pGPParameter = (IGPParameter)paramvalues.get_Element(10);
                IGPValue pOut = m_GPUtilities.UnpackGPValue(pGPParameter);

                // pInputQueryGeodataset wraps the input polygons and pCell2DGeodataset the Cell2D
                // features; CompareSpatialRefs must report them equal or the run stops.
                IGeoDataset pInputQueryGeodataset = (IGeoDataset)pInputFC;
                IGeoDataset pCell2DGeodataset = (IGeoDataset)pInputQueryFC;

                ISpatialReference pInputSpatialRef = pInputQueryGeodataset.SpatialReference;
                ISpatialReference pCell2DSpatialRef = pCell2DGeodataset.SpatialReference;

                bool bInspatialRef = GPUtils.CompareSpatialRefs(pInputSpatialRef, pCell2DSpatialRef);
                if (!bInspatialRef)
                {
                    message.AddError(2, "Input Polygons should have the same spatial reference as Cell2D features");
                    return;
                }

                // Describes the expected structure of the three grid datasets: each ApLayer lists
                // the fields it needs, and htLayerVal maps its tag name to the GP value the user
                // supplied, so the document check can compare the two.
                Hashtable htLayerVal = new Hashtable();
                //Cell2D
                ApLayers arLayer = new ApLayers();
                ApLayer LyrCell2D = new ApLayer();
                // CELL2D must carry IJ, HydroID and HYDROCODE.
                LyrCell2D.TagName = "CELL2D";
                LyrCell2D.ForInput = true;
                ApFields arLyrFlds = LyrCell2D.Fields;
                string sTagname = "IJ";
                ApField fd;
                fd = new ApField();
                fd.TagName = "IJ";
                fd.MustExist = 3;
                arLyrFlds.Add(ref fd, ref sTagname);
                sTagname = "HydroID";
                fd = new ApField();
                fd.TagName = "HydroID";
                fd.MustExist = 3;
                arLyrFlds.Add(ref fd, ref sTagname);
                sTagname = "HYDROCODE";
                fd = new ApField();
                fd.TagName = "HYDROCODE";
                fd.MustExist = 3;
                arLyrFlds.Add(ref fd, ref sTagname);
                sTagname = LyrCell2D.TagName;
                arLayer.Add(ref LyrCell2D, ref sTagname);
                htLayerVal.Add(LyrCell2D.TagName, pInputQueryFCValue);

                //CellIndex
                LyrCell2D = new ApLayer();
                // The same variable is reused for the next layer after the previous ApLayer was
                // added to arLayer; CELLINDEX must carry I, J, K, IJ and IJK.
                LyrCell2D.TagName = "CELLINDEX";
                LyrCell2D.ForInput = true;
                arLyrFlds = LyrCell2D.Fields;
                sTagname = "I";
                fd = new ApField();
                fd.TagName = sTagname;
                fd.MustExist = 3;
                arLyrFlds.Add(ref fd, ref sTagname);
                sTagname = "J";
                fd = new ApField();
                fd.TagName = sTagname;
                fd.MustExist = 3;
                arLyrFlds.Add(ref fd, ref sTagname);
                sTagname = "K";
                fd = new ApField();
                fd.TagName = sTagname;
                fd.MustExist = 3;
                arLyrFlds.Add(ref fd, ref sTagname);
                sTagname = "IJ";
                fd = new ApField();
                fd.TagName = sTagname;
                fd.MustExist = 3;
                arLyrFlds.Add(ref fd, ref sTagname);
                sTagname = "IJK";
                fd = new ApField();
                fd.TagName = sTagname;
                fd.MustExist = 3;
                arLyrFlds.Add(ref fd, ref sTagname);
                sTagname = LyrCell2D.TagName;
                arLayer.Add(ref LyrCell2D, ref sTagname);
                htLayerVal.Add(LyrCell2D.TagName, pGPValueCellIndex);

                //Basic
                LyrCell2D = new ApLayer();
                // BASIC must carry IBOUND, STRT and IJK.
                LyrCell2D.TagName = "BASIC";
                LyrCell2D.ForInput = true;
                arLyrFlds = LyrCell2D.Fields;
                sTagname = "IBOUND";
                fd = new ApField();
                fd.TagName = sTagname;
                fd.MustExist = 3;
                arLyrFlds.Add(ref fd, ref sTagname);
                sTagname = "STRT";
                fd = new ApField();
                fd.TagName = sTagname;
                fd.MustExist = 3;
                arLyrFlds.Add(ref fd, ref sTagname);
                sTagname = "IJK";
                fd = new ApField();
                fd.TagName = sTagname;
                fd.MustExist = 3;
                arLyrFlds.Add(ref fd, ref sTagname);
                sTagname = LyrCell2D.TagName;
                arLayer.Add(ref LyrCell2D, ref sTagname);
                htLayerVal.Add(LyrCell2D.TagName, pGPValueBasic);

                //check data path and fields
                string sChkFrmGPValNameFldRes = "";
                // Checks each supplied dataset against the expected fields; problems come back as
                // text in sChkFrmGPValNameFldRes, and any non-empty result becomes the error that
                // stops the run.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName,
                                                 m_ahProjName, arLayer, htLayerVal, ref sChkFrmGPValNameFldRes);
                if (sChkFrmGPValNameFldRes.Length>0)
                {
                    message.AddError(2, sChkFrmGPValNameFldRes);
                    return;
                }

                // Field positions use -1 for not found; only the Cell2D IJ position is required,
                // and it is the one handed to the worker.
                int cell2d_idx_ij, cell2d_idx_objid;

                SharedFeatures.GetCell2DFieldIdx(arLayer, pInputQueryFC, out cell2d_idx_objid, out cell2d_idx_ij);

                // fail if we cant find the stuff we need
                if (cell2d_idx_ij == -1)
                {
                    message.AddError(2, "Could not find Cell2D feature class fields.");
                    return;
                }

                // Only the IJK and IBOUND positions are checked, and those two are what the worker
                // receives from the Basic table.
                int basic_idx_ijk, basic_idx_ibound, basic_idx_strt;

                SharedFeatures.GetBasicFieldIdx(arLayer, pBasicTable, out basic_idx_ijk, out basic_idx_ibound, out basic_idx_strt);

                // fail if we cant find the stuff we need
                if (basic_idx_ijk == -1 || basic_idx_ibound == -1)
                {
                    message.AddError(2, "Could not find Basic table fields.");
                    return;
                }

                int cellindex_idx_i, cellindex_idx_j, cellindex_idx_k, cellindex_idx_ij, cellindex_idx_ijk;

                // All five CellIndex positions must resolve, while the worker receives the IJ and
                // IJK positions.
                SharedFeatures.GetCellIndexFieldIdx(arLayer, pCellIndex, out cellindex_idx_i, out cellindex_idx_j, out cellindex_idx_k, 
                                                     out cellindex_idx_ij, out cellindex_idx_ijk);


                // fail if we cant find the stuff we need
                if (cellindex_idx_i == -1 || cellindex_idx_j == -1 || cellindex_idx_k == -1 ||
                    cellindex_idx_ij == -1 || cellindex_idx_ijk == -1)
                {
                    message.AddError(2, "Could not find CellIndex table fields.");
                    return;
                }
                // add field to the target table if we need it
                int fld_error_idx;
                // FindField returns -1 for a missing field. A missing SourceID is added as an
                // integer field and then looked up again, so a failed add is caught here instead
                // of inside the worker.
                fld_error_idx = pOutputTable.FindField("SourceID");
                if (fld_error_idx == -1)
                {
                    message.AddWarning("Target Table should include a SourceID field");
                    message.AddMessage("Adding SourceID field to Target Table");
                    GPUtils.AddField(pOutputTable, "SourceID", esriFieldType.esriFieldTypeInteger);
                }
                fld_error_idx = pOutputTable.FindField("SourceID");
                if (fld_error_idx == -1)
                {
                    message.AddError(2, "Could not add SourceID field");
                    return;
                }
                // Position of SourceID, passed to the worker as target_sourceid.
                int target_sourceid_field = fld_error_idx;
                // find the target table index fields
                int target_fldIdx_ijk = pOutputTable.FindField("IJK");
                int target_fldIdx_ij = pOutputTable.FindField("IJ");
                // The target table's index field sets the mode, and exactly one of IJK and IJ must
                // exist: a table with IJK only passes, one with both or neither stops here.
                if (target_fldIdx_ijk == -1 && target_fldIdx_ij == -1)
                {
                    message.AddError(2, "Target table should have an IJK or IJ field.");
                    return;
                }
                if (target_fldIdx_ijk != -1 && target_fldIdx_ij != -1)
                {
                    message.AddError(2, "Target table has both IJ and IJK fileds. Target table should have only one index field.");
                    return;
                }
                // With IJ as the only index the table is treated as single-layer: layer_id 1 goes
                // on, while layer_id 3 with an IJ table stops the run.
                if (target_fldIdx_ijk == -1 && target_fldIdx_ij != -1)
                { // if we are in ij mode, we need a layer_id of 1
                    if (layer_id != 1)
                    {
                        message.AddError(2, "Target MODFLOW Table has IJ index. MODFLOW Layer ID(K) parameter must be 1");
                        return;
                    }
                }

                // The target table is cleared once every check has passed, so a run that
                // fails one of them keeps its rows.
                if (overwrite)
                {
                    // clear the data from the target table
                    GPUtils.ClearTable(pOutputTable);
                    // Clearing happens before the worker call, so if the worker then fails the
                    // table stays empty.
                    message.AddMessage("Clearing target table");
                }

                // The worker takes integer flags, so each boolean becomes 1 or 0; overwrite_num is
                // passed in the lAppend position.
                int active_cells_num;
                if(active_cells)
                {
                    active_cells_num=1;
                }
                else
                {
                    active_cells_num=0;
                }

                int overwrite_num;
                if(overwrite)
                {
                    overwrite_num=1;
                }
                else
                {
                    overwrite_num=0;
                }

                // Passes the polygons, unique ID field name, target table and field, layer, the
                // two flags, the grid tables, cancel tracker and message object, the resolved
                // field indices, the Cell2D class and the input layer's filter. A false return
                // adds a generic error and returns before the document node is saved.
                if (!fnPolygonsToMODFLOW(pInputFC, in_uniqueidfld, pOutputTable, target_field, layer_id, active_cells_num, overwrite_num,
                   pBasicTable, pCellIndex, trackcancel, message, basic_idx_ijk, basic_idx_ibound, cellindex_idx_ij, cellindex_idx_ijk,
                   pInputQueryFC, cell2d_idx_ij, target_sourceid_field, pInputQF))
                {
                    message.AddError(2, "Could not run Polygons To MODFLOW.");
                    return;
                }
                //save ahg document file
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception e)
            {
                // Any exception is reported as an error message with its text instead of leaving
                // Execute.
                message.AddError(2, e.Message);
            }
        }

        /// <summary>
        /// Asks the toolbox factory for the name registered under the same string that Name
        /// returns.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                IGPFunctionFactory pGPFtyPointsToCell = new GPFactory.AHFunctionFactory();
                return (IName)pGPFtyPointsToCell.GetFunctionName("PolygonsToMODFLOW");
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
            get { return m_HelpContextID; }
        }

        public string HelpFile
        {
            get { return m_szHelpFile; }
        }

        /// <summary>
        /// Always reports the tool as licensed; no license check is made here.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        /// <summary>
        /// Tool name used by scripts and by FullName; the two must name the same string.
        /// </summary>
        public string Name
        {
            get { return "PolygonsToMODFLOW"; }
        }

        /// <summary>
        /// Reading this property also loads the groundwater document and sets the configuration
        /// fields Execute relies on; each read reloads the document and rebuilds the array. It
        /// returns null if any of the three grid layers is not configured, or on any exception.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {

                    // Missing environment values fall back: the document path to GWConfig's XML
                    // file, the project name to an empty string.
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    if ((m_ahdName == null) || (m_ahdName.Length == 0))
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    if ((m_ahProjName == null) || (m_ahProjName.Length == 0))
                    {
                        m_ahProjName = ""; //default
                    }

                    // A fresh manager is created on every read; LoadXml takes the path by
                    // reference and returns the node name used by all later lookups.
                    m_apProgMgr = new ApProgWorkMgrClass();
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);


                    IArray parameterArray = new ArrayClass();
                    IGPParameterEdit parameterEdit;

                    string sLayerPath = "";
                    // in_polygons
                    parameterEdit = new GPParameterClass();
                    // Input polygons: the domain restricts the layer to simple features with
                    // polygon geometry.
                    parameterEdit.DataType = new GPFeatureLayerTypeClass();
                    parameterEdit.Value = new GPFeatureLayerClass();
                    //Constructed domain to ensure that we have a polygon feature set
                    IGPFeatureClassDomain pFeatClsDom = new GPFeatureClassDomainClass();
                    pFeatClsDom.AddFeatureType(esriFeatureType.esriFTSimple);
                    pFeatClsDom.AddType(esriGeometryType.esriGeometryPolygon);
                    parameterEdit.Domain = pFeatClsDom as IGPDomain;

                    parameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    parameterEdit.DisplayName = "Input Polygon Features";
                    parameterEdit.Name = "in_polygons";
                    parameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameterEdit.DisplayOrder = 1;
                    parameterEdit.Domain = pFeatClsDom as IGPDomain;

                    // add it to the list
                    parameterArray.Add(parameterEdit as IGPParameter3);

                    // unique_id_field
                    parameterEdit = new GPParameterClass();
                    // ID field of the input polygons, listed through the dependency on
                    // in_polygons; integer, single, small integer or string fields are offered.
                    IGPFieldType pFldType = new FieldTypeClass();
                    parameterEdit.DataType = pFldType as IGPDataType;
                    parameterEdit.Value = new FieldClass();
                    IGPFieldDomain pFldDom = new GPFieldDomainClass();

                    pFldDom.AddType(esriFieldType.esriFieldTypeInteger);
                    pFldDom.AddType(esriFieldType.esriFieldTypeSingle);
                    pFldDom.AddType(esriFieldType.esriFieldTypeSmallInteger);
                    pFldDom.AddType(esriFieldType.esriFieldTypeString);
                    parameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    parameterEdit.DisplayName = "Unique ID Field";
                    parameterEdit.Name = "uniqueid_field";
                    parameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameterEdit.AddDependency("in_polygons");
                    parameterEdit.Domain = pFldDom as IGPDomain;
                    parameterEdit.DisplayOrder = 2;


                    parameterArray.Add(parameterEdit as IGPParameter);

                    // in_target_table
                    parameterEdit = new GPParameterClass();
                    // Existing table view that the tool edits in place; the derived out_table at
                    // index 10 mirrors it.
                    parameterEdit.DataType = new GPTableViewTypeClass();
                    parameterEdit.Value = new GPTableViewClass();
                    parameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    parameterEdit.DisplayName = "Target MODFLOW Table";
                    parameterEdit.Name = "in_target_table";
                    parameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameterEdit.DisplayOrder = 3;
                    // add it to the list
                    parameterArray.Add(parameterEdit as IGPParameter);

                    // target_field
                    parameterEdit = new GPParameterClass();
                    // Only double fields of the target table can be chosen as the target field,
                    // listed through the dependency on in_target_table.
                    pFldType = new FieldTypeClass();
                    parameterEdit.DataType = pFldType as IGPDataType;
                    parameterEdit.Value = new FieldClass();
                    pFldDom = new GPFieldDomainClass();
                    pFldDom.AddType(esriFieldType.esriFieldTypeDouble);

                    parameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    parameterEdit.DisplayName = "Target Field";
                    parameterEdit.Name = "target_field";
                    parameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameterEdit.AddDependency("in_target_table");
                    parameterEdit.Domain = pFldDom as IGPDomain;
                    parameterEdit.DisplayOrder = 4;
                    parameterArray.Add(parameterEdit as IGPParameter);

                    // layer_id
                    parameterEdit = new GPParameterClass();
                    // Layer number K, at least 1 and never empty; Execute further restricts it to
                    // 1 when the target table is indexed by IJ.
                    parameterEdit.DataType = new GPLongTypeClass();
                    parameterEdit.Value = new GPLongClass();
                    parameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    parameterEdit.DisplayName = "MODFLOW Layer ID (K)";
                    parameterEdit.Name = "layer_id";
                    parameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    IGPNumericDomain pLongNum = new GPNumericDomainClass();
                    pLongNum.LowLimit = 1;
                    pLongNum.LowLimitInclusive = true;
                    pLongNum.AllowEmpty = false;
                    parameterEdit.Domain = pLongNum as IGPDomain;
                    parameterEdit.DisplayOrder = 5;

                    parameterArray.Add(parameterEdit as IGPParameter);

                    // active_cells
                    parameterEdit = new GPParameterClass();
                    // Coded boolean shown as ACTIVE_CELLS or ALL_CELLS and defaulting to true;
                    // Execute turns it into the worker's 1 or 0 flag.
                    parameterEdit.DataType = new GPBooleanTypeClass();
                    parameterEdit.Value = new GPBooleanClass();
                    IGPBoolean pTrueVal = new GPBooleanClass();
                    IGPBoolean pFalseVal = new GPBooleanClass();
                    pTrueVal.Value = true;
                    pFalseVal.Value = false;
                    IGPCodedValueDomain pCodedBool = new GPCodedValueDomainClass();
                    pCodedBool.AddCode(pTrueVal as IGPValue, "ACTIVE_CELLS");
                    pCodedBool.AddCode(pFalseVal as IGPValue, "ALL_CELLS");
                    parameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    parameterEdit.DisplayName = "Only Active Cells";
                    parameterEdit.Name = "active_cells";
                    parameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameterEdit.Domain = pCodedBool as IGPDomain;
                    parameterEdit.Value = (new GPBooleanTypeClass()).CreateValue("true");
                    parameterEdit.DisplayOrder = 6;
                    parameterArray.Add(parameterEdit as IGPParameter);

                    // overwrite
                    parameterEdit = new GPParameterClass();
                    // OVERWRITE or APPEND, defaulting to OVERWRITE, so a run clears the target
                    // table unless the user picks APPEND.
                    parameterEdit.DataType = new GPBooleanTypeClass();
                    parameterEdit.Value = new GPBooleanClass();
                    pTrueVal = new GPBooleanClass();
                    pFalseVal = new GPBooleanClass();
                    pTrueVal.Value = true;
                    pFalseVal.Value = false;
                    pCodedBool = new GPCodedValueDomainClass();
                    pCodedBool.AddCode(pTrueVal as IGPValue, "OVERWRITE");
                    pCodedBool.AddCode(pFalseVal as IGPValue, "APPEND");
                    parameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    parameterEdit.DisplayName = "Overwrite";
                    parameterEdit.Name = "overwrite";
                    parameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameterEdit.Domain = pCodedBool as IGPDomain;
                    parameterEdit.Value = (new GPBooleanTypeClass()).CreateValue("true");
                    parameterEdit.DisplayOrder = 7;
                    parameterArray.Add(parameterEdit as IGPParameter);

                    // The three grid parameters default to the layers the document configures; a
                    // missing configuration for any of them returns null, so the array is either
                    // complete or null and indices 7 to 9 always mean Cell2D, Basic and CellIndex.
                    ApLayer pApLayer;
                    // in_cell2d
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName,
                                                       m_ahProjName, "CELL2D", ref sLayerPath);
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    parameterEdit = ApConfigGP.GetGPParameterFromApLayer(sLayerPath, pApLayer,
                                                    "in_cell2d", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameterEdit.DisplayName = "Input Cell2D Features";
                    parameterEdit.Category = "MODFLOW Layers/Tables";
                    parameterEdit.DisplayOrder = 8;                   
                    parameterArray.Add(parameterEdit as IGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName,
                                                       m_ahProjName, "BASIC", ref sLayerPath);
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    parameterEdit = ApConfigGP.GetGPParameterFromApLayer(sLayerPath, pApLayer,
                                                    "in_basic", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameterEdit.DisplayName = "Input Basic Table";
                    parameterEdit.Category = "MODFLOW Layers/Tables";
                    parameterEdit.DisplayOrder = 9;
                    parameterArray.Add(parameterEdit as IGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName,
                                                       m_ahProjName, "CELLINDEX", ref sLayerPath);
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    parameterEdit = ApConfigGP.GetGPParameterFromApLayer(sLayerPath, pApLayer,
                                                    "in_cellindex", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameterEdit.DisplayName = "Input CellIndex Table";
                    parameterEdit.DisplayOrder = 10;
                    parameterEdit.Category = "MODFLOW Layers/Tables";
                    parameterArray.Add(parameterEdit as IGPParameter);

 
                    // Derived output at index 10; Validate fills it with a copy of the target
                    // table value, so later tools in a model receive the edited table.
                    parameterEdit = new GPParameterClass();
                    parameterEdit.DataType = new GPTableViewTypeClass();
                    parameterEdit.Value = new GPTableViewClass();
                    parameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    parameterEdit.DisplayName = "Output Target Table";
                    parameterEdit.Name = "out_table";
                    parameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                    parameterEdit.DisplayOrder = 11;
                    parameterArray.Add(parameterEdit as IGPParameter);

                    return parameterArray;
                }
                catch (Exception)
                {
                    // Any failure while reading the document or building parameters yields null.
                    return null;
                }
            }
        }

        /// <summary>
        /// Called by the framework as values change; the first call reads ParameterInfo and caches
        /// it, which also loads the document and sets the configuration fields.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            if (m_Parameters == null)
            {
                m_Parameters = this.ParameterInfo;
            }

            IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            IGPParameter pGPParameter;
            IGPValue pGPValue;
            ApLayer pApLayer;
            IGPValue pNewGPValue;
            bool bError = false;
            string sLayerPath="";
            // Same per-index fallback as in Execute: a grid parameter whose message is an error is
            // refilled from the CELL2D, BASIC or CELLINDEX layer of the document.
            IGPMessage igpmsg = validateMsgs.GetMessage(7);
            if (igpmsg.IsError())
            {
                pGPParameter = (IGPParameter)paramvalues.get_Element(7);
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                //
                pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName,
                                                   m_ahProjName, "CELL2D", ref sLayerPath);
                pNewGPValue = ApConfigGP.GPValueFromApLayer(sLayerPath,
                                   pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                bError = true;
            }
            igpmsg = validateMsgs.GetMessage(8);
            if (igpmsg.IsError())
            {
                pGPParameter = (IGPParameter)paramvalues.get_Element(8);
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                //
                pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName,
                                                   m_ahProjName, "BASIC", ref sLayerPath);
                pNewGPValue = ApConfigGP.GPValueFromApLayer(sLayerPath,
                                   pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                bError = true;
            }
            igpmsg = validateMsgs.GetMessage(9);
            if (igpmsg.IsError())
            {
                pGPParameter = (IGPParameter)paramvalues.get_Element(9);
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                //
                pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName,
                                                   m_ahProjName, "CELLINDEX", ref sLayerPath);
                pNewGPValue = ApConfigGP.GPValueFromApLayer(sLayerPath,
                                   pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                bError = true;
            }
            // Re-validation only after a refill, so the returned messages describe the values now
            // held in the parameters.
            if (bError)
            {
                validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            }

             pGPParameter = (IGPParameter)paramvalues.get_Element(2);
             pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);
             IClone pOtherClone = (IClone)pGPValue;
             IGPValue pCloneGPValue = (IGPValue) pOtherClone.Clone();

             // Set this GPValue as the Out_Features derived value.
             pGPParameter = (IGPParameter)paramvalues.get_Element(10);
             // The cloned target table value is packed into out_table, so the derived output names
             // the same table without sharing the input's value object.
             m_GPUtilities.PackGPValue(pCloneGPValue, pGPParameter);

            //last, update any messages
            IGPMessage updatedMessages = (IGPMessage)validateMsgs;
            // Both paths return the full message set, errors included, for the framework to show
            // against each parameter.
            if (updatedMessages.IsError())
            {
                //some error
                return validateMsgs;
            }

            return validateMsgs;
        }

        #endregion
    }
}
