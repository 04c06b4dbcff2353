/*
 * Runs as a geoprocessing tool that writes a PES table out to a package text file. ParameterInfo
 * reads the config document and project name from the geoprocessor environment, loads that XML
 * into an ApProgWorkMgr and builds three parameters: the input table, the output file and an
 * optional comments value table. Validate stores those parameters on its first call. When the
 * table parameter fails validation, Validate fills it from the "PES" layer in the config. Execute
 * repeats that fill, checks that the table has all nineteen required fields, passes their
 * positions to the worker that writes the file, and then saves the config node back to the
 * document. Execute reads the manager, node name and parameter array that ParameterInfo and
 * Validate store, so they must run before it.
 */
namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
    using System;
    using System.Runtime.InteropServices;
    using ESRI.ArcGIS.esriSystem;
    using ESRI.ArcGIS.Geoprocessing;
    using ESRI.ArcGIS.Geoprocessor;
    using ESRI.ArcGIS.Geodatabase;
    using ApFramework9;
    using System.Collections;
    using ESRI.ArcGIS.Controls;
    using ArcHydroGW.Utilities;
    using ArcHydroGW.GPFactory;
    using ESRI.ArcGIS.DataSourcesFile;
    using ESRI.ArcGIS.ADF;
    using ArcHydroGW.ModflowAnalyst.GPtoolkit;
    using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;


    /// <summary>
    /// COM-visible geoprocessing function: the Guid and ProgId identify it once registered, and
    /// ClassInterfaceType.None means callers reach it only through the IGPFunction interface it
    /// implements.
    /// </summary>
    [Guid("d227ea7f-a413-4ab6-86d0-e98a19a0353b")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackagePES")]
    public class ExportPackagePES : IGPFunction
    {
        /// <summary>
        /// Parameter definitions from ParameterInfo. Validate fills this when it is null, and
        /// Execute reuses it for InternalValidate, so it stays null until Validate has run.
        /// </summary>
        IArray m_Parameters = null;
        IGPUtilities m_GPUtilities = null;
        /// <summary>
        /// Used only to read the ahgwdocument and ahgwprojectname environment values in
        /// ParameterInfo.
        /// </summary>
        Geoprocessor m_gp;
        /// <summary>
        /// Path of the config XML document. It comes from the environment, or from
        /// GWConfig.GWXMlFile when the environment value is null or empty, and Execute passes it to
        /// SaveNode2File after a successful export.
        /// </summary>
        string m_ahdName;
        /// <summary>
        /// Project name passed to every config lookup; set to an empty string when the environment
        /// gives null or empty.
        /// </summary>
        string m_ahProjName;
        /// <summary>
        /// Holds the loaded config XML. ParameterInfo creates it and it is passed by ref to the
        /// ApConfigGP lookups, so Validate and Execute depend on ParameterInfo having run.
        /// </summary>
        ApFramework9.ApProgWorkMgr m_apProgMgr = null;
        /// <summary>
        /// Node name returned by LoadXml; it selects the config section used by the layer lookups
        /// and by the save at the end of Execute.
        /// </summary>
        string m_configNodeName;

        /// <summary>
        /// Forwards every argument unchanged to AHGW_Worker.Worker.fnExportPackagePES. Execute
        /// passes the output package path as szFilename, the comments text, the PES table and the
        /// nineteen field positions from GetPESFieldIdx; the table, message list and cancel tracker
        /// are marshalled as IUnknown objects. A false result makes Execute report that the file
        /// could not be written.
        /// </summary>
        static Boolean fnExportPackagePES(
          string szFilename, //status file
          string szComments, //package comments
          [MarshalAs(UnmanagedType.IUnknown)] object /*ITable*/ a_PES,
          int idx_maxiter,
          int idx_maxchange,
          int idx_tol,
          int idx_sosc,
          int idx_ibeflg,
          int idx_iycflg,
          int idx_iostar,
          int idx_nopt,
          int idx_nfit,
          int idx_sosr,
          int idx_rmar,
          int idx_rmarm,
          int idx_iap,
          int idx_iprcov,
          int idx_iprint,
          int idx_lprint,
          int idx_csa,
          int idx_fconv,
          int idx_lastx,
          [MarshalAs(UnmanagedType.IUnknown)] object /*IGPMessages*/ a_Message,
          [MarshalAs(UnmanagedType.IUnknown)] object/*ITrackCancel*/ a_TrackCancel
          ) =>
            AHGW_Worker.Worker.fnExportPackagePES(szFilename, szComments, a_PES, idx_maxiter, idx_maxchange, idx_tol, idx_sosc, idx_ibeflg, idx_iycflg, idx_iostar, idx_nopt, idx_nfit, idx_sosr, idx_rmar, idx_rmarm, idx_iap, idx_iprcov, idx_iprint, idx_lprint, idx_csa, idx_fconv, idx_lastx, a_Message, a_TrackCancel);

        /// <summary>
        /// Returned as they are by the MetadataFile, HelpContext and HelpFile properties.
        /// </summary>
        string m_metadatafile = "ExportPackagePES.xml";
        int m_HelpContextID = 7350020;
        string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Only creates the utilities and geoprocessor; the config is not loaded until
        /// ParameterInfo is read.
        /// </summary>
        public ExportPackagePES()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();

        }

        #region IGPFunction Members

        public UID DialogCLSID
        {
            get
            {
                return null;
            }
        }

        public string DisplayName
        {
            get
            {
                return "Export Package PES";
            }
        }

        /// <summary>
        /// Works in a fixed order: repair and revalidate the table parameter, read the three
        /// parameter values, check the PES layer against the config, delete any existing output
        /// file, resolve field positions, write the file, then save the config node. A failing step
        /// adds an error with code 2 and returns, so no later step runs, and the config is saved
        /// only after a successful write.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                //
                //*** note: geoprocessing validation is overridden
                //
                IGPMessages pValidationMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                // This first flag only decides whether validation runs again below; any parameter
                // with an error sets it.
                bool bInvalidParameters = false;

                if (pValidationMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    bInvalidParameters = true;


                //
                IGPParameter pGPEditValue;
                IGPValue pGPValue;
                IGPMessage pGPMessage;
                ApLayer pApLayer;
                // Message 0 is the one the code treats as belonging to the input table. If it is
                // an error, the table value is replaced with the one the config holds for the
                // "PES" layer, the same repair Validate makes.
                pGPMessage = pValidationMessages.GetMessage(0);
                if (pGPMessage.IsError())
                {
                    pGPEditValue = (IGPParameter)paramvalues.get_Element(0);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPEditValue);
                    string valueAsText = "";
                    pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PES", ref valueAsText);
                    pGPValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(valueAsText, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pGPEditValue);
                    //
                    bInvalidParameters = true;
                }
                // reupdate validation messages
                if (bInvalidParameters == true)
                {
                    // Runs validation again so the check below sees the state after the table
                    // value was replaced.
                    pValidationMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                // The flag is cleared here, so from now on only the table parameter's message 0
                // decides whether Execute stops at this point.
                bInvalidParameters = false;
                pGPMessage = pValidationMessages.GetMessage(0);
                if (pGPMessage.IsError())
                {
                    message.AddError(2, "in_pes_table not defined properly");
                    bInvalidParameters = true;
                }

                if (bInvalidParameters == true)
                {
                    return;
                }


                //get our user values
                ITable pTable;
                IGPValue pVTValue;
                // Parameter 0 yields both the table and its GP value; the GP value is what the
                // config check below is keyed on.
                pTable = GPUtils.GetParamTableAndGPValue(paramvalues, 0, out pVTValue);

                // Parameter 1 is the output file path. Parameter 2, the comments value table, is
                // read below as one text value.
                pGPEditValue = (IGPParameter)paramvalues.get_Element(1);
                pGPValue = m_GPUtilities.UnpackGPValue(pGPEditValue);
                string strfileName0 = pGPValue.GetAsText();

                pGPEditValue = (IGPParameter)paramvalues.get_Element(2);
                string strComment = pGPEditValue.Value.GetAsText();


                // hashtable matching the tag name to the GP value holding the table
                System.Collections.Hashtable ht = new System.Collections.Hashtable();
                //
                //Load ap layers from GWConfig.XML
                //
                ApLayers pApLayers = new ApLayersClass();

                ApFields pApFields;
                ApField pApField;
                string tagName = "";

                // Builds an in-memory "PES" layer definition listing the nineteen fields the
                // writer needs, each with MustExist = 1, so that the config check and
                // GetPESFieldIdx work from the same field set.
                pApLayer = new ApLayerClass();
                pApLayer.TagName = "PES";
                pApLayer.ForInput = true;
                pApFields = pApLayer.Fields;

                tagName = "MAXITER";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                // The tag is passed by ref as the collection key, which is why tagName is
                // reassigned before every Add.
                pApFields.Add(ref pApField, ref tagName);

                tagName = "MAXCHANGE";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "TOL";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "SOSC";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "IBEFLG";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "IYCFLG";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "IOSTAR";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "NOPT";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "NFIT";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "SOSR";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "RMAR";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "RMARM";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "IAP";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "IPRCOV";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "IPRINT";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "LPRINT";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "CSA";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "FCONV";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);

                tagName = "LASTX";
                pApField = new ApFieldClass();
                pApField.TagName = tagName;
                pApField.MustExist = 1;
                pApFields.Add(ref pApField, ref tagName);


                // The layer is keyed by its tag, and ht maps that same tag to the table's GP value
                // so the config lookup can pair the layer definition with the chosen table. Only
                // one entry is added, so the Hashtable key is never duplicated.
                tagName = pApLayer.TagName;
                pApLayers.Add(ref pApLayer, ref tagName);
                ht.Add(pApLayer.TagName, pVTValue);

                // this tells us what was messed up in the AO config file
                // fetch pre-defined layers from config file and check existence
                string strReply = "";
                // A non-empty strReply holds error text from the config lookup; Execute reports it
                // as given and stops before touching the output file.
                ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, ht, ref strReply);
                if (strReply.Length > 0)
                {
                    message.AddError(2, strReply);
                    return;
                }

                //
                //delete the output file if it already exists to avoid weird errors
                //
                if (!ExportUtils.DeleteExistingTextFile(envMgr, strfileName0, message))
                {
                    // A false result from DeleteExistingTextFile ends the run, and no further
                    // error is added here.
                    return;
                }


                // One position per required field, in the same order as the field definitions
                // above and the worker's parameters.
                int idx_maxiter, idx_maxchange, idx_tol, idx_sosc, idx_ibeflg, idx_iycflg, idx_iostar, idx_nopt, idx_nfit;
                int idx_sosr, idx_rmar, idx_rmarm, idx_iap, idx_iprcov, idx_iprint, idx_lprint, idx_csa, idx_fconv, idx_lastx;
                SharedFeatures.GetPESFieldIdx(pApLayers, pTable, out idx_maxiter, out idx_maxchange, out idx_tol, out idx_sosc, out idx_ibeflg, out idx_iycflg,
                  out idx_iostar, out idx_nopt, out idx_nfit, out idx_sosr, out idx_rmar, out idx_rmarm, out idx_iap, out idx_iprcov, out idx_iprint, out idx_lprint,
                  out idx_csa, out idx_fconv, out idx_lastx);
                // GetPESFieldIdx gives -1 for a field it could not resolve in pTable. Any single
                // -1 stops the run before the worker is called, so the worker only receives valid
                // positions.
                if (
                    (idx_maxiter == -1) ||
                    (idx_maxchange == -1) ||
                    (idx_tol == -1) ||
                    (idx_sosc == -1) ||
                    (idx_ibeflg == -1) ||
                    (idx_iycflg == -1) ||
                    (idx_iostar == -1) ||
                    (idx_nopt == -1) ||
                    (idx_nfit == -1) ||
                    (idx_sosr == -1) ||
                    (idx_rmar == -1) ||
                    (idx_rmarm == -1) ||
                    (idx_iap == -1) ||
                    (idx_iprcov == -1) ||
                    (idx_iprint == -1) ||
                    (idx_lprint == -1) ||
                    (idx_csa == -1) ||
                    (idx_fconv == -1) ||
                    (idx_lastx == -1))
                {
                    message.AddError(2, "Could not find PES table fields.");
                    return;
                }


                //
                if (!fnExportPackagePES(
                  strfileName0,
                  strComment,
                  pTable,
                  idx_maxiter,
                  idx_maxchange,
                  idx_tol,
                  idx_sosc,
                  idx_ibeflg,
                  idx_iycflg,
                  idx_iostar,
                  idx_nopt,
                  idx_nfit,
                  idx_sosr,
                  idx_rmar,
                  idx_rmarm,
                  idx_iap,
                  idx_iprcov,
                  idx_iprint,
                  idx_lprint,
                  idx_csa,
                  idx_fconv,
                  idx_lastx,
                  message,
                  trackcancel))
                {
                    // The worker's false result is reported as one generic error, and the config
                    // save below is skipped.
                    message.AddError(2, "Could not write PES file.");
                    return;
                }


                //need to save xml file
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (System.Exception e)
            {
                // Exceptions from any step, COM calls included, are reported as a code-2 error
                // with the exception text instead of being thrown to the caller.
                message.AddError(2, e.Message);
            }
        }

        /// <summary>
        /// Looks the tool up in AHFunctionFactory by the same string that Name returns.
        /// </summary>
        public IName FullName
        {
            get
            {
                IGPFunctionFactory AHGPFactory = new AHFunctionFactory();
                return (IName)AHGPFactory.GetFunctionName("ExportPackagePES");

            }
        }

        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        public int HelpContext
        {
            get
            {
                return m_HelpContextID; 
            }
        }

        public string HelpFile
        {
            get
            {
                return m_szHelpFile; 
            }
        }

        /// <summary>
        /// Always true; no license check is made.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }

        public string MetadataFile
        {
            get
            {
                return m_metadatafile; 
            }
        }

        public string Name
        {
            get
            {
                return "ExportPackagePES";
            }
        }

        /// <summary>
        /// Each read reloads the config: it reads the environment again, creates a new
        /// ApProgWorkMgr and loads the XML again, replacing the shared fields. It returns null when
        /// the config has no "PES" layer or when anything throws.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    if ((m_ahdName == null) || (m_ahdName.Length == 0))
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    if ((m_ahProjName == null) || (m_ahProjName.Length == 0))
                    {
                        m_ahProjName = "";
                    }

                    m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    // LoadXml takes the document path by ref and returns the node name that later
                    // lookups and the save use.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    //
                    //get the info from the current config file
                    //
                    IArray parameterArray = new ArrayClass();
                    IGPParameterEdit pGPParameterEdit;
                    string valueAsText = "";
                    ApFramework9.ApLayer pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PES", ref valueAsText);
                    if (pApLayer is null)
                    {
                        return null;
                    }

                    // Index 0: the table parameter is built from the config's "PES" layer, and
                    // this position is the one Validate and Execute read as the table.
                    pGPParameterEdit = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pApLayer,
                      "in_pes_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    pGPParameterEdit.DisplayName = "Input PES Table";
                    pGPParameterEdit.Category = "SEN and PES Processes";
                    parameterArray.Add(pGPParameterEdit);

                    // Index 1: the required output file; Execute uses its text as the package path
                    // and first deletes any existing file there.
                    pGPParameterEdit = new GPParameterClass();
                    pGPParameterEdit.DataType = new DEFileTypeClass();
                    pGPParameterEdit.Value = (IGPValue)new DEFileClass();
                    pGPParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pGPParameterEdit.DisplayName = "Output PES Package file";
                    pGPParameterEdit.Name = "out_pespackage_file";
                    pGPParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameterArray.Add(pGPParameterEdit);

                    // Index 2: an optional one-column string value table; Execute reads its whole
                    // value as the comments text.
                    IGPValueTableType pGPVTType = new GPValueTableTypeClass();
                    IGPValueTable pGPVT = new GPValueTableClass();
                    IGPDataType pGPDType = new GPStringTypeClass();
                    // Adds the single "Comments" column with a width of 100 and no domain; the
                    // value table gets the matching data type so their columns agree.
                    pGPVTType.AddDataType(pGPDType, "Comments", 100, null);
                    pGPVT.AddDataType(pGPDType);

                    pGPParameterEdit = new GPParameterClass();
                    pGPParameterEdit.DataType = (IGPDataType)pGPVTType;
                    pGPParameterEdit.Value = (IGPValue)pGPVT;
                    pGPParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pGPParameterEdit.DisplayName = "Comments";
                    pGPParameterEdit.Name = "comments";
                    pGPParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pGPParameterEdit.Category = "Comments";
                    parameterArray.Add(pGPParameterEdit);

                    return parameterArray;
                }
                catch (System.Exception)
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Loads the parameters through ParameterInfo while m_Parameters is null, so the config is
        /// loaded here before Execute needs it. Later calls reuse the stored array.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            //
            // Note: This procedures loads from ArcHydro gwconfig.xml
            //

            try
            {
                if (m_Parameters == null)
                {
                    m_Parameters = ParameterInfo;
                }

                IGPMessages pMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                //
                //Table Name
                //
                IGPParameter pGPEditValue;
                IGPMessage pGPMessage;
                bool ReUpdate = false;
                string valueAsText = "";
                IGPValue pGPValue;
                // An error on message 0, treated as the table parameter, leads to a fill from the
                // config's "PES" layer. Validation then runs again so the returned messages
                // reflect the new value.
                pGPMessage = pMessages.GetMessage(0);
                if (pGPMessage.IsError())
                {
                    pGPEditValue = (IGPParameter)paramvalues.get_Element(0);
                    pGPValue = m_GPUtilities.UnpackGPValue(pGPEditValue);
                    ApFramework9.ApLayer pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PES", ref valueAsText);
                    pGPValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(valueAsText, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pGPEditValue);
                    ReUpdate = true;
                }

                //
                // Update the messages if anything has changed
                //
                if (ReUpdate)
                {
                    pMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }
                return pMessages;

            }
            catch (System.Exception)
            {
                // Any exception returns null instead of a message list.
                return null;
            }

        }
        #endregion
    }
}
