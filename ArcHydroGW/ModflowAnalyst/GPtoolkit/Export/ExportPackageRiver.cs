/*
 * Exports a river boundary package text file through an ArcGIS geoprocessing function, using four
 * input tables: RIV rows, CBFlags, StressPeriods and DISVars. ParameterInfo loads the project XML
 * configuration into m_apProgMgr and builds seven parameters. Validate and Execute both replace
 * any failing table parameter with a default taken from that configuration, then validate again.
 * Execute then declares the fields it expects under each tag and resolves them against the chosen
 * tables, reads the grid sizes and column indices, and passes everything to the worker export. It
 * saves the configuration node back to the XML file only after a successful export. ParameterInfo
 * must run first, because m_apProgMgr, m_configNodeName and m_ahProjName are set only there;
 * Validate triggers it through m_Parameters, which Execute then uses.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;

using ApFramework9;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    /// <summary>
    /// COM registration attributes: ClassInterfaceType.None exposes only the implemented interfaces
    /// such as IGPFunction, and the fixed Guid and ProgId are how COM clients find this class.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("27db4bf2-b3fe-48c9-90a7-a352125d8839")]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageRiver")]
    public class ExportPackageRiver : IGPFunction
    {
        /// <summary>
        /// Parameter definitions are set only in Validate, through ParameterInfo; Execute passes
        /// this field to InternalValidate, so it relies on Validate having run on the same
        /// instance.
        /// </summary>
        IArray m_Parameters;
        /// <summary>
        /// Shared helper for validating parameters and for unpacking and repacking GP values in
        /// both Validate and Execute.
        /// </summary>
        IGPUtilities m_GPUtilities;
        /// <summary>
        /// Used only to read the environment values that ParameterInfo needs.
        /// </summary>
        Geoprocessor m_gp;
        /// <summary>
        /// Path of the XML document, read from the "ahgwdocument" environment value or the GWConfig
        /// fallback; LoadXml reads it and SaveNode2File writes back to it at the end of Execute.
        /// </summary>
        string m_ahdName;
        /// <summary>
        /// Project name from the "ahgwprojectname" environment value, or "" when unset; passed to
        /// every ApConfigGP lookup.
        /// </summary>
        string m_ahProjName;
        /// <summary>
        /// Created anew on each ParameterInfo read and holding the loaded XML; ApConfigGP calls
        /// take it by ref, and Execute uses its pXMLMgr to save the node.
        /// </summary>
        ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml; it selects the configuration section for every lookup and
        /// for the final save.
        /// </summary>
        string m_configNodeName;


        /// <summary>
        /// Thin wrapper that forwards to AHGW_Worker.Worker.fnExportListBc, marshalling the table,
        /// message and cancel-tracker objects as IUnknown. The caller supplies the grid sizes, the
        /// RIV table with its IJK and SPID column indices, the primary and auxiliary index arrays
        /// with their counts, the CBFlags table with one flag column, and the StressPeriods table
        /// with its SPID column. Execute treats a false result as a failed write.
        /// </summary>
        private static bool fnExportListBc(string szFilename,
                                        string szComments,
                                        int numi,
                                        int numj,
                                        int numk,
                                        [MarshalAs(UnmanagedType.IUnknown)] Object a_ListBcTable,
                                        int idx_lbc_ijk,
                                        int idx_lbc_spid,
                                        int[] PrimaryFields,
                                        int nNumPrimary,
                                        int[] AuxFields,
                                        int nNumAux,
                                        [MarshalAs(UnmanagedType.IUnknown)] Object a_CBFlags,
                                        int idx_cbf_flag,                                        
                                        [MarshalAs(UnmanagedType.IUnknown)] Object a_StressPeriods,
                                        int idx_spd_spid,                                        
                                        [MarshalAs(UnmanagedType.IUnknown)] Object a_Message,
                                        [MarshalAs(UnmanagedType.IUnknown)] Object a_TrackCancel) =>
            AHGW_Worker.Worker.fnExportListBc(szFilename, szComments, numi, numj, numk, a_ListBcTable, idx_lbc_ijk, idx_lbc_spid, PrimaryFields, nNumPrimary, AuxFields, nNumAux, a_CBFlags, idx_cbf_flag, a_StressPeriods, idx_spd_spid, a_Message, a_TrackCancel);


        /// <summary>
        /// Only creates the helpers; configuration loading waits until ParameterInfo is read.
        /// </summary>
        public ExportPackageRiver()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
        }

        #region IGPFunction Members

        /// <summary>
        /// Returned by MetadataFile.
        /// </summary>
        string m_metadatafile = "ExportPackageRiver.xml";
        /// <summary>
        /// Returned by HelpContext along with the help file name below.
        /// </summary>
        int m_HelpContextID = 7350010;
        string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Returning null leaves the tool on the standard geoprocessing dialog instead of a custom
        /// one.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Export Package River"; }
        }

        /// <summary>
        /// Repairs and validates the four table parameters, collects the inputs, checks the schema
        /// against the configuration and writes the output file. Every failure adds a severity-2
        /// error to message and returns without throwing; exceptions are caught and reported the
        /// same way.
        /// </summary>
        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            try
            {
                // First pass without updating values (false, false); message i refers to parameter
                // i, so messages 0 to 3 match the four tables.
                IGPMessages internalValidation = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                bool bNeedInternalValidation = false;
                if (internalValidation.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    bNeedInternalValidation = true;


                //Handle all the input parameters which have changed value
                IGPParameter gpPara;
                IGPValue aValue;

                ApLayer apLayer;
                IGPValue gpValue;
                string outXmlNode = "";
                IGPMessage gpMessage;
                // A failing RIV parameter is replaced by the configured default. GetApLayer fills
                // outXmlNode, GPValueFromApLayer turns it into a GP value, and PackGPValue stores
                // that value in the parameter. Setting the flag forces a second validation.
                gpMessage = internalValidation.GetMessage(0);
                if (gpMessage.IsError())
                {
                    gpPara = (IGPParameter)paramvalues.get_Element(0);
                    aValue = m_GPUtilities.UnpackGPValue(gpPara);

                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RIV", ref outXmlNode);
                    gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(outXmlNode,
                                        apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpPara);
                    bNeedInternalValidation = true;
                }

                // Same repair for parameter 1 using the "CBFlags" tag.
                gpMessage = internalValidation.GetMessage(1);
                if (gpMessage.IsError())
                {
                    gpPara = (IGPParameter)paramvalues.get_Element(1);
                    aValue = m_GPUtilities.UnpackGPValue(gpPara);

                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref outXmlNode);
                    gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(outXmlNode,
                                        apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpPara);
                    bNeedInternalValidation = true;
                }

                // Same repair for parameter 2 using the "STRESSPERIODS" tag.
                gpMessage = internalValidation.GetMessage(2);
                if (gpMessage.IsError())
                {
                    gpPara = (IGPParameter)paramvalues.get_Element(2);
                    aValue = m_GPUtilities.UnpackGPValue(gpPara);

                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref outXmlNode);
                    gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(outXmlNode,
                                        apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpPara);
                    bNeedInternalValidation = true;
                }


                // Same repair for parameter 3 using the "DISVARS" tag.
                gpMessage = internalValidation.GetMessage(3);
                if (gpMessage.IsError())
                {
                    gpPara = (IGPParameter)paramvalues.get_Element(3);
                    aValue = m_GPUtilities.UnpackGPValue(gpPara);

                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref outXmlNode);
                    gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(outXmlNode,
                                        apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpPara);
                    bNeedInternalValidation = true;
                }

                // Re-validates only when something was repacked, so the checks below see the
                // repaired values rather than the first-pass messages.
                if (bNeedInternalValidation)
                    internalValidation = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                //Validation: detect non-expression errors and raise tool internal error
                bool bHasError = false;
                // Each of the four tables is checked before any return, so every bad table gets
                // its own error in one run.
                gpMessage = internalValidation.GetMessage(0);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_riv_table not defined properly");
                    bHasError = true;
                }
                gpMessage = internalValidation.GetMessage(1);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_cbflags_table not defined properly");
                    bHasError = true;
                }
                gpMessage = internalValidation.GetMessage(2);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_stressperiods_table not defined properly");
                    bHasError = true;
                }
                gpMessage = internalValidation.GetMessage(3);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_disvars_table not defined properly");
                    bHasError = true;
                }

                // Stops before any table is opened or any file is touched.
                if (bHasError) return;

                //Collect input parameters
                IGPValue gpValueRIV;
                IGPValue gpValueCB;
                IGPValue gpValueSP;
                IGPValue gpValueDISVars;
                // Each call opens the table at its parameter index and also outputs its GP value;
                // the GP values are later mapped to tags for schema resolution.
                ITable tableRIV = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out gpValueRIV);
                ITable tableCB = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out gpValueCB);
                ITable tableSP = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 2, out gpValueSP);
                ITable tableDISVars = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 3, out gpValueDISVars);

                gpPara = (IGPParameter)paramvalues.get_Element(4);
                aValue = m_GPUtilities.UnpackGPValue(gpPara);
                // Output path as text; DeleteExistingTextFile and the worker both use it.
                string out_file_name = aValue.GetAsText();


                gpPara = (IGPParameter)paramvalues.get_Element(5);
                // The aux field list and comments are read as text straight from the parameter
                // values; GetAuxFields parses the aux text, and the worker takes the comments
                // text.
                string sAuxFieldsList = gpPara.Value.GetAsText();

                gpPara = (IGPParameter)paramvalues.get_Element(6);
                string sCommentsList = gpPara.Value.GetAsText();

                #region METHOD #1 - XML-driven ApLayers, DllWorker
                // Maps each ApLayer TagName to the GP value of its table. Keys must equal the tags
                // used below, and Hashtable.Add throws on a repeated key, so each tag is added
                // once.
                Hashtable htTagNameToGPValue = new Hashtable();

                // Collects the expected schema of all four tables so the GP values can be resolved
                // against it in one call.
                ApLayers apLayers = new ApLayersClass();

                ApFields apFlds;
                ApField apFld;
                string message0 = "";

                // The RIV layer declares eight fields, all required. message0 is only a ref
                // scratch string for GetApField and Add.
                apLayer = new ApLayerClass();
                apLayer.TagName = "RIV";
                apLayer.ForInput = true;
                apFlds = apLayer.Fields;
                apFld = GWConfig.GWConfig.GetApField("IJK", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("SPID", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("STAGE", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("COND", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("RBOT", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("IFACE", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);

                apFld = GWConfig.GWConfig.GetApField("CONDFACT", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("SOURCEID", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                
                // message0 is set to the tag just before Add, so Add receives the tag name through
                // its ref argument.
                message0 = apLayer.TagName;
                apLayers.Add(ref apLayer, ref message0);
                htTagNameToGPValue.Add(apLayer.TagName, gpValueRIV);

                // In the CBFlags layer only IRIVCB is required; the other flag fields are
                // optional, and Execute later uses only the IRIVCB column.
                apLayer = new ApLayerClass();
                apLayer.TagName = "CBFlags";
                apLayer.ForInput = true;
                apFlds = apLayer.Fields;
                apFld = GWConfig.GWConfig.GetApField("IBCFCB", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("ILPFCB", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("IRIVCB", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("IWELCB", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("IDRNCB", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("IGHBCB", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("IRCHCB", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("IEVTCB", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                
                
                message0 = apLayer.TagName;
                apLayers.Add(ref apLayer, ref message0);
                htTagNameToGPValue.Add(apLayer.TagName, gpValueCB);


                // In the STRESSPERIODS layer the six fields from SPID to RIV_ITMP are required and
                // the rest are optional.
                apLayer = new ApLayerClass();
                apLayer.TagName = "STRESSPERIODS";
                apLayer.ForInput = true;
                apFlds = apLayer.Fields;
                apFld = GWConfig.GWConfig.GetApField("SPID", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("PERLEN", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("NSTP", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("TSMULT", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("SSORTR", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("RIV_ITMP", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("WEL_ITMP", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("DRN_ITMP", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);                
                apFld = GWConfig.GWConfig.GetApField("GHB_ITMP", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("CHD_ITMP", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);

                apFld = GWConfig.GWConfig.GetApField("RCH_INRECH", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("RCH_INIRCH", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("EVT_INSURF", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("EVT_INEVTR", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("EVT_INEXDP", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("EVT_INIEVT", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);


                message0 = apLayer.TagName;
                apLayers.Add(ref apLayer, ref message0);
                htTagNameToGPValue.Add(apLayer.TagName, gpValueSP);

                // In the DISVARS layer NLAY, NROW and NCOL are required and the other three are
                // optional.
                apLayer = new ApLayerClass();
                apLayer.TagName = "DISVARS";
                apLayer.ForInput = true;
                apFlds = apLayer.Fields;
                apFld = GWConfig.GWConfig.GetApField("NLAY", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("NROW", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("NCOL", ApFieldMustExist.apFMERequired, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("ITMUNI", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("LENUNI", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);
                apFld = GWConfig.GWConfig.GetApField("REFTIME", ApFieldMustExist.apFMEOptional, ref message0);
                apFlds.Add(ref apFld, ref message0);                
                
                message0 = apLayer.TagName;
                apLayers.Add(ref apLayer, ref message0);
                htTagNameToGPValue.Add(apLayer.TagName, gpValueDISVars);

                string sMessage = "";
                // Resolves every declared layer against its table's GP value through the
                // hashtable; a non-empty sMessage signals a problem and is reported verbatim
                // before any file is deleted.
                ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, htTagNameToGPValue, ref sMessage);
                if (sMessage.Length > 0)
                {
                    message.AddError(2, sMessage);
                    return;
                }

                // Removes an earlier output file; message is passed in, so no extra error is added
                // here on failure.
                if (!ExportUtils.DeleteExistingTextFile(envMgr, out_file_name, message))
                {
                    return;
                }

                int idx_ijk_nlay;
                int idx_ijk_nrow;
                int idx_ijk_ncol;
                // Column indices of NLAY, NROW and NCOL, with -1 meaning not found.
                SharedFeatures.GetDISVarsFieldIdx(apLayers, tableDISVars,
                                                    out idx_ijk_nlay, out idx_ijk_nrow, out idx_ijk_ncol);

                if (idx_ijk_nlay == -1 || idx_ijk_nrow == -1 || idx_ijk_ncol == -1)
                {
                    message.AddError(2, "Could not find DISVars table fields.");
                    return;
                }

                // The -1 defaults are replaced only when GetDISVarsValues succeeds.
                int numk = -1;
                int numi = -1;
                int numj = -1;

                // The outputs numk, numi and numj are listed in the same order as the layer, row
                // and column indices passed in; the worker later takes them in the order numi,
                // numj, numk.
                if (!SharedFeatures.GetDISVarsValues(tableDISVars,
                                                    idx_ijk_nlay, idx_ijk_nrow, idx_ijk_ncol,
                                                    out numk, out numi, out numj))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                int idx_lbc_ijk;
                int idx_lbc_spid;
                int idx_lbc_stage;
                int idx_lbc_cond;
                int idx_lbc_rbot;
                int idx_lbc_iface;
                int idx_lbc_condfact;
                int idx_lbc_srcid;
                // Resolves the eight RIV column indices, with -1 meaning not found.
                SharedFeatures.GetRIVFieldIdx(apLayers, tableRIV,
                        out idx_lbc_ijk, out idx_lbc_spid,
                        out idx_lbc_stage, out idx_lbc_cond, out idx_lbc_rbot,
                        out idx_lbc_iface, out idx_lbc_condfact, out idx_lbc_srcid);

                // Only the five columns the export uses are checked; IFACE, CONDFACT and SOURCEID
                // may be -1 because they are never passed on.
                if (idx_lbc_ijk == -1 || idx_lbc_spid == -1 ||
                    idx_lbc_stage == -1 || idx_lbc_cond == -1 || idx_lbc_rbot == -1)              
                {
                    message.AddError(2, "Could not find RIV table fields.");
                    return;
                }

                // The primary columns always go in the order STAGE, COND, RBOT, and nNumPrimary
                // must equal the array length because the worker receives both.
                int nNumPrimary = 3;
                int[] PrimaryFlds = new int[nNumPrimary];
                PrimaryFlds[0] = idx_lbc_stage;
                PrimaryFlds[1] = idx_lbc_cond;
                PrimaryFlds[2] = idx_lbc_rbot;

                int nNumAux = 0;
                // GetAuxFields maps the text list to RIV column indices and sets nNumAux by ref;
                // the count goes to the worker with the array.
                int[] AuxFlds = ExportUtils.GetAuxFields(tableRIV,
                                                sAuxFieldsList,
                                                ref nNumAux);

                int idx_cbf_ibcfcb;
                int idx_cbf_ilpfcb;
                int idx_cbf_irivcb;
                int idx_cbf_iwelcb;
                int idx_cbf_idrncb;
                int idx_cbf_ighbcb;
                int idx_cbf_ircncb;
                int idx_cbf_ievtcb;
                // All eight flag indices are resolved, but only IRIVCB is checked and exported.
                SharedFeatures.GetCBFlagsFieldIdx(apLayers, tableCB,
                    out idx_cbf_ibcfcb, out idx_cbf_ilpfcb, out idx_cbf_irivcb,
                    out idx_cbf_iwelcb, out idx_cbf_idrncb, out idx_cbf_ighbcb,
                    out idx_cbf_ircncb, out idx_cbf_ievtcb);

                if (idx_cbf_irivcb == -1)
                {
                    message.AddError(2, "Could not find CBFlags table fields.");
                    return;
                }


                // SP - ApLayer 
                int idx_spd_spid;
                // Twelve stress-period indices are resolved; only SPID and PERLEN are checked, and
                // only SPID goes to the worker.
                int idx_spd_perlen;
                int idx_spd_nstp;
                int idx_spd_tsmult;
                int idx_spd_sssstr;
                int idx_spd_itmp_riv;
                int idx_spd_itmp_wel;
                int idx_spd_itmp_drn;
                int idx_spd_itmp_ghb;
                int idx_spd_itmp_chd;
                int idx_spd_inrch;
                int idx_spd_inirch;

                SharedFeatures.GetStressPeriodsFieldIdx2(apLayers, tableSP,
                    out idx_spd_spid, out idx_spd_perlen, out idx_spd_nstp,
                    out idx_spd_tsmult, out idx_spd_sssstr, out idx_spd_itmp_riv,
                    out idx_spd_itmp_wel, out idx_spd_itmp_drn, out idx_spd_itmp_ghb,
                    out idx_spd_itmp_chd, out idx_spd_inrch, out idx_spd_inirch);

                if (idx_spd_spid == -1 || idx_spd_perlen == -1)
                {
                    message.AddError(2, "Could not find StressPeriods table fields.");
                    return;
                }

                // Hands over the tables as COM objects with their column indices; the grid sizes
                // go in the order numi, numj, numk.
                if (!fnExportListBc(out_file_name, sCommentsList, numi, numj, numk,
                                        tableRIV,
                                        idx_lbc_ijk, idx_lbc_spid,
                                        PrimaryFlds, nNumPrimary,
                                        AuxFlds, nNumAux,
                                        tableCB, idx_cbf_irivcb,
                                        tableSP, idx_spd_spid,
                                        message, trackcancel))
                {
                    message.AddError(2, "Could not write RIV file.");
                    return;
                }

                // Writes the configuration node back to the XML document. This runs only after a
                // successful export, never on an early return.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
                #endregion
            }
            catch (Exception ex)
            {
                // Any exception becomes a severity-2 error instead of leaving the tool.
                message.AddError(2, ex.Message);
            }
        }

        /// <summary>
        /// Builds the function name through the factory using "ExportPackageRiver", the same string
        /// that Name returns.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory pGPFunctionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)pGPFunctionFactory.GetFunctionName("ExportPackageRiver");
            }
        }

        /// <summary>
        /// No custom renderer for any parameter.
        /// </summary>
        public object GetRenderer(ESRI.ArcGIS.Geoprocessing.IGPParameter pParam)
        {
            return null;
        }

        /// <summary>
        /// Returns the fixed help context ID paired with HelpFile.
        /// </summary>
        public int HelpContext
        {
            get { return m_HelpContextID; }
        }

        public string HelpFile
        {
            get { return m_szHelpFile; }
        }

        /// <summary>
        /// No licence check; the tool is always reported as licensed.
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
            get { return "ExportPackageRiver"; }
        }


        /// <summary>
        /// Builds the seven parameters and, as a side effect, resets the shared configuration state
        /// that Validate and Execute depend on. Returns null if any of the four configured layers
        /// is missing or an exception occurs.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    // Environment values may be null or empty; the checks below supply the XML
                    // fallback and an empty project name.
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

                    // A new manager replaces any earlier one, so each read reloads the XML
                    // document from m_ahdName.
                    m_apProgMgr = new ApProgWorkMgrClass();
                    // The returned node name is stored for every later lookup and for the save in
                    // Execute.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);


                    IArray parameters = new ArrayClass();

                    //Parameter 0 - tableRIV
                    IGPParameterEdit p0;
                    // Receives the XML node text from each GetApLayer call; the value is
                    // overwritten per table and not used afterwards.
                    string sTableType = "";
                    ApLayer apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RIV", ref sTableType);
                    // A missing RIV configuration stops the whole build, so the tool gets no
                    // parameters.
                    if (apLayer == null) return null;
                    p0 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_riv_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    p0.DisplayName = "Input RIV Table";
                    // Categories only group parameters in the dialog; the order of Add calls fixes
                    // the indices that Execute reads.
                    p0.Category = "List-Based Stress Packages";
                    parameters.Add(p0);

                    // Parameter 1 - cell-by-cell output
                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref sTableType);
                    // Same null check for the CBFlags configuration.
                    if (apLayer == null) return null;
                    p0 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_cbflags_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    p0.DisplayName = "Input CBFlags Table";
                    p0.Category = "Output Control";
                    parameters.Add(p0);

                    //Parameter 2 - table stress periods
                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref sTableType);
                    // Same null check for the StressPeriods configuration.
                    if (apLayer == null) return null;
                    p0 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_stressperiods_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    p0.DisplayName = "Input StressPeriods Table";
                    p0.Category = "Discretization (DIS)";
                    parameters.Add(p0);

                    //Parameter 3 - table dis vars
                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref sTableType);
                    // Same null check for the DISVars configuration.
                    if (apLayer == null) return null;
                    p0 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_disvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    p0.DisplayName = "Input DISVars Table";
                    p0.Category = "Discretization (DIS)";
                    parameters.Add(p0);

                    //Parameter 4 - Output RIV Package file
                    p0 = new GPParameterClass() as IGPParameterEdit;
                    // The output file parameter at index 4 uses a file data type and value with
                    // output direction.
                    p0.DataType = new DEFileTypeClass() as IGPDataType;
                    p0.Value = new DEFileClass() as IGPValue;
                    p0.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    p0.DisplayName = "Output RIV Package file";
                    p0.Name = "out_riv_file";
                    p0.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    // After this Add, the helper call below appends the auxiliary field list as
                    // index 5, bound by name to "in_riv_table".
                    parameters.Add(p0);

                    //Parameter 5 - aux list control  for quick access
                    ArcHydroGW.Utilities.GPUtils.AddParameterFieldsListControl(p0, parameters, "River Package Table Auxiliary Fields", "package_aux_fields", "in_riv_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, null, -1);

                    //Parameter 6 - comments
                    IGPValueTableType gpCommentsValueTableType = new GPValueTableTypeClass();
                    // Comments form a value table with one string column named "Comments" of width
                    // 100; Execute reads the whole table as text from index 6.
                    IGPValueTable gpCommentsValueTable = new GPValueTableClass();
                    IGPDataType varCommentType = new GPStringTypeClass();
                    gpCommentsValueTableType.AddDataType(varCommentType, "Comments", 100, null);
                    gpCommentsValueTable.AddDataType(varCommentType);

                    p0 = new GPParameterClass() as IGPParameterEdit;
                    p0.DataType = gpCommentsValueTableType as IGPDataType;
                    p0.Value = gpCommentsValueTable as IGPValue;
                    p0.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    p0.DisplayName = "Comments";
                    p0.Name = "comments";
                    p0.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    p0.Category = "Comments";

                    // This is the seventh Add, giving index 6, which Execute reads as the
                    // comments.
                    parameters.Add(p0);

                    return parameters;
                }
                catch (Exception)
                {
                }
                return null;
            }
        }

        /// <summary>
        /// Builds m_Parameters on first use, validates with the caller's updateValues flag, and
        /// applies the same per-table default repair as Execute. Returns the messages, or null if
        /// an exception occurs.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            try
            {
                //Rebuild tool parameter info to find out if the tool dialog
                //is presenting the up-to-date values
                if (m_Parameters == null)
                    m_Parameters = ((IGPFunction)this).ParameterInfo;

                // Unlike Execute, this passes updateValues through and sets the fourth flag to
                // true.
                IGPMessages internalValidation = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                //Handle all the input parameters which have changed value
                IGPParameter gpPara;
                IGPValue aValue;

                ApLayer apLayer;
                IGPValue gpValue;
                string outXmlNode = "";

                bool bNeedInternalValidation = false;
                IGPMessage gpMessage;
                // Messages 0 to 3 line up with the four table parameters; each failing one is
                // replaced by its configured default, as in Execute.
                gpMessage = internalValidation.GetMessage(0);
                if (gpMessage.IsError())
                {
                    gpPara = (IGPParameter)paramvalues.get_Element(0);
                    aValue = m_GPUtilities.UnpackGPValue(gpPara);

                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RIV", ref outXmlNode);
                    gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(outXmlNode,
                                        apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpPara);
                    bNeedInternalValidation = true;
                }

                gpMessage = internalValidation.GetMessage(1);
                if (gpMessage.IsError())
                {
                    gpPara = (IGPParameter)paramvalues.get_Element(1);
                    aValue = m_GPUtilities.UnpackGPValue(gpPara);

                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref outXmlNode);
                    gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(outXmlNode,
                                        apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpPara);
                    bNeedInternalValidation = true;
                }

                gpMessage = internalValidation.GetMessage(2);
                if (gpMessage.IsError())
                {
                    gpPara = (IGPParameter)paramvalues.get_Element(2);
                    aValue = m_GPUtilities.UnpackGPValue(gpPara);

                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref outXmlNode);
                    gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(outXmlNode,
                                        apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpPara);
                    bNeedInternalValidation = true;
                }


                gpMessage = internalValidation.GetMessage(3);
                if (gpMessage.IsError())
                {
                    gpPara = (IGPParameter)paramvalues.get_Element(3);
                    aValue = m_GPUtilities.UnpackGPValue(gpPara);

                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref outXmlNode);
                    gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(outXmlNode,
                                        apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue, gpPara);
                    bNeedInternalValidation = true;
                }

                // A second validation reflects the repacked values in the messages returned to the
                // dialog.
                if (bNeedInternalValidation)
                    internalValidation = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                // The messages returned come from the second validation whenever any table was
                // repaired.
                return internalValidation;
            }
            catch (Exception)
            {
            }
            // Reached only after an exception, so callers get null instead of messages.
            return null;
        }

        #endregion

    }
}
