/*
 * Runs as a geoprocessing tool that exports a PCG table to a solver file. ParameterInfo loads the
 * config document named in the geoprocessor environment and builds the input table, output file
 * and optional comments parameters. Validate stores these and fills the table parameter from the
 * config's "PCG" layer when it fails validation. Execute passes the parameter values and that
 * loaded state to SharedSolver.ExecuteSolver with the tag "PCG", so ParameterInfo must have run,
 * through Validate, before Execute.
 */
namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers
{
    using ESRI.ArcGIS.Geodatabase;
    using ESRI.ArcGIS.Geoprocessing;
    using ESRI.ArcGIS.Geoprocessor;
    using ESRI.ArcGIS.esriSystem;
    using ESRI.ArcGIS.Carto;
    using ESRI.ArcGIS.DataSourcesFile;
    using System;
    using ESRI.ArcGIS.Controls;
    using System.Windows.Forms;
    using ESRI.ArcGIS.ArcMapUI;
    using System.Runtime.InteropServices;
    using System.Reflection;

    /// <summary>
    /// COM-visible geoprocessing function, reached only through IGPFunction because
    /// ClassInterfaceType.None is set.
    /// </summary>
    [Guid("942072CB-DB68-443b-86D5-EB1802E69D9D")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers.ExportSolverPCG")]
    public class ExportSolverPCG : IGPFunction
    {
        /// <summary>
        /// Set from ParameterInfo on Validate's first call and passed to SharedSolver in Execute;
        /// null until then.
        /// </summary>
        IArray m_Parameters = null;
        IGPUtilities m_GPUtilities = null;
        Geoprocessor m_gp;
        /// <summary>
        /// Config document path, falling back to GWConfig.GWXMlFile when the environment has none.
        /// </summary>
        string m_ahdName;
        /// <summary>
        /// Project name; an empty string when the environment gives null or empty.
        /// </summary>
        string m_ahProjName;
        /// <summary>
        /// Config manager created in ParameterInfo; Validate's lookups and Execute's call to
        /// SharedSolver both use it.
        /// </summary>
        ApFramework9.ApProgWorkMgr m_apProgMgr = null;
        string m_configNodeName;

        /// <summary>
        /// Returned as they are by the MetadataFile, HelpContext and HelpFile properties.
        /// </summary>
        string m_metadatafile = "ExportSolverPCG.xml";
        int m_HelpContextID = 7350006;
        string m_szHelpFile = "ArcHydroGW.chm";
        
        public ExportSolverPCG()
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
                return "Export Solver PCG";
            }
        }

        /// <summary>
        /// The export work happens in SharedSolver.ExecuteSolver; this method supplies the "PCG"
        /// tag and the state loaded by ParameterInfo, and turns any exception into a code-2 error.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                SharedSolver.ExecuteSolver("PCG", paramvalues, trackcancel, envMgr, message, m_GPUtilities, m_Parameters, m_configNodeName, m_ahProjName, m_ahdName, m_apProgMgr);
            }
            catch (Exception e)
            {
                message.AddError(2, e.Message);
            }
        }

        public IName FullName
        {
            get
            {
                // Looks the tool up by the same string that Name returns.
                IGPFunctionFactory AHGPFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)AHGPFactory.GetFunctionName("ExportSolverPCG");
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
                return "ExportSolverPCG";
            }
        }

        /// <summary>
        /// Each read reloads the config, replacing the shared fields, and returns null if the
        /// config has no "PCG" layer or if anything throws.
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
                    // Returns the node name used by the layer lookups and passed on to
                    // SharedSolver.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    //
                    //get the info from the current config file
                    //
                    IArray parameterArray = new ArrayClass();
                    IGPParameterEdit pGPParameterEdit;
                    string valueAsText = "";
                    ApFramework9.ApLayer pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PCG", ref valueAsText);
                    if (pApLayer is null)
                    {
                        return null;
                    }

                    // Index 0: the required table parameter, built from the config's "PCG" layer;
                    // Validate repairs this position.
                    pGPParameterEdit = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pApLayer,
                      "in_pcg_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    pGPParameterEdit.DisplayName = "Input PCG Table";
                    pGPParameterEdit.Category = "Solver";
                    parameterArray.Add(pGPParameterEdit);

                    // Index 1: the required output PCG file.
                    pGPParameterEdit = new GPParameterClass();
                    pGPParameterEdit.DataType = new DEFileTypeClass();
                    pGPParameterEdit.Value = (IGPValue)new DEFileClass();
                    pGPParameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pGPParameterEdit.DisplayName = "Output PCG File";
                    pGPParameterEdit.Name = "pcg_file";
                    pGPParameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameterArray.Add(pGPParameterEdit);

                    // Index 2: an optional one-column string value table for comments, with a
                    // column width of 100.
                    IGPValueTableType pGPVTType = new GPValueTableTypeClass();
                    IGPValueTable pGPVT = new GPValueTableClass();
                    IGPDataType pGPDType = new GPStringTypeClass();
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
                catch (Exception)
                {
                    return null;
                }
            }
        }

        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            //
            // Note: This procedures loads from ArcHydro gwconfig.xml
            //

            try
            {
                // Loads the parameters through ParameterInfo while m_Parameters is null, so the
                // config is loaded before Execute.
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
                pGPMessage = pMessages.GetMessage(0);
                // An error on message 0, the table parameter, leads to a fill from the config's
                // "PCG" layer. Validation then runs again so the returned messages match the new
                // value.
                if (pGPMessage.IsError())
                {
                    pGPEditValue = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(pGPEditValue);
                    ApFramework9.ApLayer pApLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PCG", ref valueAsText);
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
