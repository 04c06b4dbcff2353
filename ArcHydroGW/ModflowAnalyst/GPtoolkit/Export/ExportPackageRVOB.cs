/*
 * Writes a river-flow observation (RVOB) package text file from four input tables (OBSVars, FLOB,
 * FLOBFactors and DISVars) as a geoprocessing tool. ParameterInfo loads the project XML
 * configuration and builds six parameters in a fixed order: the four tables, the output file and a
 * comments table. Validate and Execute both replace any table parameter that fails validation with
 * the layer the configuration names for it, then validate again. Execute then checks that the
 * chosen tables carry the needed fields, reads the grid size and the two river multipliers, and
 * hands the tables and field indices to the native worker. Shared state (the configuration
 * manager, node name and document path) is set in ParameterInfo and read by Validate and Execute.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;

using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    /// <summary>
    /// The COM Guid and ProgId register this class so the function factory and the geoprocessing
    /// framework can create it by identity; changing them breaks existing registrations.
    /// </summary>
    [Guid("ff68c0d7-a8c3-4beb-8ec4-2872ea6749a7")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageRVOB")]
    public class ExportPackageRVOB : IGPFunction
    {
        #region class variables

        /// <summary>
        /// Parameter definitions built once by ParameterInfo on the first Validate call. Execute
        /// passes them to InternalValidate, so it depends on Validate having run first.
        /// </summary>
        IArray m_Parameters;

        #region C++ DLL Declaration

        /// <summary>
        /// Forwards every argument unchanged to the worker, which writes the file. numi, numj and
        /// numk are the row, column and layer counts. The idx_ arguments are column positions in
        /// the FLOB and FLOBFactors tables. tomultrv and evfrv are the river multiplier values read
        /// from OBSVars. The worker returns false when it cannot write.
        /// </summary>
        private static bool fnExportPackageRVOB([MarshalAs(UnmanagedType.LPStr)] string szFilename, [MarshalAs(UnmanagedType.LPStr)] string szComments,
            int numi, int numj, int numk, [MarshalAs(UnmanagedType.IUnknown)] object a_FLOBTable, [MarshalAs(UnmanagedType.IUnknown)] object a_FLOBFactorsTable,
            [MarshalAs(UnmanagedType.IUnknown)] object a_OBSVarsTable, int idx_flob_flobtype, int idx_flob_flobid, int idx_flob_obsname, int idx_flob_irefsp,
            int idx_flob_toffset, int idx_flob_hobs, int idx_flob_statistic, int idx_flob_statflag, int idx_flob_plotsymbol, int idx_flobfac_flobid,
            int idx_flobfac_ijk, int idx_flobfac_factor, double tomultrv, double evfrv, [MarshalAs(UnmanagedType.IUnknown)] object a_Message) =>
            AHGW_Worker.Worker.fnExportPackageRVOB(szFilename, szComments, numi, numj, numk, a_FLOBTable, a_FLOBFactorsTable, a_OBSVarsTable, idx_flob_flobtype, idx_flob_flobid, idx_flob_obsname, idx_flob_irefsp, idx_flob_toffset, idx_flob_hobs, idx_flob_statistic, idx_flob_statflag, idx_flob_plotsymbol, idx_flobfac_flobid, idx_flobfac_ijk, idx_flobfac_factor, tomultrv, evfrv, a_Message);

        #endregion

        /// <summary>
        /// Shared utility object used to validate parameters and to pack and unpack their values.
        /// </summary>
        IGPUtilities m_GPUtilities;

        /// <summary>
        /// Metadata file name returned by MetadataFile.
        /// </summary>
        private string m_metadatafile = "ExportPackageRVOB.xml";
        /// <summary>
        /// Help topic id returned by HelpContext, paired with the help file below.
        /// </summary>
        private int m_HelpContextID = 7350034;
        private string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Geoprocessor used only to read the ahgwdocument and ahgwprojectname environment values
        /// in ParameterInfo.
        /// </summary>
        Geoprocessor m_gp;

        // internal parameter values and environment variables
        string m_ahdName;
        /// <summary>
        /// Document path and project name resolved in ParameterInfo. An empty project name is
        /// passed on to the configuration lookups as "".
        /// </summary>
        string m_ahProjName;

        /// <summary>
        /// Configuration manager created in ParameterInfo. It is passed by ref to every layer
        /// lookup, and Execute saves its node back to the document at the end.
        /// </summary>
        ApFramework9.ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Root node name returned by LoadXml. It selects the configuration section for every layer
        /// lookup and for the final save.
        /// </summary>
        string m_configNodeName;
        #endregion
        /// <summary>
        /// Only the utilities and geoprocessor are created here; configuration state waits until
        /// ParameterInfo runs.
        /// </summary>
        public ExportPackageRVOB()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
        }

        /// <summary>
        /// Returning null leaves the framework to use its default tool dialog.
        /// </summary>
        public UID DialogCLSID
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Label shown to users; the programmatic name is in Name.
        /// </summary>
        public string DisplayName
        {
            get
            {
                return "Export Package RVOB";
            }
        }

        /// <summary>
        /// Runs the export in a fixed order: repair and revalidate the inputs, check the table
        /// schemas against the configuration, delete any old output file, resolve field indices and
        /// values, then write the file and save the configuration. Every failure adds an error at
        /// code 2 and returns early, so the configuration is saved only after a successful write.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                // Validation messages come back one per parameter, so message index n describes
                // parameter n; the checks below rely on this ordering for parameters 0 to 3.
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                // An error at any severity level already forces a second validation below, even
                // when no parameter gets replaced.
                bool bRedefinedParams = false;
                if (gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    bRedefinedParams = true;

                // check for error messages
                IGPParameter gpParam;
                IGPValue gpValue;
                ApFramework9.ApLayer apLayer;
                IGPValue gpValue2;

                // Passed by ref into the configuration calls, which can fill it;
                // GPValueFromApLayer then receives whatever GetApLayer left in it.
                string configKeyword = "";
                //arrobsVars
                IGPMessage gpMsg = gpMessages.GetMessage(0);
                // Parameter 0 is the OBSVars table. If it is invalid, the value is replaced with
                // the table the configuration maps to the OBSVARS tag. The unpacked gpValue is not
                // used afterwards.
                if (gpMsg.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(0);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "OBSVARS", ref configKeyword);

                    gpValue2 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(configKeyword, apLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);
                    // Writes the configured value back into the parameter itself, so the second
                    // validation and the later table reads see the replacement.
                    m_GPUtilities.PackGPValue(gpValue2, gpParam);
                    bRedefinedParams = true;
                }

                //arrflob
                gpMsg = gpMessages.GetMessage(1);
                // Same replacement for parameter 1, the FLOB table, using the FLOB tag.
                if (gpMsg.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(1);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "FLOB", ref configKeyword);

                    gpValue2 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(configKeyword, apLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue2, gpParam);
                    bRedefinedParams = true;
                }

                //arrflobFactors
                gpMsg = gpMessages.GetMessage(2);
                // Same replacement for parameter 2, the FLOBFactors table, using the FLOBFACTORS
                // tag.
                if (gpMsg.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(2);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "FLOBFACTORS", ref configKeyword);

                    gpValue2 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(configKeyword, apLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue2, gpParam);
                    bRedefinedParams = true;
                }

                //arrdis
                gpMsg = gpMessages.GetMessage(3);
                // Same replacement for parameter 3, the DISVars table, using the DISVARS tag.
                if (gpMsg.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(3);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "DISVARS", ref configKeyword);

                    gpValue2 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(configKeyword, apLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue2, gpParam);
                    bRedefinedParams = true;
                }

                // Revalidates so that the messages reflect the replaced values rather than the
                // original errors.
                if (bRedefinedParams)
                {
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                // test for error messages from validate
                bRedefinedParams = false;
                // Any table still in error after replacement is reported by its parameter name.
                // All four are checked before returning, so the user sees every bad input at once.
                gpMsg = gpMessages.GetMessage(0);
                if (gpMsg.IsError())
                {
                    message.AddError(2, "in_obsvars_table not defined properly");
                    bRedefinedParams = true;
                }
                gpMsg = gpMessages.GetMessage(1);
                if (gpMsg.IsError())
                {
                    message.AddError(2, "in_flob_table not defined properly");
                    bRedefinedParams = true;
                }
                gpMsg = gpMessages.GetMessage(2);
                if (gpMsg.IsError())
                {
                    message.AddError(2, "in_flobfactors_table not defined properly");
                    bRedefinedParams = true;
                }
                gpMsg = gpMessages.GetMessage(3);
                if (gpMsg.IsError())
                {
                    message.AddError(2, "in_disvars_table not defined properly");
                    bRedefinedParams = true;
                }
                // Stops before any table is opened if at least one of the four inputs is still
                // invalid.
                if (bRedefinedParams)
                    return;


                // get the pointers to variables
                IGPValue gpOBSValue, gpFLOBValue, gpFLOBFactorsValue, gpDISValue;
                // Opens the four tables by parameter position (0 OBSVars, 1 FLOB, 2 FLOBFactors, 3
                // DISVars). Each table's GP value is also kept so it can be matched to its
                // configuration layer below.
                ITable pOBSTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out gpOBSValue);
                ITable pFLOBTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out gpFLOBValue);
                ITable pFLOBFactorsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 2, out gpFLOBFactorsValue);
                ITable pDISTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 3, out gpDISValue);

                // Parameter 4 is the output file; its text form is the path written to and deleted
                // beforehand.
                gpParam = (IGPParameter)paramvalues.get_Element(4);
                gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                // turn it into a catalog path string
                string szName = gpValue.GetAsText();


                // get parameter comment field
                gpParam = (IGPParameter)paramvalues.get_Element(5);
                // Parameter 5 is the comments value table; its text form is passed to the worker
                // as the file comments.
                string szComments = gpParam.Value.GetAsText();

                #region check input source values
                // Maps each layer tag to the GP value the user chose. Each tag is added once, so
                // Hashtable.Add never meets a duplicate key here.
                Hashtable arrSources = new Hashtable();

                //arrobsVars
                ApFramework9.ApLayers arrLayers = new ApFramework9.ApLayersClass();
                // Describes the fields expected in OBSVars. Fields marked apFMERequired must exist
                // and apFMEOptional ones may be absent; only the CH and RV multiplier indices are
                // checked for -1 later.
                configKeyword = "";
                apLayer = new ApFramework9.ApLayerClass();
                apLayer.TagName = "OBSVARS";
                apLayer.ForInput = true;
                ApFramework9.ApFields arrFields = apLayer.Fields;
                ApFramework9.ApField myField = GWConfig.GWConfig.GetApField("OUTNAM", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("ISCALS", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("TOMULTH", ApFramework9.ApFieldMustExist.apFMEOptional,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("EVH", ApFramework9.ApFieldMustExist.apFMEOptional,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("TOMULTGB", ApFramework9.ApFieldMustExist.apFMEOptional,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("EVFGB", ApFramework9.ApFieldMustExist.apFMEOptional,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("TOMULTDR", ApFramework9.ApFieldMustExist.apFMEOptional,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("EVFDR", ApFramework9.ApFieldMustExist.apFMEOptional,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("TOMULTRV", ApFramework9.ApFieldMustExist.apFMEOptional,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("EVFRV", ApFramework9.ApFieldMustExist.apFMEOptional,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                // TOMULTCH and EVFCH are required here even though the RV pair is the one this
                // export reads.
                myField = GWConfig.GWConfig.GetApField("TOMULTCH", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("EVFCH", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                // The tag name is used as the key when the layer joins the collection.
                configKeyword = apLayer.TagName;
                arrLayers.Add(ref apLayer, ref configKeyword);
                // Links the OBSVARS description to the chosen table so the configuration step
                // below can resolve the two together.
                arrSources.Add(apLayer.TagName, gpOBSValue);

                //arrflob
                apLayer = new ApFramework9.ApLayerClass();
                // Every FLOB field is required. The same ten are checked for -1 after index
                // lookup, and all but HSIM are passed to the worker.
                apLayer.TagName = "FLOB";
                apLayer.ForInput = true;
                arrFields = apLayer.Fields;
                myField = GWConfig.GWConfig.GetApField("FLOBID", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("FLOBTYPE", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("OBSNAM", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("IREFSP", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("TOFFSET", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("HOBS", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("HSIM", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("STATISTIC", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("STATFLAG", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("PLOTSYMBOL", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                configKeyword = apLayer.TagName;
                arrLayers.Add(ref apLayer, ref configKeyword);
                // Registers the FLOB description with its chosen table.
                arrSources.Add(apLayer.TagName, gpFLOBValue);

                //arrflobFactors
                apLayer = new ApFramework9.ApLayerClass();
                apLayer.TagName = "FLOBFACTORS";
                apLayer.ForInput = true;
                arrFields = apLayer.Fields;
                myField = GWConfig.GWConfig.GetApField("FLOBID", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("IJK", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("FACTOR", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                configKeyword = apLayer.TagName;
                arrLayers.Add(ref apLayer, ref configKeyword);
                // FLOBFactors needs its id, cell and factor fields, which the worker uses to join
                // factors to FLOB rows.
                arrSources.Add(apLayer.TagName, gpFLOBFactorsValue);

                //arrdis
                apLayer = new ApFramework9.ApLayerClass();
                apLayer.TagName = "DISVARS";
                apLayer.ForInput = true;
                arrFields = apLayer.Fields;
                // Only the three grid counts are required; the unit and reference-time fields are
                // optional and are not read by this export.
                myField = GWConfig.GWConfig.GetApField("NLAY", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("NROW", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("NCOL", ApFramework9.ApFieldMustExist.apFMERequired,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("ITMUNI", ApFramework9.ApFieldMustExist.apFMEOptional,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("LENUNI", ApFramework9.ApFieldMustExist.apFMEOptional,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                myField = GWConfig.GWConfig.GetApField("REFTIME", ApFramework9.ApFieldMustExist.apFMEOptional,
                    ref configKeyword);
                arrFields.Add(ref myField, ref configKeyword);
                configKeyword = apLayer.TagName;
                arrLayers.Add(ref apLayer, ref configKeyword);
                // Registers DISVARS, completing the four layer/value pairs that the resolution
                // call needs.
                arrSources.Add(apLayer.TagName, gpDISValue);

                string message1 = "";
                // Matches each described layer against the table chosen for its tag through the
                // configuration manager. Any problem is reported as text in message1 rather than
                // as a return value.
                ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr,
                    m_configNodeName, m_ahProjName, arrLayers, arrSources, ref message1);

                // A non-empty message means at least one table does not fit its description, so
                // the export stops with that text as the error.
                if (message1.Length > 0)
                {
                    message.AddError(2, message1);
                    return;
                }
                #endregion

                #region delete existing output file
                // Clears any earlier output at the target path. If this helper returns false,
                // Execute stops without writing a new file.
                if (!ExportUtils.DeleteExistingTextFile(envMgr, szName, message))
                {
                    return;
                }
                #endregion

                #region obtain field indicies
                int idx_obsVars_tomultrv, idx_obsVars_evfrv;
                int idx_obsVars_tomulth, idx_obsVars_evfh, idx_obsVars_tomultgb, idx_obsVars_evfgb, idx_obsVars_tomultdr, idx_obsVars_evfdr;
                int idx_obsVars_outnam, idx_obsVars_tomultch, idx_obsVars_evfch, idx_obsVars_iscals;
                // Each index is the table's column position for the configured field, or -1 when
                // it cannot be found.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetOBSVarsFieldIdx(arrLayers, pOBSTable,
                    out idx_obsVars_outnam, out idx_obsVars_iscals,
                    out idx_obsVars_tomulth, out idx_obsVars_evfh,
                    out idx_obsVars_tomultgb, out idx_obsVars_evfgb,
                    out idx_obsVars_tomultdr, out idx_obsVars_evfdr,
                    out idx_obsVars_tomultrv, out idx_obsVars_evfrv,
                    out idx_obsVars_tomultch, out idx_obsVars_evfch);

                // Only the CH and RV pairs are required to be present; the other OBSVars indices
                // may be -1 without stopping the export.
                if (idx_obsVars_tomultch == -1 || idx_obsVars_evfch == -1 ||
                    idx_obsVars_tomultrv == -1 || idx_obsVars_evfrv == -1)
                {
                    message.AddError(2, "Could not find OBSVars table fields.");
                    return;
                }

                int idx_flob_flobtype, idx_flob_flobid, idx_flob_obsname, idx_flob_irefsp, idx_flob_toffset, idx_flob_hobs;
                int idx_flob_hsim, idx_flob_statflag, idx_flob_statistic, idx_flob_plotsymbol;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetFLOBFieldIdx(arrLayers, pFLOBTable, out idx_flob_flobid, out idx_flob_flobtype,
                    out idx_flob_obsname, out idx_flob_irefsp, out idx_flob_toffset, out idx_flob_hobs,
                    out idx_flob_hsim, out idx_flob_statistic, out idx_flob_statflag, out idx_flob_plotsymbol);

                // Every FLOB column must resolve, including HSIM, even though HSIM is not passed
                // to the worker.
                if (idx_flob_flobtype == -1 || idx_flob_flobid == -1 || idx_flob_obsname == -1 || idx_flob_irefsp == -1 || idx_flob_toffset == -1 || idx_flob_hobs == -1
                    || idx_flob_hsim == -1 || idx_flob_statflag == -1 || idx_flob_statistic == -1 || idx_flob_plotsymbol == -1)
                {
                    message.AddError(2, "Could not find FLOB table fields.");
                    return;
                }

                int idx_flobfac_flobid, idx_flobfac_ijk, idx_flobfac_factor;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetFLOBFactorsFieldIdx(arrLayers, pFLOBFactorsTable,
                    out idx_flobfac_flobid, out idx_flobfac_ijk, out idx_flobfac_factor);

                // All three FLOBFactors columns must resolve before the worker can join factors to
                // observations.
                if (idx_flobfac_flobid == -1 || idx_flobfac_ijk == -1 || idx_flobfac_factor == -1)
                {
                    message.AddError(2, "Could not find FLOBFactors table fields.");
                    return;
                }

                int idx_DIS_nlay, idx_DIS_nrow, idx_DIS_ncol;
                // The counts are later passed as rows, columns, layers in that order. For example,
                // 3 layers, 50 rows and 40 columns become numi 50, numj 40, numk 3.
                int i_NLAY, i_NROW, i_NCOL;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsFieldIdx(arrLayers, pDISTable, out idx_DIS_nlay, out idx_DIS_nrow, out idx_DIS_ncol);

                // Reads the single DISVars row for the grid size; a value of -1 means it could not
                // be read.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsValues(pDISTable, idx_DIS_nlay, idx_DIS_nrow, idx_DIS_ncol, out i_NLAY, out i_NROW, out i_NCOL);

                // A missing count in any dimension stops the export, because the worker needs the
                // full grid size.
                if (i_NLAY == -1 || i_NROW == -1 || i_NCOL == -1)
                {
                    message.AddError(2, "Could not find NLAYER, NCOL, NROW values in DISVars table.");
                    return;
                }

                #endregion

                // Both start at zero, so a value the query does not supply stays zero and is
                // caught by the check below.
                double multRV, evfRV;
                multRV = 0;
                evfRV = 0;
                // Reads one value from the OBSVars table for each of the two river columns found
                // earlier.
                ArcHydroGW.Utilities.GPUtils.QuerySingleField(pOBSTable, idx_obsVars_tomultrv, ref multRV);
                ArcHydroGW.Utilities.GPUtils.QuerySingleField(pOBSTable, idx_obsVars_evfrv, ref evfRV);

                // Zero counts as missing. For example, TOMULTRV 1.0 with EVFRV 0 still stops the
                // export, because either value being zero fails the test.
                if (multRV == 0 || evfRV == 0)
                {
                    message.AddError(2, "OBSVars table is missing TOMULTRV and EVFRV.");
                    return;
                }

                // export the file
                if (!fnExportPackageRVOB(szName, szComments, i_NROW, i_NCOL, i_NLAY, pFLOBTable, pFLOBFactorsTable, pOBSTable,
                    idx_flob_flobtype, idx_flob_flobid, idx_flob_obsname, idx_flob_irefsp, idx_flob_toffset, idx_flob_hobs, idx_flob_statistic, idx_flob_statflag,
                    idx_flob_plotsymbol, idx_flobfac_flobid, idx_flobfac_ijk, idx_flobfac_factor,
                    multRV, evfRV, message))
                {
                    // A false result from the worker ends the tool with this error. The
                    // configuration node is saved to the document only when the write succeeds.
                    message.AddError(2, "Could not write RVOB file.");
                    return;
                }

                // save from apconfig xml to ah document
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);

            }
            catch (Exception ex)
            {
                // Any exception during the run is reported as a tool error with its message
                // instead of propagating to the framework.
                message.AddError(2, ex.Message);
                return;
            }

        }

        /// <summary>
        /// Resolves this tool's name object through the package's function factory, using the same
        /// string that Name returns.
        /// </summary>
        public IName FullName
        {
            get
            {
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory() as IGPFunctionFactory;
                return (IName)functionFactory.GetFunctionName("ExportPackageRVOB");
            }
        }

        /// <summary>
        /// No custom renderer is supplied for any parameter.
        /// </summary>
        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        /// <summary>
        /// Help topic id taken from the field set at construction.
        /// </summary>
        public int HelpContext
        {
            get
            {
                return m_HelpContextID;
            }
        }

        /// <summary>
        /// Compiled help file that the context id above refers to.
        /// </summary>
        public string HelpFile
        {
            get
            {
                return m_szHelpFile;
            }
        }

        /// <summary>
        /// The tool reports itself as always licensed, so no extension check takes place before it
        /// runs.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }

        /// <summary>
        /// Metadata file name taken from the field set at construction.
        /// </summary>
        public string MetadataFile
        {
            get
            {
                return m_metadatafile;
            }
        }

        /// <summary>
        /// Programmatic tool name; it must match the name FullName requests from the factory.
        /// </summary>
        public string Name
        {
            get
            {
                return "ExportPackageRVOB";
            }
        }

        /// <summary>
        /// Builds the six parameter definitions and, as a side effect, loads the configuration used
        /// by Validate and Execute. Returns null if any of the four table layers is missing from
        /// the configuration or if anything throws.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    // Environment values choose the project document and project name; when
                    // ahgwdocument is empty, the default configuration file is used instead.
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    // A null project name becomes an empty string, so later lookups never receive
                    // null.
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";

                    // load the xml file
                    m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    // Replaces any earlier configuration manager, so each call reloads the
                    // document from disk.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    // construct the parameters
                    IArray parameters = new ArrayClass();

                    IGPParameterEdit inObsVarsTable;
                    // Shared by ref across the four lookups below.
                    string configKeyword = "";
                    // Each table parameter is built from the configuration layer for its tag, and
                    // the tag order here fixes parameter positions 0 to 3.
                    ApFramework9.ApLayer aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr,
                        m_configNodeName, m_ahProjName, "OBSVARS", ref configKeyword);

                    // No OBSVARS layer in the configuration means the tool cannot define its
                    // inputs, so it has no parameters.
                    if (aLayer == null)
                        return null;

                    // input OBSVars Table
                    inObsVarsTable = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer,
                        "in_obsvars_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    // Display names and categories only affect how the tool dialog groups its
                    // inputs.
                    inObsVarsTable.DisplayName = "Input OBSVars Table";
                    inObsVarsTable.Category = "Observations";
                    parameters.Add(inObsVarsTable);

                    // input FLOB Table
                    IGPParameterEdit inFLOBTable;
                    // Same construction for the FLOB layer, giving parameter 1.
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr,
                        m_configNodeName, m_ahProjName, "FLOB", ref configKeyword);

                    if (aLayer == null)
                        return null;

                    inFLOBTable = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer,
                        "in_flob_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    inFLOBTable.DisplayName = "Input FLOB Table";
                    inFLOBTable.Category = "Observations";
                    parameters.Add(inFLOBTable);

                    //input FLOBFactors Table
                    IGPParameterEdit inFLOBFactorsTable;
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr,
                        m_configNodeName, m_ahProjName, "FLOBFACTORS", ref configKeyword);

                    if (aLayer == null)
                        return null;

                    inFLOBFactorsTable = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer,
                        "in_flobfactors_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    inFLOBFactorsTable.DisplayName = "Input FLOBFactors Table";
                    inFLOBFactorsTable.Category = "Observations";
                    parameters.Add(inFLOBFactorsTable);

                    // input DISVars Table
                   IGPParameterEdit inDISTable;
                    // setup DIS table parameter
                    aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr,
                        m_configNodeName, m_ahProjName, "DISVARS", ref configKeyword);

                    if (aLayer == null)
                        return null;

                    // DISVARS gives parameter 3, the last table; it is grouped under the
                    // discretization category.
                    inDISTable = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer,
                        "in_disvars_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    inDISTable.DisplayName = "Input DISVars Table";
                    inDISTable.Category = "Discretization (DIS)";
                    parameters.Add(inDISTable);

                    // define output text file
                    IGPParameterEdit outputRSFile = new GPParameterClass();
                    // Parameter 4 is a required output file. Execute reads its text as the path to
                    // write.
                    outputRSFile.DataType = new DEFileTypeClass() as IGPDataType;
                    outputRSFile.Value = new DEFileClass() as IGPValue;
                    outputRSFile.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    outputRSFile.DisplayName = "Output RVOB Package file";
                    outputRSFile.Name = "out_rvob_file";
                    outputRSFile.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    // Must be added fifth, because Execute reads the output path from element 4.
                    parameters.Add(outputRSFile);

                    //comment parameter
                    IGPValueTableType vTabletype = new GPValueTableTypeClass();
                    // Parameter 5 is an optional value table with a single string column named
                    // Comments. Execute reads its text form as the file comments.
                    IGPValueTable vTable = new GPValueTableClass();
                    IGPDataType stringType = new GPStringTypeClass();
                    // The table type declares the string column, and the value gets the same
                    // column type so that its rows match.
                    vTabletype.AddDataType(stringType, "Comments", 100, null);
                    vTable.AddDataType(stringType);

                    // Added last, at index 5, where Execute reads the comments.
                    IGPParameterEdit comments = new GPParameterClass();
                    comments.DataType = (IGPDataType)vTabletype;
                    comments.Value = (IGPValue)vTable;
                    comments.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    comments.DisplayName = "Comments";
                    comments.Name = "comments";
                    // Being optional, the comments may be empty; Execute still reads and passes
                    // the text.
                    comments.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    comments.Category = "Comments";
                    parameters.Add(comments);

                    // Returns the array only after all six parameters have been built.
                    return parameters;
                }
                catch (Exception)
                {
                    // Any failure while loading the configuration or building parameters hides the
                    // tool's parameters instead of throwing.
                    return null;
                }
            }
        }

        /// <summary>
        /// Called before Execute. It builds m_Parameters and the configuration state on the first
        /// call, then applies the same configuration-based replacement of invalid table inputs that
        /// Execute uses.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            try
            {
                // Lazy set-up: the first Validate triggers ParameterInfo, which loads the
                // configuration that the replacement steps below read.
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;

                // Messages are per parameter, so the indices 0 to 3 below refer to the four table
                // inputs.
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                IGPParameter gpParam;
                ApFramework9.ApLayer apLayer;
                IGPValue gpValue;
                IGPValue gpValue2;
                bool bRedefinedParameter = false;
                string configKeyword = "";
                // Parameter 0 (OBSVars) in error is replaced by the configured OBSVARS layer. The
                // same is repeated for FLOB, FLOBFactors and DISVars at indices 1 to 3.
                IGPMessage gpMsg = gpMessages.GetMessage(0);
                if (gpMsg.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(0);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "OBSVARS", ref configKeyword);

                    gpValue2 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(configKeyword, apLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue2, gpParam);
                    bRedefinedParameter = true;
                }

                //arrflob
                gpMsg = gpMessages.GetMessage(1);
                if (gpMsg.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(1);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "FLOB", ref configKeyword);

                    gpValue2 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(configKeyword, apLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue2, gpParam);
                    bRedefinedParameter = true;
                }

                //arrflobFactors
                gpMsg = gpMessages.GetMessage(2);
                if (gpMsg.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(2);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "FLOBFACTORS", ref configKeyword);

                    gpValue2 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(configKeyword, apLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue2, gpParam);
                    bRedefinedParameter = true;
                }

                //arrdis
                gpMsg = gpMessages.GetMessage(3);
                if (gpMsg.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(3);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "DISVARS", ref configKeyword);

                    gpValue2 = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(configKeyword, apLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValue2, gpParam);
                    bRedefinedParameter = true;
                }

                // Revalidates only when at least one input was replaced, so the returned messages
                // describe the values now in place.
                if (bRedefinedParameter)
                {
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }

                // Returned messages drive the tool dialog; errors still present here are reported
                // again by Execute.
                return gpMessages;
            }
            catch (Exception)
            {
                // An exception returns null instead of messages, leaving the framework without
                // validation results.
                return null;
            }
        }
    }

}
