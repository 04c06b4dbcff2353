/*
 * Geoprocessing tool that reads four model tables (OBSVars, FLOB, FLOBFactors and DISVars) and
 * writes a DROB package text file by handing table handles, field positions, grid sizes and two
 * OBSVars values to an external worker. ParameterInfo loads the configuration document and builds
 * six parameters from configured layers. Validate and Execute both run the geoprocessing internal
 * validation; when any of the first four table parameters fails, they repack it with the value
 * built from its configured layer and validate again. Execute then resolves the tables, matches
 * required and optional fields through an ApLayers collection, deletes any existing output file,
 * looks up field indices and DISVars sizes, and calls the worker. The configuration manager, node
 * name, document path and project name are shared fields set in ParameterInfo, so it must run
 * before Validate or Execute use them; Validate triggers it while m_Parameters is still null.
 */
using System;
using System.Collections;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;

using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.SystemUI;

using GWConfig;

using ApFramework9;
using ArcHydroGW.Utilities;
using ArcHydroGW.GPFactory;
using ESRI.APWR.ArcHydroGPTools;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;


namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
	/// <summary>
	/// COM-visible IGPFunction implementation: the GUID and ProgId identify it for registration,
	/// and ClassInterfaceType.None exposes only the implemented interfaces. The private static
	/// helper below passes all its arguments unchanged to AHGW_Worker.Worker.fnExportPackageDROB
	/// and returns that result; its numi, numj and numk receive the row, column and layer counts,
	/// in that order, from Execute.
	/// </summary>
	[Guid("1af605f5-bdc8-4b71-b4d3-6a373eb5942a")]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageDROB")]
	[ClassInterface(ClassInterfaceType.None)]
	public class ExportPackageDROB : IGPFunction
	{
		//############################ DECLARATIONS #####################################################
		#region IGPFunction Members

		private static bool fnExportPackageDROB(
			string szFilename, 
			string szComments, 
			int numi, 
			int numj, 
			int numk, 
			[MarshalAs(UnmanagedType.IUnknown)]Object a_FLOBTable,
			[MarshalAs(UnmanagedType.IUnknown)]Object a_FLOBFactorsTable,
			[MarshalAs(UnmanagedType.IUnknown)]Object a_OBSVarsTable,
			int idx_flob_flobtype,
			int idx_flob_flobid,
			int idx_flob_obsname,
			int idx_flob_irefsp,
			int idx_flob_toffset,
			int idx_flob_hobs,
			int idx_flob_statistic,
			int idx_flob_statflag,
			int idx_flob_plotsymbol,
			int idx_flobfac_flobid,
			int idx_flobfac_ijk,
			int idx_flobfac_factor,
			double tomultdr, 
			double evfdr,			
			[MarshalAs(UnmanagedType.IUnknown)]Object a_Message
		) =>
		    AHGW_Worker.Worker.fnExportPackageDROB(szFilename, szComments, numi, numj, numk, a_FLOBTable, a_FLOBFactorsTable, a_OBSVarsTable, idx_flob_flobtype, idx_flob_flobid, idx_flob_obsname, idx_flob_irefsp, idx_flob_toffset, idx_flob_hobs, idx_flob_statistic, idx_flob_statflag, idx_flob_plotsymbol, idx_flobfac_flobid, idx_flobfac_ijk, idx_flobfac_factor, tomultdr, evfdr, a_Message);
		/// <summary>
		/// Metadata file name, returned unchanged by MetadataFile.
		/// </summary>
		private string m_metadatafile = "ExportPackageDROB.xml";
		/// <summary>
		/// Parameter definitions cached by Validate from ParameterInfo; Execute validates against
		/// this field without filling it, so it relies on Validate having run first.
		/// </summary>
		private IArray m_Parameters;
		private IGPUtilities m_GPUtilities;
		/// <summary>
		/// Help context id and help file name, returned unchanged by HelpContext and HelpFile.
		/// </summary>
		private int m_HelpContextID = 7350032;
		private string m_szHelpFile = "ArcHydroGW.chm";
		/// <summary>
		/// Used only in ParameterInfo to read the ahgwdocument and ahgwprojectname environment
		/// values.
		/// </summary>
		private Geoprocessor m_gp;
		/// <summary>
		/// Document path, project name, configuration manager and node name are all set in
		/// ParameterInfo and read by every GetApLayer call, and by SaveNode2File at the end of
		/// Execute.
		/// </summary>
		private String m_ahdName;
		private String m_ahProjName;
		private ApProgWorkMgr m_apProgMgr;
		private String m_configNodeName;

		//########################### END DECLARATIONS ##################################################

		//############################ CONSTRUCTOR ######################################################

		public ExportPackageDROB()
		{
			// Only the utilities and geoprocessor are created here; no configuration is loaded
			// until ParameterInfo runs.
			m_GPUtilities = new GPUtilitiesClass();
			m_gp= new Geoprocessor();
		}

		//########################### END CONSTRUCTOR ###################################################
		
		//############################ INTERFACES REQUIRED BY ESRI ######################################
		public ESRI.ArcGIS.esriSystem.UID DialogCLSID
		{
			get	
			{ 
				// No custom dialog class is supplied.
				return null;
			}
		}

		public string DisplayName
		{
			get { return  "Export Package DROB";}
		}

		/// <summary>
		/// Every failure path adds an error with severity code 2 and returns, so nothing is written
		/// unless every check below passes.
		/// </summary>
		public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
		{
			try
			{
				// Before executing this tool needs to validate parameters and update derived parameters
				IGPMessages valmsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
				// Set true either by a blocking validation error or by any parameter repair below;
				// either way a second validation runs.
				bool updateTables = false;

				// If there are blocking problems, update field names and try validate again
				if (valmsgs.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
					{updateTables = true;}

				// check first parameter is valid
				IGPParameter gpParam;
				IGPValue gpParamV, gpValue;
				ApLayer apLayer;
				IGPValue layerGPValue;
				String tableTagName = "";
				// Message index i belongs to parameter i. An error on the OBSVars parameter is
				// repaired by building a GP value from the configured OBSVARS layer and packing it
				// into the parameter, replacing whatever the user supplied.
				IGPMessage aMessage = valmsgs.GetMessage(0);
				if (aMessage.IsError())
					{
						gpParam         = (IGPParameter)paramvalues.get_Element(0);
						gpParamV        = m_GPUtilities.UnpackGPValue(gpParam);
						// tableTagName is passed by reference and then handed to
						// GPValueFromApLayer; the same variable is reused by all four repair
						// blocks, so each block uses the value from its own GetApLayer call.
						apLayer			= ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"OBSVARS",ref tableTagName);
						layerGPValue = ApConfigGP.GPValueFromApLayer(tableTagName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
						m_GPUtilities.PackGPValue(layerGPValue,(object)gpParam);						
						updateTables = true;
					}

				// check second parameter is valid
				aMessage = valmsgs.GetMessage(1);
				// Same repair for the FLOB table parameter, using the FLOB layer.
				if (aMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(1);
					gpParamV = m_GPUtilities.UnpackGPValue(gpParam);
					apLayer			= ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"FLOB",ref tableTagName);
					layerGPValue = ApConfigGP.GPValueFromApLayer(tableTagName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(layerGPValue,(object)gpParam);						
					updateTables = true;
				}


				// check third parameter is valid
				aMessage = valmsgs.GetMessage(2);
				// Same repair for the FLOBFactors table parameter, using the FLOBFACTORS layer.
				if (aMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(2);
					gpParamV = m_GPUtilities.UnpackGPValue(gpParam);
					apLayer			= ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"FLOBFACTORS",ref tableTagName);
					layerGPValue = ApConfigGP.GPValueFromApLayer(tableTagName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(layerGPValue,(object)gpParam);						
					updateTables = true;
				}

				// check forth parameter is valid
				aMessage = valmsgs.GetMessage(3);
				// Same repair for the DISVars table parameter, using the DISVARS layer.
				if (aMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(3);
					gpParamV = m_GPUtilities.UnpackGPValue(gpParam);
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref tableTagName);
					layerGPValue = ApConfigGP.GPValueFromApLayer(tableTagName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(layerGPValue, (object)gpParam);
					updateTables = true;
				}

				// now parameters have been updated
				if (updateTables)
					valmsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

				//******** Now everything is satisfied ***********
				updateTables = false;
				// Any error left after revalidation is reported per table parameter. All four are
				// checked before returning, so every failing table appears in one run;
				// updateTables is reused here as the failure flag.
				aMessage = valmsgs.GetMessage(0);
				if (aMessage.IsError()) 
					{message.AddError(2, "in_obsvars_table not defined properly"); updateTables = true;}
				aMessage = valmsgs.GetMessage(1);
				if (aMessage.IsError()) 
					{message.AddError(2, "in_flob_table not defined properly"); updateTables = true;}
				aMessage = valmsgs.GetMessage(2);
				if (aMessage.IsError()) 
					{message.AddError(2, "in_flobfactors_table not defined properly"); updateTables = true;}
				aMessage = valmsgs.GetMessage(3);
				if (aMessage.IsError()) 
					{ message.AddError(2, "in_disvars_table not defined properly"); updateTables = true; }
				if (updateTables)
					return;

				ITable tblOBSVars, tblFLOB, tblFLOBFactors, tblDISVars;
				IGPValue gpobsvarstable, gpflobtable, gpflobfactorstable, gpdisvarstable;
				// Each call returns the table and, through the out argument, its GP value; the GP
				// values are later stored in hashGPValue under the layer tags.
				tblOBSVars = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out gpobsvarstable);
				tblFLOB = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out gpflobtable);
				tblFLOBFactors = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 2, out gpflobfactorstable);
				tblDISVars = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 3, out gpdisvarstable);

				gpParam = (IGPParameter)paramvalues.get_Element(4);
				gpParamV = m_GPUtilities.UnpackGPValue(gpParam);
				// Output path text taken from parameter 4, the output file parameter.
				string strDROBFile = gpParamV.GetAsText();

				gpParam = (IGPParameter)paramvalues.get_Element(5);
				// The comments are read as the text of the whole value table in parameter 5,
				// without unpacking.
				string strComment = gpParam.Value.GetAsText();

				//Create Worker execution code
				Hashtable hashGPValue = new Hashtable();

				// set up ApLayers for OBSVARS
				ApLayers apLayers = new ApLayersClass();
				// The ApLayers collection states the fields each table must or may have. Each
				// layer's TagName must match its key in hashGPValue so the configuration lookup
				// can pair a layer with its GP value.
				apLayer = new ApLayerClass();
				apLayer.TagName = "OBSVARS";
				apLayer.ForInput = true;
				ApFields layerFields = apLayer.Fields;

				ApField field;
				String errorString = "";
				// In OBSVars, only OUTNAM, ISCALS, TOMULTCH and EVFCH are required at this stage.
				// TOMULTDR and EVFDR are optional here, but the index check and value read further
				// down still reject the run when they are missing.
				field = GWConfig.GWConfig.GetApField("OUTNAM", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("ISCALS", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("TOMULTH", ApFieldMustExist.apFMEOptional, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("EVH", ApFieldMustExist.apFMEOptional, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("TOMULTGB", ApFieldMustExist.apFMEOptional, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("EVFGB", ApFieldMustExist.apFMEOptional, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("TOMULTDR", ApFieldMustExist.apFMEOptional, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("EVFDR", ApFieldMustExist.apFMEOptional, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("TOMULTRV", ApFieldMustExist.apFMEOptional, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("EVFRV", ApFieldMustExist.apFMEOptional, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("TOMULTCH", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("EVFCH", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				// errorString is set to the layer tag before Add, which takes it by reference.
				errorString = apLayer.TagName;
				apLayers.Add(ref apLayer, ref errorString);
				// The key is the tag just added, linking this layer to the OBSVars GP value.
				hashGPValue.Add(apLayer.TagName, gpobsvarstable);

				// set up ApLayers for FLOB
				apLayer = new ApLayerClass();
				apLayer.TagName = "FLOB";
				apLayer.ForInput = true;
				layerFields = apLayer.Fields;

				// Every one of the ten FLOB fields is required.
				field = GWConfig.GWConfig.GetApField("FLOBID", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("FLOBTYPE", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("OBSNAM", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("IREFSP", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("TOFFSET", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("HOBS", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("HSIM", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("STATISTIC", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("STATFLAG", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("PLOTSYMBOL", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				errorString = apLayer.TagName;
				apLayers.Add(ref apLayer, ref errorString);
				hashGPValue.Add(apLayer.TagName, gpflobtable);

				// set up ApLayers for FLOBFACTORS
				apLayer = new ApLayerClass();
				apLayer.TagName = "FLOBFACTORS";
				apLayer.ForInput = true;
				layerFields = apLayer.Fields;

				// All three FLOBFactors fields are required.
				field = GWConfig.GWConfig.GetApField("FLOBID", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("IJK", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("FACTOR", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				errorString = apLayer.TagName;
				apLayers.Add(ref apLayer, ref errorString);
				hashGPValue.Add(apLayer.TagName, gpflobfactorstable);

				// set up ApLayers for DISVARS
				apLayer = new ApLayerClass();
				apLayer.TagName = "DISVARS";
				apLayer.ForInput = true;
				layerFields = apLayer.Fields;

				// NLAY, NROW and NCOL are required; ITMUNI, LENUNI and REFTIME are optional.
				field = GWConfig.GWConfig.GetApField("NLAY", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("NROW", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("NCOL", ApFieldMustExist.apFMERequired, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("ITMUNI", ApFieldMustExist.apFMEOptional, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("LENUNI", ApFieldMustExist.apFMEOptional, ref errorString);
				layerFields.Add(ref field, ref errorString);
				field = GWConfig.GWConfig.GetApField("REFTIME", ApFieldMustExist.apFMEOptional, ref errorString);
				layerFields.Add(ref field, ref errorString);

				errorString = apLayer.TagName;
				apLayers.Add(ref apLayer, ref errorString);
				hashGPValue.Add(apLayer.TagName, gpdisvarstable);

				// Reset before the lookup because the statements above left the DISVARS tag in
				// errorString, and any non-empty text after the call is treated as failure.
				errorString = "";
				ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, hashGPValue, ref errorString);
				// A non-empty errorString is reported and stops the tool. Otherwise the following
				// line deletes any existing file at the output path, and a non-true result from
				// that also ends the tool.
				if (errorString.Length > 0){message.AddError(2, errorString); return;}
	
				//****************************************************************************************
				//Data format valid and all required fields are in place. 
				//*****************************************************************************************
				if (ExportUtils.DeleteExistingTextFile(envMgr, strDROBFile, message) != true) return;

				//now we can get the field positions
				int idx_OUTNAM, idx_ISCALS, idx_TOMULTH, idx_EVH, idx_TOMULTGB, idx_EVFGB;
				int idx_TOMULTDR, idx_EVFDR, idx_TOMULTRV, idx_EVFRV, idx_TOMULTCH, idx_EVFCH;
				// Each out index is -1 when its field is not found. Only four of the twelve are
				// checked next, so the remaining OBSVars fields may be absent.
				SharedFeatures.GetOBSVarsFieldIdx(apLayers, tblOBSVars, out idx_OUTNAM, out idx_ISCALS,
					out idx_TOMULTH, out idx_EVH, out idx_TOMULTGB, out idx_EVFGB, out idx_TOMULTDR, out idx_EVFDR,
					out idx_TOMULTRV, out idx_EVFRV, out idx_TOMULTCH, out idx_EVFCH);
				// For example, a table with OUTNAM, ISCALS, TOMULTDR and EVFDR but no TOMULTH
				// passes this check, while one lacking EVFDR stops here.
				if (idx_OUTNAM == -1 || idx_ISCALS == -1 || idx_TOMULTDR == -1 || idx_EVFDR == -1)
					{message.AddError(2, "Could not find OBSVars table fields."); return;}

				int idx_flob_flobid, idx_flobtype, idx_obsname, idx_irefsp, idx_toffset, idx_hobs, idx_hsim;
				int idx_statistic, idx_statflag, idx_plotsymbol;
				SharedFeatures.GetFLOBFieldIdx(apLayers, tblFLOB, out idx_flob_flobid, out idx_flobtype, out idx_obsname,
					out idx_irefsp, out idx_toffset, out idx_hobs, out idx_hsim, out idx_statistic,
					out idx_statflag, out idx_plotsymbol);
				// All ten FLOB indices must resolve, including hsim, before the tool goes on.
				if (idx_flob_flobid == -1 || idx_flobtype == -1 || idx_obsname == -1 || idx_irefsp == -1 ||
					idx_toffset == -1 || idx_hobs == -1 || idx_hsim == -1 || idx_statistic == -1 ||
					idx_statflag == -1 || idx_plotsymbol == -1)
					{message.AddError(2, "Could not find FLOB table fields."); return;}

				int idx_FLOBFactors_FLOBID, idx_FLOBFactors_IJK, idx_FLOBFactors_factor;
				SharedFeatures.GetFLOBFactorsFieldIdx(apLayers, tblFLOBFactors, out idx_FLOBFactors_FLOBID,
					out idx_FLOBFactors_IJK, out idx_FLOBFactors_factor);
				// All three FLOBFactors indices must resolve.
				if (idx_FLOBFactors_FLOBID == -1 || idx_FLOBFactors_IJK == -1 || idx_FLOBFactors_factor == -1)
					{message.AddError(2, "Could not find FLOBFactors table fields."); return;}

				//get DISVars parameters
				int idx_NLay, idx_NRow, idx_NCol;
				int nLay, nRow, nCol;
				// Sizes are read through the indices just found; a result of -1 for any of the
				// three means the value could not be obtained.
				SharedFeatures.GetDISVarsFieldIdx(apLayers, tblDISVars, out idx_NLay, out idx_NRow, out idx_NCol);
				SharedFeatures.GetDISVarsValues(tblDISVars, idx_NLay, idx_NRow, idx_NCol, out nLay, out nRow, out nCol);
				if (nLay == -1 || nRow == -1 || nCol == -1)
					{ message.AddError(2, "Could not find NLAYER, NCOL, NROW values in DISVars table."); return; }

				// Both start at 0, and 0 counts as missing, so a stored value of exactly 0 is
				// rejected the same way as an absent one.
				double dftomultdr, dfevfdr;
				dftomultdr = 0.0;
				dfevfdr = 0.0;
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblOBSVars, idx_TOMULTDR, ref dftomultdr);
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblOBSVars, idx_EVFDR, ref dfevfdr);
				if (dftomultdr == 0 || dfevfdr == 0)
				{
					message.AddError(2, "OBSVars table is missing TOMULTDR and EVFDR.");
					return;
				}

				// Argument order must match the worker's parameter list. nRow, nCol and nLay go to
				// numi, numj and numk, so NLAY=3, NROW=50, NCOL=40 gives numi=50, numj=40, numk=3.
				// The FLOB indices go in the order flobtype then flobid, unlike the order
				// GetFLOBFieldIdx returns them, and message is passed through as a_Message.
				if (fnExportPackageDROB(strDROBFile, strComment, nRow, nCol, nLay,
					tblFLOB, tblFLOBFactors, tblOBSVars,
					idx_flobtype, idx_flob_flobid, idx_obsname, idx_irefsp, idx_toffset, idx_hobs,
					idx_statistic, idx_statflag, idx_plotsymbol,
					idx_FLOBFactors_FLOBID, idx_FLOBFactors_IJK, idx_FLOBFactors_factor,
					dftomultdr, dfevfdr, message) != true)
				{
					// Any result other than true from the worker is reported as a failed write.
					message.AddError(2, "Could not write DROB file.");
					return;
				}

				// Reached only after a successful export; writes the configuration node back to
				// the document file named by m_ahdName.
				m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
			}
			catch (Exception e)
			{
				// Any exception thrown during the run becomes a severity-2 error carrying the
				// exception text.
				message.AddError(2, e.Message);
			}
		}

		public ESRI.ArcGIS.esriSystem.IName FullName
		{
			get 
			{
				// The ArcHydroGW.GPFactory.AHFunctionFactory is the function factory associated
				// with ArcHydroGW Groundwater tools
				ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory functionFactory = new AHFunctionFactory();
				// Asks the factory for this tool's function name, using the same string that Name
				// returns.
				return (IName)functionFactory.GetFunctionName("ExportPackageDROB");
			}
		}

		public Object GetRenderer(IGPParameter pParam)
		{
			// No custom renderer is provided for any parameter.
			return null;
		}

		public int  HelpContext
		{
			get { return m_HelpContextID; }
		}

		public string HelpFile
		{
			get { return m_szHelpFile ; }
		}

		public bool  IsLicensed()
		{
			// Always reports the tool as licensed.
			return true;
		}

		public string MetadataFile
		{
			get { return m_metadatafile; }
		}

		public string  Name
		{
			get { return "ExportPackageDROB";}
		}

		public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
		{
			get { 
				try
				{
					// Both values come from the geoprocessing environment and may be null or
					// empty.
					m_ahdName   = (string)m_gp.GetEnvironmentValue("ahgwdocument");
					m_ahProjName    = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
					// An empty or missing document falls back to GWXMlFile, and a missing project
					// name becomes an empty string.
					if (m_ahdName == null || (m_ahdName.Length==0)) {m_ahdName = GWConfig.GWConfig.GWXMlFile();}
					if (m_ahProjName == null || (m_ahProjName.Length==0)) {m_ahProjName = "";}

					// Load the xml file and generate definitions for the exe parameters
					m_apProgMgr = new ApProgWorkMgrClass();
					// A new manager is created on every call, replacing the previous one; LoadXml
					// returns the node name used by all later lookups.
					m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

					IArray parameters = new ArrayClass();

					// First parameter is the OBSVars table
					IGPParameterEdit pGPPEdit;
					ApLayer apLayer;
					String tableTagName = "";
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"OBSVARS",ref tableTagName);
					// If any of the four configured layers is missing, the whole definition is
					// null, and Validate then caches null.
					if (apLayer is null) {return null;}
					// The parameter names in_obsvars_table, in_flob_table, in_flobfactors_table
					// and in_disvars_table match the names used in Execute's error messages.
					pGPPEdit = ApConfigGP.GetGPParameterFromApLayer("",apLayer,"in_obsvars_table",esriGPParameterDirection.esriGPParameterDirectionInput,esriGPParameterType.esriGPParameterTypeRequired);
					pGPPEdit.DisplayName = "Input OBSVars Table";
					pGPPEdit.Category = "Observations";
					parameters.Add(pGPPEdit);


					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"FLOB",ref tableTagName);
					if (apLayer is null) {return null;}
					pGPPEdit = ApConfigGP.GetGPParameterFromApLayer("",apLayer,"in_flob_table",esriGPParameterDirection.esriGPParameterDirectionInput,esriGPParameterType.esriGPParameterTypeRequired);
					pGPPEdit.DisplayName = "Input FLOB Table";
					pGPPEdit.Category = "Observations";
					parameters.Add(pGPPEdit);

					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"FLOBFACTORS",ref tableTagName);
					if (apLayer is null) {return null;}
					pGPPEdit = ApConfigGP.GetGPParameterFromApLayer("",apLayer,"in_flobfactors_table",esriGPParameterDirection.esriGPParameterDirectionInput,esriGPParameterType.esriGPParameterTypeRequired);
					pGPPEdit.DisplayName = "Input FLOBFactors Table";
					pGPPEdit.Category = "Observations";
					parameters.Add(pGPPEdit);

					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref tableTagName);
					if (apLayer is null) { return null; }
					pGPPEdit = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_disvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
					pGPPEdit.DisplayName = "Input DISVars Table";
					pGPPEdit.Category = "Discretization (DIS)";
					parameters.Add(pGPPEdit);

					// Required output parameter of file type; Execute reads its text as the path
					// to write.
					pGPPEdit = new GPParameterClass();
					pGPPEdit.DataType = new DEFileTypeClass();
					pGPPEdit.Value = new DEFileClass();
					pGPPEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
					pGPPEdit.DisplayName = "Output DROB Package file";
					pGPPEdit.Name = "out_drob_file";
					pGPPEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
					parameters.Add(pGPPEdit);
					
					// Optional comments parameter: a value table with one string column titled
					// Comments.
					IGPValueTableType pValTableType = new GPValueTableTypeClass();
					IGPValueTable pValTable = new GPValueTableClass();
					IGPDataType stringType = new GPStringTypeClass();

					pValTableType.AddDataType(stringType, "Comments", 100, null);
					pValTable.AddDataType(stringType);

					pGPPEdit = new GPParameterClass();
					pGPPEdit.DataType = (IGPDataType)pValTableType;
					pGPPEdit.Value = (IGPValue)pValTable;
					pGPPEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
					pGPPEdit.DisplayName = "Comments";
					pGPPEdit.Name = "comments";
					pGPPEdit.ParameterType= esriGPParameterType.esriGPParameterTypeOptional;
					pGPPEdit.Category = "Comments";
					parameters.Add(pGPPEdit);

					// The order of the Add calls fixes indices 0 to 5, which Execute and Validate
					// read through get_Element; reordering here breaks both.
					return parameters;
	 
                }
				catch (Exception)
				{
					// Any exception while building the definitions yields null instead of a
					// partial array.
					return null;
				}
			
		}
        }

		public IGPMessages Validate(IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
		{
			try
			{
				// Loads the definitions, and with them the shared configuration fields, the first
				// time validation runs.
				if (m_Parameters == null) 
					m_Parameters = this.ParameterInfo;

				// updateValues is passed through, and the fourth argument is true here, whereas
				// Execute passes false for both.
				IGPMessages msgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

				// check first parameter is valid
				IGPParameter gpParam;
				IGPValue gpParamV;
				ApLayer apLayer;
				IGPValue layerGPValue;
				String tableTagName="";
				bool updateTables = false;
				IGPMessage aMessage = msgs.GetMessage(0);
				// Same repair as in Execute: a failing table parameter is replaced with the value
				// built from its configured OBSVARS layer, so the dialog shows the configured
				// table.
				if (aMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(0);
					gpParamV = m_GPUtilities.UnpackGPValue(gpParam);
					apLayer     = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"OBSVARS",ref tableTagName);
					layerGPValue = ApConfigGP.GPValueFromApLayer(tableTagName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(layerGPValue,(object)gpParam);
					updateTables = true;
				}

				// check second parameter is valid
				aMessage = msgs.GetMessage(1);
				// Repairs the FLOB parameter from the configured FLOB layer.
				if (aMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(1);
					gpParamV = m_GPUtilities.UnpackGPValue(gpParam);
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"FLOB",ref tableTagName);
					layerGPValue = ApConfigGP.GPValueFromApLayer(tableTagName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(layerGPValue,(object)gpParam);
					updateTables = true;
				}


				// check third parameter is valid
				aMessage = msgs.GetMessage(2);
				// Repairs the FLOBFactors parameter from the configured FLOBFACTORS layer.
				if (aMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(2);
					gpParamV = m_GPUtilities.UnpackGPValue(gpParam);
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"FLOBFACTORS",ref tableTagName);
					layerGPValue = ApConfigGP.GPValueFromApLayer(tableTagName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(layerGPValue,(object)gpParam);
					updateTables = true;
				}
				// check forth parameter is valid
				aMessage = msgs.GetMessage(3);
				// Repairs the DISVars parameter from the configured DISVARS layer.
				if (aMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(3);
					gpParamV = m_GPUtilities.UnpackGPValue(gpParam);
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref tableTagName);
					layerGPValue = ApConfigGP.GPValueFromApLayer(tableTagName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(layerGPValue, (object)gpParam);
					updateTables = true;
				}

				// now parameters have been updated
				if (updateTables)
					msgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                // Returns the messages from the second validation when a repair happened,
                // otherwise those from the first.
                return msgs;

            }
            catch (Exception) 
			{
				// Any exception during validation returns null instead of messages.
				return null;
			}
        }
		#endregion
    }
}
