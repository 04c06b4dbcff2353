/*
 * Exposes a geoprocessing tool that writes a GMG solver file from a GMG input table. ParameterInfo
 * reads the Arc Hydro document and project names from the geoprocessing environment and loads that
 * configuration into m_apProgMgr. It then builds three parameters in a fixed order: the input
 * table, the output file and an optional comments table. Validate builds m_Parameters on its first
 * call. When the input table fails validation, Validate refills it from the configured GMG layer
 * and validates again. Execute passes the parameter values and this cached configuration state to
 * SharedSolver.ExecuteSolver, so it relies on ParameterInfo having run first.
 */
using System;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geoprocessor;

using System.Runtime.InteropServices;

using ApFramework9;
using ESRI.APWR.ArcHydroGPTools;
namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers
{
    /// <summary>
    /// COM registration: the Guid and ProgId identify this class to the geoprocessing framework,
    /// and ClassInterfaceType.None exposes it only through the interfaces it implements, such as
    /// IGPFunction.
    /// </summary>
    [Guid("C2579D11-8338-468f-8D5B-E21EE1459F4A")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers.ExportSolverGMG")]
    public class ExportSolverGMG : IGPFunction
    {
        // Declare member variables
        private IArray m_Parameters;
        /// <summary>
        /// Shared helper used to validate parameters and to unpack and repack their values.
        /// </summary>
        IGPUtilities m_GPUtilities;
        /// <summary>
        /// Used only to read the ahgwdocument and ahgwprojectname environment values.
        /// </summary>
        Geoprocessor m_gp;

        /// <summary>
        /// ParameterInfo sets these four together; Validate and Execute reuse them unchanged to
        /// find the GMG layer in the loaded configuration.
        /// </summary>
        string m_ahdName;
        string m_ahProjName;
        ApFramework9.ApProgWorkMgr m_apProgMgr;
        string m_configNodeName;

        /// <summary>
        /// Metadata file, help topic and help file returned unchanged by the matching IGPFunction
        /// properties.
        /// </summary>
        string m_metadatafile = "ExportSolverGMG.xml";
        int m_HelpContextID = 7350004;
        string m_szHelpFile = @"ArcHydroGW.chm";

        public ExportSolverGMG()
        {
            // instantiate GPUtility and Geoprocessor class
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #region IGPFunction Members

        public UID DialogCLSID
        {
            // not implemented
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Export Solver GMG"; }
        }

        /// <summary>
        /// Does no export of its own; the work and its messages come from
        /// SharedSolver.ExecuteSolver.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                // The "GMG" tag tells the shared solver code which configured layer and output
                // format to use; the remaining arguments are the state cached by ParameterInfo and
                // Validate.
                SharedSolver.ExecuteSolver("GMG", paramvalues, trackcancel, envMgr, message,
                                m_GPUtilities, m_Parameters,
                                m_configNodeName, m_ahProjName, m_ahdName, m_apProgMgr);
            }
            catch (Exception e)
            {
                // Any exception becomes a tool error message with code 2 instead of reaching the
                // framework.
                message.AddError(2, e.Message);
            }
        }


        public IName FullName
        {
            get
            {
                // The name is resolved through the toolbox factory, so "ExportSolverGMG" here must
                // match the name that factory registers and the Name property.
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory() as IGPFunctionFactory;
                return (IName)functionFactory.GetFunctionName("ExportSolverGMG");
            }
        }

        public object GetRenderer(IGPParameter pParam)
        {
            // not implemented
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
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return "ExportSolverGMG"; }
        }

        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    // An empty or missing document name falls back to the default configuration
                    // file from GWConfig; an empty project name is normalised to "".
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";

                    m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    // LoadXml reads the document into the program manager, and its return value is
                    // the config node name that every later ApConfigGP lookup needs.
                    m_configNodeName = ((_ApProgWorkMgr)m_apProgMgr).LoadXml(ref m_ahdName);
                    IArray pParams = new ArrayClass();
                    IGPParameterEdit pParam;
                    string configError = "";

                    // Without a GMG layer in the configuration, no parameters are built and the
                    // property returns null.
                    ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "GMG", ref configError);
                    if (pLayer == null) return null;
                    // Index 0 is the input table; Validate depends on this position when it
                    // repacks defaults.
                    pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_gmg_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    pParam.DisplayName = "Input GMG Table";
                    pParam.Category = "Solver";
                    pParams.Add(pParam);

                    // Index 1 is the required output file, typed as a plain file so the user picks
                    // a path.
                    pParam = new GPParameterClass() as IGPParameterEdit;
                    pParam.DataType = new DEFileTypeClass();
                    pParam.Value = new DEFileClass();
                    pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pParam.DisplayName = "Output GMG File";
                    pParam.Name = "gmg_file";
                    pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pParams.Add(pParam);

                    // create comments parameters
                    IGPValueTableType pVTableType = new GPValueTableTypeClass();
                    // Index 2 is an optional value table with a single string column named
                    // Comments.
                    IGPValueTable pVTable = new GPValueTableClass();
                    IGPDataType pVTStingType = new GPStringTypeClass();
                    pVTableType.AddDataType(pVTStingType, "Comments", 100, null);
                    pVTable.AddDataType(pVTStingType);
                    pParam = new GPParameterClass() as IGPParameterEdit;
                    pParam.DataType = pVTableType;
                    pParam.Value = pVTable;
                    pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pParam.DisplayName = "Comments";
                    pParam.Name = "comments";
                    pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pParam.Category = "Comments";
                    pParams.Add(pParam);

                    return pParams;
                }
                catch (Exception)
                {
                    // Any failure while reading configuration or building parameters yields null
                    // instead of an exception.
                    return null;
                }
            }
        }

        /// <summary>
        /// Validates once, repacks parameter 0 from the configured GMG layer if its first message
        /// is an error, and validates a second time so the returned messages reflect the default
        /// value.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            IGPMessages apMessages;

            try
            {
                // we need to first initialize the internal parameters and validate
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;

                // check the messages, if we have an error in the configuration files then we need to assign default parameter values from those files
                apMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                IGPParameter pParam;
                ApLayer pApLayer;
                IGPValue pGPValue;
                bool hasError = false;
                string sGPValue = "";

                // Message 0 belongs to parameter 0, the input GMG table.
                if (apMessages.GetMessage(0).IsError())
                {
                    pParam = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(pParam);
                    // sGPValue receives whatever text GetApLayer writes back and is passed on to
                    // GPValueFromApLayer.
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "GMG", ref sGPValue);
                    pGPValue = ApConfigGP.GPValueFromApLayer(sGPValue, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParam);
                    hasError = true;
                }


                // revalidate
                if (hasError)
                    apMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            }
            catch (Exception)
            {
                // Any exception during validation makes the method return null instead of
                // messages.
                apMessages = null;
            }
            return apMessages;
        }

        #endregion
    }
}
