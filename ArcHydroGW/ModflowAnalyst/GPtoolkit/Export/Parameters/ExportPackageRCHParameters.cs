/*
 * Exports a recharge package text file from twelve project tables, an output path and an optional
 * comments value. ParameterInfo reads the document path and project name from the geoprocessing
 * environment and loads the project configuration. From the configured layers it builds fourteen
 * parameters, and it also sets the configuration fields that Validate and Execute later share.
 * Validate and Execute both run the framework's internal validation, replace each failing table
 * parameter with the dataset configured for that table's tag, and validate again. Execute then
 * matches the tables against field descriptions, deletes any old output, resolves column indexes
 * and scalar values, and calls the worker's export function. It saves the configuration node back
 * to the document only when the worker reports success.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;

using System.Windows.Forms;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.Geoprocessor;

using ESRI.APWR.ArcHydroGPTools;
using ArcHydroGW.Utilities;
using GWConfig;
using ArcHydroGW.GPFactory;

using ApFramework9;

using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Parameters
{
    /// <summary>
    /// Summary description for ExportPackageRCHParameters.
    /// </summary>
    [Guid("5f28f889-17f8-454d-ab60-d0b4816963c0")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Parameters.ExportPackageRCHParameters")]
    public class ExportPackageRCHParameters : IGPFunction
    {
        #region Class Members
        /// <summary>
        /// This field caches the parameter definitions from ParameterInfo. It stays null until the
        /// first Validate call.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Shared helper for validating, unpacking and packing parameter values. Execute and
        /// Validate both call InternalValidate, UnpackGPValue and PackGPValue on this one instance,
        /// so every validation made on a tool instance goes through the same object.
        /// </summary>
        private IGPUtilities m_GPUtilities;
        /// <summary>
        /// Read only inside ParameterInfo, where GetEnvironmentValue fetches the ahgwdocument and
        /// ahgwprojectname settings that locate the configuration document and the project within
        /// it.
        /// </summary>
        private Geoprocessor m_gp;

        /// <summary>
        /// Path of the configuration document. ParameterInfo fills it from the environment or falls
        /// back to the default configuration file. It is passed by ref both to LoadXml and to
        /// SaveNode2File at the end of Execute, so the load and the save address the same document.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name handed to every GetApLayer lookup and to GetApLayersByGPValueCollection.
        /// After ParameterInfo runs it is never null, because a null or empty environment value is
        /// replaced with the empty string.
        /// </summary>
        private string m_ahProjName;

        /// <summary>
        /// These are set in ParameterInfo and used by Execute and Validate. Execute therefore
        /// depends on ParameterInfo having run first.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml. Every configured table lookup and the final save pass it
        /// together with m_apProgMgr, so the two values have to come from the same ParameterInfo
        /// call to refer to the same loaded configuration.
        /// </summary>
        private string m_configNodeName;

        /// <summary>
        /// This is the native export entry point. Tables travel as IUnknown, each followed by the
        /// zero-based field indexes the writer reads from it. The message and track-cancel objects
        /// are passed through so the native side can report progress and honour cancellation. A
        /// false return means the recharge file was not written.
        /// </summary>
        static bool fnExportPackageRCHParams(string szFilename, string szComments,
                                                    int nNRCHOP, int nIRCHCB,
                                                    int numi, int numj, int numk,
                                                    [MarshalAs(UnmanagedType.IUnknown)] object a_RCHArrays,
                                                    int idx_rca_ij,
                                                    int idx_rca_spid,
                                                    int idx_rca_rech,
                                                    int idx_rca_irch,
                                                    [MarshalAs(UnmanagedType.IUnknown)] object a_RCHArrayMult,
                                                    int idx_rcm_spid,
                                                    int idx_rcm_am_rech,
                                                    int idx_rcm_am_irch,
                                                    [MarshalAs(UnmanagedType.IUnknown)] object a_StressPeriods,
                                                    int idx_spd_spid,
                                                    int idx_spd_rch_inrech,
                                                    int idx_spd_rch_inirch,
                                                    [MarshalAs(UnmanagedType.IUnknown)] object a_Params,
                                                    int idx_par_paramid,
                                                    int idx_par_parnam,
                                                    int idx_par_partype,
                                                    int idx_par_parval,
                                                    [MarshalAs(UnmanagedType.IUnknown)] object a_ParInstances,
                                                    int idx_pin_parinstid,
                                                    int idx_pin_paramid,
                                                    [MarshalAs(UnmanagedType.IUnknown)] object a_Clusters,
                                                    int idx_clu_clusterid,
                                                    int idx_clu_parinstid,
                                                    int idx_clu_zoneid,
                                                    int idx_clu_multid,
                                                    [MarshalAs(UnmanagedType.IUnknown)] object a_MultNames,
                                                    int idx_mnm_multid,
                                                    int idx_mnm_multname,
                                                    [MarshalAs(UnmanagedType.IUnknown)] object a_ZoneNames,
                                                    int idx_znm_zoneid,
                                                    int idx_znm_zonename,
                                                    [MarshalAs(UnmanagedType.IUnknown)] object a_IZ,
                                                    int idx_iz_clusterid,
                                                    int idx_iz_iz,
                                                    [MarshalAs(UnmanagedType.IUnknown)] object a_Message,
                                                    [MarshalAs(UnmanagedType.IUnknown)] object a_TrackCancel) =>
            AHGW_Worker.Worker.fnExportPackageRCHParams(szFilename, szComments, nNRCHOP, nIRCHCB, numi, numj, numk, a_RCHArrays, idx_rca_ij, idx_rca_spid, idx_rca_rech, idx_rca_irch, a_RCHArrayMult, idx_rcm_spid, idx_rcm_am_rech, idx_rcm_am_irch, a_StressPeriods, idx_spd_spid, idx_spd_rch_inrech, idx_spd_rch_inirch, a_Params, idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval, a_ParInstances, idx_pin_parinstid, idx_pin_paramid, a_Clusters, idx_clu_clusterid, idx_clu_parinstid, idx_clu_zoneid, idx_clu_multid, a_MultNames, idx_mnm_multid, idx_mnm_multname, a_ZoneNames, idx_znm_zoneid, idx_znm_zonename, a_IZ, idx_iz_clusterid, idx_iz_iz, a_Message, a_TrackCancel);

        /// <summary>
        /// Returned unchanged by MetadataFile. It is a bare file name with no directory part.
        /// </summary>
        private string m_metadatafile = @"ExportPackageRCHParameters.xml";

        /// <summary>
        /// Topic number returned by HelpContext. It is used together with the help file named in
        /// m_szHelpFile.
        /// </summary>
        private int m_HelpContextID = 7350028;
        /// <summary>
        /// Help file name returned by HelpFile. Like the metadata name, it carries no directory
        /// part.
        /// </summary>
        private string m_szHelpFile = "ArcHydroGW.chm";
        #endregion

        #region Constructors and Destructors
        /// <summary>
        /// The GP utilities and the Geoprocessor are created once per tool instance. ParameterInfo
        /// uses the Geoprocessor to read environment values.
        /// </summary>
        public ExportPackageRCHParameters()
        {
            // Created once here rather than per call, so repeated validations of one dialog and
            // the final Execute all reuse the same utilities object.
            m_GPUtilities = new GPUtilitiesClass();
            // The Geoprocessor is built eagerly when the tool is constructed, although only
            // ParameterInfo reads environment values through it.
            m_gp = new Geoprocessor();
        }
        #endregion

        #region Properties and Methods

        #region IGPFunction Implemented Properties and Methods

        /// <summary>
        /// Returning null supplies no custom dialog class, so the geoprocessing framework shows its
        /// standard parameter dialog built from ParameterInfo.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            get { return null; }
        }

        /// <summary>
        /// Label shown to users for the tool. Name is the string the function factory uses, and
        /// changing this label does not affect FullName.
        /// </summary>
        public string DisplayName
        {
            get { return "Export Package RCH with Parameters"; }
        }

        /// <summary>
        /// Receives the parameter values in the fourteen-position order that ParameterInfo defines.
        /// It repairs failing table parameters from the configuration, verifies the tables and the
        /// columns it needs, and then calls the export writer. Failure paths report through message
        /// and return instead of throwing. The trackcancel object is passed straight to the writer
        /// so that it can observe cancellation.
        /// </summary>
        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            // Everything from the first validation to the configuration save runs inside this one
            // try block. An exception at any step therefore skips all later steps, including the
            // save.
            try
            {
                // The third argument is the updateValues flag, here false, so this pass reports on
                // the values as given. The parameters are changed only by the explicit PackGPValue
                // calls in the blocks below. The returned message set holds one message per
                // parameter position.
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                // The flag first records that a second validation is needed. Because it is set
                // from MaxSeverity across all fourteen parameters, an error on the output file or
                // comments parameter alone also sets it. For example, if only the output path is
                // invalid, no table block runs, but validation still runs a second time on the
                // same values.
                bool bHasErrorsNeedToUpdate = false;
                if (gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    bHasErrorsNeedToUpdate = true;
                // Working variables that each of the twelve substitution blocks overwrites. The
                // UnpackGPValue result assigned to gpValue is not read again before the next block
                // reassigns it.
                IGPParameter gpParameter;
                IGPValue gpValue;

                IGPValue outGpValueTable;

                // Receives the configured layer for whichever tag the current block looks up. The
                // same variable serves all twelve tags, including those outside the recharge
                // tables.
                ApLayer apLayerRCH;

                // Passed by ref to GetApLayer, which supplies the dataset name that
                // GPValueFromApLayer turns into the replacement value. The same variable is shared
                // by every lookup in this method.
                string dsName = "";

                #region Params Re-initialized

                // Message i from InternalValidate belongs to parameter i. Indexes 0 to 11
                // therefore have to stay in the same order as the tables added in ParameterInfo;
                // inserting or reordering a parameter there shifts every index here and in
                // Validate.
                IGPMessage gpMessage = gpMessages.GetMessage(0);

                //Check if in_rchvars_table is not defined correctly
                if (gpMessage.IsError())
                {
                    // Position 0 is the RCHVars table. The parameter object comes from paramvalues
                    // itself, so packing a new value into it changes what the second validation
                    // and the rest of Execute read at this position.
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(0);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    // When a table parameter fails validation, its value is replaced with the
                    // dataset named for the same tag in the project configuration. This lets a run
                    // recover without the user picking every table by hand. The refill relies on
                    // m_apProgMgr, m_configNodeName and m_ahProjName, which ParameterInfo set up
                    // earlier.
                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHVARS", ref dsName);
                    // Builds the replacement from the configured dataset name and layer with input
                    // direction, which matches the direction ParameterInfo gave every table
                    // parameter.
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    // Writes the replacement into the parameter in place. The user's original
                    // value for this position is not kept anywhere, so later steps see only the
                    // configured dataset.
                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }
                

                // Position 1, RCHArrays. Each following block repeats the same unpack, look up,
                // convert and pack steps. Only the position number and the configuration tag
                // differ, and those two must stay paired with the order in ParameterInfo.
                gpMessage = gpMessages.GetMessage(1);

                //Check if in_rcharrays_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(1);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    // RCHARRAYS must be the same string used in ParameterInfo and in the layer
                    // description built later. A different spelling would look up a different
                    // configured layer or none at all.
                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYS", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }

                // Position 2, RCHArrayMult, looked up under the RCHARRAYMULT tag.
                gpMessage = gpMessages.GetMessage(2);

                //Check if in_rcharraymult_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(2);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYMULT", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }


                // Position 3, the budget flags table. ParameterInfo puts it in a different dialog
                // category, but it is repaired the same way as the recharge tables.
                gpMessage = gpMessages.GetMessage(3);

                //Check if in_cbflags_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(3);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    // The mixed-case CBFlags tag here has to match the same string in
                    // ParameterInfo, in Validate and in the layer description built later in this
                    // method.
                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }

                // Position 4, the stress period table, tagged STRESSPERIODS. The SPID and recharge
                // input-flag columns read later come from whichever table sits here after this
                // step.
                gpMessage = gpMessages.GetMessage(4);

                //Check if in_stressperiods_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(4);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }


                // Position 5, DISVars. The layer, row and column counts handed to the writer are
                // read from whichever table ends up at this position after substitution.
                gpMessage = gpMessages.GetMessage(5);

                //Check if in_disvars_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(5);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }

                // Position 6, Params, tagged PARAMS. The four parameter columns passed to the
                // writer are taken from this table.
                gpMessage = gpMessages.GetMessage(6);

                //Check if in_params_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(6);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }

                // Position 7, ParInstances, tagged PARINSTANCES.
                gpMessage = gpMessages.GetMessage(7);

                //Check if in_parinstances_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(7);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARINSTANCES", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }


                // Position 8, Clusters, tagged CLUSTERS.
                gpMessage = gpMessages.GetMessage(8);

                //Check if in_clusters_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(8);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CLUSTERS", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }

                // Position 9, IZ. The same string IZ also names a field in this layer's
                // description. This lookup uses it as the layer tag.
                gpMessage = gpMessages.GetMessage(9);

                //Check if in_iz_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(9);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "IZ", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }


                // Position 10, ZoneNames, tagged ZONENAMES.
                gpMessage = gpMessages.GetMessage(10);

                //Check if in_zonenames_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(10);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }

                // Position 11, MultNames, the last table parameter. Positions 12 and 13 hold the
                // output file and comments, which have no configured dataset and are never
                // substituted.
                gpMessage = gpMessages.GetMessage(11);

                //Check if in_multnames_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(11);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrorsNeedToUpdate = true;
                }

                // The validation is run a second time only when some value was replaced. The
                // messages examined below then reflect the substituted tables rather than the
                // user's original choices.
                if (bHasErrorsNeedToUpdate)
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                #endregion

                // The flag is reused here to mean that an error remains after substitution. Every
                // failing table is reported before returning, so the user sees all of them in one
                // pass.
                bHasErrorsNeedToUpdate = false;
                // Checking starts again at position 0. The messages come from the second
                // validation when a replacement happened, or from the first one otherwise.
                gpMessage = gpMessages.GetMessage(0);
                if (gpMessage.IsError())
                {
                    // The first AddError argument is the error code, and every error this method
                    // adds uses 2. The text names the parameter, so the user can tell which table
                    // failed.
                    message.AddError(2, "in_rchvars_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }

                gpMessage = gpMessages.GetMessage(1);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_rcharrays_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }

                gpMessage = gpMessages.GetMessage(2);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_rcharraymult_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }


                // An error at position 3 here means that neither the user's value nor the
                // configured CBFlags dataset passed validation.
                gpMessage = gpMessages.GetMessage(3);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_cbflags_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }

                gpMessage = gpMessages.GetMessage(4);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_stressperiods_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }

                // A DISVars table still failing at this point stops the run at the return below,
                // before the dimension lookups are reached.
                gpMessage = gpMessages.GetMessage(5);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_disvars_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }

                gpMessage = gpMessages.GetMessage(6);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_params_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }

                gpMessage = gpMessages.GetMessage(7);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_parinstances_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }

                gpMessage = gpMessages.GetMessage(8);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_clusters_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }

                gpMessage = gpMessages.GetMessage(9);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_iz_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }

                gpMessage = gpMessages.GetMessage(10);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_zonenames_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }
                // Position 11 is the last one checked. Errors on the output file and comments
                // parameters are not examined by these checks, so on their own they do not cause
                // the return below.
                gpMessage = gpMessages.GetMessage(11);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_multnames_table not defined properly");
                    bHasErrorsNeedToUpdate = true;
                }
                // Execution stops here, before any file is touched, if any table is still invalid
                // after substitution.
                if (bHasErrorsNeedToUpdate)
                    return;

                ITable rchVarsTable;
                IGPValue rchVarsTableValue;
                // The positions 0 to 11 used here are the same ones checked above. Each call
                // returns both the table and its GP value. The GP value is what the configuration
                // check below matches against; the table is what the native writer reads.
                rchVarsTable = GPUtils.GetParamTableAndGPValue(paramvalues, 0, out rchVarsTableValue);
                // RCHArrays at position 1. Its four column indexes are passed to the writer
                // immediately after the table itself.
                ITable rchArraysTable;
                IGPValue rchArraysTableValue;
                rchArraysTable = GPUtils.GetParamTableAndGPValue(paramvalues, 1, out rchArraysTableValue);
                ITable rchArrayMultTable;
                IGPValue rchArrayMultTableValue;
                rchArrayMultTable = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out rchArrayMultTableValue);
                ITable cbFlagsTable;
                IGPValue cbFlagsTableValue;
                cbFlagsTable = GPUtils.GetParamTableAndGPValue(paramvalues, 3, out cbFlagsTableValue);
                ITable stressPeriodsTable;
                IGPValue stressPeriodsTableValue;
                stressPeriodsTable = GPUtils.GetParamTableAndGPValue(paramvalues, 4, out stressPeriodsTableValue);
                ITable disVarsTable;
                IGPValue disVarsTableValue;
                // DISVars at position 5 is read only for its three grid counts.
                disVarsTable = GPUtils.GetParamTableAndGPValue(paramvalues, 5, out disVarsTableValue);

                ITable paramsTable;
                IGPValue paramsTableValue;
                paramsTable = GPUtils.GetParamTableAndGPValue(paramvalues, 6, out paramsTableValue);
                ITable parInstancesTable;
                IGPValue parInstancesTableValue;
                parInstancesTable = GPUtils.GetParamTableAndGPValue(paramvalues, 7, out parInstancesTableValue);
                ITable clustersTable;
                IGPValue clustersTableValue;
                clustersTable = GPUtils.GetParamTableAndGPValue(paramvalues, 8, out clustersTableValue);
                ITable izTable;
                IGPValue izTableValue;
                izTable = GPUtils.GetParamTableAndGPValue(paramvalues, 9, out izTableValue);
                ITable zoneNamesTable;
                IGPValue zoneNamesTableValue;
                zoneNamesTable = GPUtils.GetParamTableAndGPValue(paramvalues, 10, out zoneNamesTableValue);
                ITable multNamesTable;
                IGPValue multNamesTableValue;
                // MultNames at position 11 is the last table read. Its GP value is paired with the
                // MULTNAMES layer description further down.
                multNamesTable = GPUtils.GetParamTableAndGPValue(paramvalues, 11, out multNamesTableValue);

                // Element 12 is the output file parameter. Its text is used as the path of the
                // file to be written.
                gpParameter = (IGPParameter)paramvalues.get_Element(12);
                // The value is unpacked through the utilities object rather than read directly
                // from the parameter, as is done for the comments value below.
                gpValue = m_GPUtilities.UnpackGPValue(gpParameter);
                // This text is used unchanged as the path for both the delete of an existing file
                // and the write.
                string filename = gpValue.GetAsText();
                gpParameter = (IGPParameter)paramvalues.get_Element(13);
                // Element 13 is the optional comments value table. Its text form is handed to the
                // native writer as-is, and it may be empty when no comments were entered.
                string comments = gpParameter.Value.GetAsText();

                #region recharge

                // Each tag name maps to the GP value chosen for that table. Hashtable.Add throws
                // on a duplicate key, so each tag may be added only once. The tags must also match
                // the layer TagNames used in allApLayers.
                Hashtable htApFieldValuePairs = new Hashtable();

                // Layers are keyed by the second argument to Add, which every block below resets
                // to the layer's own TagName just before adding the layer.
                ApLayers allApLayers = new ApLayersClass();

                ApLayer apLayer;
                ApFields apFields;
                ApField apField;
                // The string is reused as each field's tag and key and then as the layer key. It
                // is passed by ref, so it is reassigned before every Add call.
                string tmpStr;

                // This block describes the layers and fields the export needs.
                // GetApLayersByGPValueCollection checks the chosen tables against these
                // descriptions. The Get...FieldIdx helpers later resolve column indexes from the
                // same collection.
                apLayer = new ApLayerClass();
                apLayer.TagName = "RCHVARS";
                // ForInput is set on every layer described in this method. None of them is
                // produced by this tool.
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                // NRCHOP is the only field described for RCHVars. Its value is read later and
                // becomes the first integer handed to the writer.
                tmpStr = "NRCHOP";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    // MustExist takes two values in this list, 1 and 3. Changing a field's value
                    // changes how the configuration check treats that field when it is absent.
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                // Resetting tmpStr to the layer tag makes the layer key RCHVARS rather than the
                // last field name added, here NRCHOP.
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                // The GP value from position 0 is paired with RCHVARS. Each later block pairs its
                // own layer with the GP value read from the matching position in the same way.
                htApFieldValuePairs.Add(apLayer.TagName, rchVarsTableValue);

                apLayer = new ApLayerClass();
                // All four RCHArrays fields are required, and all four indexes are later checked
                // and passed to the writer.
                apLayer.TagName = "RCHARRAYS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                // IJ is a single column handed to the writer. This table is not described with
                // separate row and column fields.
                tmpStr = "IJ";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "SPID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "RECH";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "IRCH";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                htApFieldValuePairs.Add(apLayer.TagName, rchArraysTableValue);

                apLayer = new ApLayerClass();
                // Three required fields. SPID also appears in RCHArrays and StressPeriods, and
                // each table's own SPID index is resolved separately and passed next to that
                // table.
                apLayer.TagName = "RCHARRAYMULT";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                tmpStr = "SPID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "AM_RECH";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "AM_IRCH";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                htApFieldValuePairs.Add(apLayer.TagName, rchArrayMultTableValue);

                apLayer = new ApLayerClass();
                // The tag is written in mixed case here, unlike the other tags. It must match the
                // "CBFlags" string used in ParameterInfo and in the substitution steps.
                apLayer.TagName = "CBFlags";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                // The flags for other packages use MustExist 3, while IRCHCB alone uses 1. The
                // whole table description is still matched against the chosen CBFlags table.
                tmpStr = "IBCFCB";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "ILPFCB";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "IRIVCB";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "IWELCB";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "IDRNCB";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "IGHBCB";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                // IRCHCB is the only budget flag read by this tool. It is the only one whose index
                // is checked after the lookup.
                tmpStr = "IRCHCB";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "IEVTCB";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                htApFieldValuePairs.Add(apLayer.TagName, cbFlagsTableValue);

                apLayer = new ApLayerClass();
                apLayer.TagName = "STRESSPERIODS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                // SPID, PERLEN, NSTP, TSMULT and SSORTR are required in the description. After the
                // index lookup only SPID and the two recharge input-flag columns are checked.
                tmpStr = "SPID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "PERLEN";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "NSTP";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "TSMULT";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "SSORTR";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "RIV_ITMP";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "WEL_ITMP";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "DRN_ITMP";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "GHB_ITMP";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "CHD_ITMP";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                // RCH_INRECH and RCH_INIRCH are the stress period columns passed to the writer,
                // along with SPID. The index check below requires those three.
                tmpStr = "RCH_INRECH";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "RCH_INIRCH";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "EVT_INSURF";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "EVT_INEVTR";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "EVT_INEXDP";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "EVT_INIEVT";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                htApFieldValuePairs.Add(apLayer.TagName, stressPeriodsTableValue);

                apLayer = new ApLayerClass();
                apLayer.TagName = "DISVARS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                // NLAY, NROW and NCOL are required here and are checked again after the index
                // lookup, because they become the grid dimensions passed to the writer.
                tmpStr = "NLAY";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "NROW";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "NCOL";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "ITMUNI";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "LENUNI";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "REFTIME";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                htApFieldValuePairs.Add(apLayer.TagName, disVarsTableValue);

                apLayer = new ApLayerClass();
                apLayer.TagName = "PARAMS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                // PARAMID, PARNAM, PARTYPE and PARVAL are the four PARAMS fields with MustExist 1.
                // They are also the four whose indexes are checked and passed to the writer. Every
                // other PARAMS field uses 3.
                tmpStr = "PARAMID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "PARNAM";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "PARTYPE";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "TABLECODE";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "FIELDCODE";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);  
                tmpStr = "PARVAL";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                // Field tags are used as they stand. They must match the configuration and the
                // field-index helper, not the display names.
                tmpStr = "B";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "KEYVAL";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "BL";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "BU";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "BSCAL";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "LN";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "ISENS";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "LOGINTERP";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "LOGMINVAL";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "TIED";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "SOURCE";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                htApFieldValuePairs.Add(apLayer.TagName, paramsTableValue);

                apLayer = new ApLayerClass();
                apLayer.TagName = "PARINSTANCES";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                // PARINSTID and PARAMID are required, and INSTNAME uses 3. The same PARINSTID and
                // PARAMID tags appear in CLUSTERS and PARAMS, and each table's index for them is
                // resolved separately.
                tmpStr = "PARINSTID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "INSTNAME";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "PARAMID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                htApFieldValuePairs.Add(apLayer.TagName, parInstancesTableValue);

                apLayer = new ApLayerClass();
                apLayer.TagName = "CLUSTERS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                tmpStr = "CLUSTERID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "PARINSTID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                // LAYER uses MustExist 3, while the other four Clusters fields use 1. Those four
                // are the ones checked after the index lookup.
                tmpStr = "LAYER";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "ZONEID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "MULTID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                htApFieldValuePairs.Add(apLayer.TagName, clustersTableValue);


                apLayer = new ApLayerClass();
                // The layer tag and one field tag are both IZ. The layer key lives in allApLayers
                // and the field key in this layer's own field list, so the two entries are kept
                // apart.
                apLayer.TagName = "IZ";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                tmpStr = "CLUSTERID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "IZ";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                htApFieldValuePairs.Add(apLayer.TagName, izTableValue);

                apLayer = new ApLayerClass();
                apLayer.TagName = "ZONENAMES";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                tmpStr = "ZONEID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "ZONENAME";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                // ARRAYMULT appears in both ZoneNames and MultNames with MustExist 3. Each copy is
                // added to its own layer's field list.
                tmpStr = "ARRAYMULT";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                htApFieldValuePairs.Add(apLayer.TagName, zoneNamesTableValue);

                apLayer = new ApLayerClass();
                apLayer.TagName = "MULTNAMES";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                tmpStr = "MULTID";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "MULTNAME";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 1;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = "ARRAYMULT";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                // FUNCTION uses MustExist 3 and is not among the MultNames columns checked later.
                tmpStr = "FUNCTION";
                    apField = new ApFieldClass();
                    apField.TagName = tmpStr;
                    apField.MustExist = 3;
                    apFields.Add(ref apField, ref tmpStr);
                tmpStr = apLayer.TagName;
                allApLayers.Add(ref apLayer, ref tmpStr);
                // MULTNAMES is the twelfth and last entry. With one Add per layer, the hashtable
                // holds one GP value for each of the twelve layers in allApLayers.
                htApFieldValuePairs.Add(apLayer.TagName, multNamesTableValue);

                //Now check if all the passed parameters are valid
                string errMess = "";
                // A non-empty errMess means at least one chosen table does not match its layer
                // description. It is reported as a single error, and nothing has been deleted or
                // written yet at that point.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, allApLayers, htApFieldValuePairs, ref errMess);
                // errMess is filled by ref, and any non-empty text is reported as a single error
                // exactly as the helper produced it.
                if (errMess.Length > 0)
                {
                    message.AddError(2, errMess);
                    return;
                }

                // Any existing output file is removed before writing. If removal fails, the helper
                // is expected to have added its own message, so the method only returns.
                if (!ExportUtils.DeleteExistingTextFile(envMgr, filename, message))
                    return;

                // Column indexes for the three grid dimensions, filled by the DISVars helper from
                // the field descriptions in allApLayers.
                int dis_nlay_fldIdx;
                int dis_nrow_fldIdx;
                int dis_ncol_fldIdx;
                // Each Get...FieldIdx helper reports a missing column as -1. Only the columns
                // handed to the native writer are required to be found. Other indexes are resolved
                // but not checked.
                SharedFeatures.GetDISVarsFieldIdx(allApLayers, disVarsTable, out dis_nlay_fldIdx, out dis_nrow_fldIdx, out dis_ncol_fldIdx);
                // A missing column in any one of the three stops the export. The message does not
                // say which of the three was missing.
                if (dis_nlay_fldIdx == -1 || dis_nrow_fldIdx == -1 || dis_ncol_fldIdx == -1)
                {
                    message.AddError(2, "Could not find DISVars table fields.");
                    return;
                }
                // These values start at -1 and are only used after GetDISVarsValues reports
                // success.
                int nlay = -1;
                int nrow = -1;
                int ncol = -1;
                // GetDISVarsValues fills all three counts in one call, and its boolean result
                // decides whether they may be used. The counts go to the writer in the order nrow,
                // ncol, nlay, which fills its numi, numj and numk. A 2-layer grid of 50 rows and
                // 80 columns becomes numi 50, numj 80, numk 2.
                if (!SharedFeatures.GetDISVarsValues(disVarsTable, dis_nlay_fldIdx, dis_nrow_fldIdx, dis_ncol_fldIdx, out nlay, out nrow, out ncol))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                // GetStressPeriodsFieldIdx2 returns twelve positions. The two discards in its call
                // drop the seventh and eighth outputs, and the remaining ten go into the variables
                // declared here.
                int spTablefld_spID;
                int spTablefld_perlen;
                int spTablefld_nstp;
                int spTablefld_tsmult;
                int spTablefld_ssortr;
                int spTablefld_itmp_riv;
                int spTablefld_rch_inrech;
                int spTablefld_rch_inirch;
                int spTablefld_itmp_ghb;
                int spTablefld_itmp_chd;
                int spTablefld_itmp_rch;
                int spTablefld_itmp_evt;
                SharedFeatures.GetStressPeriodsFieldIdx2(allApLayers, stressPeriodsTable, out spTablefld_spID, out spTablefld_perlen, out spTablefld_nstp, out spTablefld_tsmult, out spTablefld_ssortr,
                                                         out spTablefld_itmp_riv, out _, out _, out spTablefld_itmp_ghb, out spTablefld_itmp_chd, out spTablefld_rch_inrech, out spTablefld_rch_inirch);
                // Only the three columns the writer needs are checked, so a missing PERLEN or NSTP
                // index does not stop the export at this point.
                if (spTablefld_spID == -1 || spTablefld_rch_inrech == -1 || spTablefld_rch_inirch == -1)
                {
                    message.AddError(2, "Could not find StressPeriods table fields.");
                    return;
                }

                // Index of the NRCHOP column, the only RCHVars column this tool reads.
                int rchVarsTablefld_nrchop;
                SharedFeatures.GetRCHVarsFieldIdx(allApLayers, rchVarsTable, out rchVarsTablefld_nrchop);
                if (rchVarsTablefld_nrchop == -1)
                {
                    message.AddError(2, "Could not find RCHVars table fields.");
                    return;
                }

                // nrchop keeps its initial 0 if QuerySingleField does not assign it, because the
                // call's result is not checked.
                int nrchop = 0;
                // QuerySingleField reads one value from the given column into nrchop. If the table
                // has several rows, which row supplies the value is decided inside that helper.
                GPUtils.QuerySingleField(rchVarsTable, rchVarsTablefld_nrchop, ref nrchop);

                int rcaTablefld_ij;
                int rcaTablefld_spID;
                int rcaTablefld_rech;
                int rcaTablefld_irch;
                // A -1 for any of the four RCHArrays indexes would otherwise reach the writer as a
                // column index, so all four are checked.
                SharedFeatures.GetRCHArraysFieldIdx(allApLayers, rchArraysTable, out rcaTablefld_ij, out rcaTablefld_spID, out rcaTablefld_rech, out rcaTablefld_irch);
                if (rcaTablefld_ij == -1 || rcaTablefld_spID == -1 || rcaTablefld_rech == -1 || rcaTablefld_irch == -1)
                {
                    message.AddError(2, "Could not find RCHArrays table fields.");
                    return;
                }

                int rcaMultTablefld_spID;
                int rcaMultTablefld_amRech;
                int rcaMultTablefld_amirch;
                // All three RCHArrayMult indexes are passed to the writer, so all three must be
                // found.
                SharedFeatures.GetRCHArrayMultFieldIdx(allApLayers, rchArrayMultTable, out rcaMultTablefld_spID, out rcaMultTablefld_amRech, out rcaMultTablefld_amirch);
                if (rcaMultTablefld_spID == -1 || rcaMultTablefld_amRech == -1 || rcaMultTablefld_amirch == -1)
                {
                    message.AddError(2, "Could not find RCHArrayMult table fields.");
                    return;
                }

                int cbflagsTablefld_ibcfcb;
                int cbflagsTablefld_ilpfcb;
                int cbflagsTablefld_irivcb;
                int cbflagsTablefld_iwelcb;
                int cbflagsTablefld_idrncb;
                int cbflagsTablefld_ighbcb;
                int cbflagsTablefld_ircHcb;
                int cbflagsTablefld_ievtcb;
                // The eight indexes come back in the same order the flags were added to the
                // CBFlags layer. Only the seventh, IRCHCB, is checked.
                SharedFeatures.GetCBFlagsFieldIdx(allApLayers, cbFlagsTable, out cbflagsTablefld_ibcfcb, out cbflagsTablefld_ilpfcb, out cbflagsTablefld_irivcb, out cbflagsTablefld_iwelcb, out cbflagsTablefld_idrncb, out cbflagsTablefld_ighbcb, out cbflagsTablefld_ircHcb, out cbflagsTablefld_ievtcb);
                if (cbflagsTablefld_ircHcb == -1)
                {
                    message.AddError(2, "Could not find CBFlags table fields.");
                    return;
                }
                // irchcb keeps its initial 0 if the query does not assign it, because the result
                // is not checked.
                int irchcb = 0;
                // The recharge budget flag read here is passed straight to the writer as its
                // nIRCHCB argument.
                GPUtils.QuerySingleField(cbFlagsTable, cbflagsTablefld_ircHcb, ref irchcb);
                
                int paTablefld_parameterID;
                int paTablefld_parName;
                int paTablefld_parType;
                int paTablefld_tableCode;
                int paTablefld_fieldCode;
                int paTablefld_parVal;
                int paTablefld_B;
                int paTablefld_keyVal;
                int paTablefld_BL;
                int paTablefld_BU;
                int paTablefld_BSCAL;
                int paTablefld_LN;
                int paTablefld_isens;
                int paTablefld_logInterp;
                int paTablefld_logMinVal;
                int paTablefld_tied;
                int paTablefld_source;
                // Seventeen indexes come back in the order the PARAMS fields were described. Only
                // the four passed to the writer must be found.
                SharedFeatures.GetParamsFieldIdx(allApLayers, paramsTable, out paTablefld_parameterID, out paTablefld_parName, out paTablefld_parType, out paTablefld_tableCode, out paTablefld_fieldCode, out paTablefld_parVal, out paTablefld_B, out paTablefld_keyVal, out paTablefld_BL, out paTablefld_BU, out paTablefld_BSCAL, out paTablefld_LN, out paTablefld_isens, out paTablefld_logInterp, out paTablefld_logMinVal, out paTablefld_tied, out paTablefld_source);
                if (paTablefld_parameterID == -1 || paTablefld_parName == -1 || paTablefld_parType == -1 || paTablefld_parVal == -1)
                {
                    message.AddError(2, "Could not find Params table fields.");
                    return;
                }

                int piTablefld_parInstID;
                int piTablefld_instName;
                int piTablefld_parameterID;
                // Three indexes are resolved, but the check requires only PARINSTID and PARAMID,
                // the two passed to the writer.
                SharedFeatures.GetParInstancesFieldIdx(allApLayers, parInstancesTable, out piTablefld_parInstID, out piTablefld_instName, out piTablefld_parameterID);
                if (piTablefld_parInstID == -1 || piTablefld_parameterID == -1)
                {
                    message.AddError(2, "Could not find ParInstances table fields.");
                    return;
                }

                int clTablefld_clusterID;
                int clTablefld_parinstID;
                int clTablefld_layer;
                int clTablefld_zoneID;
                int clTablefld_multID;
                // Four of the five Clusters indexes are checked, and LAYER is the one left out, in
                // line with its MustExist 3 description.
                SharedFeatures.GetClustersFieldIdx(allApLayers, clustersTable, out clTablefld_clusterID, out clTablefld_parinstID, out clTablefld_layer, out clTablefld_zoneID, out clTablefld_multID);
                if (clTablefld_clusterID == -1 || clTablefld_parinstID == -1 || clTablefld_zoneID == -1 || clTablefld_multID == -1)
                {
                    message.AddError(2, "Could not find Clusters table fields.");
                    return;
                }

                int izTablefld_clusterID;
                int izTablefld_iz;
                // Both IZ indexes are required. IZ is the last table in the writer's argument
                // list.
                SharedFeatures.GetIZFieldIdx(allApLayers, izTable, out izTablefld_clusterID, out izTablefld_iz);
                if (izTablefld_clusterID == -1 || izTablefld_iz == -1)
                {
                    message.AddError(2, "Could not find IZ table fields.");
                    return;
                }

                int znTablefld_zoneID;
                int znTablefld_zoneName;
                int znTablefld_arrayMult;
                // ARRAYMULT may be absent. Only the zone id and name columns are checked, and only
                // those two are passed.
                SharedFeatures.GetZoneNamesFieldIdx(allApLayers, zoneNamesTable, out znTablefld_zoneID, out znTablefld_zoneName, out znTablefld_arrayMult);
                if (znTablefld_zoneID == -1 || znTablefld_zoneName == -1)
                {
                    message.AddError(2, "Could not find ZoneNames table fields.");
                    return;
                }

                int mnTablefld_multID;
                int mnTablefld_multName;
                int mnTablefld_arrayMult;
                int mnTablefld_function;
                // ARRAYMULT and FUNCTION may be absent, and only the multiplier id and name are
                // checked. MultNames is passed to the writer before ZoneNames, the reverse of
                // their parameter positions 11 and 10.
                SharedFeatures.GetMultNamesFieldIdx(allApLayers, multNamesTable, out mnTablefld_multID, out mnTablefld_multName, out mnTablefld_arrayMult, out mnTablefld_function);
                if (mnTablefld_multID == -1 || mnTablefld_multName == -1)
                {
                    message.AddError(2, "Could not find MultNames table fields.");
                    return;
                }

                #endregion

                // The native writer takes each table as a COM IUnknown together with the column
                // indexes resolved above, so every index must belong to the table passed just
                // before it. Reordering these arguments, or passing an index from a different
                // table, would make the writer read the wrong columns without any error here. The
                // order must match the DllImport declaration exactly, because Cdecl marshalling
                // matches arguments by position, not by name.
                bool boolRes = fnExportPackageRCHParams(filename, comments,
                                                        nrchop, irchcb,
                                                        nrow, ncol, nlay,
                                                        rchArraysTable,
                                                        rcaTablefld_ij,
                                                        rcaTablefld_spID,
                                                        rcaTablefld_rech,
                                                        rcaTablefld_irch,
                                                        rchArrayMultTable,
                                                        rcaMultTablefld_spID,
                                                        rcaMultTablefld_amRech,
                                                        rcaMultTablefld_amirch,
                                                        stressPeriodsTable,
                                                        spTablefld_spID, 
                                                        spTablefld_rch_inrech, 
                                                        spTablefld_rch_inirch,
                                                        paramsTable,
                                                        paTablefld_parameterID, 
                                                        paTablefld_parName, 
                                                        paTablefld_parType, 
                                                        paTablefld_parVal,
                                                        parInstancesTable,
                                                        piTablefld_parInstID,
                                                        piTablefld_parameterID,
                                                        clustersTable,
                                                        clTablefld_clusterID,
                                                        clTablefld_parinstID,
                                                        clTablefld_zoneID,
                                                        clTablefld_multID,
                                                        multNamesTable,
                                                        mnTablefld_multID,
                                                        mnTablefld_multName,
                                                        zoneNamesTable,
                                                        znTablefld_zoneID,
                                                        znTablefld_zoneName,
                                                        izTable,
                                                        izTablefld_clusterID,
                                                        izTablefld_iz,
                                                        message,
                                                        trackcancel);
               // A false return is reported as a write failure. The native call may also have
               // added its own messages through the message object passed to it.
               if (!boolRes)
               {
                   message.AddError(2, "Could not write Recharge file.");
                   return;
               }

               // The project configuration is saved only after the recharge file has been written.
               // An early return or an exception skips the save.
               m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception e)
            {
                // Any managed exception, including failures from the COM or native calls, becomes
                // a single error message instead of escaping to the geoprocessing framework.
                message.AddError(2, e.Message);
            }
        }

        /// <summary>
        /// Looks up the tool's name object from a newly created toolkit function factory each time
        /// it is read and returns it as IName.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // The function name comes from the toolkit's factory under the same string that
                // Name returns. The two strings must stay equal.
                IGPFunctionFactory functionFactory = new AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName("ExportPackageRCHParameters");
            }
        }

        /// <summary>
        /// No parameter uses a custom renderer, so null is returned for every parameter.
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
        /// The tool reports itself licensed in every case.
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
        /// The tool's internal name. FullName passes this exact string to the factory, and it is
        /// separate from the DisplayName shown to users.
        /// </summary>
        public string Name
        {
            get { return "ExportPackageRCHParameters"; }
        }

        /// <summary>
        /// Builds the fourteen parameter definitions: twelve input tables described by the
        /// configured layers, the output file and an optional comments table. Reading it replaces
        /// m_apProgMgr, reloads the configuration document and resets m_ahdName, m_ahProjName and
        /// m_configNodeName. An exception or any missing configured layer makes it return null
        /// instead of a partial list.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get 
            {
                try
                {
                    // The document path and project name come from geoprocessing environment
                    // values. When the path is empty, the toolkit's default configuration file is
                    // used instead. An empty project name is normalised to "" because a null value
                    // could also arrive from the cast.
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";

                    m_apProgMgr = new ApProgWorkMgrClass();
                    // A new ApProgWorkMgr is created every time this property is read. The config
                    // node name returned from LoadXml is kept for the table lookups and for the
                    // save at the end of Execute.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    // The order of the Add calls below fixes every position. The twelve tables
                    // take 0 to 11, the output file takes 12 and the comments take 13.
                    IArray parameters = new ArrayClass();
                    IGPParameterEdit parameter;

                    /////////////////////////////////////////////recharge
                    string dsName = "";

                    // If any configured layer is missing, no parameter list is returned at all.
                    // The tool then has no parameters, because Validate stores this result in
                    // m_Parameters.
                    ApLayer apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHVARS", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    // The parameter names and this order define positions 0 to 11. Execute and
                    // Validate address the parameters by those positions.
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_rchvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input RCHVars Table";
                    // Category groups parameters in the dialog. The first three tables share the
                    // recharge package heading.
                    parameter.Category = "Recharge Package (RCH)";
                    parameters.Add(parameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYS", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_rcharrays_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input RCHArrays Table";
                    parameter.Category = "Recharge Package (RCH)";
                    parameters.Add(parameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYMULT", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_rcharraymult_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input RCHArrayMult Table";
                    parameter.Category = "Recharge Package (RCH)";
                    parameters.Add(parameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_cbflags_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input CBFlags Table";
                    // CBFlags is grouped under Output Control rather than with the recharge
                    // tables, although it sits at position 3.
                    parameter.Category = "Output Control";
                    parameters.Add(parameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_stressperiods_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input StressPeriods Table";
                    // StressPeriods and DISVars share the discretization category.
                    parameter.Category = "Discretization (DIS)";
                    parameters.Add(parameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_disvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input DISVars Table";
                    parameter.Category = "Discretization (DIS)";
                    parameters.Add(parameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_params_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input Params Table";
                    // The six tables at positions 6 to 11 all use the Parameters category.
                    parameter.Category = "Parameters";
                    parameters.Add(parameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARINSTANCES", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_parinstances_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input ParInstances Table";
                    parameter.Category = "Parameters";
                    parameters.Add(parameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CLUSTERS", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_clusters_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input Clusters Table";
                    parameter.Category = "Parameters";
                    parameters.Add(parameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "IZ", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_iz_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input IZ Table";
                    parameter.Category = "Parameters";
                    parameters.Add(parameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_zonenames_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input ZoneNames Table";
                    parameter.Category = "Parameters";
                    parameters.Add(parameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref dsName);
                    if (apLayerRCH == null)
                        return null;
                    parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayerRCH, "in_multnames_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input MultNames Table";
                    parameter.Category = "Parameters";
                    parameters.Add(parameter);

                    // out_rechargepackage_file
                    parameter = new GPParameterClass() as IGPParameterEdit;
                    // DEFileType makes this a file parameter, and the empty DEFile value means no
                    // path is preset.
                    parameter.DataType = new DEFileTypeClass() as IGPDataType;
                    parameter.Value = new DEFileClass() as IGPValue;
                    // Output direction lets the user name a file that does not exist yet. Execute
                    // deletes any existing file at that path before writing.
                    parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    parameter.DisplayName = "Output Recharge Package file";
                    parameter.Name = "out_rechargepackage_file";
                    parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(parameter);

                    // Comments
                    IGPValueTableType gpValueTableTypeComments = new GPValueTableTypeClass();
                    IGPValueTable gpValueTableComments = new GPValueTableClass();
                    // One string data type object serves both the value table type and the value
                    // table below.
                    IGPDataType stringDataType = new GPStringTypeClass();

                    // The comments value table has a single string column. The 100 passed here is
                    // the column width given to AddDataType.
                    gpValueTableTypeComments.AddDataType(stringDataType, "Comments", 100, null);
                    // The value table gets the same single string column as its type, so the value
                    // and the parameter's data type agree on the column layout.
                    gpValueTableComments.AddDataType(stringDataType);
                    parameter = new GPParameterClass() as IGPParameterEdit;
                    parameter.DataType = (IGPDataType)gpValueTableTypeComments;
                    parameter.Value = (IGPValue)gpValueTableComments;
                    parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    parameter.DisplayName = "Comments";
                    parameter.Name = "comments";
                    // The comments parameter is optional, so Execute may receive an empty value at
                    // position 13.
                    parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    parameter.Category = "Comments";
                    parameters.Add(parameter);

                    // The full list of fourteen parameters is reached only when every configured
                    // lookup above succeeded.
                    return parameters;
                }
                catch (Exception )
                {
                    // Any exception during setup also yields null, the same result as a missing
                    // configured layer.
                    return null;
                }
            }
        }

        /// <summary>
        /// The geoprocessing framework calls this while the user edits the dialog and before a run.
        /// It builds m_Parameters on first use, validates the values, swaps in configured datasets
        /// for any failing table, and validates again. Because the substitution writes into
        /// paramvalues, the dialog can show the configured tables in place of the user's failing
        /// choices.
        /// </summary>
        public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            IGPMessages gpMessages;
            try
            {
                // The parameter definitions are built once, on the first validation, and reused
                // afterwards. Building them also initialises the configuration fields that the
                // substitution below depends on.
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;
                // This validation repeats the substitution Execute performs. The difference is
                // that it passes updateValues and true for the fourth argument, so the dialog
                // shows the replaced tables while the user is editing.
                IGPMessages outGpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                IGPParameter gpParameter;
                IGPValue gpValue;

                IGPValue outGpValueTable;

                ApLayer apLayerRCH;

                string dsName = "";

                // Set only when a table block replaces a value. Unlike Execute, this flag is not
                // set from the overall severity, so an error on the file or comments parameter
                // alone does not cause a second validation here.
                bool bHasErrors = false;
                IGPMessage gpMessage = outGpMessages.GetMessage(0);

                //Check if in_rchvars_table is not defined correctly
                if (gpMessage.IsError())
                {
                    // Position 0 again. The blocks from here to position 11 mirror Execute's,
                    // using the same tags in the same order, so a change to one copy needs the
                    // same change in the other.
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(0);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    // The lookup goes through m_apProgMgr, which ParameterInfo created when it
                    // built m_Parameters.
                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHVARS", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }


                gpMessage = outGpMessages.GetMessage(1);

                //Check if in_rcharrays_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(1);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYS", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }


                gpMessage = outGpMessages.GetMessage(2);

                //Check if in_rcharraymult_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(2);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "RCHARRAYMULT", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }


                gpMessage = outGpMessages.GetMessage(3);

                //Check if in_cbflags_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(3);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    // The mixed-case CBFlags tag, as in ParameterInfo and Execute.
                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }

                gpMessage = outGpMessages.GetMessage(4);

                //Check if in_stressperiods_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(4);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }


                gpMessage = outGpMessages.GetMessage(5);

                //Check if in_disvars_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(5);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }

                gpMessage = outGpMessages.GetMessage(6);

                //Check if in_params_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(6);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }

                gpMessage = outGpMessages.GetMessage(7);

                //Check if in_parinstances_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(7);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARINSTANCES", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }


                gpMessage = outGpMessages.GetMessage(8);

                //Check if in_clusters_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(8);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CLUSTERS", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }

                gpMessage = outGpMessages.GetMessage(9);

                //Check if in_iz_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(9);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "IZ", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }


                gpMessage = outGpMessages.GetMessage(10);

                //Check if in_zonenames_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(10);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }

                gpMessage = outGpMessages.GetMessage(11);

                //Check if in_multnames_table is not defined correctly
                if (gpMessage.IsError())
                {
                    gpParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(11);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParameter);

                    // The last substitution. No block exists for the output file or comments
                    // positions.
                    apLayerRCH = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref dsName);
                    outGpValueTable = ApConfigGP.GPValueFromApLayer(dsName, apLayerRCH, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outGpValueTable, gpParameter);
                    bHasErrors = true;
                }

                // Validation is run again only when a table was replaced, so the returned messages
                // describe the values now in place.
                if (bHasErrors)
                    outGpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                // The messages returned are those of the last validation run, whether or not a
                // table was replaced.
                gpMessages = outGpMessages;
            }
            catch (Exception)
            {
                // On an exception, null is returned instead of a message set.
                gpMessages = null;
            }
            // After the catch above this value is null, and it is returned to the framework as it
            // is.
            return gpMessages;
        }

        #endregion

        #endregion
    }
}
