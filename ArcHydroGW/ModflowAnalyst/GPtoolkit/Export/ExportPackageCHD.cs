/*
 * Exports a constant-head (CHD) table from an Arc Hydro groundwater project to a list-based
 * package text file through a geoprocessing tool. ParameterInfo reads the project document and
 * project name from the geoprocessing environment, loads that XML configuration into m_apProgMgr,
 * and builds six parameters: three input tables, the output file, optional auxiliary fields and
 * comments. Validate and Execute both validate the values, replace any table parameter in error
 * with the default layer named in the configuration, and validate again. Execute then binds the
 * expected field names to the chosen tables, reads the grid size, and passes the table handles and
 * field indexes to the worker's list export. Execute relies on m_Parameters and the configuration
 * fields that Validate sets by calling ParameterInfo, so Validate must have run first.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;

using ESRI.APWR.ArcHydroGPTools;
using ApFramework9;

using ArcHydroGW;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    /// <summary>
    /// The fixed Guid and ProgId register the tool as a COM class, and ClassInterfaceType.None
    /// exposes only the interfaces it implements, such as IGPFunction.
    /// </summary>
    [Guid("652cd020-f95f-42a5-94e5-0d55e8ee8ee1"), ClassInterface(ClassInterfaceType.None),
        ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageCHD")]
    public class ExportPackageCHD : IGPFunction
    {
        //
        // C++ functions (DLL calls)
        //
        #region C++ functions

        static private bool fnExportListBc(string szFilename, string szComments,
            int numi, int numj, int numk, [MarshalAs(UnmanagedType.IUnknown)] Object a_ListBcTable,
            int idx_lbc_ijk, int idx_lbc_spid, int[] PrimaryFields, int nNumPrimary, int[] AuxFields, int nNumAux,
            [MarshalAs(UnmanagedType.IUnknown)] Object a_CBFlags, int idx_cbf_flag,
            [MarshalAs(UnmanagedType.IUnknown)] Object a_StressPeriods, int idx_spd_spid,
            [MarshalAs(UnmanagedType.IUnknown)] Object a_Message, [MarshalAs(UnmanagedType.IUnknown)] Object a_TrackCancel) =>
            AHGW_Worker.Worker.fnExportListBc(szFilename, szComments, numi, numj, numk, a_ListBcTable, idx_lbc_ijk, idx_lbc_spid, PrimaryFields, nNumPrimary, AuxFields, nNumAux, a_CBFlags, idx_cbf_flag, a_StressPeriods, idx_spd_spid, a_Message, a_TrackCancel);

        #endregion
        //
        // Local variables
        //
        #region Local variables

        private IArray m_Parameters;

        /// <summary>
        /// Returned by MetadataFile; the name matches the tool name returned by Name.
        /// </summary>
        private string m_metadatafile = "ExportPackageCHD.xml";

        /// <summary>
        /// Shared helper used for internal validation and for unpacking and packing parameter
        /// values in both Validate and Execute.
        /// </summary>
        private IGPUtilities m_GPUtilities;
        /// <summary>
        /// Used only by ParameterInfo to read the ahgwdocument and ahgwprojectname environment
        /// values.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;
        
        private string m_ahdName;                   // full name of the AH .ahd project file
        private string m_ahProjName;                // name of the AH project (or empty for the default project)

        // Arc Hydro configuration variables
        private ApProgWorkMgr m_apProgMgr; // xml configuration manager
        /// <summary>
        /// Set from the return value of LoadXml in ParameterInfo; every configuration lookup and
        /// the final SaveNode2File call use it.
        /// </summary>
        private string m_configNodeName;            // configuration node name (for this gp tool)

        /// <summary>
        /// Returned by HelpContext and paired with m_szHelpFile to locate this tool's help topic.
        /// </summary>
        private int m_HelpContextID = 7350015;
        private string m_szHelpFile = "ArcHydroGW.chm";

        #endregion
        //
        // IGPFunction methods
        //
        #region IGPFunction Members

        public ExportPackageCHD()
        {
            // Both helpers are created once here and reused for the lifetime of the tool object.
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        /// <summary>
        /// Returns null, so the tool supplies no custom dialog class of its own.
        /// </summary>
        public UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Export Package CHD"; }
        }

        /// <summary>
        /// Runs the export. Every failure is reported through message.AddError with code 2 and ends
        /// the method early, so a partial run leaves no exception for the caller.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                // updateValues is false here, so this pass only reports problems; the defaults
                // below are written into paramvalues explicitly.
                IGPMessages msgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                bool update = false;

                // Any error at all forces the second validation pass, even one on a parameter that
                // the default-filling below does not touch.
                if (msgs.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    update = true;

                // load defaults from config file
                IGPParameter pParam;
                IGPValue pGPValue;
                ApLayer pApLayer;
                IGPValue pDefault;
                string queryStr = "";

                // The message at each position belongs to the parameter at the same position, so
                // messages 0, 1 and 2 correspond to the CHD, StressPeriods and DISVars tables.
                IGPMessage msg = msgs.GetMessage(0);
                if (msg.IsError())
                {
                    // TABLE: IN_CHD_TABLE
                    // get a copy of the GP tool parameter
                    pParam = (IGPParameter)paramvalues.get_Element(0);

                    // unpack the GP value from the input parameter
                    pGPValue = m_GPUtilities.UnpackGPValue(pParam);

                    // Looks up the configured layer tagged "CHD" for this tool node and project;
                    // queryStr is passed by reference and then forwarded to GPValueFromApLayer to
                    // build the default value.
                    pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CHD", ref queryStr);
                    pDefault = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(queryStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    // Overwrites the user's value for this parameter with the configured default,
                    // so a table that fails validation is silently swapped for the project's
                    // table.
                    m_GPUtilities.PackGPValue(pDefault, pParam);
                    update = true;
                }
                // The same default-filling runs for the stress periods table under the tag
                // "STRESSPERIODS".
                msg = msgs.GetMessage(1);
                if (msg.IsError())
                {
                    // TABLE: IN_STRESSPERIODS_TABLE
                    // get a copy of the GP tool parameter
                    pParam = (IGPParameter)paramvalues.get_Element(1);

                    // unpack the GP value from the input parameter
                    pGPValue = m_GPUtilities.UnpackGPValue(pParam);

                    pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref queryStr);
                    pDefault = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(queryStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(pDefault, pParam);
                    update = true;
                }
                // The same default-filling runs for the DISVars table under the tag "DISVARS".
                msg = msgs.GetMessage(2);
                if (msg.IsError())
                {
                    // TABLE: IN_DISVARS_TABLE
                    // get a copy of the GP tool parameter
                    pParam = (IGPParameter)paramvalues.get_Element(2);

                    // unpack the GP value from the input parameter
                    pGPValue = m_GPUtilities.UnpackGPValue(pParam);

                    pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref queryStr);
                    pDefault = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(queryStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(pDefault, pParam);
                    update = true;
                }

                // Revalidation is needed because the earlier messages describe the values as they
                // were before the defaults were packed in.
                if (update)
                {
                    // validate again to see if defaults were correct
                    msgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }
                // From here on, update records whether any of the three tables is still in error
                // after the defaults were applied.
                update = false;
                // continue with validation, now that parameters are set properly

                msg = msgs.GetMessage(0);
                if (msg.IsError())
                {
                    // All three checks run before returning, so the user sees every bad table at
                    // once rather than only the first.
                    message.AddError(2, "in_chd_table not defined properly");
                    update = true;
                }
                msg = msgs.GetMessage(1);
                if (msg.IsError())
                {
                    message.AddError(2, "in_stressperiods_table not defined properly");
                    update = true;
                }
                msg = msgs.GetMessage(2);
                if (msg.IsError())
                {
                    message.AddError(2, "in_disvars_table not defined properly");
                    update = true;
                }
                // Stops before any table is opened or any file is touched when at least one input
                // table is still invalid.
                if (update)
                {
                    return;
                }

                ITable pTable;
                ITable pTableStressPeriods;
                ITable pTableDisVars;
                IGPValue pGPValueTable;
                IGPValue pGPValueStressPeriods;
                IGPValue pGPValueDisVars;
                // Each call returns the opened table and also the GP value of the parameter; the
                // GP values are later keyed by configuration tag in apsTables.
                pTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out pGPValueTable);
                pTableStressPeriods = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out pGPValueStressPeriods);
                pTableDisVars = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 2, out pGPValueDisVars);

                // Parameter 3 is the output package file, and its text form is used as the path
                // for deletion and for writing.
                pParam = (IGPParameter)paramvalues.get_Element(3);
                pGPValue = m_GPUtilities.UnpackGPValue(pParam);
                string strFilename = pGPValue.GetAsText();

                pParam = (IGPParameter)paramvalues.get_Element(4);
                // Parameter 4 is the auxiliary field list, read as a single text value and parsed
                // later by ExportUtils.GetAuxFields.
                string strAuxFields = pParam.Value.GetAsText();

                pParam = (IGPParameter)paramvalues.get_Element(5);
                // Parameter 5 is the comments value table, passed to the worker as plain text.
                string szComments = pParam.Value.GetAsText();

                // Get table layers from the XML file.
                Hashtable apsTables = new Hashtable();

                // Input layers
                ApFramework9.ApLayers pApLayers = new ApFramework9.ApLayersClass();

                // CHD TABLE
                {
                    // Each block describes one input table as an ApLayer whose tag matches the
                    // configuration and whose fields list the names the export expects, marked
                    // required or optional.
                    pApLayer = new ApFramework9.ApLayerClass();
                    string strResult = "";
                    pApLayer.TagName = "CHD";
                    pApLayer.ForInput = true;
                    ApFramework9.ApFields pApFields = pApLayer.Fields;
                    ApFramework9.ApField pApField;

                    // strResult is shared by reference across the GetApField and Add calls, and
                    // its contents are not checked inside this block.
                    pApField = GWConfig.GWConfig.GetApField("IJK", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("SPID", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("SHEAD", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("EHEAD", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("SHDFACT", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("EHDFACT", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("SOURCEID", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);

                    // Add to the table of layers
                    strResult = pApLayer.TagName;
                    // strResult is set to the tag name just before this call, so the layer is
                    // added under its own tag.
                    pApLayers.Add(ref pApLayer, ref strResult);
                    // The key must equal the layer's TagName so that
                    // GetApLayersByGPValueCollection can match each layer description to the table
                    // the user chose.
                    apsTables.Add(pApLayer.TagName, pGPValueTable);
                }
                // STRESSPERIODS TABLE
                {
                    pApLayer = new ApFramework9.ApLayerClass();
                    string strResult = "";
                    pApLayer.TagName = "STRESSPERIODS";
                    pApLayer.ForInput = true;
                    ApFramework9.ApFields pApFields = pApLayer.Fields;
                    ApFramework9.ApField pApField;

                    pApField = GWConfig.GWConfig.GetApField("SPID", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("PERLEN", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("NSTP", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("TSMULT", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("SSORTR", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    // The ITMP flags of the other packages and the recharge and evapotranspiration
                    // fields are optional, so a stress periods table without them still binds.
                    pApField = GWConfig.GWConfig.GetApField("RIV_ITMP", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("WEL_ITMP", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("DRN_ITMP", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("GHB_ITMP", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    // CHD_ITMP is the one package flag marked required here, and Execute checks
                    // its index before exporting.
                    pApField = GWConfig.GWConfig.GetApField("CHD_ITMP", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("RCH_INRECH", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("RCH_INIRCH", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("EVT_INSURF", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("EVT_INEVTR", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("EVT_INEXDP", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("EVT_INIEVT", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);

                    // Add to the table of layers
                    strResult = pApLayer.TagName;
                    pApLayers.Add(ref pApLayer, ref strResult);
                    apsTables.Add(pApLayer.TagName, pGPValueStressPeriods);
                }
                // DISVARS TABLE
                {
                    pApLayer = new ApFramework9.ApLayerClass();
                    string strResult = "";
                    pApLayer.TagName = "DISVARS";
                    pApLayer.ForInput = true;
                    ApFramework9.ApFields pApFields = pApLayer.Fields;
                    ApFramework9.ApField pApField;

                    // NLAY, NROW and NCOL are required because the worker needs the grid
                    // dimensions; the time and length unit fields and REFTIME are optional.
                    pApField = GWConfig.GWConfig.GetApField("NLAY", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("NROW", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("NCOL", ApFramework9.ApFieldMustExist.apFMERequired, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("ITMUNI", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("LENUNI", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);
                    pApField = GWConfig.GWConfig.GetApField("REFTIME", ApFramework9.ApFieldMustExist.apFMEOptional, ref strResult);
                    pApFields.Add(ref pApField, ref strResult);

                    // Add to the table of layers
                    strResult = pApLayer.TagName;
                    pApLayers.Add(ref pApLayer, ref strResult);
                    apsTables.Add(pApLayer.TagName, pGPValueDisVars);
                }

                string strConfigErrors = "";
                // Resolves the expected field names of all three layer descriptions against the
                // chosen tables in one call; any problems are returned as text in strConfigErrors
                // instead of being thrown.
                ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                    pApLayers, apsTables, ref strConfigErrors);

                // A non-empty error string stops the run before the output file is deleted.
                if (strConfigErrors.Length > 0)
                {
                    message.AddError(2, strConfigErrors);
                    return;
                }

                // Removes an existing output file first. If deletion fails, the helper is passed
                // message and the run stops here. Any later return in this method leaves no output
                // file in place.
                if (!ExportUtils.DeleteExistingTextFile(envMgr, strFilename, message))
                {
                    return;
                }

                // output file is a text file: strFilename

                // Get the fields indexes in the CHD, STRESSPERIODS, and DISVARS tables.
                int nIdxNLAY, nIdxNROW, nIdxNCOL;
                // Each index is -1 when the corresponding field cannot be found in the DISVars
                // table.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsFieldIdx(pApLayers, pTableDisVars,
                    out nIdxNLAY, out nIdxNROW, out nIdxNCOL);

                // With any dimension field missing, the grid size cannot be read, so the run ends.
                if (nIdxNLAY == -1 || nIdxNROW == -1 || nIdxNCOL == -1)
                {
                    message.AddError(2, "Could not find DISVars table fields.");
                    return;
                }
                // Get the variables in the DISVARS table.
                int nNumRows = -1;
                int nNumCols = -1;
                int nNumLayers = -1;
                // Reads the layer, row and column counts from the DISVars table; a false return
                // means the values could not be read, and the counts stay at -1.
                if (!ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsValues(pTableDisVars,
                    nIdxNLAY, nIdxNROW, nIdxNCOL,
                    out nNumLayers, out nNumRows, out nNumCols))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                // Seven indexes are retrieved, but only IJK, SPID, SHEAD and EHEAD are checked and
                // used in the export.
                int nIdxIJK, nIdxSPID, nIdxShead, nIdxEhead, nIdxSShead, nIdxSEhead, nIdxSOURCEID;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetCHDFieldIdx(pApLayers, pTable,
                    out nIdxIJK, out nIdxSPID, out nIdxShead, out nIdxEhead,
                    out nIdxSShead, out nIdxSEhead, out nIdxSOURCEID);

                // For example, if the CHD table has no EHEAD field, nIdxEhead is -1 and the run
                // stops here, after the old output file was already deleted.
                if (nIdxIJK == -1 || nIdxSPID == -1 || nIdxShead == -1 || nIdxEhead == -1)
                {
                    message.AddError(2, "Could not find CHD table fields.");
                    return;
                }

                // The primary fields are the start and end head fields.
                int nNumPrimaryFields = 2;
                // The worker receives exactly two primary columns, in the order start head and
                // then end head, as listed in this array.
                int[] arrPrimaryFields = new int[nNumPrimaryFields];
                arrPrimaryFields[0] = nIdxShead;
                arrPrimaryFields[1] = nIdxEhead;

                int nAuxFieldCount = 0;
                // Converts the auxiliary field text into field indexes of the CHD table;
                // nAuxFieldCount is set by reference and passed to the worker together with the
                // array.
                int[] arrAuxFields = ExportUtils.GetAuxFields(pTable, strAuxFields, ref nAuxFieldCount);

                int nIdxSP_SPID, nIdxPERLEN, nIdxNSTP, nIdxTSMULT, nIdxSSORTR, nIdxRIV_ITMP, nIdxWEL_ITMP,
                    nIdxDRN_ITMP, nIdxGHB_ITMP, nIdxCHD_ITMP, nIdxRCH_INRECH, nIdxRCH_INIRCH;
                // Twelve indexes are retrieved, but the export checks only the stress period ID
                // and the CHD_ITMP flag.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetStressPeriodsFieldIdx2(pApLayers, pTableStressPeriods,
                    out nIdxSP_SPID, out nIdxPERLEN, out nIdxNSTP, out nIdxTSMULT, out nIdxSSORTR,
                    out nIdxRIV_ITMP, out nIdxWEL_ITMP, out nIdxDRN_ITMP, out nIdxGHB_ITMP,
                    out nIdxCHD_ITMP, out nIdxRCH_INRECH, out nIdxRCH_INIRCH);

                // Only these two fields are required for writing the CHD file, so missing optional
                // fields for other packages do not stop the run.
                if (nIdxSP_SPID == -1 || nIdxCHD_ITMP == -1)
                {
                    message.AddError(2, "Could not find StressPeriods table fields.");
                    return;
                }


                // The rows, columns and layers are passed as numi, numj and numk. The cell-by-cell
                // flag table is passed as null with index -1, so no flag table is used. message
                // and trackcancel are passed so that the worker can report progress and honour
                // cancellation.
                if (!fnExportListBc(strFilename, szComments, nNumRows, nNumCols, nNumLayers,
                    pTable, nIdxIJK, nIdxSPID, arrPrimaryFields, nNumPrimaryFields, arrAuxFields, nAuxFieldCount,
                    null, -1,
                    pTableStressPeriods, nIdxSP_SPID,
                    message, trackcancel)) 
                {
                    // The worker may already have added its own messages; this error marks the
                    // overall failure, and the XML node is then not saved.
                    message.AddError(2, "Could not write CHD file.");
                    return;
                }
                // Save XML node to XML file
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception e)
            {
                // Any exception from the calls above becomes a single error message, so the caller
                // sees no exception.
                message.AddError(2, e.Message);
            }

        }

        public IName FullName
        {
            get
            {
                // The tool's name object comes from the project's function factory using the same
                // string that Name returns.
                IGPFunctionFactory GPFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();

                return (IName)GPFactory.GetFunctionName("ExportPackageCHD");
            }
        }

        /// <summary>
        /// Returns null, so no custom renderer is supplied for any parameter.
        /// </summary>
        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        /// <summary>
        /// Paired with HelpFile to locate the help topic for this tool.
        /// </summary>
        public int HelpContext
        {
            get{return m_HelpContextID;}
        }

        public string HelpFile
        {
            get { return m_szHelpFile; }
        }

        /// <summary>
        /// Always reports the tool as licensed; no license check is made.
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
        /// This string must match the name used in FullName for the factory lookup.
        /// </summary>
        public string Name
        {
            get { return "ExportPackageCHD"; }
        }

        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    // Both environment values can be null or empty; the checks below supply
                    // fallbacks.
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

                    // With no document set in the environment, the default groundwater XML file
                    // from GWConfig is used.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    // A null project name is turned into an empty string, so later configuration
                    // calls never receive null.
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    {
                        m_ahProjName = "";
                    }

                    // XML loader
                    m_apProgMgr = new ApProgWorkMgrClass();
                    // Creates a new configuration manager on each call and replaces the previous
                    // one, so Validate and Execute use whichever document was loaded last.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();
                    IGPParameterEdit pParam;

                    // Table
                    string queryStr = "";
                    // If any of the three table layers is missing from the configuration, the
                    // whole parameter list is null rather than partial.
                    ApFramework9.ApLayer pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CHD", ref queryStr);
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    // The parameter's data type and default value come from the configured layer,
                    // and the parameter is required for input.
                    pParam = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_chd_table", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired);
                    pParam.DisplayName = "Input CHD Table";
                    // Category only groups parameters in the tool dialog; the CHD table is shown
                    // under the list-based packages.
                    pParam.Category = "List-Based Stress Packages";
                    parameters.Add(pParam);

                    pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref queryStr);
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    pParam = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_stressperiods_table", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired);
                    pParam.DisplayName = "Input StressPeriods Table";
                    pParam.Category = "Discretization (DIS)";
                    parameters.Add(pParam);

                    pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref queryStr);
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    pParam = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_disvars_table", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired);
                    pParam.DisplayName = "Input DISVars Table";
                    pParam.Category = "Discretization (DIS)";
                    parameters.Add(pParam);

                    // Packages
                    pParam = new GPParameterClass();
                    // A file data type with an empty file value; this is parameter 3, which
                    // Execute reads with GetAsText.
                    pParam.DataType = (IGPDataType)new DEFileTypeClass();
                    pParam.Value = (IGPValue)new DEFileClass();
                    pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pParam.DisplayName = "Output CHD Package file";
                    pParam.Name = "out_chd_file";
                    pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(pParam);

                    // Adds the auxiliary field picker as parameter 4, taking its choices from the
                    // fields of in_chd_table; it is optional.
                    ArcHydroGW.Utilities.GPUtils.AddParameterFieldsListControl(pParam, parameters, "CHD Package Table Auxiliary Fields", "package_aux_fields", "in_chd_table",
                        esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, null, -1);

                    //
                    // Comments
                    //
                    IGPValueTableType typeValueTable = new GPValueTableTypeClass();
                    // The comments parameter is a value table with one string column, so each row
                    // holds one line of comment text.
                    IGPValueTable valTable = new GPValueTableClass();
                    IGPDataType dataType = (IGPDataType)new GPStringTypeClass();
                    // The column is labelled "Comments" with a display width of 100.
                    typeValueTable.AddDataType(dataType, "Comments", 100, null);
                    valTable.AddDataType(dataType);

                    // Added last, this becomes parameter 5, the position Execute reads the
                    // comments from.
                    pParam = new GPParameterClass();
                    pParam.DataType = (IGPDataType)typeValueTable;
                    pParam.Value = (IGPValue)valTable;
                    pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pParam.DisplayName = "Comments";
                    pParam.Name = "comments";
                    pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pParam.Category = "Comments";
                    parameters.Add(pParam);

                    // The order of Add calls fixes the parameter indexes that Validate and Execute
                    // use: 0 CHD, 1 StressPeriods, 2 DISVars, 3 output file, 4 auxiliary fields, 5
                    // comments.
                    return parameters;
                }
                catch (Exception)
                {
                    // Any failure while loading the configuration or building parameters yields
                    // null instead of an exception.
                    return null;
                }
            }
        }

        /// <summary>
        /// Called by the framework to check parameter values; it also performs the first load of
        /// the configuration that Execute depends on.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            try
            {
                // The parameter definitions, and with them the loaded configuration, are built
                // only once, on the first call.
                if (m_Parameters == null)
                {
                    m_Parameters = this.ParameterInfo;
                }

                // Unlike Execute, this passes the caller's updateValues flag and true as the
                // fourth argument.
                IGPMessages msgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                IGPParameter pParam;
                ApLayer pApLayer;
                IGPValue pDefault;
                bool update = false;
                string queryStr = "";
                // A table parameter in error is replaced by its configured default, the same rule
                // Execute applies.
                IGPMessage msg = msgs.GetMessage(0);
                if (msg.IsError())
                {
                    // TABLE: IN_CHD_TABLE
                    // get a copy of the GP tool parameter
                    pParam = (IGPParameter)paramvalues.get_Element(0);

                    // unpack the GP value from the input parameter
                    m_GPUtilities.UnpackGPValue(pParam);

                    pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CHD", ref queryStr);
                    pDefault = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(queryStr, pApLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(pDefault, pParam);
                    update = true;
                }
                msg = msgs.GetMessage(1);
                if (msg.IsError())
                {
                    // TABLE: IN_STRESSPERIODS_TABLE
                    // get a copy of the GP tool parameter
                    pParam = (IGPParameter)paramvalues.get_Element(1);

                    // unpack the GP value from the input parameter
                    m_GPUtilities.UnpackGPValue(pParam);

                    pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref queryStr);
                    pDefault = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(queryStr, pApLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(pDefault, pParam);
                    update = true;
                }
                msg = msgs.GetMessage(2);
                if (msg.IsError())
                {
                    // TABLE: IN_DISVARS_TABLE
                    // get a copy of the GP tool parameter
                    pParam = (IGPParameter)paramvalues.get_Element(2);

                    // unpack the GP value from the input parameter
                    m_GPUtilities.UnpackGPValue(pParam);

                    pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref queryStr);
                    pDefault = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(queryStr, pApLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(pDefault, pParam);
                    update = true;
                }

                // The messages returned describe the values after any defaults were applied, not
                // the values the caller passed in.
                if (update)
                {
                    // validate again with the updated values
                    msgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }

                // Errors that remain after the defaults were applied are returned to the caller
                // unchanged.
                return msgs;
            }
            catch (Exception)
            {
                // Any exception during validation is swallowed, and the caller receives null
                // instead of a message list.
                return null;
            }
        }

        #endregion
    }
}
