/*
 * Defines a geoprocessing tool that builds a MODFLOW model's spatial features in a geodatabase by
 * chaining other geoprocessing tools. ParameterInfo describes twelve parameters and fills default
 * feature class names from the project's configuration XML. Validate caches that list and copies
 * the input geodatabase into the derived output parameter. Execute reads the parameters by
 * position, creates a feature dataset with the chosen spatial reference and imports the MODFLOW
 * tables. It then builds the boundary, Cell2D and Node2D feature classes in that order, each step
 * taking an earlier step's output. Execute validates against the list Validate cached, so Validate
 * has to run first.
 */
using System;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;

using System.IO;
using System.Runtime.InteropServices.ComTypes;
using ArcHydroGW.GPFactory;

using GWConfig;
using ApFramework9;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.APWR.ArcHydroGPTools;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Import
{
    /// <summary>
    /// These COM attributes give the class a fixed identity for registration;
    /// ClassInterfaceType.None exposes it only through the interfaces it implements.
    /// </summary>
    [Guid("4c8fb0b0-5d25-4f00-ba6d-7410a6459e8c")]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Import.ImportMODFLOWModel")]
    [ClassInterface(ClassInterfaceType.None)]
    public class ImportMODFLOWModelFunction : IGPFunction
    {
        #region Class Data
        /// <summary>
        /// Parameter definitions that Validate caches on first use and that Validate and Execute
        /// both pass to InternalValidate; the field is null until Validate runs.
        /// </summary>
        private IArray m_Parameters;
        private IGPUtilities m_GPUtilities;

        /// <summary>
        /// Configuration document path and project name, read from geoprocessing environment values
        /// each time ParameterInfo is built.
        /// </summary>
        private string m_ahdName;
        private string m_ahProjName;

        /// <summary>
        /// Configuration manager and the node name its LoadXml returns; ParameterInfo uses both to
        /// look up default layer names.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr;
        private string m_configNodeName;
        /// <summary>
        /// Used only to read environment values; Execute creates its own geoprocessor to run the
        /// tools.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;

        private string m_metadatafile = "ImportMODFLOWModel.xml";
        private int m_HelpContextID = 7330026;
        private string m_szHelpFile = "ArcHydroGW.chm";
        #endregion
    
        #region Constructor
        public ImportMODFLOWModelFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }
        #endregion

        #region IGPFunction Members

        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Import MODFLOW Model"; }
        }

        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            // Checks the supplied values against the cached definitions without updating them.
            // Only the first message is tested; if it is an error, Execute does nothing, not even
            // the view refresh.
            IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

            IGPParameter gpParam;
            IGPMessage validateMessage = validateMessages.GetMessage(0);

            if (!validateMessage.IsError())
            {
                try
                {

                    // Get the input geodatabase
                    gpParam = (IGPParameter)paramvalues.get_Element(0);
                    IGPValue gpfldvalue = m_GPUtilities.UnpackGPValue(gpParam);

                    // A null dataset casts to null and is caught below. A dataset that is not a
                    // workspace makes these casts throw, and the outer catch reports that as an
                    // error.
                    IDataset inputDS = m_GPUtilities.OpenDataset(gpfldvalue);
                    IWorkspace2 geoWS2 = (IWorkspace2)inputDS;
                    IWorkspace geoWS = (IWorkspace)inputDS;

                    if (geoWS == null)
                    {
                        message.AddError(2, "Could not open geodatabase");
                        return;
                    }

                    //Get Geodatabase
                    string geodatabase = gpParam.Value.GetAsText();

                    //Get Executable
                    gpParam = (IGPParameter)paramvalues.get_Element(1);
                    gpfldvalue = m_GPUtilities.UnpackGPValue(gpParam);

                    // The executable path is passed unchanged to the table import tool below.
                    string exe = gpParam.Value.GetAsText();

                    //Get Name File
                    gpParam = (IGPParameter)paramvalues.get_Element(2);
                    gpfldvalue = m_GPUtilities.UnpackGPValue(gpParam);

                    // The name file path is also handed straight to the table import step.
                    string namefile = gpParam.Value.GetAsText();

                    //Get Feature Dataset
                    gpParam = (IGPParameter)paramvalues.get_Element(3);
                    gpfldvalue = m_GPUtilities.UnpackGPValue(gpParam);

                    // Used both as the new feature dataset's name and as the middle part of each
                    // output feature class path.
                    string featurds = gpParam.Value.GetAsText();
                    
                    //Get SpatialReference
                    gpParam = (IGPParameter)paramvalues.get_Element(4);
                    gpfldvalue = m_GPUtilities.UnpackGPValue(gpParam);
                    // The spatial reference arrives as text; it is written out below and read back
                    // through the PRJ-file factory method.
                    string osriRef = gpParam.Value.GetAsText();

                    //Replace all single quotes with double quotes before writing the spatial reference to a file.
                    char singlequote = '\'';
                    char doublequote = '"'; 
                    osriRef = osriRef.Replace(singlequote, doublequote);

                    //We need to move osriRef (a string) into a temporary file so that we can use it with the CreateESRISpatialReferenceFromPRJFile function
                    string tempPRJFile = System.IO.Path.GetTempFileName();
                    TextWriter tw = new StreamWriter(tempPRJFile);
                    tw.WriteLine(osriRef);
                    tw.Close();

                    //Creat the spatial reference from it.
                    ISpatialReferenceFactory3 pSpatialRef =
                        new SpatialReferenceEnvironmentClass();
                    // This spatial reference is handed to the feature dataset creation step below.
                    ISpatialReference outspatial = pSpatialRef.CreateESRISpatialReferenceFromPRJFile(tempPRJFile);

                    //Get X Origin
                    gpParam = (IGPParameter)paramvalues.get_Element(5);

                    string originx_text = gpParam.Value.GetAsText();
                    double originx;
                    // double.TryParse without a format provider uses the current culture, so the
                    // decimal separator follows the machine's settings. A value that cannot be
                    // parsed stops the tool with an error before anything is created.
                    if (!double.TryParse(originx_text, out originx))
                    {
                        message.AddError(2, "Could not get X Origin");
                        return;
                    }

                    //Get Y Origin
                    gpParam = (IGPParameter)paramvalues.get_Element(6);

                    string originy_text = gpParam.Value.GetAsText();
                    double originy;
                    // Same culture-dependent parsing and early return as the X origin.
                    if (!double.TryParse(originy_text, out originy))
                    {
                        message.AddError(2, "Could not get Y Origin");
                        return;
                    }

                    //Get Angle
                    gpParam = (IGPParameter)paramvalues.get_Element(7);

                    string angle_text = gpParam.Value.GetAsText();
                    double angle;
                    // The parameter's domain already limits the angle to 0 through 360; here the
                    // value is only parsed and passed to the boundary step.
                    if (!double.TryParse(angle_text, out angle))
                    {
                        message.AddError(2, "Could not get Angle");
                        return;
                    }

                    //Get ModelBoundary FC Name
                    gpParam = (IGPParameter)paramvalues.get_Element(8);
                    gpfldvalue = m_GPUtilities.UnpackGPValue(gpParam);
                    // The three output names are plain strings taken from the unpacked values, and
                    // each becomes a feature class name inside the new feature dataset.
                    string modelboundaryfc = gpfldvalue.GetAsText();

                    //Get ModelCell2D FC Name
                    gpParam = (IGPParameter)paramvalues.get_Element(9);
                    gpfldvalue = m_GPUtilities.UnpackGPValue(gpParam);
                    string modelcell2dfc = gpfldvalue.GetAsText();

                    //Get ModelNode2D FC Name
                    gpParam = (IGPParameter)paramvalues.get_Element(10);
                    gpfldvalue = m_GPUtilities.UnpackGPValue(gpParam);
                    string modelnode2dfc = gpfldvalue.GetAsText();

                    bool successFlag = false;

                    try
                    {
                        //Create Feature Dataset
                        ESRI.ArcGIS.Geoprocessor.Geoprocessor geoproc = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
                        IVariantArray fdarray = new ESRI.ArcGIS.esriSystem.VarArrayClass();
                        // Arguments: workspace, new dataset name, spatial reference.
                        fdarray.Add(geoWS);
                        fdarray.Add(featurds);
                        fdarray.Add(outspatial);

                        ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult results = (ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult)geoproc.Execute("CreateFeatureDataset_management", fdarray, null);

                        if (results == null)
                        {
                            message.AddError(2, "Error creating feature dataset");
                            return;
                        }

                        //Import MODFLOW Tables
                        fdarray = new ESRI.ArcGIS.esriSystem.VarArrayClass();
                        // Arguments: executable, name file, and the geodatabase text from
                        // parameter 0.
                        fdarray.Add(exe);
                        fdarray.Add(namefile);
                        fdarray.Add(geodatabase);

                        IGeoProcessorResult results2 = (IGeoProcessorResult)geoproc.Execute("ImportMODFLOWTables_Groundwater", fdarray, null);
                        if (results2 == null)
                        {
                            message.AddError(2, "Error importing modflow tables");
                            return;
                        }

                        // The DISVars and DELRC paths point at tables in the geodatabase root; the
                        // boundary and Cell2D steps both read them.
                        string gdbpath = geoWS.PathName;
                        string disvarstable = gdbpath + "\\DISVars";
                        string delrctable = gdbpath + "\\DELRC";
                        
                        //Create Boundary FC
                        string modelboundaryfc_full = gdbpath + "\\" + featurds + "\\" + modelboundaryfc;

                        fdarray = new ESRI.ArcGIS.esriSystem.VarArrayClass();
                        fdarray.Add(disvarstable);
                        fdarray.Add(delrctable);
                        fdarray.Add(originx);
                        fdarray.Add(originy);
                        fdarray.Add(angle);
                        fdarray.Add(modelboundaryfc_full);

                        // The origin and angle are passed together with the two tables; the
                        // boundary output is then an input of the Cell2D step.
                        IGeoProcessorResult results3 = (IGeoProcessorResult)geoproc.Execute("DISToBoundary_Groundwater", fdarray, null);

                        if (results3 == null)
                        {
                            message.AddError(2, "Error creating Boundary feature class");
                            return;
                        }

                        //Create Cell2d Features
                        string modelcell2dfc_full = gdbpath + "\\" + featurds + "\\" + modelcell2dfc;
                        fdarray = new ESRI.ArcGIS.esriSystem.VarArrayClass();
                        fdarray.Add(modelboundaryfc_full);
                        fdarray.Add(disvarstable);
                        fdarray.Add(delrctable);
                        fdarray.Add(modelcell2dfc_full);

                        // Takes the boundary feature class created just before, so these two steps
                        // cannot be swapped.
                        IGeoProcessorResult results4 = (IGeoProcessorResult)geoproc.Execute("CreateMODFLOWCell2D_Groundwater", fdarray, null);
                        if (results4 == null)
                        {
                            message.AddError(2, "Error creating Cell2D features");
                            return;
                        }

                        //Create Node2d Features
                        string modelnode2dfc_full = gdbpath + "\\" + featurds + "\\" + modelnode2dfc;
                        fdarray = new ESRI.ArcGIS.esriSystem.VarArrayClass();
                        fdarray.Add(modelcell2dfc_full);
                        fdarray.Add(modelnode2dfc_full);

                        // Takes only the Cell2D feature class made in the previous step and the
                        // new Node2D path.
                        IGeoProcessorResult results5 = (IGeoProcessorResult)geoproc.Execute("CreateModflowNode2D_Groundwater", fdarray, null);
                        if (results5 == null)
                        {
                            message.AddError(2, "Error creating Node2D features");
                            return;
                        }

                        if (!successFlag)
                        {
                            return;
                        }
                    }
                    catch (Exception err)
                    {
                        // Failures inside the tool chain are reported here; the outer catch covers
                        // reading the parameters and building the spatial reference.
                        message.AddError(2, err.Message);
                    }
                }
                catch (Exception e)
                {
                    message.AddError(2, e.Message);
                }

                // Reached after a completed chain or a caught exception; the early returns above
                // skip it.
                m_GPUtilities.RefreshView();
            }
        }

        /// <summary>
        /// Resolved through the function factory by the same string that Name returns, so the two
        /// must stay in step.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                IGPFunctionFactory functionFactory = new AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName("ImportMODFLOWModel");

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
            // No license check is made, so the tool is always available.
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get
            {
                return "ImportMODFLOWModel";
            }
        }

        /// <summary>
        /// Builds the twelve parameter definitions in the order Execute and Validate index them.
        /// The order is: 0 input geodatabase, 1 executable, 2 name file, 3 feature dataset name, 4
        /// coordinate system, 5 and 6 origin X and Y, 7 angle, 8 to 10 output boundary, Cell2D and
        /// Node2D names, 11 derived output geodatabase. Inserting or reordering entries shifts
        /// those indexes in both methods. Each read reloads the configuration.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get
            {

                // Environment values take priority. Without a document name the configured default
                // XML file is used, and a missing project name becomes an empty string.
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
                m_apProgMgr = new ApProgWorkMgrClass();
                // LoadXml takes the path by reference and returns the configuration node name used
                // in the layer lookups below.
                m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();

                //Input Geodatabase
                IGPParameterEdit gpEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                gpEditParam.DataType = new DEWorkspaceTypeClass();
                gpEditParam.Value = new DEWorkspaceClass();
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                gpEditParam.DisplayName = "Input Geodatabase";
                gpEditParam.Name = "in_geodatabase";
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameters.Add(gpEditParam);


                gpEditParam = new GPParameterClass();
                gpEditParam.DataType = new DEFileTypeClass();
                gpEditParam.Value = new DEFileClass();
                // The default executable path is the install path with MF2K\mf2k_ahgw.exe appended
                // directly, with no separator added.
                string currexe = GWConfig.GWConfig.GWInstallPath();
                currexe += @"MF2K\mf2k_ahgw.exe";

                IGPFileDomain fileDomain = new GPFileDomainClass();
                fileDomain.AddType("exe");
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                gpEditParam.DisplayName = "MODFLOW Analyst MF2K Executable";
                gpEditParam.Name = "mf2kexe";
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                gpEditParam.Domain = (IGPDomain)fileDomain;

                // Replaces the empty DEFileClass value set above, so the parameter starts out
                // holding the default executable path.
                gpEditParam.Value = new DEFileTypeClass().CreateValue(currexe);
                parameters.Add(gpEditParam);

                //Text File
                gpEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                gpEditParam.DataType = new DEFileTypeClass();
                gpEditParam.Value = new DEFileClass();

                fileDomain = new GPFileDomainClass();
                fileDomain.AddType("mfn");
                fileDomain.AddType("mfs");
                fileDomain.AddType("nam");
                fileDomain.AddType("*");
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                gpEditParam.DisplayName = "MODFLOW Project Name File";
                gpEditParam.Name = "namefile";
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                gpEditParam.Domain = (IGPDomain)fileDomain;
                parameters.Add(gpEditParam);

                //New Feature Dataset
                gpEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                gpEditParam.DataType = new GPStringTypeClass();
                gpEditParam.Value = new GPStringClass();
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                gpEditParam.DisplayName = "New Feature Dataset";
                gpEditParam.Name = "feature_ds";
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameters.Add(gpEditParam);

                //Coordinate System
                gpEditParam = new GPParameterClass();
                gpEditParam.DataType = new GPSpatialReferenceTypeClass();
                gpEditParam.Value = new GPSpatialReferenceClass();
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                gpEditParam.DisplayName = "Coordinate System";
                gpEditParam.Name = "spatial_reference";
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameters.Add(gpEditParam);

                //Origin X 
                gpEditParam = new GPParameterClass();
                gpEditParam.DataType = new GPDoubleTypeClass();
                gpEditParam.Value = new GPDoubleClass();
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                gpEditParam.DisplayName = "Origin X Coordinate";
                gpEditParam.Name = "origin_x";
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameters.Add(gpEditParam);

                //Origin Y 
                gpEditParam = new GPParameterClass();
                gpEditParam.DataType = new GPDoubleTypeClass();
                gpEditParam.Value = new GPDoubleClass();
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                gpEditParam.DisplayName = "Origin Y Coordinate";
                gpEditParam.Name = "origin_y";
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameters.Add(gpEditParam);

                //Angle double
                gpEditParam = new GPParameterClass();
                gpEditParam.DataType = new GPDoubleTypeClass();
                gpEditParam.Value = new GPDoubleClass();
                // Allows 0 through 360 with both ends inclusive, and accepts an empty value.
                IGPNumericDomain domain2 = new GPNumericDomainClass();
                domain2.LowLimit = 0;
                domain2.LowLimitInclusive = true;
                domain2.AllowEmpty = true;
                domain2.SetHighLimit(true, 360);
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                gpEditParam.DisplayName = "Angle of Rotation";
                gpEditParam.Name = "angle";
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                gpEditParam.Domain = (IGPDomain)domain2;
                parameters.Add(gpEditParam);

                //Output MODFLOW Boundary Feature Class
                gpEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                gpEditParam.DataType = new ESRI.ArcGIS.Geoprocessing.GPStringTypeClass();
                gpEditParam.Value = new ESRI.ArcGIS.Geoprocessing.GPStringClass();
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                gpEditParam.DisplayName = "Output Boundary Feature Class";
                gpEditParam.Name = "out_boundary";
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                gpEditParam.Category = "Output MODFLOW Features";

                string tempval = "";
                // Looks up the configured BOUNDARY layer for this project and uses its Name as the
                // default feature class name; the Cell2D and Node2D parameters below do the same
                // with their own keys.
                ApLayer CALC = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref tempval);
                IGPString gpfeaSourcestr = new GPStringClass();
                gpfeaSourcestr.Value = CALC.Name;
                gpEditParam.Value = (IGPValue)gpfeaSourcestr;
                parameters.Add(gpEditParam);

                //Output MODFLOW Cell2D Feature Class
                gpEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                gpEditParam.DataType = new ESRI.ArcGIS.Geoprocessing.GPStringTypeClass();
                gpEditParam.Value = new ESRI.ArcGIS.Geoprocessing.GPStringClass();
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                gpEditParam.DisplayName = "Output Cell2D Feature Class";
                gpEditParam.Name = "out_cell2d";
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                gpEditParam.Category = "Output MODFLOW Features";

                gpEditParam.DisplayName = "Output MODFLOW Cell2D Feature Class";
                CALC = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELL2D", ref tempval);
                gpfeaSourcestr = new GPStringClass();
                gpfeaSourcestr.Value = CALC.Name;
                gpEditParam.Value = (IGPValue)gpfeaSourcestr;
                parameters.Add(gpEditParam);

                //Output MODFLOW Node2D Feature Class
                gpEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                gpEditParam.DataType = new ESRI.ArcGIS.Geoprocessing.GPStringTypeClass();
                gpEditParam.Value = new ESRI.ArcGIS.Geoprocessing.GPStringClass();
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                gpEditParam.DisplayName = "Output Node2D Feature Class";
                gpEditParam.Name = "out_node2d";
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                gpEditParam.Category = "Output MODFLOW Features";

                gpEditParam.DisplayName = "Output MODFLOW Node2D Feature Class";
                CALC = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "NODE2D", ref tempval);
                gpfeaSourcestr = new GPStringClass();
                gpfeaSourcestr.Value = CALC.Name;
                gpEditParam.Value = (IGPValue)gpfeaSourcestr;
                parameters.Add(gpEditParam);

                //Output MODFLOW Geodatabase
                gpEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                gpEditParam.DataType = new ESRI.ArcGIS.Geodatabase.DEWorkspaceTypeClass();
                gpEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                gpEditParam.DisplayName = "Output Geodatabase";
                gpEditParam.Name = "out_geodatabase";
                // Derived, so the user does not enter it; Validate fills it with a copy of the
                // input geodatabase.
                gpEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                parameters.Add(gpEditParam);

                return parameters;
            }
        }

        /// <summary>
        /// Caches the definitions on the first call and runs the standard validation. It then
        /// copies the input geodatabase value into parameter 11, so the tool reports that
        /// geodatabase as its output.
        /// </summary>
        public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            if (m_Parameters == null)
            {
                m_Parameters = ParameterInfo;
            }
            IGPMessages validateMessages;
            validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            IGPParameter gpParam = (IGPParameter)paramvalues.get_Element(0);
            IGPValue gpfldvalue = m_GPUtilities.UnpackGPValue(gpParam);
            IClone gpclonefldvalue = (IClone)gpfldvalue;
            // Cloned so the output parameter holds its own value object instead of sharing the
            // input's.
            IGPValue gpoutval = (IGPValue)gpclonefldvalue.Clone();
            gpParam = (IGPParameter)paramvalues.get_Element(11);
            m_GPUtilities.PackGPValue(gpoutval, gpParam);
            
            // The message collection is cast to a single message to test its error state; both
            // branches return the full collection.
            IGPMessage validateMessage = (IGPMessage)validateMessages;
            if (validateMessage.IsError())
            {
                return validateMessages;
            }

            return validateMessages;
        }

        #endregion
    }
}
