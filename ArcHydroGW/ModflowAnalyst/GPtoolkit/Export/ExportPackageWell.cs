/*
 * Defines a geoprocessing tool that writes a well package text file from four tables: well
 * records, budget flags, stress periods and grid dimensions. ParameterInfo loads the project
 * configuration and sets the document name, project name, progress manager and config node.
 * Validate and Execute both read that state, and Validate stores the parameter list in
 * m_Parameters on its first call. Validate and Execute fill any failing table input from the
 * configuration and then validate again. Execute then maps configured field names onto the tables,
 * finds the column indexes, deletes the old file, hands everything to the worker through
 * fnExportListBc, and saves the config node back to the document.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Geoprocessor;
using ArcHydroGW.Utilities;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

using ApFramework9;

using System.Collections;
using ESRI.APWR.ArcHydroGPTools;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    /// <summary>
    /// Summary description for Wel.
    /// </summary>
    [Guid("0c5b57cb-b4a6-41e6-9cbb-435c48eacb8a")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageWell")]
    public class ExportPackageWell : IGPFunction
    {
        #region "Data members"

        /// <summary>
        /// Parameter definitions from ParameterInfo, set only on the first Validate call. Both
        /// Validate and Execute check runtime values against them with InternalValidate. Execute
        /// never sets this field, so it is still null if Validate has not run first.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Created once in the constructor and shared by Validate and Execute to validate, unpack
        /// and pack parameter values.
        /// </summary>
        private IGPUtilities m_GPUtilities;
        /// <summary>
        /// Used only in ParameterInfo, to read the two environment values that name the
        /// configuration document and the project.
        /// </summary>
        private Geoprocessor m_gp;
        /// <summary>
        /// Path of the configuration document. ParameterInfo takes it from the environment or falls
        /// back to the default GW configuration file, and Execute passes it by ref to SaveNode2File
        /// at the end of a successful run.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name passed to every layer lookup. After ParameterInfo completes it holds a
        /// string, empty when the environment gives none.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Holds the loaded configuration. It is passed by ref to every ApConfigGP call, and its
        /// XML manager writes the node out in Execute. It is null until ParameterInfo runs, so a
        /// lookup made before then fails and lands in the surrounding catch.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Set only in ParameterInfo. Validate and Execute read it but never change it.
        /// </summary>
        private string m_configNodeName;
       
        /// <summary>
        /// Passes every argument unchanged to AHGW_Worker.Worker.fnExportListBc and returns its
        /// result. The three tables, the message sink and the cancel tracker are marshaled as
        /// IUnknown. Execute passes NR, NC, NL as numi, numj, numk, so the order is rows, columns,
        /// layers. nNumPrimary and nNumAux must equal the lengths of PrimaryFields and AuxFields.
        /// </summary>
        static bool fnExportListBc(string szFilename, string szComments,
                                        int numi, int numj, int numk,
                                      [MarshalAs(UnmanagedType.IUnknown)] object a_ListBcTable, int idx_lbc_ijk, int idx_lbc_spid,
                                      int[] PrimaryFields, int nNumPrimary,
                                      int[] AuxFields, int nNumAux,
                                      [MarshalAs(UnmanagedType.IUnknown)] object a_CBFlags, int idx_cbf_flag,
                                      [MarshalAs(UnmanagedType.IUnknown)] object a_StressPeriods, int idx_spd_spid,
                                      [MarshalAs(UnmanagedType.IUnknown)] object a_Message, [MarshalAs(UnmanagedType.IUnknown)] object a_TrackCancel) =>
            AHGW_Worker.Worker.fnExportListBc(szFilename, szComments, numi, numj, numk, a_ListBcTable, idx_lbc_ijk, idx_lbc_spid, PrimaryFields, nNumPrimary, AuxFields, nNumAux, a_CBFlags, idx_cbf_flag, a_StressPeriods, idx_spd_spid, a_Message, a_TrackCancel);
                         
        /// <summary>
        /// Returned unchanged by MetadataFile.
        /// </summary>
        private string m_metadatafile = "ExportPackageWell.xml";
        /// <summary>
        /// Returned by HelpContext and used together with the help file below.
        /// </summary>
        private int m_HelpContextID = 7350018;
        private string m_szHelpFile = "ArcHydroGW.chm";

        #endregion

        

        #region "Constructors"

        /// <summary>
        /// Creates only the utility and geoprocessor objects. All configuration state stays unset
        /// until ParameterInfo is read.
        /// </summary>
        public ExportPackageWell()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
        }

        #endregion

        #region IGPFunction Members

        /// <summary>
        /// No custom dialog class is supplied for this tool.
        /// </summary>
        public UID DialogCLSID
        {
            get { return null; }
        }

        /// <summary>
        /// Label shown to users. The internal tool name is the separate string returned by Name.
        /// </summary>
        public string DisplayName
        {
            get { return "Export Package Well"; }
        }

        /// <summary>
        /// Runs the tool. First re-derives any of the four table inputs that failed validation,
        /// filling them from the project configuration, then validates again. Next it builds the
        /// field map that the config demands and reads the grid size and field indexes. Last, the
        /// native worker writes the package file. Every failure is reported as an error message and
        /// the method returns without throwing.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // Every check below adds an error and returns early. Failures found before
            // DeleteExistingTextFile leave any existing output file untouched.
            try
            {
                //Validate input parameters and update derived values
                IGPMessages derivedMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                //
                bool isParameterUpdate = false;
                // This flag is set when validation shows any error at all, so the second
                // validation pass runs even when none of the four table slots below needs
                // deriving.
                if (derivedMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    isParameterUpdate = true;
                }
                //
                IGPParameter pGPParam;
                IGPValue pGPValue;
                //
                ApLayer pApLayer;
                // Receives the derived value for whichever table slot is being filled. It is
                // reassigned for each slot.
                IGPValue derivedGPValue;
                // Each GetApLayer call fills this with a project item name, and GPValueFromApLayer
                // then uses it to build the value. The same variable is reused for all four
                // tables.
                string ahDocProjItemName = "";
                //
                IGPMessage derivedMsg = derivedMessages.GetMessage(0);
                // Message indexes follow parameter order, so message 0 belongs to the well table.
                // A failing slot is replaced by the table that the configuration lists under the
                // WEL tag.
                if (derivedMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(0);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                    //derive WEL
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "WEL", ref ahDocProjItemName);
                    derivedGPValue = ApConfigGP.GPValueFromApLayer(ahDocProjItemName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // PackGPValue writes the derived value into the runtime parameter, so the
                    // second validation and the later reads through paramvalues see the configured
                    // table.
                    m_GPUtilities.PackGPValue(derivedGPValue, pGPParam);
                    //
                    isParameterUpdate = true;
                }
        
                derivedMsg = derivedMessages.GetMessage(1);
                // Slot 1 is derived in the same way under the CBFlags tag. These tag strings match
                // the ones used in ParameterInfo and in the field map built below.
                if (derivedMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(1);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                    //derive CBFlags
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref ahDocProjItemName);
                    derivedGPValue = ApConfigGP.GPValueFromApLayer(ahDocProjItemName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(derivedGPValue, pGPParam);
                    //
                    isParameterUpdate = true;
                }

                derivedMsg = derivedMessages.GetMessage(2);
                // Slot 2 is derived under the STRESSPERIODS tag.
                if (derivedMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(2);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                    //derive StressPeriods
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref ahDocProjItemName);
                    derivedGPValue = ApConfigGP.GPValueFromApLayer(ahDocProjItemName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(derivedGPValue, pGPParam);
                    //
                    isParameterUpdate = true;
                }

                derivedMsg = derivedMessages.GetMessage(3);
                // Slot 3 is derived under the DISVARS tag.
                if (derivedMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(3);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                    //derive DISVars
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref ahDocProjItemName);
                    derivedGPValue = ApConfigGP.GPValueFromApLayer(ahDocProjItemName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(derivedGPValue, pGPParam);
                    //
                    isParameterUpdate = true;
                }

                // Validation is repeated only when a value was packed into a parameter, so that
                // the error checks below see the derived tables and not the original failures.
                if (isParameterUpdate)
                {
                    // The second pass uses the same flags as the first, and its messages replace
                    // the earlier ones. An error that remains here means the configuration could
                    // not supply a valid table for that slot either.
                    derivedMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }
                // Validate Error messages
                isParameterUpdate = false;
                // The flag is reused as an any-error marker. Each table that still fails adds its
                // own message before returning, so the user sees every failing slot at once rather
                // than only the first.
                derivedMsg = derivedMessages.GetMessage(0);
                if (derivedMsg.IsError())
                {
                    message.AddError(2, "in_well_table not defined properly");
                    isParameterUpdate = true;
                }
                derivedMsg = derivedMessages.GetMessage(1);
                if (derivedMsg.IsError())
                {
                    message.AddError(2, "in_cbflags_table not defined properly");
                    isParameterUpdate = true;
                }
                derivedMsg = derivedMessages.GetMessage(2);
                if (derivedMsg.IsError())
                {
                    message.AddError(2, "in_stressperiods_table not defined properly");
                    isParameterUpdate = true;
                }
                derivedMsg = derivedMessages.GetMessage(3);
                if (derivedMsg.IsError())
                {
                    message.AddError(2, "in_disvars_table not defined properly");
                    isParameterUpdate = true;
                }
                // If there is any errors, stop here
                if (isParameterUpdate)
                {
                    // Nothing has been read from the tables or written to disk at this point.
                    return;
                }

                //Get Table Objects
                ITable pWEL;
                ITable pCBFlags;
                ITable pStressPeriods;
                ITable pDISVars;
                IGPValue pWELGPValue;
                IGPValue pCBFlagsGPValue;
                IGPValue pStressPeriodsGPValue;
                IGPValue pDISVarsGPValue;
                // The indexes 0 to 3 here must follow the parameter order set in ParameterInfo.
                pWEL = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out pWELGPValue);
                pCBFlags = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out pCBFlagsGPValue);
                pStressPeriods = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 2, out pStressPeriodsGPValue);
                pDISVars = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 3, out pDISVarsGPValue);

                //Get Export package file
                pGPParam = (IGPParameter)paramvalues.get_Element(4);
                // Unpacking resolves the output file parameter to its value before its text is
                // taken.
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                // Parameter 4 is the output file. Its text is used as the path for both deleting
                // the old file and writing the new one.
                string szPackageFilename = pGPValue.GetAsText();

                //Get Auxiliary fields
                pGPParam = (IGPParameter)paramvalues.get_Element(5);
                // The auxiliary fields and comments are read from the parameter's own Value and
                // not through UnpackGPValue. If the optional inputs are left blank, the text may
                // be empty.
                string szAuxFields = pGPParam.Value.GetAsText();

                // Parameter 6 is the comments value table. Its text is handed to the worker as
                // szComments.
                pGPParam = (IGPParameter)paramvalues.get_Element(6);
                string szComments = pGPParam.Value.GetAsText();
                
                // Get the AHLayers and GPValues
                Hashtable aApHashGpValuePairs = new Hashtable();
                // pApLayers lists the fields expected under each tag, and aApHashGpValuePairs maps
                // each tag to the chosen table's value. Both are handed together to
                // GetApLayersByGPValueCollection, and the index lookups further down read the
                // mapped result from pApLayers.
                ApLayers pApLayers;
                ApFields pApFields;
                ApField pApField;
                // Shared buffer for every GetApField and Add call. Before each pApLayers.Add it is
                // set to the layer's tag.
                string derivedError = "";
                //
                // Define ApLayers for Export Package WELL
               
                pApLayers = new ApLayersClass();
                //
                //  WEL PACKAGE
                //
                pApLayer = new ApLayerClass();
                // The well layer lists six columns, and all of them are marked required. Only IJK,
                // SPID, Q and QFACT are later checked for an index.
                pApLayer.TagName = "WEL";
                pApLayer.ForInput = true;
                //
                pApFields = (ApFields)pApLayer.Fields;
                //
                pApField = GWConfig.GWConfig.GetApField("IJK", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("SPID", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("Q", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("QFACT", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("IFACE", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("SOURCEID", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                //
                derivedError = pApLayer.TagName;
                // The tag is also the key in the hash table just below. A second layer with the
                // same tag would make Hashtable.Add throw, and the outer catch would report that
                // as an error.
                pApLayers.Add(ref pApLayer, ref derivedError);
                //
                aApHashGpValuePairs.Add(pApLayer.TagName, pWELGPValue);

                //
                //  CBFlags
                //
                pApLayer = new ApLayerClass();
                // All eight budget flag columns are listed so the table maps completely. Only
                // IWELCB is marked required.
                pApLayer.TagName = "CBFlags";
                pApLayer.ForInput = true;
                //
                pApFields = (ApFields)pApLayer.Fields;
                //
                pApField = GWConfig.GWConfig.GetApField("IBCFCB", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("ILPFCB", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("IRIVCB", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                // IWELCB is the only flag this package needs. Its column index is passed to the
                // worker as the budget flag.
                pApField = GWConfig.GWConfig.GetApField("IWELCB", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("IDRNCB", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("IGHBCB", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("IRCHCB", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("IEVTCB", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                //
                derivedError = pApLayer.TagName;
                pApLayers.Add(ref pApLayer, ref derivedError);
                //
                aApHashGpValuePairs.Add(pApLayer.TagName, pCBFlagsGPValue);

                //
                //  StressPeriods
                //
                pApLayer = new ApLayerClass();
                // The stress period layer lists the time-step columns as required and the other
                // packages' columns as optional.
                pApLayer.TagName = "STRESSPERIODS";
                pApLayer.ForInput = true;
                //
                pApFields = (ApFields)pApLayer.Fields;
                //
                pApField = GWConfig.GWConfig.GetApField("SPID", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("PERLEN", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("NSTP", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("TSMULT", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("SSORTR", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("RIV_ITMP", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                // WEL_ITMP is required alongside the time-step fields. The other *_ITMP and
                // recharge/ET fields belong to other packages.
                pApField = GWConfig.GWConfig.GetApField("WEL_ITMP", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("DRN_ITMP", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("GHB_ITMP", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("CHD_ITMP", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("RCH_INRECH", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("RCH_INIRCH", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("EVT_INSURF", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("EVT_INEVTR", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("EVT_INEXDP", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("EVT_INIEVT", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                //
                derivedError = pApLayer.TagName;
                pApLayers.Add(ref pApLayer, ref derivedError);
                //
                aApHashGpValuePairs.Add(pApLayer.TagName, pStressPeriodsGPValue);
                
                //
                //  DISVars
                //
                pApLayer = new ApLayerClass();
                // The grid size comes from NLAY, NROW and NCOL, which are required. Units and
                // reference time are optional and are not read in this method.
                pApLayer.TagName = "DISVARS";
                pApLayer.ForInput = true;
                //
                pApFields = (ApFields)pApLayer.Fields;
                //
                pApField = GWConfig.GWConfig.GetApField("NLAY", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("NROW", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("NCOL", ApFieldMustExist.apFMERequired, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("ITMUNI", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("LENUNI", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                pApField = GWConfig.GWConfig.GetApField("REFTIME", ApFieldMustExist.apFMEOptional, ref derivedError);
                pApFields.Add(ref pApField, ref derivedError);
                //
                derivedError = pApLayer.TagName;
                pApLayers.Add(ref pApLayer, ref derivedError);
                //
                aApHashGpValuePairs.Add(pApLayer.TagName, pDISVarsGPValue);

                // Create Field mapping between fields in GWConfig DB and GPValueCollection
                
                string derivedErrorMsg = "";
                // This resolves the configured field names against the chosen tables. Any message
                // it returns means a required field is missing, so the export stops before the old
                // file is deleted.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, aApHashGpValuePairs, ref derivedErrorMsg);
                
                // Any text here means the mapping failed. Execute returns before the old output
                // file is deleted.
                if (derivedErrorMsg.Length > 0)
                {
                    message.AddError(2, derivedErrorMsg);
                    return;
                }
                //
                //Delete existing file
                //
                if (!ExportUtils.DeleteExistingTextFile(envMgr, szPackageFilename, message))
                {
                    // No message is added here. Any explanation of the failure can only come from
                    // DeleteExistingTextFile, which receives the message sink.
                    return;
                }
                //
                //Get DISVars table values
                int nNLAYER, nNROW, nNCOL;
                // Finds the three dimension columns from the mapped layers and the DISVars table.
                // A column that is not found is reported as -1.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsFieldIdx(pApLayers, pDISVars, out nNLAYER, out nNROW, out nNCOL);
                // -1 marks a field that was not found. All three grid dimensions are needed to
                // size the worker's cell indexing.
                if (nNLAYER == -1 || nNROW == -1 || nNCOL == -1)
                {
                    message.AddError(2, "Could not find DISVars table fields.");
                    return;
                }
                // These start at -1 and are used only when GetDISVarsValues returns true. Example:
                // a row with NLAY 3, NROW 100 and NCOL 50 gives NL 3, NR 100 and NC 50, and the
                // worker receives 100, 50, 3 in row, column, layer order.
                int NL = -1;
                int NR = -1;
                int NC = -1;
                if (!ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsValues(pDISVars, nNLAYER, nNROW, nNCOL,
                                                                     out NL, out NR, out NC))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }
                //
                //
                int nIJK, nSPId, nQ, nQFACT;
                int nIFACE, nSOURCEID;
                // nSPId, the well table's stress period column, is distinct from nSPID below,
                // which is the stress period table's column. The names differ only in case, and
                // each is passed to the worker beside its own table.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetWELFieldIdx(pApLayers, pWEL,
                                                               out nIJK, out nSPId, out nQ, out nQFACT,
                                                               out nIFACE, out nSOURCEID);
                // IFACE and SOURCEID are not checked here. Only the cell, stress period, Q and
                // QFACT columns are required.
                if (nIJK == -1 || nSPId == -1 || nQ == -1 || nQFACT == -1)
                {
                    message.AddError(2, "Could not find WEL table fields.");
                    return;
                }
                // The primary value column the worker writes: the rate (a well record has no
                // other value before its auxiliary ones). Its index comes from the well table itself.
                int nNumPrimaryFields = 1;
                // Example: if GetWELFieldIdx returned 5 for Q, the worker receives the array {5}
                // with count 1. Auxiliary columns are passed separately in nAuxFields.
                int[] nPrimaryFields = new int[nNumPrimaryFields];
                nPrimaryFields[0] = nQ;
                //
                int nNumAuxFields = 0;
                // nNumAuxFields is returned through ref and must match the length of the array
                // that is returned. It stays 0 when no auxiliary fields are chosen.
                int[] nAuxFields = ExportUtils.GetAuxFields(pWEL, szAuxFields, ref nNumAuxFields);

                //
                // Get CBFlags table values
                int nIBCFCB, nILPFCB, nIRIVCB, nIWELCB, nIDRNCB, nIGHBCB, nIRCHCB, nIEVTCB;
                // All eight flag indexes are produced, but only IWELCB is checked and passed to
                // the worker.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetCBFlagsFieldIdx(pApLayers, pCBFlags, out nIBCFCB, out nILPFCB, out nIRIVCB, out nIWELCB, out nIDRNCB, out nIGHBCB, out nIRCHCB, out nIEVTCB);
                if (nIWELCB == -1)
                {
                    message.AddError(2, "Could not find CBFlags table fields.");
                    return;
                }
                //
                // Get StressPeriods table values
                int nSPID, nPERLEN, nNSTP, nTSMULT, nSSORTR;
                int nRIV_ITMP, nWEL_ITMP, nDRN_ITMP, nGHB_ITMP, nCHD_ITMP;
                int nRCH_INRECH, nRCH_INIRCH;
                // Twelve indexes are returned. nSPID is the only one passed to the worker, and
                // nNSTP is only checked.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetStressPeriodsFieldIdx2(pApLayers, pStressPeriods,
                                                                  out nSPID, out nPERLEN, out nNSTP, out nTSMULT, out nSSORTR,
                                                                  out nRIV_ITMP, out nWEL_ITMP, out nDRN_ITMP, out nGHB_ITMP,
                                                                  out nCHD_ITMP,
                                                                  out nRCH_INRECH, out nRCH_INIRCH);
                // Only SPID and NSTP are checked, even though WEL_ITMP was declared as required in
                // the config above.
                if (nSPID == -1 || nNSTP == -1)
                {
                    message.AddError(2, "Could not find StressPeriods table fields.");
                    return;
                }
                //
                // Call WORKER function
                //
                if (fnExportListBc(szPackageFilename, szComments, NR, NC, NL,
                                          pWEL, nIJK, nSPId,
                                          nPrimaryFields, nNumPrimaryFields,
                                          nAuxFields, nNumAuxFields,
                                          pCBFlags, nIWELCB,
                                          pStressPeriods, nSPID,
                                          message, trackcancel) == false)
                {
                    // The worker received the message sink and the cancel tracker, so it may
                    // already have added its own messages. This general error is added after them.
                    message.AddError(2, "Could not write WEL file.");
                    return;
                }
               //------------------------------
                // Finish
               //------------------------------
                ApXmlMgr pApXMLMgr = (ApXmlMgr)m_apProgMgr.pXMLMgr;
                // Reached only after the worker succeeds. Every failed run returns earlier and
                // saves nothing to the document at m_ahdName.
                pApXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
               //
            }
            catch (Exception e)
            {
                // Any exception becomes a tool error message, so the geoprocessing host never sees
                // it thrown.
                message.AddError(2, e.Message);
            }
        }

        public IName FullName
        {
            get
            {
                // A new factory is created on each read. It looks the tool up by the same string
                // that Name returns.
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName("ExportPackageWell");
            }
        }

        /// <summary>
        /// No parameter gets a custom renderer.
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
            get { return m_szHelpFile; ; }
        }

        /// <summary>
        /// No license check is made, so the tool is always available to run.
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
            get { return "ExportPackageWell"; }
        }

        /// <summary>
        /// This builds the parameter list from the project configuration. It also sets the document
        /// name, project name, progress manager and config node that Execute and Validate use
        /// later. It returns null if the config has no entry for any of the four tables, or if
        /// anything throws.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {

                // Any exception while building the list makes the whole property null, not a
                // partial list.
                try
                {
                    //
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    // Both environment values are cast straight to string. A value of another type
                    // throws, and the catch below then returns null.
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    //
                    if (m_ahdName == null || m_ahdName.Length == 0)
                    {
                        // When no document is set in the environment, the default GW configuration
                        // XML is used.
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    //
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    {
                        // Turns a null project name into an empty string, so every later lookup
                        // receives a string.
                        m_ahProjName = "";
                    }
                   
                    //Create Parameters

                    IArray parameterArray = new ESRI.ArcGIS.esriSystem.ArrayClass();

                    //
                    ApLayer pApLayer;
                    string derivedError = "";
                    IGPParameterEdit param;


                    // Each read of ParameterInfo creates a new manager and reloads the document,
                    // replacing the state that Validate and Execute use afterward.
                    m_apProgMgr = new ApProgWorkMgrClass();
                    // LoadXml returns the config node name. That name is kept and used for every
                    // later layer lookup and for the save at the end of Execute.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);
                    //
                    // WEL Table
                    //
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "WEL", ref derivedError);
                    // A missing WEL entry in the configuration ends the property with null, and
                    // the three remaining lookups are not attempted.
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    //
                    param = ApConfigGP.GetGPParameterFromApLayer(
                                                                    "", pApLayer, "in_well_table"
                                                                  , esriGPParameterDirection.esriGPParameterDirectionInput
                                                                  , esriGPParameterType.esriGPParameterTypeRequired);
                    //
                    param.DisplayName = "Input Well Table";
                    // Category only groups parameters in the dialog and has no effect on parameter
                    // order or indexes.
                    param.Category = "List-Based Stress Packages";
                    parameterArray.Add(param);
                    //
                    // CBFlags Table
                    //
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref derivedError);
                    // Same early exit when the configuration has no CBFlags entry.
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    param = ApConfigGP.GetGPParameterFromApLayer(
                                                                    "", pApLayer, "in_cbflags_table"
                                                                  , esriGPParameterDirection.esriGPParameterDirectionInput
                                                                  , esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input CBFlags Table";
                    param.Category = "Output Control";
                    parameterArray.Add(param);
                    //
                    // StressPeriods Table
                    //
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref derivedError);
                    // Same early exit for a missing STRESSPERIODS entry.
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    param = ApConfigGP.GetGPParameterFromApLayer(
                                                                    "", pApLayer, "in_stressperiods_table"
                                                                  , esriGPParameterDirection.esriGPParameterDirectionInput
                                                                  , esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input StressPeriods Table";
                    param.Category = "Discretization (DIS)";
                    parameterArray.Add(param);
                    //
                    // DISVars Table
                    //
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref derivedError);
                    // Same early exit for a missing DISVARS entry.
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    param = ApConfigGP.GetGPParameterFromApLayer(
                                                                    "", pApLayer, "in_disvars_table"
                                                                  , esriGPParameterDirection.esriGPParameterDirectionInput
                                                                  , esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input DISVars Table";
                    param.Category = "Discretization (DIS)";
                    parameterArray.Add(param);
                    // Define Other input parameters
                    //
                    // Output WEL file
                    //
                    param = new GPParameterClass();
                    // The file data type and an empty file value let the dialog offer a path
                    // picker for the output.
                    param.DataType = (IGPDataType)new DEFileTypeClass();
                    //Important to cast to a value, otherwise add will not know which interface added!!
                    param.Value = (IGPValue)new DEFileClass();
                    //
                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    param.DisplayName = "Output Well Package file"; 
                    // Execute reads this parameter by index 4, not by name, so it must stay the
                    // fifth parameter added.
                    param.Name = "out_well_file";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameterArray.Add(param);

                    // The auxiliary field list is tied by name to "in_well_table", so it offers
                    // that table's columns. It is added directly after the output file, which
                    // makes it index 5 and the comments index 6.
                    ArcHydroGW.Utilities.GPUtils.AddParameterFieldsListControl(param, parameterArray, "Well Package Table Auxiliary Fields", "package_aux_fields", "in_well_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, null, -1);
                    //
                    // export comments (value table)
                    //
                    IGPValueTableType commentsAsValueTableType = new GPValueTableTypeClass();
                    // The comments parameter is a value table with a single string column named
                    // Comments. Execute reads the whole table as one text value.
                    IGPValueTable commentValueTable = new GPValueTableClass();
                    IGPDataType stringType = new GPStringTypeClass();
                    commentsAsValueTableType.AddDataType(stringType, "Comments", 100, null);
                    commentValueTable.AddDataType(stringType);

                    param = new GPParameterClass();
                    param.DataType = (IGPDataType)commentsAsValueTableType;
                    param.Value = (IGPValue)commentValueTable;

                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "Comments";
                    param.Name = "comments";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    param.Category = "Comments";
                    parameterArray.Add(param);
                    //
                    //
                    return parameterArray;

                }
                catch (Exception)
                {
                    // A failure here leaves m_Parameters null when Validate called this property.
                    return null;
                }
            }
            
        }

        /// <summary>
        /// Validate mirrors the derive-then-revalidate step of Execute, so the dialog shows the
        /// tables taken from the configuration. The first call fills m_Parameters through
        /// ParameterInfo, which also sets up the config state. It returns null if anything throws.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            // Holds either the final validation messages or null when anything throws.
            IGPMessages returnMessages;
            try
            {
                // ParameterInfo may return null. In that case m_Parameters stays null, and this
                // branch runs again on the next call.
                if (m_Parameters == null)
                {
                    m_Parameters = this.ParameterInfo;
                }
                //
                //Validate input parameters
                IGPMessages messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                //
                IGPParameter pGPParam;
                // Receives the layer that the configuration lists for the tag of a failing slot.
                ApLayer pApLayer;
                IGPValue derivedGPValue;
                //
                bool isParameterUpdate = false;
                // Unlike Execute, Validate passes updateValues through and calls InternalValidate
                // with its fourth argument true. It also sets the flag only when a table slot was
                // actually derived.
                string ahDocProjItemName = "";
                //
                IGPMessage pMsg = messages.GetMessage(0);
                // Message 0 belongs to the well table. If it failed, the configured WEL table is
                // put in its place so the dialog shows it.
                if (pMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(0);
                    IGPValue pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                    //derive WEL Table
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "WEL", ref ahDocProjItemName);
                    derivedGPValue = ApConfigGP.GPValueFromApLayer(ahDocProjItemName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(derivedGPValue, pGPParam);
                    
                    isParameterUpdate = true;
                }
                pMsg = messages.GetMessage(1);
                // Slot 1 is derived in the same way under the CBFlags tag.
                if (pMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(1);
                    IGPValue pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                    //derive CBFlags
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref ahDocProjItemName);
                    derivedGPValue = ApConfigGP.GPValueFromApLayer(ahDocProjItemName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(derivedGPValue, pGPParam);
                    
                    isParameterUpdate = true;
                }
                pMsg = messages.GetMessage(2);
                // Slot 2 is derived under the STRESSPERIODS tag.
                if (pMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(2);
                    IGPValue pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                    //derive Stress Periods
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref ahDocProjItemName);
                    derivedGPValue = ApConfigGP.GPValueFromApLayer(ahDocProjItemName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(derivedGPValue, pGPParam);

                    isParameterUpdate = true;
                }

                
                pMsg = messages.GetMessage(3);
                // Slot 3 is derived under the DISVARS tag.
                if (pMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(3);
                    IGPValue pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                    //derive DISVAR
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref ahDocProjItemName);
                    derivedGPValue = ApConfigGP.GPValueFromApLayer(ahDocProjItemName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(derivedGPValue, pGPParam);

                    isParameterUpdate = true;
                }

                if (isParameterUpdate)
                {
                    // The new messages replace the first set, so the dialog reports the state
                    // after derivation rather than the original failures.
                    messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }
                //
                returnMessages = messages;

            }
            catch (Exception)
            {
                // Any exception yields null instead of a message list.
                returnMessages = null;
            }

            return returnMessages;
        }

        #endregion

    }
}
