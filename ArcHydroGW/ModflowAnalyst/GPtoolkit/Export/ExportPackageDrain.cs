/*
 * Defines a geoprocessing function that writes a drain (DRN) package text file from four tables:
 * the DRN list table, the CBFlags table, the StressPeriods table and the DISVars table.
 * ParameterInfo loads the project XML configuration named by the geoprocessing environment and
 * builds seven parameters from it. Validate, and the start of Execute, replace any of the first
 * four table parameters that fail validation with the table the configuration names for that tag.
 * Execute then describes the fields each table needs as ApLayers, resolves them against the chosen
 * tables, and reads grid sizes and field indexes before handing everything to fnExportListBc,
 * which forwards the call to the worker. The state loaded by ParameterInfo (manager, node name,
 * document and project names) is shared with Validate and Execute, so ParameterInfo must run,
 * directly or through Validate, before Execute.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Collections;
using System.Windows.Forms;

using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using gp = ESRI.ArcGIS.Geoprocessor;

using ArcHydroGW.Utilities;
using ArcHydroGW.GPFactory;
using GWConfig;
using ESRI.APWR.ArcHydroGPTools;

using ApFramework9;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

using DESetup = ESRI.ArcGIS.DataSourcesFile;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    /// <summary>
    /// The Guid and ProgId fix the COM identity the class is registered under.
    /// ClassInterfaceType.None means no class interface is generated, so callers reach the class
    /// only through the interfaces it implements, here IGPFunction.
    /// </summary>
    [Guid("f23006aa-5c94-4818-8a87-0cffddb61aa0")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageDrain")]
    public class ExportPackageDrain : IGPFunction
    {
        /// <summary>
        /// Holds the parameter definitions that Validate caches from ParameterInfo on its first
        /// call. Execute passes this field to InternalValidate as the reference set, so Execute
        /// depends on Validate having run first.
        /// </summary>
        private IArray m_Parameters = null;
        private IGPUtilities m_GPUtilities = null;
        /// <summary>
        /// Used only in ParameterInfo, to read the ahgwdocument and ahgwprojectname environment
        /// values.
        /// </summary>
        private gp.Geoprocessor m_gp = null;
        private string m_metadatafile = "ExportPackageDrain.xml";
        /// <summary>
        /// Returned by HelpContext, together with the help file name in m_szHelpFile.
        /// </summary>
        private int m_HelpContextID = 7350016;
        private string m_szHelpFile = "ArcHydroGW.chm";
        /// <summary>
        /// Path of the configuration document that ParameterInfo loads. Execute writes the
        /// configuration node back to this same file after a successful export.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name passed to every ApConfigGP lookup; it is an empty string when the
        /// environment supplies none.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Configuration manager, created anew each time ParameterInfo runs. Its loaded XML
        /// supplies the default tables and field definitions used by Validate and Execute.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml; it is used with the manager for layer lookups and for
        /// saving the node.
        /// </summary>
        private string m_configNodeName;
        public ExportPackageDrain()
        {
            // Both helpers are created once per instance and reused by every later call.
            m_GPUtilities = new ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass();
            m_gp = new gp.Geoprocessor();
        }

        #region IGPFunction Members

        /// <summary>
        /// Returns null, so no dialog class id is supplied.
        /// </summary>
        public UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Export Package Drain"; }
        }

        /// <summary>
        /// Static wrapper that forwards every argument unchanged, in the same order, to
        /// AHGW_Worker.Worker.fnExportListBc. The table, message and cancel objects are marshalled
        /// as IUnknown. Execute treats a false return as a failed write.
        /// </summary>
        private static bool fnExportListBc(string szFilename, string szComments,
            int numi, int numj, int numk, [MarshalAs(UnmanagedType.IUnknown)] object a_ListBcTable, int idx_lbc_ijk, int idx_lbc_spid, int[] PrimaryFields, int nNumPrimary, 
            int[] AuxFields, int nNumAux,
            [MarshalAs(UnmanagedType.IUnknown)] object a_CBFlags, int idx_cbf_flag,
            [MarshalAs(UnmanagedType.IUnknown)] object a_StressPeriods, int idx_spd_spid,
            [MarshalAs(UnmanagedType.IUnknown)] object a_Message, [MarshalAs(UnmanagedType.IUnknown)] object a_TrackCancel) =>
            AHGW_Worker.Worker.fnExportListBc(szFilename, szComments, numi, numj, numk, a_ListBcTable, idx_lbc_ijk, idx_lbc_spid, PrimaryFields, nNumPrimary, AuxFields, nNumAux, a_CBFlags, idx_cbf_flag, a_StressPeriods, idx_spd_spid, a_Message, a_TrackCancel);

        
        /// <summary>
        /// Runs in three stages: default repair and re-validation of the four table parameters, an
        /// error check that stops on any bad table, then field resolution and the export itself.
        /// Every failure adds an error with code 2 to message and returns early, so the
        /// configuration is saved only after the file was written.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, 
            ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            // Any exception, such as a failed parameter cast or a repeated key in Hashtable.Add,
            // lands in the catch below and is reported as an error message.
            try
            {
                // allow the default values to be set
                IGPMessages messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                // Message i from InternalValidate describes parameter i, so the checks below test
                // messages 0 to 3 against the four table parameters. A top-level error already
                // forces the second validation, even if no single table is replaced.
                bool bDefaultsChanged = false;
                if (messages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    bDefaultsChanged = true;


                IGPParameter pGPParameter;
                IGPValue pGPOldValue;
                ApLayer pNewLayer;
                IGPValue pGPNewValue;
                string pNewValueTableName = "";

                // For each of the first four parameters that failed, the configured table for its
                // tag (DRN, CBFlags, STRESSPERIODS, DISVARS) is packed into the parameter in
                // place. GetApLayer fills pNewValueTableName, and GPValueFromApLayer reads it. The
                // same blocks appear in Validate, and both places must keep the same index-to-tag
                // pairing.
                IGPMessage message0 = messages.GetMessage(0);
                if (message0.IsError())
                {
                    // update the in_drn_table value
                    pGPParameter = (IGPParameter)paramvalues.get_Element(0);
                    pGPOldValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                    pNewLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DRN", ref pNewValueTableName);
                    pGPNewValue = ApConfigGP.GPValueFromApLayer(pNewValueTableName, pNewLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPNewValue, pGPParameter);
                    bDefaultsChanged = true;
                }
                IGPMessage message1 = messages.GetMessage(1);
                if (message1.IsError())
                {
                    // update the in_cbflags_table value
                    pGPParameter = (IGPParameter)paramvalues.get_Element(1);
                    pGPOldValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                    pNewLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref pNewValueTableName);
                    pGPNewValue = ApConfigGP.GPValueFromApLayer(pNewValueTableName, pNewLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPNewValue, pGPParameter);
                    bDefaultsChanged = true;
                }
                IGPMessage message2 = messages.GetMessage(2);
                if (message2.IsError())
                {
                    // update the in_stressperiods_table value
                    pGPParameter = (IGPParameter)paramvalues.get_Element(2);
                    pGPOldValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                    pNewLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref pNewValueTableName);
                    pGPNewValue = ApConfigGP.GPValueFromApLayer(pNewValueTableName, pNewLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPNewValue, pGPParameter);
                    bDefaultsChanged = true;
                }
                // Index 3 pairs with the DISVARS tag, matching the order in which ParameterInfo
                // adds the table parameters.
                IGPMessage message3 = messages.GetMessage(3);
                if (message3.IsError())
                {
                    // update the in_disvars_table value
                    pGPParameter = (IGPParameter)paramvalues.get_Element(3);
                    pGPOldValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                    pNewLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref pNewValueTableName);
                    pGPNewValue = ApConfigGP.GPValueFromApLayer(pNewValueTableName, pNewLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPNewValue, pGPParameter);
                    bDefaultsChanged = true;
                }

                // Validation is redone so the error checks below see the replaced defaults rather
                // than the earlier messages.
                if (bDefaultsChanged)
                {
                    // get the messages again after allowing the defaults to update
                    messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                // Look for Error Messages

                bDefaultsChanged = false;

                // Second pass: each table parameter still in error after the defaults were tried
                // gets its own message. All four are checked before returning, so every bad table
                // is reported at once. The flag is reused here to mean that an error was found.
                message0 = messages.GetMessage(0);
                if (message0.IsError())
                {
                    message.AddError(2, "in_drn_table not defined properly");
                    bDefaultsChanged = true;
                }
                message1 = messages.GetMessage(1);
                if (message1.IsError())
                {
                    message.AddError(2, "in_cbflags_table not defined properly");
                    bDefaultsChanged = true;
                }

                message2 = messages.GetMessage(2);
                if (message2.IsError())
                {
                    message.AddError(2, "in_stressperiods_table not defined properly");
                    bDefaultsChanged = true;
                }

                message3 = messages.GetMessage(3);
                if (message3.IsError())
                {
                    message.AddError(2, "in_disvars_table not defined properly");
                    bDefaultsChanged = true;
                }

                if(bDefaultsChanged == true)
                    return;


                // get the DRN table, CB Flags, Stress Periods and DISVars tables
                ITable tblListBcTable;
                ITable tblCBFlags;
                ITable tblStressPeriods;
                ITable tblDISvars;

                IGPValue listBcGPValue;
                // GetParamTableAndGPValue opens the table behind parameter i and also returns its
                // GP value. That value is stored in the hash below, keyed by layer tag.
                tblListBcTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out listBcGPValue);

                IGPValue cbflagsGPValue;
                tblCBFlags = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out cbflagsGPValue);

                IGPValue stressGPValue;
                tblStressPeriods = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 2, out stressGPValue);

                IGPValue disGPValue;
                tblDISvars = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 3, out disGPValue);

                // get the output file name
                pGPParameter = (IGPParameter)paramvalues.get_Element(4);
                pGPOldValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                // Index 4 is the out_drn_file parameter. Its text form is the path that is deleted
                // and then written.
                string szOutFile = pGPOldValue.GetAsText();

                // get the aux fields flags
                pGPParameter = (IGPParameter)paramvalues.get_Element(5);
                // Index 5 is the auxiliary-field list that AddParameterFieldsListControl appends
                // after the output file in ParameterInfo. Its text is parsed by
                // ExportUtils.GetAuxFields.
                string szAuxFields = pGPParameter.Value.GetAsText();

                // get the comments
                pGPParameter = (IGPParameter)paramvalues.get_Element(6);
                // Index 6 is the Comments value table; its whole text form is passed through as
                // the file comments.
                string szComments = pGPParameter.Value.GetAsText();



                // get the Array of needed ApLayers
                Hashtable hash = new Hashtable();
                // pLayers lists the field requirements of each table, and hash maps the same tag
                // names to the user's GP values. GetApLayersByGPValueCollection receives both, so
                // each tag must appear exactly once in both; a repeated tag makes Hashtable.Add
                // throw.
                ApLayers pLayers = new ApLayersClass();

                ApFields fields;
                ApField field;

                // szTemp is a shared scratch string passed by ref to GetApField and Fields.Add. It
                // is set to the tag name just before each pLayers.Add.
                string szTemp = "";

                // create the listbcap layer
                pNewLayer = new ApLayerClass();
                // The DRN layer marks all seven fields as required. Later, only the IJK, SPID,
                // ELEVATION and COND indexes are checked before the export.
                pNewLayer.TagName = "DRN";
                pNewLayer.ForInput = true;

                fields = pNewLayer.Fields;
                field = GWConfig.GWConfig.GetApField("IJK", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("SPID", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("ELEVATION", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("COND", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("IFACE", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("CONDFACT", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("SOURCEID", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                szTemp = pNewLayer.TagName;
                pLayers.Add(ref pNewLayer, ref szTemp);
                hash.Add(pNewLayer.TagName, listBcGPValue);

                // create the cbflags layer
                pNewLayer = new ApLayerClass();
                pNewLayer.TagName = "CBFlags";
                pNewLayer.ForInput = true;

                fields = pNewLayer.Fields;
                // Only IDRNCB is required in this layer. The other flag columns are optional, so a
                // CBFlags table without them can still resolve.
                field = GWConfig.GWConfig.GetApField("IBCFCB", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("ILPFCB", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("IRIVCB", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("IWELCB", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("IDRNCB", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("IGHBCB", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("IRCHCB", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("IEVTCB", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                szTemp = pNewLayer.TagName;
                pLayers.Add(ref pNewLayer, ref szTemp);
                hash.Add(pNewLayer.TagName, cbflagsGPValue);

                // create the Stress Period layer
                pNewLayer = new ApLayerClass();
                pNewLayer.TagName = "STRESSPERIODS";
                pNewLayer.ForInput = true;

                fields = pNewLayer.Fields;
                // SPID, PERLEN, NSTP, TSMULT, SSORTR and DRN_ITMP are required; the other package
                // columns are optional.
                field = GWConfig.GWConfig.GetApField("SPID", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("PERLEN", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("NSTP", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("TSMULT", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("SSORTR", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("RIV_ITMP", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("WEL_ITMP", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("DRN_ITMP", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("GHB_ITMP", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("CHD_ITMP", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("RCH_INRECH", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("RCH_INIRCH", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("EVT_INSURF", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("EVT_INEVTR", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("EVT_INEXDP", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("EVT_INIEVT", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                szTemp = pNewLayer.TagName;
                pLayers.Add(ref pNewLayer, ref szTemp);
                hash.Add(pNewLayer.TagName, stressGPValue);

                // create the DISVARS layer
                pNewLayer = new ApLayerClass();
                pNewLayer.TagName = "DISVARS";
                pNewLayer.ForInput = true;

                fields = pNewLayer.Fields;
                // NLAY, NROW and NCOL are required and supply the grid size. The unit and
                // reference-time fields are optional.
                field = GWConfig.GWConfig.GetApField("NLAY", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("NROW", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("NCOL", ApFieldMustExist.apFMERequired, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("ITMUNI", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("LENUNI", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                field = GWConfig.GWConfig.GetApField("REFTIME", ApFieldMustExist.apFMEOptional, ref szTemp);
                fields.Add(ref field, ref szTemp);

                szTemp = pNewLayer.TagName;
                pLayers.Add(ref pNewLayer, ref szTemp);
                hash.Add(pNewLayer.TagName, disGPValue);

                // open needed layers
                string szLocalized = "";
                // Resolves each described layer against its table value. A non-empty szLocalized
                // holds the error text and stops the run before the output file is touched.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, hash, ref szLocalized);
                if (szLocalized.Length > 0)
                {
                    message.AddError(2, szLocalized);
                    return;
                }

                // Delete existing text file if needed
                if (!ExportUtils.DeleteExistingTextFile(envMgr, szOutFile, message))
                    return;


                int dis_NLAYField, dis_NROWField, dis_NCOLField;
                // A field index of -1 means the field was not found; if any of the three is
                // missing, the run stops.
                SharedFeatures.GetDISVarsFieldIdx(pLayers, tblDISvars, out dis_NLAYField, out dis_NROWField, out dis_NCOLField);
                if (dis_NLAYField == -1 || dis_NROWField == -1 || dis_NCOLField == -1)
                {
                    message.AddError(2, "Could not find DISVars table fields.");
                    return;
                }
                // By argument order, numk pairs with the NLAY field, numi with NROW and numj with
                // NCOL. For NLAY 3, NROW 50 and NCOL 40, the export receives numi 50, numj 40 and
                // numk 3. The -1 starting values are overwritten by the out arguments.
                int numk = -1, numi = -1, numj = -1;  // get the DISVars table values
                if (!SharedFeatures.GetDISVarsValues(tblDISvars, dis_NLAYField, dis_NROWField, dis_NCOLField, out numk, out numi, out numj))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                int idx_drn_ijk, idx_drn_spid, idx_drn_elev, idx_drn_cond, idx_drn_iface, idx_drn_condfact, idx_drn_sourceid;
                SharedFeatures.GetDRNFieldIdx(pLayers, tblListBcTable,
                    out idx_drn_ijk, out idx_drn_spid, out idx_drn_elev, out idx_drn_cond, out idx_drn_iface, 
                    out idx_drn_condfact, out idx_drn_sourceid);
                // The IFACE, CONDFACT and SOURCEID indexes are not tested, so a -1 in any of them
                // does not stop the export.
                if(idx_drn_ijk == -1 || idx_drn_spid == -1 || idx_drn_cond == -1 || idx_drn_elev == -1) 
                {
                    message.AddError(2, "Could not find DRN table fields.");
                    return;
                }
                // primary fields
                int nNumPrimary = 2;
                // The primary fields are passed in this order: elevation, then conductance. If
                // ELEVATION is column 3 and COND is column 4 of the DRN table, the array is {3, 4}
                // and nNumPrimary is 2.
                int[] WBAuxFields = new int[nNumPrimary];
                WBAuxFields[0] = idx_drn_elev;
                WBAuxFields[1] = idx_drn_cond;
                
                int nNumAux = 0;
                // nNumAux is passed by ref and set by GetAuxFields. The returned index array and
                // that count go to the export together.
                int[] AuxFields = ExportUtils.GetAuxFields(tblListBcTable, szAuxFields, ref nNumAux);

                int cbf_ibcfcbField, cbf_ilpfcbField, cbf_irivcbField, cbf_iwelcbField, 
                    cbf_idrncbField, cbf_ighbcbField, cbf_ircbField, cbf_iev;
                SharedFeatures.GetCBFlagsFieldIdx(pLayers, tblCBFlags,
                    out cbf_ibcfcbField, out cbf_ilpfcbField, out cbf_irivcbField, out cbf_iwelcbField, 
                    out cbf_idrncbField, out cbf_ighbcbField, out cbf_ircbField, out cbf_iev);
                // Only the drain flag column is passed to the export; the other seven indexes are
                // read but not checked.
                if (cbf_idrncbField == -1)
                {
                    message.AddError(2, "Could not find CBFlags table fields.");
                    return;
                }

                int spd_spidField, spd_perlenField, spd_nstpField, spd_tsmultField,
                    spd_sssrField, spd_rivField, spd_welField, spd_drnField, 
                    spd_ghbField, spd_chdField, spd_rchcbField, spd_rchirchField;
                SharedFeatures.GetStressPeriodsFieldIdx2(pLayers, tblStressPeriods,
                    out spd_spidField, out spd_perlenField, out spd_nstpField, out spd_tsmultField,
                                        out spd_sssrField, out spd_rivField, out spd_welField, out spd_drnField, 
                    out spd_ghbField, out spd_chdField, out spd_rchcbField, out spd_rchirchField);
                // Only SPID and TSMULT are checked here, and only spd_spidField is passed on to
                // the export.
                if (spd_spidField == -1 ||  spd_tsmultField == -1)
                {
                    message.AddError(2, "Could not find StressPeriods table fields.");
                    return;
                }
               

                // now for the Package Drain values
                if (!fnExportListBc(szOutFile, szComments, numi, numj, numk,
                    tblListBcTable, idx_drn_ijk, idx_drn_spid, WBAuxFields, nNumPrimary,
                    AuxFields, nNumAux,
                    tblCBFlags, cbf_idrncbField,
                    tblStressPeriods, spd_spidField, message, trackcancel))
                {
                    // A false return adds this error and skips saving the configuration.
                    message.AddError(2, "Could not write DRN file.");
                    return;
                }

                // save ap workspace
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);


            }
            catch (Exception e)
            {
                // Exceptions become an error message with code 2, the same code used for every
                // other failure in Execute.
                message.AddError(2, e.Message);
            }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // The name is built through AHFunctionFactory using the same string that Name
                // returns, so renaming one requires changing the other.
                AHFunctionFactory pFactory = new AHFunctionFactory();
                return (ESRI.ArcGIS.esriSystem.IName)pFactory.GetFunctionName("ExportPackageDrain");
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

        /// <summary>
        /// Always reports the function as licensed; no license check is made.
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
            get { return "ExportPackageDrain"; }
        }

        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get
            {
                // Reloads the configuration on every read. It resolves the document and project
                // names from the environment, creates a new manager, loads the XML, and builds
                // seven parameters in the order Execute indexes them: 0 DRN, 1 CBFlags, 2
                // StressPeriods, 3 DISVars, 4 output file, 5 auxiliary fields, 6 comments. Any
                // exception, or any of the four tags missing from the configuration, makes it
                // return null.
                try
                {
                    //Get the .ahg filename
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // A missing document environment value falls back to GWConfig.GWXMlFile(). A
                    // null project name becomes empty, so later lookups get a non-null string.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();

                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";

                    m_apProgMgr = new ApProgWorkMgrClass();
                    // LoadXml returns the configuration node name used by every later ApConfigGP
                    // call and by the save in Execute.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    IArray parameterArray = new ArrayClass();

                    // in parameters
                    IGPParameterEdit pGPParam;
                    string tblName = "";

                    // Each table parameter is built from the configured layer for its tag.
                    // Validate and Execute rely on these same tags and positions when they restore
                    // defaults.
                    ApLayer pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DRN", ref tblName);
                    if (pApLayer == null)
                        return null;
                    pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drn_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    pGPParam.DisplayName = "Input DRN Table"; // ap descriptions
                    pGPParam.Category = "List-Based Stress Packages";
                    parameterArray.Add(pGPParam);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref tblName);
                    if (pApLayer == null)
                        return null;
                    pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_cbflags_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    pGPParam.DisplayName = "Input CBFlags Table";
                    pGPParam.Category = "Output Control";
                    parameterArray.Add(pGPParam);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref tblName);
                    if (pApLayer == null)
                        return null;
                    pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_stressperiods_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    pGPParam.DisplayName = "Input StressPeriods Table";
                    pGPParam.Category = "Discretization (DIS)";
                    parameterArray.Add(pGPParam);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref tblName);
                    if (pApLayer == null)
                        return null;
                    pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_disvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    pGPParam.DisplayName = "Input DISVars Table";
                    pGPParam.Category = "Discretization (DIS)";
                    parameterArray.Add(pGPParam);

                    // The output file parameter is added at index 4, as a required output with an
                    // empty file value.
                    pGPParam = new GPParameterClass();
                    pGPParam.DataType = new DESetup.DEFileTypeClass();
                    pGPParam.Value = new DESetup.DEFileClass();
                    pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pGPParam.DisplayName = "Output DRN Package file";
                    pGPParam.Name = "out_drn_file";
                    pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameterArray.Add(pGPParam);

                    // Adds the optional package_aux_fields picker, linked by name to in_drn_table;
                    // Execute reads it as index 5.
                    ArcHydroGW.Utilities.GPUtils.AddParameterFieldsListControl(pGPParam, parameterArray,
                        "Drain Package Table Auxiliary Fields",
                        "package_aux_fields", "in_drn_table",
                        esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional,
                        null, -1);


                    // Comments is an optional value table with a single string column named
                    // Comments; Execute reads its text form as index 6.
                    IGPValueTableType vTblType = new GPValueTableTypeClass();
                    IGPValueTable vTbl = new GPValueTableClass();
                    IGPDataType vTblCommentsType = new GPStringTypeClass();
                    vTblType.AddDataType(vTblCommentsType, "Comments", 100, null);
                    vTbl.AddDataType(vTblCommentsType);
                    pGPParam = new GPParameterClass();
                    pGPParam.DataType = (IGPDataType)vTblType;
                    pGPParam.Value = (IGPValue)vTbl;
                    pGPParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pGPParam.DisplayName = "Comments";
                    pGPParam.Name = "comments";
                    pGPParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;

                    pGPParam.Category = "Comments";
                    parameterArray.Add(pGPParam);

                    return parameterArray;
                }
                catch (System.Exception)
                {
                    return null;
                }
            }
        }

        public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            try
            {
                // m_Parameters is filled from ParameterInfo once and then reused, including by
                // Execute. A null result from ParameterInfo leaves it null, so the next call tries
                // again.
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;

                // The validation and default-replacement steps repeat those at the start of
                // Execute. Here updateValues is passed through and the fourth argument is true.
                IGPMessages cbfMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                IGPParameter pGPParameter;
                ApLayer pNewLayer;
                IGPValue pGPNewValue;
                string pNewValueTableName = "";
                bool bDefaultsChanged = false;

                // Unlike Execute, the unpacked old value is discarded; only the replacement packed
                // into the parameter is kept.
                IGPMessage message0 = cbfMessages.GetMessage(0);
                if (message0.IsError())
                {
                    // update the in_drn_table value
                    pGPParameter = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(pGPParameter);
                    pNewLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DRN", ref pNewValueTableName);
                    pGPNewValue = ApConfigGP.GPValueFromApLayer(pNewValueTableName, pNewLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPNewValue, pGPParameter);
                    bDefaultsChanged = true;
                }
                IGPMessage message1 = cbfMessages.GetMessage(1);
                if (message1.IsError())
                {
                    // update the in_cbflags_table value
                    pGPParameter = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(pGPParameter);
                    pNewLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref pNewValueTableName);
                    pGPNewValue = ApConfigGP.GPValueFromApLayer(pNewValueTableName, pNewLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPNewValue, pGPParameter);
                    bDefaultsChanged = true;
                }
                IGPMessage message2 = cbfMessages.GetMessage(2);
                if (message2.IsError())
                {
                    // update the in_stressperiods_table value
                    pGPParameter = (IGPParameter)paramvalues.get_Element(2);
                    m_GPUtilities.UnpackGPValue(pGPParameter);
                    pNewLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref pNewValueTableName);
                    pGPNewValue = ApConfigGP.GPValueFromApLayer(pNewValueTableName, pNewLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPNewValue, pGPParameter);
                    bDefaultsChanged = true;
                }
                IGPMessage message3 = cbfMessages.GetMessage(3);
                if (message3.IsError())
                {
                    // update the in_disvars_table value
                    pGPParameter = (IGPParameter)paramvalues.get_Element(3);
                    m_GPUtilities.UnpackGPValue(pGPParameter);
                    pNewLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref pNewValueTableName);
                    pGPNewValue = ApConfigGP.GPValueFromApLayer(pNewValueTableName, pNewLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPNewValue, pGPParameter);
                    bDefaultsChanged = true;
                }

                // Re-validation lets the returned messages reflect the replaced tables instead of
                // the earlier errors.
                if (bDefaultsChanged)
                {
                    // get the messages again after allowing the defaults to update
                    cbfMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }

                esriGPMessageSeverity maxMessage = cbfMessages.MaxSeverity;

                return cbfMessages;
            }
            catch (System.Exception)
            {
                // Any exception makes Validate return null instead of a message set.
                return null;
            }
        }
        #endregion

    }
}
