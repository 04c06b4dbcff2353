/*
 * Exports the evapotranspiration package with parameters by checking twelve project tables and
 * passing them, with their field indexes, to a native worker. ParameterInfo loads the project
 * configuration and builds fourteen parameters: twelve input tables taken from configured layers,
 * then an output file and a comments table. Validate caches those definitions and replaces any
 * failing input with its configured table. Execute repeats that replacement, reports inputs that
 * still fail, then resolves layers, reads the grid sizes and two flags, and looks up every field
 * index. It calls the worker last. The work manager, node name and document path set in
 * ParameterInfo are shared by all three methods, and Execute saves the configuration through them
 * after a successful write.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.Geodatabase;
using System.Collections;
using ApFramework9;
using ESRI.APWR.ArcHydroGPTools;
using GWConfig;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;
using ArcHydroGW.Utilities;
using ArcHydroGW.GPFactory;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Parameters
{
	/// <summary>
	/// Geoprocessing tool that resolves twelve project tables and writes the evapotranspiration
	/// package file with parameters through the native worker. The Guid and ProgId are its COM
	/// registration identity, so changing either breaks existing registrations.
	/// </summary>
	[Guid("62e2ed63-de0f-4136-ae4e-9535f9ac64d9")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Parameters.ExportPackageEVTParameters")]
	public class ExportPackageEVTParameters : IGPFunction
	{
		/// <summary>
		/// Entry point in the native worker. It uses Cdecl, so the caller cleans the stack; the
		/// convention and every argument's type and order must match the native export. With no
		/// CharSet given, the strings are marshalled as ANSI. The bool return is marshalled as a
		/// 4-byte Win32 BOOL. Tables and message objects cross as raw IUnknown COM pointers.
		/// </summary>
		static bool fnExportPackageEVTParams(string szFilename, string szComments, int nNEVTOP, 
			int nIEVTCB, int numi, int numj, int numk, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)] 
            object a_EVTArrays, int idx_eva_ij, int idx_eva_spid, int idx_eva_surf, int idx_eva_evtr, 
			int idx_eva_expd, int idx_eva_ievt, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)] 
            object a_EVTArrayMult, int idx_evm_spid, int idx_evm_am_surf, int idx_evm_am_evtr, int idx_evm_am_expd, 
			int idx_evm_am_ievt, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)] object a_StressPeriods, 
			int idx_spd_spid, int idx_spd_evt_insurf, int idx_spd_evt_inevtr, int idx_spd_evt_inexdp, int idx_spd_evt_inievt, 
			[MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)] object a_Params, int idx_par_paramid, 
			int idx_par_parnam, int idx_par_partype, int idx_par_parval, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)] 
            object a_ParInstances, int idx_pin_parinstid, int idx_pin_paramid, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)] 
            object a_Clusters, int idx_clu_clusterid, int idx_clu_parinstid, int idx_clu_zoneid, int idx_clu_multid, 
			[MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)] object a_MultNames, int idx_mnm_multid, 
			int idx_mnm_multname, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)] object a_ZoneNames, 
			int idx_znm_zoneid, int idx_znm_zonename, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)] 
            object a_IZ, int idx_iz_clusterid, int idx_iz_iz, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)] 
			object a_Message, [MarshalAs(System.Runtime.InteropServices.UnmanagedType.IUnknown)] object a_TrackCancel) =>
		    AHGW_Worker.Worker.fnExportPackageEVTParams(szFilename, szComments, nNEVTOP, nIEVTCB, numi, numj, numk, a_EVTArrays, idx_eva_ij, idx_eva_spid, idx_eva_surf, idx_eva_evtr, idx_eva_expd, idx_eva_ievt, a_EVTArrayMult, idx_evm_spid, idx_evm_am_surf, idx_evm_am_evtr, idx_evm_am_expd, idx_evm_am_ievt, a_StressPeriods, idx_spd_spid, idx_spd_evt_insurf, idx_spd_evt_inevtr, idx_spd_evt_inexdp, idx_spd_evt_inievt, a_Params, idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval, a_ParInstances, idx_pin_parinstid, idx_pin_paramid, a_Clusters, idx_clu_clusterid, idx_clu_parinstid, idx_clu_zoneid, idx_clu_multid, a_MultNames, idx_mnm_multid, idx_mnm_multname, a_ZoneNames, idx_znm_zoneid, idx_znm_zonename, a_IZ, idx_iz_clusterid, idx_iz_iz, a_Message, a_TrackCancel);
		
        /// <summary>
        /// The metadata file name, help context and help file are set here and returned unchanged
        /// by MetadataFile, HelpContext and HelpFile. Nothing else in the class reads them, so
        /// changing one only changes what the framework is told about the tool.
        /// </summary>
        private string m_metadatafile = "ExportPackageEVTParameters.xml";
		private int m_HelpContextID = 7350027;
        private string m_szHelpFile = "ArcHydroGW.chm"; 
		/// <summary>
		/// Reference parameter definitions that every InternalValidate call checks paramvalues
		/// against. Validate assigns it from ParameterInfo while it is still null. If ParameterInfo
		/// returned null, the field stays null and the next Validate asks ParameterInfo again.
		/// </summary>
		private IArray m_Parameters;
        private IGPUtilities m_GPUtilities;	
        /// <summary>
        /// Used only in ParameterInfo, to read the two environment values that name the
        /// configuration document and the project.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;
        /// <summary>
        /// Path of the configuration document. ParameterInfo passes it by ref to LoadXml, and
        /// Execute passes it by ref to SaveNode2File, so the document that was loaded is the one
        /// written back.
        /// </summary>
        private String m_ahdName;
        /// <summary>
        /// Project name handed to every GetApLayer call and to layer resolution in Execute. Once
        /// ParameterInfo has read the environment, it holds an empty string rather than null when
        /// no project is named.
        /// </summary>
        private String m_ahProjName;
        /// <summary>
        /// Work manager created anew on each ParameterInfo read and passed by ref to every
        /// configuration lookup. Execute also saves through its XML manager, so ParameterInfo has
        /// to have been read before Execute runs.
        /// </summary>
        private ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Name of the configuration node returned by LoadXml. Every layer lookup reads from this
        /// node, and Execute writes the same node back to the document after the package file has
        /// been written.
        /// </summary>
        private String m_configNodeName;
		
		/// <summary>
		/// The utilities and geoprocessor are created here because ParameterInfo, Validate and
		/// Execute all use them. The project configuration itself is loaded only when ParameterInfo
		/// is read.
		/// </summary>
		public ExportPackageEVTParameters( )
		{
			m_GPUtilities = new GPUtilitiesClass();
			m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
		}

		#region IGPFunction Members
		public UID DialogCLSID
		{
			// null means the framework's standard dialog is used.
			get { return null; }
		}

		public string DisplayName
		{
			// Only the label shown in the tool dialog. The factory and FullName identify the tool
			// by the Name string instead, so this text can change without affecting lookups.
			get { return "Export Package EVT with Parameters"; }
		}

		/// <summary>
		/// Works in two phases. The first repairs the twelve input tables from configuration,
		/// checks them again, and collects one error per input that still fails before returning.
		/// The second resolves layers, field indexes and scalar values and returns at the first
		/// missing piece with a single error. Only when every check passes does it call the worker
		/// and then save the configuration. Every path reports through message rather than by a
		/// return value, since the method returns nothing.
		/// </summary>
		public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
		{ 
			try
			{
				// validate the parameters array to determine if we need to create a default parameter
				IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
	
                // updated starts true when the first validation already has an error anywhere,
                // including on the output file or comments parameter. In that case the second
                // validation runs even if none of the twelve inputs is replaced below.
                bool updated = false;
	
                if (gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError) 
                    updated = true;

                IGPParameter param;
                IGPValue gpValue;
                ApFramework9.ApLayer apLayer;
                IGPValue gpValueFromApLayer;
                // This one string is passed by ref to each GetApLayer call and is not reset
                // between calls, so each call starts from whatever the previous call left in it.
                string apDataSourceString = "";

                // Only messages 0 to 11, one for each input table, are read here. Messages 12 and
                // 13, for the output file and the comments, are left exactly as InternalValidate
                // produced them.
                IGPMessage message0 = gpMessages.GetMessage(0);

                // Message i belongs to parameter i. An error on an input table means it is missing
                // or invalid, so the configured layer for the matching tag is substituted. The
                // same tag-to-index pairing is used in Validate and ParameterInfo and must stay in
                // step with them.
                if (message0.IsError())
                {
                    // PackGPValue writes into this parameter object inside paramvalues. The
                    // replacement is therefore seen by the second InternalValidate and, later, by
                    // GetParamTableAndGPValue, which reads the same element.
                    param = (IGPParameter)paramvalues.get_Element(0);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    // apDataSourceString is passed by ref and receives the data source for this
                    // tag. GPValueFromApLayer then uses it to build the value.
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTVARS", ref apDataSourceString);
                    // The value is built with Input direction, the same direction ParameterInfo
                    // gives every table parameter, so validation treats it as an existing table to
                    // read.
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                // Each block that follows repeats the same four steps for the next position. The
                // tag string in each block has to match the tag ParameterInfo uses for that
                // position and the TagName given to the matching layer description further down. A
                // mismatch would fill the input with a different configured table from the one
                // described.
                IGPMessage message1 = gpMessages.GetMessage(1);

                if (message1.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(1);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYS", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message2 = gpMessages.GetMessage(2);

                if (message2.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(2);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYMULT", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message3 = gpMessages.GetMessage(3);

                if (message3.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(3);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    // This tag is written in mixed case, CBFlags, unlike the others. It is spelled
                    // the same way here, in Validate, in ParameterInfo and in the layer
                    // description below, and it must stay identical in all four places.
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message4 = gpMessages.GetMessage(4);

                if (message4.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(4);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message5 = gpMessages.GetMessage(5);

                if (message5.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(5);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    // Position 5, DISVARS, is not handed to the worker as a table. Execute only
                    // reads the three grid sizes from it, so a replacement here changes the
                    // dimensions passed to the worker.
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message6 = gpMessages.GetMessage(6);

                if (message6.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(6);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    // PARAMS at position 6 begins the six parameter-related inputs, positions 6 to
                    // 11, which ParameterInfo groups under the Parameters category.
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                } 

                IGPMessage message7 = gpMessages.GetMessage(7);

                if (message7.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(7);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARINSTANCES", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message8 = gpMessages.GetMessage(8);

                if (message8.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(8);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CLUSTERS", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message9 = gpMessages.GetMessage(9);

                if (message9.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(9);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    // IZ sits at position 9, with ZONENAMES and MULTNAMES at 10 and 11. The worker
                    // call later takes these three tables in a different order, MultNames, then
                    // ZoneNames, then IZ, so position order and call order must not be confused.
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "IZ", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message10 = gpMessages.GetMessage(10);

                if (message10.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(10);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                // MULTNAMES at position 11 is the last input replaced from configuration. The
                // output file at 12 and the comments at 13 are never defaulted, so an error on
                // either only shows in the messages.
                IGPMessage message11 = gpMessages.GetMessage(11);

                if (message11.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(11);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }
                 
                // Re-validate only if a parameter was replaced. Otherwise the first pass's
                // messages still hold.
                if (updated)
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                // The flag is reused from here on. It now means "at least one input is still
                // invalid after defaulting".
                updated = false;

                // message0 to message11 are read again from the current gpMessages. After a second
                // validation this is a new message set, and the old references would still report
                // the errors that the replacement cleared.
                message0 = gpMessages.GetMessage(0);

                if (message0.IsError())
                {
                    // Errors are gathered for all twelve inputs before returning, so the user sees
                    // every bad input in one run rather than one at a time.
                    message.AddError(2, "in_evtvars_table not defined properly");
                    updated = true;
                }

                message1 = gpMessages.GetMessage(1);

                if (message1.IsError())
                {
                    // An error can remain here only if the configured EVTARRAYS table was already
                    // substituted and still fails, because any error at this position in the first
                    // pass triggers substitution. The same holds for each of the twelve checks, so
                    // an error here points to the configuration and not just to the user's input.
                    message.AddError(2, "in_evtarrays_table not defined properly");
                    updated = true;
                }

                message2 = gpMessages.GetMessage(2);

                if (message2.IsError())
                {
                    message.AddError(2, "in_evtarraymult_table not defined properly");
                    updated = true;
                }

                message3 = gpMessages.GetMessage(3);

                if (message3.IsError())
                {
                    message.AddError(2, "in_cbflags_table not defined properly");
                    updated = true;
                }

                message4 = gpMessages.GetMessage(4);

                if (message4.IsError())
                {
                    message.AddError(2, "in_stressperiods_table not defined properly");
                    updated = true;
                }

                message5 = gpMessages.GetMessage(5);

                if (message5.IsError())
                {
                    // A remaining DISVARS error stops the run here, before the code that reads the
                    // grid sizes from this table is reached.
                    message.AddError(2, "in_disvars_table not defined properly");
                    updated = true;
                }

                message6 = gpMessages.GetMessage(6);

                if (message6.IsError())
                {
                    message.AddError(2, "in_params_table not defined properly");
                    updated = true;
                }

                message7 = gpMessages.GetMessage(7);

                if (message7.IsError())
                {
                    message.AddError(2, "in_parinstances_table not defined properly");
                    updated = true;
                }

                message8 = gpMessages.GetMessage(8);

                if (message8.IsError())
                {
                    message.AddError(2, "in_clusters_table not defined properly");
                    updated = true;
                }

                message9 = gpMessages.GetMessage(9);

                if (message9.IsError())
                {
                    message.AddError(2, "in_iz_table not defined properly");
                    updated = true;
                }

                message10 = gpMessages.GetMessage(10);

                if (message10.IsError())
                {
                    message.AddError(2, "in_zonenames_table not defined properly");
                    updated = true;
                }

                message11 = gpMessages.GetMessage(11);

                if (message11.IsError())
                {
                    message.AddError(2, "in_multnames_table not defined properly");
                    updated = true;
                }

                // Stop before any table is opened if any input is still invalid after defaulting.
                if (updated) return;

                // The twelve tables are obtained only after the validation phase has found no
                // remaining errors, so an early return above never opens any table.
                ITable in_evtvars_table = null;
                ITable in_evtarrays_table = null;
                ITable in_evtarraymult_table = null;
                ITable in_cbflags_table = null;
                ITable in_stressperiods_table = null;
                ITable in_disvars_table = null;
                ITable in_params_table = null;
                ITable in_parinstances_table = null;
                ITable in_clusters_table = null;
                ITable in_iz_table = null;
                ITable in_zonenames_table = null;
                ITable in_multnames_table = null;

                IGPValue in_evtvars_value, in_evtarrays_value, in_evtarraymult_value, in_cbflags_value,
                    in_stressperiods_value, in_disvars_value, in_params_value, in_parinstances_value,
                    in_clusters_value, in_iz_value, in_zonenames_value, in_multnames_value;

                // Parameter positions 0 to 11 are the input tables in the order ParameterInfo adds
                // them. The out value is kept so that it can be matched to a layer tag in ht
                // below.
                in_evtvars_table = GPUtils.GetParamTableAndGPValue(paramvalues, 0, out in_evtvars_value);
                in_evtarrays_table = GPUtils.GetParamTableAndGPValue(paramvalues, 1, out in_evtarrays_value);
                in_evtarraymult_table = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out in_evtarraymult_value);
                in_cbflags_table = GPUtils.GetParamTableAndGPValue(paramvalues, 3, out in_cbflags_value);
                in_stressperiods_table = GPUtils.GetParamTableAndGPValue(paramvalues, 4, out in_stressperiods_value);
                in_disvars_table = GPUtils.GetParamTableAndGPValue(paramvalues, 5, out in_disvars_value);
                in_params_table = GPUtils.GetParamTableAndGPValue(paramvalues, 6, out in_params_value);
                in_parinstances_table = GPUtils.GetParamTableAndGPValue(paramvalues, 7, out in_parinstances_value);
                in_clusters_table = GPUtils.GetParamTableAndGPValue(paramvalues, 8, out in_clusters_value);
                in_iz_table = GPUtils.GetParamTableAndGPValue(paramvalues, 9, out in_iz_value);
                in_zonenames_table = GPUtils.GetParamTableAndGPValue(paramvalues, 10, out in_zonenames_value);
                in_multnames_table = GPUtils.GetParamTableAndGPValue(paramvalues, 11, out in_multnames_value);

                // Position 12 is the output package file, and position 13 is the comments value
                // table. Both positions depend on the order in ParameterInfo.
                param = (IGPParameter)paramvalues.get_Element(12);
                gpValue = m_GPUtilities.UnpackGPValue(param);
                // outFilename is used twice later: first as the file that DeleteExistingTextFile
                // removes, then as the worker's szFilename. Both uses see the same text.
                string outFilename = gpValue.GetAsText(); 
                param = (IGPParameter)paramvalues.get_Element(13);
                // The comments parameter is a value table, so GetAsText returns its rows flattened
                // into one string, which is passed to the worker as is.
                string szComments = param.Value.GetAsText(); 

                // ht maps each layer tag to the GP value supplied for it. Hashtable.Add throws on
                // a duplicate key, so every layer below needs a distinct TagName. An exception
                // here is reported through the outer catch.
                Hashtable ht = new Hashtable();
                // apLayers describes the fields the export expects in each table. Later lookups of
                // field indexes go by these tag names.
                ApLayers apLayers = new ApLayersClass();

                //in_evtvars_table
                apLayer = new ApLayerClass();
                // The layer tag is kept identical to the EVTVARS tag used for position 0 in
                // ParameterInfo and in the defaulting blocks. Because ht is keyed by this tag, the
                // GP value and the description stay paired.
                apLayer.TagName = "EVTVARS";
                // ForInput marks the description as an input table. Every layer described in this
                // method sets it to true, since the export only reads these tables.
                apLayer.ForInput = true;
                // apFields refers to the layer's own field collection, so fields added through it
                // become part of apLayer without being assigned back.
                ApFields apFields = apLayer.Fields;

                // NEVTOP is the only field described for EVTVARS. Its resolved index is later used
                // to read one value into nevtop, the worker's nNEVTOP argument.
                string tag="NEVTOP";
                ApField apField = new ApFieldClass();
                apField.TagName = tag;
                // apFMERequired marks a field the export cannot do without.
                // apFMEOptional marks a field that is described but may be absent.
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                // Both Add arguments are ref, and C# does not allow a literal to be passed by ref.
                // That is why the single variable tag is assigned before each Add instead of
                // passing the field name directly.
                apFields.Add(ref apField, ref tag);

                // layerTagName exists for the same reason: apLayers.Add needs variables for its
                // ref arguments, so the current layer's tag is copied into one first.
                string layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                // The key is read back from the layer instead of written as a literal, so it
                // always agrees with the tag the layer was added under.
                ht.Add(apLayer.TagName, in_evtvars_value);

                //in_evtarrays_table
                apLayer = new ApLayerClass();
                apLayer.TagName = "EVTARRAYS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                // EVTARRAYS describes IJ, SPID, SURF, EVTR, EXPD and IEVT, all required.
                // GetEVTArraysFieldIdx later returns these six indexes, and all six are passed to
                // the worker, so the check there tests every one.
                tag="IJ";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="SPID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="SURF";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="EVTR";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="EXPD";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="IEVT";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                ht.Add(apLayer.TagName, in_evtarrays_value);

                //in_evtarraymult_table
                apLayer = new ApLayerClass();
                // EVTARRAYMULT's five fields, SPID and the four AM_ fields, are all required. All
                // five resolved indexes reach the worker, which is why the later check tests all
                // of them.
                apLayer.TagName = "EVTARRAYMULT";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                tag="SPID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="AM_SURF";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="AM_EVTR";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="AM_EXPD";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="AM_IEVT";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                ht.Add(apLayer.TagName, in_evtarraymult_value);

                //in_cbflags_table
                apLayer = new ApLayerClass();
                // CBFlags describes eight flag fields although only IEVTCB is read afterwards.
                // GetCBFlagsFieldIdx still returns an index for each of the eight, and the other
                // seven are declared and filled without being checked or passed on.
                apLayer.TagName = "CBFlags";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                tag="IBCFCB";
                apField = new ApFieldClass();
                apField.TagName = tag;
                // Of the cell-by-cell flags, only IEVTCB is required. The other packages' flags
                // are optional for this export.
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="ILPFCB";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="IRIVCB";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="IWELCB";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="IDRNCB";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="IGHBCB";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="IRCHCB";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                // IEVTCB is described last. Its value becomes ievtcb, passed to the worker as
                // nIEVTCB.
                tag="IEVTCB";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                ht.Add(apLayer.TagName, in_cbflags_value);

                //in_stressperiods_table
                apLayer = new ApLayerClass();
                // STRESSPERIODS describes sixteen fields, and GetStressPeriodsFieldIdx2 below also
                // returns sixteen indexes. Only five of them, SPID and the four EVT_IN flags, are
                // checked and passed to the worker.
                apLayer.TagName = "STRESSPERIODS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                tag="SPID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="PERLEN";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="NSTP";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="TSMULT";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="SSORTR";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                // The other packages' per-period flags are optional. Only the four EVT_IN* flags
                // and the core period fields are required.
                tag="RIV_ITMP";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="WEL_ITMP";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="DRN_ITMP";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="GHB_ITMP";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="CHD_ITMP";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="RCH_INRECH";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="RCH_INIRCH";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="EVT_INSURF";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="EVT_INEVTR";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="EVT_INEXDP";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="EVT_INIEVT";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                ht.Add(apLayer.TagName, in_stressperiods_value);

                //in_disvars_table
                apLayer = new ApLayerClass();
                // DISVARS supplies NLAY, NROW and NCOL, which become the grid dimensions given to
                // the worker. ITMUNI, LENUNI and REFTIME are optional and are not read by this
                // tool.
                apLayer.TagName = "DISVARS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                tag="NLAY";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="NROW";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="NCOL";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="ITMUNI";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="LENUNI";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="REFTIME";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                ht.Add(apLayer.TagName, in_disvars_value);

                //in_params_table
                apLayer = new ApLayerClass();
                // PARAMS describes seventeen fields, the same number of indexes GetParamsFieldIdx
                // returns further down.
                apLayer.TagName = "PARAMS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                tag="PARAMID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="PARNAM";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="PARTYPE";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="TABLECODE";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="FIELDCODE";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="PARVAL";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);
                
                // Of the parameter fields, only PARAMID, PARNAM, PARTYPE and PARVAL are required,
                // and those are the only ones the worker receives. The rest are described so they
                // can be resolved if present.
                tag="B";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag = "KEYVAL";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="BL";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="BU";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="BSCAL";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="LN";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="ISENS";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="LOGINTERP";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="LOGMINVAL";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="TIED";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="SOURCE";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                ht.Add(apLayer.TagName, in_params_value); 

                //in_parinstances_table
                apLayer = new ApLayerClass();
                // In PARINSTANCES, PARINSTID and PARAMID are required and both indexes reach the
                // worker. INSTNAME is optional, and its index is resolved but not passed on.
                apLayer.TagName = "PARINSTANCES";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                tag="PARINSTID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="INSTNAME";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="PARAMID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                ht.Add(apLayer.TagName, in_parinstances_value);

                //in_clusters_table
                apLayer = new ApLayerClass();
                // CLUSTERS requires CLUSTERID, PARINSTID, ZONEID and MULTID, the four indexes the
                // worker receives. LAYER is optional and its index is only resolved.
                apLayer.TagName = "CLUSTERS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                tag="CLUSTERID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="PARINSTID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="LAYER";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="ZONEID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="MULTID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                ht.Add(apLayer.TagName, in_clusters_value);

                //in_iz_table
                apLayer = new ApLayerClass();
                // This layer also has a field tagged IZ. The field tag only has to be unique
                // within this layer's own fields, and ht is keyed by layer tags alone, so the
                // repeated name does not clash.
                apLayer.TagName = "IZ";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                tag="CLUSTERID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="IZ";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                ht.Add(apLayer.TagName, in_iz_value);

                //in_zonenames_table
                apLayer = new ApLayerClass();
                apLayer.TagName = "ZONENAMES";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                tag="ZONEID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="ZONENAME";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="ARRAYMULT";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                ht.Add(apLayer.TagName, in_zonenames_value);

                //in_multnames_table
                apLayer = new ApLayerClass();
                apLayer.TagName = "MULTNAMES";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                // MULTNAMES requires MULTID and MULTNAME, the two indexes the worker receives.
                // ARRAYMULT and FUNCTION are optional and only resolved.
                tag="MULTID";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                tag="MULTNAME";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref apField, ref tag);

                // ARRAYMULT is also a field of ZONENAMES. Each layer keeps its own field
                // collection, so the repeated tag needs no renaming.
                tag="ARRAYMULT";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                tag="FUNCTION";
                apField = new ApFieldClass();
                apField.TagName = tag;
                apField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref apField, ref tag);

                layerTagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref layerTagName);
                // At this point ht holds twelve entries, one per layer, and apLayers holds the
                // twelve descriptions in the order they were added.
                ht.Add(apLayer.TagName, in_multnames_value);

                // messages starts empty, so any text it has after the next call can only come from
                // the layer resolution.
                string messages = "";
                // Resolves each described layer against its GP value and the configuration. Any
                // text in messages means resolution failed, so it is reported as an error and
                // nothing is written.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, ht, ref messages);
                if (messages.Length > 0)
                {
                    message.AddError(2, messages);
                    return;
                }

                // Any existing output file is removed before writing. If it cannot be removed, the
                // helper has already reported why, so the method just returns.
                if (!ExportUtils.DeleteExistingTextFile(envMgr, outFilename, message))
                    return;

                // From here on, each failed lookup returns at once with a single error, unlike the
                // validation phase, which collected every error first. Each of these returns
                // happens after DeleteExistingTextFile has succeeded, so a failure at this stage
                // leaves no previous package file at outFilename.
                int idx_disvars_nlay, idx_disvars_nrow, idx_disvars_ncol; 

                SharedFeatures.GetDISVarsFieldIdx(apLayers, in_disvars_table, 
					out idx_disvars_nlay, out idx_disvars_nrow, out idx_disvars_ncol);
                // A field index of -1 means the field could not be found in the table. Every check
                // below uses the same convention.
                if (idx_disvars_nlay == -1 || idx_disvars_nrow == -1 || idx_disvars_ncol == -1)
                {
                    message.AddError(2, "Could not find DISVars table fields.");
                    return;
                }

                // The -1 defaults are only placeholders. The values used are the ones written by
                // GetDISVarsValues.
                int nlay = -1;
                // nrow, ncol and nlay are passed to the worker as numi, numj and numk, in that
                // order. Rows therefore map to i, columns to j and layers to k, and swapping them
                // in the call would change the grid shape the worker writes.
                int nrow = -1;
                int ncol = -1;

                // The values are read with the indexes found just above, which is why the index
                // check must come first. A false return stops the run before any grid size is
                // used.
                if (!SharedFeatures.GetDISVarsValues(in_disvars_table, idx_disvars_nlay, idx_disvars_nrow, 
					idx_disvars_ncol, out nlay, out nrow, out ncol))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }
				
                // Positions six to twelve of the sixteen outs are either kept as idx_spd_extra1 to
                // extra3 or discarded with out _. None of these is checked or passed on, so only
                // their count and position matter to the call.
                int idx_spd_spid, idx_spd_perlen, idx_spd_nstp, idx_spd_tsmult, idx_spd_ssortr, idx_spd_extra1,
					idx_spd_extra2, idx_spd_extra3, idx_spd_evt_insurf, idx_spd_evt_inevtr, idx_spd_evt_inexdp, idx_spd_evt_inievt;

                SharedFeatures.GetStressPeriodsFieldIdx2(apLayers, in_stressperiods_table, 
					out idx_spd_spid, out idx_spd_perlen, out idx_spd_nstp, out idx_spd_tsmult, 
					out idx_spd_ssortr, out idx_spd_extra1, out idx_spd_extra2, out idx_spd_extra3, out _, out _, out _, out _,
					out idx_spd_evt_insurf, out idx_spd_evt_inevtr, out idx_spd_evt_inexdp, out idx_spd_evt_inievt);

                // Only the stress-period indexes that the worker receives are checked. The other
                // indexes are resolved but not passed on.
                if (idx_spd_spid == -1 || idx_spd_evt_insurf == -1 || idx_spd_evt_inevtr == -1 ||
					idx_spd_evt_inexdp == -1 || idx_spd_evt_inievt == -1)
                {
                    message.AddError(2, "Could not find StressPeriods table fields.");
                    return;
                }

                // EVTVars contributes one index and one value. Both are needed only to produce
                // nevtop.
                int idx_evt_nevtop;
                SharedFeatures.GetEVTVarsFieldIdx(apLayers, in_evtvars_table, out idx_evt_nevtop);
                if (idx_evt_nevtop == -1)
                {
                    message.AddError(2, "Could not find EVTVars table fields.");
                    return;
                }

                // nevtop keeps 0 if QuerySingleField leaves it unchanged. The same applies to
                // ievtcb below.
                int nevtop = 0;

                GPUtils.QuerySingleField(in_evtvars_table, idx_evt_nevtop, ref nevtop);

                int idx_eva_ij, idx_eva_spid, idx_eva_surf, idx_eva_evtr, idx_eva_expd, idx_eva_ievt;

   				SharedFeatures.GetEVTArraysFieldIdx(apLayers, in_evtarrays_table, 
					out idx_eva_ij, out idx_eva_spid, out idx_eva_surf, out idx_eva_evtr, 
					out idx_eva_expd, out idx_eva_ievt);
                // All six EVTArrays indexes are checked because all six are passed to the worker.
                // A -1 in any one of them would otherwise reach the native code as a column index.
                if (idx_eva_ij == -1 || idx_eva_spid == -1 || idx_eva_surf == -1 || idx_eva_evtr == -1 ||
					idx_eva_expd == -1 || idx_eva_ievt == -1)
                {
                    message.AddError(2, "Could not find EVTArrays table fields.");
                    return;
                }

                int idx_evm_spid, idx_evm_am_surf, idx_evm_am_evtr, idx_evm_am_expd, idx_evm_am_ievt;
                SharedFeatures.GetEVTArrayMultFieldIdx(apLayers, in_evtarraymult_table, 
					out idx_evm_spid, out idx_evm_am_surf, out idx_evm_am_evtr, 
					out idx_evm_am_expd, out idx_evm_am_ievt);
                if (idx_evm_spid == -1 || idx_evm_am_surf == -1 || idx_evm_am_evtr == -1 ||
					idx_evm_am_expd == -1 || idx_evm_am_ievt == -1)
                {
                    message.AddError(2, "Could not find EVTArrayMult table fields.");
                    return;
                }

                int idx_cbflags_ibcfcb, idx_cbflags_ilpfcb, idx_cbflags_irivcb, idx_cbflags_iwelcb, 
					idx_cbflags_idrncb, idx_cbflags_ighbcb, idx_cbflags_ircbcb, idx_cbflags_ievtcb;
                SharedFeatures.GetCBFlagsFieldIdx(apLayers, in_cbflags_table, 
					out idx_cbflags_ibcfcb, out idx_cbflags_ilpfcb, out idx_cbflags_irivcb, out idx_cbflags_iwelcb, 
					out idx_cbflags_idrncb, out idx_cbflags_ighbcb, out idx_cbflags_ircbcb, out idx_cbflags_ievtcb);
                // IEVTCB is the only cell-by-cell flag checked, because it is the only one passed
                // to the worker.
                if (idx_cbflags_ievtcb == -1)
                {
                    message.AddError(2, "Could not find CBFlags table fields.");
                    return;
                }

                int ievtcb = 0;

                // ievtcb is read with the index checked just above and is passed to the worker as
                // nIEVTCB.
                GPUtils.QuerySingleField(in_cbflags_table, idx_cbflags_ievtcb, ref ievtcb);

                int idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_tabcode, idx_par_fldcode, idx_par_parval, 
					idx_par_b, idx_par_keyval, idx_par_bl, idx_par_bu, idx_par_bscal, idx_par_ln, idx_par_isens,
					idx_par_loginterp, idx_par_logminval, idx_par_tied, idx_par_source;

                SharedFeatures.GetParamsFieldIdx(apLayers, in_params_table, 
					out idx_par_paramid, out idx_par_parnam, out idx_par_partype, 
					out idx_par_tabcode, out idx_par_fldcode, out idx_par_parval, 
					out idx_par_b, out idx_par_keyval, out idx_par_bl, out idx_par_bu, 
					out idx_par_bscal, out idx_par_ln, out idx_par_isens, out idx_par_loginterp, 
					out idx_par_logminval, out idx_par_tied, out idx_par_source);

                // TABLECODE, FIELDCODE and the other optional parameter fields are looked up but
                // not checked, because the worker does not receive them.
                if (idx_par_paramid == -1 || idx_par_parnam == -1 || idx_par_partype == -1 || idx_par_parval == -1)
                {
                    message.AddError(2, "Could not find Params table fields.");
                    return;
                }

                int idx_pin_parinstid, idx_pin_instname, idx_pin_paramid;
                SharedFeatures.GetParInstancesFieldIdx(apLayers, in_parinstances_table, 
					out idx_pin_parinstid, out idx_pin_instname, out idx_pin_paramid);
                // The INSTNAME index is left unchecked because it is not passed to the worker.
                if (idx_pin_parinstid == -1 || idx_pin_paramid == -1)
                {
                    message.AddError(2, "Could not find ParInstances table fields.");
                    return;
                }

                int idx_clu_clusterid, idx_clu_parinstid, idx_clu_layer, idx_clu_zoneid, idx_clu_multid; 

                SharedFeatures.GetClustersFieldIdx(apLayers, in_clusters_table, 
					out idx_clu_clusterid, out idx_clu_parinstid, out idx_clu_layer, out idx_clu_zoneid, out idx_clu_multid); 
                // LAYER's index is left unchecked for the same reason: the worker does not receive
                // it.
                if (idx_clu_clusterid == -1 || idx_clu_parinstid == -1 || idx_clu_zoneid == -1 || idx_clu_multid == -1)
                {
                    message.AddError(2, "Could not find Clusters table fields.");
                    return;
                }

                int idx_iz_clusterid, idx_iz_iz;
                SharedFeatures.GetIZFieldIdx(apLayers, in_iz_table, 
					out idx_iz_clusterid, out idx_iz_iz);
                if (idx_iz_clusterid == -1 || idx_iz_iz == -1)
                {
                    message.AddError(2, "Could not find IZ table fields.");
                    return;
                }

                int idx_znm_zoneid, idx_znm_zonename, idx_znm_arraymult;
                SharedFeatures.GetZoneNamesFieldIdx(apLayers, in_zonenames_table, 
					out idx_znm_zoneid, out idx_znm_zonename, out idx_znm_arraymult);
                // ARRAYMULT is optional in both ZoneNames and MultNames and is not passed on, so
                // only the id and name indexes are required in each.
                if (idx_znm_zoneid == -1 || idx_znm_zonename == -1)
                {
                    message.AddError(2, "Could not find ZoneNames table fields.");
                    return;
                }

                int idx_mnm_multid, idx_mnm_multname, idx_mnm_arraymult, idx_mnm_function;
                SharedFeatures.GetMultNamesFieldIdx(apLayers, in_multnames_table, 
					out idx_mnm_multid, out idx_mnm_multname, out idx_mnm_arraymult, out idx_mnm_function);
                if (idx_mnm_multid == -1 || idx_mnm_multname == -1)
                {
                    message.AddError(2, "Could not find MultNames table fields.");
                    return;
                }

                // Hand every table and resolved field index to the native worker. The argument
                // order must match the extern declaration exactly, because the worker reads
                // arguments by position. Swapping two int indexes would still compile but would
                // make the worker read the wrong columns. The message and trackcancel objects are
                // passed so the worker can report its own errors and respond to cancellation.
                if (!fnExportPackageEVTParams(outFilename, szComments, nevtop, ievtcb, nrow, ncol, nlay,  
					in_evtarrays_table, idx_eva_ij, idx_eva_spid, idx_eva_surf, idx_eva_evtr, 
					idx_eva_expd, idx_eva_ievt, in_evtarraymult_table, idx_evm_spid, idx_evm_am_surf, idx_evm_am_evtr, 
					idx_evm_am_expd, idx_evm_am_ievt, in_stressperiods_table, idx_spd_spid, idx_spd_evt_insurf, idx_spd_evt_inevtr, 
					idx_spd_evt_inexdp, idx_spd_evt_inievt, in_params_table, idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval, 
					in_parinstances_table, idx_pin_parinstid, idx_pin_paramid, in_clusters_table, idx_clu_clusterid, idx_clu_parinstid,
					idx_clu_zoneid, idx_clu_multid, in_multnames_table, idx_mnm_multid, idx_mnm_multname, in_zonenames_table,
					idx_znm_zoneid, idx_znm_zonename, in_iz_table, idx_iz_clusterid, idx_iz_iz, message, trackcancel))

				{
					// The worker reports its own errors through message, and this line adds a
					// general error as well, so a false return always produces at least one error.
					// Returning here also skips the configuration save.
					message.AddError(2, "Could not write Evapotranspiration file.");
					return;
				}
                // The configuration node is written back to the document only after the file has
                // been written. A failed or cancelled export returns before this line and leaves
                // the file unchanged.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
			}
			catch (Exception e)
			{
				// Any exception during execution is turned into a tool error instead of escaping
				// to the geoprocessing framework.
				message.AddError(2, e.Message);
			}
		}

       
		/// <summary>
		/// FullName comes from AHFunctionFactory rather than being built here. The string passed is
		/// the same one Name returns.
		/// </summary>
		public IName FullName
		{
			get { 
				// The name is built through the function factory, so the string must match the
				// name that factory registers.
				IGPFunctionFactory fac = new AHFunctionFactory();
				return (IName)fac.GetFunctionName("ExportPackageEVTParameters");  
			}
		}

		/// <summary>
		/// No custom renderer is supplied for any parameter, so the framework uses its default
		/// display for each one.
		/// </summary>
		public object GetRenderer(IGPParameter pParam)
		{
			return null;
		}

		/// <summary>
		/// HelpContext and HelpFile return the values the fields were given at construction.
		/// Nothing in the class changes them.
		/// </summary>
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
			// The tool reports itself as licensed with no check.
			return true;
		}

		public string MetadataFile
		{
			get { return m_metadatafile; }
		}

		/// <summary>
		/// Name is the tool's identity string. The same string appears in FullName's factory
		/// lookup, at the end of the ProgId, and in the metadata file name.
		/// </summary>
		public string Name
		{
			get { return "ExportPackageEVTParameters"; }
		}

		/// <summary>
		/// Each read reloads the configuration into the shared fields and rebuilds all fourteen
		/// parameters. Later Validate and Execute calls therefore use the document and project
		/// named by the environment at the time of the latest read.
		/// </summary>
		public IArray ParameterInfo
		{
			get {

            try
            {
                // Document and project names come from geoprocessing environment values.
                m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
  
                // Without an ahgwdocument environment value, the default configuration file is
                // used. A missing project name becomes empty.
                if (m_ahdName == null || m_ahdName.Length == 0)
                    m_ahdName = GWConfig.GWConfig.GWXMlFile();
                if (m_ahProjName == null || m_ahProjName.Length == 0)
                    m_ahProjName = "";
                m_apProgMgr = new ApProgWorkMgrClass();
                // A new work manager is loaded every time ParameterInfo is read. The returned node
                // name is kept for all later layer lookups and for saving in Execute.
                m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);
                  
                // Parameters are added in a fixed order: the twelve input tables at positions 0 to
                // 11, then the output file and the comments. Execute and Validate address them by
                // these positions, and the tag used for each position must match theirs.
                IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();
                IGPParameterEdit parameter;

                string apDataSourceString = "";
                ApLayer apLayer;

                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTVARS", ref apDataSourceString);
                // If any configured layer is missing, the tool exposes no parameters at all (null)
                // instead of a partial list.
                if (apLayer == null)
                    return null;
                // Each input is built from its configured layer, so the default value shown to the
                // user comes from the project configuration.
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_evtvars_table", 
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                // DisplayName and Category only affect the dialog. Execute finds parameters by
                // position, and its error texts use the Name passed to GetGPParameterFromApLayer,
                // such as in_evtvars_table.
                parameter.DisplayName = "Input EVTVars Table";
                parameter.Category = "Evapotranspiration Package (EVT)";
                parameters.Add(parameter);

                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYS", ref apDataSourceString);
                if (apLayer == null)
                    return null;
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_evtarrays_table",  
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                parameter.DisplayName = "Input EVTArrays Table";
                parameter.Category = "Evapotranspiration Package (EVT)";
                parameters.Add(parameter);

                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYMULT", ref apDataSourceString);
                if (apLayer == null)
                    return null;
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_evtarraymult_table",  
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                parameter.DisplayName = "Input EVTArrayMult Table";
                parameter.Category = "Evapotranspiration Package (EVT)";
                parameters.Add(parameter);

                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref apDataSourceString);
                if (apLayer == null)
                    return null;
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_cbflags_table",  
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                parameter.DisplayName = "Input CBFlags Table";
                // CBFlags is grouped under Output Control rather than the EVT category. Grouping
                // does not change its position, which stays 3.
                parameter.Category = "Output Control";
                parameters.Add(parameter);

                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref apDataSourceString);
                if (apLayer == null)
                    return null;
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_stressperiods_table",  
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                parameter.DisplayName = "Input StressPeriods Table";
                // StressPeriods and DISVars share the Discretization category. Their positions, 4
                // and 5, are unaffected by the grouping.
                parameter.Category = "Discretization (DIS)";
                parameters.Add(parameter);

                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref apDataSourceString);
                if (apLayer == null)
                    return null;
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_disvars_table",  
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                parameter.DisplayName = "Input DISVars Table";
                parameter.Category = "Discretization (DIS)";
                parameters.Add(parameter);

                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref apDataSourceString);
                if (apLayer == null)
                    return null;
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_params_table",  
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                parameter.DisplayName = "Input Params Table";
                // Params, ParInstances, Clusters, IZ, ZoneNames and MultNames, the last six
                // inputs, all share the Parameters category.
                parameter.Category = "Parameters";
                parameters.Add(parameter);

                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARINSTANCES", ref apDataSourceString);
                if (apLayer == null)
                    return null;
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_parinstances_table",  
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                parameter.DisplayName = "Input ParInstances Table";
                parameter.Category = "Parameters";
                parameters.Add(parameter);

                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CLUSTERS", ref apDataSourceString);
                if (apLayer == null)
                    return null;
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_clusters_table",  
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                parameter.DisplayName = "Input Clusters Table";
                parameter.Category = "Parameters";
                parameters.Add(parameter);
 
                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "IZ", ref apDataSourceString);
                if (apLayer == null)
                    return null;
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_iz_table",  
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                parameter.DisplayName = "Input IZ Table";
                parameter.Category = "Parameters";
                parameters.Add(parameter);

                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref apDataSourceString);
                if (apLayer == null)
                    return null;
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_zonenames_table",  
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                parameter.DisplayName = "Input ZoneNames Table";
                parameter.Category = "Parameters";
                parameters.Add(parameter);

                apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref apDataSourceString);
                if (apLayer == null)
                    return null;
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_multnames_table",  
                    esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                parameter.DisplayName = "Input MultNames Table";
                parameter.Category = "Parameters";
                parameters.Add(parameter);

                  
                // The output file parameter must stay at position 12 and the comments at position
                // 13, because Execute reads them by those indexes.
                parameter = new GPParameterClass();
                // A DEFileType with a DEFile value makes this a file-path parameter. Its text
                // becomes outFilename in Execute.
                parameter.DataType = new DEFileTypeClass(); 
                parameter.Value = new DEFileClass();
                // Output direction tells the framework that the tool produces this file, rather
                // than reading an existing one.
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                parameter.DisplayName = "Output Evapotranspiration Package file";
                parameter.Name = "out_evtpackage_file";
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameters.Add(parameter);

                // The value table type describes the column layout for the dialog, and the value
                // table holds the rows. Both are given the same string data type, so entered rows
                // match the declared Comments column.
                IGPValueTableType gpValueTableType = new GPValueTableTypeClass();
                IGPValueTable gpValueTable = new GPValueTableClass();
                IGPDataType cbStringType = new GPStringTypeClass();

                // Comments are a one-column string value table. The 100 is passed as the column's
                // width.
                gpValueTableType.AddDataType(cbStringType, "Comments", 100, null);
                gpValueTable.AddDataType(cbStringType);      

                parameter = new GPParameterClass();
                parameter.DataType = gpValueTableType as IGPDataType;
                parameter.Value = gpValueTable as IGPValue;
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                parameter.DisplayName = "Comments";
                parameter.Name = "comments";
                // Comments are optional, so an empty value table is valid.
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                parameter.Category = "Comments";
                parameters.Add(parameter);
               
                // This line is reached only when all twelve configured layers were found.
                // Otherwise the property has already returned null.
                return parameters;

            }
            catch(Exception)
            {
                // Any failure while building parameters yields null, the same result as a missing
                // layer.
                return null;
            }
	
			}
		}

		/// <summary>
		/// The framework calls Validate to check parameter values and uses the returned messages to
		/// show problems per parameter. It shares the defaulting steps and tag-to-position pairs
		/// with Execute, so a change in one must be made in the other.
		/// </summary>
		public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
		{
            try
            {
                // Parameter definitions are built once, on the first validation, and reused by
                // Execute's InternalValidate calls. Execute therefore depends on Validate having
                // run first.
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;

                // Unlike Execute, this pass passes through updateValues and asks for full
                // validation (true). The same defaulting from configuration follows, so the dialog
                // shows the configured tables in place of missing inputs.
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                IGPParameter param;
                IGPValue gpValue;
                ApFramework9.ApLayer apLayer;
                IGPValue gpValueFromApLayer;
                bool updated = false;
                // As in Execute, this string is passed by ref to each GetApLayer call and carries
                // the previous lookup's value into the next one.
                string apDataSourceString = "";

                // Only the first twelve messages are inspected, so errors on the output file or
                // the comments are returned as InternalValidate reported them.
                IGPMessage message0 = gpMessages.GetMessage(0);

                if (message0.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(0);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTVARS", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message1 = gpMessages.GetMessage(1);

                if (message1.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(1);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYS", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message2 = gpMessages.GetMessage(2);

                if (message2.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(2);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "EVTARRAYMULT", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message3 = gpMessages.GetMessage(3);

                if (message3.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(3);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    // The mixed-case CBFlags tag is repeated here exactly as in Execute and
                    // ParameterInfo.
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message4 = gpMessages.GetMessage(4);

                if (message4.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(4);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message5 = gpMessages.GetMessage(5);

                if (message5.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(5);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message6 = gpMessages.GetMessage(6);

                if (message6.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(6);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                } 

                IGPMessage message7 = gpMessages.GetMessage(7);

                if (message7.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(7);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARINSTANCES", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message8 = gpMessages.GetMessage(8);

                if (message8.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(8);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CLUSTERS", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message9 = gpMessages.GetMessage(9);

                if (message9.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(9);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "IZ", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message10 = gpMessages.GetMessage(10);

                if (message10.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(10);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                IGPMessage message11 = gpMessages.GetMessage(11);

                if (message11.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(11);
                    gpValue = m_GPUtilities.UnpackGPValue(param);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref apDataSourceString);
                    gpValueFromApLayer = ApConfigGP.GPValueFromApLayer(apDataSourceString, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpValueFromApLayer, param);
                    updated = true;
                }

                // Validate again after defaulting so the returned messages describe the
                // substituted values, not the original empty ones.
                if (updated)
					gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                esriGPMessageSeverity max = gpMessages.MaxSeverity;

                // The messages returned come from the second validation when any input was
                // replaced, and from the first otherwise.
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
}
