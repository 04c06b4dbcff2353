/*
 * Implements a geoprocessing tool that writes line features into a MODFLOW target table through an
 * external worker routine. ParameterInfo reads the environment, loads the configuration document
 * into a shared ApProgWorkMgr and builds eleven parameters in a fixed order, which Validate and
 * Execute address by index. Validate and Execute both refill the Cell2D, Basic and CellIndex
 * inputs from the configuration when validation flags them, then validate again. Execute resolves
 * field indexes in those datasets and in the target table and checks that they agree. It then
 * optionally clears the target, hands everything to fnLinesToMODFLOW and finally saves the
 * configuration node.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geometry;

using ESRI.APWR.ArcHydroGPTools;

using ApFramework9;
using ArcHydroGW.GPFactory;
using GWConfig;
using ArcHydroGW.Utilities;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables
{
  /// <summary>
  /// COM registration attributes: the GUID and ProgId identify this class to COM, and
  /// ClassInterfaceType.None exposes it only through the interfaces it implements, here
  /// IGPFunction.
  /// </summary>
  [Guid("ea56e1c0-5543-4db6-8191-bd51c016b94f")]
  [ClassInterface(ClassInterfaceType.None)]
  [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables.LinesToMODFLOW")]
  public class LinesToMODFLOW : IGPFunction
  {
    /// <summary>
    /// Parameter definitions cached from ParameterInfo on the first Validate call; Execute
    /// validates the incoming values against this array again.
    /// </summary>
    IArray m_Parameters;
    IGPUtilities m_GPUtilities;
    /// <summary>
    /// The metadata file, help file and help context are returned unchanged by the MetadataFile,
    /// HelpFile and HelpContext properties.
    /// </summary>
    string m_metadatafile = "LinesToMODFLOW.xml";
    int m_HelpContextID = 7350029;
    string m_szHelpFile = "ArcHydroGW.chm";

    /// <summary>
    /// Path of the configuration document, taken from the ahgwdocument environment value or, when
    /// that is empty, from GWConfig; SaveNode2File writes back to it at the end of Execute.
    /// </summary>
    string m_ahdName;
    /// <summary>
    /// Project name from the ahgwprojectname environment value, or the empty string when it is
    /// unset; it is passed to every ApConfigGP lookup.
    /// </summary>
    string m_ahProjName;
    /// <summary>
    /// Created and loaded in ParameterInfo, so ParameterInfo has to run before Validate or Execute
    /// use it for layer lookups and for saving.
    /// </summary>
    ApProgWorkMgr m_apProgMgr;
    /// <summary>
    /// Configuration node name returned by LoadXml; it selects the node that the lookups read and
    /// the node that is saved after a successful run.
    /// </summary>
    string m_configNodeName;
    /// <summary>
    /// Used only to read environment values in ParameterInfo.
    /// </summary>
    Geoprocessor m_gp;

    public LinesToMODFLOW()
    {
      // Both helpers are created once per tool instance and reused by every call.
      m_GPUtilities = new GPUtilitiesClass();
      m_gp = new Geoprocessor();
    }

    #region IGPFunction
    /// <summary>
    /// Worker library entry point. Each object is passed untyped and each boolean option as an
    /// int (0 or 1), so a mismatch in the argument order is not caught at compile time.
    /// </summary>
    static bool fnLinesToMODFLOW([MarshalAs(UnmanagedType.IUnknown)]object a_InputFC, string szUniqueIDFld, [MarshalAs(UnmanagedType.IUnknown)]object a_TargetTable,
        string szTargetField, int lLayerNum, int lActiveCells, int lAppend, [MarshalAs(UnmanagedType.IUnknown)] object a_BasicTable, [MarshalAs(UnmanagedType.IUnknown)]object a_CellIndexTable,
      [MarshalAs(UnmanagedType.IUnknown)]object a_TrackCancel, [MarshalAs(UnmanagedType.IUnknown)]object a_Message, int basic_idx_ijk, int basic_idx_ibound, int cellindex_idx_ij, int cellindex_idx_ijk,
      [MarshalAs(UnmanagedType.IUnknown)]object a_Cell2DFC, int cell2d_idx_ij, int target_sourceid, [MarshalAs(UnmanagedType.IUnknown)]object a_InputQF) => AHGW_Worker.Worker.fnLinesToMODFLOW(a_InputFC, szUniqueIDFld, a_TargetTable, szTargetField, lLayerNum, lActiveCells, lAppend, a_BasicTable, a_CellIndexTable, a_TrackCancel, a_Message, basic_idx_ijk, basic_idx_ibound, cellindex_idx_ij, cellindex_idx_ijk, a_Cell2DFC, cell2d_idx_ij, target_sourceid, a_InputQF);

    public UID DialogCLSID
    {
      get { return null; }
    }

    public string DisplayName
    {
      get { return "Lines To MODFLOW"; }
    }

    /// <summary>
    /// Validates the inputs again and repairs the configuration-backed ones, then resolves and
    /// checks field indexes and calls the worker. Each failure adds an error and returns early
    /// instead of throwing.
    /// </summary>
    public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
    {
      try
      {
        // The first pass validates without updating values. An error on any input at all marks the
        // values for a second validation below, even when no dataset input gets refilled.
        IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
        bool updatevalue = false;
        if (gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
          updatevalue = true;
        IGPParameter gpParam;
        IGPValue gpValue;
        ApLayer pLayer;
        IGPValue pGPValue;
        string Name = "";
        //Update in_cell2d parameters
        IGPMessage gpMessage = gpMessages.GetMessage(7);
        if (gpMessage.IsError())
        {
          gpParam = (IGPParameter)paramvalues.get_Element(7);
          gpValue = m_GPUtilities.UnpackGPValue(gpParam);
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELL2D", ref Name);
          pGPValue = ApConfigGP.GPValueFromApLayer(Name, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
          m_GPUtilities.PackGPValue(pGPValue, (object)gpParam);
          updatevalue = true;
        }
        //Update in_basic parameters
        gpMessage = gpMessages.GetMessage(8);
        if (gpMessage.IsError())
        {
          gpParam = (IGPParameter)paramvalues.get_Element(8);
          gpValue = m_GPUtilities.UnpackGPValue(gpParam);
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref Name);
          pGPValue = ApConfigGP.GPValueFromApLayer(Name, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
          m_GPUtilities.PackGPValue(pGPValue, (object)gpParam);
          updatevalue = true;
        }
        //Update in_cellindex parameters
        gpMessage = gpMessages.GetMessage(9);
        if (gpMessage.IsError())
        {
          gpParam = (IGPParameter)paramvalues.get_Element(9);
          gpValue = m_GPUtilities.UnpackGPValue(gpParam);
          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref Name);
          pGPValue = ApConfigGP.GPValueFromApLayer(Name, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
          m_GPUtilities.PackGPValue(pGPValue, (object)gpParam);
          updatevalue = true;
        }
        //If any inputs were updated, re-validate
        if (updatevalue)
          gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
        // The flag is reused: from here on it records whether any of the three dataset inputs is
        // still in error after the refill.
        updatevalue = false;

        // All three checks run before returning, so every failing input is reported in one pass.
        gpMessage = gpMessages.GetMessage(7);
        if (gpMessage.IsError())
        {
          message.AddError(2, "in_cell2d is not defined properly");
          updatevalue = true;
        }
        gpMessage = gpMessages.GetMessage(8);
        if (gpMessage.IsError())
        {
          message.AddError(2, "in_basic is not defined properly");
          updatevalue = true;
        }
        gpMessage = gpMessages.GetMessage(9);
        if (gpMessage.IsError())
        {
          message.AddError(2, "in_cellindex Table not defined properly");
          updatevalue = true;
        }
        if (updatevalue)
          return;

        // Parameter 0 is a feature layer. DecodeFeatureLayer yields its feature class and a query
        // filter, and that filter is passed to the worker as its last argument.
        gpParam = (IGPParameter)paramvalues.get_Element(0);
        gpValue = m_GPUtilities.UnpackGPValue(gpParam);
        IFeatureClass m_FClass;
        IQueryFilter m_QFilter = new QueryFilterClass();
        m_GPUtilities.DecodeFeatureLayer(gpValue, out m_FClass, out m_QFilter);

        // Parameters 1 to 6 follow the order built in ParameterInfo: unique ID field, target
        // table, target field, layer K, active-cells flag and overwrite flag.
        string idField = GPUtils.GetParamString(paramvalues, 1);

        IGPValue out_table_gpvalue = null;
        ITable target_table = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out out_table_gpvalue);
        string target_field = GPUtils.GetParamString(paramvalues, 3);
        int layer_number = GPUtils.GetParamInt(paramvalues, 4);
        bool active_only = GPUtils.GetParamBool(paramvalues, 5);
        bool overwrite = GPUtils.GetParamBool(paramvalues, 6);
        
        IGPValue pCell2DGPValue = null;
        // Parameters 7 to 9 keep their GP values as well, because the configuration lookup below
        // is keyed on them.
        IFeatureClass pCell2DClass = GPUtils.GetParamFeatureClassAndGPValue(paramvalues, 7, out pCell2DGPValue);

        IGPValue pBasicGPValue = null;
        ITable pBasicTable = GPUtils.GetParamTableAndGPValue(paramvalues, 8, out pBasicGPValue);

        IGPValue pCellIndexGPValue = null;
        ITable pCellIndexTable = GPUtils.GetParamTableAndGPValue(paramvalues, 9, out pCellIndexGPValue);

        m_GPUtilities.UnpackGPValue(paramvalues.get_Element(10));

        //Check to make sure input line layer and cell2d layer have the same spatial reference
        IGeoDataset lineGeodataset = (IGeoDataset)m_FClass;
        IGeoDataset cell2dGeodataset = (IGeoDataset)pCell2DClass;

        ISpatialReference lineSpatRef = lineGeodataset.SpatialReference;
        ISpatialReference cellSpatRef = cell2dGeodataset.SpatialReference;

        // A mismatch stops the run before the target table is changed.
        if (!GPUtils.CompareSpatialRefs(lineSpatRef, cellSpatRef))
        {
          message.AddError(2, "Input Lines should have the same spatial reference as Cell2D features");
          return;
        }

        // Maps each layer tag to the GP value the user supplied, so that the configuration lookup
        // can bind CELL2D, CELLINDEX and BASIC to the chosen datasets.
        Hashtable pHashTable = new Hashtable();

        // Describes the three input datasets and the fields each one must supply. CELL2D needs IJ,
        // HydroID and HYDROCODE; CELLINDEX needs I, J, K, IJ and IJK; BASIC needs IBOUND, STRT and
        // IJK. Each field is added with its tag name as key.
        ApLayers pLayers = new ApLayersClass();
        ApFields fields;
        ApField field;
        string pstr = "";
        pLayer = new ApLayerClass();
        pLayer.TagName = "CELL2D";
        pLayer.ForInput = true;
        fields = pLayer.Fields;
        pstr = "IJ";
        field = new ApFieldClass();
        field.TagName = "IJ";
        field.MustExist = 3;
        fields.Add(ref field, ref pstr);

        pstr = "HydroID";
        field = new ApFieldClass();
        field.TagName = "HydroID";
        field.MustExist = 3;
        fields.Add(ref field, ref pstr);

        pstr = "HYDROCODE";
        field = new ApFieldClass();
        field.TagName = "HYDROCODE";
        field.MustExist = 3;
        fields.Add(ref field, ref pstr);

        // The layer is added under its own tag, which is the same key used in pHashTable.
        pstr = pLayer.TagName;
        pLayers.Add(ref pLayer, ref pstr);
        pHashTable.Add(pLayer.TagName, pCell2DGPValue);

        // pLayer and fields are reused for the next layer only after the previous layer has been
        // added to the collection.
        pLayer = new ApLayerClass();
        pLayer.TagName = "CELLINDEX";
        pLayer.ForInput = true;
        fields = pLayer.Fields;
        pstr = "I";
        field = new ApFieldClass();
        field.TagName = pstr;
        field.MustExist = 3;
        fields.Add(ref field, ref pstr);

        pstr = "J";
        field = new ApFieldClass();
        field.TagName = pstr;
        field.MustExist = 3;
        fields.Add(ref field, ref pstr);

        pstr = "K";
        field = new ApFieldClass();
        field.TagName = pstr;
        field.MustExist = 3;
        fields.Add(ref field, ref pstr);

        pstr = "IJ";
        field = new ApFieldClass();
        field.TagName = pstr;
        field.MustExist = 3;
        fields.Add(ref field, ref pstr);

        pstr = "IJK";
        field = new ApFieldClass();
        field.TagName = pstr;
        field.MustExist = 3;
        fields.Add(ref field, ref pstr);

        pstr = pLayer.TagName;
        pLayers.Add(ref pLayer, ref pstr);
        pHashTable.Add(pLayer.TagName, pCellIndexGPValue);

        pLayer = new ApLayerClass();
        pLayer.TagName = "BASIC";
        pLayer.ForInput = true;
        fields = pLayer.Fields;
        pstr = "IBOUND";
        field = new ApFieldClass();
        field.TagName = pstr;
        field.MustExist = 3;
        fields.Add(ref field, ref pstr);

        pstr = "STRT";
        field = new ApFieldClass();
        field.TagName = pstr;
        field.MustExist = 3;
        fields.Add(ref field, ref pstr);

        pstr = "IJK";
        field = new ApFieldClass();
        field.TagName = pstr;
        field.MustExist = 3;
        fields.Add(ref field, ref pstr);

        pstr = pLayer.TagName;
        pLayers.Add(ref pLayer, ref pstr);
        pHashTable.Add(pLayer.TagName, pBasicGPValue);

        string status = "";
        // Any problem resolving the layers is reported through status; an empty status means all
        // three were resolved.
        ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, pHashTable, ref status);
        if (status.Length > 0)
        {
          message.AddError(2, status);
          return;
        }

        // Cell2D feature
        int cell2d_field_cnt = 0;
        // Indexes start at -1, so a field the helper cannot resolve leaves the sentinel in place.
        // Only the IJ index is checked here because it is the only Cell2D index passed to the
        // worker.
        int cell2d_idx_ij = -1;
        SharedFeatures.GetCell2DFieldIdx(pLayers, pCell2DClass, out cell2d_field_cnt, out cell2d_idx_ij);

        if (cell2d_idx_ij == -1)
        {
          message.AddError(2, "Could not find Cell2D feature class fields.");
          return;
        }

        // Basic Table
        int basic_idx_ijk = -1, basic_idx_ibound = -1, basic_idx_strt = -1;
        // STRT is resolved but not required: only the IJK and IBOUND indexes are passed to the
        // worker.
        SharedFeatures.GetBasicFieldIdx(pLayers, pBasicTable, out basic_idx_ijk, out basic_idx_ibound, out basic_idx_strt);

        if (basic_idx_ijk == -1 || basic_idx_ibound == -1)
        {
          message.AddError(2, "Could not find Basic table fields.");
          return;
        }
        // CellIndex Table
        int cellindex_idx_i = -1, cellindex_idx_j = -1, cellindex_idx_k = -1, cellindex_idx_ij = -1, cellindex_idx_ijk = -1;
        // All five CellIndex indexes must resolve, although only IJ and IJK reach the worker.
        SharedFeatures.GetCellIndexFieldIdx(pLayers, pCellIndexTable, out cellindex_idx_i, out cellindex_idx_j, out cellindex_idx_k, out cellindex_idx_ij, out cellindex_idx_ijk);

        if (cellindex_idx_i == -1 || cellindex_idx_j == -1 || cellindex_idx_k == -1 || cellindex_idx_ij == -1 || cellindex_idx_ijk == -1)
        {
          message.AddError(2, "Could not find CellIndex table fields.");
          return;
        }

        //if there is no SourceID field in the target table, add it
        int target_sourceid = target_table.FindField("SourceID");
        if (target_sourceid == -1)
        {
          message.AddWarning("Target Table should include a SourceID field");
          message.AddMessage("Adding SourceID field to Target Table");
          GPUtils.AddField(target_table, "SourceID", esriFieldType.esriFieldTypeInteger);
        }

        //check to make sure SourceID field was added
        target_sourceid = target_table.FindField("SourceID");
        if (target_sourceid == -1)
        {
          message.AddError(2, "Could not add SourceID field");
          return;
        }

        // Target Table
        int target_idx_ijk = target_table.FindField("IJK"), target_idx_ij = target_table.FindField("IJ");

        if (target_idx_ijk == -1 && target_idx_ij == -1)
        {
          message.AddError(2, "Target table should have an IJK or IJ field.");
          return;
        }

        if (target_idx_ijk != -1 && target_idx_ij != -1)
        {
          message.AddError(2, "Target table has both IJ and IJK fileds. Target table should have only one index field.");
          return;
        }

        // An IJ-only table has no layer column, so only layer 1 can be written. For example,
        // layer_number 3 with an IJ target is refused.
        if (target_idx_ijk == -1 && target_idx_ij != -1 && layer_number != 1)
        {
          message.AddError(2, "Target MODFLOW Table has IJ index. MODFLOW Layer ID(K) parameter must be 1");
          return;
        }

        // The table is cleared once every check has passed, so a refused run keeps its rows.
        if (overwrite)
        {
          GPUtils.ClearTable(target_table);
          message.AddMessage("Clearing target table");
        }

        // Booleans go to the worker as ints: active_only true gives iActive 1, and false gives 0.
        int iActive = 0;
        if (active_only)
          iActive = 1;

        // The overwrite flag is sent as the worker's lAppend argument: overwrite true gives 1, and
        // false gives 0.
        int iAppend = 0;
        if (overwrite)
          iAppend = 1;

        // The argument order must match the worker signature exactly. A false result becomes a
        // generic error, and the configuration is then not saved.
        if (!fnLinesToMODFLOW(m_FClass, idField, target_table, target_field, layer_number, iActive, iAppend, pBasicTable, pCellIndexTable, trackcancel, message, basic_idx_ijk, basic_idx_ibound, cellindex_idx_ij, cellindex_idx_ijk,
                          pCell2DClass, cell2d_idx_ij, target_sourceid, m_QFilter))
        {
          message.AddError(2, "Could not run Lines To MODFLOW.");
          return;
        }

        // Reached only after the worker succeeds; it writes the configuration node back to the
        // document at m_ahdName.
        m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
      }
      catch (Exception ex)
      {
        // Any exception from the steps above is reported as a single error carrying its message,
        // instead of propagating out of Execute.
        message.AddError(2, ex.Message);
      }
    }

    public IName FullName
    {
      get
      {
        // The factory is looked up by the same string that Name returns.
        IGPFunctionFactory functionFactory = new AHFunctionFactory();
        return (IName)functionFactory.GetFunctionName("LinesToMODFLOW");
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
      // The tool reports itself as licensed on every call.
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
        return "LinesToMODFLOW";
      }
    }

    /// <summary>
    /// Builds the parameter list and, as a side effect, sets the shared configuration state that
    /// Validate and Execute depend on.
    /// </summary>
    public IArray ParameterInfo
    {
      get
      {
        try
        {
          // Reading this property loads the configuration document and replaces the shared manager
          // and node name on every read.
          m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
          m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
          if (m_ahdName == null || m_ahdName.Length == 0)//Environment variable not specified
          {
            m_ahdName = GWConfig.GWConfig.GWXMlFile();
          }
          if (m_ahProjName == null || m_ahProjName.Length == 0)//Environment variable not specified
          {
            m_ahProjName = "";
          }

          m_apProgMgr = new ApProgWorkMgrClass();
          m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

          // Parameters are added in a fixed order. The array index, not DisplayOrder, is what
          // Validate and Execute use: 0 lines, 1 ID field, 2 target table, 3 target field, 4
          // layer, 5 active cells, 6 overwrite, 7 Cell2D, 8 Basic, 9 CellIndex, 10 output.
          IArray parameters = new ArrayClass();

          //Input lines
          IGPParameterEdit3 inputLayer = new GPParameterClass() as IGPParameterEdit3;
          inputLayer.DataType = new GPFeatureLayerTypeClass();
          inputLayer.Value = new GPFeatureLayerClass() as IGPValue;

          // Restricts the input to simple polyline feature classes.
          IGPFeatureClassDomain fcDomain = new GPFeatureClassDomainClass();
          fcDomain.AddFeatureType(esriFeatureType.esriFTSimple);
          fcDomain.AddType(esriGeometryType.esriGeometryPolyline);
          inputLayer.Domain = fcDomain as IGPDomain;

          inputLayer.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          inputLayer.DisplayName = "Input Line Features";
          inputLayer.Name = "in_lines";
          inputLayer.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
          inputLayer.DisplayOrder = 1;
          inputLayer.Domain = fcDomain as IGPDomain;
          parameters.Add(inputLayer);

          //Unique ID Field
          IGPParameterEdit3 uniqueField = new GPParameterClass() as IGPParameterEdit3;
          IGPChoiceList fieldType = new FieldTypeClass() as IGPChoiceList;
          uniqueField.DataType = (IGPDataType)fieldType;
          uniqueField.Value = new FieldClass();

          // The unique ID can be an integer, single, small integer or string field of the input
          // lines.
          IGPFieldDomain fieldDomain = new GPFieldDomainClass() as IGPFieldDomain;
          fieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
          fieldDomain.AddType(esriFieldType.esriFieldTypeSingle);
          fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
          fieldDomain.AddType(esriFieldType.esriFieldTypeString);

          uniqueField.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          uniqueField.DisplayName = "Unique ID Field";
          uniqueField.Name = "uniqueid_field";
          uniqueField.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
          // The dependency on in_lines supplies the fields offered for this parameter.
          uniqueField.AddDependency("in_lines");
          uniqueField.Domain = fieldDomain as IGPDomain;
          uniqueField.DisplayOrder = 2;
          parameters.Add(uniqueField);

          //Target table
          IGPParameterEdit3 inputTable = new GPParameterClass() as IGPParameterEdit3;
          inputTable.DataType = new GPTableViewTypeClass();
          inputTable.Value = new GPTableViewClass();
          inputTable.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          inputTable.DisplayName = "Target MODFLOW Table";
          inputTable.Name = "in_target_table";
          inputTable.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
          inputTable.DisplayOrder = 3;
          parameters.Add(inputTable);

          //Target Field (of InputTable)
          IGPParameterEdit3 targetField = new GPParameterClass() as IGPParameterEdit3;
          fieldType = new FieldTypeClass() as IGPChoiceList;
          targetField.DataType = (IGPDataType)fieldType;
          targetField.Value = new FieldClass();
          // Only double fields of the target table can be chosen as the target field.
          fieldDomain = new GPFieldDomainClass() as IGPFieldDomain;
          fieldDomain.AddType(esriFieldType.esriFieldTypeDouble);

          targetField.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          targetField.DisplayName = "Target Field";
          targetField.Name = "target_field";
          targetField.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
          targetField.AddDependency("in_target_table");
          targetField.Domain = fieldDomain as IGPDomain;
          targetField.DisplayOrder = 4;
          parameters.Add(targetField);

          //Layer Num
          IGPParameterEdit3 layernumField = new GPParameterClass() as IGPParameterEdit3;
          layernumField.DataType = new GPLongTypeClass();
          layernumField.Value = new GPLongClass();
          layernumField.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          layernumField.DisplayName = "MODFLOW Layer ID (K)";
          layernumField.Name = "layer_id";
          layernumField.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;

          // Layer K must be at least 1 and cannot be left empty.
          IGPNumericDomain gpNumDomain = new GPNumericDomainClass();
          gpNumDomain.LowLimit = 1.0;
          gpNumDomain.LowLimitInclusive = true;
          gpNumDomain.AllowEmpty = false;
          layernumField.Domain = gpNumDomain as IGPDomain;
          layernumField.DisplayOrder = 5;
          parameters.Add(layernumField);

          //Active cells option
          IGPParameterEdit3 activecellsoption = new GPParameterClass() as IGPParameterEdit3;
          activecellsoption.DataType = new GPBooleanTypeClass();
          activecellsoption.Value = new GPBooleanClass();
          IGPBoolean pBTrue = new GPBooleanClass();
          IGPBoolean pBFalse = new GPBooleanClass();
          pBTrue.Value = true;
          pBFalse.Value = false;

          // The coded values show the boolean as ACTIVE_CELLS or ALL_CELLS; the default set below
          // is true.
          IGPCodedValueDomain pCVD = new GPCodedValueDomainClass();
          pCVD.AddCode(pBTrue, "ACTIVE_CELLS");
          pCVD.AddCode(pBFalse, "ALL_CELLS");

          activecellsoption.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          activecellsoption.DisplayName = "Only Active Cells";
          activecellsoption.Name = "active_cells";
          activecellsoption.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
          activecellsoption.Domain = pCVD as IGPDomain;
          activecellsoption.Value = new GPBooleanTypeClass().CreateValue("true");
          activecellsoption.DisplayOrder = 6;
          parameters.Add(activecellsoption);

          //Overwrite Option
          IGPParameterEdit3 AppendOption = new GPParameterClass() as IGPParameterEdit3;
          AppendOption.DataType = new GPBooleanTypeClass();
          AppendOption.Value = new GPBooleanClass();
          pBTrue = new GPBooleanClass();
          pBFalse = new GPBooleanClass();
          pBTrue.Value = true;
          pBFalse.Value = false;
          pCVD = new GPCodedValueDomainClass();
          // OVERWRITE maps to true and APPEND to false. The default is true, so by default Execute
          // clears the target table.
          pCVD.AddCode(pBTrue, "OVERWRITE");
          pCVD.AddCode(pBFalse, "APPEND");

          AppendOption.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          AppendOption.DisplayName = "Overwrite";
          AppendOption.Name = "overwrite";
          AppendOption.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
          AppendOption.Domain = pCVD as IGPDomain;
          AppendOption.Value = new GPBooleanTypeClass().CreateValue("true");
          AppendOption.DisplayOrder = 7;
          parameters.Add(AppendOption);

          string status = "";

          // Each configuration-backed input needs its layer entry, and if CELL2D, BASIC or
          // CELLINDEX is missing, the whole property returns null. The string filled in by
          // GetApLayer is passed on to build the parameter.
          ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELL2D", ref status);
          if (pLayer == null) return null;
          IGPParameterEdit in_cell2d = ApConfigGP.GetGPParameterFromApLayer(status, pLayer, "in_cell2d", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
          in_cell2d.DisplayName = "Input Cell2D Features";
          in_cell2d.Category = "MODFLOW Layers/Tables";
          in_cell2d.DisplayOrder = 8;
          parameters.Add(in_cell2d);

          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref status);
          if (pLayer == null) return null;
          IGPParameterEdit in_basic = ApConfigGP.GetGPParameterFromApLayer(status, pLayer, "in_basic", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
          in_basic.DisplayName = "Input Basic Table";
          in_basic.Category = "MODFLOW Layers/Tables";
          in_basic.DisplayOrder = 9;
          parameters.Add(in_basic);

          pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref status);
          if (pLayer == null) return null;
          IGPParameterEdit in_cellindex = ApConfigGP.GetGPParameterFromApLayer(status, pLayer, "in_cellindex", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
          in_cellindex.DisplayName = "Input CellIndex Table";
          in_cellindex.DisplayOrder = 10;
          in_cellindex.Category = "MODFLOW Layers/Tables";
          parameters.Add(in_cellindex);

          // Derived output at index 10. Validate fills it with a clone of the target table value,
          // so the tool reports the modified input table as its output.
          IGPParameterEdit3 outputTable = new GPParameterClass() as IGPParameterEdit3;
          outputTable.DataType = new GPTableViewTypeClass();
          outputTable.Value = new GPTableViewClass();
          outputTable.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
          outputTable.DisplayName = "Output Target Table";
          outputTable.Name = "out_table";
          outputTable.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
          outputTable.DisplayOrder = 11;
          parameters.Add(outputTable);

          return parameters;
        }
        catch (Exception)
        {
          // Any failure while building the parameters also yields null rather than a partial list.
          return null;
        }
      }
    }

    public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
    {
      // The parameter definitions and the shared configuration state are built lazily on the first
      // call.
      if (m_Parameters == null)
        m_Parameters = ParameterInfo;
      IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

      IGPParameter gpParam;
      IGPValue gpValue;
      //Update in_cell2d parameters
      bool updatevalue = false;
      string status = "";
      // Same refill as in Execute: an input in error at index 7, 8 or 9 is replaced by the
      // configured dataset. Here validation runs again only if something was replaced.
      IGPMessage gpMessage = gpMessages.GetMessage(7);
      if (gpMessage.IsError())
      {
        gpParam = (IGPParameter)paramvalues.get_Element(7);
        gpValue = m_GPUtilities.UnpackGPValue(gpParam);
        ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELL2D", ref status);
        IGPValue pGPValue = ApConfigGP.GPValueFromApLayer(status, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
        m_GPUtilities.PackGPValue(pGPValue, (object)gpParam);
        updatevalue = true;
      }
      //Update in_basic parameters
      gpMessage = gpMessages.GetMessage(8);
      if (gpMessage.IsError())
      {
        gpParam = (IGPParameter)paramvalues.get_Element(8);
        gpValue = m_GPUtilities.UnpackGPValue(gpParam);
        ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref status);
        IGPValue pGPValue = ApConfigGP.GPValueFromApLayer(status, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
        m_GPUtilities.PackGPValue(pGPValue, (object)gpParam);
        updatevalue = true;
      }
      //Update in_cellindex parameters
      gpMessage = gpMessages.GetMessage(9);
      if (gpMessage.IsError())
      {
        gpParam = (IGPParameter)paramvalues.get_Element(9);
        gpValue = m_GPUtilities.UnpackGPValue(gpParam);
        ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref status);
        IGPValue pGPValue = ApConfigGP.GPValueFromApLayer(status, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
        m_GPUtilities.PackGPValue(pGPValue, (object)gpParam);
        updatevalue = true;
      }
      //If any inputs were updated, re-validate
      if (updatevalue)
        gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

      //Clone target table - the output is the input
      gpParam = (IGPParameter)paramvalues.get_Element(2);
      gpValue = m_GPUtilities.UnpackGPValue(gpParam);
      var pClone = (IClone)gpValue;
      var pNewGPValue = (IGPValue)pClone.Clone();
      // Packing a clone rather than the same object gives parameter 10 its own value instance.
      gpParam = (IGPParameter)paramvalues.get_Element(10);
      m_GPUtilities.PackGPValue(pNewGPValue, (object)gpParam);

      var gpMessages2 = (IGPMessage)gpMessages;
      if (gpMessages2.IsError())
        return gpMessages;
      else
        return gpMessages;
    }
    #endregion    
  }
}
