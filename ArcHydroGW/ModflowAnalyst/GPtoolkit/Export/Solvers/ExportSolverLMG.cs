/*
 * Adds a geoprocessing tool, exposed to ArcGIS through COM, that exports the LMG solver table to
 * an LMG file. ParameterInfo reads the groundwater document path and project name from the
 * geoprocessing environment, loads that document's configuration, and builds three parameters: the
 * input table taken from the layer configured for LMG, the output file, and an optional comments
 * table. Validate builds those parameters once and, when the input table fails validation, refills
 * it from the configured layer and validates again. Execute passes the values and the
 * configuration state captured by ParameterInfo to SharedSolver.ExecuteSolver under the key "LMG".
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers
{
    /// <summary>
    /// ClassInterfaceType.None exposes only the implemented interfaces; the ProgId and Guid are the
    /// identities under which COM registers the class.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers.ExportSolverLMG")]
    [Guid("6DA0C6BD-F75B-4c0e-9E9E-A923DD61DCE0")]
    public class ExportSolverLMG : IGPFunction
    {
        /// <summary>
        /// Filled by the first Validate call from ParameterInfo and passed to Execute; while
        /// ParameterInfo returns null it stays null, and Validate tries again next time.
        /// </summary>
        private ESRI.ArcGIS.esriSystem.IArray m_Parameters = null;
        private IGPUtilities m_GPUtilities = null;
        /// <summary>
        /// Only reads the ahgwdocument and ahgwprojectname environment values.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp = null;
        /// <summary>
        /// Document path and project name, both set by ParameterInfo.
        /// </summary>
        private string m_ahdName = null;
        private string m_ahProjName = null;
        /// <summary>
        /// Configuration manager and node name, replaced on every ParameterInfo call and read by
        /// Validate and Execute; null if ParameterInfo has not yet run on this instance.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr = null;
        private string m_configNodeName = null;

        private string m_metadatafile = "ExportSolverLMG.xml";
        /// <summary>
        /// Help topic number and file returned by HelpContext and HelpFile.
        /// </summary>
        private int m_HelpContextID = 7350005;
        private string m_szHelpFile = "ArcHydroGW.chm";

        public ExportSolverLMG()
        {
            // Created up front because the other members call these helpers without checking for
            // null.
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #region IGPFunction Members

        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            // Null makes the framework show its standard tool dialog.
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Export Solver LMG"; }
        }

        /// <summary>
        /// Execute reads no parameters itself; any exception thrown by the shared solver is
        /// reported as error code 2 instead of propagating.
        /// </summary>
        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            try
            {
                // Passes the configuration captured by the latest ParameterInfo call; without an
                // earlier Validate or ParameterInfo on this instance, these values are null.
                SharedSolver.ExecuteSolver("LMG", paramvalues, trackcancel, envMgr, message, m_GPUtilities, m_Parameters, m_configNodeName, m_ahProjName, m_ahdName, m_apProgMgr);
            }
            catch (Exception ErrorExc)
            {
                message.AddError(2, ErrorExc.Message);
            }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // Looks up the function name under the same string that Name returns.
                ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory pGPFunctionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (ESRI.ArcGIS.esriSystem.IName)pGPFunctionFactory.GetFunctionName("ExportSolverLMG");
            }
        }

        public object GetRenderer(ESRI.ArcGIS.Geoprocessing.IGPParameter pParam)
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

        public bool IsLicensed()
        {
            // The tool reports itself as licensed without any check.
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return "ExportSolverLMG"; }
        }

        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            // The array order sets the indexes: input table 0, output file 1, comments 2; Validate
            // depends on index 0 being the input table.
            get
            {
                try
                {
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // An empty or missing document path falls back to the GWConfig file; a missing
                    // project name becomes an empty string for the lookups below.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";

                    m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    // The path is passed by reference; the returned node name selects the
                    // configuration section for later GetApLayer calls.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    ESRI.ArcGIS.esriSystem.IArray paramArray = new ESRI.ArcGIS.esriSystem.ArrayClass();
                    IGPParameterEdit updateParameter;

                    //[in_lmg_table]
                    string pSolverTableName = "";
                    // Looks up the layer configured for key LMG and stores its table name in
                    // pSolverTableName; with no such layer the whole parameter list is null.
                    ApFramework9.ApLayer pSolverApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LMG", ref pSolverTableName);
                    if (pSolverApLayer == null)
                        return null;
                    updateParameter = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pSolverApLayer, "in_lmg_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    updateParameter.DisplayName = "Input LMG Table";
                    updateParameter.Category = "Solver";
                    paramArray.Add(updateParameter);

                    //Output LMG File (required)
                    updateParameter = new GPParameterClass();
                    // An empty DEFile value of DE file type leaves the output path for the user to
                    // choose.
                    updateParameter.DataType = (ESRI.ArcGIS.Geodatabase.IGPDataType)new ESRI.ArcGIS.DataSourcesFile.DEFileTypeClass();
                    updateParameter.Value = (ESRI.ArcGIS.Geodatabase.IGPValue)new ESRI.ArcGIS.DataSourcesFile.DEFileClass();
                    updateParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    updateParameter.DisplayName = "Output LMG File";
                    updateParameter.Name = "lmg_file";
                    updateParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    paramArray.Add(updateParameter);

                    //Comments Value Table - start
                    ESRI.ArcGIS.Geoprocessing.IGPValueTableType pValTabT = new GPValueTableTypeClass();
                    ESRI.ArcGIS.Geoprocessing.IGPValueTable pValTab = new GPValueTableClass();
                    ESRI.ArcGIS.Geodatabase.IGPDataType pDT = new GPStringTypeClass();
                    // One string column titled Comments with width 100 and no domain is added to
                    // both the table type and the table value.
                    pValTabT.AddDataType(pDT, "Comments", 100, null);
                    pValTab.AddDataType(pDT);

                    //Comments
                    updateParameter = new GPParameterClass();
                    updateParameter.DataType = (ESRI.ArcGIS.Geodatabase.IGPDataType)pValTabT;
                    updateParameter.Value = (ESRI.ArcGIS.Geodatabase.IGPValue)pValTab;
                    updateParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    updateParameter.DisplayName = "Comments";
                    updateParameter.Name = "comments";
                    // Optional, so the export can run without any comments.
                    updateParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    updateParameter.Category = "Comments";
                    paramArray.Add(updateParameter);
                    //Comments - end
                    return paramArray;
                }
                catch (Exception)
                {
                    // Any configuration error returns null instead of throwing.
                    return null;
                }
            }
        }

        public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            try{
            // The first call caches the definitions and, through ParameterInfo, sets the
            // configuration fields that Execute uses.
            if (m_Parameters == null)
                m_Parameters = this.ParameterInfo;
            // Messages come back one per parameter in parameter order, so message 0 concerns the
            // input table.
            IGPMessages updateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            //[in_lmg_table]
            IGPParameter updateParameter;
            bool boolUpdateMessages = false;
            string apLayerName = "";
            IGPMessage paramMessage = updateMessages.GetMessage(0);
            // An invalid input table is reset to the table from the configured LMG layer.
            if (paramMessage.IsError() == true)
            {
                updateParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(0);
                m_GPUtilities.UnpackGPValue(updateParameter);
                // apLayerName is filled with the configured table name, which GPValueFromApLayer
                // uses to build the new value.
                ApFramework9.ApLayer pSolverApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LMG", ref apLayerName);
                ESRI.ArcGIS.Geodatabase.IGPValue pdVal = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(apLayerName, pSolverApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                m_GPUtilities.PackGPValue(pdVal, updateParameter);
                boolUpdateMessages = true;
            }

            if (boolUpdateMessages == true)
                updateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            ESRI.ArcGIS.Geodatabase.esriGPMessageSeverity maxSeverity = updateMessages.MaxSeverity;
            return updateMessages;
        }
        catch (Exception)
        {
            // Any exception results in null instead of messages.
            return null;
        }
        }

        #endregion

    }
}
