/*
 * Implements a geoprocessing function that writes a discretization (DIS) text file from six input
 * tables, an output file path and an optional comment. ParameterInfo reads the configuration XML
 * named by the geoprocessing environment, keeps the loaded manager, node name and project name in
 * fields, and builds the eight parameters from configured table layers. Validate and Execute both
 * validate the parameters. For any of the first six tables that fails, they substitute the table
 * configured for it and validate again. Execute then resolves the expected field names of each
 * table through the configuration, finds field indexes, reads the grid dimensions and units, and
 * hands tables and indexes to an external worker through fnExportDisFile. ParameterInfo has to run
 * before Validate or Execute, because the shared configuration fields are only set there.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.IO;
using Microsoft.Win32;

using ESRI.ArcGIS;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.DataSourcesFile;

using GWConfig;
using ArcHydroGW.Utilities;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;
using ESRI.APWR.ArcHydroGPTools;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    /// <summary>
    /// COM registration attributes: no automatic class interface is generated, and the fixed Guid
    /// and ProgId are the identity COM uses to create this class.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("28dc9bd0-3442-404f-ba90-2ba466a54241")]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportDisFileFunction")]

    public class ExportDisFileFunction: IGPFunction
    {
        /// <summary>
        /// Parameter definitions, cached on the first Validate call by reading ParameterInfo.
        /// Execute passes them to InternalValidate as the reference against which incoming values
        /// are checked.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Helper used to validate the parameter array and to unpack and repack individual
        /// parameter values.
        /// </summary>
        private IGPUtilities m_GPUtilities;
        /// <summary>
        /// Geoprocessor that ParameterInfo uses to read the ahgwdocument and ahgwprojectname
        /// environment values.
        /// </summary>
        private Geoprocessor m_gp = null;
        /// <summary>
        /// Path of the configuration XML document. It is loaded in ParameterInfo and written back
        /// with the configuration node at the end of a successful Execute.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name passed to every configuration lookup. It is an empty string when the
        /// environment supplies none.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Every ApConfigGP call in this class takes this manager by reference, and Execute saves
        /// the configuration through its XML manager.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr;    //created in ParameterInfo getter
        /// <summary>
        /// Node name returned by LoadXml. It identifies the loaded configuration in every lookup
        /// and in the final save.
        /// </summary>
        private string m_configNodeName;

        /// <summary>
        /// Forwards every argument unchanged to the worker's fnExportDisFile and returns its
        /// result, which Execute treats as failure when false. Each table travels as a COM IUnknown
        /// and is followed by the positions of its fields as found in Execute. The argument order
        /// therefore has to match the worker's parameter list exactly.
        /// </summary>
        static bool fnExportDisFile(string szFilename,       //!< Pathname of output file.
                                           string szComments,
                                           int nlay,         //!< Number of model layers; this is the total number of layers.
                                           int nrow,         //!< Number of model rows.
                                           int ncol,         //!< Number of model columns;
                                           int itmuni,        //!< Time units of the model
                                           int lenuni,        //!< Flags length units
                                           [MarshalAs(UnmanagedType.IUnknown)]object a_DELRC,
                                           int idx_drc_direction,
                                           int idx_drc_num,
                                           int idx_drc_width,
                                           [MarshalAs(UnmanagedType.IUnknown)]object a_TopElev,
                                           int idx_top_IJK,
                                           int idx_top_topelev,
                                           [MarshalAs(UnmanagedType.IUnknown)]object a_BotmElev,
                                           int idx_btm_IJK,
                                           int idx_btm_botmelev,
                                           int idx_btm_botmelevcbd,
                                           [MarshalAs(UnmanagedType.IUnknown)]object a_DISLayers,
                                           int idx_dsl_layer,
                                           int idx_dsl_laycbd,
                                           int idx_dsl_am_topelev,
                                           int idx_dsl_am_botmelev,
                                           int idx_dsl_am_botmelevcbd,
                                           [MarshalAs(UnmanagedType.IUnknown)]object a_StressPeriods,
                                           int idx_spr_SPID,
                                           int idx_spr_PERLEN,
                                           int idx_spr_NSTP,
                                           int idx_spr_TSMULT,
                                           int idx_spr_SSorTr,
                                           [MarshalAs(UnmanagedType.IUnknown)]object a_TrackCancel,
                                           [MarshalAs(UnmanagedType.IUnknown)]object a_Message
                                          ) =>
            AHGW_Worker.Worker.fnExportDisFile(szFilename, szComments, nlay, nrow, ncol, itmuni, lenuni, a_DELRC, idx_drc_direction, idx_drc_num, idx_drc_width, a_TopElev, idx_top_IJK, idx_top_topelev, a_BotmElev, idx_btm_IJK, idx_btm_botmelev, idx_btm_botmelevcbd, a_DISLayers, idx_dsl_layer, idx_dsl_laycbd, idx_dsl_am_topelev, idx_dsl_am_botmelev, idx_dsl_am_botmelevcbd, a_StressPeriods, idx_spr_SPID, idx_spr_PERLEN, idx_spr_NSTP, idx_spr_TSMULT, idx_spr_SSorTr, a_TrackCancel, a_Message);

        /// <summary>
        /// Creates the validation helper and the geoprocessor; loading the configuration waits
        /// until ParameterInfo is read.
        /// </summary>
        public ExportDisFileFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
        }

        #region IGPFunction Members

        /// <summary>
        /// No custom dialog class is supplied for this tool.
        /// </summary>
        public UID DialogCLSID
        {
            get { return null; }
        }

        /// <summary>
        /// Metadata file name returned by MetadataFile.
        /// </summary>
        private string m_metadatafile = "ExportDISFile.xml";

        /// <summary>
        /// Name shown to users; Name and FullName use the string ExportDISFile instead.
        /// </summary>
        public string DisplayName
        {
            get { return "Export DIS File"; }
        }

        /// <summary>
        /// Runs the export in stages and returns after the first failing stage, with an error added
        /// to message. The stages are: substitute configured defaults for invalid tables,
        /// revalidate, resolve configured field names, delete any existing output, find field
        /// indexes, read grid dimensions, call the worker and save the configuration. Exceptions
        /// raised inside the try become an error message instead of leaving the method.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                //Validate inputs
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                // Starts true when validation already failed overall; a substitution below also
                // sets it, and either way a second validation runs.
                bool bHasErrors = false;
                if (gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    bHasErrors = true;
                }

                //if there are error, use default setting from xml
                IGPParameter pGPParameter;
                // pGPValue receives each unpacked value before a default replaces it.
                IGPValue pGPValue;
                ApFramework9.ApLayer pApLayer = null;
                IGPValue pNewGPValue = null;

                // Shared by all six default lookups; each GetApLayer call may write to it, and it
                // is handed on to GPValueFromApLayer.
                string sErrorMsg = "";

                //if either input file is not defined, use the GP default value
                IGPMessage gpMessage = gpMessages.GetMessage(0);
                // The code takes message i as the validation result for parameter i. Example: if
                // only message 1 is an error, parameter 0 is kept and just parameter 1 gets the
                // configured DELRC layer.
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(0);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);

                    // Looks up the layer tagged DISVARS in the loaded configuration for the
                    // current project.
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref sErrorMsg);
                    // Turns the configured layer into an input GP value. PackGPValue then stores
                    // it in the parameter inside paramvalues, so later reads of parameter 0 see
                    // the default instead of the user's entry.
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                // The same substitution repeats for parameters 1 to 5 with the DELRC, TOPELEV,
                // BOTMELEV, DISLAYERS and STRESSPERIODS tags. Each tag must match the one used for
                // that index in ParameterInfo.
                gpMessage = gpMessages.GetMessage(1);
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(1);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref sErrorMsg);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                gpMessage = gpMessages.GetMessage(2);
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(2);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "TOPELEV", ref sErrorMsg);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                gpMessage = gpMessages.GetMessage(3);
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(3);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOTMELEV", ref sErrorMsg);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                gpMessage = gpMessages.GetMessage(4);
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(4);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref sErrorMsg);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                gpMessage = gpMessages.GetMessage(5);
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(5);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref sErrorMsg);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                // Revalidates the updated paramvalues, so the checks below judge the substituted
                // values rather than the first results.
                if (bHasErrors)
                {
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                // Reset so that only errors remaining after substitution stop the run. Every
                // still-invalid table gets its own message, so all bad tables are reported
                // together before returning.
                bHasErrors = false;

                gpMessage = gpMessages.GetMessage(0);
                if (gpMessage.IsError())
                {
                    // Error code 2 is used for every error this tool adds.
                    message.AddError(2, "in_disvars_table not defined properly");
                    bHasErrors = true;
                }
                gpMessage = gpMessages.GetMessage(1);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_delrc_table not defined properly");
                    bHasErrors = true;
                }
                gpMessage = gpMessages.GetMessage(2);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_topelev_table not defined properly");
                    bHasErrors = true;
                }
                gpMessage = gpMessages.GetMessage(3);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_botmelev_table not defined properly");
                    bHasErrors = true;
                }
                gpMessage = gpMessages.GetMessage(4);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_dislayers_table not defined properly");
                    bHasErrors = true;
                }
                gpMessage = gpMessages.GetMessage(5);
                if (gpMessage.IsError())
                {
                    message.AddError(2, "in_stressperiods_table not defined properly");
                    bHasErrors = true;
                }
                if (bHasErrors)
                {
                    return;
                }

                // Each call returns the table behind parameters 0 to 5 and hands back that
                // parameter's GP value, which later keys the configuration lookup.
                IGPValue pDisvars, pDelrc, pTopelev, pBotmelev, pDislayers, pStressperiods;
                ITable pTable_DISVars = GPUtils.GetParamTableAndGPValue(paramvalues, 0, out pDisvars);
                ITable pTable_DELRC = GPUtils.GetParamTableAndGPValue(paramvalues, 1, out pDelrc);
                ITable pTable_TopElev = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out pTopelev);
                ITable pTable_BotmElev = GPUtils.GetParamTableAndGPValue(paramvalues, 3, out pBotmelev);
                ITable pTable_DISLayers = GPUtils.GetParamTableAndGPValue(paramvalues, 4, out pDislayers);
                ITable pTable_StressPeriods = GPUtils.GetParamTableAndGPValue(paramvalues, 5, out pStressperiods);

                //---------Input output file
                pGPParameter = (IGPParameter)paramvalues.get_Element(6);
                // Parameter 6 is the output DIS file, and its text form is the path that is
                // deleted and then written.
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                String szFilename = pGPValue.GetAsText();

                //------comments
                pGPParameter = (IGPParameter)paramvalues.get_Element(7);
                // Parameter 7 is the comments value table, and its whole text form is passed to
                // the worker as the comment string. It is optional in ParameterInfo.
                String szComments = pGPParameter.Value.GetAsText();
                
                //---------
                ApFramework9.ApLayers apLayers;
                // Maps each layer tag name to the GP value of its parameter. Hashtable.Add throws
                // on a duplicate key, so every tag below must be unique; such an exception would
                // surface only as an error message through the catch.
                Hashtable apLayerTable = new Hashtable();

                ApFramework9.ApFields apFields;
                ApFramework9.ApField apField;
                string str;

                // Describes the field names the export expects in each of the six tables. The
                // configuration lookup below resolves these descriptions against the actual
                // tables.
                apLayers = new ApFramework9.ApLayers();

                // DISVARS holds the grid size and unit fields. Five of them are set to 1, while
                // REFTIME is set to 3.
                pApLayer = new ApFramework9.ApLayer();
                pApLayer.TagName = "DISVARS";
                pApLayer.ForInput = true;

                apFields = pApLayer.Fields;

                // NLAY, NROW, NCOL, ITMUNI and LENUNI are the values later read from the table and
                // sent to the worker as nlay, nrow, ncol, itmuni and lenuni.
                str = "NLAY";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "NROW";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "NCOL";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "ITMUNI";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "LENUNI";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "REFTIME";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3; //3 for ignore
                apFields.Add(ref apField, ref str);

                str = pApLayer.TagName;
                // The layer is added under its tag name and mapped to parameter 0's value. Every
                // block below closes with the same add-and-map step for its own parameter.
                apLayers.Add(ref pApLayer, ref str);
                apLayerTable.Add(pApLayer.TagName, pDisvars);

                //----------------------------------------------------------------------

                pApLayer = new ApFramework9.ApLayer();
                // DELRC needs DIRECTION, NUM and WIDTH; their positions are looked up after the
                // configuration is resolved and passed to the worker.
                pApLayer.TagName = "DELRC";
                pApLayer.ForInput = true;

                apFields = pApLayer.Fields;

                str = "DIRECTION";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "NUM";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "WIDTH";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = pApLayer.TagName;
                apLayers.Add(ref pApLayer, ref str);
                apLayerTable.Add(pApLayer.TagName, pDelrc);

                //----------------------------------------------------------------------

                pApLayer = new ApFramework9.ApLayer();
                pApLayer.TagName = "TOPELEV";
                pApLayer.ForInput = true;

                apFields = pApLayer.Fields;

                // TOPELEV and BOTMELEV both carry an IJK field, which is passed to the worker with
                // each table's elevation fields.
                str = "IJK";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "TOPELEV";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = pApLayer.TagName;
                apLayers.Add(ref pApLayer, ref str);
                apLayerTable.Add(pApLayer.TagName, pTopelev);

                //----------------------------------------------------------------------

                pApLayer = new ApFramework9.ApLayer();
                pApLayer.TagName = "BOTMELEV";
                pApLayer.ForInput = true;

                apFields = pApLayer.Fields;

                str = "IJK";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                // Every BOTMELEV field, BOTMELEVCBD included, must be found, or the run stops with
                // the Botm error.
                str = "BOTMELEV";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "BOTMELEVCBD";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = pApLayer.TagName;
                apLayers.Add(ref pApLayer, ref str);
                apLayerTable.Add(pApLayer.TagName, pBotmelev);

                //----------------------------------------------------------------------

                pApLayer = new ApFramework9.ApLayer();
                // DISLAYERS needs five fields, and all of them must be found. Its AM_TOPELEV field
                // is also queried directly just before the export.
                pApLayer.TagName = "DISLAYERS";
                pApLayer.ForInput = true;

                apFields = pApLayer.Fields;

                str = "LAYER";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "LAYCBD";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "AM_TOPELEV";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "AM_BOTMELEV";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "AM_BOTMELEVCBD";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = pApLayer.TagName;
                apLayers.Add(ref pApLayer, ref str);
                apLayerTable.Add(pApLayer.TagName, pDislayers);

                //----------------------------------------------------------------------

                pApLayer = new ApFramework9.ApLayer();
                // STRESSPERIODS has five fields set to 1, whose indexes go to the worker. These
                // are followed by eleven fields set to 3, the same value REFTIME uses.
                pApLayer.TagName = "STRESSPERIODS";
                pApLayer.ForInput = true;

                apFields = pApLayer.Fields;

                str = "SPID";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "PERLEN";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "NSTP";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "TSMULT";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                str = "SSORTR";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref str);

                // The fields from here to EVT_INIEVT all use 3, so only SPID, PERLEN, NSTP, TSMULT
                // and SSORTR have indexes checked later.
                str = "RIV_ITMP";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref str);

                str = "WEL_ITMP";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref str);

                str = "DRN_ITMP";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref str);

                str = "GHB_ITMP";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref str);

                str = "CHD_ITMP";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref str);

                str = "RCH_INRECH";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref str);

                str = "RCH_INIRCH";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref str);

                str = "EVT_INSURF";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref str);

                str = "EVT_INEVTR";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref str);

                str = "EVT_INEXDP";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref str);

                str = "EVT_INIEVT";
                apField = new ApFramework9.ApField();
                apField.TagName = str;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref str);

                str = pApLayer.TagName;
                apLayers.Add(ref pApLayer, ref str);
                apLayerTable.Add(pApLayer.TagName, pStressperiods);


                string sErrors = "";
                // Resolves every described layer against its GP value using the loaded
                // configuration. Any text left in sErrors stops the run before the output file is
                // touched.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                                                            apLayers, apLayerTable, ref sErrors);
                if (sErrors.Length > 0)
                {
                    // The collected lookup errors are reported as one error message.
                    message.AddError(2, sErrors);
                    return;
                }

                // Removes any existing file at the output path; on false the run returns without
                // adding a message here. From this point an earlier output is gone, even if a
                // later step returns.
                if (!ExportUtils.DeleteExistingTextFile(envMgr, szFilename, message))
                {
                    return;
                }
                int idx_dv_nlay, idx_dv_nrow, idx_dv_ncol, idx_dv_itmuni, idx_dv_lenuni;
                // Finds the five DISVARS field positions through apLayers; -1 marks a field that
                // was not found, and any -1 stops the run.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsFieldIdx2(apLayers, pTable_DISVars, 
                    out idx_dv_nlay, out idx_dv_nrow, out idx_dv_ncol, out idx_dv_itmuni, out idx_dv_lenuni);
                if (idx_dv_nlay == -1 || idx_dv_nrow == -1 || idx_dv_ncol == -1 || idx_dv_itmuni == -1 || idx_dv_lenuni == -1)
                {
                    message.AddError(2, "Could not find DIS table fields.");
                    return;
                }
                int v_nlay = -1, v_nrow = -1, v_ncol = -1, v_itmuni = -1, v_lenuni = -1;
                // Reads grid dimensions and unit flags from the DISVARS table into integers. Only
                // these values reach the worker, not the DISVARS table itself.
                if (!ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsValues2(pTable_DISVars, 
                    idx_dv_nlay, idx_dv_nrow, idx_dv_ncol, idx_dv_itmuni, idx_dv_lenuni, 
                    out v_nlay, out v_nrow, out v_ncol, out v_itmuni, out v_lenuni))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                int idx_drc_direction, idx_drc_num, idx_drc_width;
                // The remaining tables follow the same pattern: find field indexes through
                // apLayers, then stop with a table-specific error if any index is -1.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDELRCFieldIdx(apLayers, pTable_DELRC, out idx_drc_direction, out idx_drc_num, out idx_drc_width);
                if (idx_drc_direction == -1 || idx_drc_num == -1 || idx_drc_width == -1)
                {
                    message.AddError(2, "Could not find DELRC table fields.");
                    return;
                }

                int idx_te_ijk, idx_te_topelev;
                // Both TopElev indexes are needed, because the worker receives IJK and TOPELEV by
                // position.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetTopElevFieldIdx(apLayers, pTable_TopElev, out idx_te_ijk, out idx_te_topelev);
                if (idx_te_ijk == -1 || idx_te_topelev == -1)
                {
                    message.AddError(2, "Could not find TopElev table fields.");
                    return;
                }

                
                int idx_bm_ijk, idx_bm_botmelev, idx_bm_botmelevcbd;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetBotmElevFieldIdx(apLayers, pTable_BotmElev, out idx_bm_ijk, out idx_bm_botmelev, out idx_bm_botmelevcbd);
                if (idx_bm_ijk == -1 || idx_bm_botmelev == -1 || idx_bm_botmelevcbd == -1)
                {
                    message.AddError(2, "Could not find Botm table fields.");
                    return;
                }
                int idx_dl_layer, idx_dl_laycbd, idx_dl_am_topelev, idx_dl_am_botmelev, idx_dl_am_botmelevcbd;
                // All five DISLayers indexes must exist. Three of them are AM_ fields that the
                // worker reads by position.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISLayersFieldIdx(apLayers, pTable_DISLayers, out idx_dl_layer, out idx_dl_laycbd,
                                                out idx_dl_am_topelev, out idx_dl_am_botmelev, out idx_dl_am_botmelevcbd);
                if (idx_dl_layer == -1 || idx_dl_laycbd == -1 || idx_dl_am_topelev == -1 || idx_dl_am_botmelev == -1 || idx_dl_am_botmelevcbd == -1)
                {
                    message.AddError(2, "Could not find DISLayers table fields.");
                    return;
                }

                int idx_spr_spid, idx_spr_perlen, idx_spr_nstp, idx_spr_tsmult, idx_spr_SSorTr;
                // idx_spr_SSorTr is the SSORTR field position; the other four follow the field
                // order declared above.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetStressPeriodsFieldIdx(apLayers, pTable_StressPeriods, out idx_spr_spid, out idx_spr_perlen,
                                                                          out idx_spr_nstp, out idx_spr_tsmult, out idx_spr_SSorTr);
                if (idx_spr_spid == -1 || idx_spr_perlen == -1 || idx_spr_nstp == -1 || idx_spr_tsmult == -1 || idx_spr_SSorTr == -1)
                {
                    message.AddError(2, "Could not find StressPeriods table fields.");
                    return;
                }

                // Starts at 1.0 and is passed by reference, so the query can overwrite it with the
                // AM_TOPELEV value from the DISLayers table.
                double dTopLay1 = 1.0;
                GPUtils.QuerySingleField(pTable_DISLayers, idx_dl_am_topelev, ref dTopLay1);
                
                // Passes each table with its field indexes, plus the cancel tracker and the
                // message sink, so the worker can report its own messages. A false result adds a
                // general write error.
                if(!fnExportDisFile(  
                        szFilename,
                        szComments,
                        v_nlay,
                        v_nrow,
                        v_ncol,
                        v_itmuni,
                        v_lenuni,
                        pTable_DELRC,
                        idx_drc_direction,
                        idx_drc_num,
                        idx_drc_width,
                        pTable_TopElev,
                        idx_te_ijk,
                        idx_te_topelev,
                        pTable_BotmElev,
                        idx_bm_ijk,
                        idx_bm_botmelev,
                        idx_bm_botmelevcbd,
                        pTable_DISLayers,
                        idx_dl_layer,
                        idx_dl_laycbd,
                        idx_dl_am_topelev,
                        idx_dl_am_botmelev,
                        idx_dl_am_botmelevcbd,
                        pTable_StressPeriods,
                        idx_spr_spid,
                        idx_spr_perlen,
                        idx_spr_nstp,
                        idx_spr_tsmult,
                        idx_spr_SSorTr,
                        ((ITrackCancel)trackcancel),
                        ((IGPMessages)message)))
                {
                    // The worker's own messages, if any, are already in message; this adds a
                    // general failure line.
                    message.AddError(2, "Could not write Discretization file.");
                    return;
                }

                // Writes the configuration node back to the XML document, and only after a
                // successful export. Both arguments go by reference, as the manager's method takes
                // them.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception ex)
            {
                // The exception text becomes the error for this failure; no stack trace is
                // reported.
                message.AddError(2, ex.Message);
            }
        }
        /// <summary>
        /// Builds the function name through the tool factory from ExportDISFile, the same string
        /// that Name returns.
        /// </summary>
        public IName FullName
        {
            get {
                IGPFunctionFactory pFact = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)pFact.GetFunctionName("ExportDISFile");
            }
        }

        /// <summary>
        /// No parameter uses a custom renderer.
        /// </summary>
        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        /// <summary>
        /// Help topic number, looked up within HelpFile.
        /// </summary>
        public int HelpContext
        {
            get { return m_HelpContextID; }
        }

        private int m_HelpContextID = 7350001;

        public string HelpFile
        {
            get { return m_szHelpFile; }
        }

        /// <summary>
        /// Compiled help file name returned by HelpFile.
        /// </summary>
        private string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Always reports the tool as licensed, without checking any license.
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
        /// Internal tool name; FullName asks the factory for this same string.
        /// </summary>
        public string Name
        {
            get { return "ExportDISFile"; }
        }

        /// <summary>
        /// Builds the eight parameters. As a side effect it reloads the configuration into the
        /// shared fields every time it is read. It returns null if any configured table layer is
        /// missing or anything throws, so callers get no list rather than a partial one. The order
        /// is fixed: tables at 0 to 5, output file at 6, comments at 7, matching the indexes used
        /// by Validate and Execute.
        /// </summary>
        public IArray ParameterInfo
        {
            get {
                try
                {
                    // The document path and project name come from the environment, and the casts
                    // expect string values.
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    if (m_ahdName == null || m_ahdName.Length == 0)
                    {
                        // Falls back to the default configuration file from GWConfig when no
                        // document path is set.
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    {
                        // A null project name becomes an empty string, so every lookup receives a
                        // string.
                        m_ahProjName = "";
                    }

                    //read the xml files
                    m_apProgMgr = new ApFramework9.ApProgWorkMgr();
                    // Loading the document yields the node name that later lookups and the final
                    // save in Execute rely on.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    IArray parameters = new ESRI.ArcGIS.esriSystem.Array();

                    IGPParameterEdit pNewGPParameter;
                    string sErrorMsg = "";


                    // Each table parameter is built from its configured layer as a required input
                    // in the Discretization (DIS) category. A missing layer aborts the whole list
                    // with null.
                    ApFramework9.ApLayer  pApLayer =
                            ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref sErrorMsg);
                    if (pApLayer == null) return null;

                    pNewGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_disvars_table",
                                                                  esriGPParameterDirection.esriGPParameterDirectionInput,
                                                                  esriGPParameterType.esriGPParameterTypeRequired);
                    pNewGPParameter.DisplayName = "Input DISVars Table";
                    pNewGPParameter.Category = "Discretization (DIS)";
                    parameters.Add(pNewGPParameter);

                    pApLayer =
                           ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref sErrorMsg);
                    if (pApLayer == null) return null;

                    pNewGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_delrc_table",
                                                                  esriGPParameterDirection.esriGPParameterDirectionInput,
                                                                  esriGPParameterType.esriGPParameterTypeRequired);
                    pNewGPParameter.DisplayName = "Input DELRC Table";
                    pNewGPParameter.Category = "Discretization (DIS)";
                    parameters.Add(pNewGPParameter);

                    pApLayer =
                            ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "TOPELEV", ref sErrorMsg);
                    if (pApLayer == null) return null;

                    pNewGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_topelev_table",
                                                                  esriGPParameterDirection.esriGPParameterDirectionInput,
                                                                  esriGPParameterType.esriGPParameterTypeRequired);
                    pNewGPParameter.DisplayName = "Input TopElev Table";
                    pNewGPParameter.Category = "Discretization (DIS)";
                    parameters.Add(pNewGPParameter);

                    pApLayer =
                            ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOTMELEV", ref sErrorMsg);
                    if (pApLayer == null) return null;

                    pNewGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_botmelev_table",
                                                                  esriGPParameterDirection.esriGPParameterDirectionInput,
                                                                  esriGPParameterType.esriGPParameterTypeRequired);
                    pNewGPParameter.DisplayName = "Input BotmElev Table";
                    pNewGPParameter.Category = "Discretization (DIS)";
                    parameters.Add(pNewGPParameter);

                    pApLayer =
                            ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref sErrorMsg);
                    if (pApLayer == null) return null;

                    pNewGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_dislayers_table",
                                                                  esriGPParameterDirection.esriGPParameterDirectionInput,
                                                                  esriGPParameterType.esriGPParameterTypeRequired);
                    pNewGPParameter.DisplayName = "Input DISLayers Table";
                    pNewGPParameter.Category = "Discretization (DIS)";
                    parameters.Add(pNewGPParameter);

                    pApLayer =
                            ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref sErrorMsg);
                    if (pApLayer == null) return null;

                    pNewGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_stressperiods_table",
                                                                  esriGPParameterDirection.esriGPParameterDirectionInput,
                                                                  esriGPParameterType.esriGPParameterTypeRequired);
                    pNewGPParameter.DisplayName = "Input StressPeriods Table";
                    pNewGPParameter.Category = "Discretization (DIS)";
                    parameters.Add(pNewGPParameter);

                    // Required output parameter with a file data type and an empty file value;
                    // Execute reads its text as the output path.
                    pNewGPParameter = new GPParameterClass();
                    pNewGPParameter.DataType = new DEFileTypeClass();
                    pNewGPParameter.Value = new DEFileClass();
                    pNewGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pNewGPParameter.DisplayName = "Output DIS File";
                    pNewGPParameter.Name = "dis_file";
                    pNewGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(pNewGPParameter);

                    //--------------------comment parameter
                    IGPValueTableType pGPValueTableType = new GPValueTableTypeClass();
                    IGPValueTable pGPValueTable = new GPValueTableClass();
                    IGPDataType pGPDataType = new GPStringTypeClass();
                    pGPValueTableType.AddDataType(pGPDataType, "Comments", 100, null);
                    pGPValueTable.AddDataType(pGPDataType);
                    pNewGPParameter = new GPParameterClass();
                    pNewGPParameter.DataType = pGPValueTableType as IGPDataType;
                    pNewGPParameter.Value = pGPValueTable as IGPValue;
                    pNewGPParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pNewGPParameter.DisplayName = "Comments";
                    pNewGPParameter.Name = "comments";
                    // Optional, so the tool runs without comments.
                    pNewGPParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pNewGPParameter.Category = "Comments";

                    parameters.Add(pNewGPParameter);

                    //----------------------
                    return parameters;
                }
                catch (Exception )
                {
                    return null;
                }
            }
        }

        /*
         * Use the Geoprocessor class to validate the parameters and return
         * the results of the validation to the client application
         * This is called when the parameters are changed in a GUI-based GP environment.
         */
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            IGPMessages pGPMessages;
            try
            {
                // Loads the parameter definitions on first use, which also loads the configuration
                // that the default lookups below depend on.
                if (m_Parameters == null) m_Parameters = this.ParameterInfo;

                // Passes updateValues through and true as the fourth flag, whereas Execute passes
                // false for both.
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                
                IGPParameter pGPParameter;
                IGPValue pGPValue;
                ApFramework9.ApLayer pApLayer = null;
                IGPValue pNewGPValue = null;
                
                bool bHasErrors = false;

                string sErrorMsg = "";

                //if either input file is not defined, use the GP default value
                IGPMessage gpMessage = gpMessages.GetMessage(0);
                // Same substitution as in Execute: each invalid table parameter i gets the
                // configured layer for its tag. For example, an invalid entry at index 5 becomes
                // the configured STRESSPERIODS layer.
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(0);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref sErrorMsg);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                gpMessage = gpMessages.GetMessage(1);
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(1);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref sErrorMsg);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                gpMessage = gpMessages.GetMessage(2);
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(2);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "TOPELEV", ref sErrorMsg);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                gpMessage = gpMessages.GetMessage(3);
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(3);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOTMELEV", ref sErrorMsg);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                gpMessage = gpMessages.GetMessage(4);
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(4);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref sErrorMsg);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                gpMessage = gpMessages.GetMessage(5);
                if (gpMessage.IsError())
                {
                    pGPParameter = (IGPParameter)paramvalues.get_Element(5);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter);
                    
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref sErrorMsg);
                    pNewGPValue = ApConfigGP.GPValueFromApLayer(sErrorMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter);
                    bHasErrors = true;
                }

                // Revalidates only when something was substituted, so the returned messages
                // describe the updated values.
                if (bHasErrors)
                {
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }
                esriGPMessageSeverity maxServerty = gpMessages.MaxSeverity;

                pGPMessages = gpMessages;
            }
            catch (Exception )
            {
               // On any exception null is returned instead of a message collection.
               pGPMessages = null;
            }
            return pGPMessages;
        }

        #endregion
    }
}
