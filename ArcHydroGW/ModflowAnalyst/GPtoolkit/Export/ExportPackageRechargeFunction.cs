/*
 * Exports a recharge package text file from six input tables: recharge variables, recharge arrays,
 * array multipliers, cell-by-cell flags, stress periods and discretization variables.
 * ParameterInfo opens the configuration document and builds eight parameters, in a fixed order
 * that Execute and Validate address by index. Validate and Execute fill any table parameter that
 * fails validation with the default layer from the configuration, then validate again. Execute
 * then lists the field tags each table must carry and resolves them to field indexes. It reads the
 * grid size and two scalar values and passes the tables, indexes and values to the worker library,
 * which writes the file. The configuration manager, node name, project name and document path are
 * set in ParameterInfo and read by the later calls.
 */
using ArcHydroGW.GPFactory;
using ArcHydroGW.Utilities;
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices ;
using ApFramework9 ;
#region ESRI namespaces
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.APWR.ArcHydroGPTools ;
#endregion

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    /// <summary>
    /// The fixed GUID and ProgId give the class its COM identity, so changing either changes how it
    /// is registered. ClassInterfaceType.None exposes no class interface, so callers reach the
    /// class only through the interfaces it implements, here IGPFunction.
    /// </summary>
    [Guid("05ba4d27-6838-4595-bcb6-e59135c3cb3c")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageRecharge")]
    public class ExportPackageRechargeFunction : IGPFunction
    {
        /// <summary>
        /// Cached parameter definitions, filled from ParameterInfo the first time Validate runs.
        /// Both Validate and Execute pass them to InternalValidate as the schema that incoming
        /// values are checked against, and the field stays null until Validate has run once.
        /// </summary>
        private IArray m_Parameters = null ;
        /// <summary>
        /// Created in the constructor and used to validate parameter arrays and to unpack and
        /// repack individual parameter values.
        /// </summary>
        private IGPUtilities m_GPUtilities = null;
        /// <summary>
        /// Used only by ParameterInfo, to read the document and project names from the
        /// geoprocessing environment.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp = null ;

        /// <summary>
        /// File name returned by MetadataFile.
        /// </summary>
        string m_metadatafile = "ExportPackageRecharge.xml";
        /// <summary>
        /// Help topic id returned by HelpContext; it is looked up in the help file named by
        /// m_szHelpFile.
        /// </summary>
        private int m_HelpContextID = 7350014;
        private string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Path of the configuration document. ParameterInfo sets it from the environment or a
        /// fallback, and it is passed by reference to LoadXml and, at the end of a successful
        /// Execute, to SaveNode2File.
        /// </summary>
        private string m_ahdName = null ;
        /// <summary>
        /// Project name used in every configuration lookup. ParameterInfo replaces a null or empty
        /// environment value with an empty string.
        /// </summary>
        private string m_ahProjName = null ;

        /// <summary>
        /// Configuration manager, created fresh on each ParameterInfo call and null before that.
        /// Every ApConfigGP lookup receives it by reference, and Execute uses its XML manager to
        /// save the configuration.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr = null;
        /// <summary>
        /// Node name returned by LoadXml. It scopes every layer lookup and names the node that
        /// Execute saves back to the document.
        /// </summary>
        private string m_configNodeName = null;

        #region Implemented in external worker library

        /// <summary>
        /// Forwards every argument unchanged to the worker library and returns its result, where
        /// true means the file was written. Each table comes with the field indexes the worker
        /// should read from it, and the message and cancel objects let the worker report progress
        /// and errors and check for cancellation.
        /// </summary>
        private static bool fnExportPackageRecharge(string szFilename, string szComments,
            int nNRCHOP, int nIRCHCB, int numi, int numj, int numk,
            [MarshalAs(UnmanagedType.IUnknown)]
            object a_RCHArrays,
            int idx_rca_ij, int idx_rca_spid, int idx_rca_rech, int idx_rca_irch,
            [MarshalAs(UnmanagedType.IUnknown)]
            object a_RCHArrayMult,
            int idx_rcm_spid, int idx_rcm_am_rech, int idx_rcm_am_irch,
            [MarshalAs(UnmanagedType.IUnknown)]
            object a_StressPeriods,
            int idx_spd_spid, int idx_spd_rch_inrech, int idx_spd_rch_inirch,
            [MarshalAs(UnmanagedType.IUnknown)]
            object a_Message,
            [MarshalAs(UnmanagedType.IUnknown)]
                     object a_TrackCancel) =>
            AHGW_Worker.Worker.fnExportPackageRecharge(szFilename, szComments, nNRCHOP, nIRCHCB, numi, numj, numk, a_RCHArrays, idx_rca_ij, idx_rca_spid, idx_rca_rech, idx_rca_irch, a_RCHArrayMult, idx_rcm_spid, idx_rcm_am_rech, idx_rcm_am_irch, a_StressPeriods, idx_spd_spid, idx_spd_rch_inrech, idx_spd_rch_inirch, a_Message, a_TrackCancel);

        #endregion

        /// <summary>
        /// Only the utilities and geoprocessor are created here. The configuration state is left to
        /// ParameterInfo.
        /// </summary>
        public ExportPackageRechargeFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #region IGPFunction Members

        /// <summary>
        /// Returning null means the tool supplies no dialog class of its own.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Export Package Recharge"; }
        }

        /// <summary>
        /// Runs the export in a fixed order, and any failing step adds an error and returns before
        /// the file is written. The order is: fill defaults, revalidate, report remaining errors,
        /// register required fields, resolve configuration, delete the old file, resolve field
        /// indexes, read scalars and call the worker. Any exception thrown along the way becomes a
        /// single error message.
        /// </summary>
        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            try
            {
                // Both flags are passed as false here, unlike Validate, which forwards its
                // updateValues argument and passes true as the last flag.
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                // A top-level error severity alone is enough to force the second validation below,
                // even when none of the six table messages is an error.
                bool bCancel = false;
                if (gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    bCancel = true;

                #region Validate Data
                IGPParameter gpParam;
                IGPValue gpVal;
                ApLayer apLayer;
                IGPValue gpValue;
                string configName = "";
                // Message i belongs to parameter i, so messages 0 to 5 match the six table
                // parameters in the order ParameterInfo adds them.
                IGPMessage gpMessage = gpMessages.GetMessage(0);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(0);
                    gpVal = m_GPUtilities.UnpackGPValue(gpParam);
                    // configName is passed by reference and shared by all six blocks. Each lookup
                    // may overwrite it, and GPValueFromApLayer receives whatever name the latest
                    // lookup produced.
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHVARS", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // Packing the configured default into the parameter replaces the value the
                    // user gave. The revalidation below then checks the default instead.
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    // Marks that a default was packed, so the parameters must be validated again
                    // before the errors are read.
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(1);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(1);
                    gpVal = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYS", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(2);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(2);
                    gpVal = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYMULT", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(3);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(3);
                    gpVal = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(4);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(4);
                    gpVal = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(5);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(5);
                    gpVal = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    bCancel = true;
                }

                // Revalidate, if we had to pick a default from the Config database then we need to call validate again
                if (bCancel)
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                #endregion

                #region Make sure we have valid data
                // Reset so that only errors remaining after the defaults were applied stop the
                // run.
                bCancel = false;
                gpMessage = gpMessages.GetMessage(0);
                if (gpMessage.IsError())
                {
                    // Each message names the parameter as ParameterInfo declared it, which lets
                    // the user find the failing table.
                    message.AddError(2, "in_rchvars_table not defined properly");
                    // All six checks run before returning, so every failing table is reported
                    // together rather than only the first.
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(1);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_rcharrays_table not defined properly");
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(2);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_rcharraymult_table not defined properly");
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(3);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_cbflags_table not defined properly");
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(4);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_stressperiods_table not defined properly");
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(5);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_disvars_table not defined properly");
                    bCancel = true;
                }

                // If we still have errors then bail...
                if (bCancel)
                {
                    // Returns without throwing; the errors already added to message tell the user
                    // why nothing was written.
                    return;
                }
                #endregion

                IGPValue gpValRchVars, gpValRchArrays, gpValRchArrMult, gpValCbFlags, gpValStressPeriods, gpValDisVars;
                // Each call opens the table behind parameter i and returns that parameter's value
                // through out. The values are stored in ht below against their layer tags.
                ESRI.ArcGIS.Geodatabase.ITable rchVarsDArray = GPUtils.GetParamTableAndGPValue(paramvalues, 0, out gpValRchVars);
                ESRI.ArcGIS.Geodatabase.ITable rchArraysDArray = GPUtils.GetParamTableAndGPValue(paramvalues, 1, out gpValRchArrays);
                ESRI.ArcGIS.Geodatabase.ITable rchArrMultDArray = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out gpValRchArrMult);
                ESRI.ArcGIS.Geodatabase.ITable cbFlagsDArray = GPUtils.GetParamTableAndGPValue(paramvalues, 3, out gpValCbFlags);
                ESRI.ArcGIS.Geodatabase.ITable stressPeriodsDArray = GPUtils.GetParamTableAndGPValue(paramvalues, 4, out gpValStressPeriods);
                ESRI.ArcGIS.Geodatabase.ITable discVarsDArray = GPUtils.GetParamTableAndGPValue(paramvalues, 5, out gpValDisVars);

                // Get output name, create it, etc...
                gpParam = (IGPParameter)paramvalues.get_Element(6);
                gpVal = m_GPUtilities.UnpackGPValue(gpParam);
                string Filename = gpVal.GetAsText();

                gpParam = (IGPParameter)paramvalues.get_Element(7);
                // Parameter 7 is the optional comments value table, and its whole value is read as
                // text.
                string Comments = gpParam.Value.GetAsText();

                #region Set up configuration database and make sure we have required fields...

                // Maps each layer tag to the value the user supplied for that table. Its keys must
                // equal the TagName of the layers added to apLayers, because both are handed
                // together to the configuration lookup.
                System.Collections.Hashtable ht = new System.Collections.Hashtable();
                // Describes, for each of the six tables, the field tags the lookup must find. The
                // field-index helpers later take this collection to map tags to column positions.
                ApLayers apLayers = new ApLayersClass();
                ApFields apFlds;
                ApField apField;
                ApLayer thisLayer;
                string TagName = "";

                // RechargeVariables
                //
                thisLayer = new ApLayerClass();
                // Each table block repeats the same steps: create a layer, mark it as input, add
                // one field per tag keyed by that tag, add the layer keyed by its own tag, and
                // record the user's value in ht.
                thisLayer.TagName = "RCHVARS";
                thisLayer.ForInput = true;
                apFlds = thisLayer.Fields;
                TagName = "NRCHOP";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                // Fields with MustExist 1 are the ones whose indexes Execute later requires not to
                // be -1. Fields set to 3 are registered but not checked here.
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                // TagName is reused as the key variable because Add takes its key by reference.
                TagName = thisLayer.TagName;
                apLayers.Add(ref thisLayer, ref TagName);
                // Hashtable.Add throws on a duplicate key. The six tags here are distinct, so each
                // table is added once.
                ht.Add(thisLayer.TagName, gpValRchVars);

                // RechargeArrays
                //
                thisLayer = new ApLayerClass();
                thisLayer.TagName = "RCHARRAYS";
                thisLayer.ForInput = true;
                apFlds = thisLayer.Fields;
                // All four recharge array fields are required and each index is passed to the
                // worker. IJ and SPID identify the cell and stress period of each row.
                TagName = "IJ";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "SPID";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "RECH";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "IRCH";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = thisLayer.TagName;
                apLayers.Add(ref thisLayer, ref TagName);
                ht.Add(thisLayer.TagName, gpValRchArrays);

                // RechargeArrayMult
                //
                thisLayer = new ApLayerClass();
                // The multiplier table is keyed by SPID, like the arrays and stress periods, and
                // supplies one AM_RECH and one AM_IRCH column to the worker.
                thisLayer.TagName = "RCHARRAYMULT";
                thisLayer.ForInput = true;
                apFlds = thisLayer.Fields;
                TagName = "SPID";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "AM_RECH";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "AM_IRCH";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = thisLayer.TagName;
                apLayers.Add(ref thisLayer, ref TagName);
                ht.Add(thisLayer.TagName, gpValRchArrMult);

                // CBFlags
                // 
                thisLayer = new ApLayerClass();
                // Flags for several packages are registered, but only IRCHCB is set to 1 and only
                // its index is checked and read below. The rest are set to 3.
                thisLayer.TagName = "CBFlags";
                thisLayer.ForInput = true;
                apFlds = thisLayer.Fields;
                TagName = "IBCFCB";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "ILPFCB";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "IRIVCB";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "IWELCB";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "IDRNCB";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "IGHBCB";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "IRCHCB";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                // The only CBFlags field Execute needs; its single value becomes the cbc flag
                // argument of the worker call.
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "IEVTCB";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = thisLayer.TagName;
                apLayers.Add(ref thisLayer, ref TagName);
                ht.Add(thisLayer.TagName, gpValCbFlags);

                // StressPeriods
                //
                thisLayer = new ApLayerClass();
                // Of the stress period fields, SPID, PERLEN, NSTP, TSMULT, SSORTR, RCH_INRECH and
                // RCH_INIRCH are set to 1. Execute only checks that SPID, RCH_INRECH and
                // RCH_INIRCH resolved.
                thisLayer.TagName = "STRESSPERIODS";
                thisLayer.ForInput = true;
                apFlds = thisLayer.Fields;
                TagName = "SPID";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "PERLEN";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "NSTP";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "TSMULT";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "SSORTR";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "RIV_ITMP";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "WEL_ITMP";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "DRN_ITMP";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "GHB_ITMP";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "CHD_ITMP";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                // RCH_INRECH and RCH_INIRCH are checked below and passed to the worker beside
                // SPID.
                TagName = "RCH_INRECH";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "RCH_INIRCH";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "EVT_INSURF";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "EVT_INEVTR";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "EVT_INEXDP";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "EVT_INIEVT";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = thisLayer.TagName;
                apLayers.Add(ref thisLayer, ref TagName);
                ht.Add(thisLayer.TagName, gpValStressPeriods);

                // DISVars
                //
                thisLayer = new ApLayerClass();
                // NLAY, NROW and NCOL are required and read to size the grid. ITMUNI, LENUNI and
                // REFTIME are registered with MustExist 3 and not read here.
                thisLayer.TagName = "DISVARS";
                thisLayer.ForInput = true;
                apFlds = thisLayer.Fields;
                TagName = "NLAY";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "NROW";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "NCOL";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 1;
                apFlds.Add(ref apField, ref TagName);
                TagName = "ITMUNI";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "LENUNI";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = "REFTIME";
                apField = new ApFieldClass();
                apField.TagName = TagName;
                apField.MustExist = 3;
                apFlds.Add(ref apField, ref TagName);
                TagName = thisLayer.TagName;
                apLayers.Add(ref thisLayer, ref TagName);
                ht.Add(thisLayer.TagName, gpValDisVars);

                // Cleared because the next call uses configName as an output, where any non-empty
                // text is an error.
                configName = "";
                // Resolves all six layers at once against the configuration, using the user's
                // values in ht. The field tags in apLayers are what the index helpers below rely
                // on.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, ht, ref configName);
                // Non-empty text means resolution failed. The text itself is reported as the error
                // and nothing is written.
                if (configName.Length > 0)
                {
                    message.AddError(2, configName);
                    return;
                }
                #endregion

                #region Prepare to write file
                // An existing output file is deleted first; a false result means deletion failed,
                // and the helper is handed message so it can report why.
                if (!ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportUtils.DeleteExistingTextFile(envMgr, Filename, message))
                    return;

                // Get discretization parameters from discVarsDArray
                int fld_idx_nlay, fld_idx_nrow, fld_idx_ncol;
                // Each index comes back as -1 when its field cannot be matched, and the check
                // below relies on that.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsFieldIdx(apLayers, discVarsDArray, out fld_idx_nlay, out fld_idx_nrow, out fld_idx_ncol);
                if (fld_idx_nlay == -1 || fld_idx_nrow == -1 || fld_idx_ncol == -1)
                {
                    message.AddError(2, "Could not find DISVars table fields.");
                    return;
                }
                // Starts at -1 so that unread dimensions are distinguishable; the call result
                // decides whether they are usable.
                int numi = -1, numj = -1, numk = -1;
                // The three outputs follow the nlay, nrow and ncol indexes in the same positions,
                // so numk, numi and numj are received in that order.
                if (!ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsValues(discVarsDArray, fld_idx_nlay, fld_idx_nrow, fld_idx_ncol,
                    out numk, out numi, out numj))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                // Get stress period information
                //
                int fld_idx_spd_spid, fld_idx_spd_perlen, fld_idx_spd_nstp, fld_idx_spd_tsmult, fld_idx_spd_sstd, fld_idx_spd_itmp;

                int fld_idx_spd_rch_inrech, fld_idx_spd_rch_inirch;

                int fld_idx_spd_evt_insurf, fld_idx_spd_evt_inevtr, fld_idx_spd_evt_inexdip, fld_idx_spd_evt_iuevt;

                // The four discarded outputs sit between the ITMP index and the recharge indexes
                // and are not needed for this package. Indexes that are obtained but not used are
                // kept only to satisfy the signature.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetStressPeriodsFieldIdx2(apLayers, stressPeriodsDArray,
                    out fld_idx_spd_spid, out fld_idx_spd_perlen, out fld_idx_spd_nstp, out fld_idx_spd_tsmult, out fld_idx_spd_sstd,
                    out fld_idx_spd_itmp, out _, out _, out _, out _,
                    out fld_idx_spd_rch_inrech, out fld_idx_spd_rch_inirch, out fld_idx_spd_evt_insurf,
                    out fld_idx_spd_evt_inevtr, out fld_idx_spd_evt_inexdip, out fld_idx_spd_evt_iuevt);

                // Only the three stress period indexes that the worker receives are checked.
                if (fld_idx_spd_spid == -1 || fld_idx_spd_rch_inrech == -1 || fld_idx_spd_rch_inirch == -1)
                {
                    message.AddError(2, "Could not find StressPeriods table fields.");
                    return;
                }

                // Get recharge variable information
                int fld_idx_ncharge_nrchop;
                // Resolves the single NRCHOP column of the recharge variables table.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetRCHVarsFieldIdx(apLayers, rchVarsDArray, out fld_idx_ncharge_nrchop);
                if (fld_idx_ncharge_nrchop == -1)
                {
                    message.AddError(2, "Could not find RCHVars table fields.");
                    return;
                }
                // Starts at 0 and is passed by reference, so it stays 0 unless the query writes a
                // value.
                int cst_nrchop = 0 ;
                // Reads one value from the given column into cst_nrchop, which becomes the
                // worker's NRCHOP argument.
                GPUtils.QuerySingleField(rchVarsDArray, fld_idx_ncharge_nrchop, ref cst_nrchop);

                // Get recharge arrays information
                int fld_idx_rca_ij, fld_idx_rca_spid, fld_idx_rca_rech, fld_idx_rca_irch;
                // These four indexes are handed to the worker together with rchArraysDArray, so
                // they must all belong to that table.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetRCHArraysFieldIdx(apLayers, rchArraysDArray,
                    out fld_idx_rca_ij, out fld_idx_rca_spid, out fld_idx_rca_rech, out fld_idx_rca_irch);
                if (fld_idx_rca_ij == -1 || fld_idx_rca_spid == -1 || fld_idx_rca_rech == -1 || fld_idx_rca_irch == -1)
                {
                    message.AddError(2, "Could not find RCHArrays table fields.");
                    return;
                }

                // Get recharge array multiplier information
                int fld_idx_rcm_spid, fld_idx_rcm_am_rech, fld_idx_rcm_am_irch;
                // Indexes into rchArrMultDArray, passed to the worker beside that table.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetRCHArrayMultFieldIdx(apLayers, rchArrMultDArray,
                    out fld_idx_rcm_spid, out fld_idx_rcm_am_rech, out fld_idx_rcm_am_irch) ;
                if (fld_idx_rcm_spid == -1 || fld_idx_rcm_am_rech == -1 || fld_idx_rcm_am_irch == -1)
                {
                    message.AddError(2, "Could not find RCHArrayMult table fields.");
                    return;
                }

                // Get CB Flags
                //
                int fld_idx_cbf_ibcfcb, fld_idx_cbf_ilpfcb, fld_idx_cbf_irivcb, fld_idx_cbf_iwelcb, fld_idx_cbf_idrncb, fld_idx_cbf_ighbcb,
                    fld_idx_cbf_irchcb, fld_idx_cbf_ievtcb ;
                // All eight indexes are resolved, but only the IRCHCB index is used afterwards.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetCBFlagsFieldIdx(apLayers, cbFlagsDArray,
                    out fld_idx_cbf_ibcfcb, out fld_idx_cbf_ilpfcb, out fld_idx_cbf_irivcb, out fld_idx_cbf_iwelcb,
                    out fld_idx_cbf_idrncb, out fld_idx_cbf_ighbcb, out fld_idx_cbf_irchcb, out fld_idx_cbf_ievtcb);
                if (fld_idx_cbf_irchcb == -1)
                {
                    message.AddError(2, "Could not find CBFlags table fields.");
                    return;
                }
                // Starts at 0 and stays 0 unless the query writes it; becomes the worker's IRCHCB
                // argument.
                int cst_irchcb = 0;
                GPUtils.QuerySingleField(cbFlagsDArray, fld_idx_cbf_irchcb, ref cst_irchcb);

                // The three tables are passed as live objects together with their column indexes,
                // and the worker reads rows itself. The numi, numj and numk values are passed in
                // the order the worker signature names them.
                if (!fnExportPackageRecharge(Filename, Comments, cst_nrchop, cst_irchcb,
                    numi, numj, numk,
                    rchArraysDArray, fld_idx_rca_ij, fld_idx_rca_spid, fld_idx_rca_rech, fld_idx_rca_irch,
                    rchArrMultDArray, fld_idx_rcm_spid, fld_idx_rcm_am_rech, fld_idx_rcm_am_irch,
                    stressPeriodsDArray, fld_idx_spd_spid, fld_idx_spd_rch_inrech, fld_idx_spd_rch_inirch,
                    message, trackcancel))
                {
                    // A false return from the worker becomes this error; the worker may also have
                    // added its own messages.
                    message.AddError(2, "Could not write Recharge file.");
                    return;
                }
                #endregion

                //
                // Finally save new configuration back to XML file...
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName) ;
            }
            catch (System.Exception ex)
            {
                // Any exception ends the run as one error carrying only the exception text.
                message.AddError(2, ex.Message);
            }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // Builds the function name through the project's factory using the same string
                // that Name returns.
                IGPFunctionFactory functionFactory = new AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName("ExportPackageRecharge");
            }
        }

        /// <summary>
        /// Returning null leaves parameter rendering to the framework.
        /// </summary>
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

        /// <summary>
        /// Always reports the tool as licensed.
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
        /// Must match the string FullName passes to the factory.
        /// </summary>
        public string Name
        {
            get { return "ExportPackageRecharge"; }
        }

        /// <summary>
        /// Loads the configuration document and builds the eight parameters, six tables then the
        /// output file then comments, whose positions Execute and Validate rely on. If a layer is
        /// missing or an exception is thrown, the whole result is null.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get
            {
                try
                {
                    // Load default Arc Hydro Database
                    //
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // Without an environment document name, the path comes from the GWConfig
                    // helper.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    // A null project name is normalised to an empty string so later lookups always
                    // receive a string.
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    {
                        m_ahProjName = "";
                    }
                    // A new manager is created on every call, replacing any earlier one and its
                    // loaded document.
                    m_apProgMgr = new ApProgWorkMgrClass();
                    // LoadXml returns the node name that all later lookups and the final save use.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    IArray parameters = new ArrayClass();

                    IGPParameterEdit parm;
                    string configName = "";

                    // Each table parameter is built from its configured layer. If any of the six
                    // tags is missing from the configuration, the method returns null instead of a
                    // partial list.
                    ApLayer apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHVARS", ref configName);
                    if (apLayer == null) return null;
                    parm = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_rchvars_table",
                        esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parm.DisplayName = "Input RCHVars Table";
                    parm.Category = "Recharge Package (RCH)";
                    parameters.Add(parm);

                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYS", ref configName);
                    if (apLayer == null) return null;
                    parm = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_rcharrays_table",
                        esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parm.DisplayName = "Input RCHArrays Table";
                    parm.Category = "Recharge Package (RCH)";
                    parameters.Add(parm);

                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYMULT", ref configName);
                    if (apLayer == null) return null;
                    parm = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_rcharraymult_table",
                        esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parm.DisplayName = "Input RCHArrayMult Table";
                    parm.Category = "Recharge Package (RCH)";
                    parameters.Add(parm);

                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref configName);
                    if (apLayer == null) return null;
                    parm = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_cbflags_table",
                        esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parm.DisplayName = "Input CBFlags Table";
                    // The categories group parameters in the tool dialog; they do not change order
                    // or index.
                    parm.Category = "Output Control";
                    parameters.Add(parm);

                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref configName);
                    if (apLayer == null) return null;
                    parm = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_stressperiods_table",
                        esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parm.DisplayName = "Input StressPeriods Table";
                    parm.Category = "Discretization (DIS)";
                    parameters.Add(parm);

                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref configName);
                    if (apLayer == null) return null;
                    parm = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_disvars_table",
                        esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parm.DisplayName = "Input DISVars Table";
                    parm.Category = "Discretization (DIS)";
                    parameters.Add(parm);

                    // Output parameter of file type with an empty file value. Execute reads it at
                    // index 6 as the path to write.
                    parm = new GPParameterClass() as IGPParameterEdit;
                    parm.DataType = new DEFileTypeClass();
                    parm.Value = new DEFileClass();
                    parm.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    parm.DisplayName = "Output Recharge Package file";
                    parm.Name = "out_rechargepackage_file";
                    parm.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(parm);

                    // Comments are a value table with one string column, letting the user enter
                    // several lines.
                    IGPValueTableType commentsType = new GPValueTableTypeClass();
                    IGPValueTable commentsTable = new GPValueTableClass();
                    IGPDataType dt = new GPStringTypeClass();
                    // The column is labelled Comments with width 100; the same string type is
                    // added to the table so its rows match the column.
                    commentsType.AddDataType(dt, "Comments", 100, null);
                    commentsTable.AddDataType(dt);

                    parm = new GPParameterClass() as IGPParameterEdit;
                    parm.DataType = (IGPDataType)commentsType;
                    parm.Value = (IGPValue)commentsTable;
                    parm.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    parm.DisplayName = "Comments";
                    parm.Name = "comments";
                    // Optional, so the tool can run with no comments. Execute still reads index 7
                    // and turns its value into text.
                    parm.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    parm.Category = "Comments";
                    parameters.Add(parm);
                    return parameters;
                }
                catch (System.Exception ex)
                {
                    // Any failure while building parameters yields null rather than an exception.
                    return null;
                }
            }
        }

        /// <summary>
        /// Uses the same default-filling logic as Execute, but returns the messages instead of
        /// reporting them. It forwards updateValues and passes true as the last flag to
        /// InternalValidate. It also fills m_Parameters on first use, which Execute then depends
        /// on.
        /// </summary>
        public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            try
            {
                // Legacy tools should call GetParameterInfo once when first created.
                if (m_Parameters == null) m_Parameters = ParameterInfo;

                // Get the messages computed on the last cycle as a starting point. Error and warning messages can be added
                // and the messages array returned.
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                IGPParameter gpParam;
                ApLayer apLayer;
                IGPValue gpValue;
                bool bCancel = false;

                string configName = "";

                #region Validate Parameters
                // Message i belongs to parameter i, so each failing table parameter receives the
                // default layer for its tag.
                IGPMessage gpMessage = gpMessages.GetMessage(0);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    // configName is shared by reference across the six blocks, as in Execute.
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHVARS", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // Packs the configured default into the parameter in place of the failing
                    // value.
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(1);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYS", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(2);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(2);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYMULT", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(3);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(3);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(4);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(4);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    bCancel = true;
                }
                gpMessage = gpMessages.GetMessage(5);
                if (gpMessage.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(5);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref configName);
                    gpValue = ApConfigGP.GPValueFromApLayer(configName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpParam);
                    bCancel = true;
                }
                // Validates again only when a default was packed, so the returned messages
                // describe the values now in the parameters.
                if (bCancel)
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                #endregion

                // Items can be added to the messages array, which is returned as an output of the Validate function.
                // Can check the severity of the messages generated by internal validate.
                esriGPMessageSeverity maxSeverity = gpMessages.MaxSeverity;

                // Returns the messages from the last validation that ran, with no messages added
                // here.
                return gpMessages;
            }
            catch (Exception ex)
            {
                // Any exception here returns null instead of messages.
                return null;
            }
        }

        #endregion
    }
}
