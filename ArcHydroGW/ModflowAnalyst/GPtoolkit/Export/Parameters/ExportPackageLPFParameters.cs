using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Collections;

using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.DataSourcesFile;

using ArcHydroGW.Utilities;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Parameters
{
  /// <summary>
  /// The Guid and ProgId attributes give the class a fixed COM identity for registration, and
  /// ClassInterfaceType.None generates no class interface, so COM clients reach the object only
  /// through the interfaces it implements, here IGPFunction.
  /// </summary>
  [Guid("db7a1091-4a86-4595-8304-0a9ecc7749d2")]
	[ClassInterface(ClassInterfaceType.None)]
  [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Parameters.ExportPackageLPFParameters")]
	public class ExportPackageLPFParameters : IGPFunction
	{
		#region Private Members

		/// <summary>
		/// Cached parameter list, null until Validate first assigns it from ParameterInfo. Execute
		/// passes it to InternalValidate as the reference definitions against which the supplied
		/// values are checked, so Execute relies on Validate having stored a non-null list
		/// beforehand.
		/// </summary>
		private IArray m_Parameters = null;
		/// <summary>
		/// Geoprocessing utility object created once in the constructor; every InternalValidate,
		/// UnpackGPValue and PackGPValue call in Execute and Validate goes through this one
		/// instance.
		/// </summary>
		private IGPUtilities m_GPUtilities = null;
		/// <summary>
		/// Used only inside ParameterInfo, to read the ahgwdocument and ahgwprojectname environment
		/// values that decide which configuration is loaded.
		/// </summary>
		private Geoprocessor m_gp = null;
		/// <summary>
		/// Path of the configuration document. ParameterInfo sets it and passes it by reference to
		/// LoadXml, and Execute passes it by reference again to SaveNode2File after a successful
		/// export, so both calls work on the same document.
		/// </summary>
		private string m_ahdName = null;
		/// <summary>
		/// Project name given to every GetApLayer lookup; ParameterInfo turns a missing environment
		/// value into an empty string, so after that property has run it is not null.
		/// </summary>
		private string m_ahProjName = null;
		/// <summary>
		/// Configuration manager, null until ParameterInfo creates and loads it. Every GetApLayer
		/// and GetApLayersByGPValueCollection call takes it by reference, and Execute saves through
		/// its pXMLMgr, so ParameterInfo must have created it before Validate or Execute use it.
		/// </summary>
		private ApFramework9.ApProgWorkMgr m_apProgMgr = null;
		/// <summary>
		/// Node name returned by LoadXml; it selects the configuration section for all table
		/// lookups and is the node written back by SaveNode2File at the end of Execute.
		/// </summary>
		private string m_configNodeName = null;
		/// <summary>
		/// The metadata file name, help context number and help file name are fixed here and
		/// returned unchanged by the MetadataFile, HelpContext and HelpFile properties.
		/// </summary>
		private string m_metadatafile = "ExportPackageLPFParameters.xml";
		private int m_HelpContextID = 7350030;
		private string m_szHelpFile = "ArcHydroGW.chm";

		/// <summary>
		/// Static forwarder to AHGW_Worker.Worker.fnExportPackageLPFParams with the same arguments
		/// in the same order. Each Object argument carries a table or the cancel and message
		/// objects, and each idx_ argument after a table is a column position within that table, as
		/// found by the SharedFeatures helpers in Execute. Arguments are matched purely by position
		/// and most are Int32, so a reordered index or swapped table still compiles and runs.
		/// Execute treats a false return as a failed write.
		/// </summary>
		static bool fnExportPackageLPFParams(
				String szFilename,
				String szComments,
				Int32 numi,
				Int32 numj,
				Int32 numk,
				Int32 nILPFCB,
				Double dHDRY,
				[MarshalAs(UnmanagedType.IUnknown)] Object a_DISLayers,
				Int32 idx_dsl_layers,
				Int32 idx_dsl_laycbd,
				[MarshalAs(UnmanagedType.IUnknown)] Object a_StressPeriods,
				Int32 idx_spd_ssortr,
				[MarshalAs(UnmanagedType.IUnknown)] Object a_LPFLayers,
				Int32 idx_lpl_layer,
				Int32 idx_lpl_laytyp,
				Int32 idx_lpl_layavg,
				Int32 idx_lpl_chani,
				Int32 idx_lpl_layvka,
				Int32 idx_lpl_laywet,
				Int32 idx_lpl_am_hk,
				Int32 idx_lpl_am_hani,
				Int32 idx_lpl_am_vka,
				Int32 idx_lpl_am_ss,
				Int32 idx_lpl_am_sy,
				Int32 idx_lpl_am_wetdry,
				Int32 idx_lpl_am_vkcb,
        [MarshalAs(UnmanagedType.IUnknown)] Object a_LPFProperties,
				Int32 idx_lpp_ijk,
				Int32 idx_lpp_hk,
				Int32 idx_lpp_hani,
				Int32 idx_lpp_vka,
				Int32 idx_lpp_ss,
				Int32 idx_lpp_sy,
				Int32 idx_lpp_wetdry,
				Int32 idx_lpp_vkcb,
        [MarshalAs(UnmanagedType.IUnknown)] Object a_LPFVars,
        Int32 idx_lpv_wetfct,
        Int32 idx_lpv_iwetit,
        Int32 idx_lpv_ihdwet,
        [MarshalAs(UnmanagedType.IUnknown)] Object a_Params,
				Int32 idx_par_paramid,
				Int32 idx_par_parnam,
				Int32 idx_par_partype,
				Int32 idx_par_parval,
        [MarshalAs(UnmanagedType.IUnknown)] Object a_ParInstances,
				Int32 idx_pin_parinstid,
				Int32 idx_pin_paramid,
        [MarshalAs(UnmanagedType.IUnknown)] Object a_Clusters,
				Int32 idx_clu_clusterid,
				Int32 idx_clu_parinstid,
				Int32 idx_clu_zoneid,
				Int32 idx_clu_multid,
				Int32 idx_clu_layer,
        [MarshalAs(UnmanagedType.IUnknown)] Object a_MultNames,
				Int32 idx_mnm_multid,
				Int32 idx_mnm_multname,
        [MarshalAs(UnmanagedType.IUnknown)] Object a_ZoneNames,
				Int32 idx_znm_zoneid,
				Int32 idx_znm_zonename,
        [MarshalAs(UnmanagedType.IUnknown)] Object a_IZ,
				Int32 idx_iz_clusterid,
				Int32 idx_iz_iz,
        [MarshalAs(UnmanagedType.IUnknown)] Object a_TrackCancel,
				[MarshalAs(UnmanagedType.IUnknown)] Object a_Message
				) =>
		    AHGW_Worker.Worker.fnExportPackageLPFParams(szFilename, szComments, numi, numj, numk, nILPFCB, dHDRY, a_DISLayers, idx_dsl_layers, idx_dsl_laycbd, a_StressPeriods, idx_spd_ssortr, a_LPFLayers, idx_lpl_layer, idx_lpl_laytyp, idx_lpl_layavg, idx_lpl_chani, idx_lpl_layvka, idx_lpl_laywet, idx_lpl_am_hk, idx_lpl_am_hani, idx_lpl_am_vka, idx_lpl_am_ss, idx_lpl_am_sy, idx_lpl_am_wetdry, idx_lpl_am_vkcb, a_LPFProperties, idx_lpp_ijk, idx_lpp_hk, idx_lpp_hani, idx_lpp_vka, idx_lpp_ss, idx_lpp_sy, idx_lpp_wetdry, idx_lpp_vkcb, a_LPFVars, idx_lpv_wetfct, idx_lpv_iwetit, idx_lpv_ihdwet, a_Params, idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval, a_ParInstances, idx_pin_parinstid, idx_pin_paramid, a_Clusters, idx_clu_clusterid, idx_clu_parinstid, idx_clu_zoneid, idx_clu_multid, idx_clu_layer, a_MultNames, idx_mnm_multid, idx_mnm_multname, a_ZoneNames, idx_znm_zoneid, idx_znm_zonename, a_IZ, idx_iz_clusterid, idx_iz_iz, a_TrackCancel, a_Message);
		#endregion Private Members

		#region Constructor

    /// <summary>
    /// Creates only the geoprocessing helpers; the configuration fields stay null here and are
    /// filled when ParameterInfo is read, either directly or through Validate.
    /// </summary>
    public ExportPackageLPFParameters()
		{
			m_GPUtilities = new GPUtilitiesClass();
			m_gp = new Geoprocessor();

		} // ExportPackageLPFParameters
		
		#endregion Constructor

		#region IGPFunction Members

		/// <summary>
		/// Returning null names no custom dialog class for the tool.
		/// </summary>
		public UID DialogCLSID
		{
			get	{					
				return null;
			} // DialogCLSID
		}

		/// <summary>
		/// Label shown to the user; Name and FullName use the separate identifier
		/// ExportPackageLPFParameters instead.
		/// </summary>
		public string DisplayName
		{
			get	{							
        return "Export Package LPF with Parameters";
			} // DisplayName
		}

    /*************************************************************
     Execute:
     1. Fills in and checks the input tables
     2. Checks that the required fields exist
     3. Makes calls to AHGW_Worker.dll ==> fnExportPackageLPFParams
    **************************************************************/
    public void Execute(IArray paramvalues, ITrackCancel trackcancel,
                        IGPEnvironmentManager envMgr, IGPMessages message)
    {
      // Each failure path inside the try adds an error and returns early, so the configuration
      // save at the end runs only when every check and the worker write have succeeded.
      try
      {
        // Validate tables
        IGPMessages LPFValmsg = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
        // retVal does double duty: first it records whether any table reference was filled in from
        // configuration, then it is reset and reused to record whether any table is still invalid.
        bool retVal = false;

        // Any error at all, even one only on the output file or comments parameter, sets retVal
        // here, which forces the second InternalValidate below even when none of tables 0 to 12 is
        // substituted. For example, an error only on parameter 13 with all thirteen tables valid
        // still leads to one extra validation pass.
        if (LPFValmsg.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
          retVal = true;

        // LPFVars
        IGPMessage messagei = LPFValmsg.GetMessage(0);
        // Message i from InternalValidate corresponds to parameter i, so the message index and the
        // get_Element index in each block must stay in step with the order ParameterInfo adds
        // parameters.
        if (messagei.IsError())
        {
          // A table reported as in error is replaced with the table registered under the matching
          // tag in the project configuration; only parameters 0 to 12 are handled this way, the
          // output file and comments are left alone.
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(0);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          // Passed by reference to GetApLayer and then to GPValueFromApLayer, so whatever
          // GetApLayer leaves in it is the table name used to build the replacement value.
          string tableName = "";

          // The tag passed here must match the tag used in ParameterInfo and in the layer assembly
          // below, including the mixed case of "CBFlags".
          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFVARS", ref tableName);
          // The replacement is built as an input-direction value from the configured layer and
          // that table name; it takes the place of whatever the user entered rather than being
          // combined with it.
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          // Packing writes the new value into the parameter object held in paramvalues, so the
          // later InternalValidate and GetParamTableAndGPValue calls both read the substituted
          // table.
          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // LPFLayers
        messagei = LPFValmsg.GetMessage(1);
        // Parameter 1 with tag LPFLAYERS; the same substitution as for parameter 0.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(1);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFLAYERS", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // LPFProperties
        messagei = LPFValmsg.GetMessage(2);
        // Parameter 2 with tag LPFPROPERTIES.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(2);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFPROPERTIES", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // CBFlags
        messagei = LPFValmsg.GetMessage(3);
        // Parameter 3 with tag CBFlags, the only tag written in mixed case; GetApLayer receives it
        // exactly as written.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(3);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // DISVars
        messagei = LPFValmsg.GetMessage(4);
        // Parameter 4 with tag DISVARS, the table from which the grid dimensions are read later.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(4);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // DISLayers
        messagei = LPFValmsg.GetMessage(5);
        // Parameter 5 with tag DISLAYERS.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(5);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // StressPeriods
        messagei = LPFValmsg.GetMessage(6);
        // Parameter 6 with tag STRESSPERIODS.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(6);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // Params
        messagei = LPFValmsg.GetMessage(7);
        // Parameter 7 with tag PARAMS.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(7);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // ParInstances
        messagei = LPFValmsg.GetMessage(8);
        // Parameter 8 with tag PARINSTANCES.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(8);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARINSTANCES", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // Clusters
        messagei = LPFValmsg.GetMessage(9);
        // Parameter 9 with tag CLUSTERS.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(9);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CLUSTERS", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // IZ
        messagei = LPFValmsg.GetMessage(10);
        // Parameter 10 with tag IZ.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(10);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "IZ", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // ZoneNames
        messagei = LPFValmsg.GetMessage(11);
        // Parameter 11 with tag ZONENAMES.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(11);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal = true;
        }

        // MultNames
        messagei = LPFValmsg.GetMessage(12);
        // Parameter 12 with tag MULTNAMES, the last of the thirteen table blocks.
        if (messagei.IsError())
        {
          IGPParameter gpParameter = (IGPParameter)paramvalues.get_Element(12);
          IGPValue gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          ApFramework9.ApLayer prjLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref tableName);
          IGPValue gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, prjLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);
          retVal =   true;
        }

        // Validation is rerun only if something was filled in, so the second pass sees the
        // substituted tables instead of the original errors.
        if (retVal == true)
        {
          // The second pass uses the same flags as the first, both booleans false, and its
          // messages replace the first set entirely; every error check below reads only this
          // result.
          LPFValmsg = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
        }

        // From here retVal means a table is still invalid after the fill-in attempt; all such
        // tables are reported before returning so the user sees every problem at once.
        retVal = false;
        // Each check below pairs a message index with the parameter name shown to the user; the
        // names follow the order of ParameterInfo, so message 0 reports the LPFVars table and
        // message 12 the MultNames table.
        messagei = LPFValmsg.GetMessage(0);
        if (messagei.IsError())
        {
          // Errors use code 2 throughout Execute; a run with several bad tables collects one such
          // error per table before the single return that follows the checks.
          message.AddError(2, "in_lpfvars_table not defined properly");
          retVal = true;
        }

        messagei = LPFValmsg.GetMessage(1);
        if (messagei.IsError())
        {
          message.AddError(2, "in_lpflayers_table not defined properly");
          retVal = true;
        }

        messagei = LPFValmsg.GetMessage(2);
        if (messagei.IsError())
        {
          message.AddError(2, "in_lpfproperties_table not defined properly");
          retVal = true;
        }

        messagei = LPFValmsg.GetMessage(3);
        if (messagei.IsError())
        {
          message.AddError(2, "in_cbflags_table not defined properly");
          retVal = true;
        }

        messagei = LPFValmsg.GetMessage(4);
        if (messagei.IsError())
        {
          message.AddError(2, "in_disavrs_table not defined properly");
          retVal = true;
        }

        messagei = LPFValmsg.GetMessage(5);
        if (messagei.IsError())
        {
          message.AddError(2, "in_dislayers_table not defined properly");
          retVal = true;
        }

        messagei = LPFValmsg.GetMessage(6);
        if (messagei.IsError())
        {
          message.AddError(2, "in_stressperiods_table not defined properly");
          retVal = true;
        }

        messagei = LPFValmsg.GetMessage(7);
        if (messagei.IsError())
        {
          message.AddError(2, "in_params_table not defined properly");
          retVal = true;
        }

        messagei = LPFValmsg.GetMessage(8);
        if (messagei.IsError())
        {
          message.AddError(2, "in_parinstances_table not defined properly");
          retVal = true;
        }

        messagei = LPFValmsg.GetMessage(9);
        if (messagei.IsError())
        {
          message.AddError(2, "in_clusters_table not defined properly");
          retVal = true;
        }

        messagei = LPFValmsg.GetMessage(10);
        if (messagei.IsError())
        {
          message.AddError(2, "in_iz_table not defined properly");
          retVal = true;
        }

        messagei = LPFValmsg.GetMessage(11);
        if (messagei.IsError())
        {
          message.AddError(2, "in_zonenames_table not defined properly");
          retVal = true;
        }

        // Message 12 is the last one checked here; these checks look only at positions 0 to 12, so
        // messages for the output file and comments parameters do not stop the run at this point.
        messagei = LPFValmsg.GetMessage(12);
        if (messagei.IsError())
        {
          message.AddError(2, "in_multnames_table not defined properly");
          retVal = true;
        }

        // Stopping here keeps the field lookups and the worker from running against a table that
        // failed validation.
        if (retVal == true)
          return;

        #region Assemble metadata to pass to worker.dll

        // Indices 0 to 12 follow the order of ParameterInfo: LPFVars, LPFLayers, LPFProperties,
        // CBFlags, DISVars, DISLayers, StressPeriods, Params, ParInstances, Clusters, IZ,
        // ZoneNames, MultNames.
        ITable LPFVars = GPUtils.GetParamTableAndGPValue(paramvalues, 0, out IGPValue gpValuePar1);
        // GetParamTableAndGPValue returns the table for the given parameter position and hands
        // back its GP value through the out argument; the tables go to the field-index helpers and
        // the worker, while the GP values are registered in aLayerProperties under the matching
        // tag.
        ITable LPFLayers = GPUtils.GetParamTableAndGPValue(paramvalues, 1, out IGPValue gpValuePar2);
        ITable LPFProperties = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out IGPValue gpValuePar3);
        ITable CBFlags = GPUtils.GetParamTableAndGPValue(paramvalues, 3, out IGPValue gpValuePar4);
        ITable DISVars = GPUtils.GetParamTableAndGPValue(paramvalues, 4, out IGPValue gpValuePar5);
        ITable DISLayers = GPUtils.GetParamTableAndGPValue(paramvalues, 5, out IGPValue gpValuePar6);
        ITable Stressperiods = GPUtils.GetParamTableAndGPValue(paramvalues, 6, out IGPValue gpValuePar7);
        ITable Params = GPUtils.GetParamTableAndGPValue(paramvalues, 7, out IGPValue gpValuePar8);
        ITable ParInstances = GPUtils.GetParamTableAndGPValue(paramvalues, 8, out IGPValue gpValuePar9);
        ITable Clusters = GPUtils.GetParamTableAndGPValue(paramvalues, 9, out IGPValue gpValuePar10);
        ITable IZ = GPUtils.GetParamTableAndGPValue(paramvalues, 10, out IGPValue gpValuePar11);
        ITable ZoneNames = GPUtils.GetParamTableAndGPValue(paramvalues, 11, out IGPValue gpValuePar12);
        // The out values gpValuePar1 to gpValuePar13 belong to parameter positions 0 to 12, one
        // higher than the position, which matters when each is paired with its tag below:
        // gpValuePar1 goes with LPFVARS, gpValuePar13 with MULTNAMES.
        ITable MultNames = GPUtils.GetParamTableAndGPValue(paramvalues, 12, out IGPValue gpValuePar13);

        // Parameter 13 is the output file path and parameter 14 the optional comments; both
        // positions depend on these two being added last in ParameterInfo.
        IGPParameter gpParameterOut = (IGPParameter)paramvalues.get_Element(13);
        // Parameter 13 is unpacked with UnpackGPValue, whereas the comments parameter is read
        // straight from its Value; the text of this unpacked value is the path that is deleted and
        // then written by the worker.
        IGPValue gpValueOut = m_GPUtilities.UnpackGPValue(gpParameterOut);
        string sString = gpValueOut.GetAsText();

        IGPParameter gpParameterOut2 = (IGPParameter)paramvalues.get_Element(14);
        // The comments value table is converted to one string with GetAsText and passed unchanged
        // to the worker as szComments.
        string sString2 = gpParameterOut2.Value.GetAsText();

        // aLayerProperties maps each layer tag to the GP value the user supplied, and aLayers
        // holds the field requirements under the same tag. The two collections are matched by tag,
        // so each tag must be added to both exactly once; a second Add with the same key throws
        // from Hashtable.
        Hashtable aLayerProperties = new Hashtable();
        // ApLayers collects the field requirements declared below; it is first the input to the
        // configuration lookup and then the first argument of every SharedFeatures field-index
        // helper.
        ApFramework9.ApLayers aLayers = new ApFramework9.ApLayers();
        #endregion Assemble metadata to pass to worker.dll

        #region Assemble LPFVars GP Value
        // These locals are reused by every table block; each block assigns a new ApLayerClass, so
        // layers already added to aLayers are not altered by later blocks.
        ApFramework9.ApLayer aLayer;
        ApFramework9.ApFields aLayerFields;
        ApFramework9.ApField aLayerField;
        string addFieldKey = "";

        // Each layer block follows the same pattern: a tagged layer marked for input, its required
        // fields, then registration in both collections under the layer tag.
        aLayer = new ApFramework9.ApLayerClass();
        // This tag must equal the one used for parameter 0 in ParameterInfo and in the fill-in
        // code, because both the configuration lookup and aLayerProperties are keyed by it.
        aLayer.TagName = "LPFVARS";
        // ForInput is set on each of the thirteen layers in this method; none is declared for
        // output.
        aLayer.ForInput = true;
        // Fields added through aLayerFields go into this layer's own Fields collection, so the
        // reference is refreshed after each new ApLayerClass, as every block does.
        aLayerFields = aLayer.Fields;

        addFieldKey = "HDRY";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        // apFMERequired means the field must be present; apFMEOptional fields may be missing
        // without the lookup reporting an error.
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        // Each field is keyed by its own tag. Names such as LAYER, PARAMID, CLUSTERID, ZONEID,
        // MULTID and ARRAYMULT recur in more than one layer, each time in a separate layer's
        // collection.
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "WETFCT";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "IWETIT";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "IHDWET";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        // The layer goes into aLayers under its tag and its GP value into aLayerProperties under
        // the same tag; for LPFVARS that value is gpValuePar1, taken from parameter 0.
        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar1);

        #endregion Assemble next GP Value

        #region Assemble LPFLayers GP Value

        // LPFLAYERS pairs with parameter 1 and gpValuePar2.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "LPFLAYERS";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        // All thirteen LPFLayers fields are declared required, matching the thirteen indices that
        // are checked and passed to the worker later.
        addFieldKey = "LAYER";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "LAYTYP";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "LAYAVG";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "CHANI";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "LAYVKA";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "LAYWET";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        // The AM_ fields are required like the flag columns before them; the worker receives their
        // indices as idx_lpl_am_hk through idx_lpl_am_vkcb in this same order.
        addFieldKey = "AM_HK";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "AM_HANI";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "AM_VKA";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "AM_SS";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "AM_SY";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "AM_WETDRY";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "AM_VKCB";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar2);
        #endregion Assemble next GP Value

        #region Assemble LPFProperties GP Value

        // LPFPROPERTIES pairs with parameter 2 and gpValuePar3; all eight of its fields are
        // required.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "LPFPROPERTIES";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        // IJK comes first and is passed to the worker as idx_lpp_ijk ahead of the seven property
        // columns.
        addFieldKey = "IJK";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "HK";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "HANI";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "VKA";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "SS";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "SY";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "WETDRY";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "VKCB";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar3);
        #endregion Assemble next GP Value

        #region Assemble CBFlags GP Value

        // CBFlags pairs with parameter 3 and gpValuePar4; its tag keeps the mixed case used in
        // ParameterInfo and in the fill-in blocks.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "CBFlags";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        // - Includes optional fields
        addFieldKey = "IBCFCB";
        // Seven of the eight budget flag fields are declared optional; only ILPFCB is read by this
        // tool.
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        // - No null allowed
        addFieldKey = "ILPFCB";
        // ILPFCB is required because its value is read with QuerySingleField and passed on as
        // nILPFCB.
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        // - Includes optional fields
        addFieldKey = "IRIVCB";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "IWELCB";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "IDRNCB";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "IGHBCB";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "IRCHCB";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "IEVTCB";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar4);
        #endregion Assemble next GP Value

        #region Assemble DISVars GP Value

        // DISVARS pairs with parameter 4 and gpValuePar5.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "DISVARS";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        // NLAY, NROW and NCOL are required because GetDISVarsValues reads all three and the worker
        // needs them as its grid sizes.
        addFieldKey = "NLAY";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // Yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "NROW";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // Yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "NCOL";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // Yes
        aLayerFields.Add(aLayerField, addFieldKey);

        // - Includes optional fields
        addFieldKey = "ITMUNI";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "LENUNI";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "REFTIME";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar5);
        #endregion Assemble next GP Value

        #region Assemble DISLayers GP Value

        // DISLAYERS pairs with parameter 5 and gpValuePar6; all five of its fields are declared
        // required.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "DISLAYERS";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        addFieldKey = "LAYER";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "LAYCBD";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "AM_TOPELEV";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "AM_BOTMELEV";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "AM_BOTMELEVCBD";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar6);
        #endregion Assemble next GP Value

        #region Assemble StressPeriods GP Value

        // STRESSPERIODS pairs with parameter 6 and gpValuePar7.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "STRESSPERIODS";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        // SPID through SSORTR are declared required, so a table lacking any of these five fails in
        // the configuration lookup, even though only the SSORTR index is checked afterwards.
        addFieldKey = "SPID";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "PERLEN";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "NSTP";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "TSMULT";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "SSORTR";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        // - Includes optional fields
        addFieldKey = "RIV_ITMP";
        // The package-specific columns from here on are optional; GetStressPeriodsFieldIdx returns
        // none of their indices and this tool reads none of them.
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "WEL_ITMP";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "DRN_ITMP";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "GHB_ITMP";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "CHD_ITMP";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "RCH_INRECH";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "RCH_INIRCH";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "EVT_INSURF";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "EVT_INEVTR";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "EVT_INEXDP";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "EVT_INIEVT";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar7);
        #endregion Assemble next GP Value

        #region Assemble Params GP Value

        // PARAMS pairs with parameter 7 and gpValuePar8.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "PARAMS";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        // PARAMID, PARNAM, PARTYPE and PARVAL are the four required Params fields, the same four
        // whose indices are checked and passed to the worker.
        addFieldKey = "PARAMID";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "PARNAM";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "PARTYPE";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        // - Includes optional fields
        addFieldKey = "TABLECODE";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "FIELDCODE";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "PARVAL";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        // B and the estimation columns after it are optional; their indices come back from
        // GetParamsFieldIdx but are not checked or passed on.
        addFieldKey = "B";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "KEYVAL";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "BL";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "BU";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "BSCAL";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "LN";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "ISENS";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "LOGINTERP";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "LOGMINVAL";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "TIED";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "SOURCE";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar8);
        #endregion Assemble next GP Value

        #region Assemble ParInstances GP Value

        // PARINSTANCES pairs with parameter 8 and gpValuePar9.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "PARINSTANCES";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        addFieldKey = "PARINSTID";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        // INSTNAME is optional; its index comes back as idx_pin_instance and is not used
        // afterwards.
        addFieldKey = "INSTNAME";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "PARAMID";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar9);
        #endregion Assemble next GP Value

        #region Assemble Clusters GP Value

        // CLUSTERS pairs with parameter 9 and gpValuePar10.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "CLUSTERS";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        // CLUSTERID and PARINSTID are required here, and both indices are passed to the worker.
        addFieldKey = "CLUSTERID";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "PARINSTID";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        // LAYER is declared optional in the field requirements, yet its index is required below
        // before the worker call, so a Clusters table without it fails at the index check instead
        // of at the lookup.
        addFieldKey = "LAYER";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "ZONEID";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "MULTID";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar10);
        #endregion Assemble next GP Value

        #region Assemble IZ GP Value

        // IZ pairs with parameter 10 and gpValuePar11; both its fields are required and both
        // indices go to the worker.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "IZ";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        addFieldKey = "CLUSTERID";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        // The field tag IZ is the same text as the layer tag; the field key lives in the layer's
        // Fields collection and the layer key in aLayers, so the two are kept apart.
        addFieldKey = "IZ";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar11);
        #endregion Assemble next GP Value

        #region Assemble ZoneNames GP Value

        // ZONENAMES pairs with parameter 11 and gpValuePar12.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "ZONENAMES";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        addFieldKey = "ZONEID";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "ZONENAME";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "ARRAYMULT";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar12);
        #endregion Assemble next GP Value

        #region Assemble MultNames GP Value

        // MULTNAMES pairs with parameter 12 and gpValuePar13, the last entry added to both
        // collections.
        aLayer = new ApFramework9.ApLayerClass();
        aLayer.TagName = "MULTNAMES";
        aLayer.ForInput = true;
        aLayerFields = aLayer.Fields;

        addFieldKey = "MULTID";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "MULTNAME";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMERequired; // yes
        aLayerFields.Add(aLayerField, addFieldKey);

        // ARRAYMULT and FUNCTION are optional; their indices later come back as idx_mnm_arraytype
        // and idx_mnm_function.
        addFieldKey = "ARRAYMULT";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = "FUNCTION";
        aLayerField = new ApFramework9.ApFieldClass();
        aLayerField.TagName = addFieldKey;
        aLayerField.MustExist = (short)ApFramework9.ApFieldMustExist.apFMEOptional; // yes or null
        aLayerFields.Add(aLayerField, addFieldKey);

        addFieldKey = aLayer.TagName;
        aLayers.Add(aLayer, addFieldKey);
        aLayerProperties.Add(aLayer.TagName, gpValuePar13);
        #endregion Assemble next GP Value

        #region Check that everything is there

        // Starts with no text, so any text present after the lookup has been placed there by the
        // lookup itself.
        string tempErrorInfo = "";
        // This resolves each declared layer against the project configuration and the supplied GP
        // values. Any field marked apFMERequired that cannot be matched is reported through
        // tempErrorInfo, which is checked right after.
        ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName,
                                                                         m_ahProjName, aLayers, aLayerProperties, ref tempErrorInfo);

        // A non-empty error string is the only failure signal from the lookup, so the tool stops
        // before touching the output file.
        if (tempErrorInfo.Length > 0)
        {
          // The lookup's text is added as it stands in one error message, and nothing after this
          // runs, so the old output file is left in place.
          message.AddError(2, tempErrorInfo);
          return;
        }
        #endregion Check that everything is there

        #region Delete Existing Output File
        // The old output file is deleted before the worker runs; if deletion fails the tool stops
        // so it never writes alongside or appends to a stale file.
        if (!ExportUtils.DeleteExistingTextFile(envMgr, sString, message) == true)
        {
          // Reached when the delete helper returns false: the ! applies before == true, so the
          // condition is just the negated result. No message is added here; the helper is given
          // the message object itself.
          return;
        }
        #endregion Delete Existing Output File

        #region Extracting data from tables to pass to DLL

        #region LAYERGROUP TABLE
        // Each Get...FieldIdx call returns -1 for any field it cannot find; every index the worker
        // depends on is checked against -1 before use.
        SharedFeatures.GetDISLayersFieldIdx(aLayers, DISLayers, out int idx_dsl_layers,
                                         out int idx_dsl_laycbd,
                                         out int idx_dsl_am_topelev,
                                         out int idx_dsl_am_botmelev,
                                         out int idx_dsl_am_botmelevcbd);

        // The elevation indices are checked although only the layer and LAYCBD indices reach the
        // worker, so the DISLayers table must still carry all five fields.
        if ((idx_dsl_layers == -1) || (idx_dsl_laycbd == -1) || (idx_dsl_am_topelev == -1) ||
            (idx_dsl_am_botmelev == -1) || (idx_dsl_am_botmelevcbd == -1))
        { message.AddError(2, "Could not find DISLayers table fields."); return; }


        #endregion LAYERGROUP TABLE

        #region LPFLayers Table
        // All thirteen LPFLayers indices are returned in the order the fields were declared and
        // reach the worker in that order.
        SharedFeatures.GetLPFLayersFieldIdx(aLayers, LPFLayers, out int idx_lpl_layer,
                                         out int idx_lpl_laytyp,
                                         out int idx_lpl_layavg,
                                         out int idx_lpl_chani,
                                         out int idx_lpl_layvka,
                                         out int idx_lpl_laywet,
                                         out int idx_lpl_am_hk,
                                         out int idx_lpl_am_hani,
                                         out int idx_lpl_am_vka,
                                         out int idx_lpl_am_ss,
                                         out int idx_lpl_am_sy,
                                         out int idx_lpl_am_wetdry,
                                         out int idx_lpl_am_vkcb);

        if ((idx_lpl_layer == -1) || (idx_lpl_laytyp == -1) || (idx_lpl_layavg == -1) ||
            (idx_lpl_chani == -1) || (idx_lpl_layvka == -1) || (idx_lpl_laywet == -1) ||
            (idx_lpl_am_hk == -1) || (idx_lpl_am_hani == -1) || (idx_lpl_am_vka == -1) ||
            (idx_lpl_am_ss == -1) || (idx_lpl_am_sy == -1) || (idx_lpl_am_wetdry == -1) ||
            (idx_lpl_am_vkcb == -1))
        { message.AddError(2, "Could not find LPFLayers table fields."); return; }

        #endregion LPFLayers TABLE

        #region LPF Properties TABLE

        // The eight LPFProperties indices, IJK first, are checked together and passed in the order
        // returned here.
        SharedFeatures.GetLPFPropertiesFieldIdx(aLayers, LPFProperties, out int idx_lpp_ijk,
                                             out int idx_lpp_hk,
                                             out int idx_lpp_hani,
                                             out int idx_lpp_vka,
                                             out int idx_lpp_ss,
                                             out int idx_lpp_sy,
                                             out int idx_lpp_wetdry,
                                             out int idx_lpp_vkcb);

        if ((idx_lpp_ijk == -1) || (idx_lpp_hk == -1) || (idx_lpp_hani == -1) ||
            (idx_lpp_vka == -1) || (idx_lpp_ss == -1) || (idx_lpp_sy == -1) ||
            (idx_lpp_wetdry == -1) || (idx_lpp_vkcb == -1))
        { message.AddError(2, "Could not find LPFProperties table fields."); return; }
        #endregion LPFProperties TABLE

        #region LPFVars TABLE
        // HDRY is read here as a single value and passed by value; the other three LPFVars indices
        // go to the worker along with the table.
        SharedFeatures.GetLPFVarsFieldIdx(aLayers, LPFVars, out int idx_lpv_hdry, out int idx_lpv_wetfct,
                                       out int idx_lpv_iwetit, out int idx_lpv_ihdwet);
        // HDRY is checked with the other three even though no HDRY index is passed, because its
        // column is needed to read the value just below.
        if ((idx_lpv_wetfct == -1) || (idx_lpv_iwetit == -1) ||
            (idx_lpv_ihdwet == -1) || (idx_lpv_hdry == -1))
        { message.AddError(2, "Could not find LPFVars table fields."); return; }

        // HDRY starts at zero, so if QuerySingleField finds no row the worker receives 0 as the
        // dry head value rather than an error.
        double dHDRY = 0d;
        // The value is read from the LPFVars table at column idx_lpv_hdry into dHDRY through the
        // ref argument and reaches the worker as dHDRY.
        GPUtils.QuerySingleField(LPFVars, idx_lpv_hdry, ref dHDRY);
        #endregion LPFVars TABLE

        #region CBFlag TABLE
        //CBFlags
        SharedFeatures.GetCBFlagsFieldIdx(aLayers, CBFlags, out int idx_cbf_IBCFCB,
                                             out int idx_cbf_ILPFCB,
                                             out int idx_cbf_IRIVCB,
                                             out int idx_cbf_IWELCB,
                                             out int idx_cbf_IDRNCB,
                                             out int idx_cbf_IGHBCB,
                                             out int idx_cbf_IRCHCB,
                                             out int idx_cbf_IEVTCB);

        // Only ILPFCB is required here because it is the only budget flag read and passed on; the
        // other flag fields were declared yes-or-null and may be absent.
        if ((idx_cbf_ILPFCB == -1))
        { message.AddError(2, "Could not find CBFlags table fields."); return; }

        // As with HDRY, ILPFCB stays 0 when the CBFlags table yields no value.
        int ILPFCB = 0;
        // Read into an int through the ref argument and passed to the worker as nILPFCB; the other
        // seven flag indices are returned but not used.
        GPUtils.QuerySingleField(CBFlags, idx_cbf_ILPFCB, ref ILPFCB);
        #endregion CBFlag TABLE

        #region DISVars TABLE
        // The three dimension indices must all be found before any dimension value is read.
        SharedFeatures.GetDISVarsFieldIdx(aLayers, DISVars, out int idx_dsv_NLAY, out int idx_dsv_NROW, out int idx_dsv_NCOL);
        if ((idx_dsv_NLAY == -1) || (idx_dsv_NROW == -1) || (idx_dsv_NCOL == -1))
        { message.AddError(2, "Could not find DISVars table fields."); return; }
        // -1 marks unread dimensions; GetDISVarsValues must succeed before these are used, so the
        // worker never sees -1.
        int NLAY = -1;
        int NROW = -1;
        int NCOL = -1;
        // A false return means the dimension values could not be read even though the fields
        // exist, such as when the table has no usable row.
        if (!SharedFeatures.GetDISVarsValues(DISVars, idx_dsv_NLAY, idx_dsv_NROW, idx_dsv_NCOL, out NLAY, out NROW, out NCOL))
        {
          // This message differs from the missing-fields error above, so a table with absent
          // columns can be told apart from one whose values could not be read.
          message.AddError(2, "Could not read DISVars table.");
          return;
        }
        #endregion DISVars TABLE

        #region STRESS PERIODS TABLE
        SharedFeatures.GetStressPeriodsFieldIdx(aLayers, Stressperiods, out int idx_spd_spid, out int idx_spd_perlen,
                                         out int idx_spd_nstp, out int idx_spd_tsmult, out int idx_spd_ssortr);
        // Only SSORTR is checked because the worker receives only the stress periods table and
        // that one column index; the other stress period indices are read but not used.
        if ((idx_spd_ssortr == -1))
        { message.AddError(2, "Could not find StressPeriods table fields."); return; }
        #endregion STRESS PERIODS TABLE

        #region PARAMS TABLE
        // GetParamsFieldIdx returns seventeen indices in the order of the fields declared for
        // PARAMS, TABLECODE and FIELDCODE included.
        SharedFeatures.GetParamsFieldIdx(aLayers, Params, out int idx_par_paramid, out int idx_par_parnam,
                                      out int idx_par_partype, out int idx_par_tabcode, out int idx_par_fldcode,
                                      out int idx_par_parval, out int idx_par_b, out int idx_par_keyval, out int idx_par_bl,
                                      out int idx_par_bu, out int idx_par_bscal, out int idx_par_ln, out int idx_par_isens,
                                      out int idx_par_loginterp, out int idx_par_logminval, out int idx_par_tied,
                                      out int idx_par_source);
        // Only the four parameter columns passed to the worker are checked; the optional ones may
        // return -1 without stopping the tool.
        if ((idx_par_paramid == -1) || (idx_par_parnam == -1) || (idx_par_partype == -1) ||
            (idx_par_parval == -1))
        { message.AddError(2, "Could not find Params table fields."); return; }
        #endregion PARAMS TABLE

        #region PARINSTANCES TABLE
        SharedFeatures.GetParInstancesFieldIdx(aLayers, ParInstances, out int idx_pin_parinstid,
                                                  out int idx_pin_instance, out int idx_pin_paramid);
        // The instance name index is not checked because it is optional and not passed to the
        // worker.
        if ((idx_pin_parinstid == -1) || (idx_pin_paramid == -1))
        { message.AddError(2, "Could not find ParInstances table fields."); return; }
        #endregion PARINSTANCES TABLE

        #region CLUSTERS TABLE
        // The helper returns the layer index third, between PARINSTID and ZONEID, but the worker
        // expects it last, after MULTID; the worker call passes idx_clu_layerid in that last
        // position.
        SharedFeatures.GetClustersFieldIdx(aLayers, Clusters, out int idx_clu_clusterid, out int idx_clu_parinstid,
                                        out int idx_clu_layerid, out int idx_clu_zoneid, out int idx_clu_multid);
        if ((idx_clu_clusterid == -1) || (idx_clu_parinstid == -1) || (idx_clu_zoneid == -1) ||
            (idx_clu_multid == -1) || (idx_clu_layerid == -1))
        { message.AddError(2, "Could not find Clusters table fields."); return; }
        #endregion CLUSTERS TABLE

        #region IZ TABLE
        SharedFeatures.GetIZFieldIdx(aLayers, IZ, out int idx_iz_clusterid, out int idx_iz_iz);
        // This check reuses the Clusters error text, so a missing IZ field is reported as a
        // Clusters problem.
        if ((idx_iz_clusterid == -1) || (idx_iz_iz == -1))
        { message.AddError(2, "Could not find Clusters table fields."); return; }
        #endregion IZ TABLE

        #region ZONENAMES TABLE
        SharedFeatures.GetZoneNamesFieldIdx(aLayers, ZoneNames, out int idx_znm_zoneid, out int idx_znm_zonename, out int idx_znm_arraymult);
        // ARRAYMULT is optional and not passed on, so its index is not checked.
        if ((idx_znm_zoneid == -1) || (idx_znm_zonename == -1))
        { message.AddError(2, "Could not find ZoneNames table fields."); return; }
        #endregion ZONENAMES TABLE

        #region MULTNAMES TABLE
        SharedFeatures.GetMultNamesFieldIdx(aLayers, MultNames, out int idx_mnm_multid, out int idx_mnm_multname, out int idx_mnm_arraytype, out int idx_mnm_function);
        // The array type and function indices are optional and not passed to the worker.
        if ((idx_mnm_multid == -1) || (idx_mnm_multname == -1))
        { message.AddError(2, "Could not find MultNames table fields."); return; }
        #endregion MULTNAMES TABLE

        #endregion Extracting data from tables to pass to DLL

        #region Call DLL
        // The worker takes the grid sizes as numi, numj, numk, so NROW, NCOL and NLAY are passed
        // in that order, not in the order DISVars stores them. Swapping them here would write a
        // file with transposed dimensions without any error.
        if (!fnExportPackageLPFParams(sString,
                                      sString2,
                                      NROW,
                                      NCOL,
                                      NLAY,
                                      ILPFCB,
                                      dHDRY,
                                      DISLayers,
                                      idx_dsl_layers,
                                      idx_dsl_laycbd,
                                      Stressperiods,
                                      idx_spd_ssortr,
                                      LPFLayers,
                                      idx_lpl_layer,
                                      idx_lpl_laytyp,
                                      idx_lpl_layavg,
                                      idx_lpl_chani,
                                      idx_lpl_layvka,
                                      idx_lpl_laywet,
                                      idx_lpl_am_hk,
                                      idx_lpl_am_hani,
                                      idx_lpl_am_vka,
                                      idx_lpl_am_ss,
                                      idx_lpl_am_sy,
                                      idx_lpl_am_wetdry,
                                      idx_lpl_am_vkcb,
                                      LPFProperties,
                                      idx_lpp_ijk,
                                      idx_lpp_hk,
                                      idx_lpp_hani,
                                      idx_lpp_vka,
                                      idx_lpp_ss,
                                      idx_lpp_sy,
                                      idx_lpp_wetdry,
                                      idx_lpp_vkcb,
                                      LPFVars,
                                      idx_lpv_wetfct,
                                      idx_lpv_iwetit,
                                      idx_lpv_ihdwet,
                                      Params,
                                      idx_par_paramid,
                                      idx_par_parnam,
                                      idx_par_partype,
                                      idx_par_parval,
                                      ParInstances,
                                      idx_pin_parinstid,
                                      idx_pin_paramid,
                                      Clusters,
                                      idx_clu_clusterid,
                                      idx_clu_parinstid,
                                      idx_clu_zoneid,
                                      idx_clu_multid,
                                      idx_clu_layerid,
                                      MultNames,
                                      idx_mnm_multid,
                                      idx_mnm_multname,
                                      ZoneNames,
                                      idx_znm_zoneid,
                                      idx_znm_zonename,
                                      IZ,
                                      idx_iz_clusterid,
                                      idx_iz_iz,
                                      trackcancel,
                                      message))
        {
          // A false return from the worker adds this general error and returns before the
          // configuration is saved; the worker was also given the message object and the cancel
          // tracker.
          message.AddError(2, "Could not write LPF file.");
          return;
        }
        #endregion Call DLL

        // The configuration is saved only after a successful write; every earlier return leaves
        // the project file on disk unchanged.
        m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
      }
      catch (Exception erec)
      {
        // Any exception, including one from the native call's marshalling, is turned into a single
        // tool error instead of escaping to the geoprocessing framework.
        message.AddError(2, erec.Message);
      }
    } // Execute

		/// <summary>
		/// The name is resolved through the function factory under the same string returned by
		/// Name, so the two must stay identical.
		/// </summary>
		public IName FullName
		{
			get	{							
				// A new function factory is created on each read, and the function name it returns
				// for ExportPackageLPFParameters is cast to IName.
				IGPFunctionFactory pFac = new ArcHydroGW.GPFactory.AHFunctionFactory();
				return (IName)pFac.GetFunctionName("ExportPackageLPFParameters");
			} // FullName
		}

		/// <summary>
		/// Returning null supplies no custom renderer for any parameter.
		/// </summary>
		public object GetRenderer(IGPParameter pParam)
		{
			return null;
		} // GetRenderer

		/// <summary>
		/// Together with HelpFile this points the tool's help at a topic in the compiled help file;
		/// both come from fields fixed when the object is created.
		/// </summary>
		public int HelpContext
		{
			get {return m_HelpContextID;}
		} // HelpContext

		public string HelpFile
		{
			get	{return m_szHelpFile;}
		} // HelpFile

		/// <summary>
		/// Always reports the tool as licensed, so no license check gates Execute.
		/// </summary>
		public bool IsLicensed()
		{
			return true;
		} // IsLicensed

		/// <summary>
		/// Names the XML metadata file for the tool, as stored in m_metadatafile.
		/// </summary>
		public string MetadataFile
		{
			get	{return m_metadatafile;}
		} // MetadataFile

		/// <summary>
		/// Fixed identifier for the tool; FullName looks up the same string through the factory.
		/// </summary>
		public string Name
		{
			get	{return "ExportPackageLPFParameters";}
		} // Name

		/// <summary>
		/// Each read reloads the configuration store and rebuilds the parameter list, also setting
		/// the document, project and config node fields that Execute and Validate later rely on.
		/// </summary>
		public IArray ParameterInfo
		{
			get
			{
        try
				{
					#region Get configuration store
					// The document and project name come from geoprocessing environment values; an
					// empty document falls back to the configured default file, an empty project
					// name stays empty.
					m_ahdName = (string) m_gp.GetEnvironmentValue("ahgwdocument");
					m_ahProjName = (string) m_gp.GetEnvironmentValue("ahgwprojectname");

					// When ahgwdocument is null or empty, the path from GWConfig.GWXMlFile is used
					// instead, so a configuration document name is still handed to LoadXml.
					if (m_ahdName == null || m_ahdName.Length == 0)
						m_ahdName = GWConfig.GWConfig.GWXMlFile();

					// The reassignment turns null into the empty string; an empty string stays as
					// it is.
					if (m_ahProjName == null || m_ahProjName.Length == 0)
						m_ahProjName = "";

					// A fresh manager is created on every read, replacing the one from any earlier
					// read, so later lookups in Validate and Execute use the configuration as most
					// recently loaded here.
					m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
					// LoadXml returns the config node name used for every later GetApLayer lookup
					// and for SaveNode2File in Execute.
					m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);
					#endregion Get configuration store

					// Parameters are added in a fixed order and are addressed only by position
					// elsewhere, so inserting one before the comments parameter would shift every
					// index that Validate and Execute use.
					IArray parameters = new ArrayClass();

					#region Input LPFVars Table
					IGPParameterEdit inputLPFVarsTable;
					string tableName = "";

					ApFramework9.ApLayer aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFVARS", ref tableName);
					// If the configuration has no layer for any required tag, the whole parameter
					// list is null and the tool exposes no parameters; the same rule applies to
					// every table below.
					if (aLayer == null) { return null; }

					// The first argument is empty, so the parameter starts with no table and
					// validation falls back to the configuration in Execute and Validate.
					inputLPFVarsTable = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_lpfvars_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					// DisplayName is what the user sees; in_lpfvars_table, passed in the call
					// above, is the internal parameter name that Execute's error text repeats.
					inputLPFVarsTable.DisplayName = "Input LPFVars Table";
					// Category groups parameters in the tool dialog: the three LPF tables, the
					// three DIS tables and the six parameter tables each share one group, with
					// CBFlags and the comments in groups of their own.
					inputLPFVarsTable.Category = "Layer-Property Flow (LPF)";

					parameters.Add(inputLPFVarsTable);
					#endregion Input LPFVars Table

					#region Input LPFLayers Table
					IGPParameterEdit inputLPFLayersTable;
					tableName = "";

					// Each later table repeats the pattern: reset tableName, look up the tag, stop
					// with null if absent, then build a required input parameter with an empty
					// starting table.
					aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFLAYERS", ref tableName);
					if (aLayer == null) { return null; }

					inputLPFLayersTable = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_lpflayers_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					inputLPFLayersTable.DisplayName = "Input LPFLayers Table";
					inputLPFLayersTable.Category = "Layer-Property Flow (LPF)";

					parameters.Add(inputLPFLayersTable);
					#endregion Input LPFLayers Table

					#region Input LPFProperties Table
					IGPParameterEdit inputLPFPropertiesTable;
					tableName = "";

					aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFPROPERTIES", ref tableName);
					if (aLayer == null) { return null; }

					inputLPFPropertiesTable = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_lpfproperties_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					inputLPFPropertiesTable.DisplayName = "Input LPFProperties Table";
					inputLPFPropertiesTable.Category = "Layer-Property Flow (LPF)";

					parameters.Add(inputLPFPropertiesTable);
					#endregion Input LPFProperties Table

					#region Input CBFlags Table
					IGPParameterEdit inputCBFlagss;
					tableName = "";

					aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref tableName);
					if (aLayer == null) { return null; }

					inputCBFlagss = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_cbflags_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					inputCBFlagss.DisplayName = "Input CBFlags Table";
					// CBFlags is placed under Output Control rather than with the LPF tables,
					// although only its ILPFCB column is used by this tool.
					inputCBFlagss.Category = "Output Control";

					parameters.Add(inputCBFlagss);
					#endregion Input CBFlags Table

					#region Input DISVars Table
					IGPParameterEdit inputDISVars;
					tableName = "";

					aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref tableName);
					if (aLayer == null) { return null; }

					inputDISVars = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_disvars_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					inputDISVars.DisplayName = "Input DISVars Table";
					inputDISVars.Category = "Discretization (DIS)";

					parameters.Add(inputDISVars);
					#endregion Input DISVars Table

					#region Input DISLayers Table
					IGPParameterEdit inputDISLayerss;
					tableName = "";

					aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref tableName);
					if (aLayer == null) { return null; }

					inputDISLayerss = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_dislayers_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					inputDISLayerss.DisplayName = "Input DISLayers Table";
					inputDISLayerss.Category = "Discretization (DIS)";

					parameters.Add(inputDISLayerss);
					#endregion Input DISLayers Table

					#region StressPeriods Table
					IGPParameterEdit inputStressPeriodss;
					tableName = "";

					aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref tableName);
					if (aLayer == null) { return null; }

					inputStressPeriodss = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_stressperiods_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					inputStressPeriodss.DisplayName = "Input StressPeriods Table";
					inputStressPeriodss.Category = "Discretization (DIS)";

					parameters.Add(inputStressPeriodss);
					#endregion StressPeriods Table

					#region Input Params Table
					IGPParameterEdit inputParamss;
					tableName = "";

					aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref tableName);
					if (aLayer == null) { return null; }

					inputParamss = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_params_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					inputParamss.DisplayName = "Input Params Table";
					inputParamss.Category = "Parameters";

					parameters.Add(inputParamss);
					#endregion Input Params Table

					#region Input ParInstances Table
					IGPParameterEdit inputParInstancess;
					tableName = "";

					aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARINSTANCES", ref tableName);
					if (aLayer == null) { return null; }

					inputParInstancess = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_parinstances_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					inputParInstancess.DisplayName = "Input ParInstances Table";
					inputParInstancess.Category = "Parameters";

					parameters.Add(inputParInstancess);
					#endregion Input ParInstances Table

					#region Input Clusters Table
					IGPParameterEdit inputClusterss;
					tableName = "";

					aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CLUSTERS", ref tableName);
					if (aLayer == null) { return null; }

					inputClusterss = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_clusters_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					inputClusterss.DisplayName = "Input Clusters Table";
					inputClusterss.Category = "Parameters";

					parameters.Add(inputClusterss);
					#endregion Input Clusters Table

          #region Input IZ Table
          IGPParameterEdit inputIZs;
          tableName = "";
          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "IZ", ref tableName);
          if (aLayer == null) { return null; }
          inputIZs = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_iz_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                                                                                          esriGPParameterType.esriGPParameterTypeRequired);
          inputIZs.DisplayName = "Input IZ Table";
          inputIZs.Category = "Parameters";
          parameters.Add(inputIZs);
          #endregion Input IZ Table

					#region Input ZoneNames Table
					IGPParameterEdit inputZoneNamess;
					tableName = "";

					aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref tableName);
					if (aLayer == null) { return null; }

					inputZoneNamess = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_zonenames_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					inputZoneNamess.DisplayName = "Input ZoneNames Table";
					inputZoneNamess.Category = "Parameters";

					parameters.Add(inputZoneNamess);
					#endregion Input ZoneNames Table

					#region Input MultNames Table
					IGPParameterEdit inputMultNamess;
					tableName = "";

					aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref tableName);
					if (aLayer == null) { return null; }

					inputMultNamess = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", aLayer, "in_multnames_table", esriGPParameterDirection.esriGPParameterDirectionInput,
																																	esriGPParameterType.esriGPParameterTypeRequired);
					inputMultNamess.DisplayName = "Input MultNames Table";
					inputMultNamess.Category = "Parameters";

					parameters.Add(inputMultNamess);
					#endregion Input MultNames Table
					
          #region Output LPF file
          // The output file must be added after the thirteen tables so that it lands at index 13,
          // which Execute reads by position.
          IGPParameterEdit3 outputLPFFile = new GPParameterClass();
					// The output is a file parameter: DEFileType as the data type and an empty
					// DEFile as the starting value, with output direction.
					outputLPFFile.DataType = new DEFileTypeClass();
					outputLPFFile.Value = (IGPValue)new DEFileClass();
					outputLPFFile.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
					outputLPFFile.DisplayName = "Output LPF file";
					outputLPFFile.Name = "out_lpf_file";
					// Marked required, unlike the comments parameter added after it, which is
					// optional.
					outputLPFFile.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;

					parameters.Add(outputLPFFile);
					#endregion Output LPF file
					#region Comments
					// The comments parameter must stay last at index 14; Execute reads it from
					// that position with GetAsText.
					IGPValueTableType VtabComments = new GPValueTableTypeClass();
					// VtabComments defines the column type of the value table, while comments is
					// the empty table that serves as the starting value; both are given the same
					// string type so the value matches its declared type.
					IGPValueTable comments = new GPValueTableClass();

					IGPDataType StringType = new GPStringTypeClass();

					// The comments table has one string column.
					VtabComments.AddDataType(StringType, "Comments", 100, null);
					comments.AddDataType(StringType);

					// Unlike the tables, the comments parameter is built directly rather than from
					// a configured layer, so no configuration tag is needed for it.
					IGPParameterEdit3 paramComments = new GPParameterClass();
					paramComments.DataType = VtabComments;
					paramComments.Value = comments;
					paramComments.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
					paramComments.DisplayName = "Comments";
					paramComments.Name = "comments";
					paramComments.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
					paramComments.Category = "Comments";

					parameters.Add(paramComments);
					#endregion Comments

					// Reached only when every GetApLayer lookup returned a layer and nothing
					// threw; the array then holds fifteen parameters, positions 0 to 14.
					return parameters;
				}
        catch (Exception)
				{
					// Any failure while building parameters yields null, which leaves the tool
					// without parameters rather than raising an error.
					return null;
				}
			} // ParameterInfo
		} // IGPFunction.ParameterInfo

		/// <summary>
		/// Fills in any of the thirteen tables that fail validation from the project configuration,
		/// then returns the messages of the final validation; unlike Execute it adds no messages of
		/// its own.
		/// </summary>
		public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
		{
			try
			{
				IGPMessages ReturnMessages = null;

				// m_Parameters is built once on first validation and reused, and Execute also
				// validates against it, so Validate must run before Execute for that list to
				// exist.
				if (m_Parameters == null)
				{
					// If ParameterInfo returns null because a tag is missing from the
					// configuration, m_Parameters stays null and this read is tried again on the
					// next call.
					m_Parameters = this.ParameterInfo;
				}

				// The fourth argument is true here but false in Execute.
				IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues,
                                                                updateValues, true, envMgr);

				IGPMessage message = null;

				#region m_ApDataManager Related Parameters Processing

        #region Validate
        #region Use Params table to fill in fields
        // in_lpfvars_table
        IGPParameter gpParameter;
        ApFramework9.ApLayer aLayer;
        IGPValue gpValuePrj;
        IGPValue gpValue;
        // This repeats the fill-in logic of Execute during validation, so the user sees configured
        // tables filled in before running; the tags and indices must match Execute's.
        message = gpMessages.GetMessage(0);
        // Set only when a table is substituted; unlike retVal in Execute, an error outside
        // parameters 0 to 12 does not set it, so an error only on the output file causes no second
        // pass here.
        bool recalculateLockVal = false;
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(0);
          // gpValuePrj is unpacked but not used; the replacement value comes only from the
          // configuration.
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          // Parameter 0 uses tag LPFVARS, exactly as in Execute; the table name reaches
          // GPValueFromApLayer through the ref argument.
          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFVARS", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          // Packing writes the configured table into the parameter value passed to Validate;
          // Execute repeats the same step in case its own first validation still finds an error.
          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_lpflayers_table
        message = gpMessages.GetMessage(1);
        // Parameter 1 with tag LPFLAYERS; the same substitution as for parameter 0.
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(1);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFLAYERS", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_lpfproperties_table
        message = gpMessages.GetMessage(2);
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(2);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "LPFPROPERTIES", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_cbflags_table
        message = gpMessages.GetMessage(3);
        // Parameter 3 with the mixed-case tag CBFlags, matching Execute and ParameterInfo.
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(3);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_disvars_table
        message = gpMessages.GetMessage(4);
        // Parameter 4 with tag DISVARS.
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(4);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_dislayers_table
        message = gpMessages.GetMessage(5);
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(5);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_stressperiods_table
        message = gpMessages.GetMessage(6);
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(6);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "STRESSPERIODS", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_params_table
        message = gpMessages.GetMessage(7);
        // Parameter 7 with tag PARAMS.
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(7);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_parinstances_table
        message = gpMessages.GetMessage(8);
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(8);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARINSTANCES", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_clusters_table
        message = gpMessages.GetMessage(9);
        // Parameter 9 with tag CLUSTERS.
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(9);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CLUSTERS", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_iz_table
        message = gpMessages.GetMessage(10);
        // Parameter 10 with tag IZ.
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(10);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "IZ", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_zonenames_table
        message = gpMessages.GetMessage(11);
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(11);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "ZONENAMES", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // in_multnames_table
        message = gpMessages.GetMessage(12);
        // Parameter 12 with tag MULTNAMES, the last table checked; the output file and comments
        // positions get no substitution.
        if (message.IsError())
        {
          gpParameter = (IGPParameter)paramvalues.get_Element(12);
          gpValuePrj = m_GPUtilities.UnpackGPValue(gpParameter);

          string tableName = "";

          aLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MULTNAMES", ref tableName);
          gpValue = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tableName, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

          m_GPUtilities.PackGPValue(gpValue, gpParameter);

          recalculateLockVal = true;
        }

        // Validation is rerun only after a substitution, so the returned messages describe the
        // filled-in values.
        if (recalculateLockVal == true)
        {
          // On this second pass the fourth argument stays true and updateValues is passed through
          // unchanged, matching the first call in Validate.
          gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
        }
        #endregion Use Params table to fill in fields

        #region Standard Validation
        // MaxSeverity is cast to int only to compare it with zero; both branches return the same
        // messages.
        int iErrCount = (int)gpMessages.MaxSeverity;

        if (iErrCount > 0)
			  ReturnMessages = gpMessages;
        else
        {
          ReturnMessages = gpMessages;
        }
        #endregion Standard Validation

				#endregion m_ApDataManager Related Parameters Processing
        #endregion Validate

        // Returns the messages of the last validation, including any errors that remain after
        // substitution; none are filtered out.
        return ReturnMessages;
			
			}
			catch (Exception)
			{
				// Any exception during validation returns null instead of messages.
				return null;
			}
		} // Validate
		#endregion IGPFunction Members
	}
}
