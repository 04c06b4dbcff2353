/*
 * Provides a geoprocessing tool that writes values from a numeric field of polygon features into a
 * field of a MODFLOW table, and hands the per-cell work to AHGW_Worker.Worker through a static
 * wrapper. ParameterInfo reads the document and project names from the geoprocessor environment,
 * loads the XML configuration, and defines nine parameters in a fixed order that Validate and
 * Execute read by index. Validate caches those definitions in m_Parameters, copies the input table
 * value into the derived output, and checks the SPID value against the table. Execute fills in the
 * Node2D and CellIndex inputs from the configuration when they fail validation, opens each input,
 * resolves the configured layers and their required fields, calls the worker, and on success saves
 * the configuration node back to the document file. The fields m_ahdName, m_ahProjName,
 * m_apProgMgr and m_configNodeName are shared: Execute uses the values that ParameterInfo left
 * there to fill defaults, then reloads them itself.
 */
using System;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.APWR.ArcHydroGPTools;
using System.Runtime.InteropServices;
using GWConfig;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables
{
    /// <summary>
    /// Registered for COM under the fixed Guid and ProgId; ClassInterfaceType.None exposes only the
    /// implemented interfaces, here IGPFunction, to COM callers.
    /// </summary>
    [Guid("e460d465-fb14-4391-b66f-e571d283a074")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables.MODFLOWArrayFromPolygons")]
    public class MODFLOWArrayFromPolygons : IGPFunction
    {
        #region "Private Variables"
        /// <summary>
        /// Parameter definitions from ParameterInfo, set only by the first Validate call and reused
        /// afterwards; Execute passes them to InternalValidate, so Validate must run before Execute
        /// for that check to have definitions to compare against.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Shared helper for unpacking, packing, decoding, opening and validating parameter values;
        /// it is created in the constructor because every other member uses it without a null
        /// check.
        /// </summary>
        private IGPUtilities m_GPUtilities = null;
        /// <summary>
        /// Used here only to read the ahgwdocument and ahgwprojectname environment values.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp = null;
        /// <summary>
        /// Path of the configuration XML document; falls back to GWConfig.GWXMlFile() when the
        /// environment value is null or empty, and is also the file the configuration node is saved
        /// to after a successful run.
        /// </summary>
        private string m_ahdName;
        private string m_ahProjName;
        /// <summary>
        /// The manager and the node name returned by its LoadXml are passed together to every
        /// ApConfigGP lookup, so both must come from the same load.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr;
        private string m_configNodeName;
        #endregion

        /// <summary>
        /// Passes each argument on unchanged to the worker and returns its result; Execute treats
        /// false as failure.
        /// </summary>
        private static Boolean fnMODFLOWArrayFromPolygons(
            [MarshalAs(UnmanagedType.IUnknown)]object ipPolygonCursor,
            [MarshalAs(UnmanagedType.IUnknown)]object ipPolygonFC,
            string szSourceField,
            [MarshalAs(UnmanagedType.IUnknown)]object ipMODFLOWTable,
            string szTargetField,
            [MarshalAs(UnmanagedType.IUnknown)] object ipNode2D,
            [MarshalAs(UnmanagedType.IUnknown)]object ipCellIndexTable,
            int nLayerID,
            int nSPID,
            [MarshalAs(UnmanagedType.IUnknown)]object ipTrackCancel,
            [MarshalAs(UnmanagedType.IUnknown)]object ipMessage) => AHGW_Worker.Worker.fnMODFLOWArrayFromPolygons(ipPolygonCursor, ipPolygonFC, szSourceField, ipMODFLOWTable, szTargetField, ipNode2D, ipCellIndexTable, nLayerID, nSPID, ipTrackCancel, ipMessage);

        /// <summary>
        /// Reported through MetadataFile, HelpContext and HelpFile.
        /// </summary>
        private string m_metadatafile = "MODFLOWArrayFromPolygons.xml";
        private int m_HelpContextID = 7330028;
        private string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Both helpers exist before any interface member runs, because ParameterInfo, Validate and
        /// Execute call them directly.
        /// </summary>
        public MODFLOWArrayFromPolygons()
        {
            m_GPUtilities = new GPUtilitiesClass() as IGPUtilities;
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }
        #region "IGPFunction methods"
        /// <summary>
        /// Null makes the framework use its default parameter dialog.
        /// </summary>
        public UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "MODFLOW Array From Polygons"; }
        }

        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                // Validates against the cached definitions without updating values; the messages
                // come back one per parameter, so index 4 is in_node2d and index 5 is
                // in_cellindex.
                IGPMessages vmessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                bool valuesUpdated = false;

                // Any error sets the flag, so validation is rerun below even when neither hidden
                // input needs filling.
                if (vmessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    valuesUpdated = true;

                //fill in default values for hidden inputs
                IGPParameter pParam = null;
                ApFramework9.ApLayer pLayer = null;
                string pLayerTag = "";
                IGPValue defaultValue = null;

                // When in_node2d fails, its value is replaced by the NODE2D layer from the
                // configuration that ParameterInfo loaded, using the tag that GetApLayer returns
                // through pLayerTag.
                IGPMessage vmessage = vmessages.GetMessage(4);
                if (vmessage.IsError())
                {
                    pParam = paramvalues.get_Element(4) as IGPParameter;
                    m_GPUtilities.UnpackGPValue(pParam);
                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "NODE2D", ref pLayerTag);
                    defaultValue = ApConfigGP.GPValueFromApLayer(pLayerTag, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defaultValue, pParam);
                    valuesUpdated = true;
                }

                // Same default filling for in_cellindex from the CELLINDEX layer.
                vmessage = vmessages.GetMessage(5);
                if (vmessage.IsError())
                {
                    pParam = paramvalues.get_Element(5) as IGPParameter;
                    m_GPUtilities.UnpackGPValue(pParam);
                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref pLayerTag);
                    defaultValue = ApConfigGP.GPValueFromApLayer(pLayerTag, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defaultValue, pParam);
                    valuesUpdated = true;
                }

                // The rerun lets the checks below see the filled-in defaults.
                if (valuesUpdated)
                    vmessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                // The flag is reused here to mark that a hidden input is still invalid after
                // filling; each bad input adds its own error, and the run then stops.
                valuesUpdated = false;
                vmessage = vmessages.GetMessage(4);
                if (vmessage.IsError())
                {
                    message.AddError(2, "in_node2d not defined properly");
                    valuesUpdated = true;
                }

                vmessage = vmessages.GetMessage(5);
                if (vmessage.IsError())
                {
                    message.AddError(2, "in_cellindex not defined properly");
                    valuesUpdated = true;
                }

                if (valuesUpdated)
                    return;

                // Parameter 0 is decoded into its feature class and query filter, so the cursor
                // follows whatever filter the layer value carries.
                pParam = paramvalues.get_Element(0) as IGPParameter;
                string vpathname = pParam.Value.GetAsText();
                IGPValue pPolyValue;
                pPolyValue = m_GPUtilities.UnpackGPValue(pParam);

                IFeatureClass vpFeatClass;
                IQueryFilter vqs;
                m_GPUtilities.DecodeFeatureLayer(pPolyValue, out vpFeatClass, out vqs);
                if (vpFeatClass == null)
                {
                    message.AddError(2, "Could not open input Polygon Feature Class.");
                    return;
                }
                // With recycling off, each fetched feature is a separate object; the cursor and
                // the feature class both go to the worker.
                IFeatureCursor vfeatCursor = vpFeatClass.Search(vqs, false);

                // Fields are passed by name as text: parameter 1 is the source field on the
                // polygons, and parameter 3 is the target field on the MODFLOW table.
                pParam = paramvalues.get_Element(1) as IGPParameter;
                string pSourceField = pParam.Value.GetAsText();

                pParam = paramvalues.get_Element(2) as IGPParameter;
                vpathname = pParam.Value.GetAsText();
                IGPValue modflowTableValue;

                // Parameter 2 must open as an ITable, or the run stops with an error.
                modflowTableValue = m_GPUtilities.UnpackGPValue(pParam);
                IDataset dataset = m_GPUtilities.OpenDataset(modflowTableValue);
                ITable modflowTable = dataset as ITable;
                if (modflowTable == null)
                {
                    message.AddError(2, "Could not open input MODFLOW table.");
                    return;
                }

                pParam = paramvalues.get_Element(3) as IGPParameter;
                string pTargetField = pParam.Value.GetAsText();

                pParam = paramvalues.get_Element(4) as IGPParameter;
                vpathname = pParam.Value.GetAsText();

                IGPValue nodeClassValue;
                IFeatureClass vpNodeClass;

                // Parameter 4 is decoded like the polygons, but only the feature class is kept;
                // the filter it returns overwrites vqs, which the polygon cursor above no longer
                // needs.
                nodeClassValue = m_GPUtilities.UnpackGPValue(pParam);
                m_GPUtilities.DecodeFeatureLayer(nodeClassValue, out vpNodeClass, out vqs);
                if (vpNodeClass == null)
                {
                    message.AddError(2, "Could not open Node2D feature class.");
                    return;
                }

                pParam = paramvalues.get_Element(5) as IGPParameter;
                string pMC = pParam.Value.GetAsText();

                IGPValue cellTableValue = null;
                IDataset cellDataset = null;
                ITable cellIndexTable = null;
                // The CellIndex table is opened only when parameter 5 has text; with empty text,
                // cellTableValue and cellIndexTable stay null, and those nulls go on to layer
                // resolution and to the worker.
                if (pMC.Length > 0)
                {
                    cellTableValue = m_GPUtilities.UnpackGPValue(pParam);

                    cellDataset = m_GPUtilities.OpenDataset(cellTableValue);
                    cellIndexTable = cellDataset as ITable;

                    if (cellIndexTable == null)
                    {
                        message.AddError(2, "Could not open the CellIndex table.");
                        return;
                    }
                }


                // An empty layer ID means 0, and "3" parses to 3; text that is not an integer ends
                // Execute here before any data is touched.
                pParam = paramvalues.get_Element(6) as IGPParameter;
                string layerid = pParam.Value.GetAsText();
                int nLayerID = 0;
                if (layerid == "")
                {
                    nLayerID = 0;
                }
                else
                {
                    if (!int.TryParse(layerid, out nLayerID))
                        return;
                }

                // SPID follows the same rule: "" gives 0, "12" gives 12, and non-integer text ends
                // the run.
                pParam = paramvalues.get_Element(7) as IGPParameter;
                string spid = pParam.Value.GetAsText();
                int nSPID = 0;
                if (spid == "")
                {
                    nSPID = 0;
                }
                else
                {
                    if (!int.TryParse(spid, out nSPID))
                        return;
                }

                pParam = paramvalues.get_Element(8) as IGPParameter;
                IGPValue pOut = m_GPUtilities.UnpackGPValue(pParam);

                // The configuration is reloaded from the current environment, replacing the
                // manager and node name that ParameterInfo left and that the default filling above
                // used.
                m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                if (m_ahdName == null || m_ahdName.Length == 0)
                    m_ahdName = GWConfig.GWConfig.GWXMlFile();
                m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

                m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName); //this should make m_apProgMgr.pXMLMgr available, important for projects since project xml only

                // build an ApLayers collection
                System.Collections.Hashtable vTblLayerTags = new System.Collections.Hashtable();
                // Layer definitions declared here are bound to the chosen datasets by
                // GetApLayersByGPValueCollection below.
                ApFramework9.ApLayers pLayers = new ApFramework9.ApLayersClass();
                ApFramework9.ApLayer playerCellIndex;
                ApFramework9.ApLayer playerNode2D;
                ApFramework9.ApFields pFields;
                ApFramework9.ApField pField;
                string pkey = "";
                // CELLINDEX is declared with the fields I, J, K, IJ and IJK, each with MustExist
                // set to 3, and is keyed by its tag name in the layer collection and in the tag
                // table.
                playerCellIndex = new ApFramework9.ApLayerClass();
                playerCellIndex.TagName = "CELLINDEX";
                playerCellIndex.ForInput = true;
                pFields = playerCellIndex.Fields;
                pkey = "I";
                pField = new ApFramework9.ApFieldClass();
                pField.TagName = "I";
                pField.MustExist = 3;
                pFields.Add(pField, pkey);
                pkey = "J";
                pField = new ApFramework9.ApFieldClass();
                pField.TagName = "J";
                pField.MustExist = 3;
                pFields.Add(pField, pkey);
                pkey = "K";
                pField = new ApFramework9.ApFieldClass();
                pField.TagName = "K";
                pField.MustExist = 3;
                pFields.Add(pField, pkey);
                pkey = "IJ";
                pField = new ApFramework9.ApFieldClass();
                pField.TagName = "IJ";
                pField.MustExist = 3;
                pFields.Add(pField, pkey);
                pkey = "IJK";
                pField = new ApFramework9.ApFieldClass();
                pField.TagName = "IJK";
                pField.MustExist = 3;
                pFields.Add(pField, pkey);
                pkey = playerCellIndex.TagName;
                pLayers.Add(playerCellIndex, pkey);
                // The tag table maps each layer tag to the GP value chosen for it, which is how
                // the configured definition finds the user's dataset; for CELLINDEX this value may
                // be null.
                vTblLayerTags.Add(playerCellIndex.TagName, cellTableValue);

                // NODE2D is declared the same way, with the fields IJ, HydroID and HYDROCODE.
                playerNode2D = new ApFramework9.ApLayerClass();
                playerNode2D.TagName = "NODE2D";
                playerNode2D.ForInput = true;
                pFields = playerNode2D.Fields;
                pkey = "IJ";
                pField = new ApFramework9.ApFieldClass();
                pField.TagName = "IJ";
                pField.MustExist = 3;
                pFields.Add(pField, pkey);
                pkey = "HydroID";
                pField = new ApFramework9.ApFieldClass();
                pField.TagName = "HydroID";
                pField.MustExist = 3;
                pFields.Add(pField, pkey);
                pkey = "HYDROCODE";
                pField = new ApFramework9.ApFieldClass();
                pField.TagName = "HYDROCODE";
                pField.MustExist = 3;
                pFields.Add(pField, pkey);
                pkey = playerNode2D.TagName;
                pLayers.Add(playerNode2D, pkey);
                vTblLayerTags.Add(playerNode2D.TagName, nodeClassValue);

                string errorMsg = "";
                // Any text left in errorMsg stops the run before the worker touches the data.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pLayers, vTblLayerTags, ref errorMsg);
                if (errorMsg.Length > 0)
                {
                    message.AddError(2, errorMsg);
                    return;
                }

                // The worker gets the trackcancel and message objects, so it can see cancellation
                // and add its own messages to the tool output.
                Boolean vretval = fnMODFLOWArrayFromPolygons(vfeatCursor, vpFeatClass, pSourceField, modflowTable, pTargetField, vpNodeClass, cellIndexTable, nLayerID, nSPID, trackcancel, message);

                // Only a false result gets this generic error; exceptions are handled by the catch
                // block.
                if (vretval == false)
                {
                    message.AddError(2, "Could not create MODFLOW array from polygons.");
                    return;
                }

                // Saves the loaded configuration node back to m_ahdName, and only after the worker
                // has succeeded.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception ex)
            {
                // Any exception, including failures in the ArcObjects calls, is reported as one
                // error holding its full text and stack trace and does not escape the tool.
                message.AddError(2, ex.ToString());
            }
        }

        /// <summary>
        /// Looks the tool up in AHFunctionFactory under the same string that Name returns.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                IGPFunctionFactory pFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return pFactory.GetFunctionName("MODFLOWArrayFromPolygons") as IName;
            }
        }

        /// <summary>
        /// No parameter has a custom renderer.
        /// </summary>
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

        /// <summary>
        /// The tool is always available; there is no licence check.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return "MODFLOWArrayFromPolygons"; }
        }

        /// <summary>
        /// Rebuilds the list on every call; the order of the Add calls fixes the indexes 0 to 8
        /// used in Validate and Execute, so inserting or moving a parameter shifts every index
        /// there.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    // The names and the loaded configuration are kept in the shared fields that
                    // Execute later uses to fill default Node2D and CellIndex values.
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();

                    // A null or empty project name is stored as empty text, so later lookups
                    // receive a string.
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";


                    m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName); //this should make m_apProgMgr.pXMLMgr available, important for projects since project xml only

                    // parameter array
                    IArray parameters = new ArrayClass();

                    // Input Source Polygons
                    IGPParameterEdit paramSourcePolygons;
                    paramSourcePolygons = new GPParameterClass();
                    paramSourcePolygons.DataType = new GPFeatureLayerTypeClass() as IGPDataType;
                    paramSourcePolygons.Value = new GPFeatureLayerClass() as IGPValue;
                    string pkey = "";

                    // Only simple polygon features are accepted.
                    IGPFeatureClassDomain featureDomain = new GPFeatureClassDomainClass() as IGPFeatureClassDomain;
                    featureDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                    featureDomain.AddType(esriGeometryType.esriGeometryPolygon);
                    paramSourcePolygons.Domain = featureDomain as IGPDomain;
                    paramSourcePolygons.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    paramSourcePolygons.DisplayName = "Polygon Source Features";
                    paramSourcePolygons.Name = "in_polygon";
                    paramSourcePolygons.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    paramSourcePolygons.Domain = featureDomain as IGPDomain;
                    parameters.Add(paramSourcePolygons);

                    // Pick a field to use for the Value of the MODFLOW Table Elements
                    IGPParameterEdit paramSourceField;
                    paramSourceField = new GPParameterClass();
                    // The dependency on in_polygon ties the field choice to the chosen polygon
                    // layer, and the domain allows only Integer, SmallInteger, Single and Double
                    // fields.
                    IGPChoiceList choice = new FieldType() as IGPChoiceList;
                    paramSourceField.DataType = choice as IGPDataType;
                    paramSourceField.Value = new FieldClass() as IGPValue;
                    IGPFieldDomain poFieldDomain = new GPFieldDomainClass() as IGPFieldDomain;
                    poFieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
                    poFieldDomain.AddType(esriFieldType.esriFieldTypeSingle);
                    poFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                    poFieldDomain.AddType(esriFieldType.esriFieldTypeDouble);
                    paramSourceField.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    paramSourceField.DisplayName = "Source Field";
                    paramSourceField.Name = "source_field";
                    paramSourceField.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    paramSourceField.AddDependency("in_polygon");
                    paramSourceField.Domain = poFieldDomain as IGPDomain;
                    parameters.Add(paramSourceField);

                    // InputMODFLOW Table
                    IGPParameterEdit paramInTable;
                    // Any table view is accepted here; whether it opens as an ITable is checked in
                    // Validate and Execute.
                    paramInTable = new GPParameterClass();
                    paramInTable.DataType = new GPTableViewTypeClass() as IGPDataType;
                    paramInTable.Value = new GPTableViewClass() as IGPValue;
                    paramInTable.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    paramInTable.DisplayName = "Input MODFLOW Table";
                    paramInTable.Name = "in_table";
                    paramInTable.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(paramInTable);

                    // Pick a field of the MODFLOW Table to receive the values
                    IGPParameterEdit paramTargetField;
                    // Same numeric field restriction as the source field, but tied to in_table.
                    paramTargetField = new GPParameterClass();
                    choice = new FieldType() as IGPChoiceList;
                    paramTargetField.DataType = choice as IGPDataType;
                    paramTargetField.Value = new FieldClass() as IGPValue;
                    poFieldDomain = new GPFieldDomainClass() as IGPFieldDomain;
                    poFieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
                    poFieldDomain.AddType(esriFieldType.esriFieldTypeSingle);
                    poFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                    poFieldDomain.AddType(esriFieldType.esriFieldTypeDouble);
                    paramTargetField.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    paramTargetField.DisplayName = "Target Field";
                    paramTargetField.Name = "target_field";
                    paramTargetField.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    paramTargetField.AddDependency("in_table");
                    paramTargetField.Domain = poFieldDomain as IGPDomain;
                    parameters.Add(paramTargetField);

                    // Node2D
                    ApFramework9.ApLayer player = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "NODE2D", ref pkey);
                    // With no NODE2D layer in the loaded configuration, ParameterInfo returns null
                    // and the tool has no parameters.
                    if (player == null)
                        return null;

                    IGPParameterEdit paramNode2D;
                    // The parameter starts from the configured NODE2D layer, but the domain set
                    // below allows only simple point features.
                    paramNode2D = ApConfigGP.GetGPParameterFromApLayer("", player, "in_node2d", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    paramNode2D.DisplayName = "Input Node2D Feature Class";
                    IGPFeatureClassDomain pointDomain = new GPFeatureClassDomainClass() as IGPFeatureClassDomain;
                    pointDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                    pointDomain.AddType(esriGeometryType.esriGeometryPoint);
                    paramNode2D.Domain = pointDomain as IGPDomain;
                    parameters.Add(paramNode2D);

                    // Same lookup for CELLINDEX, which keeps whatever domain the configuration
                    // gives it.
                    player = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELLINDEX", ref pkey);
                    if (player == null)
                        return null;

                    // Cell Index
                    IGPParameterEdit paramMC;
                    paramMC = ApConfigGP.GetGPParameterFromApLayer("", player, "in_cellindex", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    paramMC.DisplayName = "Input CellIndex Table";
                    parameters.Add(paramMC);

                    // layerid
                    IGPParameterEdit paramLayerID;
                    // Optional; left empty, it reaches Execute as empty text and is treated as
                    // layer 0.
                    paramLayerID = new GPParameterClass();
                    paramLayerID.DataType = new GPLongTypeClass() as IGPDataType;
                    paramLayerID.Value = new GPLongClass() as IGPValue;
                    paramLayerID.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    paramLayerID.DisplayName = "Layer ID (K)";
                    paramLayerID.Name = "layer_id";
                    paramLayerID.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    parameters.Add(paramLayerID);

                    // SPID
                    IGPParameterEdit paramSPID;
                    // Optional; empty means 0, and Validate rejects a nonzero value when the
                    // MODFLOW table has no SPID field.
                    paramSPID = new GPParameterClass();
                    paramSPID.DataType = new GPLongTypeClass() as IGPDataType;
                    paramSPID.Value = new GPLongClass() as IGPValue;
                    paramSPID.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    paramSPID.DisplayName = "Stress Period ID (SPID)";
                    paramSPID.Name = "spid";
                    paramSPID.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    parameters.Add(paramSPID);

                    // Output
                    IGPParameterEdit paramOut;
                    // Derived, so the user does not enter it; Validate copies the in_table value
                    // into it.
                    paramOut = new GPParameterClass();
                    paramOut.DataType = new GPTableViewTypeClass() as IGPDataType;
                    paramOut.Value = new GPTableViewClass() as IGPValue;
                    paramOut.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    paramOut.DisplayName = "Output MODFLOW Table";
                    paramOut.Name = "out_table";
                    paramOut.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                    parameters.Add(paramOut);

                    return parameters;
                }
                catch (Exception)
                {
                    // Any failure while building the list gives null rather than a partial list.
                    return null;
                }
            }
        }

        /// <summary>
        /// Builds the definitions only on the first call, then runs the framework validation and
        /// adds the tool's own table and SPID checks to the same message set.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            // Get the latest parameters
            if (m_Parameters == null)
            {
                m_Parameters = ParameterInfo;
            }

            // Now validate the user input, and get back any messages to the user
            IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            IGPParameter paramCellIndex;

            // Element 2 is in_table; its value is cloned and packed into element 8, out_table, so
            // the derived output names the same table as the input without sharing the value
            // object.
            paramCellIndex = paramvalues.get_Element(2) as IGPParameter;

            IGPValue defCellIndex;
            defCellIndex = m_GPUtilities.UnpackGPValue(paramCellIndex);
            IClone ptpClone = defCellIndex as IClone;

            IGPValue defCellIndexClone;
            defCellIndexClone = ptpClone.Clone() as IGPValue;

            IGPParameter paramCellIndexOut;
            paramCellIndexOut = paramvalues.get_Element(8) as IGPParameter;
            m_GPUtilities.PackGPValue(defCellIndexClone, paramCellIndexOut);

            IGPParameter paramSourcefld;
            // Element 6 is layer_id; the table is opened only when that parameter and the table
            // path both have text, and a failed open adds an error but validation continues.
            paramSourcefld = paramvalues.get_Element(6) as IGPParameter;

            string sourcefld = paramSourcefld.Value.GetAsText();

            IGPParameter paramInTable;
            paramInTable = paramvalues.get_Element(2) as IGPParameter;
            string inpath = paramInTable.Value.GetAsText();

            IGPValue defTableValue;
            IDataset tableD;
            ITable poTable;

            if (sourcefld != "" && inpath != "")
            {
                defTableValue = m_GPUtilities.UnpackGPValue(paramInTable);
                tableD = m_GPUtilities.OpenDataset(defTableValue);
                poTable = tableD as ITable;
                if (poTable == null)
                {
                    validateMessages.AddError(2, "Could not open input MODFLOW table.");
                }

            }

            // Check for a default spid
            IGPParameter paramTargetFld;
            // Element 7 is spid; when it and the table path both have text, the table is opened
            // again so its fields can be searched.
            paramTargetFld = paramvalues.get_Element(7) as IGPParameter;

            string TargetFldStr = paramTargetFld.Value.GetAsText();

            if (TargetFldStr != "" && inpath != "")
            {
                IGPParameter paramTable;
                paramTable = paramvalues.get_Element(2) as IGPParameter;
                IGPValue tableValue;
                tableValue = m_GPUtilities.UnpackGPValue(paramTable);
                tableD = m_GPUtilities.OpenDataset(tableValue);
                poTable = tableD as ITable;
                if (poTable == null)
                {
                    validateMessages.AddError(2, "Could not open input MODFLOW table.");
                    // Returns early because the SPID check below needs the open table.
                    return validateMessages;
                }

                // Confirm that the SPID field exists
                int spid = poTable.FindField("SPID");
                int nSPID = 0;
                if (TargetFldStr == "")
                {
                    nSPID = 0;
                }
                else
                {
                    // Non-integer text adds an error and leaves nSPID at 0 from TryParse, so the
                    // field check below does not fire a second time for it.
                    if (!int.TryParse(TargetFldStr, out nSPID))
                        validateMessages.AddError(2, "Could not read SPID value.");
                }

                // FindField gives -1 when the table has no SPID field, and that is allowed only
                // with SPID 0: spid "2" on such a table adds an error, while "0" passes.
                if (spid == -1 && nSPID != 0)
                    validateMessages.AddError(2, "No SPID field exists in MODFLOW Table. Stress Period parameter should be empty");

            }

            IGPMessage valMsg = (IGPMessage)validateMessages;
            if (valMsg.IsError())
                return validateMessages;
            else
            {
                return validateMessages;
            }
        }
        #endregion
    }
}
