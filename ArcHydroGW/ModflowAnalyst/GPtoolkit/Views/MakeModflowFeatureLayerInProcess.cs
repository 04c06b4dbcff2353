/*
 * Runs a geoprocessing tool that builds an output feature layer from MODFLOW cell or node features
 * and a MODFLOW table, and hands the query itself to a worker routine. ParameterInfo loads the
 * project configuration named by the geoprocessing environment and defines nine parameters, and
 * Execute reads them by position. Validate caches those definitions and records whether the
 * features and table carry IJK or IJ index fields, and Execute relies on both results. Execute
 * revalidates against the cached definitions, fills missing BASIC and CELLINDEX tables from
 * project data, and resolves the expected fields through the configuration. When only active cells
 * over all layers are wanted and both sides are indexed by IJ, it first builds an IBOUND summary
 * table with GetIBoundUnion.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;

using ESRI.ArcGIS;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.DataSourcesFile;

using ESRI.ArcGIS.Geoprocessor;

using ESRI.ArcGIS.DataManagementTools;


using ArcHydroGW.Utilities;
using ArcHydroGW.GPFactory;
using ApFramework9;
using ESRI.APWR.ArcHydroGPTools;


using agsGEO = ESRI.ArcGIS.Geoprocessing;


namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Views
{
	/// <summary>
	/// Registered for COM under a fixed GUID and ProgId with no generated class interface, so the
	/// geoprocessing framework reaches the tool only through IGPFunction.
	/// </summary>
	[Guid("12cb5022-54ce-47c4-917b-a9f272ed6c78")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Views.MakeModflowFeatureLayer")]
	public class MakeModflowFeatureLayer : IGPFunction
	{
		#region member variables

		/// <summary>
		/// Assigned as MustExist to every expected field of the CELLINDEX and BASIC layers that
		/// Execute builds.
		/// </summary>
		private const short FIELD_MUST_EXIST = 3;

		/// <summary>
		/// Parameter definitions from ParameterInfo, filled on the first Validate call and reused
		/// by Execute for its internal validation; Execute reads this field without filling it, so
		/// Validate has to have run first.
		/// </summary>
		private IArray m_Parameters;
		private IGPUtilities m_GPUtilities;

		/// <summary>
		/// Returned unchanged by MetadataFile.
		/// </summary>
		private string m_metadatafile = "MakeMODFLOWFeatureLayer.xml";

		/// <summary>
		/// Path of the configuration document, taken from the ahgwdocument environment value or
		/// from GWConfig when that is blank, and written back to after a run.
		/// </summary>
		private string m_ahdName;
		/// <summary>
		/// Project name from the ahgwprojectname environment value, or an empty string when it is
		/// unset.
		/// </summary>
		private string m_ahProjName;
		/// <summary>
		/// Configuration manager created in ParameterInfo; Execute uses it to look up project
		/// layers and to save the configuration node.
		/// </summary>
		private ApFramework9.ApProgWorkMgr m_apProgMgr;
		/// <summary>
		/// Node name returned when the document was loaded, passed to every configuration lookup.
		/// </summary>
		private string m_configNodeName;
		/// <summary>
		/// Used only to read environment values in ParameterInfo; Execute and GetIBoundUnion each
		/// create their own geoprocessor.
		/// </summary>
		private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;

		/// <summary>
		/// Field positions found by Validate, -1 when the field is absent. Execute reads them to
		/// pick the index types, so they hold whatever the latest Validate call left; with no
		/// Validate call all four stay -1 and both index types remain blank.
		/// </summary>
		private int idx_Feature_IJK = -1;
		private int idx_Feature_IJ = -1;
		private int idx_Table_IJK = -1;
		private int idx_Table_IJ = -1;
		/// <summary>
		/// Forwards every argument unchanged, in the same order, to the worker's fnModflowQuery; a
		/// false result makes Execute return before the configuration is saved.
		/// </summary>
		private static bool fnModflowQuery(ESRI.ArcGIS.Geodatabase.IFeatureClass ipInputFC,
			ESRI.ArcGIS.Geodatabase.ITable ipMFTable,
			ESRI.ArcGIS.Geodatabase.ITable ipBasicTable,
			ESRI.ArcGIS.Geodatabase.ITable ipIndexTable,
			IGPEnvironmentManager ipEnvMgr,
			IGPUtilities ipGPUtil,
			ESRI.ArcGIS.esriSystem.ITrackCancel pGPTrackCancel,
			ESRI.ArcGIS.Geodatabase.IGPValue ipOutputValue,
			ESRI.ArcGIS.Geodatabase.IGPMessages ipGPMessages,
			string szFields,
			string szSQLExpression,
			string szTableName,
			string szBasicTableName,
			string szIndexTableName,
			string szFCIndex,
			string szTableIndex,
			ESRI.ArcGIS.Geodatabase.ITable UnionTable,
			string szUnionTable,
			int lActive,
			int nLayerNumer
			) => AHGW_Worker.Worker.fnModflowQuery(ipInputFC, ipMFTable, ipBasicTable, ipIndexTable, ipEnvMgr, ipGPUtil, pGPTrackCancel, ipOutputValue, ipGPMessages, szFields, szSQLExpression, szTableName, szBasicTableName, szIndexTableName, szFCIndex, szTableIndex, UnionTable, szUnionTable, lActive, nLayerNumer);

		/// <summary>
		/// Help topic and compiled help file reported through HelpContext and HelpFile.
		/// </summary>
		private int m_HelpContextID = 7330015;
		private string m_szHelpFile = "ArcHydroGW.chm";
		#endregion

		#region constructors

		public MakeModflowFeatureLayer()
		{
			// Both helpers are made once per tool instance and shared by every call on it.
			m_GPUtilities = new GPUtilitiesClass();
			m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
		}
		#endregion

		#region IGPFunction Members

		public UID DialogCLSID
		{
			// Null leaves the parameter dialog to the framework's default.
			get { return null; }
		}

		public string DisplayName
		{
			get { return "Make MODFLOW Feature Layer"; }
		}

		/// <summary>
		/// Reads parameters by their positions in ParameterInfo: 0 features, 1 MODFLOW table, 2
		/// fields, 3 output, 4 Basic table, 5 CellIndex table, 6 filter, 7 grid layer, 8 active
		/// flag. Each failure adds an error with code 2 to message and returns, so nothing after
		/// that point runs.
		/// </summary>
		public void Execute(IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel,
			IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
		{
			// Validation here runs against m_Parameters without updating values, so it only
			// reports which parameters are still invalid.
			IGPMessages messageValiation = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
			bool localExecute = false;
			string apMsg = "";

			// User did not enter a BASIC table name, fill from project data
			//
			IGPMessage msg = (IGPMessage)messageValiation;
			// An error on in_basic is taken to mean no table was given, and the BASIC layer from
			// the project configuration is packed into the parameter instead.
			msg = messageValiation.GetMessage(4);
			if (msg.IsError())
			{
				IGPParameter parameter = (IGPParameter)paramvalues.get_Element(4);
				IGPValue parameterValue = m_GPUtilities.UnpackGPValue(parameter);
				ApLayer BasicLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref apMsg);
				IGPValue gpValue = ApConfigGP.GPValueFromApLayer(apMsg, BasicLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
				m_GPUtilities.PackGPValue(gpValue, parameter);
				localExecute = true;
			}
			// User did not enter a CELLINDEX table name, fill from project data
			//
			msg = messageValiation.GetMessage(5);
			// Same fallback for in_cellindex, using the project's CELLINDEX layer.
			if (msg.IsError())
			{
				IGPParameter parameter = (IGPParameter)paramvalues.get_Element(5);
				IGPValue parameterValue = m_GPUtilities.UnpackGPValue(parameter);
				ApLayer CellIndexLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref apMsg);
				IGPValue gpValue = ApConfigGP.GPValueFromApLayer(apMsg, CellIndexLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
				m_GPUtilities.PackGPValue(gpValue, parameter);
				localExecute = true;
			}
			// Validation is repeated only when a parameter was filled in, so the checks below see
			// the filled values.
			if (localExecute)
			{
				messageValiation = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
			}

			// message value check, we cant go on if something is wrong
			//
			localExecute = false;
			// Parameter 4 is in_basic and 5 is in_cellindex; an error on either ends the run
			// before any work.
			msg = messageValiation.GetMessage(4);
			if (msg.IsError())
			{
				// we wont be able to define additional necessary fields
				//
				message.AddError(2, "in_basic not defined properly");
				localExecute = true;
			}
			msg = messageValiation.GetMessage(5);
			if (msg.IsError())
			{
				// we wont be able to define additional necessary fields
				//
				message.AddError(2, "in_cellindex not defined properly");
				localExecute = true;
			}

			// Both errors are added before returning, so the user sees every undefined table in
			// one run.
			if (localExecute)
			{
				return;
			}
			// msg still holds the result for parameter 5, which the return above has already ruled
			// out, so this branch always runs once execution gets this far.
			if (!msg.IsError())
			{
				try
				{
					ESRI.ArcGIS.Geoprocessor.Geoprocessor gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();

					// Lets get the in features featureclass name
					//
					IGPParameter parameter = (IGPParameter)paramvalues.get_Element(0);
					string sLayer = parameter.Value.GetAsText();

					IGPValue gpValue = m_GPUtilities.UnpackGPValue(parameter);

					IFeatureClass fc;
					IQueryFilter qf;
					// DecodeFeatureLayer splits the layer value into its feature class and query
					// filter; only the feature class is passed on to the worker.
					m_GPUtilities.DecodeFeatureLayer(gpValue, out fc, out qf);
					if (fc == null)
					{
						message.AddError(2, "Could not open input Features dataset.");
						return;
					}
					// Go ahead and open the MODFLOW Table
					//
					parameter = (IGPParameter)paramvalues.get_Element(1);
					string sTable = parameter.Value.GetAsText();

					// The table is opened from the unpacked value, while its text name is kept
					// separately and passed to the worker as the table name.
					IGPValue paramValue = m_GPUtilities.UnpackGPValue(parameter);
					IDataset dsTable2Join = m_GPUtilities.OpenDataset(paramValue);
					ITable pTable2Join = (ITable)dsTable2Join;

					if (pTable2Join == null)
					{
						message.AddError(2, "Could not open input MODFLOW table.");
						return;
					}
					// fields parameter
					//
					parameter = (IGPParameter)paramvalues.get_Element(2);
					string sFields = parameter.Value.GetAsText();
					// Lets get the Output FC Name
					//
					parameter = (IGPParameter)paramvalues.get_Element(3);
					IGPValue gpValueOutput = m_GPUtilities.UnpackGPValue(parameter);

					// The environment manager is read as geoprocessor settings to honour the
					// overwrite setting: an existing output is deleted when overwriting is on, and
					// otherwise it ends the run.
					IGeoProcessorSettings pEnv = (IGeoProcessorSettings)envMgr;
					if (pEnv.OverwriteOutput)
					{
						if (m_GPUtilities.Exists(gpValueOutput))
							m_GPUtilities.Delete(gpValueOutput);
					}
					else
					{
						//Out dataset must not exist
						if (m_GPUtilities.Exists(gpValueOutput))
						{
							message.AddError(2, "Output already exists.");
							return;
						}
					}

					// Filter....
					//
					parameter = (IGPParameter)paramvalues.get_Element(6);
					// The filter text goes to the worker as its SQL expression and is blank when
					// the optional filter was left empty.
					string sFilter = parameter.Value.GetAsText();

					// Go ahead and open the Basic Table
					//

					parameter = (IGPParameter)paramvalues.get_Element(4);
					string sBasicTable = parameter.Value.GetAsText();
					IGPValue paramValueBasic = null;
					IDataset dsBasicTable = null;
					ITable pBasicTable = null;
					// The Basic table is opened only when its parameter has text; otherwise
					// pBasicTable and paramValueBasic stay null and are passed on as null.
					if (sBasicTable.Length > 0)
					{
						paramValueBasic = m_GPUtilities.UnpackGPValue(parameter);
						dsBasicTable = m_GPUtilities.OpenDataset(paramValueBasic);
						pBasicTable = (ITable)dsBasicTable;

						if (pBasicTable == null)
						{
							message.AddError(2, "Could not open the Basic table.");
							return;
						}

					}

					// Go ahead and open the CellIndex Table
					//
					parameter = (IGPParameter)paramvalues.get_Element(5);
					string sCellIndexTable = parameter.Value.GetAsText();
					IGPValue paramValueIndex = null;
					IDataset dsCellIndexTable = null;
					ITable pCellIndexTable = null;
					// Same rule for the CellIndex table; dsCellIndexTable also supplies the
					// workspace path for the summary table below.
					if (sCellIndexTable.Length > 0)
					{
						paramValueIndex = m_GPUtilities.UnpackGPValue(parameter);
						dsCellIndexTable = m_GPUtilities.OpenDataset(paramValueIndex);
						pCellIndexTable = (ITable)dsCellIndexTable;

						if (pCellIndexTable == null)
						{
							message.AddError(2, "Could not open the Index table.");
							return;
						}
					}

					//grid layer
					parameter = (IGPParameter)paramvalues.get_Element(7);
					string sGridLayer = parameter.Value.GetAsText();
					int nGridLayer;
					// A blank grid layer becomes 0, which stands for all layers; text that does
					// not parse as an integer ends the run.
					if (sGridLayer == "")
					{
						nGridLayer = 0;//All Layers
					}
					else
						if (!int.TryParse(sGridLayer, out nGridLayer))
						{
							return;
						}
					parameter = (IGPParameter)paramvalues.get_Element(8);
					string sActive = parameter.Value.GetAsText();
					// Convert.ToBoolean takes the value's text, such as true or false; any other
					// text throws and is caught below. nActive becomes 1 for active cells only and
					// stays 0 for all cells.
					bool bActive = System.Convert.ToBoolean(sActive);
					int nActive = 0;
					if (bActive)
						nActive = 1;//get Only the Active Cells  

					//
					// build feature class expected fields: IJ and IJK
					//
					Hashtable ApLayerValueHash = new Hashtable();
					ApLayers apLayers = new ApLayersClass();
					ApFields flds;
					ApField fld;
					string tag = "";

					// The CELLINDEX layer expects I, J, K, IJ and IJK fields; the last two tags
					// are taken from the enum names, so they match the index type strings compared
					// below.
					ApLayer featureLayer = new ApLayerClass();
					featureLayer.TagName = "CELLINDEX";
					featureLayer.ForInput = true;
					flds = featureLayer.Fields;
					tag = "I";
					fld = new ApFieldClass();
					fld.TagName = tag;
					fld.MustExist = FIELD_MUST_EXIST;
					flds.Add(ref fld, ref tag);
					tag = "J";
					fld = new ApFieldClass();
					fld.TagName = tag;
					fld.MustExist = FIELD_MUST_EXIST;
					flds.Add(ref fld, ref tag);
					tag = "K";
					fld = new ApFieldClass();
					fld.TagName = tag;
					fld.MustExist = FIELD_MUST_EXIST;
					flds.Add(ref fld, ref tag);
					tag = MODFLOW_FEATURE_INDEX_TYPE.IJ.ToString();
					fld = new ApFieldClass();
					fld.TagName = tag;
					fld.MustExist = FIELD_MUST_EXIST;
					flds.Add(ref fld, ref tag);
					tag = MODFLOW_FEATURE_INDEX_TYPE.IJK.ToString();
					fld = new ApFieldClass();
					fld.TagName = tag;
					fld.MustExist = FIELD_MUST_EXIST;
					flds.Add(ref fld, ref tag);

					tag = featureLayer.TagName;
					apLayers.Add(ref featureLayer, ref tag);
					ApLayerValueHash.Add(featureLayer.TagName, paramValueIndex);
					//
					// build Basic table expected fields: IBOUND, STRT, IJK
					//
					ApLayer basicLayer = new ApLayerClass();
					// The BASIC layer expects IBOUND, STRT and IJK fields.
					basicLayer.TagName = "BASIC";
					basicLayer.ForInput = true;
					flds = basicLayer.Fields;
					tag = "IBOUND";
					fld = new ApFieldClass();
					fld.TagName = tag;
					fld.MustExist = FIELD_MUST_EXIST;
					flds.Add(ref fld, ref tag);
					tag = "STRT";
					fld = new ApFieldClass();
					fld.TagName = tag;
					fld.MustExist = FIELD_MUST_EXIST;
					flds.Add(ref fld, ref tag);
					tag = "IJK";
					fld = new ApFieldClass();
					fld.TagName = tag;
					fld.MustExist = FIELD_MUST_EXIST;
					flds.Add(ref fld, ref tag);
					tag = basicLayer.TagName;
					apLayers.Add(ref basicLayer, ref tag);
					ApLayerValueHash.Add(basicLayer.TagName, paramValueBasic);

					string errMsg = "";
					// Resolves both layers against the project configuration using the values in
					// the hash; any nonempty errMsg is reported and ends the run.
					ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, ApLayerValueHash, ref errMsg);
					if (errMsg.Length > 0)
					{
						message.AddError(2, errMsg);
						return;
					}

					// Index type
					//
					string szFCIndex = "";
					string szTableIndex = "";
					// An index type is chosen only when exactly one of IJK and IJ was found. For
					// example, a feature class with IJ at position 3 and no IJK gives
					// idx_Feature_IJK -1 and idx_Feature_IJ 3, so szFCIndex is IJ; with both
					// fields or neither it stays blank.
					if (idx_Feature_IJK != -1 && idx_Feature_IJ == -1)
						szFCIndex = MODFLOW_FEATURE_INDEX_TYPE.IJK.ToString();
					else if (idx_Feature_IJK == -1 && idx_Feature_IJ != -1)
						szFCIndex = MODFLOW_FEATURE_INDEX_TYPE.IJ.ToString();
					// The table index follows the same rule; the two conditions exclude each
					// other, so at most one assignment happens.
					if (idx_Table_IJK != -1 && idx_Table_IJ == -1)
						szTableIndex = MODFLOW_FEATURE_INDEX_TYPE.IJK.ToString();
					if (idx_Table_IJK == -1 && idx_Table_IJ != -1)
						szTableIndex = MODFLOW_FEATURE_INDEX_TYPE.IJ.ToString();

					ESRI.ArcGIS.Geodatabase.ITable pUnionTable = null;
					string szUnionTable = "";
					// The IBOUND summary table is built only for active cells over all layers with
					// both sides indexed by IJ; in every other case the worker receives a null
					// table and a blank name.
					if (nActive==1 && nGridLayer==0 && szFCIndex==MODFLOW_FEATURE_INDEX_TYPE.IJ.ToString()
						&& szTableIndex == MODFLOW_FEATURE_INDEX_TYPE.IJ.ToString())
					{
						// Both the Basic and CellIndex tables are addressed under the CellIndex
						// table's workspace path.
						string szWorkSpace = dsCellIndexTable.Workspace.PathName;
						pUnionTable = GetIBoundUnion(pBasicTable, pCellIndexTable, szWorkSpace, ref messageValiation);
						// GetIBoundUnion returns null on a missing field or a failed tool.
						if (pUnionTable == null)
						{
							message.AddError(2, "Could not create the IBOUND union table.");
							return;
						}
						// The bare table name, without the workspace path, is read from the
						// dataset's full name and passed to the worker.
						IDataset pUnionTableDataset = (IDataset)pUnionTable;
						IName pUnionTableName=pUnionTableDataset.FullName;
						IDatasetName pUnionTableDatasetName = (IDatasetName)pUnionTableName;
						szUnionTable = pUnionTableDatasetName.Name;
					}
					//now go for the operation
					bool retvalue2 = fnModflowQuery(fc, pTable2Join, pBasicTable,
						pCellIndexTable, envMgr, m_GPUtilities, trackcancel, gpValueOutput,
						message, sFields, sFilter, sTable, sBasicTable, sCellIndexTable, szFCIndex, szTableIndex,
						pUnionTable, szUnionTable,nActive,nGridLayer);
					if (!retvalue2)
						return;
				}
				catch (Exception e)
				{
					// The exception text becomes the tool error, and control then falls through to
					// saving the configuration; the returns inside the try block skip that save.
					message.AddError(2, e.Message);
				}

				// Save Configuration File
				//
				m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
				// Refresh the document just in case
				// this will only work when c#/cpp stuff
				// is not registered for com but in any case
				// the underlying code has been called but the ArcMap
				// layer display will update only after the
				// Geoprocessing window is opened
				m_GPUtilities.RefreshView();
			}
		}

		public IName FullName
		{
			get
			{
				// Built through AHFunctionFactory under the same name that Name returns.
				IGPFunctionFactory pFactory = new AHFunctionFactory();
				return (IName)pFactory.GetFunctionName("MakeMODFLOWFeatureLayer");
			}
		}

		public object GetRenderer(IGPParameter pParam)
		{
			// Null leaves rendering of every parameter to the framework.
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
			// Always returns true, so no license condition stops the tool.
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
				return "MakeMODFLOWFeatureLayer";
			}
		}

		public IArray ParameterInfo
		{
			get
			{
				// Environment values name the configuration document and project; a blank document
				// falls back to GWConfig's file and a missing project name becomes an empty
				// string.
				m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
				m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
				if (m_ahdName == null || m_ahdName.Length == 0)
				{
					m_ahdName = GWConfig.GWConfig.GWXMlFile();
				}

				if (m_ahProjName == null || m_ahProjName.Length == 0)
				{
					m_ahProjName = "";
				}

				// A new configuration manager is loaded on every read of this property and
				// replaces the one Execute will use.
				m_apProgMgr = new ApProgWorkMgrClass();
				m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

				// Parameters are added in the order Execute reads them by position; DisplayOrder
				// changes only their order on the form.
				IArray parameters = new ArrayClass();
				//
				IGPParameterEdit parameterinfoIn_Features = new GPParameterClass();
				parameterinfoIn_Features.DataType = new GPFeatureLayerType();
				parameterinfoIn_Features.Value = new GPFeatureLayer();

				// The table domain hides joined layers from the input feature choices.
				IGPTablesDomain domainTables = new GPTablesDomainClass();
				domainTables.HideJoinedLayers = true;

				parameterinfoIn_Features.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
				parameterinfoIn_Features.DisplayName = "Input Cell/Node Features";
				parameterinfoIn_Features.Name = "in_features";
				parameterinfoIn_Features.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
				parameterinfoIn_Features.DisplayOrder = 1;
				parameterinfoIn_Features.Domain = (IGPDomain)domainTables;
				parameters.Add(parameterinfoIn_Features);

				IGPParameterEdit parameterinfoIn_Table = new GPParameterClass();
				parameterinfoIn_Table.DataType = new GPTableViewType();
				parameterinfoIn_Table.Value = new GPTableView();
				parameterinfoIn_Table.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
				parameterinfoIn_Table.DisplayName = "Input MODFLOW Table";
				parameterinfoIn_Table.Name = "in_table";
				parameterinfoIn_Table.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
				parameterinfoIn_Table.DisplayOrder = 2;
				parameters.Add(parameterinfoIn_Table);

				// Fields in...
				IGPDataType pDataType = new FieldTypeClass();

				// The fields parameter is a multi-value of field names drawn from in_table through
				// its dependency and shown with a field-list control.
				IGPMultiValue pMV = new GPMultiValueClass();
				pMV.MemberDataType = pDataType;

				IGPMultiValueType pMVT = new GPMultiValueTypeClass();
				pMVT.MemberDataType = pDataType;

				UID controlUID = GPUtils.GetMdFieldListControlUID();

				IGPParameterEdit parameterinfoInput = new GPParameterClass();
				parameterinfoInput.DataType = (IGPDataType)pMVT;
				parameterinfoInput.Value = (IGPValue)pMV;
				parameterinfoInput.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
				parameterinfoInput.DisplayName = "MODFLOW Table Fields of Interest";
				parameterinfoInput.Name = "fields";
				parameterinfoInput.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
				parameterinfoInput.AddDependency("in_table");
				parameterinfoInput.DisplayOrder = 4;
				parameterinfoInput.ControlCLSID = controlUID;
				parameters.Add(parameterinfoInput);

				IGPParameterEdit parameterinfoOut_Features = new GPParameterClass();
				parameterinfoOut_Features.DataType = new GPFeatureLayerType();
				parameterinfoOut_Features.Value = new GPFeatureLayer();
				parameterinfoOut_Features.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
				parameterinfoOut_Features.DisplayName = "Output MODFLOW Feature Class";
				parameterinfoOut_Features.Name = "out_features";
				parameterinfoOut_Features.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
				parameterinfoOut_Features.AddDependency("in_features");
				parameterinfoOut_Features.DisplayOrder = 7;
				parameters.Add(parameterinfoOut_Features);

				string errMsg = "";
				string tag = "BASIC";
				// If the configuration has no BASIC layer, or further down no CELLINDEX layer, the
				// property returns null instead of a parameter list.
				ApLayer BasicLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, tag, ref errMsg);
				if (BasicLayer == null)
				{
					return null;
				}
				// The Basic parameter's data type and value come from the configured layer before
				// its label, category and order are set.
				parameterinfoInput = ApConfigGP.GetGPParameterFromApLayer("", BasicLayer, "in_basic",
					esriGPParameterDirection.esriGPParameterDirectionInput,
					esriGPParameterType.esriGPParameterTypeRequired);

				parameterinfoInput.DisplayName = "Input Basic Table";
				parameterinfoInput.Category = "MODFLOW Tables";
				parameterinfoInput.DisplayOrder = 5;
				parameters.Add(parameterinfoInput);

				tag = "CELLINDEX";
				ApLayer CellIndexLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, tag, ref errMsg);
				if (CellIndexLayer == null)
				{
					return null;
				}
				parameterinfoInput = ApConfigGP.GetGPParameterFromApLayer("", CellIndexLayer, "in_cellindex",
					esriGPParameterDirection.esriGPParameterDirectionInput,
					esriGPParameterType.esriGPParameterTypeRequired);

				parameterinfoInput.DisplayName = "Input CellIndex Table";
				parameterinfoInput.DisplayOrder = 6;
				parameterinfoInput.Category = "MODFLOW Tables";
				parameters.Add(parameterinfoInput);
				//
				//Filter
				IGPParameterEdit parameterinfoFilter = new GPParameterClass();
				parameterinfoFilter.DataType = new GPSQLExpressionType();
				parameterinfoFilter.Value = new GPSQLExpression();
				parameterinfoFilter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
				parameterinfoFilter.DisplayName = "Additional Filtering Expression";
				parameterinfoFilter.Name = "filter";
				parameterinfoFilter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
				parameterinfoFilter.AddDependency("in_table");
				parameterinfoFilter.DisplayOrder = 3;
				parameters.Add(parameterinfoFilter);

				//Grid Layer Choice
				//
				IGPParameterEdit pLayerChoice = new GPParameterClass();
				// Grid layer is optional; when left blank Execute reads it as 0, meaning all
				// layers.
				pLayerChoice.DataType = new GPLongType();
				pLayerChoice.Value = new GPLong();
				pLayerChoice.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
				pLayerChoice.DisplayName = "Grid Layer (K)";
				pLayerChoice.Name = "grid_layer";
				pLayerChoice.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
				pLayerChoice.DisplayOrder = 7;
				parameters.Add(pLayerChoice);

				//Active Cells Choice
				//
				IGPParameterEdit pActiveChoice = new GPParameterClass();
				// The active flag offers two coded values, true for only active cells and false
				// for all cells, and defaults to true.
				pActiveChoice.DataType = new GPBooleanType();
				pActiveChoice.Value = new GPBoolean();
				IGPBoolean pTrue = new GPBoolean();
				IGPBoolean pFalse = new GPBoolean();
				pTrue.Value = true;
				pFalse.Value = false;
				IGPCodedValueDomain pActive = new GPCodedValueDomainClass();
				pActive.AddCode((IGPValue)pTrue, "Only Active Cells");
				pActive.AddCode((IGPValue)pFalse, "All Cells");
				pActiveChoice.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
				pActiveChoice.DisplayName = "Only Active Cells";
				pActiveChoice.Name = "active_cells";
				pActiveChoice.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
				pActiveChoice.Domain = (IGPDomain)pActive;
				pActiveChoice.Value = new GPBooleanType().CreateValue("true");
				parameters.Add(pActiveChoice);

				return parameters;
			}
		}

		/// <summary>
		/// Called by the framework before Execute; fills m_Parameters once and records the index
		/// field positions that Execute later reads.
		/// </summary>
		public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
		{
			if (m_Parameters == null)
			{
				m_Parameters = this.ParameterInfo;
			}

			// updateValues is passed through here and the next flag is true, whereas Execute
			// passes false for both.
			IGPMessages messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues,
				updateValues, true, envMgr);

			IWorkspace inWs = null;
			IWorkspace inTableWs = null;

			// Check the input features workspace
			//
			IGPParameter parameter = (IGPParameter)paramvalues.get_Element(0);
			IGPValue paramValue = m_GPUtilities.UnpackGPValue(parameter);
			// Decoding and opening work on a clone of each parameter value.
			IClone pClone = (IClone)paramValue;
			IGPValue gpValue = (IGPValue)pClone.Clone();
			IFeatureClass pFeatureClass;
			IQueryFilter pQf;

			if (!gpValue.IsEmpty())
			{
				m_GPUtilities.DecodeFeatureLayer(gpValue, out pFeatureClass, out pQf);
				if (pFeatureClass != null)
				{
					IDataset inDs = (IDataset)pFeatureClass;
					inWs = inDs.Workspace;

					// FindField gives -1 for an absent field; these positions are kept in the
					// fields for Execute.
					idx_Feature_IJK = pFeatureClass.FindField("IJK");
					idx_Feature_IJ = pFeatureClass.FindField("IJ");
				}
			}
			// Check the MODFLOW table
			//
			parameter = (IGPParameter)paramvalues.get_Element(1);
			IGPValue gpvalue2 = m_GPUtilities.UnpackGPValue(parameter);
			pClone = (IClone)gpvalue2;
			IGPValue TbvalueCI = (IGPValue)pClone.Clone();
			// An empty table value leaves the table positions at whatever an earlier call set,
			// just as an empty feature value leaves the feature positions.
			if (!TbvalueCI.IsEmpty())
			{
				// OpenDataset is checked for null before Workspace is read.
				IDataset TableDataset = m_GPUtilities.OpenDataset(TbvalueCI);
				if (TableDataset == null)
				{
					messages.AddError(2, "Could not open input MODFLOW table.");
					return messages;
				}
				inTableWs = TableDataset.Workspace;
				ITable CellIndexTable = (ITable)TableDataset;
				idx_Table_IJK = CellIndexTable.FindField("IJK");
				idx_Table_IJ = CellIndexTable.FindField("IJ");
			}
			string error;
			// The workspace and index checks run only when both inputs opened. Exactly one of IJK
			// and IJ must be present on each side; for example, a table holding both fields gets
			// the both-indexes error.
			if (inWs != null && inTableWs != null)
			{
				if (inWs != inTableWs)
				{
					error = "Input features and MODFLOW table need ";
					error += "to be in the same workspace.";
					messages.AddError(2, error);
				}
				// at least show if the indexes are correct
				//
				if (idx_Feature_IJK == -1 && idx_Feature_IJ == -1)
					messages.AddError(2, "MODFLOW Features are missing an IJK or IJ index");

				if (idx_Feature_IJK != -1 && idx_Feature_IJ != -1)
					messages.AddError(2, "MODFLOW Features have both IJ and IJK indexes");

				if (idx_Table_IJK == -1 && idx_Table_IJ == -1)
					messages.AddError(2, "MODFLOW Table is missing an IJK or IJ index");

				if (idx_Table_IJK != -1 && idx_Table_IJ != -1)
					messages.AddError(2, "MODFLOW Table has both IJK and IJ indexes");
			}

			IGPMessage pMessage = (IGPMessage)messages;
			if (pMessage.IsError())
			{
				return messages;
			}

			return messages;
		}

		#endregion

		#region private members

		/// <summary>
		/// Builds a table of cells active in at least one layer: a query table joins Basic and
		/// CellIndex rows whose IBOUND is nonzero and whose IJK values match, then
		/// Statistics_analysis groups that view by CellIndex.IJ, keeping the minimum CellIndex.IJK.
		/// Returns the opened output table, or null when a required field is missing or a tool
		/// returns no result.
		/// </summary>
		private ITable GetIBoundUnion(ITable pBasicTable, ITable pCellIndexTable,
			string szWorkspace, ref IGPMessages validateMsgs)
		{
			ITable pUnion;
			Geoprocessor gp = new Geoprocessor();

			// first join the tables together
			//
			IGeoProcessorResult pOutResult;
			IDataset pBasicDataset = (IDataset)pBasicTable;
			IDataset pCellIndexDataset = (IDataset)pCellIndexTable;

			// Variant to hold the parameters for making the join
			//
			string inWs = szWorkspace;
			// Output to Make Table View
			//
			string sRawJoin = inWs + "\\" + pBasicDataset.Name + ";" + inWs + "\\" + pCellIndexDataset.Name;
			// The query table input is the two table paths under szWorkspace separated by a
			// semicolon, and the result is the view CellIndex_Basic.
			string TableView = "CellIndex_Basic";
			string JOIN_FIELDS = "USE_KEY_FIELDS";
			// The key field and the where clause qualify fields with the table names CellIndex and
			// Basic, so the datasets have to carry those names in the workspace.
			string KEY_FIELDS = "CellIndex." + pCellIndexTable.OIDFieldName;
			string WhereClause = "";
			// need to make sure we catch errors here...
			//
			int tf1 = pBasicTable.FindField("IBOUND");
			int tfC = pBasicTable.FindField("IJK");
			int tfIJK = pCellIndexTable.FindField("IJK");
			// Each missing IBOUND or IJK field adds an error to the caller's validateMsgs, and any
			// error there returns null before a tool runs.
			if (tf1 == -1)
			{
				validateMsgs.AddError(2, "Basic Table is missing an IBOUND Field");
			}
			if (tfC == -1)
			{
				validateMsgs.AddError(2, "Basic Table is missing an IJK Field");
			}
			if (tfIJK == -1)
			{
				validateMsgs.AddError(2, "CellIndex Table is missing an IJK Field");
			}
			IGPMessage msg1 = (IGPMessage)validateMsgs;
			if (msg1.IsError())
			{
				
				return null;
			}

			// Example: if IJ 17 appears in CellIndex rows with IJK 101, 201 and 301 whose Basic
			// IBOUND values are 0, 1 and -1, only 201 and 301 pass this clause.
			WhereClause = "Basic.IBOUND <> 0 AND Basic.IJK = CellIndex.IJK";

			IVariantArray parameters = new VarArrayClass();
			try
			{
				parameters.Add(sRawJoin);
				parameters.Add(TableView);
				parameters.Add(JOIN_FIELDS);
				parameters.Add(KEY_FIELDS);
				parameters.Add("");
				parameters.Add(WhereClause);
			}
			catch (Exception)
			{
			}
			IGPMessages pMakeTableMessages = new GPMessagesClass();

			// MakeQueryTable_management takes input tables, output view, key field option, key
			// field, an empty field list and the where clause in that order.
			pOutResult = (IGeoProcessorResult)gp.Execute("MakeQueryTable_management", parameters, null);
			if (pOutResult == null)
			{
				pMakeTableMessages.AddError(2, "Error joining Basic and CellIndex tables");
				return null;
			}
			pOutResult.GetOutput(0);

			// Generate table
			// Summary Statistics
			//
			// Make sure TableView is defined
			//
			string Inputdb = szWorkspace;
			string inTable = TableView;
			string outTable = "IBOUNDUnion";
			// The statistics output is written into the input workspace under a fixed name. An
			// existing IBOUNDUnion table there is overwritten.
			string outFullName = Inputdb + "\\" + outTable;
			// Continuing the example, IJ 17 gets one output row holding the minimum IJK, 201; an
			// IJ whose rows all have IBOUND 0 gets no row at all.
			string statFields = "CellIndex.IJK Min";
			string CaseField = "CellIndex.IJ";

			// The same variant array is cleared and reused for the statistics tool's input view,
			// output path, statistics field and case field.
			parameters.RemoveAll();

			parameters.Add(inTable);
			parameters.Add(outFullName);
			parameters.Add(statFields); // an attribute and an operation
			parameters.Add(CaseField);

			bool bOldValue = gp.TemporaryMapLayers; // We don't need to add to TOC
			// The statistics table is kept off the map's table of contents, and the previous
			// settings are restored right after the tool returns.
			gp.TemporaryMapLayers = true;
			bool bOldOverwrite = gp.OverwriteOutput;
			gp.OverwriteOutput = true;
			IGeoProcessorResult pResult;

			pResult = (IGeoProcessorResult)gp.Execute("Statistics_analysis", parameters, null);
			gp.TemporaryMapLayers = bOldValue;
			gp.OverwriteOutput = bOldOverwrite;
			if (pResult == null)
			{
				pMakeTableMessages.AddError(2, "Error creating summary statistics table");
				return null;
			}
			// The first output of the statistics run is reopened as a table for the caller.
			IGPValue ipOutputValue = pResult.GetOutput(0);
			IDataset pOutDataset = m_GPUtilities.OpenDataset(ipOutputValue);
			pUnion = (ITable)pOutDataset;
			return pUnion;
		}


		#endregion

	}
}
