/*
 * Fills an existing Cell3D feature class with three-dimensional MODFLOW grid cells built from a
 * boundary polygon and several discretization and basic-package tables, as a geoprocessing tool.
 * ParameterInfo reads the tool configuration and builds nine input parameters in a fixed order,
 * plus a derived output. Validate caches those parameters in m_Parameters and copies input 8 into
 * output 9. Execute revalidates and fills any failing input from the configuration, opens each
 * dataset, and binds the tagged fields. It then reads grid sizes, widths and the origin through
 * SharedFeatures and hands everything to the worker, then assigns HydroIDs and saves the
 * configuration. The configuration state in m_apProgMgr, m_configNodeName, m_ahdName and
 * m_ahProjName is shared, and both ParameterInfo and Execute replace it.
 */
using System;
using System.Collections;
using System.Linq;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using Microsoft.Win32; 
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.APWR.ArcHydroGPTools;
using ArcHydroGW.GPFactory;
using ArcHydroGW.Utilities;
using ApFramework9;
using ESRI.ArcGIS.ADF.CATIDs;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;


namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{
    /// <summary>
    /// The fixed Guid and ProgId identify this class to COM, so changing either breaks existing
    /// registrations of the tool. ClassInterfaceType.None exposes only the implemented interfaces,
    /// here IGPFunction, rather than an automatic class interface.
    /// </summary>
    [Guid("084D84B6-4548-4c91-8A1B-25EFB6A988ED")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.CreateModflowCell3DFunction")]


    public class CreateModflowCell3DFunction : IGPFunction
    {
        #region member variables
        /// <summary>
        /// Parameter definitions that Validate caches from ParameterInfo on its first call. Execute
        /// passes this same array to InternalValidate as the schema for the values it receives, so
        /// the two arrays must agree position by position.
        /// </summary>
        private IArray m_Parameters = null;
        /// <summary>
        /// Shared helper for validating, unpacking and packing GP values, opening table datasets
        /// and decoding feature layers. Every parameter read in Execute and Validate goes through
        /// it.
        /// </summary>
        private IGPUtilities m_GPUtilities = null;
        /// <summary>
        /// Geoprocessor used for two separate jobs: reading the custom environment values that name
        /// the configuration document and project, and running the HydroID tool after the worker
        /// has written the cells.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp = null;
        /// <summary>
        /// Path of the configuration XML document. It comes from the "ahgwdocument" environment
        /// value or, when that is empty, from the default configuration file. It is passed by
        /// reference to LoadXml and later to SaveNode2File, so the file that is saved is the one
        /// that was loaded.
        /// </summary>
        private string m_ahdName = null;
        /// <summary>
        /// Project name used in every configuration lookup. It is normalised to an empty string
        /// when the environment gives null or empty, so later calls never receive null.
        /// </summary>
        private string m_ahProjName = null;
        /// <summary>
        /// Configuration manager holding the loaded XML. ParameterInfo creates a new one, and
        /// Execute creates another before binding, so each holds whichever document was last
        /// loaded. The ApConfigGP calls take it by reference.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr = null;
        /// <summary>
        /// Node name returned by LoadXml for the loaded configuration. It is passed with the
        /// manager to every lookup and names what SaveNode2File writes back at the end of a
        /// successful run.
        /// </summary>
        private string m_configNodeName = null;
        #endregion

        #region DLL import
        /// <summary>
        /// The worker takes the tables and field indices positionally. Argument order must match
        /// the native export exactly; a swap would go through without any error.
        /// </summary>
        private static bool fnCreateCell3D(IFeatureClass ipCell3D, ITable ipTopElevTable, ITable ipBotmElevTable,
            ITable ipDISLayersTable, ITable ipBasicTable, ITable ipBasicArrayMultTable, ITrackCancel ipTrackCancel,
            IGPMessages ipMessage, double XOrigin, double YOrigin, double Angle, int nlayers, int nrows, int ncols,
            double[] row_width, double[] col_width, int idx_top_ijk, int idx_top_topelev, int idx_botm_ijk, int idx_botm_botmelev,
            int idx_botm_botmelevcbd, int idx_disl_layer, int idx_disl_laycbd, int idx_disl_amtopelev, int idx_disl_ambotmelev, 
            int idx_disl_ambotmelevcbd, int idx_bas_ijk, int idx_bas_ibound, int idx_bam_layer, int idx_bam_amibound) => AHGW_Worker.Worker.fnCreateCell3D(ipCell3D, ipTopElevTable, ipBotmElevTable, ipDISLayersTable, ipBasicTable, ipBasicArrayMultTable, ipTrackCancel, ipMessage, XOrigin, YOrigin, Angle, nlayers, nrows, ncols, row_width, col_width, idx_top_ijk, idx_top_topelev, idx_botm_ijk, idx_botm_botmelev, idx_botm_botmelevcbd, idx_disl_layer, idx_disl_laycbd, idx_disl_amtopelev, idx_disl_ambotmelev, idx_disl_ambotmelevcbd, idx_bas_ijk, idx_bas_ibound, idx_bam_layer, idx_bam_amibound);
        #endregion

        #region constructors
        /// <summary>
        /// Only the helper objects are created here. No configuration is loaded until ParameterInfo
        /// or Execute runs, so the configuration fields stay null after construction.
        /// </summary>
        public CreateModflowCell3DFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }
        #endregion
        #region IGPFunction Members
        //No custom dialog.
        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            get { return null; }
        }
        //The display name of the GP function in the tool dialog.
        public string DisplayName
        {
            // This is the label shown in the tool dialog. Name and FullName use the separate
            // identifier "CreateMODFLOWCell3D".
            get { return "Create MODFLOW Cell3D"; }
        }
        //Executes the GP function.
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {

            // Any exception inside the run is caught by the outer handler and turned into an error
            // message, so the framework never sees an exception from this method. The HydroID step
            // has its own inner handler so that its failure only warns.
            try
            {
                //check for valid parameters
                IGPMessages valMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                //if valMessages == Error
                bool needsUpdate = false;
                // If validation already failed overall, this forces a second validation pass even
                // when message 0 through 8 show no individual errors.
                if (valMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                { needsUpdate = true; }

                // These locals are reused by all nine default-fill blocks. workLayerName is filled
                // by reference in GetApLayer with the configured layer's name and then passed to
                // GPValueFromApLayer to build the replacement value.
                ESRI.ArcGIS.Geoprocessing.IGPParameter param;
                ApFramework9.ApLayer outApLayer;
                IGPValue gpInitialValue;
                string workLayerName = "";
                //query Boundary layer
                IGPMessage valError = valMessages.GetMessage(0);
                // Validation message i belongs to parameter i, in the order ParameterInfo adds
                // them, so indices 0 to 8 are the nine inputs. Only a parameter whose own message
                // is an error is replaced; a valid value the user chose is left untouched.
                if (valError.IsError())
                {
                    // The unpacked value is discarded; the parameter is refilled with the layer
                    // that the configuration maps to the BOUNDARY tag.
                    param = (IGPParameter)paramvalues.get_Element(0);
                    // The unpack result is not kept. This block only needs the parameter object,
                    // whose value is overwritten by the pack below.
                    m_GPUtilities.UnpackGPValue(param);
                    // This lookup uses m_apProgMgr and m_configNodeName as they stand, which is
                    // the configuration from the last ParameterInfo or earlier run. Execute loads
                    // a fresh copy only later, before binding. The tag string must match the one
                    // ParameterInfo used for the same position.
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref workLayerName);
                    // The replacement is built with input direction, the same direction
                    // ParameterInfo gave every one of the nine parameters, including Cell3D.
                    gpInitialValue = ApConfigGP.GPValueFromApLayer(workLayerName, outApLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpInitialValue, param);

                    // Any default that was packed forces the second validation pass below, so the
                    // new value is judged before any dataset is opened.
                    needsUpdate = true;
                }

                //query DISVars layer
                valError = valMessages.GetMessage(1);
                if (valError.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(param);
                    // The same pattern as the boundary block: position 1 is refilled from the
                    // DISVARS tag. A mismatch between position and tag would put the wrong
                    // configured table into this parameter.
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref workLayerName);
                    gpInitialValue = ApConfigGP.GPValueFromApLayer(workLayerName, outApLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpInitialValue, param);

                    needsUpdate = true;
                }

                //query DELRC layer
                valError = valMessages.GetMessage(2);
                if (valError.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(2);
                    m_GPUtilities.UnpackGPValue(param);
                    // The DELRC table supplies the row and column widths read later; it is
                    // refilled here under its own tag.
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref workLayerName);
                    gpInitialValue = ApConfigGP.GPValueFromApLayer(workLayerName, outApLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpInitialValue, param);

                    needsUpdate = true;
                }

                //query TopElev layer
                valError = valMessages.GetMessage(3);
                if (valError.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(3);
                    m_GPUtilities.UnpackGPValue(param);
                    // TOPELEV is both this layer tag and a field tag bound later. Here it names
                    // the configured table for position 3.
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "TOPELEV", ref workLayerName);
                    gpInitialValue = ApConfigGP.GPValueFromApLayer(workLayerName, outApLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpInitialValue, param);

                    needsUpdate = true;
                }

                //query BotmElev layer
                valError = valMessages.GetMessage(4);
                if (valError.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(4);
                    m_GPUtilities.UnpackGPValue(param);
                    // The BOTMELEV layer default goes to position 4, matching ParameterInfo's
                    // in_botmelev.
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOTMELEV", ref workLayerName);
                    gpInitialValue = ApConfigGP.GPValueFromApLayer(workLayerName, outApLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpInitialValue, param);

                    needsUpdate = true;
                }

                //query DISLayers layer
                valError = valMessages.GetMessage(5);
                if (valError.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(5);
                    m_GPUtilities.UnpackGPValue(param);
                    // The DISLAYERS default goes to position 5, matching in_dislayers.
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref workLayerName);
                    gpInitialValue = ApConfigGP.GPValueFromApLayer(workLayerName, outApLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpInitialValue, param);

                    needsUpdate = true;
                }

                //query Basic layer
                valError = valMessages.GetMessage(6);
                if (valError.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(6);
                    m_GPUtilities.UnpackGPValue(param);
                    // The BASIC default goes to position 6, matching in_basic.
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref workLayerName);
                    gpInitialValue = ApConfigGP.GPValueFromApLayer(workLayerName, outApLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpInitialValue, param);

                    needsUpdate = true;
                }

                //query BasicArrayMult layer
                valError = valMessages.GetMessage(7);
                if (valError.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(7);
                    m_GPUtilities.UnpackGPValue(param);
                    // The BASICARRAYMULT default goes to position 7, matching in_basicarraymult.
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASICARRAYMULT", ref workLayerName);
                    gpInitialValue = ApConfigGP.GPValueFromApLayer(workLayerName, outApLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpInitialValue, param);

                    needsUpdate = true;
                }

                //query Cell3D layer
                valError = valMessages.GetMessage(8);
                if (valError.IsError())
                {
                    param = (IGPParameter)paramvalues.get_Element(8);
                    m_GPUtilities.UnpackGPValue(param);
                    // The Cell3D default is looked up under CELL3D, the same tag ParameterInfo
                    // uses to prefill in_cell3d, so an empty or bad entry falls back to the
                    // configured layer.
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELL3D", ref workLayerName);
                    gpInitialValue = ApConfigGP.GPValueFromApLayer(workLayerName, outApLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpInitialValue, param);

                    needsUpdate = true;
                }

                // Validation is repeated so that the defaults just packed are checked before any
                // dataset is opened.
                if (needsUpdate)
                { valMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr); }

                //check for undefined parameters
                needsUpdate = false;
                // needsUpdate is reused as a failure flag. Every one of the nine messages is
                // checked before returning, so a run with several bad inputs reports all of them
                // at once, not only the first.
                valError = valMessages.GetMessage(0);
                if (valError.IsError())
                {
                    // Error code 2 is used for every error this tool adds, so callers cannot tell
                    // the failures apart by code, only by text.
                    message.AddError(2, "in_boundary not defined properly");
                    needsUpdate = true;
                }
                valError = valMessages.GetMessage(1);
                if (valError.IsError())
                {
                    message.AddError(2, "in_disvars not defined properly");
                    needsUpdate = true;
                }
                valError = valMessages.GetMessage(2);
                if (valError.IsError())
                {
                    message.AddError(2, "in_delrc not defined properly");
                    needsUpdate = true;
                }
                valError = valMessages.GetMessage(3);
                if (valError.IsError())
                {
                    message.AddError(2, "in_topelev not defined properly");
                    needsUpdate = true;
                }
                valError = valMessages.GetMessage(4);
                if (valError.IsError())
                {
                    message.AddError(2, "in_botmelev not defined properly");
                    needsUpdate = true;
                }
                valError = valMessages.GetMessage(5);
                if (valError.IsError())
                {
                    message.AddError(2, "in_dislayers not defined properly");
                    needsUpdate = true;
                }
                valError = valMessages.GetMessage(6);
                if (valError.IsError())
                {
                    message.AddError(2, "in_basic not defined properly");
                    needsUpdate = true;
                }
                valError = valMessages.GetMessage(7);
                if (valError.IsError())
                {
                    message.AddError(2, "in_basicarraymult not defined properly");
                    needsUpdate = true;
                }
                valError = valMessages.GetMessage(8);
                if (valError.IsError())
                {
                    message.AddError(2, "in_cell3d not defined properly");
                    needsUpdate = true;
                }
                // Returning here reports failure only through the messages; no dataset has been
                // opened and the configuration file is not saved.
                if (needsUpdate)
                { return; }


                //open the input boundary features
                param = (IGPParameter)paramvalues.get_Element(0);
                // gpValue is kept because the same value is registered under BOUNDARY in the
                // binding table later, so binding checks the exact layer opened here.
                IGPValue gpValue = m_GPUtilities.UnpackGPValue(param);
                IFeatureClass ipBoundaryFC;
                IQueryFilter outFilter;
                // A feature layer may carry a query filter, but outFilter is not applied. The
                // whole class is read.
                m_GPUtilities.DecodeFeatureLayer(gpValue, out ipBoundaryFC, out outFilter);
                // DecodeFeatureLayer leaves the class null when the value cannot be read as a
                // feature layer, and the run stops before any table is opened.
                if (ipBoundaryFC == null)
                {
                    message.AddError(2, "Could not open input Boundary Features");
                    return;
                }


                //open the TableView in_DISVars
                param = (IGPParameter)paramvalues.get_Element(1);
                IGPValue disVarValue = m_GPUtilities.UnpackGPValue(param);
                // Each table input is unpacked into its own variable because those values are
                // reused as the per-tag entries in the binding table. Only inputDataset is shared
                // and overwritten.
                IDataset inputDataset = m_GPUtilities.OpenDataset(disVarValue);
                // A dataset that is not a table gives null from the cast, and that null is
                // reported here.
                ITable ipDISVarsTable = inputDataset as ITable;
                if (ipDISVarsTable == null)
                {
                    message.AddError(2, "Could not open input DISVars table.");
                    return;
                }

                //open the TableView in_DELRC
                param = (IGPParameter)paramvalues.get_Element(2);
                // The DELRC table is opened the same way; a non-table dataset gives null from the
                // cast and stops the run.
                IGPValue delrcValue = m_GPUtilities.UnpackGPValue(param);
                inputDataset = m_GPUtilities.OpenDataset(delrcValue);
                ITable ipDELRCTable = inputDataset as ITable;
                if (ipDELRCTable == null)
                {
                    message.AddError(2, "Could not open input DELRC table.");
                    return;
                }

                //open the TableView in_TopElevs
                param = (IGPParameter)paramvalues.get_Element(3);
                // The TopElev table is passed straight to the worker along with its two bound
                // field indices.
                IGPValue topElevValue = m_GPUtilities.UnpackGPValue(param);
                inputDataset = m_GPUtilities.OpenDataset(topElevValue);
                ITable ipTopElevTable = inputDataset as ITable;
                if (ipTopElevTable == null)
                {
                    message.AddError(2, "Could not open input TopElev table.");
                    return;
                }

                //open the TableView in_BotmElevs
                param = (IGPParameter)paramvalues.get_Element(4);
                // The BotmElev table is also handed to the worker, with three field indices of its
                // own.
                IGPValue botmElevValue = m_GPUtilities.UnpackGPValue(param);
                inputDataset = m_GPUtilities.OpenDataset(botmElevValue);
                ITable ipBotmElevTable = inputDataset as ITable;
                if (ipBotmElevTable == null)
                {
                    message.AddError(2, "Could not open input BotmElev table.");
                    return;
                }

                //open the TableView in_DISLayers
                param = (IGPParameter)paramvalues.get_Element(5);
                // The DISLayers table feeds the worker with the layer numbers and array-multiplier
                // fields bound under DISLAYERS.
                IGPValue disLayersValue = m_GPUtilities.UnpackGPValue(param);
                inputDataset = m_GPUtilities.OpenDataset(disLayersValue);
                ITable ipDISLayersTable = inputDataset as ITable;
                if (ipDISLayersTable == null)
                {
                    message.AddError(2, "Could not open input DISLayers table.");
                    return;
                }

                //open the TableView in_Basic
                param = (IGPParameter)paramvalues.get_Element(6);
                // The Basic table goes to the worker with its IJK and IBOUND indices.
                IGPValue basicValue = m_GPUtilities.UnpackGPValue(param);
                inputDataset = m_GPUtilities.OpenDataset(basicValue);
                ITable ipBasicTable = inputDataset as ITable;
                if (ipBasicTable == null)
                {
                    message.AddError(2, "Could not open input Basic table.");
                    return;
                }

                //open the TableView in_BasicArrayMult
                param = (IGPParameter)paramvalues.get_Element(7);
                // The BasicArrayMult table goes to the worker with its LAYER and AM_IBOUND
                // indices.
                IGPValue basicArrayMultValue = m_GPUtilities.UnpackGPValue(param);
                inputDataset = m_GPUtilities.OpenDataset(basicArrayMultValue);
                ITable ipBasicArrayMultTable = inputDataset as ITable;
                if (ipBasicArrayMultTable == null)
                {
                    message.AddError(2, "Could not open input BasicArrayMult table.");
                    return;
                }

                //open the Cell3D feature class
                param = (IGPParameter)paramvalues.get_Element(8);
                // cell3DValue is kept both for the CELL3D binding entry and, through that binding,
                // for the path that the HydroID step is run against.
                IGPValue cell3DValue = m_GPUtilities.UnpackGPValue(param);
                IFeatureClass ipCell3D;
                // outFilter is overwritten here and, as with the boundary layer, not used
                // afterwards.
                m_GPUtilities.DecodeFeatureLayer(cell3DValue, out ipCell3D, out outFilter);
                if (ipCell3D == null)
                {
                    message.AddError(2, "Could not open input Cell3D Features");
                    return;
                }


                //extract parameters out of ahm file
                m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                // A null or empty document path falls back to the default configuration file, so
                // the path given to LoadXml is never empty.
                if (m_ahdName == null || m_ahdName.Length == 0)
                { m_ahdName = GWConfig.GWConfig.GWXMlFile(); }
                if (m_ahProjName == null || m_ahProjName.Length == 0)
                { m_ahProjName = ""; }
                // The config is reloaded from the document named in the environment, or the
                // default configuration file when none is set, replacing
                // whatever ParameterInfo loaded. The binding below resolves layers against this
                // fresh copy.
                m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                // LoadXml takes the document path by reference and returns the node name that
                // every later lookup and the final save use together.
                m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                //do the binding thing
                System.Collections.Hashtable layerWV = new System.Collections.Hashtable();
                // Collection of layer descriptions, keyed by tag, that
                // GetApLayersByGPValueCollection resolves against the configuration. Each block
                // below adds one entry and then registers the matching GP value.
                ApLayers apLayers = new ApLayersClass();

                //-----Boundary Layer field mapping

                ApLayer apLayer;
                ApFields apFields;
                ApField apField;
                // tagName is passed by reference as the key to each Add, so it must be reset
                // before every call. Reusing a stale value would key a field or layer under the
                // wrong tag.
                string tagName = "";
                apLayer = new ApLayerClass();
                apLayer.TagName = "BOUNDARY";
                // ForInput marks the boundary layer as something to read, not to create.
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                //add ORIGINX
                tagName = "ORIGINX";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                // MustExist = 1 is used for ORIGINX, ORIGINY and ANGLE because GetBoundaryFieldIdx
                // looks them up and the run stops if any index comes back as -1.
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add ORIGINY
                tagName = "ORIGINY";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add ANGLE
                tagName = "ANGLE";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add FTYPE
                tagName = "FTYPE";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                // FTYPE, HydroID, HYDROCODE and MODELID use MustExist = 3, while the fields the
                // worker reads use 1. Only the fields bound with 1 are re-checked for -1 further
                // down.
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                //add HydroID
                tagName = "HydroID";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                //add HYDROCODE
                tagName = "HYDROCODE";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                //add MODELID
                tagName = "MODELID";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                // The layer is keyed by its own tag, so the same string links the entry in
                // apLayers to the entry in layerWV added next.
                tagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagName);

                // Keys in layerWV must equal the TagName of a layer added to apLayers, so each GP
                // value is paired with its own field mapping.
                layerWV.Add(apLayer.TagName, gpValue);

                //-----DISVars Layer field mapping
                apLayer = new ApLayerClass();
                // DISVARS binds the grid size fields. NLAY, NROW and NCOL are required because
                // their values size the grid and the width arrays.
                apLayer.TagName = "DISVARS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                //add NLAY
                tagName = "NLAY";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                // NLAY, NROW and NCOL are read from one table through GetDISVarsFieldIdx and
                // GetDISVarsValues; any of them missing stops the run before the worker.
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add NROW
                tagName = "NROW";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add NCOL
                tagName = "NCOL";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add ITMUNI
                tagName = "ITMUNI";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                // ITMUNI, LENUNI and REFTIME are bound as optional and never read by this tool, so
                // tables without them still bind.
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                //add LENUNI
                tagName = "LENUNI";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                //add REFTIME
                tagName = "REFTIME";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                tagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagName);

                layerWV.Add(apLayer.TagName, disVarValue);


                //-----Delr Layer field mapping
                apLayer = new ApLayerClass();
                // DELRC holds the widths. DIRECTION, NUM and WIDTH together let GetDELRCValues
                // place each width into the row or column array.
                apLayer.TagName = "DELRC";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                //add DIRECTION
                tagName = "DIRECTION";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add NUM
                tagName = "NUM";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add WIDTH
                tagName = "WIDTH";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                tagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagName);

                layerWV.Add(apLayer.TagName, delrcValue);

                //---TopElev layer
                apLayer = new ApLayerClass();
                // Field tags live inside each layer's own field collection, so the field tag
                // TOPELEV here does not clash with the layer tag of the same name.
                apLayer.TagName = "TOPELEV";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                //add IJK
                tagName = "IJK";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                // IJK is also bound on BOTMELEV, BASIC and CELL3D. Each is a separate field in its
                // own table, so its column position is looked up per table.
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add TOPELEV
                tagName = "TOPELEV";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                tagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagName);

                layerWV.Add(apLayer.TagName, topElevValue);


                //------BotmElev Layer
                apLayer = new ApLayerClass();
                apLayer.TagName = "BOTMELEV";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                //add IJK
                tagName = "IJK";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add BOTMELEV
                tagName = "BOTMELEV";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add BOTMELEVCBD
                tagName = "BOTMELEVCBD";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                // BOTMELEVCBD is required along with BOTMELEV, since the worker receives both
                // indices and the run stops when either is -1.
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                tagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagName);

                layerWV.Add(apLayer.TagName, botmElevValue);

                //------DISLayers Layer
                apLayer = new ApLayerClass();
                // DISLAYERS supplies per-layer data: the layer number, the LAYCBD flag and three
                // array-multiplier fields, all required and all passed to the worker.
                apLayer.TagName = "DISLAYERS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                //add LAYER
                tagName = "LAYER";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add LAYCBD
                tagName = "LAYCBD";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add AM_TOPELEV
                tagName = "AM_TOPELEV";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add AM_BOTMELEV
                tagName = "AM_BOTMELEV";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add AM_BOTMELEVCBD
                tagName = "AM_BOTMELEVCBD";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                tagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagName);

                layerWV.Add(apLayer.TagName, disLayersValue);

                //-----Basic Layer field mapping
                apLayer = new ApLayerClass();
                // BASIC supplies IJK and IBOUND to the worker; STRT is bound only as optional.
                apLayer.TagName = "BASIC";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                //add IJK
                tagName = "IJK";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add IBOUND
                tagName = "IBOUND";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add STRT
                tagName = "STRT";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                tagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagName);

                layerWV.Add(apLayer.TagName, basicValue);

                //-----Basic ArrayMult Layer field mapping
                apLayer = new ApLayerClass();
                // BASICARRAYMULT mirrors BASIC per layer: AM_IBOUND is required and AM_STRT
                // optional, matching the fields checked later.
                apLayer.TagName = "BASICARRAYMULT";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;

                //add LAYER
                tagName = "LAYER";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add AM_IBOUND
                tagName = "AM_IBOUND";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 1;
                apFields.Add(ref apField, ref tagName);

                //add AM_STRT
                tagName = "AM_STRT";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                tagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagName);

                layerWV.Add(apLayer.TagName, basicArrayMultValue);

                //-----Cell3D output field mapping
                apLayer = new ApLayerClass();
                apLayer.TagName = "CELL3D";
                // Cell3D is bound as an input because it must already exist; the worker fills it
                // rather than creating it.
                apLayer.ForInput = true;
                // Z values are optional on the output, so Cell3D classes with or without Z are
                // both accepted when binding.
                apLayer.hasZ = ApHas.apHasOptional;
                apFields = apLayer.Fields;

                //add HydroID
                tagName = "HydroID";
                // Every Cell3D field is bound as optional, and no Cell3D field index is looked up
                // or passed to the worker; only the feature class itself is handed over.
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                //add HYDROCODE
                tagName = "HYDROCODE";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                //add IJK
                tagName = "IJK";
                apField = new ApFieldClass();
                apField.TagName = tagName;
                apField.MustExist = 3;
                apFields.Add(ref apField, ref tagName);

                tagName = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagName);

                // CELL3D is the ninth and last entry, so layerWV now holds one GP value for each
                // of the nine layer descriptions.
                layerWV.Add(apLayer.TagName, cell3DValue);
                // resultsMsg starts empty so that its length after binding can serve as the
                // success test.
                string resultsMsg = "";
                // Resolves each tagged layer against its matching GP value and checks the
                // MustExist rules. Any problem comes back as text in resultsMsg, not as an
                // exception.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, layerWV, ref resultsMsg);

                // An empty resultsMsg means every layer and required field was bound. Otherwise
                // the text is reported and nothing is written.
                if (resultsMsg.Length > 0)
                {
                    message.AddError(2, resultsMsg);
                    return;
                }

                //do some checking
                //Get DISVars field indices
                int nlay_field, nrow_field, ncol_field;
                // A field index of -1 marks a field that could not be found. The tool stops before
                // reading any values.
                SharedFeatures.GetDISVarsFieldIdx(apLayers, ipDISVarsTable, out nlay_field, out nrow_field, out ncol_field);
                if(nlay_field == -1 || nrow_field == -1 || ncol_field == -1)
                {
                    message.AddError(2, "Could not find DIS table fields.");
                    return;
                }

                //Get the DELRC field indices
                int dir_field, num_field, width_field;
                SharedFeatures.GetDELRCFieldIdx(apLayers, ipDELRCTable, out dir_field, out num_field, out width_field);
                // Width fields are checked separately from the grid-size fields, so the error text
                // tells which table lacked its tagged fields.
                if (dir_field == -1 || num_field == -1 || width_field == -1)
                {
                    message.AddError(2, "Could not find DELRC table fields.");
                    return;
                }

                //Get the boundary attributes
                int xorigin_field, yorigin_field, angle_field;
                SharedFeatures.GetBoundaryFieldIdx(apLayers, ipBoundaryFC, out xorigin_field, out yorigin_field, out angle_field);
                // The boundary attributes must be found before GetBoundaryInfo reads any values
                // from them.
                if (xorigin_field == -1 || yorigin_field == -1 || angle_field == -1)
                {
                    message.AddError(2, "Could not find Origin and Angle fields.");
                    return;
                }


                //Get number of layers
                int nlayers = -1;
                int nrows = -1;
                int ncols = -1;
                // GetDISVarsValues returns false when the table cannot be read, and then no width
                // arrays are built.
                if (!SharedFeatures.GetDISVarsValues(ipDISVarsTable, nlay_field, nrow_field, ncol_field, out nlayers, out nrows, out ncols))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                //Get row and col dims.
                double[] row_widths, col_widths;
                // The row and column width arrays are sized from nrows and ncols, so this must run
                // after GetDISVarsValues.
                if (!SharedFeatures.GetDELRCValues(ipDELRCTable, dir_field, num_field, width_field, nrows, ncols, out row_widths, out col_widths))
                {
                    message.AddError(2, "Could not read DELRC table.");
                    return;
                }


                //Get the XOrigin, YOrigin, and Angle of the first feature in boundary features
                //Should only be 1 feat
                double xOrigin;
                double yOrigin;
                double angle;
                // Only the first boundary feature's origin and angle are used. Any other features
                // in the class are ignored.
                if (!SharedFeatures.GetBoundaryInfo(ipBoundaryFC, xorigin_field, yorigin_field, angle_field, out xOrigin, out yOrigin, out angle))
                {
                    message.AddError(2, "Could not read Boundary polygon.");
                    return;
                }

                //Get the TopElev field indexes
                int ijk_field;
                int topelev_field;
                // The TopElev indices come from the fields bound under TOPELEV, looked up in the
                // opened TopElev table.
                SharedFeatures.GetTopElevFieldIdx(apLayers, ipTopElevTable, out ijk_field, out topelev_field);
                if(ijk_field == -1 || topelev_field == -1)
                {
                    message.AddError(2, "Could not read TopElev table");
                    return;
                }


                // The three BotmElev indices are all required, so a missing CBD bottom field stops
                // the run even though the other two exist.
                int ijk_field_botmelev, botmelev_field, botmelevcbd_field;
                SharedFeatures.GetBotmElevFieldIdx(apLayers, ipBotmElevTable, out ijk_field_botmelev, out botmelev_field, out botmelevcbd_field);
                if (ijk_field_botmelev == -1 || botmelev_field == -1 || botmelevcbd_field == -1)
                {
                    message.AddError(2, "Could not read BotmElev table");
                    return;
                }

                int layer_field_disl, laycbd_field_disl, amtopelev_field, ambotmelev_field, ambotmelevcbd_field;
                // All five DISLayers indices are required and each is passed as its own worker
                // argument.
                SharedFeatures.GetDISLayersFieldIdx(apLayers, ipDISLayersTable, out layer_field_disl, out laycbd_field_disl,
                    out amtopelev_field, out ambotmelev_field, out ambotmelevcbd_field);
                if (layer_field_disl == -1 || laycbd_field_disl == -1 || amtopelev_field == -1 || ambotmelev_field == -1 
                    || ambotmelevcbd_field == -1)
                {
                    message.AddError(2, "Could not read DISLayers table");
                    return;
                }

                int ijk_field_bas, ibound_field, strt_field;
                // strt_field is still filled here but not checked or used, because STRT is
                // optional.
                SharedFeatures.GetBasicFieldIdx(apLayers, ipBasicTable, out ijk_field_bas,
                    out ibound_field, out strt_field);
                // STRT has MustExist = 3 and is not passed to the worker, so only IJK and IBOUND
                // are required here.
                if (ijk_field_bas == -1 || ibound_field == -1)
                {
                    message.AddError(2, "Could not read Basic table");
                    return;
                }

                int layer_field_bam, amibound_field_bam, amstrt_field_bam;
                // amstrt_field_bam is filled but not checked or used, like strt_field.
                SharedFeatures.GetBasicArrayMultFieldIdx(apLayers, ipBasicArrayMultTable, out layer_field_bam,
                    out amibound_field_bam, out amstrt_field_bam);
                // AM_STRT is not required, matching the optional STRT field in the Basic table.
                if (layer_field_bam == -1 || amibound_field_bam == -1)
                {
                    message.AddError(2, "Could not read BasicArrayMult table");
                    return;
                }


                //call the worker dll to write the Cell3D Feature Class
                if (!fnCreateCell3D(ipCell3D, ipTopElevTable, ipBotmElevTable,
                    ipDISLayersTable, ipBasicTable, ipBasicArrayMultTable, trackcancel,
                    message, xOrigin, yOrigin, angle, nlayers, nrows, ncols, row_widths, col_widths,
                    ijk_field, topelev_field, ijk_field_botmelev, botmelev_field, botmelevcbd_field,
                    layer_field_disl, laycbd_field_disl, amtopelev_field, ambotmelev_field, ambotmelevcbd_field,
                    ijk_field_bas, ibound_field, layer_field_bam, amibound_field_bam))
                {
                    message.AddError(2, "Could not write Cell3D features.");
                    return;
                }

                //populate the HydroID field
                try
                {
                    // Create the variant array for the input parameter values.
                    IVariantArray vaInputArguments = new VarArrayClass();

                    // apLayer here is the last one built, the CELL3D entry, so the HydroID step
                    // runs against the Cell3D feature class at its resolved location. Reordering
                    // the binding blocks would point this at another table.
                    vaInputArguments.Add(apLayer.TargetLocation + @"\" + apLayer.Name);
                    vaInputArguments.Add("");
                    // The toolbox has to be added to m_gp before a tool in it can be run. The name
                    // "AssignHydroID_archydro" follows the geoprocessor's
                    // tool-name-underscore-alias form.
                    ArcHydroGW.Utilities.GPUtils.AddSurfaceWaterToolbox(m_gp);
                    // Runs after fnCreateCell3D has written the solids, so IDs are assigned to the
                    // new cells. A failure here only adds a warning; the cells already written
                    // stay in place.
                    m_gp.Execute("AssignHydroID_archydro", vaInputArguments, trackcancel);
                    
                }
                catch (Exception hydroIDException)
                {
                    // A HydroID failure is only a warning, so the run continues to the
                    // configuration save below.
                    message.AddWarning("AssignHydroID:  " + hydroIDException.Message);                
                }

                // The project configuration is saved only when every earlier check and the worker
                // call succeeded. Any early return leaves the file as it was loaded.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref  m_ahdName, ref m_configNodeName);

            }
            catch (Exception ex) 
            {
                // Errors caught here end the run after whatever was written before the exception;
                // the configuration save is skipped because it sits inside the same try block.
                message.AddError(2, ex.Message);
            
            }
        }
        //Function name object of the tool.
        public ESRI.ArcGIS.esriSystem.IName FullName
        { 
             get
             {
                 // A new factory is created on each read of this property, and the function name
                 // is looked up from it by the tool's internal name.
                 IGPFunctionFactory functionFactory = new AHFunctionFactory();
                 // This name must match the one the factory registers, and the Name property
                 // returns the same string.
                 return (IName)functionFactory.GetFunctionName("CreateMODFLOWCell3D");
             }
        }
        //No custom renderer.
        public object GetRenderer(IGPParameter pParam)
        { return null; }
        //Help context ID.
        public int HelpContext
        { get { return m_HelpContextID; } }
        //Link to help documentation
        public string HelpFile
        { get { return m_szHelpFile; } }
        //Returns whether the tool has a valid license
        public bool IsLicensed()
        { return true; }
        /// <summary>
        /// Field initialisers run before the constructor body, so these values are set regardless
        /// of where they are declared in the class.
        /// </summary>
        private string m_metadatafile = "CreateMODFLOWCell3D.xml";
        /// <summary>
        /// Help context id read by HelpContext, paired with the help file named in m_szHelpFile.
        /// </summary>
        private int m_HelpContextID = 7330004;
        private string m_szHelpFile = "ArcHydroGW.chm";
        //Link to XML based GP Function metadata.
        public string MetadataFile
        { get { return m_metadatafile; } }
        //Name of the tool.
        public string Name
        { get { return "CreateMODFLOWCell3D"; } }
        //Input and out parameters.
        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            // Each read of this property reloads the configuration and replaces m_apProgMgr and
            // m_configNodeName. Validate reads it only once because it caches the result.
            get
            {
                try
                {

                    //read the general info from the tools environment
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    // The same environment values Execute reads, with the same fallbacks, so both
                    // load the same document when the environment is unchanged.
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // With no document set in the environment, the tool falls back to the default
                    // configuration file so the dialog can still be built.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                    { m_ahdName = GWConfig.GWConfig.GWXMlFile(); }
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    { m_ahProjName = ""; }
                    m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName); 


                    // Parameters are added in a fixed order, inputs 0 to 8 and then the derived
                    // output at 9. Execute and Validate address them only by these positions, so
                    // inserting or reordering one shifts every index those methods use.
                    IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();
                    IGPParameterEdit gpParam;
                    string paramName = "";

                    // outApLayer and paramName are reused for each lookup; paramName is
                    // overwritten by reference every time and is used only for the Cell3D
                    // parameter.
                    ApFramework9.ApLayer outApLayer = null;

                    
                    //in_boundary
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref paramName);
                    // If any tag is missing from the configuration, the whole parameter list is
                    // null and the tool dialog cannot be shown.
                    if (outApLayer == null) { return null; }

                    // An empty first argument is passed for every input except Cell3D. The
                    // boundary parameter gets its own domain below, which the table parameters do
                    // not.
                    gpParam = ApConfigGP.GetGPParameterFromApLayer("", outApLayer, "in_boundary", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    // The domain limits in_boundary to simple features with polygon geometry, so
                    // other feature classes fail validation.
                    IGPFeatureClassDomain fcDomain = new GPFeatureClassDomainClass();
                    fcDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                    fcDomain.AddType(esriGeometryType.esriGeometryPolygon);
                    gpParam.Domain = (IGPDomain)fcDomain;
                
                    gpParam.DisplayName = "Input Boundary Polygon Feature";
                    parameters.Add(gpParam);


                    //in_DISVars

                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref paramName);
                    if (outApLayer == null) { return null; }

                    gpParam = ApConfigGP.GetGPParameterFromApLayer("", outApLayer, "in_disvars", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    gpParam.DisplayName = "Input DISVars Table";
                    // Category only groups the parameter in the dialog; it does not change its
                    // position in the array.
                    gpParam.Category = "Discretization Tables";
                    parameters.Add(gpParam);


                    //in_delrc

                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref paramName);
                    if (outApLayer == null) { return null; }

                    gpParam = ApConfigGP.GetGPParameterFromApLayer("", outApLayer, "in_delrc", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    gpParam.DisplayName = "Input DELRC Table";
                    gpParam.Category = "Discretization Tables";
                    parameters.Add(gpParam);

                    //in_TopElev

                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "TOPELEV", ref paramName);
                    if (outApLayer == null) { return null; }

                    gpParam = ApConfigGP.GetGPParameterFromApLayer("", outApLayer, "in_topelev", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    gpParam.DisplayName = "Input TopElev Table";
                    gpParam.Category = "Discretization Tables";
                    parameters.Add(gpParam);

                    //in_BotmElev

                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOTMELEV", ref paramName);
                    if (outApLayer == null) { return null; }

                    gpParam = ApConfigGP.GetGPParameterFromApLayer("", outApLayer, "in_botmelev", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    gpParam.DisplayName = "Input BotmElev Table";
                    gpParam.Category = "Discretization Tables";
                    parameters.Add(gpParam);

                    //in_DISLayers

                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISLAYERS", ref paramName);
                    if (outApLayer == null) { return null; }

                    gpParam = ApConfigGP.GetGPParameterFromApLayer("", outApLayer, "in_dislayers", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    gpParam.DisplayName = "Input DISLayers Table";
                    gpParam.Category = "Discretization Tables";
                    parameters.Add(gpParam);

                    //in_basic
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASIC", ref paramName);
                    if (outApLayer == null) { return null; }

                    gpParam = ApConfigGP.GetGPParameterFromApLayer("", outApLayer, "in_basic", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    gpParam.DisplayName = "Input Basic Table";
                    // The two basic-package tables share their own category, separate from the
                    // four discretization tables.
                    gpParam.Category = "Basic Package (BAS6) Tables";
                    parameters.Add(gpParam);

                    //in_basicarraymult
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BASICARRAYMULT", ref paramName);
                    if (outApLayer == null) { return null; }

                    gpParam = ApConfigGP.GetGPParameterFromApLayer("", outApLayer, "in_basicarraymult", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    gpParam.DisplayName = "Input BasicArrayMult Table";
                    gpParam.Category = "Basic Package (BAS6) Tables";
                    parameters.Add(gpParam);

                    //in_cell3D
                    outApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELL3D", ref paramName);
                    if (outApLayer == null) { return null; }

                    // Only Cell3D passes the resolved layer name, so it alone is prefilled with
                    // the configured layer.
                    gpParam = ApConfigGP.GetGPParameterFromApLayer(paramName, outApLayer, "in_cell3d", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    parameters.Add(gpParam);


                    //out_cell3D
                    IGPParameterEdit outCell3D = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_cell3d", "Output Cell3D Feature Class");
                    parameters.Add(outCell3D);

                    return parameters;
                }
                catch (Exception)
                {
                    // Any failure while building the parameters gives a null list, the same result
                    // as a missing config tag.
                    return null;
                }
            }
        }

        /// <summary>
        /// The framework calls this as inputs change. The first call builds and caches the
        /// parameter array; later calls reuse it without reloading the configuration.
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

                // The updateValues flag from the framework is passed through unchanged, while the
                // fourth argument is true here and false in Execute.
                IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                // The derived output is the input the tool updates.
                IGPValue gpValue = m_GPUtilities.UnpackGPValue(paramvalues.get_Element(8));
                // The value is cloned through IClone before it is packed, so the output parameter
                // gets its own copy rather than sharing the input's value object.
                IGPValue outValue = (IGPValue)((IClone)gpValue).Clone();
                m_GPUtilities.PackGPValue(outValue, (IGPParameter)paramvalues.get_Element(9));

                return validateMessages;
            }
            catch (Exception)
            {
                // Any exception, such as a missing element 8 or 9 or a value that cannot be
                // cloned, makes Validate return null instead of messages.
                return null;
            }
        }
        #endregion

    }

}
