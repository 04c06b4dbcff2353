/*
 * An ArcGIS geoprocessing tool that writes a MODFLOW Output Control text file from two tables: a
 * variables table tagged OCVARS and a per-time-step table tagged OCTS. Reading ParameterInfo loads
 * the project configuration document into m_apProgMgr and builds four parameters: the two tables
 * (defaults come from the configured layers), the output file and optional comments. Validate and
 * Execute depend on that loaded state. When either table parameter fails validation, both methods
 * substitute the configured layer and validate again. Execute then maps each required field tag to
 * a column index and hands the tables and indexes to the native worker. Only after a successful
 * write does it save the configuration node back to its file.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geodatabase;

using ArcHydroGW.Utilities;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

using ApFramework9;
using ESRI.APWR.ArcHydroGPTools;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    /// <summary>
    /// The fixed GUID and ProgId keep the COM registration stable, and ClassInterfaceType.None
    /// exposes the object to COM only through the interfaces it implements, here IGPFunction.
    /// </summary>
    [Guid("3433d527-ead2-457e-8828-a3e0ab2c7921")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportOutputControl")]
    public class ExportOutputControl : IGPFunction
    {
        /// <summary>
        /// Returned unchanged by MetadataFile; the parameter help and metadata are read from this
        /// file name.
        /// </summary>
        string m_metadatafile = "ExportOutputControl.xml";
        /// <summary>
        /// Returned by HelpContext; it selects the topic inside the help file named below.
        /// </summary>
        private int m_HelpContextID = 7350013;
        private string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Cached parameter definitions, filled lazily by Validate from ParameterInfo. Execute
        /// reads it but never fills it, so it relies on an earlier Validate call having set it.
        /// </summary>
        private IArray m_Parameters;
        private IGPUtilities m_GPUtilities;
        /// <summary>
        /// Used only inside ParameterInfo, to read the ahgwdocument and ahgwprojectname environment
        /// values.
        /// </summary>
        private Geoprocessor m_gp;

        /// <summary>
        /// Path of the configuration document, passed by ref both to LoadXml and to SaveNode2File
        /// at the end of a successful Execute.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name used with the configuration node to look up layers by tag; it becomes the
        /// empty string when the environment value is missing.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Configuration manager rebuilt on every read of ParameterInfo. Validate and Execute use
        /// whichever instance was loaded most recently.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml. Every layer lookup and the final save are scoped to this
        /// node.
        /// </summary>
        private string m_configNodeName;

        /// <summary>
        /// Forwards to the native worker. Each table travels as a raw COM IUnknown together with
        /// the column index of every field the worker reads, and the message and cancel objects
        /// travel the same way. A false return makes Execute report a write failure.
        /// </summary>
        private static bool fnExportOutputControl(string szFilename, string szComments,
                                                         [MarshalAs(UnmanagedType.IUnknown)] object a_OCVars,
                                                         int idx_ocv_ihedfm, int idx_ocv_iddnfm,
                                                         int idx_ocv_ihedun, int idx_ocv_iddnun,
                                                         int idx_ocv_ibdopt, int idx_ocv_iauxsv,
                                                         [MarshalAs(UnmanagedType.IUnknown)] object a_OCTS,
                                                         int idx_oct_spid, int idx_oct_tsnum,
                                                         int idx_oct_ihddfl, int idx_oct_ibudfl,
                                                         int idx_oct_icbcfl, int idx_oct_hdpr,
                                                         int idx_oct_ddpr, int idx_oct_hdsv,
                                                         int idx_oct_ddsv,
                                                         [MarshalAs(UnmanagedType.IUnknown)] object a_Message,
                                                         [MarshalAs(UnmanagedType.IUnknown)] object a_TrackCancel) =>
            AHGW_Worker.Worker.fnExportOutputControl(szFilename, szComments, a_OCVars, idx_ocv_ihedfm, idx_ocv_iddnfm, idx_ocv_ihedun, idx_ocv_iddnun, idx_ocv_ibdopt, idx_ocv_iauxsv, a_OCTS, idx_oct_spid, idx_oct_tsnum, idx_oct_ihddfl, idx_oct_ibudfl, idx_oct_icbcfl, idx_oct_hdpr, idx_oct_ddpr, idx_oct_hdsv, idx_oct_ddsv, a_Message, a_TrackCancel);


        /// <summary>
        /// Both helpers are created once per tool instance and reused by every property and method
        /// below.
        /// </summary>
        public ExportOutputControl()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
        }

        #region IGPFunction Members

        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            // Returning null leaves the tool with the standard geoprocessing dialog rather than a
            // custom one.
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Export Output Control"; }
        }

        /// <summary>
        /// Runs in fixed stages: validate and repair the table parameters, read the remaining
        /// values, declare the required fields per tag, resolve them to column indexes, clear the
        /// old output file, write, then save the configuration. Each failure adds an error with
        /// code 2 and returns early.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                // Both flags are false here, unlike the call in Validate, whose last two arguments
                // are passed as updateValues and true.
                IGPMessages validMsgs = m_GPUtilities.InternalValidate(this.m_Parameters, paramvalues, false, false, envMgr);

                bool isMsgsErrorOccured = false;
                // Any error at all forces one revalidation after the repairs below, even when the
                // error belongs to a parameter other than the two tables.
                if (validMsgs.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    isMsgsErrorOccured = true;
                }

                //fetch ocvars param
                IGPMessage comMsg = validMsgs.GetMessage(0);
                // Message 0 belongs to parameter 0, the OCVARS table. When that parameter is
                // invalid, its value is replaced with the layer configured for the OCVARS tag
                // before anything else runs.
                if (comMsg.IsError())
                {
                    IGPParameter pGPParam = (IGPParameter)paramvalues.get_Element(0);
                    IGPValue pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);

                    //get layer
                    string szRelPath = "";
                    // GetApLayer fills szRelPath, which GPValueFromApLayer then uses to build the
                    // replacement value.
                    ApLayer pTagApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OCVARS", ref szRelPath);
                    //convert layer to temp gpvalue
                    IGPValue pTagGPValue = ApConfigGP.GPValueFromApLayer(szRelPath, pTagApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);  //param input is for connecting to ap param with same name
                    //put in message in param
                    m_GPUtilities.PackGPValue(pTagGPValue, pGPParam);

                    // Ensures the repaired value is revalidated below, even if the initial
                    // severity check missed it.
                    isMsgsErrorOccured = true;
                }
                //fetch octs param
                comMsg = validMsgs.GetMessage(1);
                // Same repair as for parameter 0, applied to parameter 1 with the OCTS tag.
                if (comMsg.IsError())
                {
                    IGPParameter pGPParam = (IGPParameter)paramvalues.get_Element(1);
                    IGPValue pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);

                    //get layers
                    string szRelPath = "";
                    ApLayer pTagApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OCTS", ref szRelPath);
                    IGPValue pTagGPValue = ApConfigGP.GPValueFromApLayer(szRelPath, pTagApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pTagGPValue, pGPParam);

                    isMsgsErrorOccured = true;
                }
                // A single revalidation covers both repairs, so the messages read below reflect
                // the substituted values.
                if (isMsgsErrorOccured)
                    validMsgs = m_GPUtilities.InternalValidate(this.m_Parameters, paramvalues, false, false, envMgr);

                // The flag is reset so that only errors still present after the repair stop the
                // run.
                isMsgsErrorOccured = false;
                IGPMessage comMsg1 = validMsgs.GetMessage(0);
                if (comMsg1.IsError())
                {
                    message.AddError(2, "in_ocvars_table not defined properly");
                    isMsgsErrorOccured = true;
                }

                comMsg1 = validMsgs.GetMessage(1);
                if (comMsg1.IsError())
                {
                    message.AddError(2, "in_octs_table not defined properly");
                    isMsgsErrorOccured = true;
                }

                // Stops before any table is opened if either table is still invalid after the
                // configured defaults were tried.
                if (isMsgsErrorOccured)
                    return;

                //Ap: Ap layer params and targets:
                /*
                 IGPGeometryLayers with the following tagnames and target tables
                    OCVARS: IGPParameter indx 0 in_ocvars_table
                    OCTS: IGPParameter indx 1 in_octs_table
                Node: You need to change XML md.property_table_defintions node to match
                    these names and tables
                 
                 */
                ITable pInTable0;
                IGPValue pGPVal0;
                // Opens the table behind parameter 0 and also returns its GP value. That value is
                // later keyed by tag in htGPValues so the configuration can be matched to the
                // chosen dataset.
                pInTable0 = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out pGPVal0);
                ITable pInTable1;
                IGPValue pGPVal1;
                pInTable1 = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out pGPVal1);


                //Get param value
                IGPParameter pGPParam2 = (IGPParameter)paramvalues.get_Element(2);
                IGPValue pGPValue2 = m_GPUtilities.UnpackGPValue(pGPParam2);
                // Destination path of the text file. It is deleted below if it already exists.
                string szFilename = pGPValue2.GetAsText();

                //get param
                IGPParameter pGPParam3 = (IGPParameter)paramvalues.get_Element(3);
                // Comments come from a value table parameter and are read as its text form. An
                // omitted optional parameter still yields whatever text its empty value gives.
                string szComments = pGPParam3.Value.GetAsText();



                //Ap*******************
                //create an ap layers
                Hashtable htGPValues = new Hashtable(2);
                // Keyed by tag name. It holds the two layer descriptions, each listing the field
                // tags the export needs.
                ApLayers pApLayers = new ApLayers();
                //add OCVARS ap layer
                ApLayer pApLayer;
                ApFields pApFlds;
                ApField pApFld;
                string szTagName = "";

                // OCVARS describes the single set of output control variables. All six fields are
                // marked as required.
                pApLayer = new ApLayer();
                pApLayer.TagName = "OCVARS";  //Standard output control variables table
                pApLayer.ForInput = true;

                pApFlds = pApLayer.Fields;
                szTagName = "IHEDFM";  //@IHEDFM
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                // MustExist = 1 marks each field as required. Together with the index checks
                // further down, a missing column stops the export instead of being skipped.
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);


                szTagName = "IDDNFM";  //@IDDNFM
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);


                szTagName = "IHEDUN";  //@IHEDUN
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);

                szTagName = "IDDNUN";  //@IDDNUN
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);

                szTagName = "IBDOPT";  //@IBDOPT
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);

                szTagName = "IAUXSV";   //@IAUXSV
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);


                //Feature environment cach setting
                szTagName = pApLayer.TagName;
                // The layer and its GP value are stored under the same tag, so
                // GetApLayersByGPValueCollection can pair each layer description with the table
                // the user chose.
                pApLayers.Add(pApLayer, szTagName);
                htGPValues.Add(pApLayer.TagName, pGPVal0);


                //add OCTS ap layer
                pApLayer = new ApLayer();
                // OCTS holds one row per stress period and time step, identified by SPID and
                // TSNUM, plus the seven per-step flag fields added below.
                pApLayer.TagName = "OCTS";  //Standard output control table step
                pApLayer.ForInput = true;

                pApFlds = pApLayer.Fields;
                szTagName = "SPID";
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);
                //OcTable Fields
                szTagName = "TSNUM";
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);

                szTagName = "IHDDFL";
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);

                szTagName = "IBUDFL";
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);

                szTagName = "ICBCFL";
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);

                szTagName = "HDPR";
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);

                szTagName = "DDPR";
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);

                szTagName = "HDSV";
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);

                szTagName = "DDSV";
                pApFld = new ApField();
                pApFld.TagName = szTagName;
                pApFld.MustExist = 1;
                pApFlds.Add(pApFld, szTagName);

                //Feature environment cach setting
                szTagName = pApLayer.TagName;
                pApLayers.Add(pApLayer, szTagName);
                htGPValues.Add(pApLayer.TagName, pGPVal1);


                //wanted fields is set.  Now associate Ap with GPValue
                string pMsg = "";
                // Resolves every declared field tag against the chosen tables and the
                // configuration node. Any problem is reported as text in pMsg, and a non-empty
                // pMsg is treated as failure.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, htGPValues, ref pMsg);
                if (pMsg.Length > 0)
                {
                    message.AddError(2, pMsg);
                    return;
                }


                //check to see if file exists and then delete file if it does.
                //if not give error message.  This also allows the system to report error
                if (!ExportUtils.DeleteExistingTextFile(envMgr, szFilename, message))
                    return;

                //Get indexes from collections
                int idx_ocv_ihedfm, idx_ocv_iddnfm, idx_ocv_ihedun, idx_ocv_iddnun, idx_ocv_ibdopt, idx_ocv_iauxsv;
                // Each index is a column position in its table. A value of -1 means the tag could
                // not be matched to a field, and the checks below reject that before the worker is
                // called.
                int idx_oct_spid, idx_oct_tsnum, idx_oct_ihddfl, idx_oct_ibudfl, idx_oct_icbcfl;
                int idx_oct_hdpr, idx_oct_ddpr, idx_oct_hdsv, idx_oct_ddsv;


                //get Ocvars indexes for field
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetOCVarsFieldIdx(pApLayers, pInTable0, out idx_ocv_ihedfm,
                                                                                               out idx_ocv_iddnfm, out idx_ocv_ihedun,
                                                                                               out idx_ocv_iddnun, out idx_ocv_ibdopt,
                                                                                               out idx_ocv_iauxsv);
                //verify ocvars indexes
                if ((idx_ocv_ihedfm == -1) || (idx_ocv_iddnfm == -1) || (idx_ocv_ihedun == -1) ||
                   (idx_ocv_iddnun == -1) || (idx_ocv_ibdopt == -1) || (idx_ocv_iauxsv == -1))
                {
                    // One error covers all six fields, so the message does not say which field was
                    // missing.
                    message.AddError(2, "Could not find OCVars table fields.");
                    return;
                }

                //get OCTS indexes for fields
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetOCTSFieldIdx(pApLayers, pInTable1, out idx_oct_spid, out idx_oct_tsnum,
                                                                                             out idx_oct_ihddfl, out idx_oct_ibudfl, out idx_oct_icbcfl,
                                                                                             out idx_oct_hdpr, out idx_oct_ddpr, out idx_oct_hdsv, out idx_oct_ddsv);
                // Same check for the nine OCTS indexes. All of them must resolve before writing.
                if ((idx_oct_spid == -1) || (idx_oct_tsnum == -1) || (idx_oct_ihddfl == -1) ||
                    (idx_oct_ibudfl == -1) || (idx_oct_icbcfl == -1) || (idx_oct_hdpr == -1) ||
                    (idx_oct_ddpr == -1) || (idx_oct_hdsv == -1) || (idx_oct_ddsv == -1))
                {
                    message.AddError(2, "Could not find OCTS table fields.");
                    return;
                }

                // Arguments are positional and every index is an int, so their order must match
                // the wrapper's parameter list exactly. A swapped pair would still compile but
                // would read the wrong column. The configuration is saved only after this call
                // returns true.
                if (!fnExportOutputControl(szFilename, szComments, pInTable0, idx_ocv_ihedfm, idx_ocv_iddnfm,
                              idx_ocv_ihedun, idx_ocv_iddnun, idx_ocv_ibdopt, idx_ocv_iauxsv, pInTable1,
                              idx_oct_spid, idx_oct_tsnum, idx_oct_ihddfl, idx_oct_ibudfl, idx_oct_icbcfl,
                              idx_oct_hdpr, idx_oct_ddpr, idx_oct_hdsv, idx_oct_ddsv, message, trackcancel))
                {
                    // At this point an existing output file has already been deleted, so a failed
                    // write leaves no file at the target path.
                    message.AddError(2, "Could not write Output Control file.");
                    return;
                }



                //Ap*************************
                //save modified ap mgr
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception ex)
            {
                // Any exception in the stages above, including configuration lookups and COM
                // calls, is reported as one error with the exception text. The configuration is
                // then not saved.
                message.AddError(2, ex.Message);
            }
        }

        /// <summary>
        /// The name is built through the tool factory using the same string that Name returns, so
        /// the factory and this class must agree on it.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName("ExportOutputControl");
            }
        }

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

        public string Name
        {
            get { return "ExportOutputControl"; }
        }

        /// <summary>
        /// Reading this property has side effects. It resets the document and project names from
        /// the environment and reloads the configuration manager. The table parameters, the output
        /// file and the comments are then built in that order, which matches the indexes 0 to 3
        /// used by Validate and Execute.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    //Ap read ApMan node (e.g. GW document node) and assign variables
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    // Environment values come back as objects. A missing or empty value is handled
                    // just below.
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

                    //Ap set defaults if invalid
                    if ((m_ahdName == null) || (m_ahdName.Length == 0))
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    // An empty project name is still passed to the layer lookups; only null is
                    // replaced.
                    if ((m_ahProjName == null) || (m_ahProjName.Length == 0))
                        m_ahProjName = "";

                    m_apProgMgr = new ApProgWorkMgrClass();
                    // LoadXml may update m_ahdName through the ref argument and returns the node
                    // name that all later lookups use.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    IArray paramArray = new ArrayClass();

                    IGPParameterEdit DisplayName_Out_Filename;

                    //get layer
                    string szRelPath = "";
                    ApLayer pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OCVARS", ref szRelPath);
                    // Without a configured OCVARS layer the property returns null, so the tool
                    // ends up with no parameters at all.
                    if (pApLayer == null)
                        return null;
                    //convert layer to gpvalue
                    DisplayName_Out_Filename = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_ocvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    // GetGPParameterFromApLayer fixes the internal name in_ocvars_table, and the
                    // error text in Execute refers to that name.
                    DisplayName_Out_Filename.DisplayName = "Input OCVars Table";
                    DisplayName_Out_Filename.Category = "Output Control";
                    paramArray.Add(DisplayName_Out_Filename);


                    //-----------------------------------------------------------------------
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OCTS", ref szRelPath);
                    // The OCTS layer is required in the same way. A missing entry here also
                    // discards the parameter already built.
                    if (pApLayer == null)
                        return null;
                    DisplayName_Out_Filename = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_octs_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                                                                                    esriGPParameterType.esriGPParameterTypeRequired);
                    DisplayName_Out_Filename.DisplayName = "Input OCTS Table";
                    DisplayName_Out_Filename.Category = "Output Control";
                    paramArray.Add(DisplayName_Out_Filename);

                    //Output file
                    IGPParameterEdit3 pParamEdit3_Out;
                    // A file data type with an empty file value; the user-chosen path becomes
                    // parameter 2, which Execute reads with GetAsText.
                    pParamEdit3_Out = new GPParameterClass();
                    pParamEdit3_Out.DataType = (IGPDataType)new DEFileTypeClass();
                    pParamEdit3_Out.Value = (IGPValue)new DEFileClass();
                    // Declared as an output so the framework treats the path as a file to be
                    // created. Execute clears any existing file itself before writing.
                    pParamEdit3_Out.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pParamEdit3_Out.DisplayName = "Output MODFLOW Output Control file";
                    pParamEdit3_Out.Name = "out_outputcontrol_file";
                    pParamEdit3_Out.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    paramArray.Add(pParamEdit3_Out);

                    //Parameter comments
                    ESRI.ArcGIS.Geoprocessing.IGPValueTableType valTableTypeProp = new GPValueTableTypeClass();
                    // Comments are a value table with a single string column labelled Comments.
                    // Execute reads the whole table back as one text value.
                    IGPValueTable valTable = new GPValueTableClass();

                    IGPParameterEdit3 comParam = new GPParameterClass();
                    ESRI.ArcGIS.Geodatabase.IGPDataType gpType = new GPStringTypeClass();

                    valTableTypeProp.AddDataType(gpType, "Comments", 100, null);
                    valTable.AddDataType(gpType);

                    comParam.DataType = (IGPDataType)valTableTypeProp;
                    comParam.Value = (IGPValue)valTable;
                    comParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    comParam.DisplayName = "Comments";
                    comParam.Name = "comments";
                    // Optional, so validation passes without comments, and Execute passes along
                    // whatever text the empty table gives.
                    comParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    comParam.Category = "Comments";
                    paramArray.Add(comParam);

                    return paramArray;
                }
                catch (Exception ex)
                {
                    // Any failure while building the parameters yields null rather than a partial
                    // list.
                    return null;
                }
            }
        }

        /// <summary>
        /// Builds the parameter definitions on first use, validates, and applies the same table
        /// repair as Execute. The framework's updateValues flag is passed through to both
        /// validation calls.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            try
            {
                if (m_Parameters == null)
                    m_Parameters = this.ParameterInfo;

                // The fourth argument is true here, while Execute passes false.
                IGPMessages validateMsgs = m_GPUtilities.InternalValidate(this.m_Parameters, paramvalues, updateValues, true, envMgr);
                bool isParamReset = false;

                //fetch ocvars param
                IGPMessage comMsg = validateMsgs.GetMessage(0);
                if (comMsg.IsError())
                {
                    IGPParameter pGPParam = (IGPParameter)paramvalues.get_Element(0);
                    // Only called on the parameter itself; the unpacked value is not kept.
                    m_GPUtilities.UnpackGPValue(pGPParam);

                    //get layer
                    string szRelPath = "";
                    ApLayer pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OCVARS", ref szRelPath);
                    //convert layer to temp gpvalue
                    IGPValue pGPValue2 = ApConfigGP.GPValueFromApLayer(szRelPath, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);   //param input is for connecting to ap param with same name
                    //put in message in param
                    m_GPUtilities.PackGPValue(pGPValue2, pGPParam);
                    // Set by either repair, so the single revalidation below covers both.
                    isParamReset = true;
                }

                //fetch octs param
                comMsg = validateMsgs.GetMessage(1);
                if (comMsg.IsError())
                {
                    IGPParameter pGPParam = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(pGPParam);

                    //get layers
                    string szRelPath = "";
                    ApLayer pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OCTS", ref szRelPath);
                    IGPValue pGPValue2 = ApConfigGP.GPValueFromApLayer(szRelPath, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue2, pGPParam);
                    isParamReset = true;
                }



                //revalidate after all paramters are reset
                if (isParamReset)
                    validateMsgs = m_GPUtilities.InternalValidate(this.m_Parameters, paramvalues, updateValues, true, envMgr);

                // These are the messages after any repair. A caller sees the configured defaults
                // in the parameter values, not the user's invalid entries.
                return validateMsgs;
            }
            catch (Exception ex)
            {
                // An exception returns null instead of a message set.
                return null;
            }
        }
        #endregion
    }
}
