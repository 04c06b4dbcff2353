/*
 * Implements an ArcGIS geoprocessing tool that takes a DISVars table, a DELRC table, an X/Y origin
 * and a rotation angle, and hands them to a worker routine that fills an output feature class.
 * Reading ParameterInfo loads the Arc Hydro groundwater XML configuration into shared fields and
 * builds six parameters at fixed positions: 0 DISVars, 1 DELRC, 2 origin X, 3 origin Y, 4 angle, 5
 * output. Validate and Execute address parameters by those positions. Validate caches the
 * parameter list on its first call, and both methods refill invalid table parameters from
 * configured defaults. Execute then opens the inputs, resolves the configured layers, runs the
 * worker, assigns HydroIDs, adds the result to the map and saves the configuration.
 */
using System;

using System.Runtime.InteropServices;
using System.Windows.Forms;

using ESRI.ArcGIS;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.ArcMapUI; 
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;

using ESRI.APWR.ArcHydroGPTools;
using ApFramework9;


namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{
    /// <summary>
    /// ClassInterfaceType.None with a fixed Guid and ProgId means COM clients reach the tool only
    /// through the interfaces it implements; changing the Guid or ProgId changes its COM identity.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
	[Guid("3cb02ce2-3ed3-4377-87c4-fda56a848e92")]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.DISToBoundaryFunction")]
	public class DISToBoundaryFunction : ESRI.ArcGIS.Geoprocessing.IGPFunction
	{
		/// <summary>
		/// Parameter definitions cached by Validate on its first call; Execute passes them to
		/// InternalValidate without filling them itself, so it relies on Validate having run first.
		/// </summary>
		IArray m_Parameters;
		/// <summary>
		/// Shared helper used for validating, unpacking, packing and opening geoprocessing values
		/// throughout the tool.
		/// </summary>
		IGPUtilities m_GPUtilities;
		/// <summary>
		/// Geoprocessor used both to read the ahgwdocument and ahgwprojectname environment values
		/// in ParameterInfo and to run AssignHydroID_archydro after a successful run.
		/// </summary>
		Geoprocessor m_gp = null;

        /// <summary>
        /// Path of the configuration XML document, set in ParameterInfo and passed back to
        /// SaveNode2File at the end of Execute.
        /// </summary>
        private string m_ahdName = null;
        /// <summary>
        /// Project name from the environment, or empty when unset; it is passed to every ApConfigGP
        /// lookup.
        /// </summary>
        private string m_ahProjName = null;
        /// <summary>
        /// Configuration manager that is recreated on each ParameterInfo read, together with
        /// m_configNodeName; Validate and Execute use whichever instance the last read left.
        /// </summary>
        ApProgWorkMgr m_apProgMgr = null;
        /// <summary>
        /// Node name returned by LoadXml; it selects the loaded configuration for ApConfigGP
        /// lookups and for the final save.
        /// </summary>
        private string m_configNodeName = null;

        /// <summary>
        /// The grid boundary is built by the AHGW_Worker library. It reports through message and
        /// honours ipTrackCancel.
        /// </summary>
        static bool fnDISToBoundary(ITable ipDISVarsTable, ITable ipDELRCTable, IFeatureClass ipBoundaryFC, ITrackCancel ipTrackCancel, double xorigin, double yorigin, double angle, IGPMessages message) => AHGW_Worker.Worker.fnDISToBoundary(ipDISVarsTable, ipDELRCTable, ipBoundaryFC, ipTrackCancel, xorigin, yorigin, angle, message);

		/// <summary>
		/// Creates only the helper objects; no configuration is loaded until ParameterInfo is read.
		/// </summary>
		public DISToBoundaryFunction()
		{
			this.m_GPUtilities = new GPUtilitiesClass();
            this.m_gp = new Geoprocessor();
		}

		/// <summary>
		/// Metadata file, help topic ID and help file, returned unchanged by the matching
		/// IGPFunction properties.
		/// </summary>
		private string m_metadatafile = "DISToBoundary.xml";
		private int m_HelpContextID = 7330006;
		private String m_szHelpFile = "ArcHydroGW.chm";

        #region IGPFunction Members

        /// <summary>
        /// Null, so no custom dialog class is named for this tool.
        /// </summary>
        public UID DialogCLSID
        {
            get { return null; }
        }

        /// <summary>
        /// Label shown to users; the internal tool name is returned by Name below.
        /// </summary>
        public string DisplayName
        {
            get { return "DIS to Boundary"; }
        }

        /// <summary>
        /// Runs the tool. Each early exit adds an error with code 2 and returns, so the worker
        /// routine is reached only once both tables open, the three numbers parse and the
        /// configured layers resolve.
        /// </summary>
        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            try
            {
                // Revalidates the incoming values against the cached definitions. Message i of the
                // result belongs to parameter i, which is why indices 0, 1 and 5 below pick out
                // the DISVars, DELRC and output parameters.
                IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                // Any error-level message forces a second validation pass later, even when the
                // error is on a numeric parameter that the refill steps below leave alone.
                bool doApUIUpdate = false;
                if ((validateMessages.MaxSeverity) == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    doApUIUpdate = true;
                }

                IGPParameter pGPParam;
                ApLayer pApLayer;
                IGPValue pGPValue;
                string lPath = "";

                // When the DISVars value is invalid, it is replaced by the DISVARS layer named in
                // the configuration. GetApLayer writes that layer's path into lPath, which then
                // builds the new input value.
                IGPMessage pMsg = validateMessages.GetMessage(0);
                if (pMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(pGPParam);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref lPath);
                    pGPValue = ApConfigGP.GPValueFromApLayer(lPath, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, (object)pGPParam);
                    doApUIUpdate = true;
                }
                // Same refill for the DELRC table, taken from the DELRC configuration entry.
                pMsg = validateMessages.GetMessage(1);
                if (pMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(pGPParam);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref lPath);
                    pGPValue = ApConfigGP.GPValueFromApLayer(lPath, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, (object)pGPParam);
                    doApUIUpdate = true;
                }
                // The output at index 5 is refilled as an output value from the BOUNDARY entry;
                // Validate refills only indices 0 and 1, so this refill happens only at run time.
                pMsg = validateMessages.GetMessage(5);
                if (pMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(5);
                    m_GPUtilities.UnpackGPValue(pGPParam);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref lPath);
                    pGPValue = ApConfigGP.GPValueFromApLayer(lPath, pApLayer, esriGPParameterDirection.esriGPParameterDirectionOutput);
                    m_GPUtilities.PackGPValue(pGPValue, (object)pGPParam);
                    doApUIUpdate = true;
                }

                // Validate again so the checks below see the refilled values rather than the first
                // pass's errors.
                if (doApUIUpdate)
                {
                    validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                // Reports every parameter among 0, 1 and 5 that is still invalid before returning,
                // so a single run lists all of them.
                bool returnWithError = false;
                pMsg = validateMessages.GetMessage(0);
                if (pMsg.IsError())
                {
                    message.AddError(2, "in_disvars not defined properly");
                    returnWithError = true;
                }
                pMsg = validateMessages.GetMessage(1);
                if (pMsg.IsError())
                {
                    message.AddError(2, "in_delrc not defined properly");
                    returnWithError = true;
                }
                pMsg = validateMessages.GetMessage(5);
                if (pMsg.IsError())
                {
                    message.AddError(2, "in_boundary not defined properly");
                    returnWithError = true;
                }
                
                if (returnWithError)
                {
                    return;
                }

                // The unpacked DISVars value is kept alongside the opened table, because it is
                // also keyed under DISVARS in the value collection built below.
                pGPParam = (IGPParameter)paramvalues.get_Element(0);
                IGPValue pInDISVarsValue = m_GPUtilities.UnpackGPValue(pGPParam);

                IDataset pDataset = m_GPUtilities.OpenDataset(pInDISVarsValue);
                ITable ipDISVarsTable = (ITable)pDataset;
                // A null dataset ends the run with an error before any other input is read.
                if ((ITable)ipDISVarsTable == null)
                {
                    message.AddError(2, "Could not open input DISVars table.");
                    return;
                }

                pGPParam = (IGPParameter)paramvalues.get_Element(1);
                IGPValue pInDELRCValue = m_GPUtilities.UnpackGPValue(pGPParam);

                IDataset pDataset2 = m_GPUtilities.OpenDataset(pInDELRCValue);
                ITable ipDELRCTable = (ITable)pDataset2;
                if ((ITable)ipDELRCTable == null)
                {
                    message.AddError(2, "Could not open input DELRC table.");
                    return;
                }
                // The output value is read here and later keyed under BOUNDARY for the
                // configuration resolver; its text form is not used to open the output.
                IGPParameter pOutBoundaryParam = (IGPParameter)paramvalues.get_Element(5);
                IGPValue pOutBoundaryValue = m_GPUtilities.UnpackGPValue(pOutBoundaryParam);

                IFeatureClass ipBoundaryFC = null;
                string strBoundaryFC = pOutBoundaryValue.GetAsText();

                // Origin X, origin Y and the angle are read back from their text with
                // double.TryParse using the current culture. For example, "1500.25" gives 1500.25,
                // while empty or non-numeric text stops the run with an error.
                pGPParam = (IGPParameter)paramvalues.get_Element(2);
                string sValue = pGPParam.Value.GetAsText();
                double originx;
                if (!double.TryParse(sValue, out originx))
                {
                    message.AddError(2, "Could not get X Origin");
                    return;
                }
                pGPParam = (IGPParameter)paramvalues.get_Element(3);
                sValue = pGPParam.Value.GetAsText();
                double originy;
                if (!double.TryParse(sValue, out originy))
                {
                    message.AddError(2, "Could not get Y Origin");
                    return;
                }
                pGPParam = (IGPParameter)paramvalues.get_Element(4);
                sValue = pGPParam.Value.GetAsText();
                double anglex;
                if (!double.TryParse(sValue, out anglex))
                {
                    message.AddError(2, "Could not get Angle");
                    return;
                }

                // Builds a description of the three layers the tool expects, each holding field
                // tags, and pairs each layer tag with the parameter value chosen for it.
                // Hashtable.Add throws on a duplicate key, so each tag may appear only once. Every
                // field gets the same MustExist value.
                System.Collections.Hashtable gpValCollection = new System.Collections.Hashtable();
                ApLayers pAPLayersIn = new ApLayers();
                ApFields pAPFields;
                ApField pAPField;
                string tagname = "";

                // Input descriptor listing the six DISVars field tags.
                pApLayer = new ApLayer();
                pApLayer.TagName = "DISVARS";
                pApLayer.ForInput = true;
                pAPFields = pApLayer.Fields;
                tagname = "NLAY";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "NROW";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "NCOL";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "ITMUNI";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "LENUNI";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "REFTIME";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = pApLayer.TagName;
                pAPLayersIn.Add(ref pApLayer, ref tagname);
                gpValCollection.Add(pApLayer.TagName, pInDISVarsValue);

                // Input descriptor listing the three DELRC field tags.
                pApLayer = new ApLayer();
                pApLayer.TagName = "DELRC";
                pApLayer.ForInput = true;
                pAPFields = pApLayer.Fields;
                tagname = "DIRECTION";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "NUM";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "WIDTH";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = pApLayer.TagName;
                pAPLayersIn.Add(ref pApLayer, ref tagname);
                gpValCollection.Add(pApLayer.TagName, pInDELRCValue);

                // ForInput is false here, marking BOUNDARY as the output descriptor; its eight
                // field tags are checked against the output's configuration.
                pApLayer = new ApLayer();
                pApLayer.TagName = "BOUNDARY";
                pApLayer.ForInput = false;
                pAPFields = pApLayer.Fields;
                tagname = "HydroID";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "HYDROCODE";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "MODELID";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "DESCRIPTION";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "ORIGINX";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "ORIGINY";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "ANGLE";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = "FTYPE";
                pAPField = new ApField();
                pAPField.TagName = tagname;
                pAPField.MustExist = 3;
                pAPFields.Add(ref pAPField, ref tagname);
                tagname = pApLayer.TagName;
                pAPLayersIn.Add(ref pApLayer, ref tagname);
                gpValCollection.Add(pApLayer.TagName, pOutBoundaryValue);

                ApLayers pAPLayersOut;
                string message3 = "";
                // Resolves the described layers against the configuration and the chosen values.
                // Any text left in message3 counts as failure and is reported as it stands.
                pAPLayersOut = ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pAPLayersIn, gpValCollection, ref message3);
                if (message3.Length > 0)
                {
                    message.AddError(2, message3);
                    return;
                }

                // The output is opened from the resolved BOUNDARY layer's TargetLocation joined to
                // its Name with a backslash; for example, location X and name Boundary give
                // X\Boundary. The same path is reused for HydroID assignment and for the map
                // layer.
                tagname = "BOUNDARY";
                pApLayer = pAPLayersOut.GetApLayerByTagName(ref tagname);
                try
                {
                    ipBoundaryFC = m_GPUtilities.OpenFeatureClassFromString(pApLayer.TargetLocation + "\\" + pApLayer.Name);
                }
                catch (Exception)
                {
                    ipBoundaryFC = null;
                    message.AddError(2, "Could not open Boundary feature class");
                    return;
                }

                IGeoDataset gds = ipBoundaryFC as IGeoDataset;
                ISpatialReference spatialRef = gds.SpatialReference;

                double xoffsetpost;
                double yoffsetpost;
                double xyscalepost;
                double zoffsetpost;

                spatialRef.GetDomain(out xoffsetpost, out yoffsetpost, out xyscalepost, out zoffsetpost);

                // Runs the boundary construction with the parsed origin and angle; a false result
                // returns without adding a message here.
                bool retValue = fnDISToBoundary(ipDISVarsTable, ipDELRCTable, ipBoundaryFC, trackcancel, originx, originy, anglex, message);
                if (retValue == false)
                {
                    return;
                }
                else
                {
                    try
                    {
                        // AssignHydroID_archydro receives the output path and an empty second
                        // argument, after the toolbox that holds it is added to the geoprocessor.
                        IVariantArray pVarArray = new VarArray();
                        pVarArray.Add(pApLayer.TargetLocation + "\\" + pApLayer.Name);
                        pVarArray.Add("");

                        ArcHydroGW.Utilities.GPUtils.AddSurfaceWaterToolbox(m_gp);
                        m_gp.Execute("AssignHydroID_archydro", pVarArray, trackcancel);
                    }
                    catch (Exception ex2)
                    {
                        // A failure in HydroID assignment is only a warning, so the features
                        // already written are kept and the run continues.
                        message.AddWarning("AssignHydroID:  " + ex2.Message);
                    }

                    // When the host allows it, the output parameter is repointed to the resolved
                    // path as a feature layer value and added to the map under the layer's Name.
                    if (m_GPUtilities.CanAddToMap())
                    {
                        pOutBoundaryValue = m_GPUtilities.CreateParameterValue(pApLayer.TargetLocation + "\\" + pApLayer.Name, new GPFeatureLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput);
                        m_GPUtilities.PackGPValue(pOutBoundaryValue, (object)pOutBoundaryParam);
                        m_GPUtilities.AddToMap(pOutBoundaryValue, pApLayer.Name, false, null);
                    }

                    // Writes the configuration node back to the document loaded in ParameterInfo,
                    // then redraws the view.
                    m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
                    m_GPUtilities.RefreshView();
                }
            }
            catch (Exception ex)
            {
                // Any exception thrown above, including one from the worker routine, becomes an
                // error message with code 2 instead of reaching the framework.
                message.AddError(2, ex.Message);
            };
        }
        /// <summary>
        /// Looked up through the toolkit's function factory using the same string that Name
        /// returns.
        /// </summary>
        public IName FullName
        {
            get
            {
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                IGPFunctionName functionName = (IGPFunctionName)functionFactory.GetFunctionName("DISToBoundary");
                return (IName)functionName;
            }
        }

        /// <summary>
        /// No custom renderer is supplied for any parameter.
        /// </summary>
        public object GetRenderer(ESRI.ArcGIS.Geoprocessing.IGPParameter pParam)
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
        /// Always reports the tool as licensed; no license check is made.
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
            get { return "DISToBoundary"; }
        }

        /// <summary>
        /// Reading this property has side effects: it reads the two environment values, creates a
        /// fresh configuration manager and loads the document. It returns null, not a partial list,
        /// when DISVARS, DELRC or BOUNDARY has no configuration entry or when anything throws.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

                    // A missing or empty document name falls back to the default GWConfig XML
                    // file; a missing project name becomes an empty string.
                    if ((m_ahdName == null) || (m_ahdName.Length == 0))
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    if ((m_ahProjName == null) || (m_ahProjName.Length == 0))
                    {
                        m_ahProjName = "";
                    }

                    m_apProgMgr = new ApProgWorkMgr();
                    // LoadXml takes the document path by ref and returns the node name used for
                    // later lookups and for the save in Execute.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    IGPParameterEdit pGPParam;
                    IArray paramArray = new ESRI.ArcGIS.esriSystem.Array();

                    // lPath is shared by all three lookups. The two input parameters are built
                    // with an empty path, while the output parameter uses the path left by the
                    // BOUNDARY lookup.
                    string lPath = "";
                    ApLayer pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref lPath);
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    else
                    {
                        pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_disvars", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                        pGPParam.DisplayName = "Input DISVars Table";
                        paramArray.Add(pGPParam);
                    }
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref lPath);
                    if (pApLayer == null)
                    {
                        return null;
                    }
                    else
                    {
                        pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_delrc", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                        pGPParam.DisplayName = "Input DELRC Table";
                        paramArray.Add(pGPParam);
                    }

                    // Origin X and Y are required doubles with no domain, so any value that
                    // validates as a double is accepted.
                    pGPParam = new GPParameterClass();
                    pGPParam.DataType = (IGPDataType)new GPDoubleTypeClass();
                    pGPParam.Value = (IGPValue)new GPDoubleClass();
                    pGPParam.Direction = (esriGPParameterDirection)esriGPParameterDirection.esriGPParameterDirectionInput;
                    pGPParam.DisplayName = "Origin X Coordinate";
                    pGPParam.Name = "origin_x";
                    pGPParam.ParameterType = (esriGPParameterType)esriGPParameterType.esriGPParameterTypeRequired;

                    paramArray.Add(pGPParam);

                    pGPParam = new GPParameterClass();
                    pGPParam.DataType = (IGPDataType)new GPDoubleTypeClass();
                    pGPParam.Value = (IGPValue)new GPDoubleClass();
                    pGPParam.Direction = (esriGPParameterDirection)esriGPParameterDirection.esriGPParameterDirectionInput;
                    pGPParam.DisplayName = "Origin Y Coordinate";
                    pGPParam.Name = "origin_y";
                    pGPParam.ParameterType = (esriGPParameterType)esriGPParameterType.esriGPParameterTypeRequired;

                    paramArray.Add(pGPParam);

                    // The angle's domain runs from 0, inclusive, up to a high limit of 360; for
                    // example 45 is in range and 400 is not. AllowEmpty lets the domain accept an
                    // empty value.
                    pGPParam = new GPParameterClass();
                    pGPParam.DataType = (IGPDataType)new GPDoubleTypeClass();
                    pGPParam.Value = (IGPValue)new GPDoubleClass();
                    IGPNumericDomain pGPNumDomain = new GPNumericDomainClass();
                    pGPNumDomain.LowLimit = 0;
                    pGPNumDomain.LowLimitInclusive = true;
                    pGPNumDomain.AllowEmpty = true;
                    pGPNumDomain.SetHighLimit(true, 360);

                    pGPParam.Direction = (esriGPParameterDirection)esriGPParameterDirection.esriGPParameterDirectionInput;
                    pGPParam.DisplayName = "Angle of Rotation";
                    pGPParam.Name = "angle";
                    pGPParam.ParameterType = (esriGPParameterType)esriGPParameterType.esriGPParameterTypeRequired;
                    pGPParam.Domain = (IGPDomain)pGPNumDomain;

                    paramArray.Add(pGPParam);

                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref lPath);
                    if (pApLayer == null)
                    {
                        return null;
                    }

                    // The output parameter is added last, at index 5, the position Execute and
                    // Validate read directly.
                    pGPParam = ApConfigGP.GetGPParameterFromApLayer(lPath, pApLayer, "out_boundary", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired);
                    pGPParam.DisplayName = "Output Boundary Features";
                    paramArray.Add(pGPParam);

                    return paramArray;
                }
                catch (Exception)
                {
                    return null;
                }


            }
        }

        /// <summary>
        /// Called by the framework to check values. On its first call it reads ParameterInfo, which
        /// also loads the configuration that Execute later uses.
        /// </summary>
        public IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            try
            {
                if (m_Parameters == null)
                {
                    m_Parameters = ParameterInfo;
                }

                // Validates with the caller's updateValues flag. If this call or any later step
                // throws, null is returned instead of messages.
                IGPMessages thisGPMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                IGPParameter pGPParam;
                ApLayer pApLayer;
                IGPValue pGPValue;

                bool doAPUIUpdate = false;
                string lPath = "";

                // Only the two input tables are refilled from configuration here; the output at
                // index 5 is left for Execute.
                IGPMessage pMsg = thisGPMessages.GetMessage(0);
                if (pMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(pGPParam);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref lPath);
                    pGPValue = ApConfigGP.GPValueFromApLayer(lPath, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, (object)pGPParam);
                    doAPUIUpdate = true;
                }
                pMsg = thisGPMessages.GetMessage(1);
                if (pMsg.IsError())
                {
                    pGPParam = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(pGPParam);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref lPath);
                    pGPValue = ApConfigGP.GPValueFromApLayer(lPath, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, (object)pGPParam);
                    doAPUIUpdate = true;
                }

                // Second pass so the returned messages reflect the refilled values rather than the
                // original errors.
                if (doAPUIUpdate)
                {
                    thisGPMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                }

                if (thisGPMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    ApLayers pAPLayersIn = new ApLayers();
                    ApFields pAPFields;
                    ApField pAPField;
                    string tagname = "";

                    pApLayer = new ApLayer();
                    pApLayer.TagName = "DISVARS";
                    pApLayer.ForInput = true;
                    pAPFields = pApLayer.Fields;
                    tagname = "NLAY";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "NROW";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "NCOL";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "ITMUNI";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "LENUNI";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "REFTIME";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = pApLayer.TagName;
                    pAPLayersIn.Add(ref pApLayer, ref tagname);

                    pApLayer = new ApLayer();
                    pApLayer.TagName = "DELRC";
                    pApLayer.ForInput = true;
                    pAPFields = pApLayer.Fields;
                    tagname = "DIRECTION";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "NUM";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "WIDTH";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = pApLayer.TagName;
                    pAPLayersIn.Add(ref pApLayer, ref tagname);

                    pApLayer = new ApLayer();
                    pApLayer.TagName = "BOUNDARY";
                    pApLayer.ForInput = false;
                    pAPFields = pApLayer.Fields;
                    tagname = "HydroID";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "HYDROCODE";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "MODELID";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "DESCRIPTION";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "ORIGINX";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "ORIGINY";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "ANGLE";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = "FTYPE";
                    pAPField = new ApField();
                    pAPField.TagName = tagname;
                    pAPField.MustExist = 3;
                    pAPFields.Add(ref pAPField, ref tagname);
                    tagname = pApLayer.TagName;
                    pAPLayersIn.Add(ref pApLayer, ref tagname);
                }

                // Returns the messages from the last validation pass, one per parameter in
                // definition order.
                return thisGPMessages;
            }
            catch (Exception)
            {
                return null;
            }
        }

        #endregion
	}
}
