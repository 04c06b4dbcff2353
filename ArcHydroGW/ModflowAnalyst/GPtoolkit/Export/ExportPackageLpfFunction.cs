/*
 * Writes a Layer-Property Flow (LPF) package text file from seven input tables. Any table
 * parameter that is missing or fails validation is refilled from the project's XML configuration.
 * ParameterInfo loads that configuration into m_apProgMgr and m_configNodeName and builds nine
 * parameters in a fixed order. Validate stores those parameters in m_Parameters and refills bad
 * table parameters. Execute repeats the refill, resolves each table's configured field names into
 * column indexes, reads the scalar values and passes everything to fnExportPackageLPF. Execute
 * uses state that only ParameterInfo and Validate set, and it saves the configuration node back to
 * the XML document only after the writer succeeds.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geodatabase;


namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
	#region class definition constants
	// The GUID and ProgId register this class as a COM component. ClassInterfaceType.None means
	// COM clients reach it only through the interfaces it implements, here IGPFunction.
	[Guid("9ff07d9a-ba4d-42d0-bba1-ec63b7e1051d")]
    [ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportLpfPackageFunction")]
	#endregion
    public class ExportPackageLpfFunction: IGPFunction 
    {
        #region DLL_Constants
        /// <summary>
        /// Native writer for the LPF file. Argument order and types must match the exported C
        /// function exactly, since Cdecl marshalling gives no name checking; each table goes across
        /// as a COM IUnknown and each idx_ argument is a field index in that table, so every index
        /// must be a valid column (not -1) before the call.
        /// </summary>
        private static bool fnExportPackageLPF(string szFilename,
                                                        string szComments,
                                                        int numi, //DIS
                                                        int numj, //DIS
                                                        int numk, //DIS
                                                        int nILPFCB,//CB Flags
                                                        double dHDRY, //LPF Vars
                                                        [MarshalAs(UnmanagedType.IUnknown)]object a_DISLayers,
                                                        int idx_dsl_layers, 
                                                        int idx_dsl_laycbd,
                                                        [MarshalAs(UnmanagedType.IUnknown)]object a_StressPeriods,
                                                        int idx_spd_ssortr,
                                                        [MarshalAs(UnmanagedType.IUnknown)]object a_LPFLayers,
                                                        int idx_lpl_layer,
                                                        int idx_lpl_laytyp,
                                                        int idx_lpl_layavg,
                                                        int idx_lpl_chani,
                                                        int idx_lpl_layvka,
                                                        int idx_lpl_laywet,
                                                        int idx_lpl_am_hk, 
                                                        int idx_lpl_am_hani,
                                                        int idx_lpl_am_vka,
                                                        int idx_lpl_am_ss,
                                                        int idx_lpl_am_sy,
                                                        int idx_lpl_am_wetdry,
                                                        int idx_lpl_am_vkcb,
                                                        [MarshalAs(UnmanagedType.IUnknown)]object a_LPFProperties, 
                                                        int idx_lpp_ijk,
                                                        int idx_lpp_hk,
                                                        int idx_lpp_hani,
                                                        int idx_lpp_vka,
                                                        int idx_lpp_ss,
                                                        int idx_lpp_sy,
                                                        int idx_lpp_wetdry,
                                                        int idx_lpp_vkcb,
                                                        [MarshalAs(UnmanagedType.IUnknown)]object a_LPFVars,
                                                        int idx_lpv_wetfct,
                                                        int idx_lpv_iwetit,
                                                        int idx_lpv_ihdwet,
                                                        [MarshalAs(UnmanagedType.IUnknown)]object a_TrackCancel,
                                                        [MarshalAs(UnmanagedType.IUnknown)]object a_Message) =>
            AHGW_Worker.Worker.fnExportPackageLPF(szFilename, szComments, numi, numj, numk, nILPFCB, dHDRY, a_DISLayers, idx_dsl_layers, idx_dsl_laycbd, a_StressPeriods, idx_spd_ssortr, a_LPFLayers, idx_lpl_layer, idx_lpl_laytyp, idx_lpl_layavg, idx_lpl_chani, idx_lpl_layvka, idx_lpl_laywet, idx_lpl_am_hk, idx_lpl_am_hani, idx_lpl_am_vka, idx_lpl_am_ss, idx_lpl_am_sy, idx_lpl_am_wetdry, idx_lpl_am_vkcb, a_LPFProperties, idx_lpp_ijk, idx_lpp_hk, idx_lpp_hani, idx_lpp_vka, idx_lpp_ss, idx_lpp_sy, idx_lpp_wetdry, idx_lpp_vkcb, a_LPFVars, idx_lpv_wetfct, idx_lpv_iwetit, idx_lpv_ihdwet, a_TrackCancel, a_Message);
        #endregion

        #region Private Managment Members

        /// <summary>
        /// Returned unchanged by MetadataFile.
        /// </summary>
        private string m_metadatafile = "ExportPackageLpf.xml";
        /// <summary>
        /// Holds the parameter definitions. It is assigned only in Validate, from ParameterInfo,
        /// and is used as the template for every InternalValidate call in both Validate and
        /// Execute. While it is null, Validate rebuilds it on its next call.
        /// </summary>
        private IArray m_Parameters;

        /// <summary>
        /// Returned unchanged by HelpContext, together with the help file named on the next line.
        /// </summary>
        private int m_HelpContextID = 7350009;
        private string m_szHelpFile = "ArcHydroGW.chm";
        /// <summary>
        /// Shared helper for validating parameters and for packing and unpacking their GP values;
        /// it is created once in the constructor.
        /// </summary>
        private IGPUtilities m_GPUtilities;
        /// <summary>
        /// Used only in ParameterInfo, to read the two environment values that name the
        /// configuration document and the project.
        /// </summary>
        private Geoprocessor m_gp;
        /// <summary>
        /// Path of the XML configuration document. It comes from the environment or from the
        /// default file, is passed by ref to LoadXml, and is passed again when Execute saves the
        /// node.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name passed to every GetApLayer call; when the environment value is unset it is
        /// the empty string rather than null.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Configuration manager that every lookup in Validate and Execute goes through.
        /// ParameterInfo replaces it with a freshly loaded one on each call.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml. It selects the configuration node for every lookup, and
        /// Execute saves that same node at the end.
        /// </summary>
        private string m_configNodeName;

        #endregion

        /// <summary>
        /// Only the helper objects are created here. The configuration is not loaded until
        /// ParameterInfo runs, so the m_ fields that depend on it stay null until then.
        /// </summary>
        public ExportPackageLpfFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
        }

        //adds the given fields with the given existence flag to a layer's field collection
        private static void AddLayerFields(ApFramework9.ApFields aFields, string[] fieldTags, short mustExist)
        {
            // Fields are added in the order the tags appear in the array, and each tag doubles as
            // the field's key in the collection.
            foreach (string fieldTag in fieldTags)
            {
                // A foreach iteration variable cannot be passed by ref, so the tag is copied into
                // a local before aFields.Add.
                string szTag = fieldTag;
                // A new ApField is created for every tag, so no two entries in the collection
                // share a field object.
                ApFramework9.ApField aField = new ApFramework9.ApFieldClass();
                aField.TagName = szTag;
                aField.MustExist = mustExist;
                // Add takes both the field and its key by ref, which is why both are locals.
                aFields.Add(ref aField, ref szTag);
            }
        }

        #region IGPFunction Members

        /// <summary>
        /// Returning null names no custom dialog class for this tool.
        /// </summary>
        public UID DialogCLSID
        {
            get { return null; }
        }

        /// <summary>
        /// The tool's display name, as distinct from the identifier returned by Name.
        /// </summary>
        public string DisplayName
        {
            get { return "Export Package LPF"; }
        }

        /// <summary>
        /// Execute runs in stages and returns at the first stage that fails, after adding an error.
        /// The stages are: refill bad table parameters, recheck all seven tables, collect the
        /// tables and paths, resolve configured fields, delete any old output, check column
        /// indexes, read HDRY, ILPFCB and the grid sizes, and then call the writer. m_Parameters
        /// must already be set by Validate, because both InternalValidate calls here use it.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            //Do some param value checking here - if something wasn't set that needed to be set, set it...
            //update the parameters as needed by populating them from the workspace...
            try
            {
                // First validation pass: only to find which of the seven table parameters (indexes
                // 0 to 6) are in error, so they can be refilled from the project configuration
                // before the real check.
                IGPMessages Params_msgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                // Example: if only message 3 is an error on the first pass, the CBFlags block
                // refills parameter 3, this flag stays true, and InternalValidate runs a second
                // time before the final checks.
                bool bUpdatedParams = false;
                // Any error anywhere forces a second validation, even if none of the first seven
                // parameters is refilled below.
                if (Params_msgs.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    bUpdatedParams = true;
                }

                //LPFVARS										
                IGPParameter pParam;	
                IGPValue pGPValue;
                ApFramework9.ApLayer aLayer;
                // Passed by ref to GetApLayer, which fills it with the configured table name
                // before GPValueFromApLayer reads it.
                string szLayer = "";
                IGPValue pUpdatedVal;
                // Messages are read by position, so message i must match parameter i; this relies
                // on the parameter order built in ParameterInfo.
                IGPMessage pTmpMsg = Params_msgs.GetMessage(0);	
                // An error on message 0 means the LPFVars table parameter is empty or invalid.
                // Instead of stopping the run, the parameter is rebuilt from the configured
                // LPFVARS layer.
                if (pTmpMsg.IsError() == true)	
                {	
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(0);	
                    pGPValue = m_GPUtilities.UnpackGPValue(pParam);		
                    // The configuration lookup writes the configured table name into szLayer; the
                    // same variable is reused by every block below and is overwritten each time.
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFVARS", ref szLayer);
                    // Builds an input-direction GP value that points at the configured table,
                    // using the name that the previous call placed in szLayer.
                    pUpdatedVal = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);	
                    // Writes the new value back into the parameter object held in paramvalues. The
                    // revalidation and GetParamTableAndGPValue then read the configured table
                    // instead of the user's entry.
                    m_GPUtilities.PackGPValue(pUpdatedVal, pParam);	
                    bUpdatedParams = true;
                }

                //LPFLAYERS										
                pTmpMsg = Params_msgs.GetMessage(1);
                // The same refill for index 1. It uses the LPFLAYERS tag, which is also the tag
                // ParameterInfo used to build this parameter.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(1);
                    pGPValue = m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFLAYERS", ref szLayer);
                    pUpdatedVal = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pUpdatedVal, pParam);
                    bUpdatedParams = true;
                }

                //LPFPROPERTIES										
                pTmpMsg = Params_msgs.GetMessage(2);
                // Refill for index 2, keyed by the LPFPROPERTIES tag.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(2);
                    pGPValue = m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFPROPERTIES", ref szLayer);
                    pUpdatedVal = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pUpdatedVal, pParam);
                    bUpdatedParams = true;
                }

                //CB Flags
                pTmpMsg = Params_msgs.GetMessage(3);
                // CBFlags is the only tag written in mixed case. ParameterInfo, Validate and the
                // field list further down all spell it the same way.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(3);
                    pGPValue = m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref szLayer);
                    pUpdatedVal = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pUpdatedVal, pParam);
                    bUpdatedParams = true;
                }

                //DISVARS
                pTmpMsg = Params_msgs.GetMessage(4);
                // Refill for index 4. This DISVARS table later supplies the three grid dimensions
                // that are passed to the writer.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(4);
                    pGPValue = m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref szLayer);
                    pUpdatedVal = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pUpdatedVal, pParam);
                    bUpdatedParams = true;
                }

                //DISLAYERS
                pTmpMsg = Params_msgs.GetMessage(5);
                // Refill for index 5. The DISLAYERS table later supplies the LAYER and LAYCBD
                // column indexes.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(5);
                    pGPValue = m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref szLayer);
                    pUpdatedVal = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pUpdatedVal, pParam);
                    bUpdatedParams = true;
                }

                //STRESSPERIODS
                pTmpMsg = Params_msgs.GetMessage(6);
                // Refill for index 6, the last table. The output file at index 7 and the comments
                // at index 8 are never refilled.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(6);
                    pGPValue = m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref szLayer);
                    pUpdatedVal = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pUpdatedVal, pParam);
                    bUpdatedParams = true;
                }

                //after updating the params - Validate them again!
                if (bUpdatedParams == true)
                {
                    // Revalidate so the checks below see the refilled values rather than the stale
                    // first-pass messages.
                    Params_msgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                //check the parameters now...
                bool bIsParamsError = false;

                // If bUpdatedParams stayed false, the first pass had no error at all, so none of
                // these checks can fire. Otherwise they read the second-pass messages.
                pTmpMsg = Params_msgs.GetMessage(0);
                if (pTmpMsg.IsError() == true)
                {
                    // Every error in this tool is added with code 2. The text names the parameter
                    // so the user knows which table to fix.
                    message.AddError(2, "in_lpfvars_table not defined properly");
                    bIsParamsError = true;
                }
                pTmpMsg = Params_msgs.GetMessage(1);
                if (pTmpMsg.IsError() == true)
                {
                    message.AddError(2, "in_lpflayers_table not defined properly");
                    bIsParamsError = true;
                }
                pTmpMsg = Params_msgs.GetMessage(2);
                if (pTmpMsg.IsError() == true)
                {
                    message.AddError(2, "in_lpfproperties_table not defined properly");
                    bIsParamsError = true;
                }
                pTmpMsg = Params_msgs.GetMessage(3);
                if (pTmpMsg.IsError() == true)
                {
                    message.AddError(2, "in_cbflags_table not defined properly");
                    bIsParamsError = true;
                }
                pTmpMsg = Params_msgs.GetMessage(4);
                if (pTmpMsg.IsError() == true)
                {
                    message.AddError(2, "in_disavrs_table not defined properly");
                    bIsParamsError = true;
                }
                pTmpMsg = Params_msgs.GetMessage(5);
                if (pTmpMsg.IsError() == true)
                {
                    message.AddError(2, "in_dislayers_table not defined properly");
                    bIsParamsError = true;
                }
                pTmpMsg = Params_msgs.GetMessage(6);
                if (pTmpMsg.IsError() == true)
                {
                    message.AddError(2, "in_stressperiods_table not defined properly");
                    bIsParamsError = true;
                }
                // Reports every bad table before stopping, so the user sees all of them in one
                // run.
                if (bIsParamsError == true) return;

                //lets get the data...
                IGPValue ipgvLpfVars, ipgvLpfLayers, ipgvLpfProperties, ipgvCBFlags, ipgvDisvars, ipgvDisLayers, ipgvStressPeriods;
                // Indexes 0 to 6 follow the order in ParameterInfo. Each call returns the opened
                // table and, through the out argument, the GP value that aHash later stores under
                // the table's tag.
                ITable ipLpfVarsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out ipgvLpfVars);
                ITable ipLpfLayersTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out ipgvLpfLayers);
                ITable ipLpfPropTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 2, out ipgvLpfProperties);
                ITable ipCBFlagsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 3, out ipgvCBFlags);
                ITable ipDISVarsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 4, out ipgvDisvars);
                ITable ipDISLayersTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 5, out ipgvDisLayers);
                ITable ipStressPeriodsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 6, out ipgvStressPeriods);

                //out file name
                pParam = (IGPParameter)paramvalues.get_Element(7);
                // The output path is read as text from the unpacked file value. The file itself is
                // not touched until the configuration fields have been resolved.
                pGPValue = m_GPUtilities.UnpackGPValue(pParam);
                string szOutputFile = pGPValue.GetAsText();

                //comments
                pParam = (IGPParameter)paramvalues.get_Element(8);
                // The comments parameter is optional, so its value is read directly instead of
                // being unpacked like the required parameters.
                pUpdatedVal = pParam.Value;
                // The text of the comments value table, as returned by GetAsText, is handed to the
                // writer unchanged.
                string szComments = pUpdatedVal.GetAsText();

                #region Read the values and get the required layers
                // Maps each layer tag to the GP value the user supplied, so the configuration can
                // be matched to the chosen tables by tag.
                System.Collections.Hashtable aHash = new System.Collections.Hashtable();
                // Receives one ApLayer per table, each with the field tags it needs. The same
                // collection is passed to GetApLayersByGPValueCollection and then to every field
                // index lookup below.
                ApFramework9.ApLayers aLayers = new ApFramework9.ApLayersClass();

                //LPF VARS
                string tmpTagName = "";
                // Each table gets a new ApLayer, and ForInput marks it as an input table.
                aLayer = new ApFramework9.ApLayerClass();
                aLayer.TagName = "LPFVARS";
                aLayer.ForInput = true;
                // The last argument is the MustExist flag: 1 is used for fields this export passes
                // to the writer, 3 for fields other tools use.
                AddLayerFields(aLayer.Fields, new string[] { "HDRY", "WETFCT", "IWETIT", "IHDWET" }, 1);
                // Add takes its key by ref, so the tag is copied into a local first. The same tag
                // is then the key in both aLayers and aHash.
                tmpTagName = aLayer.TagName;
                aLayers.Add(ref aLayer, ref tmpTagName);
                // The hash key must equal the layer tag exactly; a duplicate tag would make
                // Hashtable.Add throw, which the catch below reports as an error.
                aHash.Add(aLayer.TagName, ipgvLpfVars);
                //LPF LAYERS
                aLayer = new ApFramework9.ApLayerClass();
                // Lists all thirteen LPFLayers tags. They are in the same order as the out
                // arguments of GetLPFLayersFieldIdx, and each one becomes an index passed to the
                // writer.
                aLayer.TagName = "LPFLAYERS";
                aLayer.ForInput = true;
                AddLayerFields(aLayer.Fields, new string[] { "LAYER", "LAYTYP", "LAYAVG", "CHANI", "LAYVKA", "LAYWET", "AM_HK",
                                                             "AM_HANI", "AM_VKA", "AM_SS", "AM_SY", "AM_WETDRY", "AM_VKCB" }, 1);
                tmpTagName = aLayer.TagName;
                aLayers.Add(ref aLayer, ref tmpTagName);
                aHash.Add(aLayer.TagName, ipgvLpfLayers);
                //LPF PROPERTIES
                aLayer = new ApFramework9.ApLayerClass();
                // The eight LPFProperties tags map one to one onto the eight lpp_ indexes given to
                // the writer, IJK first.
                aLayer.TagName = "LPFPROPERTIES";
                aLayer.ForInput = true;
                AddLayerFields(aLayer.Fields, new string[] { "IJK", "HK", "HANI", "VKA", "SS", "SY", "WETDRY", "VKCB" }, 1);
                tmpTagName = aLayer.TagName;
                aLayers.Add(ref aLayer, ref tmpTagName);
                aHash.Add(aLayer.TagName, ipgvLpfProperties);
                //CB Flags
                aLayer = new ApFramework9.ApLayerClass();
                // This mixed-case tag is also the key stored in aHash for ipgvCBFlags.
                aLayer.TagName = "CBFlags";
                aLayer.ForInput = true;
                // Only ILPFCB is required here; the other budget flags are registered with flag 3
                // because only the LPF flag is written to this file.
                AddLayerFields(aLayer.Fields, new string[] { "IBCFCB" }, 3);
                AddLayerFields(aLayer.Fields, new string[] { "ILPFCB" }, 1);
                AddLayerFields(aLayer.Fields, new string[] { "IRIVCB", "IWELCB", "IDRNCB", "IGHBCB", "IRCHCB", "IEVTCB" }, 3);
                tmpTagName = aLayer.TagName;
                aLayers.Add(ref aLayer, ref tmpTagName);
                aHash.Add(aLayer.TagName, ipgvCBFlags);
                ////DIS Vars
                aLayer = new ApFramework9.ApLayerClass();
                aLayer.TagName = "DISVARS";
                aLayer.ForInput = true;
                // NLAY, NROW and NCOL are required here. The time and length unit fields on the
                // next call are only registered with flag 3.
                AddLayerFields(aLayer.Fields, new string[] { "NLAY", "NROW", "NCOL" }, 1);
                AddLayerFields(aLayer.Fields, new string[] { "ITMUNI", "LENUNI", "REFTIME" }, 3);
                tmpTagName = aLayer.TagName;
                aLayers.Add(ref aLayer, ref tmpTagName);
                aHash.Add(aLayer.TagName, ipgvDisvars);
                //DIS Layers
                aLayer = new ApFramework9.ApLayerClass();
                aLayer.TagName = "DISLAYERS";
                aLayer.ForInput = true;
                // DISLAYERS requires five fields, including the three elevation fields. All five
                // indexes are checked later, even though only LAYER and LAYCBD reach the writer.
                AddLayerFields(aLayer.Fields, new string[] { "LAYER", "LAYCBD", "AM_TOPELEV", "AM_BOTMELEV", "AM_BOTMELEVCBD" }, 1);
                tmpTagName = aLayer.TagName;
                aLayers.Add(ref aLayer, ref tmpTagName);
                aHash.Add(aLayer.TagName, ipgvDisLayers);
                //StressPerioids
                aLayer = new ApFramework9.ApLayerClass();
                aLayer.TagName = "STRESSPERIODS";
                aLayer.ForInput = true;
                // StressPeriods requires five fields, yet only the SSORTR index is checked and
                // passed on.
                AddLayerFields(aLayer.Fields, new string[] { "SPID", "PERLEN", "NSTP", "TSMULT", "SSORTR" }, 1);
                AddLayerFields(aLayer.Fields, new string[] { "RIV_ITMP", "WEL_ITMP", "DRN_ITMP", "GHB_ITMP", "CHD_ITMP",
                                                             "RCH_INRECH", "RCH_INIRCH", "EVT_INSURF", "EVT_INEVTR",
                                                             "EVT_INEXDP", "EVT_INIEVT" }, 3);
                tmpTagName = aLayer.TagName;
                aLayers.Add(ref aLayer, ref tmpTagName);
                aHash.Add(aLayer.TagName, ipgvStressPeriods);

                string szErrorField = "";
                // On failure this fills szErrorField with a message naming the problem; an empty
                // string means every required field was found.
                ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                                                                                                aLayers, aHash, ref szErrorField);
                // Any non-empty text stops the run before the output file is deleted, so a
                // configuration problem leaves an existing file untouched.
                if (szErrorField.Length > 0)
                {
                    message.AddError(2, szErrorField);
                    return;
                }
                #endregion

                //delete the text file if it exists already and the geoprocessing environment permits the overwrite							
                if (ExportUtils.DeleteExistingTextFile(envMgr, szOutputFile, message) == false) return;

                #region get layers' field indexes

                //DIS Layers table
                int lay_layer_idx, lay_laycbd_idx, lay_toplayelev_idx, lay_botlayelev_idx, lay_botlayelev_cbd_idx;
                // Each lookup takes aLayers together with the opened table. Every out value is
                // either a column index in that table or -1.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISLayersFieldIdx(aLayers, ipDISLayersTable,
                                                                        out lay_layer_idx, out lay_laycbd_idx, out lay_toplayelev_idx,
                                                                        out lay_botlayelev_idx, out lay_botlayelev_cbd_idx);
                // Every lookup below treats -1 as a field that was not found, and the native call
                // would misread a -1 column.
                if (lay_layer_idx == -1 || lay_laycbd_idx == -1 || lay_toplayelev_idx == -1 || lay_botlayelev_idx == -1 ||
                    lay_botlayelev_cbd_idx == -1)
                {
                    // This and each later index failure is reached after the old output file may
                    // already have been deleted. In that case the run ends with no output file.
                    message.AddError(2, "Could not find DISLayers table fields.");
                    return;
                }

                //LPF Layers table
                int lpl_layer_idx, lpl_laytyp_idx, lpl_layavg_idx, lpl_chani_idx, lpl_layvka_idx, lpl_laywet_idx, lpl_am_hk_idx,
                    lpl_am_hani_idx, lpl_am_vka_idx, lpl_am_ss_idx, lpl_am_sy_idx, lpl_am_wetdry_idx, lpl_am_vkcb_idx;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetLPFLayersFieldIdx(aLayers, ipLpfLayersTable,
                                                                        out lpl_layer_idx, out lpl_laytyp_idx, out lpl_layavg_idx, out lpl_chani_idx,
                                                                        out lpl_layvka_idx, out lpl_laywet_idx, out lpl_am_hk_idx, out lpl_am_hani_idx,
                                                                        out lpl_am_vka_idx, out lpl_am_ss_idx, out lpl_am_sy_idx, out lpl_am_wetdry_idx,
                                                                        out lpl_am_vkcb_idx);
                // All thirteen LPFLayers indexes must be found, because each one is passed to the
                // writer.
                if (lpl_layer_idx == -1 || lpl_laytyp_idx == -1 || lpl_layavg_idx == -1 || lpl_chani_idx == -1 ||
                    lpl_layvka_idx == -1 || lpl_laywet_idx == -1 || lpl_am_hk_idx == -1 || lpl_am_hani_idx == -1 ||
                    lpl_am_vka_idx == -1 || lpl_am_ss_idx == -1 || lpl_am_sy_idx == -1 || lpl_am_wetdry_idx == -1 ||
                    lpl_am_vkcb_idx == -1)
                {
                    message.AddError(2, "Could not find LPFLayers table fields.");
                    return;
                }

                //LPF PROPERTIES
                int lpp_ijk_idx, lpp_hk_idx, lpp_hani_idx, lpp_vka_idx, lpp_ss_idx, lpp_sy_idx, lpp_wetdry_idx, lpp_vkcb_idx;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetLPFPropertiesFieldIdx(aLayers, ipLpfPropTable,
                                                                        out lpp_ijk_idx, out lpp_hk_idx, out lpp_hani_idx, out lpp_vka_idx,
                                                                        out lpp_ss_idx, out lpp_sy_idx, out lpp_wetdry_idx, out lpp_vkcb_idx);
                // All eight LPFProperties indexes are required, because each one is passed to the
                // writer.
                if (lpp_ijk_idx == -1 || lpp_hk_idx == -1 || lpp_hani_idx == -1 || lpp_vka_idx == -1 ||
                    lpp_ss_idx == -1 || lpp_sy_idx == -1 || lpp_wetdry_idx == -1 || lpp_vkcb_idx == -1)
                {
                    message.AddError(2, "Could not find LPFProperties table fields.");
                    return;
                }

                //LPFVARS
                int lpv_hdry_idx, lpv_wetfct_idx, lpv_iwetit_idx, lpv_ihdwet_idx;
                // The HDRY index is checked with the other three, although HDRY reaches the writer
                // as a value read just below rather than as an index.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetLPFVarsFieldIdx(aLayers, ipLpfVarsTable,
                                                                        out lpv_hdry_idx, out lpv_wetfct_idx, out lpv_iwetit_idx, out lpv_ihdwet_idx);
                if (lpv_hdry_idx == -1 || lpv_wetfct_idx == -1 || lpv_iwetit_idx == -1 || lpv_ihdwet_idx == -1)
                {
                    message.AddError(2, "Could not find LPFVars table fields.");
                    return;
                }
                // Passed to the writer as dHDRY, separately from the WETFCT, IWETIT and IHDWET
                // indexes.
                double dHDRY = 0;
                // Reads HDRY from a single row of the LPFVars table; if the read finds nothing
                // dHDRY stays 0.
                ArcHydroGW.Utilities.GPUtils.QuerySingleField(ipLpfVarsTable, lpv_hdry_idx, ref dHDRY);

                //CB Flags
                int IBCFCB_idx, ILPFCB_idx, IRIVCB_idx, IWELCB_idx, IDRNCB_idx, IGHBCB_idx, IRCHCB_idx, IEVTCB_idx;
                // Fills all eight flag indexes. Only the ILPFCB index is used afterwards.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetCBFlagsFieldIdx(aLayers, ipCBFlagsTable,
                                                                        out IBCFCB_idx, out ILPFCB_idx, out IRIVCB_idx, out IWELCB_idx, out IDRNCB_idx,
                                                                        out IGHBCB_idx, out IRCHCB_idx, out IEVTCB_idx);
                // Only the LPF budget flag is required; the other CB indexes may be -1 and are not
                // passed on.
                if (ILPFCB_idx == -1)
                {
                    message.AddError(2, "Could not find CBFlags table fields.");
                    return;
                }
                // Read as an int from the CBFlags table and passed to the writer as nILPFCB.
                int ILPFCB = 0;
                // ILPFCB stays 0 if the single row cannot be read.
                ArcHydroGW.Utilities.GPUtils.QuerySingleField(ipCBFlagsTable, ILPFCB_idx, ref ILPFCB);

                //DIS Vars
                int numi_idx, numj_idx, numk_idx;
                // The out arguments come back in the order numk, numi, numj, not i, j, k.
                // GetDISVarsValues uses the same order, so the two calls must be changed together.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsFieldIdx(aLayers, ipDISVarsTable,
                                                                        out numk_idx, out numi_idx, out numj_idx);
                if (numk_idx == -1 || numi_idx == -1 || numj_idx == -1)
                {
                    message.AddError(2, "Could not find DISVars table fields.");
                    return;
                }
                // These -1 start values never reach the writer, because a failed read returns
                // first.
                int numi = -1, numj = -1, numk = -1;
                // Reads one value for each of the three indexes. A false return means the table
                // could not be read and ends the run.
                if (!ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsValues(ipDISVarsTable, numk_idx, numi_idx, numj_idx, out numk, out numi, out numj))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                int spid_idx, perlen_idx, nstp_idx, tsmult_idx, ssortr_idx;
                // All five stress period indexes are filled, but only ssortr_idx is used.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetStressPeriodsFieldIdx(aLayers, ipStressPeriodsTable,
                                                                        out spid_idx, out perlen_idx, out nstp_idx, out tsmult_idx, out ssortr_idx);
                // Only SSORTR is passed to the writer, so only its index is checked.
                if (ssortr_idx == -1)
                {
                    message.AddError(2, "Could not find StressPeriods table fields.");
                    return;
                }
                #endregion

                ////Now export the file finally
                if (fnExportPackageLPF(szOutputFile, szComments,
                                    numi, numj, numk, //DIS
                                    ILPFCB, dHDRY, //cbflags, lpfvars
                                    ipDISLayersTable, lay_layer_idx, lay_laycbd_idx, //DIS Layers
                                    ipStressPeriodsTable, ssortr_idx,
                                    ipLpfLayersTable, lpl_layer_idx, lpl_laytyp_idx, lpl_layavg_idx, lpl_chani_idx, lpl_layvka_idx,
                                    lpl_laywet_idx, lpl_am_hk_idx, lpl_am_hani_idx, lpl_am_vka_idx, //LPFLayers
                                    lpl_am_ss_idx, lpl_am_sy_idx, lpl_am_wetdry_idx, lpl_am_vkcb_idx,
                                    ipLpfPropTable, lpp_ijk_idx, lpp_hk_idx, lpp_hani_idx, lpp_vka_idx, lpp_ss_idx, lpp_sy_idx, //LPF Properties
                                    lpp_wetdry_idx, lpp_vkcb_idx,
                                    ipLpfVarsTable, lpv_wetfct_idx, lpv_iwetit_idx, lpv_ihdwet_idx, //LPF Vars
                                    trackcancel, message) == false)
                {
                    // A false return from the writer adds this error and also skips saving the
                    // configuration node.
                    message.AddError(2, "Could not write LPF file.");
                    return;
                }

                //save the xml file...
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception ex)
            {
                // Exceptions are reported as tool errors rather than thrown back to the
                // geoprocessing framework.
                message.AddError(2, ex.Message);
            }

        }

        /// <summary>
        /// Builds the tool's name object through the factory, using the same ExportPackageLPF
        /// string that Name returns.
        /// </summary>
        public IName FullName
        {
            get
            {
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName("ExportPackageLPF");
            }
        }

        /// <summary>
        /// Returning null supplies no custom renderer for any parameter.
        /// </summary>
        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        /// <summary>
        /// Paired with HelpFile to point at the tool's help topic.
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
        /// Always returns true, so the tool performs no license check of its own.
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
        /// The tool's identifier. It matches the string FullName passes to the factory.
        /// </summary>
        public string Name
        {
            get { return "ExportPackageLPF"; }
        }

        /// <summary>
        /// Loads the configuration and builds nine parameters in a fixed order. If any of the seven
        /// configuration tags is missing, or any exception occurs, it returns null. Validate caches
        /// only what this returns, so a null result makes Validate call it again next time.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                // Loads the project configuration each time the parameters are built; m_apProgMgr
                // and m_configNodeName set here are used later by Validate and Execute.
                try
                {

                    //first initialize stuff
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    // A cast from an environment value that is unset can still be null, which the
                    // checks below handle.
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // An empty or missing environment value falls back to the default
                    // configuration file.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                    {
                        // A null or empty document path falls back to the default configuration
                        // file from GWConfig.
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    {
                        // A null project name becomes the empty string, so the GetApLayer calls
                        // receive a string rather than null.
                        m_ahProjName = "";
                    }

                    // Each call creates a new manager and reloads the XML. This replaces whatever
                    // Validate and Execute used before.
                    m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    // LoadXml takes the document path by ref and returns the node name used by
                    // every later lookup and by the final save.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    IArray paramArray = new ESRI.ArcGIS.esriSystem.ArrayClass();
                    IGPParameterEdit gpParam;
                    // Each GetApLayer call overwrites this with the configured name of the table
                    // it looks up.
                    string szlayerName = "";

                    //LPFVARS										
                    ApFramework9.ApLayer aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFVARS", ref szlayerName);
                    // A missing LPFVARS layer makes the whole list null rather than partial. Each
                    // of the other six tags is handled the same way.
                    if (aLayer == null)
                    {
                        return null;
                    }	
                    // The order of the paramArray.Add calls fixes the parameter indexes: 0
                    // LPFVars, 1 LPFLayers, 2 LPFProperties, 3 CBFlags, 4 DISVars, 5 DISLayers, 6
                    // StressPeriods, 7 output file, 8 comments.
                    gpParam = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_lpfvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    // DisplayName and Category only affect how the parameter is labelled and
                    // grouped in the tool dialog.
                    gpParam.DisplayName = "Input LPFVars Table";
                    gpParam.Category = "Layer-Property Flow (LPF)";
                    paramArray.Add(gpParam);

                    //LPFLAYERS										
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFLAYERS", ref szlayerName);
                    if (aLayer == null)
                    {
                        return null;
                    }	
                    // Index 1: the LPFLayers table, built from the configured LPFLAYERS layer.
                    gpParam = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_lpflayers_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    gpParam.DisplayName = "Input LPFLayers Table";
                    gpParam.Category = "Layer-Property Flow (LPF)";
                    paramArray.Add(gpParam);

                    //LPFPROPERTIES										
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFPROPERTIES", ref szlayerName);
                    if (aLayer == null)
                    {
                        return null;
                    }
                    // Index 2: the LPFProperties table.
                    gpParam = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_lpfproperties_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    gpParam.DisplayName = "Input LPFProperties Table";
                    gpParam.Category = "Layer-Property Flow (LPF)";
                    paramArray.Add(gpParam);
                    
                    //CB Flags
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref szlayerName);
                    if (aLayer == null)
                    {
                      return null;
                    }
                    // Index 3: CBFlags is grouped under Output Control, apart from the LPF and DIS
                    // tables.
                    gpParam = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_cbflags_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    gpParam.DisplayName = "Input CBFlags Table";
                    gpParam.Category = "Output Control";
                    paramArray.Add(gpParam);

                    //DISVARS
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref szlayerName);
                    if (aLayer == null)
                    {
                        return null;
                    }
                    // Index 4: the DISVars table. It shares the Discretization category with the
                    // next two tables.
                    gpParam = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_disvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    gpParam.DisplayName = "Input DISVars Table";
                    gpParam.Category = "Discretization (DIS)";
                    paramArray.Add(gpParam);

                    //DISLAYERS
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref szlayerName);
                    if (aLayer == null)
                    {
                        return null;
                    }
                    // Index 5: the DISLayers table.
                    gpParam = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_dislayers_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    gpParam.DisplayName = "Input DISLayers Table";
                    gpParam.Category = "Discretization (DIS)";
                    paramArray.Add(gpParam);

                    //STRESSPERIODS
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref szlayerName);
                    if (aLayer == null)
                    {
                        return null;
                    }
                    // Index 6: the StressPeriods table, the last one built from the configuration.
                    gpParam = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_stressperiods_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    gpParam.DisplayName = "Input StressPeriods Table";
                    gpParam.Category = "Discretization (DIS)";
                    paramArray.Add(gpParam);

                    //FILE NAME
                    gpParam = new GPParameterClass();
                    // Index 7 is the only output-direction parameter. It gets a file data type and
                    // an empty file value, and Execute reads its text as the output path.
                    gpParam.DataType = new DEFileTypeClass();
                    gpParam.Value = new DEFileClass();
                    gpParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    gpParam.DisplayName = "Output LPF file";
                    gpParam.Name = "out_lpf_file";
                    // Required, so validation reports an error while no output path is set.
                    gpParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    paramArray.Add(gpParam);


                    // Comments are a one-column value table of strings; its text is written into
                    // the header of the output file.
                    IGPValueTableType pSubParamVarType = new GPValueTableTypeClass() as IGPValueTableType;
                    // pSubParamVarType describes the table's columns, while pValTable holds the
                    // rows the user enters.
                    IGPValueTable pValTable = new GPValueTableClass() as IGPValueTable;

                    IGPDataType pSubDataType = new GPStringTypeClass();
                    // Declares a single string column named Comments on the table type.
                    pSubParamVarType.AddDataType(pSubDataType, "Comments", 100, null);
                    // Gives the value table the same string column, so its rows match the declared
                    // type.
                    pValTable.AddDataType(pSubDataType);

                    gpParam = new GPParameterClass();
                    gpParam.DataType = pSubParamVarType as IGPDataType;
                    // The comments value starts as the empty value table created above.
                    gpParam.Value = pValTable as IGPValue;
                    gpParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    gpParam.DisplayName = "Comments";
                    gpParam.Name = "comments";
                    // Optional, so an empty comments table does not fail validation.
                    gpParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    gpParam.Category = "Comments";
                    paramArray.Add(gpParam);

                    // The array now holds nine parameters, in the index order that Validate and
                    // Execute rely on.
                    return paramArray;
                }
                catch (System.Exception)
                {
                     // Any exception also yields null, the same result as a missing configuration
                     // tag.
                     return null;
                }

            }
        }

        /// <summary>
        /// Gets the parameter definitions on first use and validates the user's values. It refills
        /// any bad table parameter from the configuration exactly as Execute does, then
        /// revalidates. The messages it returns are what the framework reports to the user. Any
        /// exception returns null instead of a message list.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            try
            {
                //create the parameters the first time Validate is called...
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;

                // updateValues is passed through from the caller. Unlike Execute's calls, the
                // fourth argument here is true.
                IGPMessages pMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                IGPParameter pParam;
                ApFramework9.ApLayer aLayer;
                IGPValue pGPValue;
                string szLayer = "";
                bool bUpdatedParams = false;

                //LPFVARS										
                IGPMessage pTmpMsg = pMessages.GetMessage(0);
                // Same refill as in Execute. Each table index found in error gets the value built
                // from its configured layer.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(0);
                    // The unpacked value is discarded; only the refill from configuration matters
                    // here.
                    m_GPUtilities.UnpackGPValue(pParam);
                    // Uses the tag LPFVARS for index 0, matching ParameterInfo.
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFVARS", ref szLayer);
                    pGPValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParam);
                    bUpdatedParams = true;
                }

                //LPFLAYERS										
                pTmpMsg = pMessages.GetMessage(1);
                // Refill for index 1, keyed by the LPFLAYERS tag.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFLAYERS", ref szLayer);
                    pGPValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParam);
                    bUpdatedParams = true;
                }

                //LPFPROPERTIES										
                pTmpMsg = pMessages.GetMessage(2);
                // Refill for index 2, keyed by the LPFPROPERTIES tag.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(2);
                    m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFPROPERTIES", ref szLayer);
                    pGPValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParam);
                    bUpdatedParams = true;
                }

                //CB Flags
                pTmpMsg = pMessages.GetMessage(3);
                // Refill for index 3, keyed by the mixed-case CBFlags tag.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(3);
                    m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref szLayer);
                    pGPValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParam);
                    bUpdatedParams = true;
                }

                //DISVARS
                pTmpMsg = pMessages.GetMessage(4);
                // Refill for index 4, keyed by the DISVARS tag.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(4);
                    m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref szLayer);
                    pGPValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParam);
                    bUpdatedParams = true;
                }

                //DISLAYERS
                pTmpMsg = pMessages.GetMessage(5);
                // Refill for index 5, keyed by the DISLAYERS tag.
                if (pTmpMsg.IsError() == true)
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(5);
                    m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref szLayer);
                    pGPValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParam);
                    bUpdatedParams = true;
                }

                //STRESSPERIODS
                pTmpMsg = pMessages.GetMessage(6);
                // Refill for index 6, keyed by the STRESSPERIODS tag. The output file and comments
                // parameters are left as the user set them.
                if (pTmpMsg.IsError() == true )
                {
                    //use GPValue from xml file
                    pParam = (IGPParameter)paramvalues.get_Element(6);
                    m_GPUtilities.UnpackGPValue(pParam);
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref szLayer);
                    pGPValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(szLayer, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParam);
                    bUpdatedParams = true;
                }

                //after updating the params - Validate them again!
                if (bUpdatedParams == true )
                {
                    // Revalidate with the refilled values so the dialog shows the configured
                    // tables instead of the first-pass errors.
                    pMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }

                esriGPMessageSeverity tmpSevirity = pMessages.MaxSeverity;
                // Returns the second-pass messages when any refill happened, and otherwise the
                // first-pass ones.
                return pMessages;
            }
            catch (System.Exception)
            {
                // An exception here yields null instead of a message list.
                return null;
            }
        }

        #endregion

    }
}
