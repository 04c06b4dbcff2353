/*
 * Runs a geoprocessing tool that turns a boundary polygon feature class and a set of refine point
 * features into DISVARS and DELRC tables, through a worker library. ParameterInfo loads the
 * configuration document named by the environment and builds the ten-parameter array. Validate
 * caches that array in m_Parameters on its first call and runs the standard internal validation
 * against it. Execute depends on that cache and on the program manager and configuration node set
 * by ParameterInfo. It reads the parameters, resolves the DISVARS and DELRC layers through
 * ApConfigGP, opens both tables, calls the worker, then repoints the outputs and saves the
 * configuration node back to the document.
 */
using System;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using System.Runtime.InteropServices;
using ApFramework9;
using System.Collections;
using ESRI.APWR.ArcHydroGPTools;



namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{
	/// <summary>
	/// The class is exposed to COM with no generated class interface and a fixed Guid and ProgId,
	/// so code that creates the tool by either identity depends on these values staying the same.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("379b44f0-2306-449d-a3c0-05ac4a22b1cc")]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.BoundaryToDISRefineFunction")]
	public class BoundaryToDISRefineFunction : IGPFunction
	{

        #region Arc GP Stuff
        /// <summary>
        /// Stays null until Validate first fills it from ParameterInfo; Execute validates against
        /// this cached array instead of rebuilding it.
        /// </summary>
        private IArray m_Parameters;
        private IGPUtilities   m_GPUtilities;
        /// <summary>
        /// Used only in ParameterInfo, to read the environment values that name the configuration
        /// document and project.
        /// </summary>
        private Geoprocessor   m_gp;        
        /// <summary>
        /// Path of the configuration document: the "ahgwdocument" environment value, or GWConfig's
        /// file when that value is empty; Execute saves the configuration node back to this file at
        /// the end.
        /// </summary>
        private String       m_ahdName;
        /// <summary>
        /// Project name passed to every configuration lookup; it is set to an empty string when the
        /// environment gives none, so it is never null after ParameterInfo.
        /// </summary>
        private String      m_ahProjName;
        /// <summary>
        /// Created in ParameterInfo with the document loaded, then passed by reference to every
        /// ApConfigGP call in both ParameterInfo and Execute.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml; it selects the configuration section used by the layer
        /// lookups and by the final save.
        /// </summary>
        private String      m_configNodeName;
        private string m_metadatafile = "BoundaryToDISRefinePoints.xml";
        /// <summary>
        /// HelpContext and HelpFile return this ID and file name unchanged.
        /// </summary>
        private int m_HelpContextID = 7330001;
        private string m_szHelpFile = "ArcHydroGW.chm";

		/// <summary>
		/// Only the helper objects are created here; no configuration is loaded until ParameterInfo
		/// is read.
		/// </summary>
		public BoundaryToDISRefineFunction()
		{
			m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();		

		} 

		/// <summary>
		/// Returning null leaves the tool on the standard geoprocessing dialog.
		/// </summary>
		public UID DialogCLSID
		{
			get 
            {
                return null;
            }
		}

		public string DisplayName
		{
			get 
            {
                return "Boundary to DIS Refine Points";

            }     
		}

		/// <summary>
		/// Parameter indices follow the order set in ParameterInfo: 0 boundary, 1 refine points, 2
		/// to 4 refine point field names, 5 DISVARS, 6 DELRC, 7 layer count, 8 time unit, 9 length
		/// unit.
		/// </summary>
		public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
		{
            try
            {
                //hook up the helper code
                //and call validate for outputs, since we may need to create some here
                IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                // Here hasError means that the parameters must be validated again, set either by
                // an error-level message or by the boundary substitution below.
                bool hasError = false;
                if (validateMsgs.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    hasError = true;
                }
                    
                IGPParameter param;
                
                //handle input
                //read first parameter (input boundary feature class) 
                //if we couldn't, then read in the boundary from the config file.
                //it's assumed that there's a boundary feature class tagged as
                //"BOUNDARY"
                IGPMessage retMsg = validateMsgs.GetMessage(0);
                // The first message belongs to the first parameter; when it is an error, the
                // boundary is replaced by the layer tagged BOUNDARY in the configuration.
                if (retMsg.IsError() == true)
                {
                    param = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(param);
                    String configErrMsg="";
                    // configErrMsg is filled by this lookup and then passed on to
                    // GPValueFromApLayer along with the layer it found.
                    ApLayer boundaryLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName, "BOUNDARY",ref configErrMsg);
                    IGPValue inputBoundary = ApConfigGP.GPValueFromApLayer(configErrMsg, boundaryLayer,
                        esriGPParameterDirection.esriGPParameterDirectionInput);
                    // Packing writes the configured boundary into element 0 of paramvalues, so
                    // every later read of that element sees the substituted value.
                    m_GPUtilities.PackGPValue(inputBoundary, param);

                    //and set this variable, indicating that something was fixed and thus
                    //validation needs to be re-called
                    hasError = true;
                }

                //if we changed inputs, then revalidate the outputs, and return those as well
                if (hasError == true)
                {
                    // Validating a second time makes the messages reflect the substituted boundary
                    // instead of the original input.
                    validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                // From here on, hasError only marks a real failure, since the boundary has already
                // had its one chance to be fixed from the configuration.
                hasError = false;
                retMsg = validateMsgs.GetMessage(0);
                // If the boundary still fails after substitution, the tool stops with an error and
                // writes nothing.
                if (retMsg.IsError() == true)
                {
                    message.AddError(2, "in_boundary not defined properly");
                    hasError = true;                    
                }

                if (hasError == true)
                {
                    return;
                }

                //handle inputs
                param = (IGPParameter)paramvalues.get_Element(0);
                String boundaryPath = (String)param.Value.GetAsText();
            	IGPValue boundaryValue = m_GPUtilities.UnpackGPValue(param);

                IFeatureClass boundaryFeatureClass;
	            IQueryFilter boundaryQueryFilter;

	            // DecodeFeatureLayer gives both the feature class and a query filter; only the
	            // feature class is passed on to the worker.
	            m_GPUtilities.DecodeFeatureLayer(  boundaryValue, out boundaryFeatureClass,out boundaryQueryFilter);

	            if (boundaryFeatureClass == null)
                {
                    message.AddError(2, "Could not open input Boundary Features");
                    return;
                }

                param = (IGPParameter)paramvalues.get_Element(1);
                String refPointPath = (String)param.Value.GetAsText();
            	IGPValue refPointValue = m_GPUtilities.UnpackGPValue(param);

                IFeatureClass refPointFeatureClass;
	            m_GPUtilities.DecodeFeatureLayer(  refPointValue, out refPointFeatureClass,out boundaryQueryFilter);

   	            // Both feature classes must open before anything else is read, so a bad input
   	            // stops the tool without touching the output tables.
   	            if (refPointFeatureClass == null)
                {
	                message.AddError(2, "Could not open input Refine Point Features");
 	                return;
                }

                //next the string fields
                param= (IGPParameter)paramvalues.get_Element(2);
                // Parameters 2 to 4 are field parameters tied to in_refpoints, so basesize, bias
                // and limit hold field names, and the worker receives them as names.
                String basesize = param.Value.GetAsText();

                param= (IGPParameter)paramvalues.get_Element(3);
                String bias = param.Value.GetAsText();

                param= (IGPParameter)paramvalues.get_Element(4);
                String limit = param.Value.GetAsText();

                param= (IGPParameter)paramvalues.get_Element(5);
	            String disPath = (String)param.Value.GetAsText();
            	// disValue becomes the source for the DISVARS tag in htLayerSource, and delrcValue
            	// below does the same for DELRC.
            	IGPValue disValue = m_GPUtilities.UnpackGPValue(param);

                param= (IGPParameter)paramvalues.get_Element(6);
	            String delrcPath = (String)param.Value.GetAsText();
            	IGPValue delrcValue = m_GPUtilities.UnpackGPValue(param);

                param= (IGPParameter)paramvalues.get_Element(7);
                String numlayStr = param.Value.GetAsText();
                // An empty entry gives one layer, and "3" gives 3; text that is not a number makes
                // Convert.ToInt32 throw, and the outer catch reports that as an error.
                int numlay=1;
                if (numlayStr.Length>0)
                    numlay = System.Convert.ToInt32(numlayStr);

                param= (IGPParameter)paramvalues.get_Element(8);
                String itmuni = param.Value.GetAsText();
                // Numeric text is used as it stands, for example "4" gives 4; other text is
                // treated as a unit label and converted by SharedBoundaryToDIS; an empty value
                // stays 0.
                int itmuniInt =0;
                if ((itmuni.Length > 0) && ((int.TryParse(itmuni, out itmuniInt))==false))
                {
                    SharedBoundaryToDIS shared = new SharedBoundaryToDIS();
                    itmuniInt = shared.GetITMUNIFromString(itmuni);
                }

                param= (IGPParameter)paramvalues.get_Element(9);
                String lenuni = param.Value.GetAsText();
                // Same rule as ITMUNI: numeric text is parsed, a label goes through
                // GetLENUNIFromString, and an empty value leaves 0.
                int lenuniInt = 0;
                if ((lenuni.Length > 0) && ((int.TryParse(lenuni, out lenuniInt)) == false))
                {
                    SharedBoundaryToDIS shared = new SharedBoundaryToDIS();
                    lenuniInt = shared.GetLENUNIFromString(lenuni);
                }

	            // Maps each layer tag to the GP value that supplies it; Hashtable.Add throws on a
	            // duplicate key, so the three tags BOUNDARY, DISVARS and DELRC must stay distinct.
	            Hashtable htLayerSource = new Hashtable();

	            // Describes every layer and field the tool expects, for ApConfigGP to match
	            // against the configuration and the supplied values.
	            ApLayers inputLayers = new ApLayersClass();
	            ApFields inputFields;
	            ApField inputField;
            	
	            String fieldName="";

	            // The BOUNDARY description needs ORIGINX, ORIGINY and ANGLE, which are the same
	            // names later passed to the worker as the X, Y and angle fields.
	            ApLayer inputLayer = new ApLayerClass();
	            inputLayer.TagName = "BOUNDARY";
	            inputLayer.ForInput = true;

	            inputFields = inputLayer.Fields;
	            fieldName = "ORIGINX";

	            inputField= new ApFieldClass();
	            inputField.TagName = fieldName;
	            // These three fields get MustExist 1, not the apFMEOptional flag used for every
	            // field declared after them.
	            inputField.MustExist = 1;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = "ORIGINY";
	            inputField= new ApFieldClass();
	            inputField.TagName = fieldName;
	            inputField.MustExist = 1;
	            inputFields.Add(ref inputField ,ref fieldName);
        	
	            fieldName = "ANGLE";
	            inputField= new ApFieldClass();
	            inputField.TagName = fieldName;
	            inputField.MustExist = 1;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = "FTYPE";
	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;
	            // FTYPE, HydroID, HYDROCODE and MODELID are declared optional, so their absence
	            // does not stop the layer resolution.
	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = "HydroID";
	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;
	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = "HYDROCODE";
	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;
	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);
        	
	            fieldName = "MODELID";
	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;
	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);

	            // The tag name is used both as the key in inputLayers and as the key in
	            // htLayerSource, which keeps the two collections matched.
	            fieldName = inputLayer.TagName;
	            inputLayers.Add(ref inputLayer,ref fieldName);
	            htLayerSource.Add(inputLayer.TagName, boundaryValue);


                //VARS INPUT Layers
	            inputLayer = new ApLayerClass();
	            // DISVARS is described with ForInput false, because the tool writes it; all six of
	            // its fields are declared optional.
	            inputLayer.TagName = "DISVARS";
	            inputLayer.ForInput = false;

	            inputFields = inputLayer.Fields;
	            fieldName = "NLAY";

	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;

	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = "NROW";
	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;
            	
	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = "NCOL";
	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;
	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = "ITMUNI";
	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;
	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);
        	
	            fieldName = "LENUNI";
	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;
	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = "REFTIME";
	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;
	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = inputLayer.TagName;
	            inputLayers.Add(ref inputLayer,ref fieldName);
	            htLayerSource.Add(inputLayer.TagName, disValue);

                //DELRC INPUT Layers
	            inputLayer = new ApLayerClass();
	            // DELRC is also described as a written layer, with optional DIRECTION, NUM and
	            // WIDTH fields.
	            inputLayer.TagName = "DELRC";
	            inputLayer.ForInput = false;

	            inputFields = inputLayer.Fields;
	            fieldName = "DIRECTION";

	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;

	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = "NUM";
	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;
            	
	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = "WIDTH";
	            inputField = new ApFieldClass();
	            inputField.TagName = fieldName;
	            inputField.MustExist = (short)ApFieldMustExist.apFMEOptional;
	            inputFields.Add(ref inputField ,ref fieldName);

	            fieldName = inputLayer.TagName;
	            inputLayers.Add(ref inputLayer,ref fieldName);
	            htLayerSource.Add(inputLayer.TagName, delrcValue);            	

	            ApLayers modifiedLayers;
	            String errMsg="";

	            // Resolves each described layer against the configuration node and its supplied GP
	            // value; the returned collection gives the TargetLocation and Name used below to
	            // open the tables.
	            modifiedLayers = ApConfigGP.GetApLayersByGPValueCollection(
                                                            ref m_apProgMgr,
                                                            m_configNodeName,
		                                                    m_ahProjName,
		                                                    inputLayers, 
		                                                    htLayerSource, 
		                                                    ref errMsg);

	            // Any text in errMsg ends the tool with that text as the error, before any table
	            // is opened.
	            if (errMsg.Length >0)
	            {
		            message.AddError(2,errMsg);
		            return;
	            }

                Object mTrue = System.Type.Missing;

                fieldName = "DISVARS";
                inputLayer = modifiedLayers.GetApLayerByTagName(ref fieldName);
                String disStr = inputLayer.TargetLocation +"\\" +inputLayer.Name;
             		
	            ITable disTable =null;
	            // This local catch turns an open failure into a short, specific message instead of
	            // the full exception text the outer catch would report.
	            try
	            {
                    // The path is TargetLocation and Name joined by a backslash, so workspace W
                    // and name DISVars give W\DISVars.
                    disTable = m_GPUtilities.OpenTableFromString(inputLayer.TargetLocation + "\\" + inputLayer.Name);
	            }
	            catch(Exception )
	            {
		            disTable=null;
		            message.AddError(2, "Could not open DISVars Table");
		            return;
	            }

                fieldName = "DELRC";
                inputLayer = modifiedLayers.GetApLayerByTagName(ref fieldName);
                String delrcStr = inputLayer.TargetLocation +"\\" +inputLayer.Name;   

                ITable delrcTable = null;
	            try
	            {
                    // Built the same way as the DISVARS path, from the DELRC entry in the resolved
                    // layers.
                    delrcTable = m_GPUtilities.OpenTableFromString(inputLayer.TargetLocation + "\\" + inputLayer.Name);
	            }
	            catch(Exception )
	            {
		            delrcTable=null;
		            message.AddError(2, "Could not open DELRC Table");
		            return;
	            }


                // The coordinate field names are passed as literals that match the fields required
                // on the BOUNDARY layer above.
                bool backVal = fnBoundaryToDISRefine(boundaryFeatureClass, trackcancel, "ORIGINX", "ORIGINY", "ANGLE",
                    refPointFeatureClass, basesize, bias, limit,
                    disTable, delrcTable, numlay, itmuniInt, lenuniInt, message);

                // On failure the tool returns before repointing the outputs or saving the
                // configuration.
                if (backVal == false)
                {
		            return;
	            }


                // Only when results can be added to the map are output parameters 5 and 6 replaced
                // with values that point at the resolved tables.
                if (m_GPUtilities.CanAddToMap())
                {
		            //set output parameters to work directly

                    fieldName = "DISVARS";
                    inputLayer = modifiedLayers.GetApLayerByTagName(ref fieldName);

		            param = (IGPParameter)paramvalues.get_Element(5);
                    // Each output value is rebuilt from the resolved location and name, with
                    // output direction, and packed back into its parameter.
                    disValue = m_GPUtilities.CreateParameterValue(inputLayer.TargetLocation +"\\" +inputLayer.Name,
			            new GPFeatureLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput);
		            m_GPUtilities.PackGPValue(disValue , param);
	                fieldName = "DELRC";
                    inputLayer = modifiedLayers.GetApLayerByTagName(ref fieldName);

 		            param = (IGPParameter)paramvalues.get_Element(6);
                    delrcValue = m_GPUtilities.CreateParameterValue(inputLayer.TargetLocation +"\\" +inputLayer.Name,
			            new GPFeatureLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput);

		            m_GPUtilities.PackGPValue(delrcValue , param);		
                }

	            // Runs only after the worker succeeds, and whether or not the outputs were
	            // repointed, writing the configuration node back to the document named by
	            // m_ahdName.
	            m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
                
            }
            catch (Exception e)
            {
                // Any exception, including a failed layer-count conversion, is reported as an
                // error with its full text and is not thrown on.
                message.AddError(2, e.ToString());
            }
        }

		public IName FullName
		{
			get 
            {
                
                // The function name is looked up in the factory by the same string that Name
                // returns, so the two must stay equal.
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();

                return (IName)functionFactory.GetFunctionName("BoundaryToDISRefinePoints");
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

		/// <summary>
		/// The tool reports itself as licensed with no check.
		/// </summary>
		public bool IsLicensed()
		{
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
                return "BoundaryToDISRefinePoints";
            }
		}

		/// <summary>
		/// Each read reloads the configuration document and replaces m_apProgMgr and
		/// m_configNodeName, which Execute later depends on.
		/// </summary>
		public IArray ParameterInfo
		{
			get
            {
                try
                {
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // An empty or missing document value falls back to GWConfig's file, so a
                    // configuration is always loaded from somewhere.
                    if ((m_ahdName == null) || (m_ahdName.Length == 0))
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    {
                        m_ahProjName = "";
                    }
                    m_apProgMgr = new ApProgWorkMgrClass();
                    // LoadXml returns the node name that every later lookup and the final save
                    // use.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    //create the array to hold parameters
                    IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();

                    //get the layer tagged BOUNDARY from the configuration
                    //as a GPDataType object
                    //configure it as an input (esriParameterDirectionInput)
                    //and added it to the array
                    IGPParameterEdit pInputBoundary;
                    string errMsg = "";
                    ApLayer boundaryLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, 
                            m_ahProjName, 
                            "BOUNDARY", ref errMsg);
                    // If the configuration has no BOUNDARY layer, the whole parameter array is
                    // null, and Validate caches that null.
                    if (boundaryLayer == null)
                        return null;

                    // The boundary parameter comes from the configured layer, so its default value
                    // points at the BOUNDARY data.
                    pInputBoundary = ApConfigGP.GetGPParameterFromApLayer("", boundaryLayer, "in_boundary",
                        esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    // The domain accepts only simple polygon features for the boundary.
                    IGPFeatureClassDomain featClassDomain = new GPFeatureClassDomainClass();
                    featClassDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                    featClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon);

                    pInputBoundary.Domain = (IGPDomain)featClassDomain;
                    pInputBoundary.DisplayName = "Input Boundary Polygon Feature";
                    parameters.Add(pInputBoundary);

                    //create a variable of type GPFeatureLayerType to define the data type of an in_refpoints parameter
                    pInputBoundary = new GPParameterClass();
                    // Parameter 1 is a feature layer limited by its domain to simple point
                    // features.
                    pInputBoundary.DataType = new GPFeatureLayerType();
                    pInputBoundary.Value = new GPFeatureLayer();

                    featClassDomain = new GPFeatureClassDomainClass();
                    featClassDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                    featClassDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint);

                    //configure it as an input (esriParameterDirectionInput)
                    pInputBoundary.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;

                    //and configure display name, default name, parameter type, and domain
                    pInputBoundary.DisplayName = "Input Refine Points";
                    pInputBoundary.Name = "in_refpoints";
                    pInputBoundary.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pInputBoundary.Domain = (IGPDomain)featClassDomain;

                    parameters.Add(pInputBoundary);

                    pInputBoundary = new GPParameterClass();
                    // The three field parameters share one domain that allows only single, double,
                    // integer and small integer fields, and their dependency on in_refpoints draws
                    // the field list from the chosen refine points.
                    pInputBoundary.DataType = new FieldTypeClass();
                    pInputBoundary.Value = new FieldClass();
                    IGPFieldDomain fieldDomain = new GPFieldDomainClass();
                    fieldDomain.AddType(esriFieldType.esriFieldTypeSingle);
                    fieldDomain.AddType(esriFieldType.esriFieldTypeDouble);
                    fieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
                    fieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                    pInputBoundary.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pInputBoundary.DisplayName = "Refine Point Base Size Field";
                    pInputBoundary.Name = "basesize";
                    pInputBoundary.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pInputBoundary.Domain = (IGPDomain)fieldDomain;
                    pInputBoundary.AddDependency("in_refpoints");

                    parameters.Add(pInputBoundary);

                    pInputBoundary = new GPParameterClass();
                    pInputBoundary.DataType = new FieldTypeClass();
                    pInputBoundary.Value = new FieldClass();
                    pInputBoundary.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pInputBoundary.DisplayName = "Refine Point Bias Field";
                    pInputBoundary.Name = "bias";
                    pInputBoundary.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    // The same fieldDomain object is assigned again, so all three field parameters
                    // accept exactly the same field types.
                    pInputBoundary.Domain = (IGPDomain)fieldDomain;
                    pInputBoundary.AddDependency("in_refpoints");

                    parameters.Add(pInputBoundary);

                    pInputBoundary = new GPParameterClass();
                    pInputBoundary.DataType = new FieldTypeClass();
                    pInputBoundary.Value = new FieldClass();
                    pInputBoundary.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pInputBoundary.DisplayName = "Refine Point Limit Field";
                    pInputBoundary.Name = "limit";
                    pInputBoundary.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pInputBoundary.Domain = (IGPDomain)fieldDomain;
                    pInputBoundary.AddDependency("in_refpoints");

                    parameters.Add(pInputBoundary);

                    // boundaryLayer is reused to hold the configured DISVARS layer; a missing
                    // entry again makes the whole array null.
                    boundaryLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "DISVARS", ref errMsg);

                    if (boundaryLayer == null)
                        return null;

                    // DISVARS becomes required output parameter 5, and DELRC below becomes
                    // parameter 6.
                    pInputBoundary = ApConfigGP.GetGPParameterFromApLayer(errMsg, boundaryLayer, "out_disvars",
                        esriGPParameterDirection.esriGPParameterDirectionOutput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    pInputBoundary.DisplayName = "Output DISVars Table";
                    parameters.Add(pInputBoundary);

                    boundaryLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName,
                        "DELRC", ref errMsg);

                    if (boundaryLayer == null)
                        return null;

                    pInputBoundary = ApConfigGP.GetGPParameterFromApLayer(errMsg, boundaryLayer, "out_delrc",
                        esriGPParameterDirection.esriGPParameterDirectionOutput,
                        esriGPParameterType.esriGPParameterTypeRequired);

                    pInputBoundary.DisplayName = "Output DELRC Table";
                    parameters.Add(pInputBoundary);

                    //
                    //datatype is an integer of at least 1
                    //
                    pInputBoundary = new GPParameterClass();
                    // The layer count is a long with an inclusive lower limit of 1 and may be left
                    // empty, which Execute turns into one layer.
                    pInputBoundary.DataType = new GPLongTypeClass();
                    pInputBoundary.Value = new GPLongClass();
                    IGPNumericDomain numDomain = new GPNumericDomainClass();
                    numDomain.LowLimit = 1.0;
                    numDomain.LowLimitInclusive = true;
                    numDomain.AllowEmpty = true;
                    pInputBoundary.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pInputBoundary.DisplayName = "Number of Layers (k)";
                    pInputBoundary.Name = "numlay";
                    pInputBoundary.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pInputBoundary.Domain = (IGPDomain)numDomain;
                    
                    parameters.Add(pInputBoundary);

                    //
                    //datatype is an integer, no val
                    //
                    pInputBoundary = new GPParameterClass();
                    pInputBoundary.DataType = new GPLongTypeClass();
                    pInputBoundary.Value = new GPLongClass();
                    // The coded-value domain comes from SharedBoundaryToDIS, the same class
                    // Execute uses to turn unit labels back into numbers.
                    SharedBoundaryToDIS shared = new SharedBoundaryToDIS();
                    IGPCodedValueDomain codedDomain = shared.GetITMUNICodedValueDomain();
                    pInputBoundary.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pInputBoundary.DisplayName = "ITMUNI (Time Unit)";
                    pInputBoundary.Name = "itmuni";
                    pInputBoundary.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pInputBoundary.Domain = (IGPDomain)codedDomain;

                    parameters.Add(pInputBoundary);

                    //
                    //datatype is an integer, no val
                    //
                    pInputBoundary = new GPParameterClass();
                    pInputBoundary.DataType = new GPLongTypeClass();
                    pInputBoundary.Value = new GPLongClass();
                    // The length unit uses its own coded-value domain from the same shared
                    // instance.
                    codedDomain = shared.GetLENUNICodedValueDomain();
                    pInputBoundary.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pInputBoundary.DisplayName = "LENUNI (Length Unit)";
                    pInputBoundary.Name = "lenuni";
                    pInputBoundary.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    pInputBoundary.Domain = (IGPDomain)codedDomain;
                    
                    parameters.Add(pInputBoundary);

                    // The order of the Add calls sets the indices Execute reads with get_Element,
                    // so reordering them would feed values into the wrong inputs.
                    return parameters;
                }
                catch (Exception)
                {
                    // Any failure while building the parameters also yields null, the same as a
                    // missing configured layer.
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

				// Unlike the first call in Execute, this call passes updateValues through and
				// passes true as the fourth argument.
				IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

				return validateMessages;
			}
			catch (Exception)
			{
				// An exception during validation returns null instead of a message set.
				return null;
			}
		}

        /// <summary>
        /// The worker library's refined-grid function: the interfaces and strings go to it as
        /// they are, and it returns false on failure.
        /// </summary>
         private static bool fnBoundaryToDISRefine(
                    IFeatureClass pFC, 
                    ITrackCancel ipTrackCancel,
                    string szXField, 
                    string szYField, 
                    string szAngleField, 
                    IFeatureClass pRefineFC,
                    string szBaseField, 
                    string szBiasField,  
                    string szLimitField,
                    ITable ipDISVarsTable,
                    ITable ipDELRCTable,
                    Int32 nLayers,
                    Int32 nTimeUnit,
                    Int32 nLengthUnit,
                    IGPMessages message
            ) => AHGW_Worker.Worker.fnBoundaryToDISRefine(pFC, ipTrackCancel, szXField, szYField, szAngleField, pRefineFC, szBaseField, szBiasField, szLimitField, ipDISVarsTable, ipDELRCTable, nLayers, nTimeUnit, nLengthUnit, message);


		#endregion
	}
}
