/*
 * Builds a MODFLOW feature layer as a geoprocessing tool by pairing cell or node features with a
 * MODFLOW table and handing the work to a worker routine. ParameterInfo loads the groundwater
 * configuration document named by environment values and defines ten parameters, two of which (the
 * basic and cell index tables) come from configuration layers. Validate caches those definitions,
 * gives the output a unique default name, and records in instance fields whether the features and
 * table carry an IJK or an IJ field. Execute reads m_Parameters and those index fields, so it
 * depends on Validate having run for the same inputs. It then repairs the two configuration
 * parameters if needed, opens every input, and may build an IBOUND union table. Finally it calls
 * the worker, adds the result to the map and writes the configuration node back to the document.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geometry;
using ArcHydroGW.Utilities;
using ApHydroGPTools = ESRI.APWR.ArcHydroGPTools;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Views
{
    /// <summary>
    /// Gives the class a fixed COM identity and ProgID; ClassInterfaceType.None exposes it to COM
    /// only through the interfaces it implements, here IGPFunction.
    /// </summary>
    [Guid("6154f373-7211-4030-885a-0589a3a04929")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId(
    "ArcHydroGW.ModflowAnalyst.GPtoolkit.Views.MakeMODFLOWFeatureLayer")]
    public class MakeMODFLOWFeatureLayer : IGPFunction
    {
        /// <summary>
        /// Value assigned to MustExist on every field that Execute declares for the CELLINDEX and
        /// BASIC layers, so all eight field declarations share one setting.
        /// </summary>
        private const short MustExistInXml = 3;

        /// <summary>
        /// Parameter definitions that Validate takes from ParameterInfo on its first call; Execute
        /// passes them to InternalValidate as the template that incoming values are checked
        /// against.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Shared helper for unpacking and packing parameter values, opening datasets, existence
        /// checks and adding output to the map, used by every method here.
        /// </summary>
        private IGPUtilities m_GPUtilities;
        private string m_metadatafile = "MakeMODFLOWFeatureLayer.xml";
        /// <summary>
        /// Configuration document path, read from the ahgwdocument environment value or else from
        /// GWConfig; set in ParameterInfo and used again when Execute saves the configuration node.
        /// </summary>
        private string m_ahdName; 
        /// <summary>
        /// Project name from the ahgwprojectname environment value, or empty when that value is
        /// unset; passed to every ApConfigGP lookup.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Created and loaded in ParameterInfo, passed by ref to the ApConfigGP calls, and its XML
        /// manager writes the configuration back at the end of a successful Execute.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml; it selects which part of the configuration document the
        /// BASIC and CELLINDEX lookups read.
        /// </summary>
        private string m_configNodeName;
        /// <summary>
        /// Used only to read the two environment values in ParameterInfo.
        /// </summary>
        private Geoprocessor m_gp;

        /// <summary>
        /// Field positions of IJK and IJ in the input features, or -1 when the field is absent or
        /// Validate has not yet seen a feature input; Execute turns them into an index name for the
        /// worker.
        /// </summary>
        int idx_Feature_IJK = -1;
        int idx_Feature_IJ = -1;
        /// <summary>
        /// Same as the feature indexes, but for the MODFLOW table; Validate sets them from
        /// parameter 1.
        /// </summary>
        int idx_Table_IJK = -1;
        int idx_Table_IJ = -1;

        /// <summary>
        /// Values returned unchanged by HelpContext and HelpFile.
        /// </summary>
        int m_HelpContextID = 7350024;
        string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// The argument order and types must match the worker library's function exactly, so any
        /// change here must also be made in AHGW_Worker.
        /// </summary>
        static bool fnMakeMFFeatureLayer(
            [MarshalAs(UnmanagedType.IUnknown)] object ipInputFC,
            [MarshalAs(UnmanagedType.IUnknown)] object ipMFTable,
            [MarshalAs(UnmanagedType.IUnknown)] object ipBasicTable,
            [MarshalAs(UnmanagedType.IUnknown)] object ipIndexTable,
            [MarshalAs(UnmanagedType.IUnknown)] object ipEnvMgr,
            [MarshalAs(UnmanagedType.IUnknown)] object ipGPUtil,
            [MarshalAs(UnmanagedType.IUnknown)] object pGPTrackCancel,
            string szOutputLayer,
            [MarshalAs(UnmanagedType.IUnknown)] object ipGPMessages,
            string szFields,
            string szSQLExpression,
            string szTableName,
            string szBasicTableName,
            string szIndexTableName,
            string szFCIndex,
            string szTableIndex,
            [MarshalAs(UnmanagedType.IUnknown)] object UnionTable,
            string szUnionTable,
            int lActive,
            int nLayerNum,
            int nVersion92        ) => AHGW_Worker.Worker.fnMakeMFFeatureLayer(ipInputFC, ipMFTable, ipBasicTable, ipIndexTable, ipEnvMgr, ipGPUtil, pGPTrackCancel, szOutputLayer, ipGPMessages, szFields, szSQLExpression, szTableName, szBasicTableName, szIndexTableName, szFCIndex, szTableIndex, UnionTable, szUnionTable, lActive, nLayerNum, nVersion92);


        /// <summary>
        /// Creates only the helpers; configuration and parameter definitions are loaded later, when
        /// ParameterInfo is read.
        /// </summary>
        public MakeMODFLOWFeatureLayer()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
        }

        #region IGPFunction Members

        /// <summary>
        /// Returning null means the tool supplies no custom dialog class.
        /// </summary>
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
                return "Make MODFLOW Feature Layer";
            }
        }

        /// <summary>
        /// Runs in three stages: revalidate and repair the two configuration-driven table
        /// parameters, read and open each input, then call the worker and publish the output. Each
        /// detected failure adds an error with code 2 to message and returns without throwing;
        /// exceptions inside the try block are caught and reported the same way.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            //detect version to use 9.2 or 9.3 workspace stuff
            bool isVersion92 = GWConfig.GWConfig.IsVersion92();
            // The worker takes the version flag as an int, so the bool is turned into 1 or 0.
            int iVersion92 = 0;
            if (isVersion92)
                iVersion92 = 1;
            else
                iVersion92 = 0;
            
            // This only warns; execution continues under 9.2.
            if (isVersion92)
                message.AddWarning("This tool is intended for use in ArcGIS 9.3 or later versions");

            // InternalValidate yields one message per parameter, so GetMessage(3) and
            // GetMessage(4) below report on in_basic and in_cellindex.
            IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

            // ************************
            //this is only really necessary in the first run and then modifed by ESRI's validate methods.
            bool fromConfig = false;
            // Receives the configuration node name chosen by GetApLayer and is then handed to
            // GPValueFromApLayer for the same layer.
            string newConfigNodeName = "";
            IGPMessage tmpmsg = (IGPMessage)validateMsgs;
            // When in_basic fails validation, its value is rebuilt from the BASIC layer of the
            // configuration instead of ending the run straight away.
            tmpmsg = validateMsgs.GetMessage(3);
            if (tmpmsg.IsError())
            {
                IGPParameter2 outParam = (IGPParameter2)paramvalues.get_Element(3);
                m_GPUtilities.UnpackGPValue(outParam);
                // Looks up the BASIC layer description for the current configuration node and
                // project.
                ApFramework9.ApLayer apLayer = ApHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref newConfigNodeName);

                //Get a GP value from the outParam, and update it using the ApLayer
                IGPValue gpval = ApHydroGPTools.ApConfigGP.GPValueFromApLayer(newConfigNodeName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                // Writes the configuration value into parameter 3 of paramvalues, so later reads
                // of that parameter in this method see the repaired table.
                m_GPUtilities.PackGPValue(gpval, outParam);
                // Records that a parameter was replaced, which triggers a second validation below.
                fromConfig = true;
            }
            // Same repair as for in_basic, but for in_cellindex (parameter 4) using the CELLINDEX
            // configuration layer.
            tmpmsg = validateMsgs.GetMessage(4);
            if (tmpmsg.IsError())
            {
                IGPParameter2 outParam = (IGPParameter2)paramvalues.get_Element(4);
                m_GPUtilities.UnpackGPValue(outParam);
                ApFramework9.ApLayer apLayer = ApHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref newConfigNodeName);
                IGPValue gpval = ApHydroGPTools.ApConfigGP.GPValueFromApLayer(newConfigNodeName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                m_GPUtilities.PackGPValue(gpval, outParam);
                fromConfig = true;
            }
            // Validation runs again so the checks below judge the repaired values rather than the
            // earlier messages.
            if (fromConfig)
                validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            // ************************

            bool returnMessages = false;

            // Both table parameters are checked before returning, so a run with two bad tables
            // reports both errors at once.
            tmpmsg = validateMsgs.GetMessage(3);
            if (tmpmsg.IsError())
            {
                message.AddError(2, "in_basic not defined properly");
                returnMessages = true;
            }
            tmpmsg = validateMsgs.GetMessage(4);
            if (tmpmsg.IsError())
            {
                message.AddError(2, "in_cellindex not defined properly");
                returnMessages = true;
            }

            if (returnMessages)
                return;
            try
            {
                Geoprocessor pGeoprocessor = new Geoprocessor();

                // Get Parameters.

                IGPParameter2 pInputFCParam = (IGPParameter2)paramvalues.get_Element(0);
                String szInputFC = pInputFCParam.Value.GetAsText();
                // The unpacked value may be a layer or a path; DecodeFeatureLayer resolves it to
                // the feature class that is passed to the worker.
                IGPValue infcval = m_GPUtilities.UnpackGPValue(pInputFCParam);
                IFeatureClass fc;
                IQueryFilter qf;
                m_GPUtilities.DecodeFeatureLayer(infcval, out fc, out qf);
                if (fc == null)
                {
                    message.AddError(2, "Could not open input Features dataset.");
                    return;
                }

                IGPParameter2 pInputTableParam = (IGPParameter2)paramvalues.get_Element(1);
                // This text is sent to the worker as szTableName.
                String szInputTable = pInputTableParam.Value.GetAsText();
                IGPValue intabval = m_GPUtilities.UnpackGPValue(pInputTableParam);
                // OpenDataset gives back an IDataset that is cast to ITable; the null check below
                // stops the run when no dataset was opened.
                IDataset pMFTabDataset = m_GPUtilities.OpenDataset(intabval);
                ITable pMFTable = (ITable)pMFTabDataset;
                if (pMFTable == null)
                {
                    message.AddError(2, "Could not open input MODFLOW table.");
                    return;
                }

                IGPParameter2 pFieldsParam = (IGPParameter2)paramvalues.get_Element(2);
                // Text of the chosen field list, passed on unchanged as szFields.
                String szFields = pFieldsParam.Value.GetAsText();

                IGPParameter2 pBasicTableParam = (IGPParameter2)paramvalues.get_Element(3);
                String szBasicTableName = pBasicTableParam.Value.GetAsText();

                IGPValue pBasicTabV = null;
                IDataset pBasicTabDataset = null;
                ITable pBasicTable = null;
                // The basic table is opened only when its name text is non-empty; otherwise
                // pBasicTabV and pBasicTable stay null, and null is what reaches layerGPVals and
                // the worker.
                if(szBasicTableName.Length >0)
                {
                    pBasicTabV = m_GPUtilities.UnpackGPValue(pBasicTableParam);
                    pBasicTabDataset = m_GPUtilities.OpenDataset(pBasicTabV);
                    pBasicTable = (ITable)pBasicTabDataset;
                    if (pBasicTable == null)
                    {
                        message.AddError(2, "Could not open the Basic table.");
                        return;
                    }
                }

                IGPParameter2 pIndexTableParam = (IGPParameter2)paramvalues.get_Element(4);
                String szIndexTableName = pIndexTableParam.Value.GetAsText();

                IGPValue pIndexTabV = null;
                IDataset pIndexTabDataset = null;
                ITable pIndexTable = null;
                // Same rule for the cell index table: an empty name leaves pIndexTabV and
                // pIndexTable null.
                if (szIndexTableName.Length > 0)
                {
                    pIndexTabV = m_GPUtilities.UnpackGPValue(pIndexTableParam);
                    pIndexTabDataset = m_GPUtilities.OpenDataset(pIndexTabV);
                    pIndexTable = (ITable)pIndexTabDataset;
                    if (pIndexTable == null)
                    {
                        message.AddError(2, "Could not open the Index table.");
                        return;
                    }
                }

                IGPParameter2 pOutLayerParam = (IGPParameter2)paramvalues.get_Element(5);
                // Name from parameter 5 that the worker gives to the layer it creates.
                String szOutputLayer = pOutLayerParam.Value.GetAsText();

                IGPParameter2 pFilterParam = (IGPParameter2)paramvalues.get_Element(6);
                // Optional SQL filter, passed to the worker as szSQLExpression.
                String szFilter = pFilterParam.Value.GetAsText();

                IGPParameter2 pLayerParam = (IGPParameter2)paramvalues.get_Element(7);
                String szLayer = pLayerParam.Value.GetAsText();
                int lLayer;
                // An empty grid layer becomes 0, and 0 is one of the conditions for building the
                // IBOUND union. For example, "5" parses to 5, while text that is not an integer
                // ends Execute through the return below without adding a message.
                if(szLayer=="")
                    lLayer=0;
                else{
                    if(!(Int32.TryParse(szLayer, out lLayer)))
                        return;
                }

                IGPParameter2 pActiveCellsParam = (IGPParameter2)paramvalues.get_Element(8);
                String szActiveCells = pActiveCellsParam.Value.GetAsText();
                // Convert.ToBoolean accepts "true" or "false" in any letter case; any other text
                // throws FormatException, which the catch below reports.
                bool activeCells = Convert.ToBoolean(szActiveCells);
                int lActive_Cells = 0;
                if(activeCells)
                    lActive_Cells = 1;

                // Derived output parameter 9; after the layer is added to the map it is packed
                // with a table view named after that layer.
                IGPParameter2 pOutputLayerParam = (IGPParameter2)paramvalues.get_Element(9);
                IGPValue outLayerVal = m_GPUtilities.UnpackGPValue(pOutputLayerParam);
                pOutputLayerParam.Value.GetAsText();

                // Get the basic and cellindex tables, need to figure out their workspace to 
                // pass to the C++ function (which copies the tables to a memory workspace).
                //to support 9.3 we need the relevant ApLayer info to get an explicit workspace
                System.Collections.Hashtable layerGPVals = new Hashtable ();
                
                // Collection of layer descriptions handed to GetApLayersByGPValueCollection
                // together with layerGPVals, which maps each layer tag to the GP value the user
                // supplied for that table.
                ApFramework9.ApLayers apLayers = new ApFramework9.ApLayersClass();
                ApFramework9.ApFields apFields;
                ApFramework9.ApField apField;
                ApFramework9.ApLayer apLayer;
                // nm serves as both the field tag and the collection key, because the Add calls
                // take it by ref.
                String nm = "";
                
                // CELLINDEX
                apLayer = new ApFramework9.ApLayerClass();
                // CELLINDEX is declared with the fields I, J, K, IJ and IJK.
                apLayer.TagName = "CELLINDEX";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                nm = "I";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = nm;
                apField.MustExist = MustExistInXml;
                apFields.Add(ref apField, ref nm);

                nm = "J";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = nm;
                apField.MustExist = MustExistInXml;
                apFields.Add(ref apField, ref nm);

                nm = "K";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = nm;
                apField.MustExist = MustExistInXml;
                apFields.Add(ref apField, ref nm);

                nm = "IJ";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = nm;
                apField.MustExist = MustExistInXml;
                apFields.Add(ref apField, ref nm);

                nm = "IJK";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = nm;
                apField.MustExist = MustExistInXml;
                apFields.Add(ref apField, ref nm);

                nm = apLayer.TagName;
                apLayers.Add(ref apLayer, ref nm);
                // Keyed by the layer tag; the value is null when no cell index table name was
                // given.
                layerGPVals.Add(apLayer.TagName, pIndexTabV);
                
                // BASIC
                apLayer = new ApFramework9.ApLayerClass();
                // BASIC is declared with the fields IBOUND, STRT and IJK.
                apLayer.TagName = "BASIC";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                nm = "IBOUND";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = nm;
                apField.MustExist = MustExistInXml;
                apFields.Add(ref apField, ref nm);

                nm = "STRT";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = nm;
                apField.MustExist = MustExistInXml;
                apFields.Add(ref apField, ref nm);

                nm = "IJK";
                apField = new ApFramework9.ApFieldClass();
                apField.TagName = nm;
                apField.MustExist = MustExistInXml;
                apFields.Add(ref apField, ref nm);

                nm = apLayer.TagName;
                apLayers.Add(ref apLayer, ref nm);
                layerGPVals.Add(apLayer.TagName, pBasicTabV);

                string outputNewConfigNodeName = "";
                // The configuration lookup takes the layer collection and the tag-to-value map
                // together; whatever text comes back in outputNewConfigNodeName is treated below
                // as an error.
                ApHydroGPTools.ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, layerGPVals, ref outputNewConfigNodeName);
                // A non-empty result is reported verbatim as an error and stops the run before the
                // worker is called.
                if (outputNewConfigNodeName.Length > 0)
                {
                    message.AddError(2, outputNewConfigNodeName);
                    return;
                }

                // Each index name is "IJK" when only the IJK field was found, "IJ" when only IJ
                // was found, and empty otherwise. For example, features with IJ at position 3 and
                // no IJK (-1) give "IJ".
                string sIndex = "";
                string sIndexTab = "";
                
                if ((idx_Feature_IJK != -1) && (idx_Feature_IJ == -1))  //have IJK stuff
                    sIndex = "IJK";
                else if ((idx_Feature_IJK == -1) && (idx_Feature_IJ != -1))  //have IJ stuff
                    sIndex = "IJ";

                if ((idx_Table_IJK != -1) && (idx_Table_IJ == -1))  //have IJK stuff
                    sIndexTab = "IJK";
                if ((idx_Table_IJK == -1) && (idx_Table_IJ != -1))  //have IJ stuff
                    sIndexTab = "IJ";


                // The union table is built only when active cells are requested, no grid layer is
                // chosen (lLayer 0) and both inputs are keyed by IJ. In every other case the
                // worker receives a null table and an empty name.
                ITable pUnionTable = null;
                string szUnionTableName="";
                if (activeCells == true && lLayer == 0 && sIndex == "IJ" && sIndexTab == "IJ")
                {
                    // GetIBoundUnion forms its input paths from this workspace path and each
                    // table's dataset name, so the cell index table is looked up by name in the
                    // same workspace as the basic table.
                    String sWorkspace = pBasicTabDataset.Workspace.PathName;
                    // validateMsgs is passed by ref; GetIBoundUnion adds its missing-field errors
                    // to that collection.
                    pUnionTable = GetIBoundUnion(pBasicTable, pIndexTable, sWorkspace, ref validateMsgs);
                    if (pUnionTable == null)
                    {
                        message.AddError(2, "Could not create the IBOUND union table.");
                        return;
                    }
                    // The union table's name is taken from its full dataset name and sent to the
                    // worker as szUnionTable.
                    IDataset iDataset = (IDataset)pUnionTable;
                    IDatasetName dsName = (IDatasetName)iDataset.FullName;
                    szUnionTableName = dsName.Name;
                }

                //detect version to use 9.2 or 9.3 workspace stuff
                if (isVersion92)
                    iVersion92 = 1;
                else
                    iVersion92 = 0;
                 

                // The worker is given message and trackcancel along with the opened inputs. sIndex
                // and sIndexTab travel as the feature and table index names, and when it returns
                // false Execute stops before adding to the map or saving the configuration.
                bool success =
                fnMakeMFFeatureLayer(fc,
                    pMFTable,
                    pBasicTable,
                    pIndexTable,
                    envMgr,
                    m_GPUtilities,
                    trackcancel,
                    szOutputLayer,
                    message,
                    szFields,
                    szFilter,
                    szInputTable,
                    szBasicTableName,
                    szIndexTableName,
                    sIndex,
                    sIndexTab,
                    pUnionTable,
                    szUnionTableName,
                    lActive_Cells,
                    lLayer,
                    iVersion92);
                if (!success) return;

                // Map output happens only when the geoprocessing environment allows adding to the
                // map.
                if (m_GPUtilities.CanAddToMap())
                {
                    IGPValue pOutV;
                    // Add layer IF the Map target is ok and the requested layer is in a compatible GDB containing folder etc
                    IGPParameter pOutP = (IGPParameter)paramvalues.get_Element(5);
                    String szOutputLayer_legend = pOutP.Value.GetAsText();
                    // Turns the out_layer text into an output feature layer value that can be
                    // packed back and added to the map.
                    pOutV = m_GPUtilities.CreateParameterValue(szOutputLayer_legend,
                        new GPFeatureLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput);

                    string layerFile = StringHelper.StripPathFromFilename(szOutputLayer_legend);
                    // layerName, derived from the output text by the two StringHelper calls, is
                    // used both as the map layer name and as the text of the derived table view.
                    string layerName = StringHelper.StripExtensionFromFilename(layerFile);
                    m_GPUtilities.PackGPValue(pOutV, pOutP);
                    // Packing first stores the output layer value in parameter 5 before it is
                    // added to the map.
                    m_GPUtilities.AddToMap(pOutV, layerName , false, null);

                    //output the IJK table view
                    GPTableView pOutTV = new GPTableView();
                    pOutTV.SetAsText(layerName);
                    // Gives derived parameter 9 a table view named after the layer.
                    m_GPUtilities.PackGPValue(pOutTV, pOutputLayerParam);
                }

                // Writes the configuration node back to the document file; this happens after
                // every successful worker call, whether or not a layer was added to the map.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
                m_GPUtilities.RefreshView();
            }
            catch (Exception e)
            {
                // Any exception from the try block becomes an error message with code 2 and its
                // text.
                message.AddError(2, e.Message);
            }
        }

        /// <summary>
        /// Looks this tool up through the function factory by the same name that Name returns.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName("MakeMODFLOWFeatureLayer");
            }
        }

        /// <summary>
        /// Returning null supplies no custom renderer for any parameter.
        /// </summary>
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
        /// Reports the tool as licensed on every call.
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
                return "MakeMODFLOWFeatureLayer";
            }
        }

        /// <summary>
        /// Builds a new parameter array on each read, and as a side effect reloads the
        /// configuration into m_ahdName, m_ahProjName, m_apProgMgr and m_configNodeName, which
        /// Execute later relies on. It returns null when either the BASIC or CELLINDEX
        /// configuration layer is missing or when any step throws.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    //load the ah doc info from environment variables
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // When the environment gives no document, the default groundwater XML file
                    // from GWConfig is used.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";

                    m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    // Loading the document yields the node name that every later configuration
                    // lookup starts from.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    // Validate and Execute address parameters by their position (0 to 9), so the
                    // order of the Add calls below is fixed; DisplayOrder changes only how they
                    // are shown.
                    IArray parameterArray = new ESRI.ArcGIS.esriSystem.ArrayClass();
                    IGPParameterEdit pEditParam;
                    // Reused by both GetApLayer calls, each of which overwrites it with the node
                    // name for the layer just found.
                    string outputNewConfigNodeName="";


                    // PARAM 0 - in_features
                    pEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    // Parameter 0 accepts a feature layer of simple features with polygon, point
                    // or polyline geometry.
                    pEditParam.DataType = new GPFeatureLayerTypeClass();
                    pEditParam.Value = new GPFeatureLayerClass();
                    IGPFeatureClassDomain fcDomain = new GPFeatureClassDomainClass();
                    fcDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                    fcDomain.AddType(esriGeometryType.esriGeometryPolygon);
                    fcDomain.AddType(esriGeometryType.esriGeometryPoint);
                    fcDomain.AddType(esriGeometryType.esriGeometryPolyline);
                    pEditParam.Domain = (IGPDomain)fcDomain;
                    pEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pEditParam.DisplayName = "Input Cell/Node Features";
                    pEditParam.Name = "in_features";
                    pEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pEditParam.DisplayOrder = 1;
                    pEditParam.Domain = (IGPDomain)fcDomain;

                    parameterArray.Add(pEditParam);

                    // PARAM 1 - in_table
                    pEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    // Parameter 1 is a table view; Validate reads its IJK and IJ fields and its
                    // workspace.
                    pEditParam.DataType = new GPTableViewTypeClass();
                    pEditParam.Value = new GPTableViewClass();
                    pEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pEditParam.DisplayName = "Input MODFLOW Table";
                    pEditParam.Name = "in_table";
                    pEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pEditParam.DisplayOrder = 2;
                    parameterArray.Add(pEditParam);

                    //PARAM 2 - fields
                    IGPDataType optionalFieldNameDataType = new FieldTypeClass();
                    IGPMultiValue pOptionalFieldNameValues = new GPMultiValueClass();
                    pOptionalFieldNameValues.MemberDataType = optionalFieldNameDataType;

                    IGPMultiValueType pOptionalFieldNameType = new GPMultiValueTypeClass();
                    pOptionalFieldNameType.MemberDataType = optionalFieldNameDataType;

                    ESRI.ArcGIS.esriSystem.UID tableFieldsControl = GPUtils.GetMdFieldListControlUID();

                    pEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    pEditParam.DataType = (IGPDataType)pOptionalFieldNameType;
                    pEditParam.Value = (IGPValue)pOptionalFieldNameValues;
                    pEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pEditParam.DisplayName = "MODFLOW Table Fields of Interest";
                    pEditParam.Name = "fields";
                    pEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pEditParam.AddDependency("in_table");
                    pEditParam.DisplayOrder = 4;
                    pEditParam.ControlCLSID = tableFieldsControl;
                    parameterArray.Add(pEditParam);


                    // PARAM 3 - in_basic
                    ApFramework9.ApLayer layerBasic = ApHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref outputNewConfigNodeName);
                    if (layerBasic == null)
                        return null;
                    pEditParam = ApHydroGPTools.ApConfigGP.GetGPParameterFromApLayer(outputNewConfigNodeName, layerBasic, "in_basic",
                        esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    pEditParam.DisplayName = "Input Basic Table";
                    pEditParam.Category = "MODFLOW Tables";
                    pEditParam.DisplayOrder = 5;
                    parameterArray.Add(pEditParam);
                    

                    //PARAM 4 - in_cellindex
                    ApFramework9.ApLayer layerCI = ApHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref outputNewConfigNodeName);
                    if (layerCI == null)
                        return null;

                    pEditParam = ApHydroGPTools.ApConfigGP.GetGPParameterFromApLayer(outputNewConfigNodeName, layerCI, "in_cellindex",
                        esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    pEditParam.DisplayName = "Input CellIndex Table";
                    pEditParam.DisplayOrder = 6;
                    pEditParam.Category = "MODFLOW Tables";
                    parameterArray.Add(pEditParam);

                    //PARAM 5 - out_layer
                    pEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    // out_layer is a plain input string naming the layer to create; Validate fills
                    // in a unique default, and the real output is derived parameter 9.
                    pEditParam.DataType = new GPStringTypeClass();
                    pEditParam.Value = new GPStringClass();
                    pEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pEditParam.DisplayName = "Output MODFLOW Layer";
                    pEditParam.Name = ("out_layer");
                    pEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pEditParam.DisplayOrder = 7;

                    parameterArray.Add(pEditParam);

                    //PARAM 6 - filter
                    pEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    // Optional SQL expression that depends on in_table, so it is written against
                    // that table's fields.
                    pEditParam.DataType = new GPSQLExpressionTypeClass();
                    pEditParam.Value = new GPSQLExpressionClass();
                    pEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pEditParam.DisplayName = "Additional Filtering Expression";
                    pEditParam.Name = "filter";
                    pEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pEditParam.AddDependency("in_table");
                    pEditParam.DisplayOrder = 3;

                    parameterArray.Add(pEditParam);

                    //PARAM 7 - grid_layer (K)
                    pEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    // Optional grid layer number; Execute treats an empty value as 0.
                    pEditParam.DataType = new GPLongTypeClass();
                    pEditParam.Value = new GPLongClass();
                    pEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pEditParam.DisplayName = "Grid Layer (K)";
                    pEditParam.Name = "grid_layer";
                    pEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pEditParam.DisplayOrder = 7;
                    parameterArray.Add(pEditParam);

                    //PARAM 8 - active_cells
                    pEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    // Boolean shown through a coded domain, where true is ACTIVE_CELLS and false
                    // is ALL_CELLS.
                    pEditParam.DataType = new GPBooleanTypeClass();
                    pEditParam.Value = new GPBooleanClass();
                    IGPBoolean yesBool = new GPBooleanClass();
                    IGPBoolean noBool = new GPBooleanClass();
                    yesBool.Value = true;
                    noBool.Value = false;
                    IGPCodedValueDomain codedValDomain = new GPCodedValueDomainClass();
                    codedValDomain.AddCode((IGPValue)yesBool, "ACTIVE_CELLS");
                    codedValDomain.AddCode((IGPValue)noBool, "ALL_CELLS");
                    pEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pEditParam.DisplayName = "Only Active Cells";
                    pEditParam.Name = "active_cells";
                    pEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pEditParam.Domain = (IGPDomain)codedValDomain;
                    // The default is true, so active cells only is chosen unless the user changes
                    // it.
                    pEditParam.Value = (new GPBooleanTypeClass()).CreateValue("true");
                    parameterArray.Add(pEditParam);

                    //PARAM 9 - out_layer_derived
                    pEditParam = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    // Derived output feature layer; Validate copies the out_layer text into it so
                    // the output shows up under that name.
                    pEditParam.DataType = new GPFeatureLayerTypeClass();
                    pEditParam.Value = new GPFeatureLayerClass();
                    pEditParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pEditParam.DisplayName = "Output MODFLOW Layer";
                    pEditParam.Name = "out_layer_derived";
                    pEditParam.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                    parameterArray.Add(pEditParam);

                    return parameterArray;
                }
                catch (Exception)
                {
                    // Any exception while building the definitions yields null instead of a
                    // partial array.
                    return null;
                }
            }
        }

        /// <summary>
        /// Validates the inputs, assigns a default output name, mirrors that name into the derived
        /// output, and checks the output for an existing dataset. It also caches the IJK and IJ
        /// field positions of both inputs for Execute, and checks that features and table share one
        /// workspace and each carry exactly one of those keys. It returns null if anything throws.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            try
            {
                bool gotUniqueName = false;

                // The definitions are loaded once and kept for later Validate and Execute calls.
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;

                IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                // Get the output parameter.
                IGPParameter outputParameter = (IGPParameter)paramvalues.get_Element(5);
                string outputDatasetName = outputParameter.Value.GetAsText();

                if (updateValues)
                {
                    // want to update the output layer name from null to the default unique name
                    IGPValue gpValue = m_GPUtilities.UnpackGPValue(outputParameter);
                    // The value is cloned, changed, and then packed back, rather than edited in
                    // place.
                    IClone cloneValue = (IClone)gpValue;
                    IGPValue newGpVal = (IGPValue)cloneValue.Clone();

                    // If the output is null and this parameter hasn't been altered; otherwise do nothing and return.
                    if (!(outputParameter.Altered))
                    {
                        // A parameter the user has not touched gets a unique default name, and it
                        // is then marked as altered so later passes keep whatever the user types.
                        // For example, on the first call with MODFLOWLayer free, the name becomes
                        // MODFLOWLayer.
                        IGPParameterEdit2 outParamEdit = (IGPParameterEdit2)outputParameter;

                        outputDatasetName = GetUniqueOutputName();
                        newGpVal.SetAsText(outputDatasetName);
                        outParamEdit.Value = (IGPValue)newGpVal;
                        outParamEdit.Altered = true;
                        gotUniqueName = true;
                    }
                    // Packs the value back even when the name was left unchanged.
                    m_GPUtilities.PackGPValue(newGpVal, outputParameter);
                }

                // If necessary get the output layer legend.
                // If still null then do not continue with validation.
                if (outputParameter.Altered)
                {
                    // get the output derived layer parameter for legend
                    outputParameter = (IGPParameter)paramvalues.get_Element(9);
                    // Once out_layer has a name, that name is copied into derived parameter 9, and
                    // outputParameter now refers to parameter 9; otherwise it still refers to
                    // parameter 5 when ValidateOutput runs below.
                    IGPValue derivVal = m_GPUtilities.UnpackGPValue(outputParameter);
                    IClone cloneValue = (IClone)derivVal;
                    IGPValue newGpVal = (IGPValue)cloneValue.Clone();
                    newGpVal.SetAsText(outputDatasetName);
                    m_GPUtilities.PackGPValue(newGpVal, outputParameter);
                }
                // Validation runs again after a name is assigned, so the messages reflect the new
                // value.
                if (gotUniqueName)
                {
                    validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }

                // Replaces message 9 with an "already exists" warning when the output name is
                // already in use.
                ValidateOutput(outputParameter, envMgr, validateMsgs, 9);


                IWorkspace pWsF = null;
                IWorkspace pWsT = null;
                // Parameter 0, the features; the value is cloned before it is decoded.
                outputParameter = (IGPParameter)paramvalues.get_Element(0); //feature layer
                IGPValue val = m_GPUtilities.UnpackGPValue(outputParameter);
                IClone pClone = (IClone)val;
                IGPValue fcVal = (IGPValue)pClone.Clone();
                // An empty feature input leaves pWsF null and the cached feature indexes
                // unchanged.
                if (!fcVal.IsEmpty())
                {
                    IFeatureClass pFC;
                    IQueryFilter pQf;
                    m_GPUtilities.DecodeFeatureLayer(fcVal, out pFC, out pQf);

                    if (pFC != null)
                    {
                        IDataset pDs = (IDataset)pFC;
                        pWsF = pDs.Workspace;

                        // FindField returns -1 for a missing field, and that -1 is the "absent"
                        // marker that Execute tests.
                        this.idx_Feature_IJK = pFC.FindField("IJK");
                        this.idx_Feature_IJ = pFC.FindField("IJ");
                    }
                }
                // Parameter 1, the MODFLOW table; its field positions go into the table index
                // fields.
                outputParameter = (IGPParameter)paramvalues.get_Element(1); //MODFLOW table
                IGPValue tblVal = m_GPUtilities.UnpackGPValue(outputParameter);
                pClone = (IClone)tblVal;
                IGPValue tableValue = (IGPValue)pClone.Clone();
                if (!tableValue.IsEmpty())
                {
                    IDataset pOverlayTableData = m_GPUtilities.OpenDataset(tableValue);
                    pWsT = pOverlayTableData.Workspace;
                    ITable pBasicTable = (ITable)pOverlayTableData;

                    this.idx_Table_IJK = pBasicTable.FindField("IJK");
                    this.idx_Table_IJ = pBasicTable.FindField("IJ");
                }

                // The cross checks run only when both inputs were opened.
                if (pWsF != null && pWsT != null)
                {
                    // Compares the two workspace references, so features and table must resolve to
                    // the same workspace object.
                    if (pWsF != pWsT)
                    {
                        string emsg = "Input features and MODFLOW table need ";
                        emsg += "to be in the same workspace.";
                        validateMsgs.AddError(2, emsg);
                    }

                    // Each input must carry exactly one of IJK or IJ. For example, features with
                    // IJK only pass, while features with both or neither get an error; the same
                    // rule applies to the table below.
                    if ((idx_Feature_IJK == -1) && (idx_Feature_IJ == -1))
                    {
                        validateMsgs.AddError(2, "MODFLOW Features are missing an IJK or IJ index");
                    }
                    if ((idx_Feature_IJK != -1) && (idx_Feature_IJ != -1))
                    {
                        validateMsgs.AddError(2, "MODFLOW Features have both IJ and IJK indexes");
                    }

                    if ((idx_Table_IJK == -1) && (idx_Table_IJ == -1))
                    {
                        validateMsgs.AddError(2, "MODFLOW Table is missing an IJK or IJ index");
                    }
                    if ((idx_Table_IJK != -1) && (idx_Table_IJ != -1))
                    {
                        validateMsgs.AddError(2, "MODFLOW Table has both IJK and IJ indexes");
                    }
                }


                //Check the global messages and return
                IGPMessage msg = (IGPMessage)validateMsgs;
                if (msg.IsError())
                {
                    return validateMsgs;
                }
                else
                {
                    return validateMsgs;
                }
            }
            catch (Exception)
            {
                // Any exception during validation returns null rather than a message collection.
                return null;
            }
        }

        #endregion

        #region Custom Functions

        /// <summary>
        /// Joins the basic and cell index tables with MakeQueryTable, keeping only rows where
        /// IBOUND is not 0 and IJK matches. It then runs Statistics on that query table, writing
        /// the minimum CellIndex.IJK for each CellIndex.IJ into IBOUNDUnion in the given workspace,
        /// and opens the result. It returns null when required fields are missing, when either tool
        /// gives no result, or on any exception.
        /// </summary>
        private ITable GetIBoundUnion(ITable pBasicTable, ITable pCellIndexTable, String szWorkspace, ref IGPMessages validateMsgs)
        {
            try
            {
                Geoprocessor pGP = new Geoprocessor();
                IDataset pBasicDS = (IDataset)pBasicTable;
                IDataset pCellDS = (IDataset)pCellIndexTable;
                string sWorkspace = szWorkspace;

                // Build first query table.
                // Execute the MakeQueryTable tool.
                string sInputTables = sWorkspace + "\\" + pBasicDS.Name +
                    ";" + sWorkspace + "\\" + pCellDS.Name;
                // sInputTables is a semicolon-separated list of workspace paths. For example,
                // workspace C:\m.gdb with tables Basic and CellIndex gives
                // C:\m.gdb\Basic;C:\m.gdb\CellIndex.
                string sQueryTableName = "CellIndex_Basic";
                // USE_KEY_FIELDS makes the query table use the key given next, the cell index
                // table's ObjectID field qualified as CellIndex.
                string sOidFields = "USE_KEY_FIELDS";
                string szAlias1 = "CellIndex." + pCellIndexTable.OIDFieldName;
                string szAlias2 = "";
                
                // IBOUND and IJK are needed in the basic table, and IJK in the cell index table,
                // because the where clause and the statistics refer to them.
                int ibcibField = pBasicTable.FindField("IBOUND");
                int basicIJKField = pBasicTable.FindField("IJK");
                int ciIJKField = pCellIndexTable.FindField("IJK");

                if(ibcibField == -1)
                    validateMsgs.AddError(2, "Basic Table is missing an IBOUND Field");
                if(basicIJKField == -1)
                    validateMsgs.AddError(2, "Basic Table is missing an IJK Field");
                if(ciIJKField == -1)
                    validateMsgs.AddError(2, "CellIndex Table is missing an IJK Field");

                IGPMessage msg = (IGPMessage)validateMsgs;
                // The whole collection is checked, so an error already in validateMsgs also stops
                // the union from being built.
                if (msg.IsError())
                    return null;

                // The clause qualifies fields with Basic. and CellIndex., so it matches the joined
                // tables only when they carry those names.
                string szWhereClause = "Basic.IBOUND <> 0 AND Basic.IJK = CellIndex.IJK";

                // Arguments follow MakeQueryTable's order: input tables, output name, key option,
                // key field, fields (empty here), and where clause.
                IVariantArray vArray1 = new ESRI.ArcGIS.esriSystem.VarArrayClass();
                try
                {
                    vArray1.Add(sInputTables);
                    vArray1.Add(sQueryTableName);
                    vArray1.Add(sOidFields);
                    vArray1.Add(szAlias1);
                    vArray1.Add(szAlias2); //no addtional fields
                    vArray1.Add(szWhereClause);
                }
                catch (Exception)
                {
                }

                IGPMessages msgs1 = new GPMessagesClass();
                // A null result means the join produced nothing to work with, and the method
                // returns null.
                IGeoProcessorResult pResult1 = (IGeoProcessorResult)pGP.Execute("MakeQueryTable_management", vArray1, null);
                if (pResult1 == null)
                {
                    msgs1.AddError(2,"Error joining Basic and CellIndex tables");
                    return null;
                }


                IGPValue pTempTab1V = pResult1.GetOutput(0);

                //get minimum CI_IJK (get it back as ibound.ijk)

                string szWorkspace2 = szWorkspace;
                // Statistics reads the query table by the name given to it above.
                string sInTable = sQueryTableName;
                // The output name is fixed, so every run writes IBOUNDUnion in the same workspace.
                string sOutTable = szWorkspace2 + "\\IBOUNDUnion";
                string szStatFields = "CellIndex.IJK Min"; 
                // Statistics emits one row per IJ value holding the minimum IJK among the active
                // joined rows. For example, IJK values 7 and 3 under the same IJ collapse to a
                // single row with 3.
                string szCaseField = "CellIndex.IJ"; 

                IVariantArray vArray2 = new ESRI.ArcGIS.esriSystem.VarArrayClass();
                vArray2.Add(sInTable);
                vArray2.Add(sOutTable);
                vArray2.Add(szStatFields);
                vArray2.Add(szCaseField);

                // TemporaryMapLayers is switched on only for the Statistics run and then restored,
                // so the earlier setting on this geoprocessor is kept.
                bool temporaryMapLayerState = pGP.TemporaryMapLayers;
                pGP.TemporaryMapLayers = true;
                //overwrite can cause a crash (ESRI bug) GP layers have the same full name, but not the same pointers when the crash occurs
                IGeoProcessorResult pResult2 = (IGeoProcessorResult)pGP.Execute("Statistics_analysis", vArray2, null);
                //restore temporary map layer setting
                pGP.TemporaryMapLayers = temporaryMapLayerState;

                if (pResult2 == null)
                {
                    msgs1.AddError(2,"Error creating summary statistics table");
                    return null;
                }

                // The Statistics output is opened as a table and returned to Execute, which reads
                // its name.
                IGPValue pOutVal = pResult2.GetOutput(0);
                IDataset pOutTab = m_GPUtilities.OpenDataset(pOutVal);
                ITable pIBTable = (ITable)pOutTab;
                
                return pIBTable;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Tries MODFLOWLayer first, then MODFLOWLayer1, MODFLOWLayer2 and so on, until Exists
        /// reports a free name. For example, if MODFLOWLayer and MODFLOWLayer1 both exist, the loop
        /// tests MODFLOWLayer1 and then MODFLOWLayer2 and returns MODFLOWLayer2.
        /// </summary>
        protected string GetUniqueOutputName()
        {

            //produce MODFLOW layer unique name
            int dex = 1;
            string sName = "MODFLOWLayer";
            string uniqueName = sName;
            IGPValue testVal = new GPTableViewClass();
            testVal.SetAsText(uniqueName);
            // dex stops the loop after 100000 attempts.
            while (m_GPUtilities.Exists(testVal) && dex < 100000)
            {
                uniqueName = sName + dex.ToString();
                testVal.SetAsText(uniqueName);
                dex++;
            }
            // When the cap is reached, the base name is returned even though it exists.
            if (dex >= 100000)
                uniqueName = sName;
            return uniqueName;
        }
        /// <summary>
        /// When the output name already exists, the message at out_index is replaced with "Output
        /// &lt;name&gt; already exists.". In either OverwriteOutput state it becomes a warning with
        /// error code 1, so an existing output never blocks the run at this point.
        /// </summary>
        private void ValidateOutput(IGPParameter pOutParam, IGPEnvironmentManager pEnvMgr, IGPMessages pValidateMsgs, int out_index)
        {
            string str_value = pOutParam.Value.GetAsText();
            if (str_value.Length == 0)
                return;  //unique name test and layer legend come through as string, not GPValue

            // Existence is tested with a table view value holding the output text.
            IGPValue testVal = new GPTableViewClass();
            testVal.SetAsText(str_value);

            if (m_GPUtilities.Exists(testVal))
            {
                string strMessage = "Output " + str_value + " already exists.";
                IGeoProcessorSettings pGPSettings = (IGeoProcessorSettings)pEnvMgr;
                IGPMessage gpMsg = (IGPMessage)pValidateMsgs.GetMessage(out_index);
                gpMsg.Description = strMessage;
                if (pGPSettings.OverwriteOutput)
                {
                    gpMsg.Type = esriGPMessageType.esriGPMessageTypeWarning;
                    gpMsg.ErrorCode = 1;
                    pValidateMsgs.ReplaceWarning(out_index, strMessage);
                }
                else
                {
                    gpMsg.Type = esriGPMessageType.esriGPMessageTypeWarning;
                    gpMsg.ErrorCode = 1;
                    pValidateMsgs.ReplaceWarning(out_index, strMessage);
                }
            }
        }

        #endregion

    }

}
