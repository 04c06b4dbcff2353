/*
 * Exposes a geoprocessing tool that writes a BCF package text file from six input tables and two
 * further parameters: an output file path and comments. ParameterInfo loads the configuration XML
 * and builds the eight parameters, and it also sets the shared state that the other members read:
 * m_apProgMgr, m_configNodeName, m_ahProjName and m_ahdName. Validate builds and caches
 * m_Parameters from ParameterInfo the first time it runs, so it must run before Execute
 * revalidates. In Validate and Execute, any table parameter that fails validation is replaced with
 * its default from the configuration. Execute then checks that each required field can be found,
 * reads the scalar values and grid size, and passes everything to a worker that writes the file.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.GeoprocessingUI;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.APWR.ArcHydroGPTools;

using ArcHydroGW.Utilities;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
	/// <summary>
	/// Summary description for ExportPackageBCF.
	/// </summary>
	[Guid("db6c5b52-9367-448b-a8ad-f0d3ce0eb567")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageBCF")]
	public class ExportPackageBCF : IGPFunction
	{
		/// <summary>
		/// Parameter definitions cached by Validate from ParameterInfo; Execute passes them to
		/// InternalValidate, so they are still null if Execute runs before any Validate call.
		/// </summary>
		IArray m_Parameters = null;
		/// <summary>
		/// Shared validation and pack/unpack helper, created once in the constructor and used by
		/// Validate and Execute.
		/// </summary>
		private IGPUtilities m_GPUtilities = null;
		/// <summary>
		/// Used only to read the "ahgwdocument" and "ahgwprojectname" environment values in
		/// ParameterInfo.
		/// </summary>
		private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp = null;
		/// <summary>
		/// Path of the configuration document, set in ParameterInfo and passed by ref to
		/// SaveNode2File at the end of Execute.
		/// </summary>
		private string m_ahdName = null;
		/// <summary>
		/// Project name used in every configuration lookup; ParameterInfo sets it to an empty
		/// string, never null.
		/// </summary>
		private string m_ahProjName = null;
		/// <summary>
		/// Configuration manager created and loaded in ParameterInfo and passed by ref to every
		/// ApConfigGP call.
		/// </summary>
		private ApFramework9.ApProgWorkMgr m_apProgMgr = null;

		/// <summary>
		/// Root configuration node name returned by LoadXml; config lookups and the final save use
		/// it.
		/// </summary>
		private string m_configNodeName = null;

		/// <summary>
		/// Forwards every argument unchanged to the worker. The three tables, the cancel tracker
		/// and the message sink are marshalled as IUnknown COM objects, and each idx_ argument is a
		/// field index into the table that precedes it. numi, numj and numk receive rows, columns
		/// and layers in that order. The boolean result decides whether Execute reports "Could not
		/// write BCF file."
		/// </summary>
		private static bool fnExportPackageBCF(string szFilename, string szComments, int numi,
			int numj,	int numk, int IBCFCB, double HDRY, int IWDFLG, 
			double WETFCT, int IWETIT, int IHDWET,	[MarshalAs(UnmanagedType.IUnknown)] object a_BCFProperties,
			int idx_bcp_ijk, int idx_bcp_hy, int idx_bcp_tran,
			int idx_bcp_vcont, int idx_bcp_sf1, int idx_bcp_sf2, int idx_bcp_wetdry,
			[MarshalAs(UnmanagedType.IUnknown)] object a_BCFLayers,
			int idx_bcl_layer, int idx_bcl_layavg, int idx_bcl_laycon, int idx_bcl_trpy,
			int idx_bcl_am_sf1, int idx_bcl_am_tran, int idx_bcl_am_hy, int idx_bcl_am_vcont,
			int idx_bcl_am_sf2, int idx_bcl_am_wetdry,
			[MarshalAs(UnmanagedType.IUnknown)] object a_StressPeriods,
			int idx_spd_ssortr,
			[MarshalAs(UnmanagedType.IUnknown)] object a_TrackCancel,
			[MarshalAs(UnmanagedType.IUnknown)] object a_Message) =>
		    AHGW_Worker.Worker.fnExportPackageBCF(szFilename, szComments, numi, numj, numk, IBCFCB, HDRY, IWDFLG, WETFCT, IWETIT, IHDWET, a_BCFProperties, idx_bcp_ijk, idx_bcp_hy, idx_bcp_tran, idx_bcp_vcont, idx_bcp_sf1, idx_bcp_sf2, idx_bcp_wetdry, a_BCFLayers, idx_bcl_layer, idx_bcl_layavg, idx_bcl_laycon, idx_bcl_trpy, idx_bcl_am_sf1, idx_bcl_am_tran, idx_bcl_am_hy, idx_bcl_am_vcont, idx_bcl_am_sf2, idx_bcl_am_wetdry, a_StressPeriods, idx_spd_ssortr, a_TrackCancel, a_Message);

		// These are used for help
		private string m_metadatafile = "ExportPackageBCF.xml";
		/// <summary>
		/// Returned unchanged by HelpContext; together with m_szHelpFile it points the tool's help
		/// at a topic.
		/// </summary>
		private int m_HelpContextID = 7350011;
		private string m_szHelpFile = "ArcHydroGW.chm";

		// Constructor
		public ExportPackageBCF()
		{
			// Both helpers are created here because ParameterInfo, Validate and Execute can be
			// called before anything else sets them up.
			m_GPUtilities = new GPUtilitiesClass();
			m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
		}

		#region IGPFunction Members

		/// <summary>
		/// Null tells the framework to use its default tool dialog.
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
				// Label shown for the tool, as distinct from the internal Name "ExportPackageBCF".
				return "Export Package BCF";
			}
		}

		/// <summary>
		/// Runs the tool. It repeats Validate's default-filling pass, stops on any input error
		/// still left, and registers the expected fields for each table. Then it resolves field
		/// indices, reads the scalar values, deletes any existing output file and calls the worker.
		/// Every failure path adds an error with code 2 and returns without throwing.
		/// </summary>
		public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
		{
			// Any exception, including a COM failure or an invalid cast, is turned into an error
			// message by the catch at the end.
			try
			{
				// Get messages from default validate (i.e. internal validate from Create Model)
				IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

				// Next, filled out default values via internal validate. Slower than hardwiring, but makes ValueTable Lie
				bool bChanged = false;
				// An error anywhere in the messages forces the revalidation below, even if none of
				// messages 0 to 5 is itself an error.
				if(gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
					bChanged = true;


				IGPParameter pParam;
				IGPValue gpInputValue;
				ApFramework9.ApLayer pLayer;
				IGPValue gpDefaultValue;
				string strConfigNodeName = "";

				// Message i is read as the result for parameter i, so the six table parameters
				// must stay at indexes 0 to 5, in the order ParameterInfo adds them.
				IGPMessage gpMessage = gpMessages.GetMessage(0);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(0);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					// GetApLayer returns the configured layer for the tag and writes the matching
					// node name into strConfigNodeName, which the next call needs to build the
					// default value.
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BCFVARS", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					// Writing the default into the parameter itself means the table read later in
					// Execute comes from the configured source instead of the invalid input.
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				// Same default replacement for parameter 1, using the "BCFLAYERS" configuration
				// entry.
				gpMessage = gpMessages.GetMessage(1);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(1);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BCFLAYERS", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				// Same default replacement for parameter 2, using "BCFPROPERTIES".
				gpMessage = gpMessages.GetMessage(2);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(2);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BCFPROPERTIES", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				// Parameter 3 uses the mixed-case tag "CBFlags"; it must match the spelling in
				// ParameterInfo and in the layer built further down.
				gpMessage = gpMessages.GetMessage(3);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(3);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				// Same default replacement for parameter 4, using "DISVARS".
				gpMessage = gpMessages.GetMessage(4);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(4);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				// Same default replacement for parameter 5, using "STRESSPERIODS".
				gpMessage = gpMessages.GetMessage(5);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(5);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				// If there were any changes, revalidate the paramvalues array to ensure its still valid
				if(bChanged)
					gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

				// Check for any errors in inputs
				bChanged = false;

				// Second pass over the revalidated messages: any table parameter still in error
				// after its default was applied is reported by name, and execution stops before
				// any table is opened or any file is touched.
				gpMessage = gpMessages.GetMessage(0);
				if(gpMessage.IsError())
				{
					message.AddError(2, "in_bcfvars_table not defined properly");
					bChanged = true;
				}

				gpMessage = gpMessages.GetMessage(1);
				if(gpMessage.IsError())
				{
					message.AddError(2, "in_bcflayers_table not defined properly");
					bChanged = true;
				}

				gpMessage = gpMessages.GetMessage(2);
				if(gpMessage.IsError())
				{
					message.AddError(2, "in_bcfproperties_table not defined properly");
					bChanged = true;
				}

				gpMessage = gpMessages.GetMessage(3);
				if(gpMessage.IsError())
				{
					message.AddError(2, "in_cbflags_table not defined properly");
					bChanged = true;
				}

				gpMessage = gpMessages.GetMessage(4);
				if(gpMessage.IsError())
				{
					message.AddError(2, "in_disavrs_table not defined properly");
					bChanged = true;
				}

				gpMessage = gpMessages.GetMessage(5);
				if(gpMessage.IsError())
				{
					message.AddError(2, "in_stressperiods_table not defined properly");
					bChanged = true;
				}

				// Stop the execution process now if there are any 'known' problems
				if(bChanged)
					return;


				// Get the inputs
				IGPValue gpBCFVars;
				// Each call returns the opened table and, through out, the parameter's GP value;
				// the GP value is later stored in gpValHashTable under the matching layer tag.
				ITable tableBCFVars = GPUtils.GetParamTableAndGPValue(paramvalues, 0, out gpBCFVars);
				IGPValue gpBCFLayers;
				ITable tableBCFLayers = GPUtils.GetParamTableAndGPValue(paramvalues, 1, out gpBCFLayers);
				IGPValue gpBCFProperties;
				ITable tableBCFProperties = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out gpBCFProperties);
				IGPValue gpCBFlags;
				ITable tableCBFlags = GPUtils.GetParamTableAndGPValue(paramvalues, 3, out gpCBFlags);
				IGPValue gpDISVars;
				ITable tableDISVars = GPUtils.GetParamTableAndGPValue(paramvalues, 4, out gpDISVars);
				IGPValue gpStressPeriods;
				ITable tableSturessPeriods = GPUtils.GetParamTableAndGPValue(paramvalues, 5, out gpStressPeriods);

				// Parameter 6 is the output file defined in ParameterInfo; its text is the path
				// that is deleted and then rewritten.
				IGPParameter gpPrameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(6);
				IGPValue gpFilePath = m_GPUtilities.UnpackGPValue(gpPrameter);
				string pszFilename = gpFilePath.GetAsText();

				gpPrameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(7);
				// Parameter 7 is the optional comments value table; its whole text is read
				// straight from Value and passed to the worker as one string.
				string pszComments = gpPrameter.Value.GetAsText();

				// Keys are the layer TagNames, so each ApLayer added below is paired with the GP
				// value of the table it describes.
				System.Collections.Hashtable gpValHashTable = new System.Collections.Hashtable(); // Collection to pass to BatchGetApParameterFields

				// Initialize the ApDataLayers
				ApFramework9.ApLayers pDataLayers = new ApFramework9.ApLayersClass();

				// Do Fields First
				ApFramework9.ApFields pFields;
				// Each field block below creates a fresh ApFieldClass, because Add takes the field
				// by ref and stores that instance in the collection.
				ApFramework9.ApField pField;
				string strName = "";

				// Layer for BCFVars
				pLayer = new ApFramework9.ApLayerClass();
				// This tag is the key for the hashtable entry and the configuration lookup, and it
				// must match the "BCFVARS" used when defaults were applied.
				pLayer.TagName = "BCFVARS";
				pLayer.ForInput = true;
				
				pFields = pLayer.Fields;
				strName = "HDRY";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				// All five BCFVars fields use MustExist 1, and GetBCFVarsFieldIdx must later find
				// each of them.
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "IWDFLG";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "WETFCT";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "IWETIT";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "IHDWET";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				// Add pLayer to Collection
				strName = pLayer.TagName;
				// The collection key is the tag name; strName is reassigned first because Add
				// needs a variable to pass by ref.
				pDataLayers.Add(ref pLayer, ref strName);
				gpValHashTable.Add(pLayer.TagName, gpBCFVars);
			

				// Layer for BCFLayers
				pLayer = new ApFramework9.ApLayerClass();
				// Ten fields follow; each index is later checked against -1 and then passed to the
				// worker.
				pLayer.TagName = "BCFLAYERS";
				pLayer.ForInput = true;
				
				pFields = pLayer.Fields;
				strName = "LAYER";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "LAYAVG";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "LAYCON";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "TRPY";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "AM_Sf1";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "AM_TRAN";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "AM_HY";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "AM_Vcont";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "AM_Sf2";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "AM_WETDRY";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				// Add pLayer to Collection
				strName = pLayer.TagName;
				pDataLayers.Add(ref pLayer, ref strName);
				gpValHashTable.Add(pLayer.TagName, gpBCFLayers);


				// Layer for BCFProperties
				pLayer = new ApFramework9.ApLayerClass();
				// Seven per-cell fields follow; IJK is listed first and is passed to the worker as
				// idx_bcp_ijk.
				pLayer.TagName = "BCFPROPERTIES";
				pLayer.ForInput = true;
				
				pFields = pLayer.Fields;
				strName = "IJK";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "HY";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "TRAN";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "VCONT";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "SF1";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "SF2";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "WETDRY";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				// Add pLayer to Collection
				strName = pLayer.TagName;
				pDataLayers.Add(ref pLayer, ref strName);
				gpValHashTable.Add(pLayer.TagName, gpBCFProperties);


				// Layer for CBFlags
				pLayer = new ApFramework9.ApLayerClass();
				// Only IBCFCB is required here; the other flag fields are registered with
				// MustExist 3.
				pLayer.TagName = "CBFlags";
				pLayer.ForInput = true;
				
				pFields = pLayer.Fields;
				strName = "IBCFCB";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "ILPFCB";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				// MustExist 3 is used for the other flags (ILPFCB through IEVTCB); only the IBCFCB
				// index is checked below.
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "IRIVCB";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "IWELCB";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "IDRNCB";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "IGHBCB";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "IRCHCB";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "IEVTCB";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				// Add pLayer to Collection
				strName = pLayer.TagName;
				pDataLayers.Add(ref pLayer, ref strName);
				gpValHashTable.Add(pLayer.TagName, gpCBFlags);


				// Layer for DISVars
				pLayer = new ApFramework9.ApLayerClass();
				// NLAY, NROW and NCOL use MustExist 1 and are later read to size the grid; the
				// unit and time fields use 3.
				pLayer.TagName = "DISVARS";
				pLayer.ForInput = true;
				
				pFields = pLayer.Fields;
				strName = "NLAY";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "NROW";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "NCOL";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "ITMUNI";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "LENUNI";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "REFTIME";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				// Add pLayer to Collection
				strName = pLayer.TagName;
				pDataLayers.Add(ref pLayer, ref strName);
				gpValHashTable.Add(pLayer.TagName, gpDISVars);


				// Layer for StressPeriods
				pLayer = new ApFramework9.ApLayerClass();
				// Of the fifteen StressPeriods fields, only SPID and SSORTR use MustExist 1.
				pLayer.TagName = "STRESSPERIODS";
				pLayer.ForInput = true;
				
				pFields = pLayer.Fields;
				strName = "SPID";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "PERLEN";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "NSTP";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "TSMULT";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "SSORTR";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				// SSORTR is the only stress-period field whose index is checked and passed on, as
				// idx_spd_ssortr.
				pField.MustExist = 1;
				pFields.Add(ref pField, ref strName);

				strName = "RIV_ITMP";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "WEL_ITMP";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "DRN_ITMP";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "GHB_ITMP";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "CHD_ITMP";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "RCH_INRECH";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "RCH_INIRCH";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "EVT_INSURF";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "EVT_INEVTR";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "EVT_INEXDP";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);

				strName = "EVT_INIEVT";
				pField = new ApFramework9.ApFieldClass();
				pField.TagName = strName;
				pField.MustExist = 3;
				pFields.Add(ref pField, ref strName);


				// Add pLayer to Collection
				strName = pLayer.TagName;
				pDataLayers.Add(ref pLayer, ref strName);
				gpValHashTable.Add(pLayer.TagName, gpStressPeriods);

				// Receives any problem found while resolving the six layers; a non-empty string
				// stops execution before the output file is deleted.
				string pszMessage = "";
				// Do the Get for APDataLayers (Always use this, even if only one record).
				ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pDataLayers, gpValHashTable, ref pszMessage);
				// Resolution happens in one batch for all six layers; any non-empty message aborts
				// the whole export.
				if(pszMessage.Length > 0)
				{
					message.AddError(2, pszMessage);
					return;
				}

				// Delete existing file
				if(!ExportUtils.DeleteExistingTextFile(envMgr, pszFilename, message))
					return;

				int am_wetdryFieldIdx;
				int am_sf1FieldIdx;
				int am_sf2FieldIdx;
				int am_hyFieldIdx;
				int am_vcontFieldIdx;
				int am_tranFieldIdx;
				int layerFieldIdx;
				int layconFieldIdx;
				int trpyFieldIdx;
				int layavgFieldIdx;

				// BCF Layers
				SharedFeatures.GetBCFLayersFieldIdx(pDataLayers, tableBCFLayers,
					out layerFieldIdx, out layavgFieldIdx, out layconFieldIdx, out trpyFieldIdx,
					out am_sf1FieldIdx, out am_tranFieldIdx, out am_hyFieldIdx, out am_vcontFieldIdx,
					out am_sf2FieldIdx, out am_wetdryFieldIdx);

				// A value of -1 means the field could not be located; all ten BCFLayers fields are
				// needed by the worker, so any one missing aborts.
				if(am_wetdryFieldIdx == -1
					|| am_sf1FieldIdx == -1
					|| am_sf2FieldIdx == -1
					|| am_hyFieldIdx == -1
					|| am_vcontFieldIdx == -1
					|| am_tranFieldIdx == -1
					|| layerFieldIdx == -1
					|| layconFieldIdx == -1
					|| trpyFieldIdx == -1
					|| layavgFieldIdx == -1)
				{
					message.AddError(2, "Could not find BCFLayers table fields.");
					return;
				}

				int hyFieldIdx;
				int vcontFieldIdx;
				int tranFieldIdx;
				int sf1FieldIdx;
				int sf2FieldIdx;
				int wetdryFieldIdx;
				int ijkFieldIdx;
				
				// BCF Properties
				SharedFeatures.GetBCFPropertiesFieldIdx(pDataLayers, tableBCFProperties,
					out ijkFieldIdx, out hyFieldIdx, out tranFieldIdx, out vcontFieldIdx,
					out sf1FieldIdx, out sf2FieldIdx, out wetdryFieldIdx);

				// All seven BCFProperties indices are passed to the worker, so each must be found.
				if(hyFieldIdx == -1
					|| vcontFieldIdx == -1
					|| tranFieldIdx == -1
					|| sf1FieldIdx == -1
					|| sf2FieldIdx == -1
					|| wetdryFieldIdx == -1
					|| ijkFieldIdx == -1)
				{
					message.AddError(2, "Could not find BCFProperties table fields.");
					return;
				}

				int hdryFieldIdx;
				int iwdflgFieldIdx;
				int wetfctFieldIdx;
				int iwetitFieldIdx;
				int ihdwetFieldIdx;

				// BCF Variables
				SharedFeatures.GetBCFVarsFieldIdx(pDataLayers, tableBCFVars,
					out hdryFieldIdx, out iwdflgFieldIdx, out wetfctFieldIdx, out iwetitFieldIdx, out ihdwetFieldIdx);

				// All five scalar BCFVars fields must be found before their values are read.
				if(hdryFieldIdx == -1
					|| iwdflgFieldIdx == -1
					|| wetfctFieldIdx == -1
					|| iwetitFieldIdx == -1
					|| ihdwetFieldIdx == -1)
				{
					message.AddError(2, "Could not find BCFVars table fields.");
					return;
				}

				// Retrieve the BCFVar values.
				double hdry = 0.0;
				int iwdflg = 0;
				double wetfct = 0.0;
				int iwetit = 0;
				int ihdwet = 0;
				// Each value is read from the table as a single field; if a query leaves its ref
				// argument unchanged, the zero set above is what the worker receives.
				GPUtils.QuerySingleField(tableBCFVars, hdryFieldIdx, ref hdry);
				GPUtils.QuerySingleField(tableBCFVars, iwdflgFieldIdx, ref iwdflg);
				GPUtils.QuerySingleField(tableBCFVars, wetfctFieldIdx, ref wetfct);
				GPUtils.QuerySingleField(tableBCFVars, iwetitFieldIdx, ref iwetit);
				GPUtils.QuerySingleField(tableBCFVars, ihdwetFieldIdx, ref ihdwet);


				int ibcfcbFieldIdx;
				int ilpfcbFieldIdx;
				int irvicbFieldIdx;
				int iwelcbFieldIdx;
				int idrncbFieldIdx;
				int ighbcbFieldIdx;
				int ircbcbFieldIdx;
				int ievtcbFieldIdx;

				// CBFlags
				SharedFeatures.GetCBFlagsFieldIdx(pDataLayers, tableCBFlags,
					out ibcfcbFieldIdx, out ilpfcbFieldIdx, out irvicbFieldIdx, out iwelcbFieldIdx,
					out idrncbFieldIdx, out ighbcbFieldIdx, out ircbcbFieldIdx, out ievtcbFieldIdx);

				// Only IBCFCB is checked because it is the only cell-by-cell flag passed to the
				// worker.
				if(ibcfcbFieldIdx == -1)
				{
					message.AddError(2, "Could not find CBFlags table fields.");
					return;
				}

				int ibcfcb = 0;
				// The single IBCFCB value becomes the worker's IBCFCB argument.
				GPUtils.QuerySingleField(tableCBFlags, ibcfcbFieldIdx, ref ibcfcb);
				
				
				int layerLyrFldIdx;
				int layerNRowsFieldIdx;
				int layerNColsFieldIdx;

				// DISVars
				SharedFeatures.GetDISVarsFieldIdx(pDataLayers, tableDISVars,
					out layerLyrFldIdx, out layerNRowsFieldIdx, out layerNColsFieldIdx);

				if(layerLyrFldIdx == -1
					|| layerNRowsFieldIdx == -1
					|| layerNColsFieldIdx == -1)
				{
					message.AddError(2, "Could not find DISVars table fields.");
					return;
				}

				// Starts at -1; GetDISVarsValues must return true for the counts to be used,
				// otherwise the error below aborts.
				int numRows = -1;
				int numCols = -1;
				int numLyrs = -1;
				// Retrieve the DISVar values.
				if(!SharedFeatures.GetDISVarsValues(tableDISVars,
					layerLyrFldIdx, layerNRowsFieldIdx, layerNColsFieldIdx,
					out numLyrs, out numRows, out numCols))
				{
					message.AddError(2, "Could not read DISVars table.");
					return;
				}

				int statPerLenFieldIdx;
				int statPerNumSPFieldIdx;
				int statPerPrecisionFieldIdx;
				int statPerSSFieldIdx;
				int statPerSpFieldIdx;

				// Stress Periods
				SharedFeatures.GetStressPeriodsFieldIdx(pDataLayers, tableSturessPeriods,
					out statPerLenFieldIdx, out statPerNumSPFieldIdx, out statPerPrecisionFieldIdx,
					out statPerSSFieldIdx, out statPerSpFieldIdx);

				// Only the last out index is checked because it is the only stress-period field
				// passed to the worker, as idx_spd_ssortr.
				if(statPerSpFieldIdx == -1)
				{
					message.AddError(2, "Could not find StressPeriods table fields.");
					return;
				}

				// Call Utility Worker
				if(!fnExportPackageBCF(pszFilename, pszComments,
					numRows, numCols, numLyrs, ibcfcb, hdry, iwdflg, wetfct, iwetit, ihdwet, tableBCFProperties,
					ijkFieldIdx, hyFieldIdx, tranFieldIdx, vcontFieldIdx, sf1FieldIdx, sf2FieldIdx, wetdryFieldIdx,
					tableBCFLayers, layerFieldIdx, layavgFieldIdx, layconFieldIdx, trpyFieldIdx,
					am_sf1FieldIdx, am_tranFieldIdx, am_hyFieldIdx, am_vcontFieldIdx,
					am_sf2FieldIdx, am_wetdryFieldIdx, tableSturessPeriods, statPerSpFieldIdx,
					trackcancel, message))
				{
					// A false result from the worker means the file was not fully written.
					message.AddError(2, "Could not write BCF file.");
					return;
				}

				// Needed to save config file if any default values changed
				((ApFramework9.ApXmlMgr)m_apProgMgr.pXMLMgr).SaveNode2File(ref m_ahdName, ref m_configNodeName);

			}
			catch(Exception ex)
			{
				// Error code 2 is used for every failure in this method, including unexpected
				// exceptions.
				message.AddError(2, ex.Message);
			}

		}

		public ESRI.ArcGIS.esriSystem.IName FullName
		{
			get 
			{
				// Resolves the tool's name object through the project's function factory using the
				// same string that Name returns.
				IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory() as IGPFunctionFactory;
				return functionFactory.GetFunctionName("ExportPackageBCF") as IName;
			}
		}

		public object GetRenderer(IGPParameter pParam)
		{
			// Null means the tool supplies no custom renderer for any parameter.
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
		/// The tool declares no licence requirement of its own.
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

		/// <summary>
		/// Internal tool name; it must match the name given to the factory in FullName.
		/// </summary>
		public string Name
		{
			get
			{
				return "ExportPackageBCF";
			}
		}

		/// <summary>
		/// Builds the eight parameters in the order Execute and Validate index them: six tables (0
		/// to 5), the output file (6) and comments (7). Each call also reloads the configuration
		/// and resets the shared fields. It returns null if any configured layer is missing or if
		/// any exception occurs.
		/// </summary>
		public IArray ParameterInfo
		{
			get
			{
				try
				{
					// Get the document name and project name from the Geoprocessor
					m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
					// Both values come from the geoprocessor environment; when the document name
					// is missing or empty, it falls back to GWConfig's XML file.
					m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

					if(m_ahdName == null || m_ahdName.Length == 0)
						m_ahdName = GWConfig.GWConfig.GWXMlFile();

					if(m_ahProjName == null || m_ahProjName.Length == 0)
						m_ahProjName = ""; // Don't use NULL 

					// Load the ApProgWorkMgr
					m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
					// A new manager is created on every call; the node name returned by LoadXml
					// becomes the root for all later lookups and for the final save.
					m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

					IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();

					ESRI.ArcGIS.Geoprocessing.IGPParameterEdit parameterEdit;
					string strConfigNodeName = "";

					// Get the BCFVARS Layer from the XML
					ApFramework9.ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BCFVARS", ref strConfigNodeName);
					// A missing layer definition makes the whole parameter list null, not just
					// this parameter.
					if(pLayer == null)
						return null;
					
					// The parameter's data type and default value are built from the configured
					// layer; the name given here is the identifier reported in Execute's errors.
					parameterEdit = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_bcfvars_table", 
						ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput,
						esriGPParameterType.esriGPParameterTypeRequired);
					parameterEdit.DisplayName = "Input BCFVars Table";
					parameterEdit.Category = "Block-Centered Flow Package (BCF6)";
					parameters.Add(parameterEdit);

					// Get the BCFLAYERS Layer from the XML
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BCFLAYERS", ref strConfigNodeName); 
					if(pLayer == null)
						return null;

					parameterEdit = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_bcflayers_table", 
						ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput,
						esriGPParameterType.esriGPParameterTypeRequired);
					parameterEdit.DisplayName = "Input BCFLayers Table";
					parameterEdit.Category = "Block-Centered Flow Package (BCF6)";
					parameters.Add(parameterEdit);

					// Get the BCFPROPERTIES Layer from the XML
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BCFPROPERTIES", ref strConfigNodeName); 
					if(pLayer == null)
						return null;

					parameterEdit = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_bcfproperties_table", 
						ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput,
						esriGPParameterType.esriGPParameterTypeRequired);
					parameterEdit.DisplayName = "Input BCFProperties Table";
					parameterEdit.Category = "Block-Centered Flow Package (BCF6)";
					parameters.Add(parameterEdit);

					// Get the CBFLAGS Layer from the XML
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref strConfigNodeName); 
					if(pLayer == null)
						return null;

					parameterEdit = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_cbflags_table", 
						ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput,
						esriGPParameterType.esriGPParameterTypeRequired);
					parameterEdit.DisplayName = "Input CBFlags Table";
					// CBFlags is grouped under "Output Control" rather than the BCF category, but
					// it still stays at index 3.
					parameterEdit.Category = "Output Control";
					parameters.Add(parameterEdit);

					// Get the DISVARS Layer from the XML
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref strConfigNodeName); 
					if(pLayer == null)
						return null;

					parameterEdit = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_disvars_table", 
						ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput,
						esriGPParameterType.esriGPParameterTypeRequired);
					parameterEdit.DisplayName = "Input DISVars Table";
					// DISVars and StressPeriods share the discretisation category; they are
					// parameters 4 and 5.
					parameterEdit.Category = "Discretization (DIS)";
					parameters.Add(parameterEdit);

					// Get the STRESSPERIODS Layer from the XML
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref strConfigNodeName); 
					if(pLayer == null)
						return null;

					parameterEdit = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_stressperiods_table", 
						ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput,
						esriGPParameterType.esriGPParameterTypeRequired);
					parameterEdit.DisplayName = "Input StressPeriods Table";
					parameterEdit.Category = "Discretization (DIS)";
					parameters.Add(parameterEdit);
					
					
					// Output Utilities File
					parameterEdit = new GPParameterClass() as IGPParameterEdit;
					parameterEdit.DataType = new DEFileTypeClass() as IGPDataType;
					parameterEdit.Value = new DEFileClass() as IGPValue;
					parameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
					parameterEdit.DisplayName = "Output BCF file";
					parameterEdit.Name = "out_bcf_file";
					parameterEdit.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired;
					parameters.Add(parameterEdit);

					// Comments - Multi Value Parameter
					IGPValueTableType paramType = new GPValueTableTypeClass() as IGPValueTableType;
					IGPValueTable paramTable = new GPValueTableClass() as IGPValueTable;

					IGPDataType dataType = new GPStringTypeClass();
					paramType.AddDataType(dataType, "Comments", 100, null);
					paramTable.AddDataType(dataType);

					parameterEdit = new GPParameterClass() as IGPParameterEdit;
					parameterEdit.DataType = paramType as IGPDataType;
					parameterEdit.Value = paramTable as IGPValue;
					parameterEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
					parameterEdit.DisplayName = "Comments";
					parameterEdit.Name = "comments";                      
					parameterEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
					parameterEdit.Category = "Comments";
					parameters.Add(parameterEdit);

					// The order of the Add calls above fixes the parameter indexes used in both
					// Validate and Execute.
					return parameters;
				}
				catch(Exception)
				{
					// Any failure while building the list returns null, the same as a missing
					// layer.
					return null;
				}
			}
		}

		/// <summary>
		/// Validates the user's inputs and replaces any failing table parameter with its configured
		/// default. updateValues is passed to both InternalValidate calls. On any exception it
		/// returns null instead of messages.
		/// </summary>
		public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
		{
			try
			{
				// Fills the cache that Execute relies on; this also runs ParameterInfo, which
				// loads the configuration used by the lookups below.
				if(m_Parameters == null)
					m_Parameters = ParameterInfo;

				// The fourth argument is true here but false in Execute; the same parameter
				// definitions are used in both.
				IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

				IGPParameter pParam;
				IGPValue gpInputValue;
				ApFramework9.ApLayer pLayer;
				IGPValue gpDefaultValue;
				bool bChanged = false;
				string strConfigNodeName = "";

				// Message i is read as the result for parameter i, the same as in Execute, so the
				// table parameters must stay at indexes 0 to 5.
				IGPMessage gpMessage = gpMessages.GetMessage(0);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(0);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BCFVARS", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					// The default is written into the caller's paramvalues, so the dialog then
					// shows the configured table in place of the invalid value.
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				gpMessage = gpMessages.GetMessage(1);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(1);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BCFLAYERS", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				gpMessage = gpMessages.GetMessage(2);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(2);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BCFPROPERTIES", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				gpMessage = gpMessages.GetMessage(3);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(3);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					// Same mixed-case "CBFlags" tag as in ParameterInfo and Execute.
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				gpMessage = gpMessages.GetMessage(4);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(4);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				gpMessage = gpMessages.GetMessage(5);
				if(gpMessage.IsError())
				{
					pParam = (IGPParameter)paramvalues.get_Element(5);
					gpInputValue = m_GPUtilities.UnpackGPValue(pParam);
					pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref strConfigNodeName);
					gpDefaultValue = ApConfigGP.GPValueFromApLayer(strConfigNodeName, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpDefaultValue, pParam);
					bChanged = true;
				}

				// If there were any changes, revalidate the paramvalues array to ensure its still valid
				if(bChanged)
					gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

				esriGPMessageSeverity maxSeverity = gpMessages.MaxSeverity;
				// Returns the messages from the last validation pass, which reflect any defaults
				// that were applied.
				return gpMessages;
			}
			catch(Exception)
			{
				// Null signals a failed validation to the caller instead of passing the exception
				// on.
				return null;
			}
		}

		#endregion
	}
}
