/*
 * Implements a geoprocessing tool that writes an MLT text file from three input tables: a
 * multipliers table, a multiplier-names table and a discretization table. ParameterInfo reads the
 * document path and project name from the geoprocessing environment, loads the project
 * configuration and builds five parameters from the configured layers. Validate caches those
 * parameters and refills any failing table parameter with its configured layer. Execute repeats
 * that fallback and stops on remaining errors, maps field tags to table columns, reads the grid
 * size, deletes any old output and hands the tables and column indices to the native writer. The
 * configuration manager, node name and document path are set only in ParameterInfo, so it must run
 * on an instance before Validate's fallback or Execute can use them; Validate makes that call on
 * first use.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geoprocessor;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;
using ApFramework9;
using ESRI.APWR.ArcHydroGPTools;
using AHGW_Worker;
using ArcHydroGW.GPFactory;
using GWConfig;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    /// <summary>
    /// The Guid and ProgId register this class with COM so the geoprocessing framework can create
    /// it by name, and ClassInterfaceType.None exposes only the interfaces it implements, here
    /// IGPFunction.
    /// </summary>
    [Guid("0625caac-b62d-4dbe-b028-0ba3ebf2c7b0")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportMLTFile")]
    public class ExportMLTFile : IGPFunction  {
        /// <summary>
        /// Parameter definitions cached by Validate from ParameterInfo; Execute passes the same
        /// array to InternalValidate as the reference the supplied values are checked against.
        /// </summary>
        private IArray m_Parameters = null;
        /// <summary>
        /// Used for InternalValidate and to unpack and repack parameter values when a table
        /// parameter is refilled from configuration.
        /// </summary>
        private IGPUtilities m_GPUtilities = null; // Tools implementation helper
        /// <summary>
        /// Used only to read the ahgwdocument and ahgwprojectname environment values in
        /// ParameterInfo.
        /// </summary>
        private Geoprocessor m_gp = null;
        /// <summary>
        /// These three values are returned unchanged by MetadataFile, HelpContext and HelpFile.
        /// </summary>
        private string m_metadatafile = "ExportMLTFile.xml";
        private int m_HelpContextID = 7350022;
        private string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Path of the project document; set in ParameterInfo, passed by reference to LoadXml, and
        /// used again by Execute when saving the configuration node back to the file.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name used in every configured-layer lookup; empty when the environment gives
        /// none.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Configuration manager created anew in each ParameterInfo call; Validate and Execute pass
        /// it by reference to the ApConfigGP lookups, and Execute saves through its pXMLMgr.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Name of the configuration node returned by LoadXml; it selects the section that every
        /// GetApLayer call and the final save work on.
        /// </summary>
        private string m_configNodeName;

        /// <summary>
        /// Native exporter in AHGW_Worker.dll. The tables, message sink and cancel tracker go
        /// across as raw IUnknown COM pointers; the field indices must be positions in those same
        /// tables.
        /// </summary>
        private static bool fnExportMLTFile(string szFilename, string szComments, int numi, int numj,
            [MarshalAs(UnmanagedType.IUnknown)]object a_Multipliers, int idx_mlt_multid, int idx_mlt_ij, int idx_mlt_rmlt,
            [MarshalAs(UnmanagedType.IUnknown)]object a_MultNames, int idx_mnm_multid, int idx_mnm_multname, int idx_mnm_arraymult, int idx_mnm_function,
            [MarshalAs(UnmanagedType.IUnknown)]object a_Message, [MarshalAs(UnmanagedType.IUnknown)]object a_TrackCancel) =>
            AHGW_Worker.Worker.fnExportMLTFile(szFilename, szComments, numi, numj, a_Multipliers, idx_mlt_multid, idx_mlt_ij, idx_mlt_rmlt, a_MultNames, idx_mnm_multid, idx_mnm_multname, idx_mnm_arraymult, idx_mnm_function, a_Message, a_TrackCancel);

        /// <summary>
        /// Creates only the helper objects; no configuration is read until ParameterInfo runs.
        /// </summary>
        public ExportMLTFile() {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
        }

        #region IGPFunction Members

        /// <summary>
        /// Returning null requests no custom dialog class, so the tool is shown in the standard
        /// geoprocessing dialog.
        /// </summary>
        public UID DialogCLSID {
            get {
                return null;
            }
        }

        /// <summary>
        /// Title shown to users; the Name property below is the identifier used for lookup.
        /// </summary>
        public string DisplayName {
            get {
                return "Export MLT File";
            }
        }

        /// <summary>
        /// Runs the export: repairs missing table parameters from configuration, maps required
        /// fields, reads the grid size, then writes the MLT file through the native exporter.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message) {

            // Any exception in the steps below is turned into one error message by the catch at
            // the end rather than escaping to the caller.
            try {
                //set configurations
                IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                // The flag starts true if the first validation reported any error on any
                // parameter, so the second validation also runs when only the output or comments
                // parameter is in error.
                bool changed = false;
                if (validateMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError) {
                    changed = true;
                }

                // These locals are shared by the three refill blocks; strGPTableType is filled
                // through ref by GetApLayer and then read by GPValueFromApLayer to build a value
                // of the matching type.
                IGPParameter gpParam;
                IGPValue gpValue;
                string strGPTableType = "";
                ApLayer apLayer;

                //in_multipliers
                IGPMessage errMsg = validateMessages.GetMessage(0);
                // A table parameter that fails validation is refilled from the layer configured
                // for MULTIPLIERS in the project document, so the tool can run with the configured
                // tables left blank.
                if (errMsg.IsError()) {
                    // Parameter positions follow the order built in ParameterInfo: 0 multipliers,
                    // 1 multnames, 2 disvars, 3 output file, 4 comments.
                    gpParam = (IGPParameter)paramvalues.get_Element(0);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    // The tag passed here must name a layer in the configuration node; the same
                    // tags key the layer definitions built later in this method.
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTIPLIERS", ref strGPTableType);
                    IGPValue gpFile = ApConfigGP.GPValueFromApLayer(strGPTableType, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // PackGPValue writes the configured table into the parameter held by
                    // paramvalues, so the revalidation and the table reads further down see the
                    // refilled value.
                    m_GPUtilities.PackGPValue(gpFile, gpParam);
                    changed = true;
                }
                //in_multnames
                errMsg = validateMessages.GetMessage(1);
                if (errMsg.IsError()) {
                    gpParam = (IGPParameter)paramvalues.get_Element(1);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref strGPTableType);
                    IGPValue gpFile = ApConfigGP.GPValueFromApLayer(strGPTableType, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpFile, gpParam);
                    changed = true;
                }
                //in_disvars
                errMsg = validateMessages.GetMessage(2);
                // Same refill as the two blocks above, for the discretization table at position 2.
                if (errMsg.IsError()) {
                    gpParam = (IGPParameter)paramvalues.get_Element(2);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref strGPTableType);
                    IGPValue gpFile = ApConfigGP.GPValueFromApLayer(strGPTableType, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpFile, gpParam);
                    changed = true;
                }

                // Refilled parameters must be validated again; otherwise the stale messages from
                // the first pass would still report errors below.
                if (changed) {
                    validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                // The flag is reused here to mean "some parameter is still invalid", not "some
                // parameter was refilled".
                changed = false;
                //in_multipliers
                errMsg = validateMessages.GetMessage(0);
                if (errMsg.IsError()) {
                    // All three checks run before the early return, so a user with several bad
                    // tables sees one error for each rather than only the first.
                    message.AddError(2, "in_multipliers_table not defined properly");
                    changed = true;
                }
                //in_multnames
                errMsg = validateMessages.GetMessage(1);
                if (errMsg.IsError()) {
                    message.AddError(2, "in_multnames_table not defined properly");
                    changed = true;
                }
                //in_disvars
                errMsg = validateMessages.GetMessage(2);
                if (errMsg.IsError()) {
                    message.AddError(2, "in_disvars_table not defined properly");
                    changed = true;
                }
                // Any of the three table parameters still in error after the configuration
                // fallback stops the run here, before any table is opened or the output file
                // touched.
                if (changed) {
                    return;
                }
                //get tables
                IGPValue gpValue_Mlt;
                IGPValue gpValue_MltNames;
                IGPValue gpValue_DisVars;
                // Each call opens the table chosen for one parameter and also hands back its GP
                // value, which is stored in gpValCollection below under that layer's tag.
                ITable pInTable_Mlt = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out gpValue_Mlt);
                ITable pInTable_MltNames = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out gpValue_MltNames);
                ITable pInTable_DisVars = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 2, out gpValue_DisVars);

                // The output parameter holds a file value, and its text form is used as the path
                // of the MLT file.
                gpParam = (IGPParameter)paramvalues.get_Element(3);
                gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                string outpath = gpValue.GetAsText();

                // The comments parameter is read directly from Value without unpacking, so its
                // value table is passed as text.
                gpValue = ((IGPParameter)paramvalues.get_Element(4)).Value;
                string Comments = gpValue.GetAsText();

                // Hashtable.Add throws on a repeated key, so each layer tag may be added only
                // once; such an exception would be reported by the outer catch.
                Hashtable gpValCollection = new Hashtable();
                // Collects the three layer definitions whose field tags are resolved against the
                // chosen tables.
                ApLayers apLayers = new ApLayers();
                string targettablename;
                ApField apField;

                #region MULTIPLIERS Layer
                // The MULTIPLIERS definition lists the tags MULTID, IJ and RMLT, whose column
                // positions are fetched later by GetMultipliersFieldIdx.
                apLayer = new ApLayer();
                apLayer.TagName = "MULTIPLIERS";
                apLayer.ForInput = true;
                ApFields flds_Mlt = apLayer.Fields;

                targettablename = "MULTID";
                apField = new ApField();
                apField.TagName = targettablename;
                // The multiplier and name fields use the default existence rule, while several
                // DISVARS fields below are marked required.
                apField.MustExist = (short)ApFieldMustExist.apNo;
                // Add takes the field and its key by reference, and targettablename is reused as
                // that key, so it must be set to the tag before each call.
                flds_Mlt.Add(ref apField, ref targettablename);

                targettablename = "IJ";
                apField = new ApField();
                apField.TagName = targettablename;
                apField.MustExist = (short)ApFieldMustExist.apNo;
                flds_Mlt.Add(ref apField, ref targettablename);

                targettablename = "RMLT";
                apField = new ApField();
                apField.TagName = targettablename;
                apField.MustExist = (short)ApFieldMustExist.apNo;
                flds_Mlt.Add(ref apField, ref targettablename);

                // The layer is keyed in apLayers by its own TagName, the same key used for its
                // entry in gpValCollection.
                targettablename = apLayer.TagName;
                apLayers.Add(ref apLayer, ref targettablename);
                // Each tag in gpValCollection must match its layer's TagName so the configuration
                // lookup can pair a layer with its chosen table.
                gpValCollection.Add(apLayer.TagName, gpValue_Mlt);
                #endregion //MULTIPLIERS
                #region MULTNAMES Layer
                // The MULTNAMES definition lists four tags, matching the four column indices later
                // passed to the native writer.
                apLayer = new ApLayer();
                apLayer.TagName = "MULTNAMES";
                apLayer.ForInput = true;
                ApFields flds_Mnm = apLayer.Fields;

                targettablename = "MULTID";
                apField = new ApField();
                apField.TagName = targettablename;
                apField.MustExist = (short)ApFieldMustExist.apNo;
                flds_Mnm.Add(ref apField, ref targettablename);

                targettablename = "MULTNAME";
                apField = new ApField();
                apField.TagName = targettablename;
                apField.MustExist = (short)ApFieldMustExist.apNo;
                flds_Mnm.Add(ref apField, ref targettablename);

                targettablename = "ARRAYMULT";
                apField = new ApField();
                apField.TagName = targettablename;
                apField.MustExist = (short)ApFieldMustExist.apNo;
                flds_Mnm.Add(ref apField, ref targettablename);

                targettablename = "FUNCTION";
                apField = new ApField();
                apField.TagName = targettablename;
                apField.MustExist = (short)ApFieldMustExist.apNo;
                flds_Mnm.Add(ref apField, ref targettablename);

                targettablename = apLayer.TagName;
                apLayers.Add(ref apLayer, ref targettablename);
                gpValCollection.Add(apLayer.TagName, gpValue_MltNames);
                #endregion //MULTNAMES
                #region DISVARS Layer
                // The DISVARS definition lists six tags, though only the NLAY, NROW and NCOL
                // positions are fetched from it below.
                apLayer = new ApLayer();
                apLayer.TagName = "DISVARS";
                apLayer.ForInput = true;
                ApFields flds_DisVars = apLayer.Fields;

                targettablename = "NLAY";
                apField = new ApField();
                apField.TagName = targettablename;
                // NLAY, ITMUNI, LENUNI and REFTIME are marked apFMERequired, while NROW and NCOL
                // keep the apNo rule.
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                flds_DisVars.Add(ref apField, ref targettablename);

                targettablename = "NROW";
                apField = new ApField();
                apField.TagName = targettablename;
                apField.MustExist = (short)ApFieldMustExist.apNo;
                flds_DisVars.Add(ref apField, ref targettablename);

                targettablename = "NCOL";
                apField = new ApField();
                apField.TagName = targettablename;
                apField.MustExist = (short)ApFieldMustExist.apNo;
                flds_DisVars.Add(ref apField, ref targettablename);

                targettablename = "ITMUNI";
                apField = new ApField();
                apField.TagName = targettablename;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                flds_DisVars.Add(ref apField, ref targettablename);

                targettablename = "LENUNI";
                apField = new ApField();
                apField.TagName = targettablename;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                flds_DisVars.Add(ref apField, ref targettablename);

                targettablename = "REFTIME";
                apField = new ApField();
                apField.TagName = targettablename;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                flds_DisVars.Add(ref apField, ref targettablename);

                targettablename = apLayer.TagName;
                apLayers.Add(ref apLayer, ref targettablename);
                gpValCollection.Add(apLayer.TagName, gpValue_DisVars);
                #endregion //DISVARS

                // Filled by reference with any mapping problem; empty means the mapping succeeded.
                string errString = "";
                // Resolves the field tags defined above against the chosen tables and records them
                // in the configuration; any mapping error ends the run before the output file is
                // deleted.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, gpValCollection, ref errString);
                // The error text from the configuration lookup is reported as it stands and the
                // run ends.
                if (errString.Length > 0) { message.AddError(2, errString); return; }

                // An existing output file is removed before writing; if that fails the run stops
                // without touching the file further.
                if (!ExportUtils.DeleteExistingTextFile(envMgr, outpath, message)) {
                    // DeleteExistingTextFile gets the message sink and can add its own message, so
                    // nothing more is reported here.
                    return;
                }

                //get field indices
                int mlt_multID;
                int mlt_ij;
                int mlt_rmlt;
                // The three indices come back through out parameters and are checked together on
                // the next line before any of them is used.
                SharedFeatures.GetMultipliersFieldIdx(apLayers, pInTable_Mlt, out mlt_multID, out mlt_ij, out mlt_rmlt);
                // An index of -1 means the configured field was not found in the table, which the
                // native writer cannot handle, so the run stops.
                if ((mlt_multID == -1) || (mlt_ij == -1) || (mlt_rmlt == -1)) { message.AddError(2, "Could not find Multipliers table fields."); return; }

                int mnm_multID;
                int mnm_multName;
                int mnm_arrayMult;
                int mnm_function;
                SharedFeatures.GetMultNamesFieldIdx(apLayers, pInTable_MltNames, out mnm_multID, out mnm_multName, out mnm_arrayMult, out mnm_function);
                // All four multnames columns are needed; a -1 in any of them ends the run with one
                // message.
                if ((mnm_multID == -1) || (mnm_multName == -1) || (mnm_arrayMult == -1) || (mnm_function == -1)) { message.AddError(2, "Could not find MultNames table fields."); return; }

                int idxNLay;
                int idxNRow;
                int idxNCol;
                // Only the layer, row and column count columns are located here; these are the
                // positions GetDISVarsValues reads next.
                SharedFeatures.GetDISVarsFieldIdx(apLayers, pInTable_DisVars, out idxNLay, out idxNRow, out idxNCol);
                if ((idxNLay == -1) || (idxNRow == -1) || (idxNCol == -1)) { message.AddError(2, "Could not find DISVars table fields."); return; }

                //read discretization values
                int numLay = -1;
                // numRow and numCol become the writer's numi and numj; a table giving NROW 50 and
                // NCOL 40, for example, is written as a 50 by 40 grid, while numLay does not go to
                // the writer.
                int numRow = -1;
                int numCol = -1;
                // All three counts start at -1 and are only trusted when the read reports success.
                if (!SharedFeatures.GetDISVarsValues(pInTable_DisVars, idxNLay, idxNRow, idxNCol, out numLay, out numRow, out numCol)) { message.AddError(2, "Could not read DISVars table."); return; }

                //write MLT file
                if (!fnExportMLTFile(outpath, Comments, numRow, numCol, pInTable_Mlt, mlt_multID, mlt_ij, mlt_rmlt, pInTable_MltNames, mnm_multID, mnm_multName, mnm_arrayMult, mnm_function, message, trackcancel)) { message.AddError(2, "Coult not write MLT file."); return; }

                // Saves the configuration node only after a successful write, so field mappings
                // chosen during this run persist in the project document.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            } catch (Exception ex) {
                // Only the exception text is reported; the configuration is not saved, because the
                // save comes after the write inside the try.
                message.AddError(2, ex.Message);
            }
        } //Execute

        /// <summary>
        /// A new factory is made on each read; the name passed here must match the Name property
        /// for the factory to return this tool's name object.
        /// </summary>
        public IName FullName {
            get {
                IGPFunctionFactory functionFactory = new AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName("ExportMLTFile");
            }
        }

        /// <summary>
        /// No custom renderer is supplied for any parameter.
        /// </summary>
        public object GetRenderer(IGPParameter pParam) {
            return null;
        }

        /// <summary>
        /// Help topic number used together with HelpFile.
        /// </summary>
        public int HelpContext {
            get {
                return m_HelpContextID;
            }
        }

        /// <summary>
        /// Compiled help file that holds the topic given by HelpContext.
        /// </summary>
        public string HelpFile {
            get {
                return m_szHelpFile;
            }
        }

        /// <summary>
        /// No license check is made; the tool always reports itself as available.
        /// </summary>
        public bool IsLicensed() {
            return true;
        }

        /// <summary>
        /// Metadata file describing the tool, returned as given in the field.
        /// </summary>
        public string MetadataFile {
            get {
                return m_metadatafile;
            }
        }

        /// <summary>
        /// Identifier used by FullName for the factory lookup; keep the two strings identical.
        /// </summary>
        public string Name {
            get {
                return "ExportMLTFile";
            }
        }

        /// <summary>
        /// Also loads the project configuration; the document falls back to the default GW
        /// configuration file when the environment gives none, and the project name to empty.
        /// </summary>
        public IArray ParameterInfo {
            // Besides building the parameter list, this getter sets the document, project, manager
            // and node-name fields that Validate and Execute depend on.
            get {
                try {
                    // The environment values are cast straight to string, so a non-string value
                    // would throw and be caught below, giving a null result.
                    this.m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    this.m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    if ((this.m_ahdName == null) || (this.m_ahdName.Length == 0)) { this.m_ahdName = GWConfig.GWConfig.GWXMlFile(); }
                    if ((this.m_ahProjName == null) || (this.m_ahProjName.Length == 0)) { this.m_ahProjName = ""; }
                    // A fresh manager replaces any previous one, so the configuration is reread
                    // from the document on every call to this getter.
                    this.m_apProgMgr = new ApProgWorkMgr();
                    // LoadXml returns the configuration node name later used for every layer
                    // lookup and for saving.
                    this.m_configNodeName = this.m_apProgMgr.LoadXml(ref m_ahdName);

                    // The order of the Add calls below fixes the parameter positions that Execute
                    // and Validate read by number, so adding or reordering parameters means
                    // updating those indices.
                    IArray parameters = new ESRI.ArcGIS.esriSystem.Array();
                    IGPParameterEdit pMlt;
                    string strDBtype = "";

                    #region MULTIPLIERS
                    ApLayer apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTIPLIERS", ref strDBtype);
                    // If the configuration has no layer for a table, the whole parameter list is
                    // null and the tool exposes no parameters.
                    if (apLayer == null) return null;
                    // GetGPParameterFromApLayer builds a required input parameter from the
                    // configured layer, so its default value comes from the configuration.
                    pMlt = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_multipliers_table", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired);
                    pMlt.DisplayName = "Input Multipliers Table";
                    pMlt.Category = "Parameters";
                    parameters.Add(pMlt);
                    #endregion //MULTIPLIERS
                    #region MULTNAMES
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref strDBtype);
                    if (apLayer == null) return null;
                    pMlt = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_multnames_table", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired);
                    pMlt.DisplayName = "Input MultNames Table";
                    pMlt.Category = "Parameters";
                    parameters.Add(pMlt);
                    #endregion //MULTNAMES
                    #region DISVARS
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref strDBtype);
                    if (apLayer == null) return null;
                    pMlt = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_disvars_table", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired);
                    pMlt.DisplayName = "Input DISVars Table";
                    // The disvars table is shown under its own dialog category, separate from the
                    // two multiplier tables.
                    pMlt.Category = "Discretization (DIS)";
                    parameters.Add(pMlt);
                    #endregion //DISVARS

                    #region Outputs
                    //0. outpath
                    IGPParameterEdit outpath = new GPParameterClass() as IGPParameterEdit;
                    // A file data type with an empty file value, marked as output, so the dialog
                    // asks for a path to write rather than an existing file.
                    outpath.DataType = new DEFileTypeClass() as IGPDataType;
                    outpath.Value = new DEFileClass() as IGPValue;
                    outpath.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    outpath.DisplayName = "Output MLT file";
                    outpath.Name = "out_mlt_file";
                    outpath.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(outpath);
                    #endregion

                    #region Exposed Parameters
                    //1. Additional Parameters
                    IGPValueTableType gpMLTValueType = new GPValueTableTypeClass();
                    // The comments parameter is a value table: the type describes its column and
                    // the table holds the rows the user enters.
                    IGPValueTable gpMLTValueTable = new GPValueTableClass();

                    //Adding field definitions for the table. 
                    IGPDataType gpLengthType = new GPStringTypeClass();
                    // Defines a single string column named Comments with a width of 100.
                    gpMLTValueType.AddDataType(gpLengthType, "Comments", 100, null);

                    //adding columns to the table. 
                    gpMLTValueTable.AddDataType(gpLengthType);

                    // Added last, at position 4, which is where Execute reads the comment text.
                    IGPParameterEdit CommentsParam = new GPParameterClass();
                    CommentsParam.DataType = (IGPDataType)gpMLTValueType;
                    CommentsParam.Value = (IGPValue)gpMLTValueTable;
                    CommentsParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    CommentsParam.DisplayName = "Comments";
                    CommentsParam.Name = "comments";
                    // Optional, so an empty comments table passes validation and Execute receives
                    // its text form.
                    CommentsParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    CommentsParam.Category = "Comments";
                    parameters.Add(CommentsParam);
                    #endregion

                    // Returns the five parameters only when all three configured layers were
                    // found.
                    return parameters;
                } catch (System.Exception) {
                    // Any failure while reading the environment or configuration gives null, the
                    // same result as a missing layer.
                    return null;
                }
            }
        }

        /// <summary>
        /// Builds parameters on first use, then applies the same configuration fallback as Execute
        /// so the dialog shows configured tables for blank or invalid inputs.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr) {

            // An exception anywhere here makes Validate return null instead of messages.
            try {
                // ParameterInfo is cached on the first call; later configuration changes are not
                // reloaded until a new instance.
                if (m_Parameters == null) {
                    // The first call also loads the configuration fields as a side effect of
                    // ParameterInfo.
                    m_Parameters = ParameterInfo;
                }
                // updateValues is passed through from the caller, and the fourth argument is true
                // here, whereas Execute passes false for both.
                IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                IGPParameter gpParam;
                IGPValue gpValue;
                string strGPTableType = "";
                ApLayer apLayer;

                bool changed = false;
                //in_multipliers
                IGPMessage errMsg = validateMessages.GetMessage(0);
                // Unlike Execute, no MaxSeverity check comes first; each table message is tested
                // directly and the flag is set only when one is refilled.
                if (errMsg.IsError()) {
                    gpParam = (IGPParameter)paramvalues.get_Element(0);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTIPLIERS", ref strGPTableType);
                    IGPValue gpFile = ApConfigGP.GPValueFromApLayer(strGPTableType, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // Packing into paramvalues makes the refilled table show up in the dialog as
                    // the parameter's value.
                    m_GPUtilities.PackGPValue(gpFile, gpParam);
                    changed = true;
                }
                //in_multnames
                errMsg = validateMessages.GetMessage(1);
                if (errMsg.IsError()) {
                    gpParam = (IGPParameter)paramvalues.get_Element(1);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref strGPTableType);
                    IGPValue gpFile = ApConfigGP.GPValueFromApLayer(strGPTableType, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpFile, gpParam);
                    changed = true;
                }
                //in_disvars
                errMsg = validateMessages.GetMessage(2);
                if (errMsg.IsError()) {
                    gpParam = (IGPParameter)paramvalues.get_Element(2);
                    gpValue = m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref strGPTableType);
                    IGPValue gpFile = ApConfigGP.GPValueFromApLayer(strGPTableType, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpFile, gpParam);
                    changed = true;
                }

                // The second validation runs only if at least one table parameter was refilled
                // above.
                if (changed) {
                    // Revalidates so returned messages reflect the refilled values rather than the
                    // original errors.
                    validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }


                esriGPMessageSeverity maxSeverity = validateMessages.MaxSeverity;
                // Callers receive the messages from the last validation pass, one for each
                // parameter.
                return validateMessages; //Return the warning and error messages

            } catch (System.Exception) {
                // An exception during validation gives the caller no messages at all.
                return null;
            }
        }
        #endregion
    }
}
