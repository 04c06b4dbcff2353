/*
 * Exports a configured SOR solver table to an output file as a geoprocessing tool. ParameterInfo
 * reads the "ahgwdocument" and "ahgwprojectname" environment values and loads that configuration.
 * It then builds three parameters: the SOR input table taken from the configuration, a required
 * output file and an optional comments table. Validate runs standard validation and, when the
 * first message is an error, substitutes the configured SOR table into the input parameter and
 * validates again. Execute passes the parameters and the configuration state set by ParameterInfo
 * to SharedSolver.ExecuteSolver under the solver name "SOR".
 */
using System;
using ESRI.ArcGIS.Framework;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.DataSourcesFile;   //for DEFileType
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Controls;
using ESRI.APWR.ArcHydroGPTools;  //for ApConfigGP
using ApFramework9;
using ArcHydroGW.GPFactory;


namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers
{
    #region "Class ExportSolverSOR" 

    /// <summary>
    /// The ArcHydro GroundWater - ExportSolverSOR Geo-processing Tool.  
    /// </summary>
    [Guid("473602F5-E5ED-48dc-B773-17E85FFEF6BE")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers.ExportSolverSOR")]
    public class ExportSolverSOR : ESRI.ArcGIS.Geoprocessing.IGPFunction
    {
        #region "Private Members"

        /// <summary>
        /// Cached parameter definitions from ParameterInfo, filled on the first Validate call and
        /// passed to ExecuteSolver.
        /// </summary>
        private IArray m_Parameters = null;
        private IGPUtilities m_GPUtilities = null;
        private Geoprocessor m_gp;
        /// <summary>
        /// This field and the three below are assigned only inside ParameterInfo and stay null
        /// until that getter has run.
        /// </summary>
        private string m_ahdName;
        private string m_ahProjName;
        private ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml; every ApConfigGP lookup in this class is keyed by it.
        /// </summary>
        private string m_configNodeName;
        private string m_metadatafile = "ExportSolverSOR.xml";
        private int m_HelpContextID = 7350008;
        private string m_szHelpFile = "ArcHydroGW.chm";

        #endregion

        #region "Constructors" 

        /// <summary>
        /// The geoprocessor is needed only so ParameterInfo can read environment values.
        /// </summary>
        public ExportSolverSOR()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp= new Geoprocessor();
        }
        #endregion "Constructors"

        #region "Region_Framework"

        public UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Export Solver SOR"; }
        }

        /// <summary>
        /// Any exception from the shared solver is caught and reported as an error message with
        /// code 2 instead of propagating to the caller.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                //GetSimpleGWSoftwareParameters and CheckParameters are called by SharedSolver.ExecuteSolver
                SharedSolver.ExecuteSolver("SOR", paramvalues, trackcancel, envMgr, message, m_GPUtilities, m_Parameters, m_configNodeName, m_ahProjName, m_ahdName, m_apProgMgr);
            }
            catch (Exception er)
            {
                message.AddError(2, er.Message);
            }
        }


        public IName FullName
        {
            get
            {
                // The factory lookup uses the same string that Name returns, so the two must stay
                // in step.
                IGPFunctionFactory functionFactory = new AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName("ExportSolverSOR");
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
        /// The tool never restricts itself by license.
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
            get { return "ExportSolverSOR"; }
        }

        public IArray ParameterInfo
        {
            get
            {
                // Each read of this property reloads the configuration and creates a new
                // ApProgWorkMgr, replacing the cached project and config fields.
                try
                {
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // An unset or empty document environment falls back to the XML file named by
                    // GWConfig.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    // A null project name is normalised to an empty string before it is used in
                    // lookups.
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    {
                        m_ahProjName = "";
                    }

                    m_apProgMgr = new ApProgWorkMgrClass();
                    // LoadXml takes the document name by ref and returns the config node name used
                    // by later lookups.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();
                    IGPParameterEdit3 gpparamedit = null; 

                    string layerPath = "";
                    // layerPath is filled by reference here, but this getter does not use it
                    // afterwards.
                    ApFramework9.ApLayer apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "SOR", ref layerPath);

                    // With no SOR layer configured the getter returns null, so the tool exposes no
                    // parameters at all.
                    if (apLayer == null) 
                        return null;
                    // The input parameter is built from the configured layer and named
                    // "in_sor_table"; Validate relies on it being element 0.
                    gpparamedit = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_sor_table", esriGPParameterDirection.esriGPParameterDirectionInput , esriGPParameterType.esriGPParameterTypeRequired );
                    gpparamedit.DisplayName = "Input SOR Table";
                    gpparamedit.Category = "Solver";
                    parameters.Add(gpparamedit );


                    //now create the output parameter
                    gpparamedit = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    // The output is a file-typed parameter, seeded with an empty file value for
                    // the user to fill in.
                    gpparamedit.DataType = new ESRI.ArcGIS.DataSourcesFile.DEFileTypeClass();
                    gpparamedit.Value = new ESRI.ArcGIS.DataSourcesFile.DEFileClass();
                    gpparamedit.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput ;
                    gpparamedit.DisplayName = "Output SOR File";
                    gpparamedit.Name = "sor_file";
                    gpparamedit.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(gpparamedit);

                    //now create the comments paramter
                    IGPValueTableType gpvaluecomment;
                    IGPValueTable gpvaluetablecomment;
                    gpvaluecomment = new GPValueTableTypeClass();
                    gpvaluetablecomment = new GPValueTableClass();
                    IGPDataType commdatatype = new GPStringTypeClass();
                    // The comments table has a single string column, "Comments", given a width of
                    // 100.
                    gpvaluecomment.AddDataType(commdatatype, "Comments", 100, null);
                    gpvaluetablecomment.AddDataType(commdatatype);

                    // Comments are optional and shown in their own "Comments" category.
                    gpparamedit = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    gpparamedit.DataType = gpvaluecomment;
                    gpparamedit.Value = gpvaluetablecomment;
                    gpparamedit.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput;
                    gpparamedit.DisplayName = "Comments";
                    gpparamedit.Name = "comments";
                    gpparamedit.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional; 
                    gpparamedit.Category = "Comments"; 
                    parameters.Add(gpparamedit);


                    return parameters;
                }
                catch (Exception )
                {
                    // Any failure while building parameters yields null instead of a partial
                    // array.
                    return null; 
                }
            }
        }

        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            try
            {
                // Builds the parameter definitions only on the first call and reuses them after
                // that.
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;
                IGPMessages gpMessages;
                gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues,
                                                            updateValues, true, envMgr);
                //update the InputTableName to be the one got from the ApConfig, 
                //if not set up yet, the InputGeodataBase will be Nothing
                IGPParameter inPara;
                ApFramework9.ApLayer apLayer;
                IGPValue contourValue;
                bool havesource = false;
                string layerPath = "";
                // Only the first message is checked; it belongs to the first parameter, the input
                // SOR table.
                IGPMessage msg = gpMessages.GetMessage(0);
                if (msg.IsError() == true)
                {
                    inPara = (IGPParameter)paramvalues.get_Element(0); //Input SOR Table
                    // The parameter value is unpacked before it is overwritten by the configured
                    // table.
                    m_GPUtilities.UnpackGPValue(inPara);
                    //now get the configured SOR table
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "SOR", ref layerPath);
                    // Looks up the SOR layer again and turns it, together with its path, into an
                    // input value.
                    contourValue = ApConfigGP.GPValueFromApLayer(layerPath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // Writes the configured table into the input parameter in place of the
                    // rejected value.
                    m_GPUtilities.PackGPValue(contourValue , inPara);
                    havesource = true;
                }
                // Validation runs a second time so that the returned messages describe the
                // substituted table instead of the original error.
                if (havesource == true)
                {
                    //revalidate the table messages
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues,
                                                            updateValues, true, envMgr);
                }

                int severity;
                severity = (int)gpMessages.MaxSeverity;

                return gpMessages;
            }
            catch (Exception)
            {
                // An exception during validation returns null instead of a message set.
                return null; 
            }
        }


        #endregion
    }
    #endregion "Class ExportSolverSOR" 
}
