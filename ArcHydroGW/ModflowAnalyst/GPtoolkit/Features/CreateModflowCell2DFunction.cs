/*
 * Geoprocessing function that writes MODFLOW two-dimensional grid cell polygons into a feature
 * class. ParameterInfo reads the document and project names from the geoprocessor environment and
 * loads the configuration from the document. It then builds four parameters from the configured
 * BOUNDARY, DISVARS, DELRC and CELL2D layers. Validate caches that array, and Execute validates
 * against it. Execute swaps configured defaults into failing inputs, resolves layer and field
 * mappings, and reads the grid origin, angle, dimensions and widths. It then calls the worker to
 * write the cells, runs AssignHydroID, optionally adds the output to the map, and saves the
 * configuration back to the document.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Display;

using ESRI.APWR.ArcHydroGPTools;

using GWConfig;
using ApFramework9;
using ArcHydroGW.Utilities;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{
    [Guid("28049ed0-44bc-42d9-86fe-cbd6a3152c99")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.BuildModflowCell2DFunction")]
    public class CreateModflowCell2DFunction : IGPFunction
    {
        /// <summary>
        /// Assigned only in Validate, from ParameterInfo. Execute validates incoming values against
        /// this array, so Validate must have run on this instance first.
        /// </summary>
        private IArray m_Parameters;
        private IGPUtilities m_GPUtilities;
        private string m_metadatafile = "CreateMODFLOWCell2D.xml";    
        private int m_HelpContextID = 7330003;            
        private string m_szHelpFile = "ArcHydroGW.chm";              
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;
        /// <summary>
        /// m_ahdName, m_ahProjName, m_apProgMgr and m_configNodeName hold the configuration state.
        /// ParameterInfo sets all four, and Execute sets them again. The default-filling step in
        /// Execute uses whichever manager is loaded at that moment.
        /// </summary>
        private string m_ahdName;
        private string m_ahProjName;
        private ApProgWorkMgr m_apProgMgr;
        private string m_configNodeName;

        //declare the worker library function
        static bool fnBuildCell2DFeatures(IFeatureClass pCell2D, 
                    ITrackCancel ipTrackCancel, double XOrigin, double YOrigin, 
                    double Angle, int nlayers, int nrows, int ncols, 
                    double[] row_width, double[] col_width, IGPMessages message) => AHGW_Worker.Worker.fnBuildCell2DFeatures(pCell2D, ipTrackCancel, XOrigin, YOrigin, Angle, nlayers, nrows, ncols, row_width, col_width, message);


        /// <summary>
        /// One GPUtilities object and one Geoprocessor are created per instance and shared by every
        /// member.
        /// </summary>
        public CreateModflowCell2DFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #region IGPFunction Members
        public UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Create MODFLOW Cell2D"; }
        }

        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {

                //Validate
                IGPMessages gpMessages;
                // First validation pass, with no value updates. The returned messages are indexed
                // in parameter order: 0 boundary, 1 DISVars, 2 DELRC, 3 output.
                gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
 
                bool bNeedValidate = false;
                if (gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    bNeedValidate = true;
 
                IGPParameter gpParam;
                IGPMessage paramMessage;
                ApLayer apLayer;
                IGPValue defaultValue;
                string strJunk = "";

                // Each failing input among the first three is replaced by the dataset the
                // configuration maps to its tag (BOUNDARY, DISVARS or DELRC). strJunk receives a
                // string from GetApLayer and is handed on to GPValueFromApLayer. Any replacement
                // forces a second validation pass.
                paramMessage = gpMessages.GetMessage(0);
                if (paramMessage.IsError())
                {
                    // fill in a derived/default for the parameter
                    gpParam = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref strJunk);
                    defaultValue = ApConfigGP.GPValueFromApLayer(strJunk, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defaultValue, gpParam);

                    bNeedValidate = true;
                }

                paramMessage = gpMessages.GetMessage(1);
                if (paramMessage.IsError())
                {
                    // fill in a derived/default for the parameter
                    gpParam = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref strJunk);
                    defaultValue = ApConfigGP.GPValueFromApLayer(strJunk, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defaultValue, gpParam);

                    bNeedValidate = true;
                }

                paramMessage = gpMessages.GetMessage(2);
                if (paramMessage.IsError())    
                {
                    // fill in a derived/default for the parameter
                    gpParam = (IGPParameter)paramvalues.get_Element(2);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref strJunk);
                    defaultValue = ApConfigGP.GPValueFromApLayer(strJunk, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(defaultValue, gpParam);

                    bNeedValidate = true;
                }

                // don't need to do this for the output table: the message is not an error

                if (bNeedValidate)
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                       
                // After the optional second pass, every input that still fails adds its own error.
                // Execute stops only after all three are checked, so the user sees every bad input
                // at once.
                bNeedValidate = false;
                paramMessage = gpMessages.GetMessage(0);
                if (paramMessage.IsError())
                {
                    message.AddError(2, "in_boundary not defined properly");
                    bNeedValidate = true;
                }

                paramMessage = gpMessages.GetMessage(1);
                if (paramMessage.IsError())
                {
                    message.AddError(2, "in_disvars not defined properly");
                    bNeedValidate = true;
                }

                paramMessage = gpMessages.GetMessage(2);
                if (paramMessage.IsError())
                {
                    message.AddError(2, "in_delrc not defined properly");
                    bNeedValidate = true;
                }

                if (bNeedValidate)
                    return;

                // get the parameters
                gpParam = (IGPParameter)paramvalues.get_Element(0);
                IGPValue hguinput = m_GPUtilities.UnpackGPValue(gpParam);
                IFeatureClass fcin;
                IQueryFilter my_qfilter;
                // DecodeFeatureLayer resolves the value to a feature class and a query filter. A
                // null feature class means the boundary value could not be opened.
                m_GPUtilities.DecodeFeatureLayer(hguinput, out fcin, out my_qfilter);
                if (fcin == null)
                {
                    message.AddError(2, "Could not open input Cell2D dataset.");
                    return;
                }

                gpParam = (IGPParameter)paramvalues.get_Element(1);
                IGPValue disvarsval = m_GPUtilities.UnpackGPValue(gpParam);
                IDataset disvarsdt = m_GPUtilities.OpenDataset(disvarsval);
                // If OpenDataset yields null, the cast also gives null, and the check below
                // reports it.
                ITable disvarst = (ITable)disvarsdt;
                if (disvarst == null)
                {
                    message.AddError(2, "Could not open input DISVars table.");
                    return;
                }

                gpParam = (IGPParameter)paramvalues.get_Element(2);
                IGPValue delrcval = m_GPUtilities.UnpackGPValue(gpParam);
                IDataset delrcdt = m_GPUtilities.OpenDataset(delrcval);
                ITable delrct = (ITable)delrcdt;
                if (delrct == null)
                {
                    message.AddError(2, "Could not open input DELRC table.");
                    return;
                }


                IGPParameter gpParam2;
                IGPValue cell2dval;
                // Index 3 is the output Cell2D value. It is not validated here; it is paired with
                // the CELL2D layer so the configuration can resolve where the output goes.
                gpParam2 = (IGPParameter)paramvalues.get_Element(3);
                cell2dval = m_GPUtilities.UnpackGPValue(gpParam2);


                // Reload the project document and configuration node, since both may have changed
                // since ParameterInfo ran. As in ParameterInfo, an empty document name falls back
                // to the default GW configuration file.
                m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                if (m_ahdName == null || m_ahdName.Length == 0)
                    m_ahdName = GWConfig.GWConfig.GWXMlFile();

                // A fresh manager replaces the one loaded in ParameterInfo, and LoadXml returns
                // the configuration node name that later lookups and the final save use.
                m_apProgMgr = new ApProgWorkMgrClass();
                m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);


                //build the fields, layers, and collection
                Hashtable aTable = new Hashtable();
                ApLayers apLayers;
                ApLayers returnLayers;

                apLayers = new ApLayersClass();

                ApFields apFields;
                ApField curField;
                string tagname = "";
                // BOUNDARY layer: ORIGINX, ORIGINY and ANGLE are required because the grid origin
                // and rotation are read from them later; the remaining fields are optional. Add
                // takes tagname by reference, which is why tagname is reassigned before each call.
                apLayer = new ApLayerClass();
                apLayer.TagName = "BOUNDARY";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                tagname = "ORIGINX";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref curField, ref tagname);
                tagname = "ORIGINY";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref curField, ref tagname);
                tagname = "ANGLE";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMERequired;
                apFields.Add(ref curField, ref tagname);
                tagname = "FTYPE";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "HydroID";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "HYDROCODE";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "MODELID";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagname);
                aTable.Add(apLayer.TagName, hguinput);

                // DISVARS layer: every field is optional here. The NLAY, NROW and NCOL indices are
                // checked for -1 after the mapping is resolved instead.
                apLayer = new ApLayerClass();
                apLayer.TagName = "DISVARS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                tagname = "NLAY";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "NROW";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "NCOL";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "ITMUNI";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "LENUNI";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "REFTIME";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagname);
                aTable.Add(apLayer.TagName, disvarsval);

                // DELRC layer, whose DIRECTION, NUM and WIDTH fields supply the per-row and
                // per-column widths. Their indices are checked for -1 after resolution.
                apLayer = new ApLayerClass();
                apLayer.TagName = "DELRC";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                tagname = "DIRECTION";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "NUM";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "WIDTH";
                curField = new ApFieldClass();
                curField.TagName = tagname;
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagname);
                aTable.Add(apLayer.TagName, delrcval);


                // ForInput is false, so CELL2D is the output layer. The configuration resolves its
                // TargetLocation and Name, which are used below to open the feature class.
                apLayer = new ApLayerClass();
                apLayer.TagName = "CELL2D";
                apLayer.ForInput = false;
                apFields = apLayer.Fields;
                tagname = "IJ";
                curField = new ApFieldClass();
                curField.TagName = "IJ";
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "HydroID";
                curField = new ApFieldClass();
                curField.TagName = "HydroID";
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = "HYDROCODE";
                curField = new ApFieldClass();
                curField.TagName = "HYDROCODE";
                curField.MustExist = (short)ApFieldMustExist.apFMEOptional;
                apFields.Add(ref curField, ref tagname);
                tagname = apLayer.TagName;
                apLayers.Add(ref apLayer, ref tagname);
                aTable.Add(apLayer.TagName, cell2dval);

                //fill in the input layers
                string returnMessage = "";
                // The call returns the resolved layers. Any non-empty returnMessage counts as
                // failure: it is reported verbatim and nothing is written.
                returnLayers = ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, aTable, ref returnMessage);
                if (returnMessage.Length > 0)
                {
                    message.AddError(2, returnMessage);
                    return;
                }

                //get the output feature layer from returnLayers
                tagname = "CELL2D";
                // The output path is TargetLocation, a backslash, then Name. For example, location
                // G and name Cell2D give G\Cell2D. The same string is opened here, passed to
                // AssignHydroID and added to the map, so the feature class must exist at that
                // path.
                apLayer = returnLayers.GetApLayerByTagName(ref tagname);
                IFeatureClass pCell2D = null;
                try
                {
                    pCell2D = m_GPUtilities.OpenFeatureClassFromString(apLayer.TargetLocation + "\\" + apLayer.Name);
                }
                catch (Exception)
                {
                    pCell2D = null;
                    message.AddError(2, "Could not open Cell2D feature class");
                    return;
                }

                int nlayindex, nrowindex, ncolindex;
                // Each out index is -1 when its field is not found in the table, and any -1 stops
                // the run.
                SharedFeatures.GetDISVarsFieldIdx(apLayers, disvarst, out nlayindex,
                    out nrowindex, out ncolindex);
                if (nlayindex == -1 || nrowindex == -1 || ncolindex == -1)
                {
                    message.AddError(2, "Could not find DIS table fields.");
                    return;
                }

                int rowwidthindex, colwidthindex, rowcolindex;
                SharedFeatures.GetDELRCFieldIdx(apLayers, delrct, out rowwidthindex,
                    out colwidthindex, out rowcolindex);
                if (rowwidthindex == -1 || colwidthindex == -1 || rowcolindex == -1)
                {
                    message.AddError(2, "Could not find DELRC table fields.");
                    return;
                }

                int originxindex, originyindex, angleindex;
                SharedFeatures.GetBoundaryFieldIdx(apLayers, fcin, out originxindex,
                    out originyindex, out angleindex);
                if (originxindex == -1 || originyindex == -1 || angleindex == -1)
                {
                    message.AddError(2, "Could not find Origin and Angle fields.");
                    return;
                }

                // These -1 starting values are overwritten by GetDISVarsValues.
                int pnrows = -1;
                int pncols = -1;
                int pnlays = -1;
                if (!SharedFeatures.GetDISVarsValues(disvarst, nlayindex, nrowindex, 
                    ncolindex, out pnlays, out pnrows, out pncols))
                {
                    message.AddError(2, "Could not read DISVars table.");
                    return;
                }

                double[] pcol, prow;
                // This must run after GetDISVarsValues, because the row and column counts it
                // produced are inputs here.
                if (!SharedFeatures.GetDELRCValues(delrct, rowwidthindex, colwidthindex, 
                    rowcolindex, pnrows, 
                    pncols, out pcol, out prow))
                {
                    message.AddError(2, "Could not read DELRC table.");
                    return;
                }

                double origx, origy, angle;
                // Reads the grid origin X and Y and the rotation angle from the boundary feature
                // class, using the field indices found above.
                if (!SharedFeatures.GetBoundaryInfo(fcin, originxindex, originyindex, angleindex, 
                    out origx, out origy, out angle))
                {
                    message.AddError(2, "Could not read Boundary polygon.");
                    return;
                }


                // The worker writes the cells into pCell2D. It gets trackcancel so it can react to
                // cancellation, and message so it can add its own messages. A false return adds a
                // generic error and skips AssignHydroID, the map output and the save.
                if (!fnBuildCell2DFeatures(pCell2D, trackcancel, origx,
                    origy, angle, pnlays, pnrows, pncols, pcol, prow, message))
                {
                    message.AddError(2, "Could not write Cell2D features.");
                    return;
                }

                //Call AssignHydroIDs GP function
                try
                {
                    // AssignHydroID gets the output path and an empty second argument. The surface
                    // water toolbox is added first so the geoprocessor can find the tool. A
                    // failure here is only a warning: the written cells remain and the run
                    // continues.
                    IVariantArray returnvars = new VarArrayClass();
                    returnvars.Add(apLayer.TargetLocation + "\\" + apLayer.Name);
                    returnvars.Add("");
                    GPUtils.AddSurfaceWaterToolbox(m_gp);
                    m_gp.Execute("AssignHydroID_archydro", returnvars, trackcancel);
                }
                catch (Exception ex)
                {
                    message.AddWarning("AssignHydroID:  " + ex.Message);
                }

                //output to map if necessary
                if (m_GPUtilities.CanAddToMap())
                {
                    IGPValue gpOutputValue;
                    gpOutputValue = m_GPUtilities.CreateParameterValue(apLayer.TargetLocation + "\\" + apLayer.Name,
                        new GPFeatureLayerTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput);
                    m_GPUtilities.PackGPValue(gpOutputValue, gpParam2);
                    m_GPUtilities.AddToMap(gpOutputValue, apLayer.Name, false, null);
                }                

                //Save configuration
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName); 

            }
            catch (Exception ex)
            {
                // Any exception becomes one error holding the exception's full text, including its
                // stack trace.
                message.AddError(2, ex.ToString());
            }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // The factory is asked for the same name that the Name property returns.
                IGPFunctionFactory modflowAnalystFunctionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)modflowAnalystFunctionFactory.GetFunctionName("CreateMODFLOWCell2D");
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

        public bool IsLicensed()
        {
            // Always reports the function as licensed.
            return true;
        }

        public string MetadataFile
        {
            get
            {
                return m_metadatafile;
            }
        }

        public string Name
        {
            get
            {
                return "CreateMODFLOWCell2D";
            }
        }

        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get
            {
                try
                {

                    // The environment values are read every time this property is evaluated, so a
                    // changed document or project name is picked up on the next validation that
                    // rebuilds the parameters.
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

                    // An empty or null document name falls back to the default groundwater
                    // configuration file. A null project name becomes an empty string.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";  

                    m_apProgMgr = new ApProgWorkMgrClass();
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    IArray paramArray = new ArrayClass();

                    IGPParameterEdit boundaryParam;
                    ApLayer apLayer;
                    string filter = "";

                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref filter);
                    // If any of the four configured layers is missing, the property returns null
                    // instead of a partial array. Any exception also returns null.
                    if (apLayer == null)
                        return null;
                    boundaryParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_boundary", 
                        esriGPParameterDirection.esriGPParameterDirectionInput, 
                        esriGPParameterType.esriGPParameterTypeRequired);

                    // Restricts the boundary input to simple polygon features.
                    IGPFeatureClassDomain boundaryDomain = new GPFeatureClassDomainClass();
                    boundaryDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                    boundaryDomain.AddType(esriGeometryType.esriGeometryPolygon);
                    boundaryParam.Domain = (IGPDomain)boundaryDomain;
                    boundaryParam.DisplayName = "Input Boundary Features";
                    paramArray.Add(boundaryParam);

                    // Create the DISVars parameter		
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref filter);
                    if (apLayer == null)
                        return null;
                    IGPParameterEdit disVarsParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_disvars", 
                        esriGPParameterDirection.esriGPParameterDirectionInput, 
                        esriGPParameterType.esriGPParameterTypeRequired);
                    disVarsParam.DisplayName = "Input DISVars Table";
                    paramArray.Add(disVarsParam);

                    // Create the DELRC parameter		
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref filter);
                    if (apLayer == null)
                        return null;
                    IGPParameterEdit delrcParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_delrc", 
                        esriGPParameterDirection.esriGPParameterDirectionInput, 
                        esriGPParameterType.esriGPParameterTypeRequired);
                    delrcParam.DisplayName = "Input DELRC Table";
                    paramArray.Add(delrcParam);

                    // Create the Output Cell2D parameter		
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CELL2D", ref filter);
                    if (apLayer == null)
                        return null;
                    // Only the output parameter receives the filter string. That value is whatever
                    // the CELL2D lookup just wrote into the shared filter variable; the inputs
                    // pass an empty string.
                    IGPParameterEdit outCellParam = ApConfigGP.GetGPParameterFromApLayer(filter, apLayer, "out_cell2d", 
                        esriGPParameterDirection.esriGPParameterDirectionOutput, 
                        esriGPParameterType.esriGPParameterTypeRequired);
                    outCellParam.DisplayName = "Output MODFLOW Cell2D Feature Class";
                    paramArray.Add(outCellParam);

                    return paramArray;
                }
                catch (Exception)
                {
                    return null;
                }            
            }
		}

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

                // Unlike the passes in Execute, this call forwards updateValues and passes true as
                // the fourth argument.
                IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                return validateMessages;
            }
            catch (Exception)
            {
                // An exception yields null messages and is not passed on to the caller.
                return null;
            }
        }

        #endregion
    }
}
