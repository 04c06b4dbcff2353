/*
 * Builds and runs an ArcGIS geoprocessing tool that writes a MODFLOW General Head Boundary (GHB)
 * package text file from four input tables: GHB, CBFlags, stress periods and DISVars.
 * ParameterInfo reads the project configuration XML and builds seven parameters in a fixed order;
 * Validate caches them in m_Parameters and checks user values against them. Execute then repeats
 * that validation, resolves the expected columns of each table through the configuration, reads
 * the grid size, and hands table objects and column indexes to the external worker through
 * fnExportListBc. The configuration state set in ParameterInfo (m_apProgMgr, m_configNodeName,
 * m_ahProjName, m_ahdName) is shared by all three, so ParameterInfo must run before the others use
 * it.
 */
using ArcHydroGW.GPFactory;
using ArcHydroGW.Utilities;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;
using System;
using System.Collections;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ApFramework9;

using ESRI.APWR.ArcHydroGPTools;


namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
	[Guid("085708b2-62ff-401d-bc88-e2093f01024a")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageGHB")]
	public class ExportPackageGHB : IGPFunction
	{
		/// <summary>
		/// Forwards every argument unchanged to AHGW_Worker.Worker.fnExportListBc and returns its
		/// success flag. The tables, message sink and cancel tracker are marshalled as IUnknown.
		/// Each table comes with the column indexes the worker needs: IJK and SPID for the GHB
		/// table, the GHB flag column for CBFlags, and SPID for stress periods. Each index array
		/// comes with its element count.
		/// </summary>
		private static bool fnExportListBc(string szFilename,
			string szComments,			
			int numi, int numj, int numk, 			
			[MarshalAs(UnmanagedType.IUnknown)] object a_ListBcTable, int idx_lbc_ijk, int idx_lbc_spid,
			int[] PrimaryFields, int nNumPrimary,
			int[] AuxFields, int nNumAux,			
			[MarshalAs(UnmanagedType.IUnknown)] object a_CBFlags, int idx_cbf_flag,			
			[MarshalAs(UnmanagedType.IUnknown)] object a_StressPeriods, int idx_spd_spid,
			[MarshalAs(UnmanagedType.IUnknown)] object a_Message,
			[MarshalAs(UnmanagedType.IUnknown)] object a_TrackCancel) =>
		    AHGW_Worker.Worker.fnExportListBc(szFilename, szComments, numi, numj, numk, a_ListBcTable, idx_lbc_ijk, idx_lbc_spid, PrimaryFields, nNumPrimary, AuxFields, nNumAux, a_CBFlags, idx_cbf_flag, a_StressPeriods, idx_spd_spid, a_Message, a_TrackCancel);


		/// <summary>
		/// Parameter definitions from ParameterInfo. Validate fills this on its first call, and
		/// Execute passes it to InternalValidate, so Execute relies on Validate having run first.
		/// </summary>
		private IArray m_Parameters = null;
		private IGPUtilities m_GPUtilities = null;
		private Geoprocessor m_gp;

		/// <summary>
		/// Path of the configuration XML document. ParameterInfo sets it, and Execute uses it when
		/// saving the configuration node back.
		/// </summary>
		string m_ahdName;
        string m_ahProjName;
		/// <summary>
		/// Configuration manager created in ParameterInfo. Every GetApLayer call takes it by
		/// reference.
		/// </summary>
		ApProgWorkMgr m_apProgMgr = null;
		string m_configNodeName;

		private string m_metadatafile = "ExportPackageGHB.xml";
		int m_HelpContextID = 7350017; //entry in the chm
		string m_szHelpFile = "ArcHydroGW.chm";
		/// <summary>
		/// The Geoprocessor is kept only so ParameterInfo can read the ahgwdocument and
		/// ahgwprojectname environment values.
		/// </summary>
		public ExportPackageGHB()
		{
			m_GPUtilities = new GPUtilitiesClass();

			m_gp = new Geoprocessor();
		}

		#region IGPFunction Members

		/// <summary>
		/// Returns null, so the tool names no custom dialog class.
		/// </summary>
		public ESRI.ArcGIS.esriSystem.UID DialogCLSID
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
				return "Export Package GHB";
			}
		}

		/// <summary>
		/// Runs the export. It re-validates the parameters and swaps in configured defaults for
		/// invalid tables. It then builds the expected field lists, resolves them, reads grid
		/// dimensions and column indexes, writes the file through the worker, and saves the
		/// configuration. Every failure adds an error with code 2 and returns early.
		/// </summary>
		public void Execute(IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
		{
			try
			{
				// Message i of the result belongs to parameter i. That is why the checks below
				// read messages 0 to 3 for the four table parameters in ParameterInfo's order.
				IGPMessages ehMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

				bool bGetEnvAndRevalidate = false;

				// An error on any parameter, not only the four tables, forces the second
				// validation pass below.
				if (ehMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
				{
					bGetEnvAndRevalidate = true;
				}

				IGPParameter gpParam;
				IGPValue gpValue;
				ApLayer cfgLayer;
				string strLayerError = "";

				//in_ghb_table
				IGPMessage ehMessage = ehMessages.GetMessage(0);
				// If the GHB table parameter is invalid, its value is replaced with the table
				// configured under the "GHB" tag for this project. The unpacked gpValue is
				// overwritten before it is used.
				if (ehMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(0);
					gpValue = m_GPUtilities.UnpackGPValue(gpParam);

					// strLayerError is shared by reference across the four lookups, and
					// GPValueFromApLayer receives whatever text it holds.
					cfgLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "GHB", ref strLayerError);
					gpValue = ApConfigGP.GPValueFromApLayer(strLayerError, cfgLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpValue, (object)gpParam);

					bGetEnvAndRevalidate = true;
				}

				//in_cbflags_table
				ehMessage = ehMessages.GetMessage(1);
				if (ehMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(1);
					gpValue = m_GPUtilities.UnpackGPValue(gpParam);

					cfgLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref strLayerError);
					gpValue = ApConfigGP.GPValueFromApLayer(strLayerError, cfgLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpValue, (object)gpParam);

					bGetEnvAndRevalidate = true;
				}

				//in_stressperiods_table
				ehMessage = ehMessages.GetMessage(2);
				if (ehMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(2);
					gpValue = m_GPUtilities.UnpackGPValue(gpParam);

					cfgLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref strLayerError);
					gpValue = ApConfigGP.GPValueFromApLayer(strLayerError, cfgLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpValue, (object)gpParam);

					bGetEnvAndRevalidate = true;
				}

				//in_disvars_table
				ehMessage = ehMessages.GetMessage(3);
				if (ehMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(3);
					gpValue = m_GPUtilities.UnpackGPValue(gpParam);

					cfgLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref strLayerError);
					gpValue = ApConfigGP.GPValueFromApLayer(strLayerError, cfgLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpValue, (object)gpParam);

					bGetEnvAndRevalidate = true;
				}


				// Validation runs again so the substituted values are checked before the final
				// error report.
				if (bGetEnvAndRevalidate)
				{
					ehMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
				}



				// From here the flag means that at least one table is still invalid after
				// substitution.
				bGetEnvAndRevalidate = false;
				//in_ghb_table
				ehMessage = ehMessages.GetMessage(0);
				if (ehMessage.IsError())
				{
					message.AddError(2, "in_ghb_table not defined properly");
					bGetEnvAndRevalidate = true;
				}
				//in_cbflags_table
				ehMessage = ehMessages.GetMessage(1);
				if (ehMessage.IsError())
				{
					message.AddError(2, "in_cbflags_table not defined properly");
					bGetEnvAndRevalidate = true;
				}
				//in_stressperiods_table
				ehMessage = ehMessages.GetMessage(2);
				if (ehMessage.IsError())
				{
					message.AddError(2, "in_stressperiods_table not defined properly");
					bGetEnvAndRevalidate = true;
				}
				//in_disvars_table
				ehMessage = ehMessages.GetMessage(3);
				if (ehMessage.IsError())
				{
					message.AddError(2, "in_disvars_table not defined properly");
					bGetEnvAndRevalidate = true;
				}

				// The tool returns only after all four checks, so the user sees every table that
				// failed in one run.
				if (bGetEnvAndRevalidate)
				{
					return;
				}

				//Tables for the main work
				ITable dbfGHB, dbfCBFlags, dbfStressPeriods, dbfDISVars;
				IGPValue gpvGHB, gpvCBFlags, gpvSP, gpvDISVars;


				// Indexes 0 to 3 match the parameter order: GHB, CBFlags, stress periods, DISVars.
				// Each call also returns the parameter's GP value, which is used as the hash entry
				// for its layer below.
				dbfGHB = GPUtils.GetParamTableAndGPValue(paramvalues, 0, out gpvGHB);
				dbfCBFlags = GPUtils.GetParamTableAndGPValue(paramvalues, 1, out gpvCBFlags);
				dbfStressPeriods = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out gpvSP);
				dbfDISVars = GPUtils.GetParamTableAndGPValue(paramvalues, 3, out gpvDISVars);

				gpParam = (IGPParameter)paramvalues.get_Element(4);
				gpValue = m_GPUtilities.UnpackGPValue(gpParam);
				// Index 4 is the output file built in ParameterInfo. Its text is used as the path
				// both for deleting the old file and for writing the new one.
				string szFilename = gpValue.GetAsText();

				gpParam = (IGPParameter)paramvalues.get_Element(5);
				// Indexes 5 and 6 are the auxiliary field list and the comments. They are read
				// straight from the parameter's Value rather than unpacked.
				string szAuxFields = gpParam.Value.GetAsText();

				gpParam = (IGPParameter)paramvalues.get_Element(6);
				string szComments = gpParam.Value.GetAsText();

				// Maps each layer tag to the user's GP value, so GetApLayersByGPValueCollection
				// can pair each expected field list in tempLayers with the table the user chose.
				Hashtable hash = new Hashtable();

				ApLayers tempLayers = new ApLayersClass();
				ApFields fields;
				ApField field;
				string strError = "";

				// Each ApLayer lists the fields this tool expects. apFMERequired marks columns
				// the export cannot do without; apFMEOptional columns may be absent from the
				// input.
				ApLayer lyr = new ApLayerClass();
				lyr.TagName = "GHB";
				lyr.ForInput = true;
				//...fields...
				fields = lyr.Fields;
				field = GWConfig.GWConfig.GetApField("IJK", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("SPID", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("BHEAD", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("COND", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("IFACE", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("CONDFACT", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("SOURCEID", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);
				//
				strError = lyr.TagName;
				tempLayers.Add(ref lyr, ref strError);
				// Keys are tag names, so a repeated tag would make Hashtable.Add throw, and the
				// outer catch would report it.
				hash.Add(lyr.TagName, gpvGHB);

				//-----------------------------------------------------------

				lyr = new ApLayerClass();
				lyr.TagName = "CBFlags";
				lyr.ForInput = true;
				//...fields...
				fields = lyr.Fields;
				// Only IGHBCB is required in CBFlags, because the GHB flag column is the only one
				// checked and passed to the worker. The other packages' flag columns may be
				// missing.
				field = GWConfig.GWConfig.GetApField("IBCFCB", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("ILPFCB", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("IRIVCB", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("IWELCB", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("IDRNCB", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("IGHBCB", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("IRCHCB", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("IEVTCB", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);
				//
				strError = lyr.TagName;
				tempLayers.Add(ref lyr, ref strError);
				hash.Add(lyr.TagName, gpvCBFlags);

				//-----------------------------------------------------------

				lyr = new ApLayerClass();
				lyr.TagName = "STRESSPERIODS";
				lyr.ForInput = true;
				//...fields...
				fields = lyr.Fields;
				// SPID and GHB_ITMP are the only required columns tied to a package. The other
				// packages' ITMP and recharge or evapotranspiration columns are optional, so one
				// stress periods table can serve several exports.
				field = GWConfig.GWConfig.GetApField("SPID", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("PERLEN", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("NSTP", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("TSMULT", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("SSORTR", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("RIV_ITMP", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("WEL_ITMP", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("DRN_ITMP", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("GHB_ITMP", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("CHD_ITMP", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("RCH_INRECH", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("RCH_INIRCH", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("EVT_INSURF", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("EVT_INEVTR", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("EVT_INEXDP", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("EVT_INIEVT", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);
				//
				strError = lyr.TagName;
				tempLayers.Add(ref lyr, ref strError);
				hash.Add(lyr.TagName, gpvSP);

				//-----------------------------------------------------------

				lyr = new ApLayerClass();
				lyr.TagName = "DISVARS";
				lyr.ForInput = true;
				//...fields...
				fields = lyr.Fields;
				// The grid dimensions NLAY, NROW and NCOL are required because the worker receives
				// the layer, row and column counts.
				field = GWConfig.GWConfig.GetApField("NLAY", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("NROW", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("NCOL", ApFieldMustExist.apFMERequired, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("ITMUNI", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("LENUNI", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);

				field = GWConfig.GWConfig.GetApField("REFTIME", ApFieldMustExist.apFMEOptional, ref strError);
				fields.Add(ref field, ref strError);
				//
				strError = lyr.TagName;
				tempLayers.Add(ref lyr, ref strError);
				hash.Add(lyr.TagName, gpvDISVars);

				string errorStr = "";
				// Any non-empty error text stops the run before the existing output file is
				// deleted, so a configuration problem leaves the old file in place.
				ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, tempLayers, hash, ref errorStr);
				if (errorStr.Length > 0)
				{
					message.AddError(2, errorStr);
					return;
				}

				// Any existing output file is removed first. A false return stops the tool before
				// anything is written.
				if (!ExportUtils.DeleteExistingTextFile(envMgr, szFilename, message))
				{
					return;
				}

				int nFieldIdx_k, nFieldIdx_i, nFieldIdx_j;
				// Indexes come back as -1 when a column cannot be found, which the next check
				// relies on.
				SharedFeatures.GetDISVarsFieldIdx(tempLayers, dbfDISVars, out nFieldIdx_k, out nFieldIdx_i, out nFieldIdx_j);

				if (nFieldIdx_k == -1 || nFieldIdx_i == -1 || nFieldIdx_j == -1)
				{
					message.AddError(2, "Could not find DISVars table fields.");
					return;
				}

				int numi = -1;
				int numj = -1;
				int numk = -1;

				// The out parameters come in k, i, j order, but the worker call takes numi, numj,
				// numk. Keep this mapping in step if either signature changes.
				bool bFlag = SharedFeatures.GetDISVarsValues(
										dbfDISVars,
										nFieldIdx_k, nFieldIdx_i, nFieldIdx_j,
										out numk, out numi, out numj);

				if (!bFlag)
				{
					message.AddError(2, "Could not read DISVars table.");
					return;
				}

				int FieldIdxIJK, FieldIdxSPID;
				int FieldIdxBHEAD, FieldIdxCOND;
				int FieldIdxIFACE, FieldIdxCONDFACT;
				int FieldIdxSOURCEID;

				SharedFeatures.GetGHBFieldIdx(tempLayers, dbfGHB,
					out FieldIdxIJK, out FieldIdxSPID,
					out FieldIdxBHEAD, out FieldIdxCOND,
					out FieldIdxIFACE, out FieldIdxCONDFACT,
					out FieldIdxSOURCEID);

				// Only these four GHB columns must resolve. IFACE, CONDFACT and SOURCEID are
				// looked up but not checked.
				if (FieldIdxIJK == -1 || FieldIdxSPID == -1
					|| FieldIdxBHEAD == -1 || FieldIdxCOND == -1)
				{
					message.AddError(2, "Could not find GHB table fields.");
					return;
				}

				// The worker receives the primary values in this order: BHEAD first, then COND.
				// nNumPrimary must equal the array length.
				int nNumPrimary = 2; /* Only need to pass these */
				int[] idxPrimary = new int[nNumPrimary];
				idxPrimary[0] = FieldIdxBHEAD;
				idxPrimary[1] = FieldIdxCOND;

				int nNumAux = 0;
				// GetAuxFields matches the selected auxiliary names against the GHB table and sets
				// nNumAux by reference. The count travels with the array to the worker.
				int[] idxAux = ExportUtils.GetAuxFields(dbfGHB, szAuxFields, ref nNumAux);

				int FieldIdxIBCFCB, FieldIdxILPFCB;
				int FieldIdxIRIVCB, FieldIdxIWELCB;
				int FieldIdxIDRNCB, FieldIdxIGHBCB;
				int FieldIdxIRCHCB, FieldIdxIEVTCB;
				SharedFeatures.GetCBFlagsFieldIdx(tempLayers, dbfCBFlags,
					out FieldIdxIBCFCB, out FieldIdxILPFCB,
					out FieldIdxIRIVCB, out FieldIdxIWELCB,
					out FieldIdxIDRNCB, out FieldIdxIGHBCB,
					out FieldIdxIRCHCB, out FieldIdxIEVTCB);

				// Only the GHB flag column has to exist, matching the single required CBFlags
				// field declared above.
				if (FieldIdxIGHBCB == -1)
				{
					message.AddError(2, "Could not find CBFlags table fields.");
					return;
				}

				int FieldIdxSPID2,FieldIdxRIVITMP;
				int FieldIdxWELITMP,FieldIdxDRNITMP;
				int FieldIdxGHBITMP,FieldIdxCHDITMP;
				int FieldIdxINRECH,FieldIdxINIRCH;
				int FieldIdxINSURF,FieldIdxINEVTR;
				int FieldIdxINEXDP,FieldIdxINIEVT;

				// The four discarded out values are stress-period columns this export does not
				// use.
				SharedFeatures.GetStressPeriodsFieldIdx2(tempLayers, dbfStressPeriods,
					out FieldIdxSPID2,out _,out _,out _,out _,out FieldIdxRIVITMP,
					out FieldIdxWELITMP,out FieldIdxDRNITMP,
					out FieldIdxGHBITMP,out FieldIdxCHDITMP,
					out FieldIdxINRECH,out FieldIdxINIRCH,
					out FieldIdxINSURF,out FieldIdxINEVTR,
					out FieldIdxINEXDP,out FieldIdxINIEVT);

				// SPID2 is the stress period ID column used to match GHB rows. Only it and
				// GHB_ITMP must resolve.
				if (FieldIdxSPID2 == -1 || FieldIdxGHBITMP == -1)
				{
					message.AddError(2, "Could not find StressPeriods table fields.");
					return;
				}

				bFlag = fnExportListBc(szFilename, szComments,
							numi, numj, numk,
							dbfGHB, FieldIdxIJK, FieldIdxSPID,
							idxPrimary, nNumPrimary,
							idxAux, nNumAux,
							dbfCBFlags, FieldIdxIGHBCB,
							dbfStressPeriods, FieldIdxSPID2,
							message, trackcancel);

				if (!bFlag)
				{
					message.AddError(2, "Could not write GHB file.");
					return;
				}

				//save the configuration node back to its file
				ApXmlMgr x = (ApXmlMgr)m_apProgMgr.pXMLMgr;
				x.SaveNode2File(ref m_ahdName, ref m_configNodeName);

			}
			catch (Exception ee)
			{
				message.AddError(2, ee.Message);
			}
		}

		public ESRI.ArcGIS.esriSystem.IName FullName
		{
			get 
			{
				// Resolves the tool's name through the function factory using the same string that
				// Name returns.
				IGPFunctionFactory pGPFunctionFactory = new AHFunctionFactory();
				IName pName = (IName)pGPFunctionFactory.GetFunctionName("ExportPackageGHB");
				return pName;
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
		/// Always reports the tool as licensed.
		/// </summary>
		public bool IsLicensed()
		{
			return true;
		}

		public string MetadataFile
		{
			get 
			{
				return this.m_metadatafile;
			}
		}

		public string Name
		{
			get 
			{
				return "ExportPackageGHB";
			}
		}

		/// <summary>
		/// Builds the seven parameters in the order Execute reads them: four configured input
		/// tables, the output file, the auxiliary fields and the comments. It also loads the
		/// configuration that Validate and Execute depend on. It returns null if any configured
		/// layer is missing or any exception occurs.
		/// </summary>
		public IArray ParameterInfo
		{
			get
			{
				//Configurations
				try
				{
					m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
					m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

					// If the ahgwdocument environment value is empty, the default configuration
					// XML file is used.
					if (m_ahdName == null || m_ahdName.Length == 0)
					{
						m_ahdName = GWConfig.GWConfig.GWXMlFile();
					}

					// A null project name is normalized to an empty string before it is passed to
					// the configuration lookups.
					if (m_ahProjName == null || m_ahProjName.Length == 0)
					{
						m_ahProjName = "";
					}

					// A new configuration manager is created on every call and replaces the
					// previous one. LoadXml returns the configuration node name used by every
					// lookup.
					m_apProgMgr = new ApProgWorkMgrClass();
					m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

					//Init the parameter array
					IArray parameters = new ArrayClass();
					IGPParameterEdit param;

					string strError = "";
					ApLayer lyr = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
						"GHB", ref strError);
					// A missing configured layer makes the whole parameter list null, not just one
					// parameter.
					if (lyr == null)
						return (IArray)null;

					//input_ghb_table
					param = ApConfigGP.GetGPParameterFromApLayer("", lyr, "in_ghb_table",
						esriGPParameterDirection.esriGPParameterDirectionInput,
						esriGPParameterType.esriGPParameterTypeRequired);
					// The display name and category affect only the tool dialog. The Name given
					// above is what the tool's messages refer to.
					param.DisplayName = "Input GHB Table";
					param.Category = "List-Based Stress Packages";
					parameters.Add(param);

					lyr = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
						"CBFlags", ref strError);
					if (lyr == null)
						return (IArray)null;

					//input_cbflags_table
					param = ApConfigGP.GetGPParameterFromApLayer("", lyr, "in_cbflags_table",
						esriGPParameterDirection.esriGPParameterDirectionInput,
						esriGPParameterType.esriGPParameterTypeRequired);
					param.DisplayName = "Input CBFlags Table";
					param.Category = "Output Control";
					parameters.Add(param);

					lyr = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
						"STRESSPERIODS", ref strError);
					if (lyr == null)
						return (IArray)null;

					//input_stressperiods_table
					param = ApConfigGP.GetGPParameterFromApLayer("", lyr, "in_stressperiods_table",
						esriGPParameterDirection.esriGPParameterDirectionInput,
						esriGPParameterType.esriGPParameterTypeRequired);
					param.DisplayName = "Input StressPeriods Table";
					param.Category = "Discretization (DIS)";
					parameters.Add(param);

					lyr = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
						"DISVARS", ref strError);
					if (lyr == null)
						return (IArray)null;

					//input_disvars_table
					param = ApConfigGP.GetGPParameterFromApLayer("", lyr, "in_disvars_table",
						esriGPParameterDirection.esriGPParameterDirectionInput,
						esriGPParameterType.esriGPParameterTypeRequired);
					param.DisplayName = "Input DISVars Table";
					param.Category = "Discretization (DIS)";
					parameters.Add(param);


					//output general head boundary text file
					param = new GPParameterClass();
					param.DataType = new DEFileTypeClass();
					param.Value = new DEFileClass();
					param.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
					param.DisplayName = "Output GHB Package file";
					param.Name = "out_ghb_file";
					param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
					parameters.Add(param);

					//---------------------------------------------------------------------
					GPUtils.AddParameterFieldsListControl(param, parameters,
						"GHB Package Table Auxiliary Fields",
						"package_aux_fields", "in_ghb_table",
						esriGPParameterDirection.esriGPParameterDirectionInput,
						esriGPParameterType.esriGPParameterTypeOptional, null, -1);//optional, multivalue
					//----------------------------------------------------------------------

					//comments
					IGPValueTableType dt = new GPValueTableTypeClass();
					IGPValueTable value = new GPValueTableClass();
					IGPDataType dataType = new GPStringTypeClass();
					dt.AddDataType(dataType, "Comments", 100, null);
					value.AddDataType(dataType);
					param = new GPParameterClass();
					param.DataType = (IGPDataType)dt;
					param.Value = (IGPValue)value;
					param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
					param.DisplayName = "Comments";
					param.Name = "comments";
					param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
					param.Category = "Comments";
					parameters.Add(param);

					return parameters;
				}
				catch (Exception)
				{
					return null;
				}
			}
		}

		/// <summary>
		/// Lazily caches the parameter definitions, then runs standard validation. Each of the four
		/// tables that reports an error is replaced with its configured default and checked once
		/// more. It returns the resulting messages, or null if an exception occurs.
		/// </summary>
		public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
		{
			IGPMessages pMessages;

			try
			{
				if (m_Parameters == null)
					m_Parameters = this.ParameterInfo;

				// The final argument here is true, while Execute passes false, and updateValues is
				// passed through as given.
				IGPMessages ehMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

				IGPParameter gpParam;
				ApLayer cfgLayer;
				IGPValue gpValue;

				bool bChanged = false;
				string strLayerError = "";

				//in_ghb_table
				IGPMessage ehMessage = ehMessages.GetMessage(0);
				if (ehMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(0);
					// The unpacked value is discarded here. Only the configured replacement is
					// packed back into the parameter.
					m_GPUtilities.UnpackGPValue(gpParam);

					cfgLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "GHB", ref strLayerError);
					gpValue = ApConfigGP.GPValueFromApLayer(strLayerError, cfgLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpValue, (object)gpParam);
					bChanged = true;
				}

				//in_cbflags_table
				ehMessage = ehMessages.GetMessage(1);
				if (ehMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(1);
					m_GPUtilities.UnpackGPValue(gpParam);

					cfgLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref strLayerError);
					gpValue = ApConfigGP.GPValueFromApLayer(strLayerError, cfgLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpValue, (object)gpParam);
					bChanged = true;
				}

				//in_stressperiods_table
				ehMessage = ehMessages.GetMessage(2);
				if (ehMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(2);
					m_GPUtilities.UnpackGPValue(gpParam);

					cfgLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref strLayerError);
					gpValue = ApConfigGP.GPValueFromApLayer(strLayerError, cfgLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpValue, (object)gpParam);
					bChanged = true;
				}

				//in_disvars_table
				ehMessage = ehMessages.GetMessage(3);
				if (ehMessage.IsError())
				{
					gpParam = (IGPParameter)paramvalues.get_Element(3);
					m_GPUtilities.UnpackGPValue(gpParam);

					cfgLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref strLayerError);
					gpValue = ApConfigGP.GPValueFromApLayer(strLayerError, cfgLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(gpValue, (object)gpParam);
					bChanged = true;
				}

				// Validation is repeated only when a default was substituted, so the returned
				// messages describe the updated values.
				if (bChanged)
					ehMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

				var temp = ehMessages.MaxSeverity;

				pMessages = ehMessages;

			}
			catch (Exception)
			{
				pMessages = null;				
			}

			return pMessages;
		}

		#endregion

	}
}
