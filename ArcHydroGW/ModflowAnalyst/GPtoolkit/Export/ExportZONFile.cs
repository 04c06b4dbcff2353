/*
 * Exports MODFLOW zone data to a ZON text file as an ArcGIS geoprocessing tool, using a Zones
 * table, a ZoneNames table and a DISVars table. ParameterInfo reads the project document and
 * project name from the geoprocessing environment, loads that document, and builds five
 * parameters: the three tables, taken from configured layers, then the output file and comments.
 * Validate caches those parameter definitions, fills any table the framework rejects with the
 * layer from the configuration, and validates again. Execute repeats that fill-in, checks the
 * required fields, deletes any old output, reads the grid size, and hands the tables and field
 * indices to the native worker before saving the configuration node. The document, project, work
 * manager and node name set in ParameterInfo are shared by every later lookup, so ParameterInfo
 * must run before Validate and Execute.
 */
using System;
using System.Runtime.InteropServices;
using System.Configuration.Install;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.DataSourcesRaster;

using ESRI.APWR.ArcHydroGPTools;
using ApFramework9;

using ArcHydroGW.Utilities;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
	[Guid("8bfd1802-685a-4daa-b87b-6b04bac3ddcb")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportZONFile")]
	public class ExportZONFile : IGPFunction
	{
		#region class members

		/// <summary>
		/// Parameter definitions built by ParameterInfo; only Validate assigns this, and Execute
		/// validates against it, so Execute depends on Validate having run first.
		/// </summary>
		private IArray m_Parameters;
		private IGPUtilities m_GPUtilities;
		private Geoprocessor m_gp;
		/// <summary>
		/// Path of the project document; set in ParameterInfo from the environment, or from the
		/// default configuration file when the environment gives nothing; also used when saving at
		/// the end of Execute.
		/// </summary>
		private string m_ahdName;
		/// <summary>
		/// Project name from the environment; a null or empty value is stored as an empty string.
		/// </summary>
		private string m_ahProjName;
		/// <summary>
		/// Work manager loaded from the project document; every configuration lookup goes through
		/// it, and Execute saves through its XML manager.
		/// </summary>
		private ApProgWorkMgr m_apProgMgr;
		/// <summary>
		/// Configuration node name returned by LoadXml; it is the key for every layer lookup and
		/// for the final save.
		/// </summary>
		private string m_configNodeName;

        //This is a reference to the function within the AHGW_Worker native DLL.
        static private bool fnExportZONFile(String szFilename, String szComments, int numi, int numj, [MarshalAs(UnmanagedType.IUnknown)] object a_Zones, int idx_zon_zoneid, int idx_zon_ij, int idx_zon_izon, [MarshalAs(UnmanagedType.IUnknown)] object a_ZoneNames, int idx_znm_zoneid, int idx_znm_zonename, int idx_znm_arraymult, [MarshalAs(UnmanagedType.IUnknown)] object a_Message, [MarshalAs(UnmanagedType.IUnknown)] object a_TrackCancel) =>
            AHGW_Worker.Worker.fnExportZONFile(szFilename, szComments, numi, numj, a_Zones, idx_zon_zoneid, idx_zon_ij, idx_zon_izon, a_ZoneNames, idx_znm_zoneid, idx_znm_zonename, idx_znm_arraymult, a_Message, a_TrackCancel);

        /// <summary>
        /// Returned by MetadataFile.
        /// </summary>
        private string m_metadatafile = "ExportZONFile.xml";

		/// <summary>
		/// Topic inside the help file named below, returned by HelpContext.
		/// </summary>
		private int m_HelpContextID = 7350021;
		private string m_szHelpFile = "ArcHydroGW.chm";

		#endregion

		#region class constructor

		public ExportZONFile()
		{
			// The geoprocessor is used only in ParameterInfo, to read the document and project
			// environment values.
			m_GPUtilities = new GPUtilitiesClass();
			m_gp = new Geoprocessor();
		}

		#endregion

		#region IGPFunction Members

		public UID DialogCLSID
		{
			// Null means the tool supplies no custom dialog class.
			get { return null; }
		}

		public string DisplayName
		{
			get 
			{
				return "Export ZON File";
			}
		}

		//Main geoprocessing method/function.  Called when tool is executed.
		public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
		{
		
			// Any exception below ends the run with its message added as a single error.
			try
			{
				//Validate the parameters
				IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

				//See if the InternalValidate found something wrong
				bool bInternalValidateFound = false;
				// An error from the first validation alone already forces the second validation
				// further down, even if no parameter gets refilled.
				if (validateMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
				{
					bInternalValidateFound = true;
				}

				//Check for missing, need to obtain from config file
				IGPParameter pParam;
				IGPValue gpValue;
				ApLayer pLayer;
				string datasetpath = "";
				string err_info = "";

				// Validation messages follow parameter order: 0 is Zones, 1 is ZoneNames, 2 is
				// DISVars. An error at an index replaces that parameter's value with the layer the
				// configuration holds under the matching tag.
				IGPMessage message1 = validateMessages.GetMessage(0);
				if (message1.IsError())
				{
					//Zones is missing
					pParam = (IGPParameter)paramvalues.get_Element(0);	//parameter
					gpValue = m_GPUtilities.UnpackGPValue(pParam);		//unpack value naming info embedded

					//Get from config file
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONES", ref datasetpath);
					IGPValue dataElementValue = ApConfigGP.GPValueFromApLayer(datasetpath, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

					m_GPUtilities.PackGPValue(dataElementValue, pParam);				//put it back in

					//Flag for re-validation
					bInternalValidateFound = true;
				}

				IGPMessage message2 = validateMessages.GetMessage(1);
				if (message2.IsError())
				{
					//ZoneNames is missing
					pParam = (IGPParameter)paramvalues.get_Element(1);	//parameter
					gpValue = m_GPUtilities.UnpackGPValue(pParam);		//unpack value naming info embedded

					//Get from config file
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref datasetpath);
					IGPValue dataElementValue = ApConfigGP.GPValueFromApLayer(datasetpath, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

					m_GPUtilities.PackGPValue(dataElementValue, pParam);				//put it back in

					//Flag for re-validation
					bInternalValidateFound = true;
				}

				IGPMessage message3 = validateMessages.GetMessage(2);
				if (message3.IsError())
				{
					//DISVars is missing
					pParam = (IGPParameter)paramvalues.get_Element(2);	//parameter
					gpValue = m_GPUtilities.UnpackGPValue(pParam);		//unpack value naming info embedded

					//Get from config file
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref datasetpath);
					IGPValue dataElementValue = ApConfigGP.GPValueFromApLayer(datasetpath, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

					m_GPUtilities.PackGPValue(dataElementValue, pParam);				//put it back in

					//Flag for re-validation
					bInternalValidateFound = true;
				}

				// Re-validation checks the values just filled from the configuration, so the
				// second pass below sees their state and not the original error.
				if (bInternalValidateFound)
				{
					//if something was found missing but fixed with the config file, re-validate
					validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
				}

				//Check for required parameters missing or whatever
				bInternalValidateFound = false;
				// The second pass reports every table still in error, so the user sees all three
				// problems at once instead of only the first.
				message1 = validateMessages.GetMessage(0);
				if (message1.IsError())
				{
					message.AddError(2, "in_zones_table not defined properly");
					bInternalValidateFound = true;
				}

				message2 = validateMessages.GetMessage(1);
				if (message2.IsError())
				{
					message.AddError(2, "in_zonenames_table not defined properly");
					bInternalValidateFound = true;
				}

				message3 = validateMessages.GetMessage(2);
				if (message3.IsError())
				{
					message.AddError(2, "in_disvars_table not defined properly");
					bInternalValidateFound = true;
				}
	
				// Stops before any table is opened if a required table is still invalid.
				if (bInternalValidateFound)
				{	return; }

				//We have all our parameters it seems
				//Get our table(s) and proposed values
				ITable pZonesTable;
				ITable pZoneNamesTable;
				ITable pDISVarsTable;
				IGPValue zonesGPValue;
				IGPValue zonenamesGPValue;
				IGPValue disvarsGPValue;
				// Each table is opened by its parameter index, and its GP value is kept for the
				// field matching below.
				pZonesTable = GPUtils.GetParamTableAndGPValue(paramvalues, 0, out zonesGPValue);
				pZoneNamesTable = GPUtils.GetParamTableAndGPValue(paramvalues, 1, out zonenamesGPValue);
				pDISVarsTable = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out disvarsGPValue);
			
				//Get the output file, must be in output folder
				pParam = (IGPParameter)paramvalues.get_Element(3);
				IGPValue outFileValue = m_GPUtilities.UnpackGPValue(pParam);
				// Path of the output ZON file, taken from parameter 3.
				string szFileName = outFileValue.GetAsText();

				//Get comments if any
				pParam = (IGPParameter)paramvalues.get_Element(4);
				// Comments are read from parameter 4 as the text form of the value table; this
				// text goes unchanged to the native writer.
				string comments = pParam.Value.GetAsText();

				//Make sure things agree
				//construct an ApLayers and ApLayer -- functions can ignore fields passed if not needed
				System.Collections.Hashtable paramGPValues = new System.Collections.Hashtable();
				ApLayers pLayers = new ApLayersClass();
				ApFields pFields;
				ApField pField;
				string fldTagName="";

				pLayer = new ApLayerClass();
				pLayer.TagName = "ZONES";
				pLayer.ForInput = true;
				pFields= pLayer.Fields;
				// ZONEID, IJ and IZON are all required; their indices are looked up again after
				// the configuration check.
				fldTagName = "ZONEID"; pField= new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist =(short) ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);
				fldTagName = "IJ"; pField= new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist =(short) ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);
				fldTagName = "IZON"; pField= new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist =(short) ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);

				// The layer is added to the collection under its own tag, the same key used in the
				// hashtable on the next line.
				fldTagName = pLayer.TagName; pLayers.Add(ref pLayer , ref fldTagName);
				paramGPValues.Add(pLayer.TagName, zonesGPValue);

				pLayer = new ApLayerClass();
				pLayer.TagName = "ZONENAMES";
				pLayer.ForInput = true;
				pFields = pLayer.Fields;
				fldTagName = "ZONEID"; pField = new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist = (short)ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);
				fldTagName = "ZONENAME"; pField = new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist = (short)ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);
				fldTagName = "ARRAYMULT"; pField = new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist = (short)ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);

				fldTagName = pLayer.TagName; pLayers.Add(ref pLayer, ref fldTagName);
				paramGPValues.Add(pLayer.TagName, zonenamesGPValue);

				pLayer = new ApLayerClass();
				pLayer.TagName = "DISVARS";
				pLayer.ForInput = true;
				pFields = pLayer.Fields;
				// Six DISVars fields are marked required, but only the NLAY, NROW and NCOL indices
				// are read later.
				fldTagName = "NLAY"; pField = new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist = (short)ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);
				fldTagName = "NROW"; pField = new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist = (short)ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);
				fldTagName = "NCOL"; pField = new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist = (short)ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);
				fldTagName = "ITMUNI"; pField = new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist = (short)ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);
				fldTagName = "LENUNI"; pField = new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist = (short)ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);
				fldTagName = "REFTIME"; pField = new ApFieldClass(); pField.TagName = fldTagName; pField.MustExist = (short)ApFieldMustExist.apFMERequired; pFields.Add(ref pField, ref fldTagName);

				fldTagName = pLayer.TagName; pLayers.Add(ref pLayer, ref fldTagName);
				paramGPValues.Add(pLayer.TagName, disvarsGPValue);

				err_info = "";
				// Any text left in err_info means the tables did not match the configured layers,
				// and the tool stops with that text as its error.
				ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, paramGPValues, ref err_info);
				if (err_info.Length > 0)
				{
					message.AddError(2, err_info);
					return;
				}

				//Delete existing output file if exists
				bool bProceed = ExportUtils.DeleteExistingTextFile(envMgr, szFileName, message);
				if (!bProceed)
				{	return; }

				//Okay, we're ready to pass in the data, some information first
				//Zones
				int idxZoneID; int idxIJ; int idxIZON; 
				// A field index of -1 means that field was not found in the table, and the tool
				// stops.
				SharedFeatures.GetZonesFieldIdx(pLayers, pZonesTable, out idxZoneID, out idxIJ, out idxIZON);
				if ((idxZoneID == -1)
					|| (idxIJ == -1)
					|| (idxIZON == -1))
				{
					message.AddError(2, "Could not find Zones table fields.");
					return;
				}

				//ZoneNames
				int idxZNMID; int idxZName; int idxArrayMult;
				SharedFeatures.GetZoneNamesFieldIdx(pLayers, pZoneNamesTable, out idxZNMID, out idxZName, out idxArrayMult);
				if ((idxZNMID == -1)
					|| (idxZName == -1)
					|| (idxArrayMult == -1))
				{
					message.AddError(2, "Could not find ZoneNames table fields.");
					return;
				}

				//DISVars
				int idxNLAY; int idxNROW; int idxNCOL;
				SharedFeatures.GetDISVarsFieldIdx(pLayers, pDISVarsTable, out idxNLAY, out idxNROW, out idxNCOL);
				if ((idxNLAY == -1)
					|| (idxNROW == -1)
					|| (idxNCOL == -1))
				{
					message.AddError(2, "Could not find DISVars table fields.");
					return;
				}

				//convert NROW and NCOL to variables
				int nlay = -1, nrow = -1, ncol = -1;
				// Reads the grid size from the DISVars table. Only nrow and ncol reach the native
				// writer, together with the two tables as COM objects, their field indices, and
				// the message and cancel objects, so it can report progress and stop early.
				if (SharedFeatures.GetDISVarsValues(pDISVarsTable, idxNLAY, idxNROW, idxNCOL, out nlay, out nrow, out ncol) == false)
				{
					message.AddError(2, "Could not read DISVars table.");
					return;
				}

				//pass the lot to the dll
				if (fnExportZONFile(szFileName, comments, 
						//DISVars
						nrow, ncol,
						//Zones
						pZonesTable, 
						idxZoneID, idxIJ, idxIZON,
						//ZoneNames
						pZoneNamesTable,
						idxZNMID, idxZName, idxArrayMult,
						message, trackcancel) == false)
				{
					// When the native writer returns false, the run ends here and the
					// configuration node is not saved. On success the node is written back to the
					// project document.
					message.AddError(2, "Could not write ZON file.");
					return;
				}

				//save config file
				m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
			}
			catch (Exception ee)
			{
				message.AddError(2, ee.Message);
			}

		}

		public IName FullName
		{
			get
			{
				// The factory looks the tool up by "ExportZONFile", the same string returned by
				// Name, so the two must stay equal.
				IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
				return (IName)functionFactory.GetFunctionName("ExportZONFile");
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

		public bool IsLicensed()
		{
			// The tool needs no license check and always reports itself as licensed.
			return true;
		}

		public string MetadataFile
		{
			get { return m_metadatafile; }
		}

		public string Name
		{
			get { return "ExportZONFile"; }
		}

		public IArray ParameterInfo
		{
			get 
			{
				try
				{
					//Get Project Name from environment
					m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
					m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
					if ((m_ahdName == null) || (m_ahdName.Length == 0))
					{
						//No document set, try to obtain the default
						m_ahdName = GWConfig.GWConfig.GWXMlFile();
					}

					if ((m_ahProjName == null) || (m_ahProjName.Length == 0))
					{
						m_ahProjName = "";
					}

					//Extract data from Project Document
					m_apProgMgr = new ApProgWorkMgrClass();
					// Loading the document must come before any GetApLayer call, because those
					// calls need both the work manager and the node name set here.
					m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

					//Get parameters for extraction
					IArray pParameterArray = new ESRI.ArcGIS.esriSystem.ArrayClass();
					IGPParameterEdit pParam;
					string datasetpath = "";

					// If any of the three configured layers is missing, the whole parameter list
					// is null and the tool has no parameters.
					ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONES", ref datasetpath);
					if (pLayer == null)
					{	return null;	}
					// The order in which parameters are added fixes the indices 0 to 4 that
					// Validate and Execute read: zones, zone names, DISVars, output file, then
					// comments.
					pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_zones_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
					pParam.DisplayName = "Input Zones Table";
					pParam.Category = "Parameters";
					pParameterArray.Add(pParam);

					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref datasetpath);
					if (pLayer == null)
					{	return null;	}
					pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_zonenames_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired) ;
					pParam.DisplayName = "Input ZoneNames Table";
					pParam.Category = "Parameters";
					pParameterArray.Add(pParam);

					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref datasetpath);
					if (pLayer == null)
					{	return null;	}
					pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_disvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
					pParam.DisplayName = "Input DISVars Table";
					pParam.Category = "Discretization (DIS)";
					pParameterArray.Add(pParam);

					//Output file
					pParam = new GPParameterClass() as IGPParameterEdit;
					// The output is a required file parameter that starts with an empty file
					// value; Execute reads it back as text at index 3.
					pParam.DataType = new DEFileTypeClass();
					pParam.Value = new DEFileClass();
					pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
					pParam.DisplayName = "Output ZON file";
					pParam.Name = "out_zon_file";
					pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
					pParameterArray.Add(pParam);

					//Comments
					IGPValueTableType gPValueTableType = new GPValueTableType();
					IGPValueTable comments = new GPValueTable();

					IGPDataType CommentsType = new GPStringType();
					gPValueTableType.AddDataType(CommentsType, "Comments", 100, null);
					comments.AddDataType(CommentsType);

					pParam = new GPParameterClass() as IGPParameterEdit;
					pParam.DataType = gPValueTableType;
					pParam.Value = (IGPValue)comments;
					pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
					pParam.DisplayName = "Comments";
					pParam.Name = "comments";
					pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
					pParam.Category = "Comments";
					pParameterArray.Add(pParam);

					return pParameterArray;
				}
				catch (Exception)
				{	return null;	}
			}
		}

		public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
		{
			try
			{
				// The definitions are built once and then reused by this method and by Execute.
				if (m_Parameters == null)
				{	m_Parameters = ParameterInfo; }

				//First call the base validate
				IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

				//Check for missing, need to obtain from config file
				IGPParameter pParam;
				IGPValue gpValue;
				ApLayer pLayer;
				bool bInternalValidateFound = false;
				string datasetpath = "";

				// Same fill-in as in Execute: each table the validation rejects takes the layer
				// configured under its tag.
				IGPMessage message1 = validateMessages.GetMessage(0);
				if (message1.IsError())
				{
					//Zones is missing
					pParam = (IGPParameter)paramvalues.get_Element(0);	//parameter
					gpValue = m_GPUtilities.UnpackGPValue(pParam);		//unpack value naming info embedded

					//Get from config file
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONES", ref datasetpath);
					IGPValue dataElementValue = ApConfigGP.GPValueFromApLayer(datasetpath, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

					m_GPUtilities.PackGPValue(dataElementValue, pParam);				//put it back in

					//Flag for re-validation
					bInternalValidateFound = true;
				}

				IGPMessage message2 = validateMessages.GetMessage(1);
				if (message2.IsError())
				{
					//ZoneNames is missing
					pParam = (IGPParameter)paramvalues.get_Element(1);	//parameter
					gpValue = m_GPUtilities.UnpackGPValue(pParam);		//unpack value naming info embedded

					//Get from config file
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref datasetpath);
					IGPValue dataElementValue = ApConfigGP.GPValueFromApLayer(datasetpath, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

					m_GPUtilities.PackGPValue(dataElementValue, pParam);				//put it back in

					//Flag for re-validation
					bInternalValidateFound = true;
				}

				IGPMessage message3 = validateMessages.GetMessage(2);
				if (message3.IsError())
				{
					//DISVars is missing
					pParam = (IGPParameter)paramvalues.get_Element(2);	//parameter
					gpValue = m_GPUtilities.UnpackGPValue(pParam);		//unpack value naming info embedded

					//Get from config file
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref datasetpath);
					IGPValue dataElementValue = ApConfigGP.GPValueFromApLayer(datasetpath, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

					m_GPUtilities.PackGPValue(dataElementValue, pParam);				//put it back in

					//Flag for re-validation
					bInternalValidateFound = true;
				}

				// Validates again only when at least one table was refilled, so the messages
				// returned match the filled values.
				if (bInternalValidateFound)
				{
					//if something was found missing but fixed with the config file, re-validate
					validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
				}

				// The caller receives the final messages; an exception anywhere above returns null
				// instead.
				return validateMessages;
			}
			catch (Exception)
			{	return null;	}
		}
		#endregion
	}
}
