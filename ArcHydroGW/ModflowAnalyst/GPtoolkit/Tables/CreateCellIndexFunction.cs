/*
 * Implements a geoprocessing tool that reads the grid dimensions (layer, row and column counts)
 * from a DISVARS table and fills an output CELLINDEX table through
 * AHGW_Worker.Worker.fnBuildCellIndex. ParameterInfo loads the Arc Hydro GW XML configuration and
 * builds the two parameters from its DISVARS and CELLINDEX layer definitions. Validate stores that
 * array in m_Parameters on first use. Execute revalidates the values against m_Parameters and
 * fills a missing input from the configuration. It then resolves both layers through ApConfigGP to
 * find the output table, reads the dimensions, builds the index and saves the configuration node
 * back to the XML file.
 */
using System;
using System.Collections;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.ADF;
using ApFramework9;
using ESRI.APWR.ArcHydroGPTools;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables
{
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables.CreateCellIndexFunction")]
	[Guid("26a30958-70cf-4fea-82f8-3b1b9d24a32c")]
	public class CreateCellIndexFunction: IGPFunction
	{
        string m_metadatafile = "CreateCellIndex.xml";

        private int m_HelpContextID = 7330013;

        private string m_szHelpFile = "ArcHydroGW.chm";
        #region "Members"

        /// <summary>
        /// Parameter definitions from ParameterInfo. Only Validate fills this field, and Execute
        /// reads it as it stands.
        /// </summary>
        private IArray m_Parameters;

		private IGPUtilities m_GPUtilities;

        private Geoprocessor m_gp;

        /// <summary>
        /// Configuration state shared by ParameterInfo and Execute: the XML document path, the
        /// project name, the loaded work manager and the node name returned by LoadXml. Each read
        /// of ParameterInfo and each run of Execute overwrites all four.
        /// </summary>
        private string m_ahdName;
        private string m_ahProjName;
        private ApProgWorkMgr m_apProgMgr;
        private string m_configNodeName;

        #endregion


        public CreateCellIndexFunction()
		{
			m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();

		}

        #region "IGPFunction imlementation"
        public UID DialogCLSID
		{
			get { return null; }
		}
        public string DisplayName
		{
            get { return "Create CellIndex Table"; }
		}
        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues,
            ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, 
            ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, 
            ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            try
            {
                // Validates without updating values. The code below treats message 0 as the status
                // of the first parameter, the DISVARS input.
                IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                bool bHasUpdatedValidate = false; 

                if (validateMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    bHasUpdatedValidate = true;

                //Check default for in_disvars_features
                IGPParameter param;
                ApLayer layer;

                IGPValue res_feature_value;
                string initialDatasetFullPath = "";
                IGPMessage checkMessage = validateMessages.GetMessage(0);
                // If the first parameter fails validation, its value is replaced by the DISVARS
                // dataset named in the configuration. This call uses m_apProgMgr and
                // m_configNodeName as the last ParameterInfo read left them, because Execute
                // reloads them only further down.
                if (checkMessage.IsError())
                {
                    //Get paramvalue
                    param = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(param);

                    //Get path from configuration
                    layer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref initialDatasetFullPath);

                    res_feature_value = ApConfigGP.GPValueFromApLayer(initialDatasetFullPath, layer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    //Write value to paramvalue element
                    m_GPUtilities.PackGPValue(res_feature_value, param);

                    bHasUpdatedValidate = true;
                }

                // Revalidates only when a value was replaced or an error was already present. The
                // flag is then reset and reused to mean "stop".
                if (bHasUpdatedValidate)
                    validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                bHasUpdatedValidate = false;

                checkMessage = validateMessages.GetMessage(0);
                if (checkMessage.IsError())
                {
                    message.AddError(2, @"in_disvars_features not defined properly");
                    bHasUpdatedValidate = true;
                }

                if (bHasUpdatedValidate)
                    return;


                //Open the DISVars table
                param = (IGPParameter)paramvalues.get_Element(0);
                IGPValue res_table_value = m_GPUtilities.UnpackGPValue(param);
                IDataset inDSet = m_GPUtilities.OpenDataset(res_table_value);

                // A dataset that is not a table makes this cast throw, which ends in the outer
                // catch and is reported as an error.
                ITable pDISVarsTable = (ITable)inDSet;
                if (pDISVarsTable == null)
                {
                    message.AddError(2, @"Could not open input DISVars table.");
                    return;
                }


                //get apLayer from 2nd field
                IGPParameter param2 = (IGPParameter)paramvalues.get_Element(1);
                // The second parameter is the output CELLINDEX value. It is paired with the
                // CELLINDEX layer below and repacked at the end.
                IGPValue celindex_value = m_GPUtilities.UnpackGPValue(param2);


                //open work
                m_ahdName = (string)m_gp.GetEnvironmentValue(@"ahgwdocument");
                m_ahProjName = (string)m_gp.GetEnvironmentValue(@"ahgwprojectname");
                if ((m_ahdName == null) || (m_ahdName.Length == 0))
                    m_ahdName = GWConfig.GWConfig.GWXMlFile();
                if (m_ahProjName == null)
                    m_ahProjName = "";
                m_apProgMgr = new ApProgWorkMgrClass();
                m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                //Hashtables
                Hashtable hash = new Hashtable();
                ApLayers layers = new ApLayersClass();

                string buffer;
                ApFields fields;
                ApField field;

                // Input layer description for DISVARS, listing the fields NLAY, NROW, NCOL,
                // ITMUNI, LENUNI and REFTIME.
                layer = new ApLayerClass();

                layer.TagName = "DISVARS";
                layer.ForInput = true;
                fields = layer.Fields;

                buffer = "NLAY";
                field = new ApFieldClass();
                field.TagName = buffer;
                field.MustExist = 3;//Exist by default
                fields.Add(ref field, ref buffer);

                buffer = "NROW";
                field = new ApFieldClass();
                field.TagName = buffer;
                field.MustExist = 3;//Exist by default
                fields.Add(ref field, ref buffer);

                buffer = "NCOL";
                field = new ApFieldClass();
                field.TagName = buffer;
                field.MustExist = 3;//Exist by default
                fields.Add(ref field, ref buffer);

                buffer = "ITMUNI";
                field = new ApFieldClass();
                field.TagName = buffer;
                field.MustExist = 3;//Exist by default
                fields.Add(ref field, ref buffer);

                buffer = "LENUNI";
                field = new ApFieldClass();
                field.TagName = buffer;
                field.MustExist = 3;//Exist by default
                fields.Add(ref field, ref buffer);

                buffer = "REFTIME";
                field = new ApFieldClass();
                field.TagName = buffer;
                field.MustExist = 3;//Exist by default
                fields.Add(ref field, ref buffer);

                //Add to layers
                buffer = layer.TagName;
                layers.Add(ref layer, ref buffer);
                hash.Add(layer.TagName, res_table_value);


                //CELLINDEX
                layer = new ApLayerClass();
                layer.TagName = "CELLINDEX";
                layer.ForInput = false;
                fields = layer.Fields;

                buffer = "I";
                field = new ApFieldClass();
                field.TagName = "I";
                field.MustExist = 3;
                fields.Add(ref field, ref buffer);

                buffer = "J";
                field = new ApFieldClass();
                field.TagName = "J";
                field.MustExist = 3;
                fields.Add(ref field, ref buffer);

                buffer = "K";
                field = new ApFieldClass();
                field.TagName = "K";
                field.MustExist = 3;
                fields.Add(ref field, ref buffer);

                buffer = "IJ";
                field = new ApFieldClass();
                field.TagName = "IJ";
                field.MustExist = 3;
                fields.Add(ref field, ref buffer);

                buffer = "IJK";
                field = new ApFieldClass();
                field.TagName = "IJK";
                field.MustExist = 3;
                fields.Add(ref field, ref buffer);

                //Add to layers
                buffer = layer.TagName;
                layers.Add(ref layer, ref buffer);
                hash.Add(layer.TagName, celindex_value);


                string returnmessage = "";
                // Resolves both layers against the configuration. Any text left in returnmessage
                // counts as a failure and is reported unchanged.
                ApLayers outputLayers = ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, layers, hash , ref returnmessage);
                if (returnmessage.Length > 0)
                {
                    message.AddError(2, returnmessage);
                    return;
                }


                buffer = "CELLINDEX";
                layer = outputLayers.GetApLayerByTagName(ref buffer);

                // The output path is the layer's target location joined to its name with a
                // backslash. For example, a location of Data\Model.gdb and a name of CellIndex
                // give Data\Model.gdb\CellIndex.
                string celLayerName = layer.TargetLocation + @"\" + layer.Name;

                //open it
                ITable pCellIndexT = null;
                // An open failure is reported with its own error text instead of reaching the
                // outer catch.
                try
                {
                    pCellIndexT = m_GPUtilities.OpenTableFromString(
                        layer.TargetLocation + @"\" + layer.Name);
                }
                catch (Exception)
                {
                    pCellIndexT = null;
                    message.AddError(2, @"Could not open CellIndex Table");
                    return;
                }

                // FindField returns -1 for a missing field, so if any of the three is absent the
                // tool stops.
                int nlayidx = pDISVarsTable.FindField("NLAY");
                int nrowidx = pDISVarsTable.FindField("NROW");
                int ncolidx = pDISVarsTable.FindField("NCOL");

                if ((nlayidx == -1) || (nrowidx == -1) || (ncolidx == -1))
                {
                    message.AddError(2, "Could not find DIS table fields.");
                    return;
                }

                int nrow = -1;
                int ncol = -1;
                int nlay = -1;
                if (!GetDISVarsValues(pDISVarsTable, nlayidx, nrowidx, ncolidx, out nlay, out nrow, out ncol))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                // The worker writes its own errors to message, so a false result just returns
                // without adding one.
                bool status = fnBuildCellIndex(pCellIndexT, trackcancel, nlay, nrow, ncol, message);
                if (!status)
                {
                    return;
                }

                //Write o/p values
                if (m_GPUtilities.CanAddToMap())
                {
                    res_table_value = m_GPUtilities.CreateParameterValue(celLayerName,
                        new GPTableViewTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput);

                    m_GPUtilities.PackGPValue(res_table_value, param2);

                }

                //write to xml config file
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception ex)
            {
                // Any exception becomes an error message holding its full ToString text, including
                // the stack trace.
                message.AddError(2, ex.ToString());
            }
        }
        public IName FullName
		{
            get
            {
                // The name comes from the tool factory under the same tool name that Name returns.
                IGPFunctionFactory aFF = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)aFF.GetFunctionName(@"CreateCellIndexTable");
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
			return true;
		}
        public string MetadataFile
		{
			get { return m_metadatafile; }
		}
        public string Name
		{
			get { return @"CreateCellIndexTable"; }
		}
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    // Each read of this property reloads the configuration. This resets the shared
                    // fields that Execute later uses before it reloads them itself.
                    m_ahdName = (string)m_gp.GetEnvironmentValue(@"ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue(@"ahgwprojectname");

                    if ((m_ahdName == null) || (m_ahdName.Length == 0))
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();

                    if ((m_ahProjName == null) || (m_ahProjName.Length == 0))
                    {
                        m_ahProjName = "";
                    }


                    m_apProgMgr = new ApProgWorkMgrClass();

                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);


                    //Create a array of parameters
                    ESRI.ArcGIS.esriSystem.IArray parameterArray = new ESRI.ArcGIS.esriSystem.ArrayClass();

                    //inTable "DISVARS"
                    IGPParameterEdit paramReturn;
                    string buff = "";
                    ApLayer layer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "DISVARS", ref buff);

                    // A missing layer definition, or any exception below, makes the whole property
                    // return null instead of a partial array.
                    if (layer == null)
                        return null;

                    // The input parameter gets an empty path. The output parameter below gets buff
                    // as the CELLINDEX lookup filled it.
                    paramReturn = (IGPParameterEdit)ApConfigGP.GetGPParameterFromApLayer("", layer, @"in_disvars",
                        esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    parameterArray.Add(paramReturn);

                    //Create a table for output
                    layer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "CELLINDEX", ref buff);
                    if (layer == null)
                        return null;

                    paramReturn = (IGPParameterEdit)ApConfigGP.GetGPParameterFromApLayer(buff, layer,
                        "out_cell_index", esriGPParameterDirection.esriGPParameterDirectionOutput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    parameterArray.Add(paramReturn);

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
            IGPMessages validateMsgs = null;
            try
            {
                // ParameterInfo is read only once, and later calls reuse the cached definitions.
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;
                validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                return validateMsgs;
            }
            catch (Exception)
            {
                // On an exception, returns whatever was assigned before it, which can be null.
                return validateMsgs;
            }
        }
        #endregion

        //Get DISVars Values
        private bool GetDISVarsValues(ITable pDISVarsTable, int idx_lay, int idx_row, int idx_col,
            out int numlay, out int numrow, out int numcol)
        {
            // Scans every row, and each row overwrites the three outputs, so the last row read
            // wins. An empty table leaves all three at -1 and returns false. The (int) unboxing
            // throws if a field value is not a boxed Int32.
            bool bFound = false;

            numlay = numrow = numcol = -1;

            IRow row;
            // A null filter selects all rows. Passing true asks for a recycling cursor, so each
            // row is read completely before the next NextRow call.
            ICursor cursor = pDISVarsTable.Search(null, true);

            row = cursor.NextRow();
            while (row != null)
            {
                numlay = (int)row.get_Value(idx_lay);
                numrow = (int)row.get_Value(idx_row);
                numcol = (int)row.get_Value(idx_col);
                bFound = true;

                row = cursor.NextRow();
            }

            return bFound;
        }

        //Call to ModelWork
        private static bool fnBuildCellIndex(ITable pCellIndexT, ITrackCancel pTrackCancel,
             int nlayers, int nrows, int ncols, IGPMessages message) => AHGW_Worker.Worker.fnBuildCellIndex(pCellIndexT, pTrackCancel, nlayers, nrows, ncols, message);

	}
} //ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables
