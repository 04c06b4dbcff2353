/*
 * Implements an ArcGIS geoprocessing tool that reads four project tables (OBSVARS, FLOB,
 * FLOBFACTORS, DISVARS) and hands them to a worker routine that writes a CHOB package text file.
 * Reading ParameterInfo loads the project XML document into a fresh ApProgMgr and builds six
 * parameters: four tables described by configured layers, an output file, and optional comments.
 * Validate and Execute share the same fallback: any of the first four tables that fails validation
 * is replaced by the layer configured for its tag, and then validation runs again. Execute then
 * declares the fields each table must have and resolves them through the configuration. It looks
 * up column indices, reads the grid size and the two CHOB scalars, calls the worker, and finally
 * saves the configuration node back to the document. Execute depends on state set earlier:
 * m_Parameters is only assigned in Validate, and the manager, node name and project name are only
 * set in ParameterInfo.
 */
namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
  using System;
  using System.Runtime.InteropServices;
  using System.ComponentModel;
  using Microsoft.Win32;
  using System.Collections;

  using ESRI.ArcGIS.esriSystem;
  using ESRI.ArcGIS.Geodatabase;
  using ESRI.ArcGIS.Geoprocessing;
  using ESRI.ArcGIS.Geoprocessor;
  using ESRI.ArcGIS.DataSourcesFile;
  using ESRI.APWR.ArcHydroGPTools;

  using ApFramework9;
  using ApXmlMgr = ApFramework9.ApXmlMgr;
  using ApProgMgr = ApFramework9.ApProgWorkMgr;

  /// <summary>
  /// ClassInterfaceType.None exposes no automatic class interface to COM, so COM clients reach this
  /// tool only through IGPFunction; the Guid and ProgId identify it at registration.
  /// </summary>
  [ClassInterface(ClassInterfaceType.None)]
  [Guid("4e7f4b2a-f020-44c2-ae3d-70055781a782")]
  [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageCHOB")]
  public class ExportPackageCHOB: IGPFunction
  {
    //Private members
    private IArray m_Parameters;
    /// <summary>
    /// Provides InternalValidate and the unpack/pack calls that read and replace parameter values
    /// in both Validate and Execute.
    /// </summary>
    private IGPUtilities m_GPUtilities;
    /// <summary>
    /// Used only inside ParameterInfo to read the ahgwdocument and ahgwprojectname environment
    /// values.
    /// </summary>
    private Geoprocessor m_gp;

    /// <summary>
    /// These three values are returned unchanged by the MetadataFile, HelpContext and HelpFile
    /// properties.
    /// </summary>
    private string m_metadatafile = "ExportPackageCHOB.xml";
    private int m_HelpContextID = 7350031;
    private string m_szHelpFile = "ArcHydroGW.chm";

    /// <summary>
    /// Path of the project XML document, taken from the environment or from the GWConfig default;
    /// it is loaded in ParameterInfo and written back at the end of a successful Execute.
    /// </summary>
    private string m_ahdName;
    /// <summary>
    /// Never null after ParameterInfo runs, because an unset value becomes an empty string; it is
    /// passed to every layer lookup.
    /// </summary>
    private string m_ahProjName;
    /// <summary>
    /// Replaced by a new instance every time ParameterInfo is read, so any earlier loaded state is
    /// dropped.
    /// </summary>
    private ApProgMgr  m_apProgMgr;
    /// <summary>
    /// Node name returned by LoadXml; it selects the configuration used for all layer lookups and
    /// for the final save.
    /// </summary>
    private string m_configNodeName;

    // Imported Unmanaged DLL Calls

    private static bool fnExportPackageCHOB(
      string szFilename,
      string szComments,
      int numi,
      int numj,
      int numk,
      [MarshalAs(UnmanagedType.IUnknown)]object a_FLOBTable,
      [MarshalAs(UnmanagedType.IUnknown)]object a_FLOBFactorsTable,
      [MarshalAs(UnmanagedType.IUnknown)]object a_OBSVarsTable,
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
      double tomultch,
      double evfch,
      [MarshalAs(UnmanagedType.IUnknown)]object a_Message
      ) =>
        AHGW_Worker.Worker.fnExportPackageCHOB(szFilename, szComments, numi, numj, numk, a_FLOBTable, a_FLOBFactorsTable, a_OBSVarsTable, idx_flob_flobtype, idx_flob_flobid, idx_flob_obsname, idx_flob_irefsp, idx_flob_toffset, idx_flob_hobs, idx_flob_statistic, idx_flob_statflag, idx_flob_plotsymbol, idx_flobfac_flobid, idx_flobfac_ijk, idx_flobfac_factor, tomultch, evfch, a_Message);


    //Constructor
    public ExportPackageCHOB()
    {
      // m_Parameters is not filled here; it stays null until Validate runs for the first time.
      m_GPUtilities = new GPUtilitiesClass();
      m_gp = new Geoprocessor();
    }

    #region IGPFunction Members

    //Dialog ClassID
    public UID DialogCLSID
    {
      get { return null; }
    }

    //Display Name
    public string DisplayName
    {
      // Name returns the same words without spaces, and that form is the one the function factory
      // lookup uses.
      get { return "Export Package CHOB"; }
    }

    //Execute
    public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
    {
      // Every exception below is caught at the end and reported as an error message, so Execute
      // never throws to its caller.
      try
      {
        // make sure there are no null parameters by using the internal validate
        IGPMessages valMsg = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
        bool bShowValidateSummary = false;
        // An error on any parameter, including the output file, sets the flag, so the second
        // validation pass runs even when none of the four table checks below fires.
        if (valMsg.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
        {
          bShowValidateSummary = true;
        }

        //Input values
        IGPParameter pParam;
        IGPValue gpTable;
        ApLayer pLayer;
        IGPValue gpLayer;
        string LayerMsg = "";

        // minimal argument check.
        IGPMessage pErrorMsg = valMsg.GetMessage(0);
        // Message index matches parameter index in the order ParameterInfo adds them: 0 OBSVARS, 1
        // FLOB, 2 FLOBFACTORS, 3 DISVARS. The code assumes at least four messages exist.
        if (pErrorMsg.IsError())
        {
          pParam = (IGPParameter)paramvalues.get_Element(0); //OBSVARS Table
          gpTable = m_GPUtilities.UnpackGPValue(pParam);
          // The layer configured under the OBSVARS tag is packed into the parameter as its value,
          // so a table the user left unset falls back to the project default.
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OBSVARS", ref LayerMsg);
          gpLayer = ApConfigGP.GPValueFromApLayer(LayerMsg, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
          m_GPUtilities.PackGPValue(gpLayer, pParam); //Pack the message value to the table from layer
          bShowValidateSummary = true;
        }

        pErrorMsg = valMsg.GetMessage(1);
        if (pErrorMsg.IsError())
        {
          pParam = (IGPParameter)paramvalues.get_Element(1); //FLOB Table
          gpTable = m_GPUtilities.UnpackGPValue(pParam);
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "FLOB", ref LayerMsg);
          gpLayer = ApConfigGP.GPValueFromApLayer(LayerMsg, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
          m_GPUtilities.PackGPValue(gpLayer, pParam); //Pack the message value to the table from layer
          bShowValidateSummary = true;
        }

        pErrorMsg = valMsg.GetMessage(2);
        if (pErrorMsg.IsError())
        {
          pParam = (IGPParameter)paramvalues.get_Element(2); //FLOBFACTORS Table
          gpTable = m_GPUtilities.UnpackGPValue(pParam);
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "FLOBFACTORS", ref LayerMsg);
          gpLayer = ApConfigGP.GPValueFromApLayer(LayerMsg, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
          m_GPUtilities.PackGPValue(gpLayer, pParam); //Pack the message value to the table from layer
          bShowValidateSummary = true;
        }

        // DISVARS gets the same fallback as the three observation tables.
        pErrorMsg = valMsg.GetMessage(3);
        if (pErrorMsg.IsError())
        {
          pParam = (IGPParameter)paramvalues.get_Element(3); //DISVARS Table
          gpTable = m_GPUtilities.UnpackGPValue(pParam);
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref LayerMsg);
          gpLayer = ApConfigGP.GPValueFromApLayer(LayerMsg, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
          m_GPUtilities.PackGPValue(gpLayer, pParam); //Pack the message value to the table from layer
          bShowValidateSummary = true;
        }

        // Revalidating after packing defaults makes the messages reflect the replaced values and
        // not the original errors.
        if (bShowValidateSummary)
        {
          // revalidate so all settings are accessible in this function
          valMsg = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
        }

        // The flag is reused here to mean that a table is still invalid after the fallback. All
        // four tables are checked before returning, so the user sees every failing one.
        bShowValidateSummary = false;
        pErrorMsg = valMsg.GetMessage(0);
        if (pErrorMsg.IsError())
        {
          message.AddError(2, "in_obsvars_table not defined properly");
          bShowValidateSummary = true;
        }

        pErrorMsg = valMsg.GetMessage(1);
        if (pErrorMsg.IsError())
        {
          message.AddError(2, "in_flob_table not defined properly");
          bShowValidateSummary = true;
        }

        pErrorMsg = valMsg.GetMessage(2);
        if (pErrorMsg.IsError())
        {
          message.AddError(2, "in_flobfactors_table not defined properly");
          bShowValidateSummary = true;
        }

        pErrorMsg = valMsg.GetMessage(3);
        if (pErrorMsg.IsError())
        {
          message.AddError(2, "in_disvars_table not defined properly");
          bShowValidateSummary = true;
        }

        if (bShowValidateSummary)
        {
          // Nothing has been written yet, so an early return leaves any existing output file
          // untouched.
          return;
        }

        IGPValue gpObsvarsTable;
        // Each call returns both the ITable that is read below and the GP value that is later
        // paired with the table's tag in the hashtable.
        ITable obsvarsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out gpObsvarsTable);
        IGPValue gpFlobTable;
        ITable flobTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out gpFlobTable);
        IGPValue gpFlobfactorsTable;
        ITable flobfactorsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 2, out gpFlobfactorsTable);
        IGPValue gpDisvarsTable;
        ITable disvarsTable = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 3, out gpDisvarsTable);

        pParam = (IGPParameter) paramvalues.get_Element(4);
        IGPValue outputFileName = m_GPUtilities.UnpackGPValue(pParam);
        // The output path is taken as text; the same string is used for deletion and for the
        // worker call.
        string szFilename = outputFileName.GetAsText();
        pParam = (IGPParameter)paramvalues.get_Element(5);
        // The comments value table is converted to text as a whole and passed to the worker
        // unchanged. When the parameter is left empty, this is whatever text an empty value table
        // gives.
        string szComments = pParam.Value.GetAsText();

        // Build the parameter/value hashtable : the table name and it's associated input and output datatypes
        Hashtable hashTableParamValues = new Hashtable();
        // pLayers holds the field requirements for each table, and hashTableParamValues maps the
        // same tag names to the user's values. GetApLayersByGPValueCollection pairs the two by
        // TagName.
        ApLayers pLayers = new ApLayersClass();

        // OBSVARS
        pLayer = new ApLayerClass();
        // ForInput marks the layer as read-only input. Only the four CHOB-related OBSVARS columns
        // are required; the other package multipliers are optional.
        pLayer.TagName = "OBSVARS"; pLayer.ForInput = true;
        ApFields pFields;
        ApField pField;
        string LogMsg = "";

        pFields = pLayer.Fields;
        // apFMERequired entries must be present in the table for the layer lookup to succeed;
        // apFMEOptional entries may be absent. TOMULTCH and EVFCH are required because the
        // constant-head export reads both values below.
        pField = GWConfig.GWConfig.GetApField("OUTNAM", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("ISCALS", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("TOMULTH", ApFieldMustExist.apFMEOptional, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("EVH", ApFieldMustExist.apFMEOptional, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("TOMULTGB", ApFieldMustExist.apFMEOptional, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("EVFGB", ApFieldMustExist.apFMEOptional, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("TOMULTDR", ApFieldMustExist.apFMEOptional, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("EVFDR", ApFieldMustExist.apFMEOptional, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("TOMULTRV", ApFieldMustExist.apFMEOptional, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("EVFRV", ApFieldMustExist.apFMEOptional, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("TOMULTCH", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("EVFCH", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);

        LogMsg = pLayer.TagName; pLayers.Add(ref pLayer, ref LogMsg);  // Add to collection
        // Hashtable.Add throws on a duplicate key, so each tag name must be added only once.
        hashTableParamValues.Add(pLayer.TagName, gpObsvarsTable); 

        // FLOB
        pLayer = new ApLayerClass();
        pLayer.TagName = "FLOB"; pLayer.ForInput = true;
        pFields = pLayer.Fields;
        // Every FLOB column is required, including HSIM. HSIM is not passed to the worker, but its
        // index is still checked after the lookup.
        pField = GWConfig.GWConfig.GetApField("FLOBID", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("FLOBTYPE", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("OBSNAM", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("IREFSP", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("TOFFSET", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("HOBS", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("HSIM", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("STATISTIC", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("STATFLAG", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("PLOTSYMBOL", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);

        LogMsg = pLayer.TagName; pLayers.Add(ref pLayer, ref LogMsg);  // Add layer to collection
        hashTableParamValues.Add(pLayer.TagName, gpFlobTable);  // Add table to hash

        // FLOBFACTORS
        pLayer = new ApLayerClass();
        pLayer.TagName = "FLOBFACTORS"; pLayer.ForInput = true;
        pFields = pLayer.Fields;
        // FLOBID is declared again for FLOBFACTORS; each layer carries its own field list even
        // when names repeat.
        pField = GWConfig.GWConfig.GetApField("FLOBID", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("IJK", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("FACTOR", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);

        LogMsg = pLayer.TagName; pLayers.Add(ref pLayer, ref LogMsg);  // Add layer to collection
        hashTableParamValues.Add(pLayer.TagName, gpFlobfactorsTable);

        // DISVARS
        pLayer = new ApLayerClass();
        pLayer.TagName = "DISVARS"; pLayer.ForInput = true;
        pFields = pLayer.Fields;
        // Only the three grid dimensions are required here. ITMUNI, LENUNI and REFTIME are listed
        // as optional and are never read in this method.
        pField = GWConfig.GWConfig.GetApField("NLAY", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("NROW", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("NCOL", ApFieldMustExist.apFMERequired, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("ITMUNI", ApFieldMustExist.apFMEOptional, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("LENUNI", ApFieldMustExist.apFMEOptional, ref LogMsg); pFields.Add(ref pField, ref LogMsg);
        pField = GWConfig.GWConfig.GetApField("REFTIME", ApFieldMustExist.apFMEOptional, ref LogMsg); pFields.Add(ref pField, ref LogMsg);

        LogMsg = pLayer.TagName; pLayers.Add(ref pLayer, ref LogMsg);  // Add layer to collection
        hashTableParamValues.Add(pLayer.TagName, gpDisvarsTable);
        
        string Msg = "";
        // This resolves every described layer against the user's tables and the configuration in
        // one call. Any text returned in Msg is treated as failure and reported as it stands.
        ApConfigGP.GetApLayersByGPValueCollection(
                  ref m_apProgMgr,
                  m_configNodeName,
                  m_ahProjName,
                  pLayers,
                  hashTableParamValues,
                  ref Msg);
        if (Msg.Length > 0)
        {
          message.AddError(2, Msg);
          return;
        }

        //Delete the residual data from existing text file
        if (!ExportUtils.DeleteExistingTextFile(envMgr, szFilename, message))
        {
          // The helper receives the message object, so no extra error is added here before
          // stopping.
          return;
        }

        int obsIdxOutName, obsIdxIscals, obsIdxTomultch, obsIdxEvfch;
        // The eight discards skip the optional multiplier columns (TOMULTH through EVFRV) in the
        // same order they were declared. A value of -1 means the column was not found.
        ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetOBSVarsFieldIdx(pLayers, obsvarsTable, out obsIdxOutName, out obsIdxIscals, out _, out _, out _, out _, out _, out _, out _, out _, out obsIdxTomultch, out obsIdxEvfch);
        // OUTNAM and ISCALS must be present even though only the TOMULTCH and EVFCH indices are
        // used afterwards.
        if (obsIdxOutName == -1 || obsIdxIscals == -1 || obsIdxTomultch == -1 || obsIdxEvfch == -1)
        {
          message.AddError(2, "Could not find OBSVars table fields.");
          return;
        }

        int flobIdxFlobtype, flobIdxFlobid, flobIdxObsname, flobIdxIrefsp, flobIdxToffset, flobIdxHobs, flobIdxStatistic, flobIdxStatflag, flobIdxPlotsymbol, flobIdxHsim;
        // The helper's outputs come in FLOBID, FLOBTYPE order, while the worker call below takes
        // FLOBTYPE first. Keep each variable paired with its own name when editing either call.
        ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetFLOBFieldIdx(pLayers, flobTable, out flobIdxFlobid, out flobIdxFlobtype, out flobIdxObsname, out flobIdxIrefsp, out flobIdxToffset, out flobIdxHobs, out flobIdxHsim, out flobIdxStatistic, out flobIdxStatflag, out flobIdxPlotsymbol);
        if (flobIdxFlobtype == -1 || flobIdxFlobid == -1 || flobIdxObsname == -1 || flobIdxIrefsp == -1 || flobIdxToffset == -1 || flobIdxHobs == -1 || flobIdxHsim == -1 || flobIdxStatistic == -1 || flobIdxStatflag == -1 || flobIdxPlotsymbol == -1)
        {
          message.AddError(2, "Could not find FLOB table fields.");
          return;
        }

        int flobfacIdxFlobid, flobfacIdxIjk, flobfacIdxFactor;
        // These three FLOBFACTORS column indices are passed straight to the worker, which reads
        // the rows itself.
        ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetFLOBFactorsFieldIdx(pLayers, flobfactorsTable, out flobfacIdxFlobid, out flobfacIdxIjk, out flobfacIdxFactor);
        if (flobfacIdxFlobid == -1 || flobfacIdxIjk == -1 || flobfacIdxFactor == -1)
        {
          message.AddError(2, "Could not find FLOBFactors table fields.");
          return;
        }

        int nlay, nrow, ncol, disvarsIdxNlay, disvarsIdxNrow, disvarsIdxNcol;
        ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsFieldIdx(pLayers, disvarsTable, out disvarsIdxNlay, out disvarsIdxNrow, out disvarsIdxNcol);
        // The first call finds the columns and the second reads their values from the table. A
        // value of -1 in any of the three marks a missing dimension.
        ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsValues(disvarsTable, disvarsIdxNlay, disvarsIdxNrow, disvarsIdxNcol, out nlay, out nrow, out ncol);
        if (nlay == -1 || nrow == -1 || ncol == -1)
        {
          message.AddError(2, "Could not find NLAYER, NCOL, NROW values in DISVars table.");
          return;
        }

        // Get tomultch and evfch.
        double tomultch = 0;
        double evfch = 0;
        // Each scalar starts at 0 and is filled from the OBSVARS table by column index.
        ArcHydroGW.Utilities.GPUtils.QuerySingleField(obsvarsTable, obsIdxTomultch, ref tomultch);
        ArcHydroGW.Utilities.GPUtils.QuerySingleField(obsvarsTable, obsIdxEvfch, ref evfch);
        // A stored value of exactly zero is treated the same as a missing one. For example, EVFCH
        // = 0 with TOMULTCH = 1.0 is rejected and no file is written.
        if(tomultch == 0 || evfch == 0)
        {
          message.AddError(2, "OBSVars table is missing TOMULTCH and EVFCH.");
          return;
        }

        // Grid sizes go to the worker as numi = nrow, numj = ncol and numk = nlay. The worker
        // receives the open tables and the column indices, not values, plus the message object for
        // its own output. A false result adds the generic error below.
        if(!fnExportPackageCHOB(
            szFilename,
            szComments,
            nrow,
            ncol,
            nlay,
            flobTable,
            flobfactorsTable,
            obsvarsTable,

            flobIdxFlobtype,
            flobIdxFlobid,
            flobIdxObsname,
            flobIdxIrefsp,
            flobIdxToffset,
            flobIdxHobs,
            flobIdxStatistic,
            flobIdxStatflag,
            flobIdxPlotsymbol,

            flobfacIdxFlobid,
            flobfacIdxIjk,
            flobfacIdxFactor,

            tomultch,
            evfch,
            message))
        {
          message.AddError(2, "Could not write CHOB file.");
          return;
        }

        // Reached only when every earlier step succeeded; the current configuration node is saved
        // back to the document file named by m_ahdName.
        m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
      }
      catch (Exception e)
      {
        // Only the exception text is reported; the output file may already have been deleted or
        // partly written by then.
        message.AddError(2, e.Message);
      }
    }


    //Full Name (GPFunctionName)
    public IName FullName
    {
      get
      {
        IGPFunctionFactory pGPFuncFact = new ArcHydroGW.GPFactory.AHFunctionFactory();
        // The lookup key must match the Name property for the factory to return this tool's name
        // object.
        return (IName)pGPFuncFact.GetFunctionName("ExportPackageCHOB");
      }
    }

    //GetRenderer (returns Renderer class associated with a parameter)
    public object GetRenderer(IGPParameter pParam)
    {
      return null;
    }

    //HelpContext (Returns the help context ID in the help file corresponding to this tool)
    public int HelpContext
    {
      // Paired with HelpFile; this is the topic ID inside ArcHydroGW.chm.
      get { return m_HelpContextID; }
    }

    //HelpFile 
    public string HelpFile
    {
      get { return m_szHelpFile; }
    }

    //IsLicensed
    public bool IsLicensed()
    {
      return true;
    }

    //MetadataFile
    public string MetadataFile
    {
      get { return m_metadatafile; }
    }

    //Name
    public string Name
    {
      get { return "ExportPackageCHOB"; }
    }

    //ParameterInfo (returns array of GPParameters to represent input and output parameters of the tool)
    public IArray ParameterInfo
    {
      get
      {
        try
        {

          // A missing environment value is cast to a null string and is handled just below.
          m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");

          m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

          // Set up the GW document name
          if (m_ahdName == null || m_ahdName.Length == 0)
          {
            // With no document set in the environment, the default XML file from GWConfig is
            // loaded instead.
            m_ahdName = GWConfig.GWConfig.GWXMlFile();
          }
          if (m_ahProjName == null || m_ahProjName.Length == 0)
          {
            m_ahProjName = "";
          }

          m_apProgMgr = new ApProgMgr();
          // Loading the document yields the node name that every later GetApLayer call and the
          // final save rely on.
          m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

          IArray parameters = new ArrayClass();

          IGPParameterEdit pParam;
          string LogMsg = "";
          ApLayer pLayer;

          // OBSVARS
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OBSVARS", ref LogMsg);
          // If any of the four layers is missing from the configuration, the whole parameter list
          // is null; the catch below does the same for exceptions.
          if (pLayer == null) return null;
          // The parameter type and default value come from the configured layer; only the display
          // name and category are set afterwards.
          pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_obsvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
          pParam.DisplayName = "Input OBSVars Table";
          pParam.Category = "Observations";
          parameters.Add(pParam);

          // FLOB
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "FLOB", ref LogMsg);
          if (pLayer == null) return null;
          pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_flob_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
          pParam.DisplayName = "Input FLOB Table";
          pParam.Category = "Observations";
          parameters.Add(pParam);

          // FLOBFACTORS
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "FLOBFACTORS", ref LogMsg);
          if (pLayer == null) return null;
          pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_flobfactors_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
          pParam.DisplayName = "Input FLOBFactors Table";
          pParam.Category = "Observations";
          parameters.Add(pParam);

          // DISVARS
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref LogMsg);
          if (pLayer == null) return null;
          pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_disvars_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
          pParam.DisplayName = "Input DISVars Table";
          pParam.Category = "Discretization (DIS)";
          parameters.Add(pParam);

          // Output CHOB File
          pParam = new GPParameterClass();
          // A file data type with an empty file value; the path is read as text in Execute.
          pParam.DataType = (IGPDataType)new DEFileTypeClass();
          pParam.Value = (IGPValue)new DEFileClass();
          pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;  
          pParam.DisplayName = "Output CHOB Package file";
          pParam.Name = "out_chob_file";
          pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;

          parameters.Add(pParam);

          // Comments.
          IGPValueTableType multiValuesType = new GPValueTableTypeClass();
          IGPValueTable multiValues = new GPValueTableClass();
          IGPDataType  pStringType = new GPStringTypeClass();
          multiValuesType.AddDataType(pStringType, "Comments", 100, null);
          // The value itself must be given the same column type list as its data type.
          multiValues.AddDataType(pStringType);

          pParam = new GPParameterClass();
          pParam.DataType = (IGPDataType)multiValuesType;
          pParam.Value = (IGPValue)multiValues;
          pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;  
          pParam.DisplayName = "Comments";
          pParam.Name = "comments";
          // Optional, so Execute still reads element 5 and converts it to text when the user
          // enters no comments.
          pParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
          pParam.Category = "Comments";

          parameters.Add(pParam);

          return parameters;
        }
        catch (Exception)
        {
          // Any failure while building parameters returns null rather than a partial list.
          return null;
        }
      }

    }

    //Validate (validates parameter values in tool dialog; internal validate called first)
    public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
    {
      try
      {
        // first get the defaults
        if (m_Parameters == null)
        {
          // m_Parameters is built only once, here. Execute uses this same array for its own
          // validation.
          m_Parameters = ParameterInfo;
        }

        // This differs from Execute's call in the fourth argument (true here) and passes through
        // updateValues.
        IGPMessages returnMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
        IGPParameter pParam;
        ApLayer pLayer;
        IGPValue gpTable;
        IGPValue gpLayer;
        bool bShowValidateSummary = false;
        string LogMsg = "";

        // The same table-by-table fallback as in Execute fills unset tables from the configuration
        // while the tool dialog is open.
        IGPMessage pErrorMsg = returnMessages.GetMessage(0);
        if (pErrorMsg.IsError())
        {
          pParam = (IGPParameter)paramvalues.get_Element(0); //OBSVARS Table
          gpTable = m_GPUtilities.UnpackGPValue(pParam);
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OBSVARS", ref LogMsg);
          gpLayer = ApConfigGP.GPValueFromApLayer(LogMsg, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
          m_GPUtilities.PackGPValue(gpLayer, pParam); //Pack the message value to the table from layer
          bShowValidateSummary = true;
        }

        pErrorMsg = returnMessages.GetMessage(1);
        if (pErrorMsg.IsError())
        {
          pParam = (IGPParameter)paramvalues.get_Element(1); //FLOB Table
          gpTable = m_GPUtilities.UnpackGPValue(pParam);
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "FLOB", ref LogMsg);
          gpLayer = ApConfigGP.GPValueFromApLayer(LogMsg, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
          m_GPUtilities.PackGPValue(gpLayer, pParam); //Pack the message value to the table from layer
          bShowValidateSummary = true;
        }

        pErrorMsg = returnMessages.GetMessage(2);
        if (pErrorMsg.IsError())
        {
          pParam = (IGPParameter)paramvalues.get_Element(2); //FLOBFACTORS Table
          gpTable = m_GPUtilities.UnpackGPValue(pParam);
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "FLOBFACTORS", ref LogMsg);
          gpLayer = ApConfigGP.GPValueFromApLayer(LogMsg, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
          m_GPUtilities.PackGPValue(gpLayer, pParam); //Pack the message value to the table from layer
          bShowValidateSummary = true;
        }

        pErrorMsg = returnMessages.GetMessage(3);
        if (pErrorMsg.IsError())
        {
          pParam = (IGPParameter)paramvalues.get_Element(3); //DISVARS Table
          gpTable = m_GPUtilities.UnpackGPValue(pParam);
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref LogMsg);
          gpLayer = ApConfigGP.GPValueFromApLayer(LogMsg, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
          m_GPUtilities.PackGPValue(gpLayer, pParam); //Pack the message value to the table from layer
          bShowValidateSummary = true;
        }

        // Messages are rebuilt after packing defaults so the dialog shows the state of the
        // replaced values.
        if (bShowValidateSummary)
        {
          // revalidate so all settings are accessible in this function
          returnMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
        }

        return returnMessages;
      }
      catch (Exception)
      {
        // Returning null here hides the exception from the caller rather than reporting it as a
        // message.
        return null;
      }
    }
    #endregion
  }
}
