/*
 * A geoprocessing tool that exports a SIP solver table to a text file. ParameterInfo reads the Arc
 * Hydro document and project names from the environment, loads that XML into an ApProgWorkMgr and
 * builds three parameters: the configured SIP table, the output file and an optional comments
 * table. Validate caches those parameters in m_Parameters and refills the table input from the
 * configuration when validation reports an error. Execute passes the cached state and the "SIP"
 * key to SharedSolver.ExecuteSolver. It relies on fields set by ParameterInfo and Validate, so
 * those must run before Execute.
 */
using System;
using ESRI;
using ESRI.ArcGIS;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Framework;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using System.Xml;
using System.Xml.XPath;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.DataManagementTools;
using ArcHydroGW;
using ESRI.ArcGIS.DataSourcesFile;
using System.Reflection;
using ApFramework9;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers
{
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers.ExportSolverSIP")]
    [Guid("ab8cc969-405f-422d-8864-257535ee0fe2")]
    public class ExportSolverSIP : IGPFunction
    {
        IGPUtilities m_GPUtilities;
        ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;
        /// <summary>
        /// Set only by Validate, the first time it runs, and then handed to SharedSolver by
        /// Execute.
        /// </summary>
        IArray m_Parameters;
        string m_ahdName;
        string m_ahProjName;
        /// <summary>
        /// Created anew on each read of ParameterInfo, and then used by Validate and Execute
        /// together with m_configNodeName.
        /// </summary>
        ApProgWorkMgr m_apProgMgr;
        string m_configNodeName;

        public ExportSolverSIP()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #region IGPFunction

        public UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Export Solver SIP"; }
        }

        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                // Any exception from the shared solver is turned into a severity 2 error message
                // instead of leaving this method.
                SharedSolver.ExecuteSolver("SIP", paramvalues, trackcancel, envMgr, message, m_GPUtilities, m_Parameters, m_configNodeName, m_ahProjName, m_ahdName, m_apProgMgr);
            }
            catch (Exception ex)
            {
                message.AddError(2, ex.Message);
            }
        }

        public IName FullName
        {
            get
            {
                // The lookup key matches the Name property, so the factory gives back the name of
                // this same tool.
                IGPFunctionFactory pFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)pFactory.GetFunctionName("ExportSolverSIP");
            }
        }

        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        private string m_metadatafile = "ExportSolverSIP.xml";
        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name { get { return "ExportSolverSIP"; } }

        /// <summary>
        /// Each read reloads the configuration and overwrites the cached document, project and node
        /// fields. It returns null when no SIP layer is configured or when any step throws.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // An empty or missing document setting falls back to GWConfig's XML file; an
                    // empty project name becomes "".
                    if (m_ahdName == null || m_ahdName.Length == 0)
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    {
                        m_ahProjName = "";
                    }
                    m_apProgMgr = new ApProgWorkMgrClass();

                    // Load Xml into Apwrrs
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);
                    IArray parameters = new ESRI.ArcGIS.esriSystem.Array();

                    //  Input SIP Table
                    string name = "";
                    ApLayer pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "SIP", ref name);
                    if (pApLayer == null)
                    {
                        // Returning null at this point leaves the tool with no parameter list.
                        return null;
                    }
                    IGPParameterEdit sipTable = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_sip_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    sipTable.DisplayName = "Input SIP Table";
                    sipTable.Category = "Solver";
                    parameters.Add(sipTable);

                    IGPParameterEdit outFile = new GPParameterClass();

                    outFile.DataType = new DEFileTypeClass();
                    // The output parameter starts with an empty DEFile value for the user to fill
                    // in.
                    outFile.Value = (IGPValue)new DEFileClass();
                    outFile.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    outFile.DisplayName = "Output SIP File";
                    outFile.Name = "sip_file";
                    outFile.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(outFile);

                    // The comments parameter is a value table with a single string column named
                    // "Comments", set to a width of 100.
                    IGPValueTableType pValueTableType = new GPValueTableTypeClass();
                    IGPValueTable values = new GPValueTableClass();

                    // Add the column and its data type
                    IGPDataType stringType = new GPStringTypeClass();
                    pValueTableType.AddDataType(stringType, "Comments", 100, null);
                    values.AddDataType(stringType);


                    IGPParameterEdit commentsParam = new GPParameterClass();
                    commentsParam.DataType = (IGPDataType)pValueTableType;
                    commentsParam.Value = (IGPValue)values;
                    commentsParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    commentsParam.DisplayName = "Comments";
                    commentsParam.Name = "comments";
                    commentsParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    commentsParam.Category = "Comments";
                    parameters.Add(commentsParam);

                    return parameters;
                }
                catch (Exception)
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Builds the parameter list only once and reuses the cached copy on later calls.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            IGPMessages pMessages;
            try
            {
                if (m_Parameters == null) { m_Parameters = this.ParameterInfo; }

                IGPMessages pMessage = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                IGPParameter pGPParam;
                bool bRelistAfter = false;

                string name = "";
                ApLayer pApLayer;
                IGPValue gpLayer;
                // Only the first message is checked. If it is an error, element 0, the SIP table
                // input, gets the configured SIP layer.
                IGPMessage messagex = pMessage.GetMessage(0);
                if (messagex.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(pGPParam);

                    // Get the configured SIP ApLayer and set the values
                    pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "SIP" , ref name);
                    gpLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(name,
                        pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // Writes the configured layer into the parameter, so an empty or invalid table
                    // input is replaced by the SIP layer from the configuration.
                    m_GPUtilities.PackGPValue(gpLayer, pGPParam);
                    bRelistAfter = true;
                }

                // Validates a second time so the returned messages describe the replaced value and
                // not the old one.
                if (bRelistAfter) { pMessage = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr); }
                int severity = (int)pMessage.MaxSeverity;
                pMessages = pMessage;
                
            }
            catch (Exception)
            {
                // Any exception during validation makes the method return null instead of a
                // message set.
                pMessages = null;
            }

            return pMessages;
        }

        //  Displays the help
        private string m_szHelpFile = "ArcHydroGW.chm";

        public string HelpFile
        {
            get
            {
                return m_szHelpFile;
            }
        }
        /// <summary>
        /// The topic ID opened in ArcHydroGW.chm when help is shown for this tool.
        /// </summary>
        int m_HelpContextID = 7350003;

        public int HelpContext
        {
            get { return m_HelpContextID; }
        }



        #endregion

        public bool IsLicensed()
        {
            return true;
        }
    }
}
