/*
 * Implements an ArcGIS geoprocessing function that builds 3D node point features for a MODFLOW
 * grid from a boundary polygon class and seven MODFLOW tables. ParameterInfo loads the project
 * configuration and builds nine parameters from the configured layers, and Validate caches that
 * list in m_Parameters. Execute validates against that cached list, so Validate is expected to
 * have run first. It swaps any failing input for the project default and validates again, then
 * declares the fields each tag must carry and resolves all layers through the configuration. It
 * reads grid dimensions, cell widths, origin, angle and column indices, and passes them to the
 * static worker wrapper. Afterwards it assigns identifiers, adds the output to the map and saves
 * the configuration. The document path, project name, program manager and config node name are
 * instance fields that both ParameterInfo and Execute reload before use.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

using ESRI.ArcGIS.DataManagementTools;

using ApFramework9;
using ESRI.APWR.ArcHydroGPTools;
using ArcHydroGW.GPFactory;

using ArcHydroGW.Utilities;


using GWConfig;


namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{
    /// <summary>
    /// COM-visible geoprocessing function; the Guid and ProgId register it for COM, and
    /// ClassInterfaceType.None exposes only the implemented interfaces, here IGPFunction.
    /// </summary>
    [Guid("5bb9f259-7569-49d9-a28c-3fb0797d429a")]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.CreateModflowNode3DFunction")]
    [ClassInterface(ClassInterfaceType.None)]
    public class CreateModflowNode3DFunction : IGPFunction
    {
        /// <summary>
        /// Cached parameter definitions from ParameterInfo. Validate fills this on its first call,
        /// and both InternalValidate calls in Execute read it, so it must be set before Execute
        /// runs.
        /// </summary>
        private IArray m_Parameters;

        #region member variables
        /// <summary>
        /// Created in the constructor and used for validation, packing and unpacking parameter
        /// values, opening datasets and feature classes, and adding the output to the map.
        /// </summary>
        IGPUtilities m_GPUtilities;

        /// <summary>
        /// Reads the ahgwdocument and ahgwprojectname environment values and runs the
        /// identifier-assignment tool after the worker succeeds.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;
        /// <summary>
        /// Path of the configuration XML document. It comes from the ahgwdocument environment value
        /// or from GWConfig's default, and it is passed by ref to both LoadXml and SaveNode2File.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name passed to every configuration lookup; it becomes an empty string when the
        /// environment value is null or empty.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Program manager holding the loaded configuration. ParameterInfo and Execute each create
        /// a new instance and load the document into it, so neither relies on the other's copy.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Config node name returned by LoadXml. Every GetApLayer and
        /// GetApLayersByGPValueCollection call uses it, and so does the final SaveNode2File.
        /// </summary>
        private string m_configNodeName;

        /// <summary>
        /// Static pass-through that forwards every argument, in the same order, to
        /// AHGW_Worker.Worker.fnCreateNode3D and returns its result. The idx_ arguments are column
        /// positions in the matching tables, found by the SharedFeatures helpers in Execute.
        /// Execute treats a false return as a failed write.
        /// </summary>
        static bool fnCreateNode3D(
            ESRI.ArcGIS.Geodatabase.IFeatureClass ipNode3D,
            ESRI.ArcGIS.Geodatabase.ITable ipTopElevTable,
            ESRI.ArcGIS.Geodatabase.ITable ipBotmElevTable,
            ESRI.ArcGIS.Geodatabase.ITable ipDISLayersTable,
            ESRI.ArcGIS.Geodatabase.ITable ipBasicTable,
            ESRI.ArcGIS.Geodatabase.ITable ipBasicArrayMultTable,
            ESRI.ArcGIS.esriSystem.ITrackCancel ipTrackCancel,
            ESRI.ArcGIS.Geodatabase.IGPMessages ipMessage,
            double XOrigin,
            double YOrigin,
            double Angle,
            int nlayers,
            int nrows,
            int ncols,
            double[] row_width,
            double[] col_width,
            int idx_top_ijk,
            int idx_top_topelev,
            int idx_botm_ijk,
            int idx_botm_botmelev,
            int idx_botm_botmelevcbd,
            int idx_disl_layer,
            int idx_disl_laycbd,
            int idx_disl_amtopelev,
            int idx_disl_ambotmelev,
            int idx_disl_ambotmelevcbd,
            int idx_bas_ijk,
            int idx_bas_ibound,
            int idx_bam_layer,
            int idx_bam_amibound) => AHGW_Worker.Worker.fnCreateNode3D(ipNode3D, ipTopElevTable, ipBotmElevTable, ipDISLayersTable, ipBasicTable, ipBasicArrayMultTable, ipTrackCancel, ipMessage, XOrigin, YOrigin, Angle, nlayers, nrows, ncols, row_width, col_width, idx_top_ijk, idx_top_topelev, idx_botm_ijk, idx_botm_botmelev, idx_botm_botmelevcbd, idx_disl_layer, idx_disl_laycbd, idx_disl_amtopelev, idx_disl_ambotmelev, idx_disl_ambotmelevcbd, idx_bas_ijk, idx_bas_ibound, idx_bam_layer, idx_bam_amibound);


        #endregion

        /// <summary>
        /// File name reported through MetadataFile; nothing in this class reads it otherwise.
        /// </summary>
        private string m_metadatafile = "CreateMODFLOWNode3D.xml";

        /// <summary>
        /// Creates only the utilities object and the geoprocessor. Configuration loading is left to
        /// ParameterInfo and Execute, which read the environment at the time they run.
        /// </summary>
        public CreateModflowNode3DFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #region IGPFunction Members

        /// <summary>
        /// Returns null, so no custom dialog class is supplied for this tool.
        /// </summary>
        public UID DialogCLSID
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Label shown to users. It differs from Name, which is the identifier FullName passes to
        /// the function factory.
        /// </summary>
        public string DisplayName
        {
            get
            {
                return "Create MODFLOW Node3D";
            }
        }

        /// <summary>
        /// Every failure path adds an error to message and returns normally. The outer catch turns
        /// exceptions into messages too, so problems reach the user through message and not as
        /// thrown exceptions.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // This try covers the whole run, including the direct table casts, COM calls and
            // config lookups, so any exception becomes one error message.
            try
            {
                // First, let's validate the input and see if everything is in order.
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                // In this first phase, setting isvalid to true means a second validation pass must
                // run before the inputs are checked.
                bool isvalid = false;
                // Any error in the first validation pass triggers a revalidation, even when no
                // slot below was filled from the project defaults.
                if (gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    isvalid = true;
                }

                // Starts empty and is filled by ref on each GetApLayer call below. The default
                // values are built from whatever it holds after the matching lookup.
                string prjLayerFile = "";
                // Find empty parameters and fill them
                IGPMessage gpMessage;

                // Message indices 0 to 7 match parameter positions 0 to 7; reordering
                // ParameterInfo means renumbering both the message and element indices here.
                gpMessage = gpMessages.GetMessage(0);
                // Slot 0 holds the boundary polygon input, and its tag is BOUNDARY, the same tag
                // ParameterInfo used to build the parameter.
                if (gpMessage.IsError())    //boundary
                {
                    // An input that fails validation is replaced with the layer configured under
                    // the same tag for the current project. prjLayerFile is shared across these
                    // lookups and passed by ref, so it holds whatever the last GetApLayer call
                    // left in it.
                    IGPParameter parameter = (IGPParameter)paramvalues.get_Element(0);
                    // The parameter is unpacked before its value is replaced with the default
                    // packed below.
                    m_GPUtilities.UnpackGPValue(parameter);
                    // Looks up the configured BOUNDARY layer for the current project and config
                    // node; prjLayerFile is updated by ref.
                    ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref prjLayerFile);
                    IGPValue defVal = ApConfigGP.GPValueFromApLayer(prjLayerFile, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // Packing writes the default into the caller's paramvalues entry, so the
                    // user's failing value is overwritten for the rest of this run.
                    m_GPUtilities.PackGPValue(defVal, parameter);
                    isvalid = true;
                }
                // Same replacement pattern for slot 1, using the DISVARS tag. Each slot's tag
                // string must match the tag used in ParameterInfo and in the layer declarations
                // further down.
                gpMessage = gpMessages.GetMessage(1);
                if (gpMessage.IsError())    //disvars
                {
                    IGPParameter parameter = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(parameter);
                    ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref prjLayerFile);
                    IGPValue defVal = ApConfigGP.GPValueFromApLayer(prjLayerFile, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defVal, parameter);
                    isvalid = true;
                }
                // Slot 2 is replaced with the configured DELRC layer when it fails.
                gpMessage = gpMessages.GetMessage(2);
                if (gpMessage.IsError())    //delrc
                {
                    IGPParameter parameter = (IGPParameter)paramvalues.get_Element(2);
                    m_GPUtilities.UnpackGPValue(parameter);
                    ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref prjLayerFile);
                    IGPValue defVal = ApConfigGP.GPValueFromApLayer(prjLayerFile, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defVal, parameter);
                    isvalid = true;
                }
                // Slot 3 is replaced with the configured TOPELEV layer when it fails.
                gpMessage = gpMessages.GetMessage(3);
                if (gpMessage.IsError())    //topelev
                {
                    IGPParameter parameter = (IGPParameter)paramvalues.get_Element(3);
                    m_GPUtilities.UnpackGPValue(parameter);
                    ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "TOPELEV", ref prjLayerFile);
                    IGPValue defVal = ApConfigGP.GPValueFromApLayer(prjLayerFile, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defVal, parameter);
                    isvalid = true;
                }
                // Slot 4 is replaced with the configured BOTMELEV layer when it fails.
                gpMessage = gpMessages.GetMessage(4);
                if (gpMessage.IsError())    //botmelev
                {
                    IGPParameter parameter = (IGPParameter)paramvalues.get_Element(4);
                    m_GPUtilities.UnpackGPValue(parameter);
                    ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOTMELEV", ref prjLayerFile);
                    IGPValue defVal = ApConfigGP.GPValueFromApLayer(prjLayerFile, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defVal, parameter);
                    isvalid = true;
                }
                // Slot 5 is replaced with the configured DISLAYERS layer when it fails.
                gpMessage = gpMessages.GetMessage(5);
                if (gpMessage.IsError())    //dislayers
                {
                    IGPParameter parameter = (IGPParameter)paramvalues.get_Element(5);
                    m_GPUtilities.UnpackGPValue(parameter);
                    ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref prjLayerFile);
                    IGPValue defVal = ApConfigGP.GPValueFromApLayer(prjLayerFile, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defVal, parameter);
                    isvalid = true;
                }
                // Slot 6 is replaced with the configured BASIC layer when it fails.
                gpMessage = gpMessages.GetMessage(6);
                if (gpMessage.IsError())    //basic
                {
                    IGPParameter parameter = (IGPParameter)paramvalues.get_Element(6);
                    m_GPUtilities.UnpackGPValue(parameter);
                    ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref prjLayerFile);
                    IGPValue defVal = ApConfigGP.GPValueFromApLayer(prjLayerFile, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defVal, parameter);
                    isvalid = true;
                }
                // Slot 7 is replaced with the configured BASICARRAYMULT layer when it fails.
                gpMessage = gpMessages.GetMessage(7);
                if (gpMessage.IsError())    //basicarraymult
                {
                    IGPParameter parameter = (IGPParameter)paramvalues.get_Element(7);
                    m_GPUtilities.UnpackGPValue(parameter);
                    ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASICARRAYMULT", ref prjLayerFile);
                    IGPValue defVal = ApConfigGP.GPValueFromApLayer(prjLayerFile, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defVal, parameter);
                    isvalid = true;
                }

                // This runs only when a default was packed or the first pass reported an error, so
                // gpMessages is refreshed before the second check reads it.
                if (isvalid)
                {
                    //revalidate after setting default parameters
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                //confirm the parameters are all there
                isvalid = false;
                // These checks read the refreshed messages when revalidation ran. An error here
                // means even the configured default failed; for example, if slot 3 failed and its
                // default also fails validation, the user sees "in_topelev not defined properly".
                gpMessage = gpMessages.GetMessage(0);
                if (gpMessage.IsError())    //Boundary Polygon
                {
                    // Errors are added without returning, so the checks for slots 1 to 7 still
                    // run.
                    message.AddError(2, "in_boundary not defined properly");
                    isvalid = true;
                }
                gpMessage = gpMessages.GetMessage(1);
                if (gpMessage.IsError())    //DISVars
                {
                    message.AddError(2, "in_disvars not defined properly");
                    isvalid = true;
                }
                gpMessage = gpMessages.GetMessage(2);
                if (gpMessage.IsError())    //DELRC
                {
                    message.AddError(2, "in_delrc not defined properly");
                    isvalid = true;
                }
                gpMessage = gpMessages.GetMessage(3);
                if (gpMessage.IsError())    //Topelev
                {
                    message.AddError(2, "in_topelev not defined properly");
                    isvalid = true;
                }
                gpMessage = gpMessages.GetMessage(4);
                if (gpMessage.IsError())    //Botmelev
                {
                    message.AddError(2, "in_botmelev not defined properly");
                    isvalid = true;
                }
                gpMessage = gpMessages.GetMessage(5);
                if (gpMessage.IsError())    //dislayers
                {
                    message.AddError(2, "in_dislayers not defined properly");
                    isvalid = true;
                }
                gpMessage = gpMessages.GetMessage(6);
                if (gpMessage.IsError())    //basic
                {
                    message.AddError(2, "in_basic not defined properly");
                    isvalid = true;
                }
                gpMessage = gpMessages.GetMessage(7);
                if (gpMessage.IsError())    //basicarraymult
                {
                    message.AddError(2, "in_basicarraymult not defined properly");
                    isvalid = true;
                }

                // Every failing input is reported before this return, so the user sees all bad
                // parameters at once instead of one per run.
                if (isvalid == true)
                {
                    // At least one input is still invalid after defaults were applied. Nothing has
                    // been opened or written at this point.
                    return;
                }

                //Get input values and assign them to a dictionary of GPValues.  Also issue messages if any of the inputs are wrong
                IGPParameter param = (IGPParameter)paramvalues.get_Element(0);
                // Slot 0 is decoded as a feature layer rather than opened as a dataset, because
                // the boundary must yield a feature class for the origin and angle lookups.
                IGPValue inGPVal0 = m_GPUtilities.UnpackGPValue(param);
                IFeatureClass boundaryFC;
                IQueryFilter boundaryQFilter;
                m_GPUtilities.DecodeFeatureLayer(inGPVal0, out boundaryFC, out boundaryQFilter);
                // A null feature class means the value could not be decoded into a feature class,
                // and the run stops before any table is opened.
                if (boundaryFC == null)
                {
                    message.AddError(2, "Could not open input Boundary Features");
                    return;
                }

                param = (IGPParameter)paramvalues.get_Element(1);
                IGPValue inGPVal1 = m_GPUtilities.UnpackGPValue(param);
                // Opens the dataset behind the DISVars value; the direct cast and null check below
                // follow the same pattern for all seven tables.
                IDataset inDataset1 = m_GPUtilities.OpenDataset(inGPVal1);
                // This is a direct cast, so a dataset that is not a table throws and is caught by
                // the outer handler instead of reaching the null check. The same applies to each
                // table below.
                ITable disvars_Tbl = (ITable)inDataset1;
                // Catches the case where OpenDataset returned null, because casting null to ITable
                // gives null and not an exception.
                if (disvars_Tbl == null)
                {
                    message.AddError(2, "Could not open input DISVars table.");
                    return;
                }

                // Slot 2 opens the DELRC table that supplies row and column widths.
                param = (IGPParameter)paramvalues.get_Element(2);
                IGPValue inGPVal2 = m_GPUtilities.UnpackGPValue(param);
                IDataset inDataset2 = m_GPUtilities.OpenDataset(inGPVal2);
                ITable delrc_Tbl = (ITable)inDataset2;
                if (delrc_Tbl == null)
                {
                    message.AddError(2, "Could not open input DELRC table.");
                    return;
                }

                // Slot 3 opens the TopElev table; its IJK and TOPELEV columns are passed to the
                // worker.
                param = (IGPParameter)paramvalues.get_Element(3);
                IGPValue inGPVal3 = m_GPUtilities.UnpackGPValue(param);
                IDataset inDataset3 = m_GPUtilities.OpenDataset(inGPVal3);
                ITable topelev_Tbl = (ITable)inDataset3;
                if (topelev_Tbl == null)
                {
                    message.AddError(2, "Could not open input TopElev table.");
                    return;
                }

                // Slot 4 opens the BotmElev table; its IJK, BOTMELEV and BOTMELEVCBD columns are
                // passed to the worker.
                param = (IGPParameter)paramvalues.get_Element(4);
                IGPValue inGPVal4 = m_GPUtilities.UnpackGPValue(param);
                IDataset inDataset4 = m_GPUtilities.OpenDataset(inGPVal4);
                ITable botmelev_Tbl = (ITable)inDataset4;
                if (botmelev_Tbl == null)
                {
                    message.AddError(2, "Could not open input BotmElev table.");
                    return;
                }

                // Slot 5 opens the DISLayers table with per-layer LAYER, LAYCBD and multiplier
                // columns.
                param = (IGPParameter)paramvalues.get_Element(5);
                IGPValue inGPVal5 = m_GPUtilities.UnpackGPValue(param);
                IDataset inDataset5 = m_GPUtilities.OpenDataset(inGPVal5);
                ITable dislayers_Tbl = (ITable)inDataset5;
                if (dislayers_Tbl == null)
                {
                    message.AddError(2, "Could not open input DISLayers table.");
                    return;
                }

                // Slot 6 opens the Basic table; its IJK and IBOUND columns are passed to the
                // worker.
                param = (IGPParameter)paramvalues.get_Element(6);
                IGPValue inGPVal6 = m_GPUtilities.UnpackGPValue(param);
                IDataset inDataset6 = m_GPUtilities.OpenDataset(inGPVal6);
                ITable basic_Tbl = (ITable)inDataset6;
                if (basic_Tbl == null)
                {
                    message.AddError(2, "Could not open input Basic table.");
                    return;
                }

                // Slot 7 opens the BasicArrayMult table; its LAYER and AM_IBOUND columns are
                // passed to the worker.
                param = (IGPParameter)paramvalues.get_Element(7);
                IGPValue inGPVal7 = m_GPUtilities.UnpackGPValue(param);
                IDataset inDataset7 = m_GPUtilities.OpenDataset(inGPVal7);
                ITable basicAM_Tbl = (ITable)inDataset7;
                if (basicAM_Tbl == null)
                {
                    message.AddError(2, "Could not open input BasicArrayMult table.");
                    return;
                }

                // Slot 8 is the output Node3D feature class. It is not validated here; its
                // location is resolved through the config below.
                IGPParameter outgpparam = (IGPParameter)paramvalues.get_Element(8);
                // This output value is keyed under NODE3D for the config lookup. If the output can
                // be added to the map, it is later replaced by a value built from the resolved
                // path.
                IGPValue outValue = m_GPUtilities.UnpackGPValue(outgpparam);



                //Get file information and initialize ApLayer class.  Look for problems and report any errors
                m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                if (m_ahdName == null || m_ahdName == "")
                {
                    m_ahdName = GWConfig.GWConfig.GWXMlFile();
                }
                if (m_ahProjName == null || m_ahProjName == "")
                {
                    m_ahProjName = "";
                }
                // A new manager is created for this run; the later config lookups and the final
                // save all use it.
                m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                // The returned node name identifies the loaded configuration in every later
                // ApConfigGP call and in the save at the end.
                m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                // Keys must match the ApLayer tag names added to pAllLayers, because
                // GetApLayersByGPValueCollection pairs each tag with its GPValue. A duplicate tag
                // makes Hashtable.Add throw.
                Hashtable inFCs = new Hashtable();    //the key is the FC tag name; the value is input GPValue

                // Collects one ApLayer declaration per tag, nine in all: eight inputs and the
                // NODE3D output. The SharedFeatures index helpers below receive this collection
                // along with each table.
                ApLayers pAllLayers = new ApLayersClass();
                ApFields pFields;
                ApField pField;

                // Holds the tag of the field or layer currently being added; it is reused as the
                // collection key in each Add call.
                string tagName = "";
                ApLayer pLayerTemp = default(ApLayer);

                // Each block declares the fields a table must carry. apFMERequired fields are the
                // ones whose indices are looked up and passed to the native worker; apFMEOptional
                // marks the identifier-style fields.
                pLayerTemp = new ApLayerClass();
                // Declares the boundary polygon layer as an input and lists the fields it must
                // carry.
                pLayerTemp.TagName = "BOUNDARY";
                pLayerTemp.ForInput = true;
                pFields = (ApFields)pLayerTemp.Fields;
                //("OBJECT ID", "SHAPE", "FID_BOUNDA", "FID_Model_Grid", "INITIAL_HEA", "ORIGINX", "ORIGINY", "LUSE_FID", "HydroID", "FMP_FID")
                //'ORIGINX' 'ORIGINY' 'ANGLE' HYDROCODE HydroID FTYPE
                tagName = "ORIGINX";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "ORIGINY";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "ANGLE";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                // FTYPE, HydroID, HYDROCODE and MODELID are registered as optional, so their
                // absence does not make the configuration lookup fail.
                tagName = "FTYPE";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(pField, tagName);
                tagName = "HydroID";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(pField, tagName);
                tagName = "HYDROCODE";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(pField, tagName);
                tagName = "MODELID";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(pField, tagName);
                // The tag is reread from the layer so that the collection key and the Hashtable
                // key are always the same string.
                tagName = pLayerTemp.TagName;
                // Layer tags serve as collection keys, so each of the nine tags must be unique in
                // pAllLayers as well as in inFCs.
                pAllLayers.Add(pLayerTemp, tagName);
                // Pairs the BOUNDARY tag with the boundary value from slot 0; the pairing by tag,
                // not by slot, is what the config lookup uses.
                inFCs.Add(pLayerTemp.TagName, inGPVal0);

                pLayerTemp = new ApLayerClass();
                // DISVARS declares the grid dimension columns; NLAY, NROW and NCOL are required
                // because the three indices checked after GetDISVarsFieldIdx must all be found.
                pLayerTemp.TagName = "DISVARS";
                pLayerTemp.ForInput = true;
                pFields = (ApFields)(pLayerTemp.Fields);
                //("OBJECTID", "NLAY", "NROW", "NCOL", "ITMUNI", "LENUNI", "LTRLY")
                tagName = "NLAY";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "NROW";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "NCOL";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                // ITMUNI, LENUNI and REFTIME are optional, so their absence does not stop the run.
                tagName = "ITMUNI";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(pField, tagName);
                tagName = "LENUNI";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(pField, tagName);
                tagName = "REFTIME";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(pField, tagName);
                tagName = pLayerTemp.TagName;
                pAllLayers.Add(pLayerTemp, tagName);
                // DISVARS is paired with the value from slot 1.
                inFCs.Add(pLayerTemp.TagName, inGPVal1);

                pLayerTemp = new ApLayerClass();
                // DELRC declares the width table. DIRECTION, NUM and WIDTH correspond to
                // idx_delr_Dir, idx_delr_NumDir and idx_delr_Width, and all three must be found.
                pLayerTemp.TagName = "DELRC";
                pLayerTemp.ForInput = true;
                pFields = (ApFields)(pLayerTemp.Fields);
                //("DIR_ROW_COL", "NUM_R_C", "VYWIDTH_FEET")
                tagName = "DIRECTION";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "NUM";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "WIDTH";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = pLayerTemp.TagName;
                pAllLayers.Add(pLayerTemp, tagName);
                // DELRC is paired with the value from slot 2.
                inFCs.Add(pLayerTemp.TagName, inGPVal2);

                pLayerTemp = new ApLayerClass();
                // The layer tag TOPELEV and its field tag TOPELEV share a name but sit in
                // different collections, so they do not collide.
                pLayerTemp.TagName = "TOPELEV";
                pLayerTemp.ForInput = true;
                pFields = (ApFields)(pLayerTemp.Fields);
                //("ID", "TOP")
                tagName = "IJK";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "TOPELEV";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = pLayerTemp.TagName;
                pAllLayers.Add(pLayerTemp, tagName);
                // TOPELEV is paired with the value from slot 3.
                inFCs.Add(pLayerTemp.TagName, inGPVal3);

                pLayerTemp = new ApLayerClass();
                // BOTMELEV requires both BOTMELEV and BOTMELEVCBD, matching the three indices the
                // BotmElev check insists on.
                pLayerTemp.TagName = "BOTMELEV";
                pLayerTemp.ForInput = true;
                pFields = (ApFields)(pLayerTemp.Fields);
                //("ID", "ELEV", "ELEV_CBD")
                tagName = "IJK";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "BOTMELEV";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "BOTMELEVCBD";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = pLayerTemp.TagName;
                pAllLayers.Add(pLayerTemp, tagName);
                // BOTMELEV is paired with the value from slot 4.
                inFCs.Add(pLayerTemp.TagName, inGPVal4);

                pLayerTemp = new ApLayerClass();
                // DISLAYERS requires all five columns, matching the five-way index check and the
                // five idx_disl_ arguments passed to the worker.
                pLayerTemp.TagName = "DISLAYERS";
                pLayerTemp.ForInput = true;
                pFields = (ApFields)(pLayerTemp.Fields);
                //("LAYER", "LAYCBD", "AM_TOP", "AM_BOT", "AM_BOT_CBD")
                tagName = "LAYER";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "LAYCBD";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "AM_TOPELEV";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "AM_BOTMELEV";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "AM_BOTMELEVCBD";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = pLayerTemp.TagName;
                pAllLayers.Add(pLayerTemp, tagName);
                // DISLAYERS is paired with the value from slot 5.
                inFCs.Add(pLayerTemp.TagName, inGPVal5);

                pLayerTemp = new ApLayerClass();
                // BASIC requires IJK and IBOUND, the two Basic columns passed to the worker.
                pLayerTemp.TagName = "BASIC";
                pLayerTemp.ForInput = true;
                pFields = (ApFields)(pLayerTemp.Fields);
                //("ID", "IBOUND", "STRT")
                tagName = "IJK";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "IBOUND";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                // STRT is registered, but its index is never checked or passed on, so a missing
                // STRT column does not stop the run.
                tagName = "STRT";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(pField, tagName);
                tagName = pLayerTemp.TagName;
                pAllLayers.Add(pLayerTemp, tagName);
                // BASIC is paired with the value from slot 6.
                inFCs.Add(pLayerTemp.TagName, inGPVal6);

                pLayerTemp = new ApLayerClass();
                // BASICARRAYMULT requires LAYER and AM_IBOUND; AM_STRT is optional, and its index
                // is not part of the check after GetBasicArrayMultFieldIdx.
                pLayerTemp.TagName = "BASICARRAYMULT";
                pLayerTemp.ForInput = true;
                pFields = (ApFields)(pLayerTemp.Fields);
                //("LAYER", "AM_IBOUND", "AM_STRT")
                tagName = "LAYER";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "AM_IBOUND";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = "AM_STRT";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(pField, tagName);
                tagName = pLayerTemp.TagName;
                pAllLayers.Add(pLayerTemp, tagName);
                // BASICARRAYMULT is paired with the value from slot 7.
                inFCs.Add(pLayerTemp.TagName, inGPVal7);

                // The output layer is declared with Z and without M, because the worker writes 3D
                // points.
                pLayerTemp = new ApLayerClass();
                // NODE3D is the only declaration with ForInput set to false, marking it as the
                // layer the run writes to.
                pLayerTemp.TagName = "NODE3D";
                pLayerTemp.ForInput = false;
                pLayerTemp.hasZ = ApHas.hasYes;
                pLayerTemp.hasM = ApHas.hasNo;
                pFields = (ApFields)(pLayerTemp.Fields);
                tagName = "HydroID";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(pField, tagName);
                tagName = "HYDROCODE";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                pFields.Add(pField, tagName);
                // IJK is the only required field on the output; HydroID and HYDROCODE are
                // optional.
                tagName = "IJK";
                pField = new ApFieldClass();
                pField.TagName = tagName;
                pField.MustExist = (short)ApFieldMustExist.apFMERequired;
                pFields.Add(pField, tagName);
                tagName = pLayerTemp.TagName;
                pAllLayers.Add(pLayerTemp, tagName);
                // The output GPValue is keyed as well, so the target location and name of NODE3D
                // are resolved together with the inputs.
                inFCs.Add(pLayerTemp.TagName, outValue);

                // Get Feature classes and other objects from config file and make sure input datasets have all the required fields
                ApLayers pProjLayers;
                // Starts empty, so any text the lookup writes into it counts as a failure.
                string errorMessage = "";
                // This returns the config-resolved layers and fills errorMessage when a required
                // field is missing. A non-empty message aborts the run.
                pProjLayers = ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pAllLayers, inFCs, ref errorMessage);

                if (errorMessage.Length > 0)
                {
                    // The lookup's own text is reported as is, so the user sees which layer or
                    // field the configuration could not satisfy.
                    message.AddError(2, errorMessage);
                    return;
                }

                // NODE3D must be the same tag used when declaring the output layer, or the lookup
                // below finds nothing.
                tagName = "NODE3D";
                // From here on, pLayerTemp refers to the resolved NODE3D layer. Its TargetLocation
                // and Name build the path used to open the class, assign identifiers and add it to
                // the map.
                pLayerTemp = pProjLayers.GetApLayerByTagName(tagName);

                // The feature class is opened by its path string instead of from outValue, so the
                // configuration decides where the output lives.
                IFeatureClass node3DFC = null;
                try
                {
                    // The path is the workspace location joined with a backslash and the class
                    // name, for example "C:\\data\\model.gdb" + "\\" + "Node3D".
                    node3DFC = m_GPUtilities.OpenFeatureClassFromString(pLayerTemp.TargetLocation + "\\" + pLayerTemp.Name);
                }
                catch (System.Exception)
                {
                    node3DFC = null;
                    message.AddError(2, "Could not open Node3D feature class");
                    return;
                }

                //Get indices to GP table fields
                int idx_dis_nlay = -1;
                int idx_dis_nrow = -1;
                int idx_dis_ncol = -1;
                // note that idx_dis_itmuni, idx_dis_lenuni, idx_dis_reftime are not obtained here	

                SharedFeatures.GetDISVarsFieldIdx(pAllLayers, disvars_Tbl, out idx_dis_nlay, out idx_dis_nrow, out idx_dis_ncol);
                // -1 marks a field that was not found. The helper is expected to leave the
                // variable at -1 when the lookup fails.
                if (idx_dis_nlay == -1 || idx_dis_nrow == -1 || idx_dis_ncol == -1)
                {
                    message.AddError(2, "Could not find DIS table fields.");
                    return;
                }

                // Column indices in the DELRC table for direction, count and width; GetDELRCValues
                // needs all three.
                int idx_delr_Dir = -1;
                int idx_delr_NumDir = -1;
                int idx_delr_Width = -1;
                SharedFeatures.GetDELRCFieldIdx(pAllLayers, delrc_Tbl, out idx_delr_Dir, out idx_delr_NumDir, out idx_delr_Width);
                if (idx_delr_Dir == -1 || idx_delr_NumDir == -1 || idx_delr_Width == -1)
                {
                    message.AddError(2, "Could not find DELRC table fields.");
                    return;
                }

                // Column indices in the boundary feature class for the x origin, y origin and
                // rotation angle.
                int idx_boundary_x = -1;
                int idx_boundary_y = -1;
                int idx_boundary_angle = -1;
                SharedFeatures.GetBoundaryFieldIdx(pAllLayers, boundaryFC, out idx_boundary_x, out idx_boundary_y, out idx_boundary_angle);
                if (idx_boundary_x == -1 || idx_boundary_y == -1 || idx_boundary_angle == -1)
                {
                    message.AddError(2, "Could not find Origin and Angle fields.");
                    return;
                }

                //Get values from these tables
                int nlay = -1;
                int nrow = -1;
                int ncol = -1;
                // A false return means the values could not be read, and nothing further is opened
                // or written.
                if (!SharedFeatures.GetDISVarsValues(disvars_Tbl, idx_dis_nlay, idx_dis_nrow, idx_dis_ncol, out nlay, out nrow, out ncol))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                //delr and delc should be the same length - determined from DISVars table
                double[] delr;
                // With nrow 50 and ncol 40, delr holds 40 column widths and delc holds 50 row
                // heights. The worker receives delr as row_width and delc as col_width.
                double[] delc;
                // nrow comes before ncol, the helper's parameter order: delr gets NCOL widths and
                // delc NROW heights.
                if (!SharedFeatures.GetDELRCValues(delrc_Tbl, idx_delr_Dir, idx_delr_NumDir, idx_delr_Width, nrow, ncol, out delr, out delc))
                {
                    message.AddError(2, "Could not read DELRC table.");
                    return;
                }

                // The worker receives these three values in place of the boundary feature class
                // itself.
                double xOrigin;
                double yOrigin;
                double dAngle;
                // The origin and angle are read from the boundary feature class and place the grid
                // in map space for the worker.
                if (!SharedFeatures.GetBoundaryInfo(boundaryFC, idx_boundary_x, idx_boundary_y, idx_boundary_angle, out xOrigin, out yOrigin, out dAngle))
                {
                    message.AddError(2, "Could not read Boundary polygon.");
                    return;
                }

                // The TopElev columns must be found before the worker is called. The Node3D
                // feature class is already open at this point, but nothing has been written to it
                // yet.
                int idx_topelev_ijk = -1;
                int idx_topelev_topelev = -1;
                SharedFeatures.GetTopElevFieldIdx(pAllLayers, topelev_Tbl, out idx_topelev_ijk, out idx_topelev_topelev);
                if (idx_topelev_ijk == -1 || idx_topelev_topelev == -1)
                {
                    message.AddError(2, "Could not read TopElev table");
                    return;
                }

                // All three BotmElev columns are needed, including the confining-bed column
                // BOTMELEVCBD.
                int idx_botmelev_ijk = -1;
                int idx_botmelev_botmelev = -1;
                int idx_botmelev_botmelevcbd = -1;
                SharedFeatures.GetBotmElevFieldIdx(pAllLayers, botmelev_Tbl, out idx_botmelev_ijk, out idx_botmelev_botmelev, out idx_botmelev_botmelevcbd);
                if (idx_botmelev_ijk == -1 || idx_botmelev_botmelev == -1 || idx_botmelev_botmelevcbd == -1)
                {
                    message.AddError(2, "Could not read BotmElev table");
                    return;
                }

                // All five DISLayers columns must be found; any missing column stops the run with
                // a single error.
                int idx_disl_layer = -1;
                int idx_disl_laycbd = -1;
                int idx_disl_amtopelev = -1;
                int idx_disl_ambotmelev = -1;
                int idx_disl_ambotmelevcbd = -1;
                SharedFeatures.GetDISLayersFieldIdx(pAllLayers, dislayers_Tbl, out idx_disl_layer, out idx_disl_laycbd, out idx_disl_amtopelev, out idx_disl_ambotmelev, out idx_disl_ambotmelevcbd);
                if (idx_disl_layer == -1 || idx_disl_laycbd == -1 || idx_disl_amtopelev == -1 || idx_disl_ambotmelev == -1 || idx_disl_ambotmelevcbd == -1)
                {
                    message.AddError(2, "Could not read DISLayers table");
                    return;
                }


                // idx_bas_strt is filled by the helper but is neither checked nor passed to the
                // worker.
                int idx_bas_ijk = -1;
                int idx_bas_ibound = -1;
                int idx_bas_strt = -1;
                SharedFeatures.GetBasicFieldIdx(pAllLayers, basic_Tbl, out idx_bas_ijk, out idx_bas_ibound, out idx_bas_strt);
                // Only IJK and IBOUND are required for the worker. strt is fetched but not
                // checked.
                if (idx_bas_ijk == -1 || idx_bas_ibound == -1)
                {
                    message.AddError(2, "Could not read Basic table");
                    return;
                }


                // idx_bam_amstrt is filled by the helper but is neither checked nor passed to the
                // worker.
                int idx_bam_layer = -1;
                int idx_bam_amibound = -1;
                int idx_bam_amstrt = -1;
                SharedFeatures.GetBasicArrayMultFieldIdx(pAllLayers, basicAM_Tbl, out idx_bam_layer, out idx_bam_amibound, out idx_bam_amstrt);
                if (idx_bam_layer == -1 || idx_bam_amibound == -1)
                {
                    message.AddError(2, "Could not read BasicArrayMult table");
                    return;
                }

                //passed everything with flying colors!  Create the Node 3D features
                bool retval = fnCreateNode3D(node3DFC, topelev_Tbl, botmelev_Tbl, dislayers_Tbl, basic_Tbl, basicAM_Tbl, trackcancel, message,
                    xOrigin, yOrigin, dAngle, nlay, nrow, ncol, delr, delc, idx_topelev_ijk, idx_topelev_topelev, idx_botmelev_ijk,
                    idx_botmelev_botmelev, idx_botmelev_botmelevcbd, idx_disl_layer, idx_disl_laycbd, idx_disl_amtopelev, idx_disl_ambotmelev,
                    idx_disl_ambotmelevcbd, idx_bas_ijk, idx_bas_ibound, idx_bam_layer, idx_bam_amibound);

                // A false return stops the run before identifiers are assigned, but features
                // already written by the worker are left in place.
                if (!retval)
                {
                    // The identifier, map and save steps below are skipped when the worker returns
                    // false.
                    message.AddError(2, "Could not write Node3D features.");
                    return;
                }

                // Add assigning HydroID
                // 2/27/2009 - no point dealing with rotation and such - just arcgis its calculations
                //NumberingScheme
                try
                {
                    // The tool receives the output class path and an empty second argument.
                    IVariantArray daParams = new VarArrayClass();
                    // The path is built the same way as when the feature class was opened, so the
                    // tool acts on the class the worker just wrote.
                    daParams.Add(pLayerTemp.TargetLocation + "\\" + pLayerTemp.Name);  //Input Features
                    daParams.Add("");                                          //Table
                    // The toolbox must be registered on the geoprocessor before the tool can be
                    // called by its "_archydro" alias.
                    GPUtils.AddSurfaceWaterToolbox(m_gp);
                    // Runs the tool by its toolbox alias through the same geoprocessor, passing
                    // trackcancel so the run can be cancelled.
                    m_gp.Execute("AssignHydroID_archydro", daParams, trackcancel);

                }
                catch (System.Exception ex)
                {
                    // Something wrong because the complete results aren't needed.  No big need to worry - just keep going
                    message.AddWarning("AssignHydroID:  " + ex.Message);
                }


                //Add output to map
                if (m_GPUtilities.CanAddToMap())
                {
                    // Builds a feature-layer output value from the resolved path and packs it into
                    // the slot 8 parameter, so the tool's output points to the class that was
                    // actually written.
                    outValue = m_GPUtilities.CreateParameterValue(pLayerTemp.TargetLocation + "\\" + pLayerTemp.Name, new GPFeatureLayerTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput);
                    m_GPUtilities.PackGPValue(outValue, outgpparam);
                    // The layer is added under the configured class name.
                    m_GPUtilities.AddToMap(outValue, pLayerTemp.Name, false, null);
                }


                // Saving writes back any config changes made during the layer lookup. The early
                // returns above skip this save.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception ex)
            {
                // Any exception, including a failed table cast or COM error, ends the run with its
                // message as an error. The config save is skipped in that case.
                message.AddError(2, ex.Message);
            }
        }

        /// <summary>
        /// Gets the function name by asking the function factory for this tool's Name.
        /// </summary>
        public IName FullName
        {
            get
            {
                // A new factory is created on each access of the property.
                IGPFunctionFactory functionFactory = new AHFunctionFactory() as IGPFunctionFactory;
                return functionFactory.GetFunctionName(this.Name);
            }
        }

        /// <summary>
        /// No custom renderer is supplied for any parameter.
        /// </summary>
        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        /// <summary>
        /// Help topic identifier used with the help file below.
        /// </summary>
        private int m_HelpContextID = 7330025;
        public int HelpContext
        {
            get
            {
                return m_HelpContextID;
            }
        }

        /// <summary>
        /// Compiled help file that holds the topic named by HelpContext.
        /// </summary>
        private string m_szHelpFile = "ArcHydroGW.chm";
        public string HelpFile
        {
            get
            {
                return m_szHelpFile;
            }
        }

        /// <summary>
        /// Always returns true, so the tool is never disabled for licensing reasons.
        /// </summary>
        public bool IsLicensed()
        {
            return true;
        }

        /// <summary>
        /// Returns the metadata file name set in the field initializer.
        /// </summary>
        public string MetadataFile
        {
            get
            {
                return m_metadatafile;
            }
        }

        /// <summary>
        /// Identifier passed to the function factory by FullName; it differs from the display name
        /// shown to users.
        /// </summary>
        public string Name
        {
            get
            {
                return "CreateMODFLOWNode3D";
            }
        }

        /// <summary>
        /// This builds the nine parameters in the fixed order that Execute indexes by position, 0
        /// to 8.
        /// </summary>
        public IArray ParameterInfo
        {
            // Any failure, whether a missing configured layer or an exception, returns null, so
            // callers get either all nine parameters or none.
            get
            {
                try
                {
					// When the tool is opened outside a configured session, the environment values
					// may be empty, so the document falls back to GWConfig's default file.
					m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
					// The project name decides which project's layers the lookups below return.
					m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

                    if (m_ahdName == null || m_ahdName == "")
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }

                    if (m_ahProjName == null || m_ahProjName == "")
                    {
                        m_ahProjName = "";
                    }
                    // A new manager is created on each call, so the parameter list always reflects
                    // the document as it is currently loaded.
                    m_apProgMgr = new ApProgWorkMgrClass();
                    // Loads the configuration document; the node name it returns is used by every
                    // lookup below.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    // Parameters are added in slot order 0 to 8, which is the order Execute reads
                    // them by index.
                    IArray parameters = new ArrayClass();
                    IGPParameterEdit param = null;
                    string prjLayerFile = "";
                    // The BOUNDARY layer must exist in the configuration, or no parameters are
                    // returned at all.
                    ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref prjLayerFile);
                    // A missing configured layer returns null for the whole parameter list instead
                    // of a partial list, because a partial list would shift the positions that
                    // Execute depends on.
                    if (pLayer == null)
                    {
                        return null;
                    }
                    // An empty layer file is passed for the inputs. Only the output, at line 982,
                    // receives prjLayerFile.
                    param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_boundary", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    //'ORIGINX' ORIGINY 'ANGLE_FROM_' HydroID HYDROCODE FTYPE
                    IGPFeatureClassDomain domain = new GPFeatureClassDomainClass();
                    // Restricts the boundary input to simple features with polygon geometry, so
                    // other feature types and geometries fail validation.
                    domain.AddFeatureType(esriFeatureType.esriFTSimple);
                    domain.AddType(esriGeometryType.esriGeometryPolygon);
                    param.Domain = (IGPDomain)domain;
                    param.DisplayName = "Input Boundary Polygon Feature";

                    parameters.Add(param);

                    // prjLayerFile keeps changing with each lookup, but only the NODE3D lookup's
                    // value is used.
                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref prjLayerFile);
                    if (pLayer == null)
                    {
                        return null;
                    }
                    param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_disvars", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input DISVars Table";
                    // Groups the table inputs in the tool dialog; this affects only presentation,
                    // not slot order.
                    param.Category = "Discretization Tables";
                    parameters.Add(param);

                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref prjLayerFile);
                    if (pLayer == null)
                    {
                        return null;
                    }
                    param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_delrc", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input DELRC Table";
                    param.Category = "Discretization Tables";
                    parameters.Add(param);

                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "TOPELEV", ref prjLayerFile);
                    if (pLayer == null)
                    {
                        return null;
                    }
                    param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_topelev", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input TopElev Table";
                    param.Category = "Discretization Tables";
                    parameters.Add(param);

                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOTMELEV", ref prjLayerFile);
                    if (pLayer == null)
                    {
                        return null;
                    }
                    param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_botmelev", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input BotmElev Table";
                    param.Category = "Discretization Tables";
                    parameters.Add(param);

                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref prjLayerFile);
                    if (pLayer == null)
                    {
                        return null;
                    }
                    param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_dislayers", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input DISLayers Table";
                    param.Category = "Discretization Tables";
                    parameters.Add(param);

                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref prjLayerFile);
                    if (pLayer == null)
                    {
                        return null;
                    }
                    param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_basic", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input Basic Table";
                    // The two BAS6 inputs get their own category, separate from the discretization
                    // tables.
                    param.Category = "Basic Package (BAS6) Tables";
                    parameters.Add(param);

                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASICARRAYMULT", ref prjLayerFile);
                    if (pLayer == null)
                    {
                        return null;
                    }
                    param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_basicarraymult", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input BasicArrayMult Table";
                    param.Category = "Basic Package (BAS6) Tables";
                    parameters.Add(param);

                    // The NODE3D lookup runs last, so prjLayerFile holds the value it sets when
                    // the output parameter is built.
                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "NODE3D", ref prjLayerFile);
                    if (pLayer == null)
                    {
                        return null;
                    }
                    // The output parameter is the only one that receives a layer file, and it is
                    // marked required and output.
                    param = ApConfigGP.GetGPParameterFromApLayer(prjLayerFile, pLayer, "out_node3d", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired);
                    parameters.Add(param);

                    // At this point the list has exactly nine entries: eight required inputs and
                    // one required output.
                    return parameters;
                }
                catch (Exception)
                {
                    // An exception during configuration loading or a lookup gives the same null
                    // result as a missing layer.
                    return null;
                }
            }
        }

        /// <summary>
        /// Validates the current parameter values against the cached definitions and returns the
        /// resulting messages.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            try
            {
                // ParameterInfo is built on first validation and then reused. Execute relies on
                // this cached array and on the configuration ParameterInfo loaded.
                if (m_Parameters == null)
                {
                    m_Parameters = ParameterInfo;
                }

                // updateValues is passed through from the caller. Execute calls InternalValidate
                // with false in both places where Validate passes updateValues and true.
                IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                return validateMessages;
            }
            catch (Exception)
            {
                // Returns null on any exception, including the case where building ParameterInfo
                // itself fails.
                return null;
            }
        }
        #endregion
    }
}
