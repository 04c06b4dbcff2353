/*
 * Runs a geoprocessing tool that writes a MODFLOW name file from a name-file table. ParameterInfo
 * loads the project configuration into the shared fields m_apProgMgr, m_configNodeName,
 * m_ahProjName and m_ahdName, then defines three parameters: input table, output file and
 * comments. Validate and Execute read those fields, so ParameterInfo has to run first; Validate
 * triggers it when m_Parameters is still null. If the first parameter fails validation, both
 * methods substitute the configured NAMEFILE layer and validate again. Execute then checks the
 * four name-file fields against the configuration, deletes any old output, writes the file through
 * the worker and saves the configuration node.
 */
namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    #region Using directives
    using System;
    using System.Runtime.InteropServices;
    using ESRI.ArcGIS.esriSystem;
    using ESRI.ArcGIS.Geodatabase;
    using ESRI.ArcGIS.Geoprocessing;
    using ESRI.ArcGIS.Carto;
    using ESRI.ArcGIS.Geometry;
    using ESRI.ArcGIS.Geoprocessor;
    using ESRI.ArcGIS.DataSourcesFile;
    using ArcHydroGPTools = ESRI.APWR.ArcHydroGPTools;
    using System.Collections;
    using ArcHydroGW;

    using s = ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures;
    #endregion

    /// <summary>
    /// COM registration by this GUID and ProgId lets the function factory and geoprocessing
    /// framework create the tool.
    /// </summary>
    [Guid("381dad4f-1b7a-4541-9646-b053c1f91b16")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportNameFile")]
    public class ExportNameFile : IGPFunction
    {
        #region Member Variables
        /// <summary>
        /// Returned unchanged by MetadataFile.
        /// </summary>
        private string m_metadatafile = "ExportNameFile.xml";
        /// <summary>
        /// Parameter definitions cached from ParameterInfo on the first Validate call; Execute
        /// validates incoming values against this cache.
        /// </summary>
        private IArray m_Parameters = null;
        private IGPUtilities m_GPUtilities = null;
        private Geoprocessor m_gp = null;
        /// <summary>
        /// Configuration document path, taken from the ahgwdocument environment value or the
        /// default GW XML file; SaveNode2File writes back to it at the end of Execute.
        /// </summary>
        private string m_ahdName = null;
        private string m_ahProjName = null;
        /// <summary>
        /// Configuration manager created in ParameterInfo and passed by ref to every ApConfigGP
        /// lookup.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr = null;
        /// <summary>
        /// Node name returned by LoadXml, used for layer lookups and for saving the configuration.
        /// </summary>
        private string m_configNodeName = null;
        /// <summary>
        /// Returned by HelpContext together with the help file below.
        /// </summary>
        private int m_HelpContextID = 7350012;
        private string m_szHelpFile = "ArcHydroGW.chm";
        #endregion

        public ExportNameFile()
        {
            // The geoprocessor is used only to read the ahgwdocument and ahgwprojectname
            // environment values in ParameterInfo.
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
        }

        /// <summary>
        /// Forwards to the worker's export routine, marshalling the table, message and
        /// cancel-tracker objects as IUnknown. The four index arguments are field positions in the
        /// table, and a false result makes Execute report a write failure.
        /// </summary>
        static bool fnExportNameFile(string szFilename, string szComments, [MarshalAs(UnmanagedType.IUnknown)] 
            object a_NameFile,
            int idx_nf_filetype, int idx_nf_nunit, int idx_nf_fname, int idx_nf_use,
            [MarshalAs(UnmanagedType.IUnknown)] object a_Message, [MarshalAs(UnmanagedType.IUnknown)] object a_TrackCancel) =>
            AHGW_Worker.Worker.fnExportNameFile(szFilename, szComments, a_NameFile, idx_nf_filetype, idx_nf_nunit, idx_nf_fname, idx_nf_use, a_Message, a_TrackCancel);

        #region IGPFunction Members

        public UID DialogCLSID
        {
            // Returning null means the tool supplies no custom dialog.
            get { return null; }
        }

        public string DisplayName
        {
            get 
            {
                return "Export Name File"; 
            }
        }

        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                // Validation runs without updating values, and its first message describes the
                // input table parameter.
                IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                //has the validation failed?
                bool bValidateFail = false;
                if (validateMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    bValidateFail = true;

                IGPParameter pGPParam;
                IGPValue pGPValue;
                IGPMessage gpMessage;

                ApFramework9.ApLayer pApLayer = null;
                IGPValue pLayerGPValue = null;
                string layer_title = "";

                // Only message 0, which belongs to the table parameter, is checked. On an error,
                // that parameter is overwritten with the GP value of the configured NAMEFILE
                // layer, and validation is repeated.
                gpMessage = validateMessages.GetMessage(0);
                if (gpMessage.IsError())
                {
                    //get the parameter and value
                    pGPParam = (IGPParameter)paramvalues.get_Element(0);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                    pApLayer = ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                                            "NAMEFILE", ref layer_title);
                    pLayerGPValue = ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(layer_title, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pLayerGPValue, pGPParam);
                    bValidateFail = true;
                }

                //revalidate?
                if (bValidateFail)
                { validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr); }
                // The flag is reset so that only the result of the latest validation decides
                // whether to abort.
                bValidateFail = false;

                //check if the first parameter verified
                gpMessage = validateMessages.GetMessage(0);
                if (gpMessage.IsError())
                {
                    // Reaching this line means the table parameter still fails after the
                    // configured layer was substituted.
                    message.AddError(2, "in_namefile_table not defined properly");
                    bValidateFail = true;
                }
                if (bValidateFail)
                { return; }

                // Also returns the parameter's GP value in pLayerGPValue, which is later stored in
                // valTable under the NAMEFILE tag.
                ITable tgwfNameFile = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out pLayerGPValue);

                //get out_txtfile. We use DEFile because it has good GP properties
                pGPParam = (IGPParameter)paramvalues.get_Element(1);
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                // The DEFile value's text gives the output path that will be deleted and then
                // written.
                string sout_txtfile = pGPValue.GetAsText();

                //get the comments
                pGPParam = (IGPParameter)paramvalues.get_Element(2);
                // The comments value table has one string column, and its text form is passed to
                // the worker as is.
                string  comments = pGPParam.Value.GetAsText();

                // Maps each layer tag to its GP value, so GetApLayersByGPValueCollection can
                // resolve the NAMEFILE layer against the table the user supplied.
                Hashtable valTable = new Hashtable();
                ApFramework9.ApLayers apLayers = new ApFramework9.ApLayersClass();
                ApFramework9.ApFields apFields;
                ApFramework9.ApField apField;
                string fieldname = "";

                // Builds an input layer description tagged NAMEFILE with FILETYPE, NUNIT, FNAME
                // and USE, each marked MustExist = 1. Each field name is passed by ref as its key,
                // so fieldname is reassigned before every Add.
                pApLayer = new ApFramework9.ApLayerClass();
                pApLayer.TagName = "NAMEFILE";
                pApLayer.ForInput = true;
                apFields = pApLayer.Fields;
                fieldname = "FILETYPE";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = fieldname;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref fieldname);
                fieldname = "NUNIT";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = fieldname;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref fieldname);
                fieldname = "FNAME";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = fieldname;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref fieldname);
                fieldname = "USE";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = fieldname;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref fieldname);

                // The layer tag doubles as the collection key and as the valTable key.
                fieldname = pApLayer.TagName;
                apLayers.Add(ref pApLayer, ref fieldname);
                valTable.Add(pApLayer.TagName, pLayerGPValue);

                string error_message = "";
                ArcHydroGPTools.ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, valTable,
                                        ref error_message);

                // A non-empty error message stops the tool before the output file is touched.
                if (error_message.Length > 0)
                {
                    message.AddError(2, error_message);
                    return;
                }

                // Any existing output is removed first; a false result stops the tool before field
                // lookup or writing.
                if (!ExportUtils.DeleteExistingTextFile(envMgr, sout_txtfile, message))
                    return;

                int idx_nf_filetype, idx_nf_nunit, idx_nf_fname, idx_nf_use;
                // Each index is the position of a configured field in the table, and -1 marks a
                // field that was not found.
                s.GetNameFileFieldIdx(apLayers, tgwfNameFile, out idx_nf_filetype, out idx_nf_nunit,
                    out idx_nf_fname, out idx_nf_use);

                // All four fields are required, so one missing index is enough to abort.
                if (idx_nf_filetype == -1 || idx_nf_nunit == -1 || idx_nf_fname == -1 || idx_nf_use == -1)
                {
                    message.AddError(2, "Could not find NameFile table fields.");
                    return;
                }

                // Message and trackcancel are passed through, so the worker can report progress
                // and respond to cancellation.
                if (!fnExportNameFile(sout_txtfile, comments, tgwfNameFile,
                    idx_nf_filetype, idx_nf_nunit, idx_nf_fname, idx_nf_use,
                    message, trackcancel))
                {
                    message.AddError(2, "Could not write NameFile file.");
                    return;
                }

                // The configuration node is saved back to the document only after the export
                // succeeds.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);

            }
            catch (Exception ex)
            {
                // Any exception becomes a single error message and is not rethrown, so the tool
                // just ends.
                message.AddError(2, ex.Message);
            }
        }

        public IName FullName
        {
            get
            {
                IGPFunctionFactory functionFactory = new GPFactory.AHFunctionFactory();
                // The name object is looked up under the same string that Name returns.
                return (IName)functionFactory.GetFunctionName("ExportNameFile");
            }
        }

        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        public int HelpContext
        {
            get 
            { return m_HelpContextID; }
        }

        public string HelpFile
        {
            get 
            { return m_szHelpFile; }
        }

        public bool IsLicensed()
        {
            // No license check is done; the tool always reports itself as licensed.
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return "ExportNameFile"; }
        }
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    // An empty or missing document setting falls back to the default configuration
                    // file, and a missing project name becomes an empty string.
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    if (m_ahdName == null || m_ahdName.Length == 0)
                    { m_ahdName = GWConfig.GWConfig.GWXMlFile(); }
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    { m_ahProjName = ""; }
                    // Each read of this property creates a new manager and reloads the XML,
                    // replacing the shared state that Validate and Execute use.
                    m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    IArray   parameters = new ArrayClass();
                    IGPParameterEdit parameter;

                    //gw layer
                    string layer_title = "";
                    ApFramework9.ApLayer pApLayer = ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr,
                                                        m_configNodeName, m_ahProjName, "NAMEFILE", ref layer_title);
                    // Without a NAMEFILE layer in the configuration, the property returns null and
                    // the tool has no parameters.
                    if (pApLayer == null)
                        return null;

                    // The required input table parameter is derived from the configured layer,
                    // which also gives it a default value.
                    parameter = ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer(
                        "", pApLayer, "in_namefile_table",
                        esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    parameter.DisplayName = "Input NameFile Table";
                    parameter.Category = "Global Settings / Name File";
                    parameters.Add(parameter);

                    //
                    // output name file
                    // 
                    parameter = new GPParameterClass
                    {
                        DataType = new DEFileTypeClass(),
                        Value = new DEFileClass(),
                        Direction = (esriGPParameterDirection)ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput,
                        DisplayName = "Output MODFLOW Name file",
                        Name = "out_name_file",
                        ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    };
                    parameters.Add(parameter);



                    // Optional comments are stored as a value table with a single string column
                    // labelled Comments.
                    IGPValueTableType pGPValueTableType = new GPValueTableTypeClass();
                    IGPValueTable pGPValueTable = new GPValueTableClass();
                    IGPDataType stringType = new GPStringTypeClass();
                    pGPValueTableType.AddDataType(stringType, "Comments", 100, null);
                    pGPValueTable.AddDataType(stringType);
                    parameter = new GPParameterClass
                    {
                        DataType = (IGPDataType)pGPValueTableType,
                        Value = (IGPValue)pGPValueTable,
                        Direction = (esriGPParameterDirection)ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput,
                        DisplayName = "Comments",
                        Name = "comments",
                        ParameterType = (esriGPParameterType)esriGPParameterType.esriGPParameterTypeOptional,
                        Category = "Comments"
                    };
                    parameters.Add(parameter);


                    return parameters;

                }
                catch (Exception ex)
                { return null; }
            }
        }

        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            IGPMessages validateMessages;

            try
            {
                // The parameter definitions are loaded lazily on the first validation, which also
                // initialises the configuration fields.
                if (m_Parameters == null)
                    m_Parameters = this.ParameterInfo;

    	        // Unlike Execute, this call passes updateValues through from the caller.
    	        validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

		        IGPParameter pGPParam;
                IGPValue pGPValue;
                IGPMessage gpMessage;

                ApFramework9.ApLayer pApLayer = null;
                IGPValue pLayerGPValue = null;
                string layer_title = "";

                bool bValidateFail = false;

                gpMessage = validateMessages.GetMessage(0);
                // The same fallback as in Execute: an invalid table parameter is replaced with the
                // configured NAMEFILE layer and validated again.
                if (gpMessage.IsError())
                {

                    //get the parameter and value
                    pGPParam = (IGPParameter)paramvalues.get_Element(0);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPParam);
                    pApLayer = ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                                                                            "NAMEFILE", ref layer_title);
                    pLayerGPValue = ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(layer_title, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pLayerGPValue, pGPParam);
                    bValidateFail = true;
                }

                if (bValidateFail)
                { validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr); }

                esriGPMessageSeverity esriMaxSeverity = validateMessages.MaxSeverity;

            }
            catch (Exception ex)
            {
                // Any exception during validation makes this method return null instead of
                // messages.
                validateMessages = null;
            }
            return validateMessages;

        }

        #endregion
    }
}
