/*
 * Adds a geoprocessing tool, exposed to ArcGIS through COM, that exports the DE4 solver table to a
 * DE4 file. ParameterInfo reads the groundwater document path and project name from the
 * geoprocessing environment, loads that document's configuration, and builds three parameters: the
 * input table taken from the layer configured for DE4, the output file, and an optional comments
 * table. Validate builds those parameters once and, when the input table fails validation, refills
 * it from the configured layer and validates again. Execute passes the values and the
 * configuration state captured by ParameterInfo to SharedSolver.ExecuteSolver under the key "DE4".
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers
{
    /// <summary>
    /// ClassInterfaceType.None exposes only the implemented interfaces, and the fixed ProgId and
    /// Guid identify the class once it is registered with COM.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers.ExportSolverDE4")]
    [Guid("17ADC664-54F9-4d67-84F3-5531162BC850")]
    public class ExportSolverDE4 : IGPFunction
    {
        /// <summary>
        /// Parameter definitions cached by the first Validate call and passed to Execute; they stay
        /// null while ParameterInfo returns null, so Validate tries again on its next call.
        /// </summary>
        private ESRI.ArcGIS.esriSystem.IArray m_Parameters = null;
        private IGPUtilities m_GPUtilities = null;
        /// <summary>
        /// Used only to read the ahgwdocument and ahgwprojectname environment values.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp = null;
        /// <summary>
        /// Document path and project name; both are set in ParameterInfo.
        /// </summary>
        private string m_ahdName = null;
        private string m_ahProjName = null;
        /// <summary>
        /// Configuration manager and its loaded node name are created anew by each ParameterInfo
        /// call and shared with Validate and Execute; they are null until ParameterInfo has run on
        /// this instance.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr = null;
        private string m_configNodeName = null;

        private string m_metadatafile = "ExportSolverDE4.xml";
        /// <summary>
        /// Help topic number and file returned by HelpContext and HelpFile.
        /// </summary>
        private int m_HelpContextID = 7350007;
        private string m_szHelpFile = "ArcHydroGW.chm";

        public ExportSolverDE4()
        {
            // ParameterInfo, Validate and Execute use both helpers without null checks, so they
            // must exist from construction on.
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #region IGPFunction Members

        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            // Null makes the framework use its standard tool dialog.
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Export Solver DE4"; }
        }

        /// <summary>
        /// Execute reads no parameters itself; any exception from the shared solver becomes error
        /// message code 2 instead of escaping to the framework.
        /// </summary>
        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            try
            {
                // The configuration fields come from the latest ParameterInfo call, so Validate or
                // ParameterInfo must run first on this instance or they are passed as null.
                SharedSolver.ExecuteSolver("DE4", paramvalues, trackcancel, envMgr, message, m_GPUtilities, m_Parameters, m_configNodeName, m_ahProjName, m_ahdName, m_apProgMgr);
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
                // Asks the function factory for the name registered under the same string that
                // Name returns.
                ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory pGPFunctionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (ESRI.ArcGIS.esriSystem.IName)pGPFunctionFactory.GetFunctionName("ExportSolverDE4");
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
            // No license check is made.
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return "ExportSolverDE4"; }
        }

        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            // The array order fixes the indexes: input table 0, output file 1, comments 2;
            // Validate relies on index 0 being the input table.
            get
            {
                try
                {
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // A missing or empty document path falls back to the GWConfig file; a missing
                    // project name becomes an empty string, so later lookups get a non-null value.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";
                    m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    // LoadXml takes the path by reference and returns the configuration node name
                    // used by every later GetApLayer lookup.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    ESRI.ArcGIS.esriSystem.IArray paramArray = new ESRI.ArcGIS.esriSystem.ArrayClass();
                    IGPParameterEdit updateParameter;

                    //[in_de4_table]
                    string pSolverTableName = "";
                    // Finds the layer configured for key DE4 and writes its table name into
                    // pSolverTableName; if none is configured, the tool exposes no parameters at
                    // all.
                    ApFramework9.ApLayer pSolverApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DE4", ref pSolverTableName);
                    if (pSolverApLayer == null)
                        return null;
                    updateParameter = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pSolverApLayer, "in_de4_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    updateParameter.DisplayName = "Input DE4 Table";
                    updateParameter.Category = "Solver";
                    paramArray.Add(updateParameter);

                    //Output DE4 File (required)
                    updateParameter = new GPParameterClass();
                    // A DE file type with an empty DEFile value lets the user choose any file path
                    // as the output.
                    updateParameter.DataType = (ESRI.ArcGIS.Geodatabase.IGPDataType)new ESRI.ArcGIS.DataSourcesFile.DEFileTypeClass();
                    updateParameter.Value = (ESRI.ArcGIS.Geodatabase.IGPValue)new ESRI.ArcGIS.DataSourcesFile.DEFileClass();
                    updateParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    updateParameter.DisplayName = "Output DE4 File";
                    updateParameter.Name = "de4_file";
                    updateParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    paramArray.Add(updateParameter);

                    //Comments Value Table - start
                    ESRI.ArcGIS.Geoprocessing.IGPValueTableType pValTabT = new GPValueTableTypeClass();
                    ESRI.ArcGIS.Geoprocessing.IGPValueTable pValTab = new GPValueTableClass();
                    ESRI.ArcGIS.Geodatabase.IGPDataType pDT = new GPStringTypeClass();
                    // The value table type gets one string column titled Comments with width 100
                    // and no domain, and the value gets the same column, so each row holds one
                    // string.
                    pValTabT.AddDataType(pDT, "Comments", 100, null);
                    pValTab.AddDataType(pDT);

                    //Comments
                    updateParameter = new GPParameterClass();
                    updateParameter.DataType = (ESRI.ArcGIS.Geodatabase.IGPDataType)pValTabT;
                    updateParameter.Value = (ESRI.ArcGIS.Geodatabase.IGPValue)pValTab;
                    updateParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    updateParameter.DisplayName = "Comments";
                    updateParameter.Name = "comments";
                    // Optional, so the tool also runs with an empty comments table.
                    updateParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    updateParameter.Category = "Comments";
                    paramArray.Add(updateParameter);
                    //Comments - end

                    return paramArray;
                }
                catch (Exception)
                {
                    // Any failure while reading the configuration yields null instead of an
                    // exception.
                    return null;
                }
            }
        }

        public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            try{
            // The first call builds and caches the definitions, which also sets the configuration
            // fields that Execute needs.
            if (m_Parameters == null)
                m_Parameters = this.ParameterInfo;
            // InternalValidate returns one message per parameter in the same order, so message 0
            // belongs to the input table.
            IGPMessages updateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            //[in_de4_table]
            IGPParameter updateParameter;
            bool boolUpdateMessages = false;
            string apLayerName = "";
            IGPMessage paramMessage = updateMessages.GetMessage(0);
            // When the input table is invalid, its value is replaced by the table from the
            // configured DE4 layer.
            if (paramMessage.IsError() == true)
            {
                updateParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(0);
                m_GPUtilities.UnpackGPValue(updateParameter);
                // apLayerName receives the configured table name, which GPValueFromApLayer uses to
                // build the replacement value.
                ApFramework9.ApLayer pSolverApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DE4", ref apLayerName);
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
                // Any exception returns null instead of messages.
                return null;
            }
        }

        #endregion

    }
}
