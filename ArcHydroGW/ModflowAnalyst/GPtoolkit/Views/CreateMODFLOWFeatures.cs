using System;
using System.Collections;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.APWR.ArcHydroGPTools;
using ApFramework9;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Views
{
    /// <summary>
    /// Summary description for CreateMODFLOWFeatures.
    /// </summary>
    [Guid("12cb5022-54ce-47c4-917b-a9f272ed6c78")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Views.MakeModflowFeatureLayer")]
    public class CreateMODFLOWFeatures : ESRI.ArcGIS.Geoprocessing.IGPFunction
    {
        /// <summary>
        /// Relative metadata file name, handed back unchanged by the MetadataFile property.
        /// </summary>
        private string m_metadatafile = @"CreateMODFLOWFeatures.xml";
        /// <summary>
        /// Parameter definitions, filled on the first Validate call from ParameterInfo and then
        /// reused as the reference set for every InternalValidate call, including those in Execute.
        /// </summary>
        private ESRI.ArcGIS.esriSystem.IArray m_Parameters = null;
        /// <summary>
        /// Shared utility object used throughout to unpack, open, validate, delete and add GP
        /// values, so every method works through the same instance.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessing.IGPUtilities m_GPUtilities;

        /// <summary>
        /// Passes every argument unchanged to AHGW_Worker.Worker.fnCreateMFFeatures; COM objects
        /// are marshalled as IUnknown and the flags go as 0/1 integers. A false result makes
        /// Execute stop before adding the output to the map or saving the configuration.
        /// </summary>
        private static bool fnCreateMFFeatures([MarshalAs(UnmanagedType.IUnknown)] object ipInputFC, [MarshalAs(UnmanagedType.IUnknown)] object ipMFTable, [MarshalAs(UnmanagedType.IUnknown)] object ipBasicTable, [MarshalAs(UnmanagedType.IUnknown)] object ipIndexTable, [MarshalAs(UnmanagedType.IUnknown)] object ipEnvMgr, [MarshalAs(UnmanagedType.IUnknown)] object ipGPUtil, [MarshalAs(UnmanagedType.IUnknown)] object pGPTrackCancel, [MarshalAs(UnmanagedType.IUnknown)] object ipOutputValue, [MarshalAs(UnmanagedType.IUnknown)] object ipGPMessages, string szFields, string szSQLExpression, string szTableName, string szBasicTableName, string szIndexTableName, string szFCIndex, string szTableIndex, [MarshalAs(UnmanagedType.IUnknown)] object UnionTable, string szUnionTable, Int32 lActive, Int32 nLayerNum, Int32 nVersion92) => AHGW_Worker.Worker.fnCreateMFFeatures(ipInputFC, ipMFTable, ipBasicTable, ipIndexTable, ipEnvMgr, ipGPUtil, pGPTrackCancel, ipOutputValue, ipGPMessages, szFields, szSQLExpression, szTableName, szBasicTableName, szIndexTableName, szFCIndex, szTableIndex, UnionTable, szUnionTable, lActive, nLayerNum, nVersion92);

        // flags to determine if the index field is IJ or IJK for those features and tables
        // we look for IJK first, IJ second
        private Int32 idx_Feature_IJK = -1;
        private Int32 idx_Feature_IJ = -1;
        /// <summary>
        /// Set only inside Validate and read in Execute, so they keep the values from the most
        /// recent Validate call on this instance; FindField reports -1 for a field that is not
        /// there.
        /// </summary>
        private Int32 idx_Table_IJK = -1;
        private Int32 idx_Table_IJ = -1;
        /// <summary>
        /// Path of the XML configuration document, taken from the "ahgwdocument" environment value
        /// or, when that is missing or empty, from GWConfig; Execute saves the configuration node
        /// back to this file.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name from the "ahgwprojectname" environment value, or an empty string when it is
        /// not set.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Created and loaded in ParameterInfo; Execute and the ApConfigGP calls depend on it, so
        /// ParameterInfo must have run on this instance first.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Configuration node name returned by LoadXml, used both for config lookups and when
        /// saving the node back.
        /// </summary>
        private string m_configNodeName;
        /// <summary>
        /// Geoprocessor kept only for reading the environment values in ParameterInfo.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;

        public CreateMODFLOWFeatures()
        {
            // instantiate GP Utility class
            m_GPUtilities = new GPUtilitiesClass();
            // A separate Geoprocessor is created here; GetIBoundUnion uses its own local instance
            // for tool calls.
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #region IGPFunction Members

        /// <summary>
        /// No custom dialog class id is supplied for this tool.
        /// </summary>
        public UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Create MODFLOW Features"; }
        }

        /// <summary>
        /// Validates first and, when the Basic (index 3) or CellIndex (index 4) parameter is in
        /// error, substitutes the configured layer and validates again. It then reads the nine
        /// parameter values by their position in the parameter array and calls the worker. Each
        /// failure adds one error to the messages and returns, without throwing.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // use this for validation
            IGPMessages iValidateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues,
                false, false, envMgr);

            // The worker takes the version as an integer, so the boolean becomes 1 or 0 here.
            bool bVersion92 = GWConfig.GWConfig.IsVersion92();
            Int32 lVersion92;
            if (bVersion92)
                lVersion92 = 1;
            else
                lVersion92 = 0;

            // Used twice: first as a "values were substituted, re-validate" flag, then as a
            // "report errors and stop" flag.
            Boolean bValidated = false;

            // grab input Basic and CellIndex table and derive the output table name
            IGPParameter pGPParam;
            string sExtMsg = "";

            // see if we got errors to oblige configs that might not exist in the xml properties
            IGPMessage iMessage = (IGPMessage)iValidateMessages;
            // Message positions follow the parameter array order, so message 3 belongs to in_basic
            // and message 4 to in_cellindex.
            iMessage = iValidateMessages.GetMessage(3);

            if (iMessage.IsError())
            {
                // unpack the GP value
                pGPParam = (IGPParameter)paramvalues.get_Element(3);
                // The parameter's value is replaced by the one built from the configured BASIC
                // layer, so an empty or invalid user entry falls back to the configuration.
                m_GPUtilities.UnpackGPValue((IGPParameter)pGPParam);
                // get an ApLayer (but a dependency passses)
                ApLayer pAPLayerB = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref sExtMsg);
                IGPValue pGPValue = ApConfigGP.GPValueFromApLayer(sExtMsg, pAPLayerB, esriGPParameterDirection.esriGPParameterDirectionInput);
                m_GPUtilities.PackGPValue(pGPValue, pGPParam);

                // set the flag to re-validate
                bValidated = true;
            }
            
            // Same substitution for the CellIndex parameter, this time using the CELLINDEX layer
            // from the configuration.
            iMessage = iValidateMessages.GetMessage(4);
            if (iMessage.IsError())
            {
                // unpack the GP value
                pGPParam = (IGPParameter)paramvalues.get_Element(4);
                m_GPUtilities.UnpackGPValue((IGPParameter)pGPParam);
                // get an ApLayer (but a dependency passses)
                ApLayer pAPLayerCellIndex = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref sExtMsg);
                IGPValue pGPValue = ApConfigGP.GPValueFromApLayer(sExtMsg, pAPLayerCellIndex, esriGPParameterDirection.esriGPParameterDirectionInput);
                m_GPUtilities.PackGPValue(pGPValue, pGPParam);

                // set the flag to re-validate
                bValidated = true;
            }

            // re-validate (for now do not get the warnings, too much traffic will appear when hitting refresh
            if (bValidated)
                iValidateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues,
                    false, false, envMgr);

            // reset the validate flag, checking if we got problems from the config INFO
            bValidated = false;

            // we check if some of the gp config messages is not error status (meaning some Layer might be a problem
            IGPMessage iMessageB = iValidateMessages.GetMessage(3);
            // Errors that remain after substitution mean neither the user nor the configuration
            // provided a usable table.
            if (iMessageB.IsError())
            {
                message.AddError(2, "in_basic not defined properly");
                bValidated = true;
            }

            IGPMessage iMessageC = iValidateMessages.GetMessage(4);
            if (iMessageC.IsError())
            {
                message.AddError(2, "in_cellindex not defined properly");
                bValidated = true;
            }

            // Both checks run before returning, so a run with two bad tables reports both errors
            // at once.
            if (bValidated)
                return;

            // do the real execution
            if (!iMessageC.IsError())
                try
                {
                    Geoprocessor gp = new Geoprocessor();
                    IGPParameter pParam = (IGPParameter)paramvalues.get_Element(0);
                    // The text of the features parameter is read but the worker receives the
                    // decoded feature class instead.
                    string szValue = pParam.Value.GetAsText();
                    IGPValue gpvFeatures = m_GPUtilities.UnpackGPValue(pParam);
                    IFeatureClass pFeatureClassInput;
                    IQueryFilter pQueryInput;
                    // Decodes the layer value into its feature class and query filter; a null
                    // feature class means the input could not be opened.
                    m_GPUtilities.DecodeFeatureLayer(gpvFeatures, out pFeatureClassInput, out pQueryInput);
                    if (pFeatureClassInput == null)
                    {
                        message.AddError(2, "Could not open input Features dataset.");
                        return;
                    }

                    pParam = (IGPParameter)paramvalues.get_Element(1);
                    // The table's text name is passed to the worker next to the opened table.
                    string szTableName = pParam.Value.GetAsText();
                    IGPValue gpvModflowTable = m_GPUtilities.UnpackGPValue(pParam);
                    IDataset pDatasetTable = (IDataset)m_GPUtilities.OpenDataset(gpvModflowTable);
                    ITable pTableModflow = (ITable)pDatasetTable;
                    if (pTableModflow == null)
                    {
                        message.AddError(2, "Could not open input MODFLOW table.");
                        return;
                    }

                    pParam = (IGPParameter)paramvalues.get_Element(2);
                    string szFields = pParam.Value.GetAsText();

                    // optional tables for the custom extraction
                    pParam = (IGPParameter)paramvalues.get_Element(3);
                    string szBasicTableName = pParam.Value.GetAsText();
                    IGPValue gpvBasicTable = null;
                    IDataset pBasicDataset = null;
                    ITable pBasicTable = null;
                    // An empty Basic table name leaves the value, dataset and table null, and
                    // those nulls go on into the layer hashtable and the worker call.
                    if (szBasicTableName.Length > 0)
                    {
                        gpvBasicTable = m_GPUtilities.UnpackGPValue(pParam);
                        pBasicDataset = (IDataset)m_GPUtilities.OpenDataset(gpvBasicTable);
                        pBasicTable = (ITable)pBasicDataset;
                        if (pBasicTable == null)
                        {
                            message.AddError(2, "Could not open the Basic table.");
                            return;
                        }
                    }

                    pParam = (IGPParameter)paramvalues.get_Element(4);
                    string szIndexTableName = pParam.Value.GetAsText();
                    IGPValue gpvIndexTable = null;
                    IDataset pIndexDataset = null;
                    ITable pIndexTable = null;
                    // The CellIndex table follows the same rule: it is opened only when its text
                    // is non-empty.
                    if (szIndexTableName.Length > 0)
                    {
                        gpvIndexTable = m_GPUtilities.UnpackGPValue(pParam);
                        pIndexDataset = (IDataset)m_GPUtilities.OpenDataset(gpvIndexTable);
                        pIndexTable = (ITable)pIndexDataset;
                        if (pIndexTable == null)
                        {
                            message.AddError(2, "Could not open the Index table.");
                            return;
                        }
                    }

                    pParam = (IGPParameter)paramvalues.get_Element(5);
                    IGPValue gpvOutput = m_GPUtilities.UnpackGPValue(pParam);
                    // if the gp tool has set "overwrite output" then we handle the deletion first
                    IGeoProcessorSettings gpSettings = (IGeoProcessorSettings)envMgr;
                    // With the environment's overwrite setting on, an existing output is deleted
                    // before the worker runs; otherwise an existing output ends the run with an
                    // error.
                    if (gpSettings.OverwriteOutput)
                    {
                        if (m_GPUtilities.Exists(gpvOutput))
                            m_GPUtilities.Delete(gpvOutput);
                    }
                    else
                    {
                        if (m_GPUtilities.Exists(gpvOutput))
                        {
                            message.AddError(2, "Output already exists.");
                            return;
                        }
                    }

                    pParam = (IGPParameter)paramvalues.get_Element(6);
                    // Filter text is passed on as is; an empty expression is passed as an empty
                    // string.
                    string szSQLExpression = pParam.Value.GetAsText();

                    pParam = (IGPParameter)paramvalues.get_Element(7);
                    string szLayer = pParam.Value.GetAsText();
                    int lLayer;
                    // An empty layer text means layer 0. Text that is not an integer, such as
                    // "2a", ends execution with no error message added.
                    if (szLayer == "")
                        lLayer = 0;
                    else
                        if (!Int32.TryParse(szLayer, out lLayer))
                            return;

                    pParam = (IGPParameter)paramvalues.get_Element(8);
                    string szActive = pParam.Value.GetAsText();
                    // Convert.ToBoolean accepts only "true" or "false" (case-insensitive); any
                    // other text throws, and the catch below turns that into an error message.
                    Boolean bActive = System.Convert.ToBoolean(szActive);
                    Int32 lActive = 0;
                    if (bActive)
                        lActive = 1;

                    // now derive the union layer requested
                    // formulate hashtable to contain gpvalue pointers
                    Hashtable htParms = new Hashtable();
                    // now build the list of input parameters that will be needed to generate the source for the execution process
                    ApLayers pLayers = new ApLayersClass();
                    // set up the temporary layer for the cell index
                    ApLayer pAPLayerCellIndex = new ApLayerClass();
                    // Temporary CELLINDEX layer that describes the fields I, J, K, IJ and IJK,
                    // each flagged with MustExist 3.
                    pAPLayerCellIndex.TagName = "CELLINDEX";
                    pAPLayerCellIndex.ForInput = true;
                    //      set up some fields needed by the layer to derive the output via ApConfigGP - wow, that is kind of lame
                    ApFields pCIFields = pAPLayerCellIndex.Fields;
                    string sTagName = "I";
                    ApField pField = new ApFieldClass();
                    pField.TagName = sTagName;
                    pField.MustExist = (Int16)3;
                    pCIFields.Add(ref pField, ref sTagName);
                    sTagName = "J";
                    pField = new ApFieldClass();
                    pField.TagName = sTagName;
                    pField.MustExist = (Int16)3;
                    pCIFields.Add(ref pField, ref sTagName);
                    sTagName = "K";
                    pField = new ApFieldClass();
                    pField.TagName = sTagName;
                    pField.MustExist = (Int16)3;
                    pCIFields.Add(ref pField, ref sTagName);
                    sTagName = "IJ";
                    pField = new ApFieldClass();
                    pField.TagName = sTagName;
                    pField.MustExist = (Int16)3;
                    pCIFields.Add(ref pField, ref sTagName);
                    sTagName = "IJK";
                    pField = new ApFieldClass();
                    pField.TagName = sTagName;
                    pField.MustExist = (Int16)3;
                    pCIFields.Add(ref pField, ref sTagName);
                    // add ApLayer to pLayers
                    sTagName = pAPLayerCellIndex.TagName;
                    // Registered under its own tag, the same key used for the hashtable entry that
                    // follows.
                    pLayers.Add(ref pAPLayerCellIndex, ref sTagName);
                    // add GPValue to the hashtables
                    htParms.Add(pAPLayerCellIndex.TagName, gpvIndexTable);

                    // set up the temporary layer for the basic_grid
                    ApLayer pAPLayerBasic = new ApLayerClass();
                    // Temporary BASIC layer that describes the fields IBOUND, STRT and IJK, built
                    // the same way as the CellIndex one.
                    pAPLayerBasic.TagName = "BASIC";
                    pAPLayerBasic.ForInput = true;
                    //      set up some fields needed by the layer to derive the output via ApConfigGP - wow, that is kind of lame
                    ApFields pBasicFields = pAPLayerBasic.Fields;
                    sTagName = "IBOUND";
                    pField = new ApFieldClass();
                    pField.TagName = sTagName;
                    pField.MustExist = (Int16)3;
                    pBasicFields.Add(ref pField, ref sTagName);
                    sTagName = "STRT";
                    pField = new ApFieldClass();
                    pField.TagName = sTagName;
                    pField.MustExist = (Int16)3;
                    pBasicFields.Add(ref pField, ref sTagName);
                    sTagName = "IJK";
                    pField = new ApFieldClass();
                    pField.TagName = sTagName;
                    pField.MustExist = (Int16)3;
                    pBasicFields.Add(ref pField, ref sTagName);

                    // add ApLayer to pLayers
                    sTagName = pAPLayerBasic.TagName;
                    pLayers.Add(ref pAPLayerBasic, ref sTagName);
                    // add GPValue to the hashtables
                    htParms.Add(pAPLayerBasic.TagName, gpvBasicTable);

                    // derive the gp output
                    string szExtMsg = "";
                    // Any text returned in szExtMsg is treated as failure and reported word for
                    // word.
                    ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, htParms, ref szExtMsg);
                    if (szExtMsg.Length > 0)
                    {
                        message.AddError(2, szExtMsg);
                        return;
                    }

                    // assess if we got IJ or IJK indexing for both the features and tables
                    String szIndexFC = "";
                    String szIndexTable = "";

                    // An index type is chosen only when exactly one of the two fields was found.
                    // For example, features with IJ at position 4 and no IJK give "IJ". When both
                    // or neither are found the string stays empty, which Validate already reports
                    // as an error.
                    if ((idx_Feature_IJK != -1) & (idx_Feature_IJ == -1))
                        szIndexFC = "IJK";
                    else if ((idx_Feature_IJK == -1) & (idx_Feature_IJ != -1))
                        szIndexFC = "IJ";

                    // The table index uses the same exactly-one rule; the two conditions exclude
                    // each other, so at most one assignment happens.
                    if ((idx_Table_IJK != -1) & (idx_Table_IJ == -1))
                        szIndexTable = "IJK";
                    if ((idx_Table_IJK == -1) & (idx_Table_IJ != -1))
                        szIndexTable = "IJ";

                    // the special case of union table
                    ITable pUnionTable = null;
                    String szUnionTable = "";
                    // The IBOUND union is built only for active cells on layer 0 when both
                    // features and table use IJ, because only then must several layered rows be
                    // reduced to one per IJ cell.
                    if ((lActive == 1) && (lLayer == 0) && (szIndexFC == "IJ") && (szIndexTable == "IJ"))
                    {
                        // first grab the workspace for the grids
                        String szWorkspace = pBasicDataset.Workspace.PathName;

                        // now create the special temporary union layer we need for the overall JOIN
                        pUnionTable = GetIBoundUnion(pBasicTable, pIndexTable, szWorkspace, ref iValidateMessages);
                        if (pUnionTable == null)
                        {
                            message.AddError(2, "Could not create the IBOUND union table.");
                            return;
                        }

                        // grab the name of the layer
                        IDataset pIDataset = (IDataset)pUnionTable;
                        // The union table's bare dataset name is passed to the worker next to the
                        // table object.
                        IName pIName = pIDataset.FullName;
                        IDatasetName pIDatasetName = (IDatasetName)pIName;
                        szUnionTable = pIDatasetName.Name;
                    }

                    // Every opened object, name, index type and flag goes to the worker in one
                    // call; optional tables may be null and the union table is null outside the
                    // case above.
                    bool bSuccess = fnCreateMFFeatures(pFeatureClassInput, pTableModflow, pBasicTable, pIndexTable,
                        envMgr, m_GPUtilities, trackcancel, gpvOutput, message,
                        szFields, szSQLExpression, szTableName, szBasicTableName, szIndexTableName, szIndexFC, szIndexTable, pUnionTable, szUnionTable, lActive, lLayer, lVersion92);

                    if (!bSuccess)
                        return;

                    // Adding to the map happens only where the utilities report that a map is
                    // available.
                    if (m_GPUtilities.CanAddToMap())
                    {
                        // also, update the document by adding the new/updated layer to the document
                        IGPValue newGPValue;
                        IGPParameter p = (IGPParameter)paramvalues.get_Element(5);
                        string val = p.Value.GetAsText();
                        // The output path is wrapped as a feature layer value, and the layer is
                        // named after the path with its folder and extension removed. For example,
                        // "out\cells.shp" becomes "cells".
                        newGPValue = m_GPUtilities.CreateParameterValue(val, new GPFeatureLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput);

                        // also need to strip the path since the IGPUtilities doesn't seem to
                        string newVal = ArcHydroGW.Utilities.StringHelper.StripPathFromFilename(val);

                        // now strip the extension
                        string newValb = ArcHydroGW.Utilities.StringHelper.StripExtensionFromFilename(newVal);

                        m_GPUtilities.PackGPValue(newGPValue, p);                      
                        // Re-packing the parameter before AddToMap makes the parameter point at
                        // the new layer value.
                        m_GPUtilities.AddToMap(newGPValue, newValb, false, null);
                    }

                    // write ahd config back
                    m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);

                    // refresh the map view
                    m_GPUtilities.RefreshView();
                }
                catch (Exception e)
                {
                    // Any exception in the run becomes a single error message holding its text.
                    message.AddError(2, e.Message);
                }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // The function name comes from the toolbox's function factory under the same name
                // that the Name property returns.
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName(@"CreateMODFLOWFeatures");
            }
        }

        public object GetRenderer(IGPParameter pParam)
        {
            // we don't have a renderer
            return null;
        }

        public int HelpContext
        {
            get { return m_HelpContextID; }
        }
        /// <summary>
        /// Help topic id paired with the help file below.
        /// </summary>
        private int m_HelpContextID = 7330015;
        public string HelpFile
        {
            get { return m_szHelpFile; }
        }
        /// <summary>
        /// Compiled help file name returned by HelpFile.
        /// </summary>
        private string m_szHelpFile = "ArcHydroGW.chm";

        public bool IsLicensed()
        {
            // No licence check is performed; the tool always reports itself as licensed.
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
                return @"CreateMODFLOWFeatures";
            }
        }

        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get
            {
                try
                {
                    // get the XML Document & ProjetName of AH that the script runs with
                    // if the corresponding environment variables don't exist, default to the configured document with blank for project name
                    Object oResultahdName = m_gp.GetEnvironmentValue("ahgwdocument");
                    if (oResultahdName == null)
                        m_ahdName = "";
                    else
                        m_ahdName = (string)oResultahdName;

                    Object oResultProjectName = m_gp.GetEnvironmentValue("ahgwprojectname");
                    if (oResultProjectName == null)
                        m_ahProjName = "";
                    else
                        m_ahProjName = (string)oResultProjectName;
                    // open, fill out ADH names
                    if ((m_ahdName == null) || (m_ahdName.Length == 0))
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();

                    if ((m_ahProjName == null) || (m_ahProjName.Length == 0))
                        m_ahProjName = "";
                    // first load ahd (no gui)
                    m_apProgMgr = new ApProgWorkMgrClass();
                    // Loading the document both fills the program manager and returns the
                    // configuration node name used by all later ApConfigGP calls.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    // setup up a new output
                    IArray paramArray = new ArrayClass();

                    // first parameter
                    // the target features
                    IGPParameterEdit pIGPParamEdit;
                    String szExtMsg = "";
                    pIGPParamEdit = new GPParameterClass();
                    pIGPParamEdit.DataType = new GPFeatureLayerType();
                    // The features parameter accepts only simple feature classes with multipoint,
                    // point or polygon geometry.
                    IGPValue pGPValue = new GPFeatureLayerClass();
                    pIGPParamEdit.Value = pGPValue;
                    ApLayer pAPLayerFeature;
                    IGPFeatureClassDomain gpDomainFC = new GPFeatureClassDomainClass();
                    gpDomainFC.AddFeatureType(esriFeatureType.esriFTSimple);
                    gpDomainFC.AddType(esriGeometryType.esriGeometryMultipoint);
                    gpDomainFC.AddType(esriGeometryType.esriGeometryPoint);
                    gpDomainFC.AddType(esriGeometryType.esriGeometryPolygon);
                    pIGPParamEdit.Domain = gpDomainFC;
                    pIGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pIGPParamEdit.DisplayName = "Input Cell/Node Features";
                    pIGPParamEdit.Name = "in_features";
                    pIGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    // DisplayOrder only changes the dialog layout; Execute and Validate read
                    // values by their position in this array (0 features, 1 table, 2 fields, 3
                    // basic, 4 cellindex, 5 output, 6 filter, 7 layer, 8 active).
                    pIGPParamEdit.DisplayOrder = 1;
                    pIGPParamEdit.Domain = gpDomainFC;
                    paramArray.Add(pIGPParamEdit);

                    // second parameter
                    pIGPParamEdit = new GPParameterClass();
                    pIGPParamEdit.DataType = new GPTableViewType();
                    pIGPParamEdit.Value = new GPTableViewClass();
                    pIGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pIGPParamEdit.DisplayName = "Input MODFLOW Table";
                    pIGPParamEdit.Name = "in_table";
                    pIGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pIGPParamEdit.DisplayOrder = 2;
                    paramArray.Add(pIGPParamEdit);

                    // third parameter
                    IGPDataType gpDataTypeString = new FieldTypeClass();
                    // Fields are a multivalue of field-type members, listed through the custom
                    // field list control and drawn from in_table by way of the dependency.
                    IGPMultiValue gpValueList = new GPMultiValueClass();
                    gpValueList.MemberDataType = gpDataTypeString;
                    IGPMultiValueType gpMultiValueType = new GPMultiValueTypeClass();
                    gpMultiValueType.MemberDataType = gpDataTypeString;
                    //      set up a ControlCLSID listcontrol to allow listing of Fields of the Cells Table
                    UID uControlCLSID = ArcHydroGW.Utilities.GPUtils.GetMdFieldListControlUID();

                    pIGPParamEdit = new GPParameterClass();
                    pIGPParamEdit.DataType = gpMultiValueType;
                    pIGPParamEdit.Value = gpValueList;
                    pIGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pIGPParamEdit.DisplayName = "MODFLOW Table Fields of Interest";
                    pIGPParamEdit.Name = "fields";
                    pIGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pIGPParamEdit.ControlCLSID = uControlCLSID;
                    pIGPParamEdit.AddDependency("in_table");
                    pIGPParamEdit.DisplayOrder = 4;
                    paramArray.Add(pIGPParamEdit);

                    // fourth parameter
                    pAPLayerFeature = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "BASIC", ref szExtMsg);
                    // A configuration without a BASIC layer makes ParameterInfo return null
                    // instead of a partial array.
                    if (pAPLayerFeature == null)
                        return null;
                    // The parameter's data type and value come from the configured layer, and only
                    // its labels and order are set here.
                    pIGPParamEdit = ApConfigGP.GetGPParameterFromApLayer(szExtMsg, pAPLayerFeature, "in_basic",
                        esriGPParameterDirection.esriGPParameterDirectionInput, 
                        esriGPParameterType.esriGPParameterTypeRequired);
                    pIGPParamEdit.DisplayName = "Input Basic Table";
                    pIGPParamEdit.Category = "MODFLOW Tables";
                    pIGPParamEdit.DisplayOrder = 5;
                    paramArray.Add(pIGPParamEdit);

                    // fifth parameter
                    pAPLayerFeature = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "CELLINDEX", ref szExtMsg);
                    // The same rule applies to the CELLINDEX layer: if it is missing, no
                    // parameters are returned.
                    if (pAPLayerFeature == null)
                        return null;
                    pIGPParamEdit = ApConfigGP.GetGPParameterFromApLayer(szExtMsg, pAPLayerFeature, "in_cellindex",
                        esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    pIGPParamEdit.DisplayName = "Input CellIndex Table";
                    pIGPParamEdit.DisplayOrder = 6;
                    pIGPParamEdit.Category = "MODFLOW Tables";
                    paramArray.Add(pIGPParamEdit);

                    // sixth parameter
                    pIGPParamEdit = new GPParameterClass();
                    pIGPParamEdit.DataType = new GPFeatureLayerType();
                    pIGPParamEdit.Value = new GPFeatureLayerClass();
                    // Output FGDB MODFlow Feature Class
                    pIGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pIGPParamEdit.DisplayName = "Output MODFLOW Feature Class";
                    pIGPParamEdit.Name = "out_features";
                    pIGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    // The output depends on in_features, linking it to the input feature layer.
                    pIGPParamEdit.AddDependency("in_features");
                    pIGPParamEdit.DisplayOrder = 7;
                    paramArray.Add(pIGPParamEdit);

                    // seventh parameter
                    pIGPParamEdit = new GPParameterClass();
                    // The SQL expression is built against in_table through its dependency; Execute
                    // passes its text to the worker.
                    pIGPParamEdit.DataType = new GPSQLExpressionType();
                    pIGPParamEdit.Value = new GPSQLExpressionClass();
                    // Filtering Expression
                    pIGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pIGPParamEdit.DisplayName = "Additional Filtering Expression";
                    pIGPParamEdit.Name = "filter";
                    pIGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pIGPParamEdit.AddDependency("in_table");
                    pIGPParamEdit.DisplayOrder = 3;
                    paramArray.Add(pIGPParamEdit);

                    // eighth parameter
                    pIGPParamEdit = new GPParameterClass();
                    // An optional long value; Execute treats an empty value as layer 0.
                    pIGPParamEdit.DataType = new GPLongType();
                    pIGPParamEdit.Value = new GPLong();
                    // Layer
                    pIGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pIGPParamEdit.DisplayName = "Grid Layer (K)";
                    pIGPParamEdit.Name = "grid_layer";
                    pIGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pIGPParamEdit.DisplayOrder = 7;
                    paramArray.Add(pIGPParamEdit);

                    // ninth parameter
                    pIGPParamEdit = new GPParameterClass();
                    pIGPParamEdit.DataType = new GPBooleanType();
                    pIGPParamEdit.Value = new GPBoolean();

                    // build some condition types up first
                    IGPBoolean gpTrue = new GPBoolean();
                    IGPBoolean gpFalse = new GPBoolean();
                    gpTrue.Value = true;
                    gpFalse.Value = false;
                    // Maps true to ACTIVE_CELLS and false to ALL_CELLS, so the keyword text shows
                    // in the tool while Execute receives "true" or "false".
                    IGPCodedValueDomain gpBoolDomain = new GPCodedValueDomainClass();
                    gpBoolDomain.AddCode((IGPValue)gpTrue, "ACTIVE_CELLS");
                    gpBoolDomain.AddCode((IGPValue)gpFalse, "ALL_CELLS");

                    // condition
                    pIGPParamEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pIGPParamEdit.DisplayName = "Only Active Cells";
                    pIGPParamEdit.Name = "active_cells";
                    pIGPParamEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pIGPParamEdit.Domain = gpBoolDomain;

                    // this is weird, but its how the ESRI helps indicate it's done
                    pIGPParamEdit.Value = new GPBooleanType().CreateValue("true");
                    paramArray.Add(pIGPParamEdit);


                    return paramArray;
                }
                catch (System.Exception)
                {
                    // Any failure while building parameters, including loading the configuration,
                    // makes the property return null.
                    return null;
                }
            }
        }

        /// <summary>
        /// Runs the standard internal validation and then adds tool-specific errors. Message
        /// objects are returned even when errors are present, and null only when an exception
        /// occurs.
        /// </summary>
        public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            try
            {
                // only initialize if null
                if (m_Parameters == null)
                    m_Parameters = this.ParameterInfo;

                IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues,
                    updateValues, true, envMgr);

                IWorkspace pFcWorkspace = null;
                IWorkspace pTableWorkspace = null;

                // check that the workspace of the input features and the modflow table are the same
                // grab the target feaures
                IGPParameter pParam = (IGPParameter)paramvalues.get_Element(0);
                IGPValue gpvFeatures = m_GPUtilities.UnpackGPValue(pParam);
                IClone pClone = (IClone)gpvFeatures;
                // The features value is cloned and the clone is decoded; an empty value skips the
                // feature checks.
                IGPValue gpvClone = (IGPValue)pClone.Clone();
                if (!gpvClone.IsEmpty())
                {
                    IFeatureClass pFeatureClassInput;
                    IQueryFilter pQueryInput;
                    m_GPUtilities.DecodeFeatureLayer(gpvClone, out pFeatureClassInput, out pQueryInput);

                    if (pFeatureClassInput != null)
                    {
                        IDataset pDataset = (IDataset)pFeatureClassInput;
                        pFcWorkspace = (IWorkspace)pDataset.Workspace;

                        // now check if the fields we need are actually there
                        idx_Feature_IJK = pFeatureClassInput.FindField("IJK");
                        idx_Feature_IJ = pFeatureClassInput.FindField("IJ");
                    }
                }

                // grab the Modflow table table
                pParam = (IGPParameter)paramvalues.get_Element(1);
                IGPValue gpvTableModflow = m_GPUtilities.UnpackGPValue(pParam);
                pClone = (IClone)gpvTableModflow;
                // The table value is cloned and checked the same way; its IJ/IJK positions are
                // recorded only when a table is given.
                IGPValue gpvTableClone = (IGPValue)pClone.Clone();
                if (!gpvTableClone.IsEmpty())
                {
                    IDataset pDatasetTable = (IDataset)m_GPUtilities.OpenDataset(gpvTableClone);
                    pTableWorkspace = (IWorkspace)pDatasetTable.Workspace;

                    // now check if the fields we need are actually there
                    ITable pTableModflow = (ITable)pDatasetTable;
                    idx_Table_IJK = pTableModflow.FindField("IJK");
                    idx_Table_IJ = pTableModflow.FindField("IJ");
                }

                // now check the workspaces
                if ((pFcWorkspace != null) && (pTableWorkspace != null))
                {
                    // The two workspace objects are compared by reference.
                    if (pFcWorkspace != pTableWorkspace)
                    {
                        string szMsg = @"Input features and MODFLOW table need ";
                        szMsg += "to be in the same workspace.";
                        validateMsgs.AddError(2, szMsg);
                    }

                    // next check if there are some kind of problems in figuring out the join field for
                    // the index
                    if ((idx_Feature_IJK == -1) & (idx_Feature_IJ == -1))
                        validateMsgs.AddError(2, @"MODFLOW Features are missing an IJK or IJ index");
                    if ((idx_Feature_IJK != -1) & (idx_Feature_IJ != -1))
                        validateMsgs.AddError(2, @"MODFLOW Features have both IJ and IJK indexes");
                    if ((idx_Table_IJK == -1) & (idx_Table_IJ == -1))
                        validateMsgs.AddError(2, @"MODFLOW Table is missing an IJK or IJ index");
                    if ((idx_Table_IJK != -1) & (idx_Table_IJ != -1))
                        validateMsgs.AddError(2, @"MODFLOW Table has both IJK and IJ indexes");
                }
                IGPMessage iMessage = (IGPMessage)validateMsgs;
                if (iMessage.IsError())
                    return validateMsgs;
                return validateMsgs;
            }
            catch (System.Exception)
            {
                // An exception during validation returns null instead of a message set.
                return null;
            }
        }

        /// <summary>
        /// This method returns a temporary ITable of Basic.IBOUND and CellIndex.IJ.
        /// </summary>
        /// <param name="pBasicTable"></param>
        /// <param name="pCellIndexTable"></param>
        /// <param name="szWorkspace"></param>
        /// <param name="validateMsgs"></param>
        /// <returns></returns>
        private ITable GetIBoundUnion(ITable pBasicTable, ITable pCellIndexTable, String szWorkspace, ref IGPMessages validateMsgs)
        {
            try
            {
                // Joins Basic and CellIndex on IJK while keeping only rows with IBOUND other than
                // 0. It then summarizes by CellIndex.IJ so each IJ cell appears once, and returns
                // the opened summary table. A null result means a missing field, a failed tool or
                // an exception.
                Geoprocessor gp = new Geoprocessor();

                // generate the temporary CellIndex_Basic query table
                //Input Table
                //Input Features
                IDataset pIBasicDataset = (IDataset)pBasicTable;
                IDataset pICellIndexDataset = (IDataset)pCellIndexTable;

                //Output Feature Class
                string szWSPath = szWorkspace;
                // The query table's input list names both tables inside the given workspace,
                // separated by a semicolon, for example "ws\Basic;ws\CellIndex".
                string szInputRelationship = szWSPath + "\\" + pIBasicDataset.Name + ";" + szWSPath + "\\" + pICellIndexDataset.Name;
                //Output Feature Class Name
                String szJoinedLayerName = "CellIndex_Basic";
                //Join Field Handling
                String szUseKeyFields = "USE_KEY_FIELDS";
                //Key Field Names
                String szKeyFieldNames = "CellIndex." + pCellIndexTable.OIDFieldName;
                //Key Field Types
                String szKeyFieldTypes = "";

                // validat that the fields we need are there
                int idx_Basic_IBOUND = pBasicTable.FindField("IBOUND");
                int idx_Basic_IJK = pBasicTable.FindField("IJK");
                int idx_CI_IJK = pCellIndexTable.FindField("IJK");
                // Missing-field errors go into the caller's message set passed by reference, and
                // any error already in that set also makes this method return null.
                if (idx_Basic_IBOUND == -1)
                    validateMsgs.AddError(2, @"Basic Table is missing an IBOUND Field");
                if (idx_Basic_IJK == -1)
                    validateMsgs.AddError(2, @"Basic Table is missing an IJK Field");
                if (idx_CI_IJK == -1)
                    validateMsgs.AddError(2, @"CellIndex Table is missing an IJK Field");

                IGPMessage iMessage = (IGPMessage)validateMsgs;
                if (iMessage.IsError())
                    return null;

                // build a definition query
                String szQuery = "Basic.IBOUND <> 0 AND Basic.IJK = CellIndex.IJK";

                // set up the array of parameters for a generic tool call.
                IVariantArray parameters = new VarArrayClass();
                try
                {
                    parameters.Add(szInputRelationship);
                    parameters.Add(szJoinedLayerName);
                    parameters.Add(szUseKeyFields);
                    parameters.Add(szKeyFieldNames);
                    parameters.Add(szKeyFieldTypes);
                    parameters.Add(szQuery);
                }
                catch (Exception)
                {
                }
                IGPMessages pMessages = new GPMessagesClass();
                // The six values are passed in MakeQueryTable's parameter order: inputs, output
                // name, key handling, key fields, key types, expression.
                IGeoProcessorResult iResult = (IGeoProcessorResult)gp.Execute("MakeQueryTable_management", parameters, null);

                if (iResult == null)
                {
                    pMessages.AddError(2, @"Error joining Basic and CellIndex tables");
                    return null;
                }

                // grab the layer that comes out of this
                iResult.GetOutput(0);

                // the remaining steps are carried out on this just created layer
                // do a representative row for each unique value of CellIndex.IJ
                // we take the MIN of IJK field
                string szInTable = szJoinedLayerName;
                // The statistics output goes to the workspace under a fixed name, so a rerun
                // targets the same table.
                string szOutStatisticsTable = szWorkspace + "\\" + @"IBOUNDUnion";

                // Keeps the minimum IJK for each IJ value. For example, two active rows with IJ 12
                // and IJK 5 and 9 collapse to one row for IJ 12 holding 5.
                String szStatisticsFields = "CellIndex.IJK Min";
                String szCaseField = "CellIndex.IJ";

                parameters = new VarArrayClass();
                parameters.Add(szInTable);
                parameters.Add(szOutStatisticsTable);
                parameters.Add(szStatisticsFields);
                parameters.Add(szCaseField);

                // save the status of this property
                bool bTempMapLayersStatus = gp.TemporaryMapLayers;

                // let's be sure we actually don't want to save a Temporary Map Layer
                gp.TemporaryMapLayers = true;

                // the statistics table is an intermediate with a fixed name, so it is replaced
                bool bOverwriteStatus = gp.OverwriteOutput;
                // Overwrite is turned on so that an IBOUNDUnion table left by an earlier run is
                // replaced, and the previous setting is restored afterwards.
                gp.OverwriteOutput = true;

                iResult = (IGeoProcessorResult)gp.Execute("Statistics_analysis", parameters, null);

                // restore temporary mapLayer variable setting
                gp.TemporaryMapLayers = bTempMapLayersStatus;
                gp.OverwriteOutput = bOverwriteStatus;

                if (iResult == null)
                {
                    pMessages.AddError(2, @"Error creating summary statistics table");
                    return null;
                }

                // The first output of the Statistics tool is opened and returned as a table.
                IGPValue gpValue2 = iResult.GetOutput(0);
                IDataset pTableDataset = m_GPUtilities.OpenDataset(gpValue2);
                ITable pTable = (ITable)pTableDataset;

                return pTable;
            }
            catch (Exception)
            {
                // Any exception, including failures inside the tool calls, returns null, which
                // Execute reports as a failed union table.
                return null;
            }
        }

        #endregion
    }
}
