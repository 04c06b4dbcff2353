/*
 * Exports evapotranspiration package data to a text file as a geoprocessing tool. The tool takes
 * six input tables, an output path and optional comments. ParameterInfo reads the document and
 * project from the environment, loads the configuration and builds the parameter list, and sets
 * the shared state that Validate and Execute later use. Validate and Execute both replace any of
 * the first six parameters that fails validation with the value of its configured layer, then
 * revalidate. Execute resolves field positions and scalar values from the tables, stops at the
 * first missing one, passes them to a worker that writes the file, and then saves the
 * configuration node.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.APWR.ArcHydroGPTools;
using ApFramework9;


namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    /// <summary>
    /// COM registration for the tool class. The Guid and ProgId are the identity under which the
    /// class is registered, so changing either makes it a different component to anything that
    /// creates it by those values. ClassInterfaceType.None exposes the class only through the
    /// interfaces it implements, here IGPFunction.
    /// </summary>
    [Guid("272eb568-187e-4ebc-b25c-1ece0df37382")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageEVT")]
    public class ExportPackageEVT : IGPFunction
    {
        /// <summary>
        /// Parameter definitions that InternalValidate checks values against. Validate fills this
        /// lazily from ParameterInfo, and Execute only reads it, so Execute expects Validate to
        /// have run on this same instance first.
        /// </summary>
        IArray m_Parameters;
        /// <summary>
        /// Shared helper used by both Validate and Execute to run internal validation and to unpack
        /// and repack parameter values in place.
        /// </summary>
        IGPUtilities m_GPUtilities;
        /// <summary>
        /// Used only inside ParameterInfo, to read the ahgwdocument and ahgwprojectname environment
        /// values.
        /// </summary>
        ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;

        string m_ahdName;           // name of AHD (.mdb)
        string m_ahProjName;        // current Active project
        /// <summary>
        /// ParameterInfo creates this anew on each read and loads it from m_ahdName. The same
        /// instance is then passed by ref to every configuration lookup, and its XML manager writes
        /// the node back at the end of a successful Execute.
        /// </summary>
        ApProgWorkMgr m_apProgMgr;  // ArcHydro progress workspace manager
        /// <summary>
        /// Set from the return value of LoadXml in ParameterInfo. It is passed to every layer
        /// lookup and to the final SaveNode2File, so it is empty until ParameterInfo has been read.
        /// </summary>
        string m_configNodeName;    // the current config node
        string m_metadatafile = "ExportPackageEVT.xml";
        /// <summary>
        /// The help topic id and help file returned unchanged by HelpContext and HelpFile; the
        /// metadata file name above is likewise returned as is by MetadataFile.
        /// </summary>
        int m_HelpContextID = 7350019;
        string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Thin static pass-through to the worker. Every argument is forwarded unchanged and its
        /// bool result is returned as is, and Execute treats false as a write failure. Each table
        /// goes as an IUnknown object followed by the field positions Execute resolved on that same
        /// table, so every index must belong to the table it follows. The grid sizes go in I, J, K
        /// order, and a_Message and a_TrackCancel are the tool's own message and cancel objects.
        /// </summary>
        private static bool fnExportPackageEVT(string szFilename, string szComments,
                                                int nNEVTOP, int nIEVTCB, int numi, int numj, int numk,
                                                [MarshalAs(UnmanagedType.IUnknown)] object a_EVTArrays,
                                                int idx_eva_ij,
                                                int idx_eva_spid,
                                                int idx_eva_surf,
                                                int idx_eva_evtr,
                                                int idx_eva_expd,
                                                int idx_eva_ievt,
                                                [MarshalAs(UnmanagedType.IUnknown)] object a_EVTArrayMult,
                                                int idx_evm_spid,
                                                int idx_evm_am_surf,
                                                int idx_evm_am_evtr,
                                                int idx_evm_am_expd,
                                                int idx_evm_am_ievt,
                                                [MarshalAs(UnmanagedType.IUnknown)] object a_StressPeriods,
                                                int idx_spd_spid,
                                                int idx_spd_evt_insurf,
                                                int idx_spd_evt_inevtr,
                                                int idx_spd_evt_inexdp,
                                                int idx_spd_evt_inievt,
                                                [MarshalAs(UnmanagedType.IUnknown)] object a_Message,
                                                [MarshalAs(UnmanagedType.IUnknown)] object a_TrackCancel) =>
            AHGW_Worker.Worker.fnExportPackageEVT(szFilename, szComments, nNEVTOP, nIEVTCB, numi, numj, numk, a_EVTArrays, idx_eva_ij, idx_eva_spid, idx_eva_surf, idx_eva_evtr, idx_eva_expd, idx_eva_ievt, a_EVTArrayMult, idx_evm_spid, idx_evm_am_surf, idx_evm_am_evtr, idx_evm_am_expd, idx_evm_am_ievt, a_StressPeriods, idx_spd_spid, idx_spd_evt_insurf, idx_spd_evt_inevtr, idx_spd_evt_inexdp, idx_spd_evt_inievt, a_Message, a_TrackCancel);
                                                
        #region Constructor

        /// <summary>
        /// Creates only the helper objects. The configuration fields stay unset until ParameterInfo
        /// is read, so nothing that uses them can work right after construction.
        /// </summary>
        public ExportPackageEVT()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #endregion Constructor

        #region IGPFunction Members

        /// <summary>
        /// Returns null, so no dialog class is named for this tool.
        /// </summary>
        public UID DialogCLSID
        {
            get { return null; }
        }

        /// <summary>
        /// Label for the tool. Name below is the internal name, and FullName looks that same name
        /// up in the factory.
        /// </summary>
        public string DisplayName
        {
            get { return "Export Package EVT"; }
        }

        // actual executing code
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // Any exception thrown below is reported as one error message and ends the run without
            // rethrowing. This covers a configuration lookup, a COM call or a repeated hashtable
            // key.
            try
            {
                // Validates against m_Parameters, which Validate set. Unlike Validate, the third
                // argument is false here, so this first pass does not update values.
                IGPMessages messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                // A revalidation is also forced when validation reported any error at all, even
                // one on a parameter that the repairs below do not touch.
                bool updateParameters = false;
                if (messages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    updateParameters = true;

                IGPParameter pGPP;
                IGPValue pGPV;
                ApLayer pApLayer;
                IGPValue pNewGPVal;
                string p_errStr = "";
                IGPMessage pGPM;

                #region "fix parameters"

                // Message positions follow parameter positions: messages 0 to 5 belong to the six
                // input tables in the order ParameterInfo adds them. Each one in error is rebuilt
                // from the layer configured under the matching tag. For example, an error at
                // message 3 replaces parameter 3 with the value of the CBFlags layer.
                pGPM = messages.GetMessage(0);
                if (pGPM.IsError())
                {
                    // update Input EVTVars Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(0));
                    pGPV = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTVARS", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // PackGPValue writes the rebuilt value into the parameter object held in
                    // paramvalues, so the revalidation and the table reads further down see the
                    // replacement and not the user's original value.
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }

                pGPM = messages.GetMessage(1);
                if (pGPM.IsError())
                {
                    // update Input EVTArrays Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(1));
                    pGPV = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYS", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }

                pGPM = messages.GetMessage(2);
                if (pGPM.IsError())
                {
                    // update Input EVTArrayMult Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(2));
                    pGPV = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYMULT", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }

                pGPM = messages.GetMessage(3);
                if (pGPM.IsError())
                {
                    // update Input CBFlags Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(3));
                    pGPV = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }

                pGPM = messages.GetMessage(4);
                if (pGPM.IsError())
                {
                    // update Input StressPeriods Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(4));
                    pGPV = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }

                pGPM = messages.GetMessage(5);
                if (pGPM.IsError())
                {
                    // update Input DISVars Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(5));
                    pGPV = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }

                // Revalidating replaces messages, so the checks below judge the parameters after
                // repair rather than the first round of errors.
                if (updateParameters)
                    messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                 
                #endregion

                // Second pass. A parameter still in error after its repair is reported under its
                // parameter name, and all six are checked before returning, so one run lists every
                // failing input.
                updateParameters = false;
                pGPM = messages.GetMessage(0);
                if (pGPM.IsError())
                {
                    message.AddError(2, "in_evtvars_table not defined properly");                    
                    updateParameters = true;
                }
                pGPM = messages.GetMessage(1);
                if (pGPM.IsError())
                {
                    message.AddError(2, "in_evtarrays_table not defined properly");
                    updateParameters = true;
                }
                pGPM = messages.GetMessage(2);
                if (pGPM.IsError())
                {
                    message.AddError(2, "in_evtarraymult_table not defined properly");
                    updateParameters = true;
                }
                pGPM = messages.GetMessage(3);
                if (pGPM.IsError())
                {
                    message.AddError(2, "in_cbflags_table not defined properly");
                    updateParameters = true;
                }
                pGPM = messages.GetMessage(4);
                if (pGPM.IsError())
                {
                    message.AddError(2, "in_stressperiods_table not defined properly");
                    updateParameters = true;
                }
                pGPM = messages.GetMessage(5);
                if (pGPM.IsError())
                {
                    message.AddError(2, "in_disvars_table not defined properly");
                    updateParameters = true;
                }
                if (updateParameters)
                    return;

                // go ahead and export package

                ESRI.ArcGIS.Geodatabase.ITable pEVTVarsTable;
                ESRI.ArcGIS.Geodatabase.ITable pEVTArraysTable;
                ESRI.ArcGIS.Geodatabase.ITable pEVTArrayMultTable;
                ESRI.ArcGIS.Geodatabase.ITable pCBFlagsTable;
                ESRI.ArcGIS.Geodatabase.ITable pStressPeriodsTable;
                ESRI.ArcGIS.Geodatabase.ITable pDISVarsTable;
                ESRI.ArcGIS.Geodatabase.IGPValue pEVTVarsGPVal;
                ESRI.ArcGIS.Geodatabase.IGPValue pEVTArraysGPVal;
                ESRI.ArcGIS.Geodatabase.IGPValue pEVTArrayMultGPVal;
                ESRI.ArcGIS.Geodatabase.IGPValue pCBFlagsGPVal;
                ESRI.ArcGIS.Geodatabase.IGPValue pStressPeriodsGPVal;
                ESRI.ArcGIS.Geodatabase.IGPValue pDISVarsGPVal;

                // Each call returns the table behind parameter i and hands back its GP value
                // through out. The GP values are later keyed by layer tag in the hashtable, while
                // the field lookups, the single-value reads and the worker use the tables. The
                // indexes 0 to 5 must keep the order ParameterInfo defines.
                pEVTVarsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out pEVTVarsGPVal);
                pEVTArraysTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out pEVTArraysGPVal);
                pEVTArrayMultTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 2, out pEVTArrayMultGPVal);
                pCBFlagsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 3, out pCBFlagsGPVal);
                pStressPeriodsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 4, out pStressPeriodsGPVal);
                pDISVarsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 5, out pDISVarsGPVal);

                // get output text file
                pGPP = (IGPParameter)(paramvalues.get_Element(6));
                pGPV = m_GPUtilities.UnpackGPValue(pGPP);
                string pOutTextFile = pGPV.GetAsText();

                // get comments
                pGPP = (IGPParameter)(paramvalues.get_Element(7));
                string pComments = pGPP.Value.GetAsText();

                // build the layer collection
                System.Collections.Hashtable pHashTable = new System.Collections.Hashtable();
                ApLayers pApLayers = new ApLayersClass();
                ApFields pApFields;
                ApField pApField;
                string tmpStr = "";

                // EVTVARS
                pApLayer = new ApLayerClass();
                // This tag must equal the tag used for the same table in ParameterInfo and in the
                // repair blocks, because the binding call below matches configuration and GP value
                // by it.
                pApLayer.TagName = "EVTVARS";
                pApLayer.ForInput = true;
                pApFields = pApLayer.Fields;
                tmpStr = "NEVTOP";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                // Each field that Execute or the worker goes on to use is marked MustExist 1.
                // Fields marked 3 further down are registered but never used here.
                pApField.MustExist = (short)1;
                // Add takes the key by ref, so tmpStr is reassigned before every call instead of
                // passing a literal. It serves first as the field tag and then, after all fields
                // are added, as the layer key.
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = pApLayer.TagName;
                pApLayers.Add(ref pApLayer, ref tmpStr);
                // Keyed by the layer's own TagName rather than a repeated literal, so the
                // hashtable key always equals the tag in the ApLayers collection.
                pHashTable.Add(pApLayer.TagName, pEVTVarsGPVal);

                // EVTArrays
                pApLayer = new ApLayerClass();
                pApLayer.TagName = "EVTARRAYS";
                pApLayer.ForInput = true;
                pApFields = pApLayer.Fields;
                // EVTARRAYS needs IJ, SPID and the four value fields SURF, EVTR, EXPD and IEVT.
                // Their positions reach the worker in this same order.
                tmpStr = "IJ";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "SPID";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "SURF";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "EVTR";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "EXPD";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "IEVT";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = pApLayer.TagName;
                pApLayers.Add(ref pApLayer, ref tmpStr);
                pHashTable.Add(pApLayer.TagName, pEVTArraysGPVal);

                // EVTArrayMult
                pApLayer = new ApLayerClass();
                pApLayer.TagName = "EVTARRAYMULT";
                pApLayer.ForInput = true;
                pApFields = pApLayer.Fields;
                // EVTARRAYMULT needs SPID plus one AM_ field for each value field of EVTARRAYS,
                // and their positions are passed to the worker in matching order.
                tmpStr = "SPID";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "AM_SURF";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "AM_EVTR";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "AM_EXPD";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "AM_IEVT";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = pApLayer.TagName;
                pApLayers.Add(ref pApLayer, ref tmpStr);
                pHashTable.Add(pApLayer.TagName, pEVTArrayMultGPVal);

                // CBFlags
                pApLayer = new ApLayerClass();
                pApLayer.TagName = "CBFlags";
                pApLayer.ForInput = true;
                pApFields = pApLayer.Fields;
                // CBFlags registers eight flag fields, but only IEVTCB is marked 1, and only its
                // value is read later, as pIEVTCB.
                tmpStr = "IBCFCB";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "ILPFCB";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "IRIVCB";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "IWELCB";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "IDRNCB";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "IGHBCB";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "IRCHCB";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "IEVTCB";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = pApLayer.TagName;
                pApLayers.Add(ref pApLayer, ref tmpStr);
                pHashTable.Add(pApLayer.TagName, pCBFlagsGPVal);

                // StressPeriods
                pApLayer = new ApLayerClass();
                // Of these stress period fields, only SPID and the four EVT_ fields have their
                // positions checked and sent to the worker. The ITMP and RCH fields are marked 3.
                pApLayer.TagName = "STRESSPERIODS";
                pApLayer.ForInput = true;
                pApFields = pApLayer.Fields;
                tmpStr = "SPID";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "PERLEN";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "NSTP";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "TSMULT";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "SSORTR";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "RIV_ITMP";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "WEL_ITMP";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "DRN_ITMP";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "GHB_ITMP";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "CHD_ITMP";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "RCH_INRECH";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "RCH_INIRCH";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "EVT_INSURF";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "EVT_INEVTR";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "EVT_INEXDP";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "EVT_INIEVT";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = pApLayer.TagName;
                pApLayers.Add(ref pApLayer, ref tmpStr);
                pHashTable.Add(pApLayer.TagName, pStressPeriodsGPVal);

                // DISVars
                pApLayer = new ApLayerClass();
                pApLayer.TagName = "DISVARS";
                pApLayer.ForInput = true;
                pApFields = pApLayer.Fields;
                // NLAY, NROW and NCOL give the grid size read later. ITMUNI, LENUNI and REFTIME
                // are marked 3 and are not read by this tool.
                tmpStr = "NLAY";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "NROW";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "NCOL";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)1;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "ITMUNI";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "LENUNI";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = "REFTIME";
                pApField = new ApFieldClass();
                pApField.TagName = tmpStr;
                pApField.MustExist = (short)3;
                pApFields.Add(ref pApField, ref tmpStr);
                tmpStr = pApLayer.TagName;
                pApLayers.Add(ref pApLayer, ref tmpStr);
                pHashTable.Add(pApLayer.TagName, pDISVarsGPVal);

                // Binds the described layers to the user's tables by tag. A failure comes back as
                // text in errStr rather than as an exception, so a non-empty string is the only
                // failure signal checked here.
                string errStr = "";
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pHashTable, ref errStr);
                if (errStr.Length > 0)
                {
                    message.AddError(2, errStr);
                    return;
                }

                // Delete existing output file
                if (!ExportUtils.DeleteExistingTextFile(envMgr, pOutTextFile, message))
                    return;

                // Get data from parameter tables
                int pDISVars_fi_nlay, pDISVars_fi_nrow, pDISVars_fi_ncol;
                // Every index lookup below returns -1 for a field it could not resolve. A -1 among
                // the indexes a step needs ends Execute with an error naming that table, before
                // the worker runs.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsFieldIdx(pApLayers, pDISVarsTable, out pDISVars_fi_nlay, out pDISVars_fi_nrow, out pDISVars_fi_ncol);
                if (pDISVars_fi_nlay == -1 || pDISVars_fi_nrow == -1 || pDISVars_fi_ncol == -1 )
                {
                    message.AddError(2, "Could not find DISVars table fields.");
                    return;
                }
                int pNUMI, pNUMJ, pNUMK;
                pNUMI=-1;pNUMJ=-1;pNUMK=-1;
                if (!ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsValues(pDISVarsTable, pDISVars_fi_nlay, pDISVars_fi_nrow, pDISVars_fi_ncol, out pNUMK, out pNUMI, out pNUMJ))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                int pSP_fi_spid, pSP_fi_perlen, pSP_fi_nstp, pSP_fi_tsmult, pSP_fi_sstr, pSP_fi_rivitmp, pSP_fi_weltmp, pSP_fi_drntmp;
                int pSP_fi_spEVTInSurf, pSP_fi_spEVTInEvtr, pSP_fi_spEVTInExDp, pSP_fi_spEVTInIEvt;
                // The four discards are outputs this export does not need. Only SPID and the four
                // EVT_ indexes are checked, so a missing PERLEN, NSTP, TSMULT or SSORTR position
                // does not stop the export at this step.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetStressPeriodsFieldIdx2(pApLayers, pStressPeriodsTable, out pSP_fi_spid, out pSP_fi_perlen, out pSP_fi_nstp, out pSP_fi_tsmult, out pSP_fi_sstr, out pSP_fi_rivitmp, out pSP_fi_weltmp, out pSP_fi_drntmp, out _, out _, out _, out _, out pSP_fi_spEVTInSurf, out pSP_fi_spEVTInEvtr, out pSP_fi_spEVTInExDp, out pSP_fi_spEVTInIEvt);
                if (pSP_fi_spid == -1 || pSP_fi_spEVTInSurf == -1 || pSP_fi_spEVTInEvtr == -1 || pSP_fi_spEVTInExDp == -1 || pSP_fi_spEVTInIEvt == -1)
                {
                    message.AddError(2, "Could not find StressPeriods table fields.");
                    return;
                }

                int pEVT_fi_nevtop;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetEVTVarsFieldIdx(pApLayers, pEVTVarsTable, out pEVT_fi_nevtop);
                if (pEVT_fi_nevtop == -1)
                {
                    message.AddError(2, "Could not find EVTVars table fields.");
                    return;
                }
                // Passed by ref with a start of 0, so the worker receives 0 unless
                // QuerySingleField assigns it. Which row supplies the value is decided inside
                // QuerySingleField.
                int pNEVTOP = 0;
                ArcHydroGW.Utilities.GPUtils.QuerySingleField(pEVTVarsTable, pEVT_fi_nevtop, ref pNEVTOP);

                // EVTArrays
                int pEVTArrays_fi_ij, pEVTArrays_fi_spid, pEVTArrays_fi_surf, pEVTArrays_fi_evtr, pEVTArrays_fi_expd, pEVTArrays_fi_ievt;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetEVTArraysFieldIdx(pApLayers, pEVTArraysTable, out pEVTArrays_fi_ij, out pEVTArrays_fi_spid, out pEVTArrays_fi_surf, out pEVTArrays_fi_evtr, out pEVTArrays_fi_expd, out pEVTArrays_fi_ievt);
                if (pEVTArrays_fi_ij == -1 || pEVTArrays_fi_spid == -1 || pEVTArrays_fi_surf == -1 || pEVTArrays_fi_evtr == -1 || pEVTArrays_fi_expd == -1 || pEVTArrays_fi_ievt == -1)
                {
                    message.AddError(2, "Could not find EVTArrays table fields.");
                    return;
                }

                // EVTArrayMult
                int pEVTArrayMult_fi_spid, pEVTArrayMult_fi_am_surf, pEVTArrayMult_fi_am_evtr, pEVTArrayMult_fi_am_expd, pEVTArrayMult_fi_am_ievt;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetEVTArrayMultFieldIdx(pApLayers, pEVTArrayMultTable, out pEVTArrayMult_fi_spid, out pEVTArrayMult_fi_am_surf, out pEVTArrayMult_fi_am_evtr, out pEVTArrayMult_fi_am_expd, out pEVTArrayMult_fi_am_ievt);
                if (pEVTArrayMult_fi_spid == -1 || pEVTArrayMult_fi_am_surf == -1 || pEVTArrayMult_fi_am_evtr == -1 || pEVTArrayMult_fi_am_expd == -1 || pEVTArrayMult_fi_am_ievt == -1)
                {
                    message.AddError(2, "Could not find EVTArrayMult table fields.");
                    return;
                }

                //CB Flags
                int pCB_fi_ibcfcb, pCB_fi_ilpfcb, pCB_fi_irivcb, pCB_fi_iwelcb, pCB_fi_idrncb, pCB_fi_ighbcb, pCB_fi_ichfcb, pCB_fi_ievtcb;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetCBFlagsFieldIdx(pApLayers, pCBFlagsTable, out pCB_fi_ibcfcb, out pCB_fi_ilpfcb, out pCB_fi_irivcb, out pCB_fi_iwelcb, out pCB_fi_idrncb, out pCB_fi_ighbcb, out pCB_fi_ichfcb, out pCB_fi_ievtcb);
                // Only the IEVTCB position is required. The other seven flag positions returned by
                // the lookup are not checked or used.
                if (pCB_fi_ievtcb == -1)
                {
                    message.AddError(2, "Could not find CBFlags table fields.");
                    return;
                }

                // Same rule as pNEVTOP: it starts at 0 and keeps that value unless
                // QuerySingleField writes one from the CBFlags table.
                int pIEVTCB = 0;
                ArcHydroGW.Utilities.GPUtils.QuerySingleField(pCBFlagsTable, pCB_fi_ievtcb, ref pIEVTCB);

                // Write the package file with the native worker
                if(!fnExportPackageEVT(pOutTextFile, pComments, pNEVTOP, pIEVTCB, pNUMI, pNUMJ, pNUMK, pEVTArraysTable, pEVTArrays_fi_ij, pEVTArrays_fi_spid, pEVTArrays_fi_surf, pEVTArrays_fi_evtr, pEVTArrays_fi_expd, pEVTArrays_fi_ievt, pEVTArrayMultTable, pEVTArrayMult_fi_spid, pEVTArrayMult_fi_am_surf, pEVTArrayMult_fi_am_evtr, pEVTArrayMult_fi_am_expd, pEVTArrayMult_fi_am_ievt, pStressPeriodsTable, pSP_fi_spid, pSP_fi_spEVTInSurf, pSP_fi_spEVTInEvtr, pSP_fi_spEVTInExDp,pSP_fi_spEVTInIEvt, message, trackcancel))
                {
                    // Reached only when the worker returns false. Returning here skips the
                    // configuration save below.
                    message.AddError(2, "Could not write Evapotranspiration file.");
                    return;
                }

                // Saves the configuration node back to the document, with both names passed by
                // ref. This runs only after a successful write, so no failed path reaches it.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception e)
            {
                // Catches everything from the try block above. Only the exception text is
                // reported; there is no stack trace and no partial-output cleanup.
                message.AddError(2, e.Message);
            }
        }

        /// <summary>
        /// Builds a new factory on each read and looks up the function name registered as
        /// ExportPackageEVT, so the string must stay identical to Name.
        /// </summary>
        public IName FullName
        {
            get
            {
                IGPFunctionFactory pGPFuncFactory = new ArcHydroGW.GPFactory.AHFunctionFactory() as IGPFunctionFactory;
                return (IName)pGPFuncFactory.GetFunctionName("ExportPackageEVT");
            }
        }

        /// <summary>
        /// Returns null for every parameter, so no custom renderer is supplied.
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
        /// Returns true unconditionally.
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
            get { return "ExportPackageEVT"; }
        }

        /// <summary>
        /// Rebuilt on every read. The environment values are re-read, a fresh ApProgWorkMgr is
        /// created and the configuration is reloaded, which overwrites the shared fields that
        /// Validate and Execute rely on.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // A missing or empty document falls back to the XML file from GWConfig. A null
                    // project name becomes an empty string, so later lookups never receive null.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";

                    m_apProgMgr = new ApProgWorkMgrClass();
                    // LoadXml takes the document path by ref and returns the node name, which
                    // every later lookup and the final save use.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    // Input EVTVars Table
                    IArray pParamArray = new ESRI.ArcGIS.esriSystem.ArrayClass();
                    IGPParameterEdit pGpPrmEdit;
                    string tmpStr = "";

                    // tmpStr receives error text from every lookup here and is never inspected.
                    // Any tag missing from the configuration makes the whole property return null
                    // rather than a partial list, and the tool then has no parameters.
                    ApLayer pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTVARS", ref tmpStr);
                    if (pApLayer == null)
                        return null;
                    // The parameter name is what Execute's error messages quote. Its position in
                    // pParamArray is the index that Execute and Validate hard-code, so adding or
                    // reordering parameters must keep those indexes in step.
                    pGpPrmEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_evtvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    (pGpPrmEdit).DisplayName = "Input EVTVars Table";
                    (pGpPrmEdit).Category = "Evapotranspiration Package (EVT)";
                    pParamArray.Add(pGpPrmEdit);

                    // Input EVTArrays Table
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYS", ref tmpStr);
                    if (pApLayer == null)
                        return null;
                    pGpPrmEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_evtarrays_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    (pGpPrmEdit).DisplayName = "Input EVTArrays Table";
                    (pGpPrmEdit).Category = "Evapotranspiration Package (EVT)";
                    pParamArray.Add(pGpPrmEdit);

                    // Input EVTArrayMult Table
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYMULT", ref tmpStr);
                    if (pApLayer == null)
                        return null;
                    pGpPrmEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_evtarraymult_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    (pGpPrmEdit).DisplayName = "Input EVTArrayMult Table";
                    (pGpPrmEdit).Category = "Evapotranspiration Package (EVT)";
                    pParamArray.Add(pGpPrmEdit);

                    // Input CBFlags Table
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref tmpStr);
                    if (pApLayer == null)
                        return null;
                    // CBFlags is grouped under Output Control, and the two tables below it under
                    // Discretization. Categories only group parameters in the dialog and do not
                    // affect the indexes.
                    pGpPrmEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_cbflags_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    (pGpPrmEdit).DisplayName = "Input CBFlags Table";
                    (pGpPrmEdit).Category = "Output Control";
                    pParamArray.Add(pGpPrmEdit);

                    // Input StressPeriods Table
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref tmpStr);
                    if (pApLayer == null)
                        return null;
                    pGpPrmEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_stressperiods_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    (pGpPrmEdit).DisplayName = "Input StressPeriods Table";
                    (pGpPrmEdit).Category = "Discretization (DIS)";
                    pParamArray.Add(pGpPrmEdit);

                    // Input DISVars Table
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref tmpStr);
                    if (pApLayer == null)
                        return null;
                    pGpPrmEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_disvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    (pGpPrmEdit).DisplayName = "Input DISVars Table";
                    (pGpPrmEdit).Category = "Discretization (DIS)";
                    pParamArray.Add(pGpPrmEdit);

                    // Output Evapotranspiration Package File
                    pGpPrmEdit = new GPParameterClass();
                    pGpPrmEdit.DataType = (IGPDataType)new DEFileTypeClass();
                    pGpPrmEdit.Value = (IGPValue)new DEFileClass();
                    pGpPrmEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pGpPrmEdit.DisplayName = "Output Evapotranspiration Package file";
                    pGpPrmEdit.Name = "out_evtpackage_file";
                    pGpPrmEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pParamArray.Add(pGpPrmEdit);

                    // Comments
                    IGPValueTableType m_pTableType = new GPValueTableTypeClass();
                    IGPValueTable m_pTableValue = new GPValueTableClass();
                    IGPDataType m_pDataType = new GPStringTypeClass();
                    // The column is named Comments with width 100. The same data type object is
                    // added to the value, so the value has a column matching the type.
                    m_pTableType.AddDataType(m_pDataType, "Comments", 100, null);
                    m_pTableValue.AddDataType(m_pDataType);
                    pGpPrmEdit = new GPParameterClass();
                    pGpPrmEdit.DataType = (IGPDataType)m_pTableType;
                    pGpPrmEdit.Value = (IGPValue)m_pTableValue;
                    pGpPrmEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pGpPrmEdit.DisplayName = "Comments";
                    pGpPrmEdit.Name = "comments";
                    pGpPrmEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pGpPrmEdit.Category = "Comments";
                    pParamArray.Add(pGpPrmEdit);
                    return pParamArray;
                }
                catch (Exception)
                {
                    // Any exception yields null instead of a partial parameter list.
                    return null;
                }
            }
        }

        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            IGPMessages returnMessages;
            try
            {
                // Filled only on the first call. If ParameterInfo returned null, m_Parameters
                // stays null and the next call tries again. Reading ParameterInfo here also sets
                // the configuration fields that the repairs below and Execute use.
                if (this.m_Parameters == null)
                    this.m_Parameters = this.ParameterInfo;

                // Check that parameters were entered
                IGPMessages messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                IGPParameter pGPP;
                ApLayer pApLayer;
                IGPValue pGPVal;
                IGPValue pNewGPVal;
                bool updateParameters = false;
                string p_errStr = "";
                // Same six-step repair as in Execute: message i maps to parameter i and to its
                // configured tag, and a parameter in error is replaced with the value of that
                // layer.
                IGPMessage pGPM = messages.GetMessage(0);
                if (pGPM.IsError())
                {
                    // update Input EVTVars Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(0));
                    pGPVal = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTVARS", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }
                pGPM = messages.GetMessage(1);
                if (pGPM.IsError())
                {
                    // update Input EVTArrays Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(1));
                    pGPVal = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYS", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }
                pGPM = messages.GetMessage(2);
                if (pGPM.IsError())
                {
                    // update Input EVTArrayMult Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(2));
                    pGPVal = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYMULT", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }
                pGPM = messages.GetMessage(3);
                if (pGPM.IsError())
                {
                    // update Input CBFlags Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(3));
                    pGPVal = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }
                pGPM = messages.GetMessage(4);
                if (pGPM.IsError())
                {
                    // update Input StressPeriods Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(4));
                    pGPVal = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }
                pGPM = messages.GetMessage(5);
                if (pGPM.IsError())
                {
                    // update Input DISVars Table
                    pGPP = (IGPParameter)(paramvalues.get_Element(5));
                    pGPVal = m_GPUtilities.UnpackGPValue(pGPP);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref p_errStr);
                    pNewGPVal = ApConfigGP.GPValueFromApLayer(p_errStr, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPVal, pGPP);
                    updateParameters = true;
                }


                // The revalidation passes updateValues through unchanged, so the caller's choice
                // about updating values applies to the repaired parameters as well.
                if (updateParameters)
                    messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                esriGPMessageSeverity severity = messages.MaxSeverity;
                returnMessages = messages;
            }
            catch (Exception)
            {
                // Returns null instead of messages when anything above throws, including a null
                // m_Parameters or a failed configuration lookup.
                returnMessages = null;
            }
            return returnMessages;
        }
        #endregion IGPFunction Members
    }
}
