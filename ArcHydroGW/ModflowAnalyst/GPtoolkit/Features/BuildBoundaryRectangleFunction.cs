        /*
         * Defines a geoprocessing tool that builds a rotated rectangle in the boundary polygon
         * feature class configured under the BOUNDARY tag. Validate builds and caches the
         * parameter list from ParameterInfo, which also loads the configuration manager, node name
         * and project name that Execute later uses, so Validate has to run before Execute. Execute
         * validates again and fills the boundary input from configuration when validation fails.
         * It then parses the origin, angle, width and height, checks the layer's fields against
         * the configuration, and passes the work to fnBuildBoundaryRectangle. After a successful
         * build, it runs AssignHydroID on the boundary layer and saves the configuration node back
         * to its file.
         */
        using System;
        using System.Runtime.InteropServices;
        using System.Reflection;
        using System.Windows.Forms;
        using System.Collections;
        using ESRI.ArcGIS.Controls;
        using ESRI.ArcGIS.ADF.CATIDs;
        using ESRI.ArcGIS.ADF.COMSupport;
        using ESRI.ArcGIS.esriSystem;
        using ESRI.ArcGIS.Geodatabase;
        using ESRI.ArcGIS.Geometry;
        using ESRI.ArcGIS.Geoprocessing;
        using ESRI.ArcGIS.Geoprocessor;
        using ApFramework9;
        using ESRI.APWR.ArcHydroGPTools;
        namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{

	[ClassInterface(ClassInterfaceType.None)]
	[Guid("129696ea-fda5-43d6-90de-483ab961254a")]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.BuildBoundaryGridFunction")]
	public class BuildBoundaryRectangleFunction : IGPFunction
	{	private IArray m_Parameters;
		/// <summary>
		/// Helper used to validate, unpack and pack GP values; it is created once in the
		/// constructor.
		/// </summary>
		private IGPUtilities m_GPUtilities;

		// Dll Import
		static bool fnBuildBoundaryRectangle(IFeatureClass ipBoundaryFC, ITrackCancel ipTrackCancel, double xorigin, double yorigin, 
		double angle, double width, double height, IGPMessages message) => AHGW_Worker.Worker.fnBuildBoundaryRectangle(ipBoundaryFC, ipTrackCancel, xorigin, yorigin, angle, width, height, message);

		/// <summary>
		/// Metadata file name, help topic ID and help file returned by MetadataFile, HelpContext
		/// and HelpFile.
		/// </summary>
		private string m_metadatafile = "BuildBoundaryRectangle.xml";
		private int m_HelpContextID = 7330002;
		private string m_szHelpFile = "ArcHydroGW.chm";

		private Geoprocessor m_gp;
		/// <summary>
		/// m_ahdName is the configuration XML path and m_ahProjName the project name; both are read
		/// from the geoprocessing environment in ParameterInfo.
		/// </summary>
		private string m_ahdName;
		private string m_ahProjName;
		/// <summary>
		/// Configuration manager and node name loaded in ParameterInfo; Execute uses them to look
		/// up layers and to save the node back to m_ahdName.
		/// </summary>
		private ApProgWorkMgr m_apProgMgr;
		private string m_configNodeName;

		public BuildBoundaryRectangleFunction()
		{	m_GPUtilities = new GPUtilitiesClass();
			m_gp = new Geoprocessor();
		}

		public ESRI.ArcGIS.esriSystem.UID DialogCLSID
		{	get { return null; }
		}


		public string DisplayName
		{
			get { return "Build Boundary Rectangle"; }
		}

		public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
		{
			try
			{
				// Validate the input and generate an appropriate warning or error within the GPMessages collection
				IGPMessages GPmessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

				// Check if the messages collection holds an error
				bool blnError = false;
				// An error here means some parameter value does not match the cached parameter
				// definitions.
				if (GPmessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
				{
					blnError = true;
				}

				// Access the input parameter's GP value

				IGPParameter pInParam;
				ApLayer layer = null;
				IGPValue pInputGPValue = null;
				string err = "";
				// Only the first message is inspected; if it is an error, parameter 0 is replaced
				// by the layer configured for BOUNDARY and the whole set is validated again.
				IGPMessage curError = GPmessages.GetMessage(0);
				if (curError.IsError())
				{
					pInParam = (IGPParameter)paramvalues.get_Element(0);
					pInputGPValue = m_GPUtilities.UnpackGPValue(pInParam);
					// err receives any lookup message and is passed on to GPValueFromApLayer
					// together with the layer.
					layer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref err);
					pInputGPValue = ApConfigGP.GPValueFromApLayer(err, layer, esriGPParameterDirection.esriGPParameterDirectionInput);
					//assign value to UI
					m_GPUtilities.PackGPValue(pInputGPValue, pInParam);
					blnError = true;
				}
				if (blnError)
				{
					GPmessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
				}

				//error check
				blnError = false;
				// If the first message is still an error after refilling, the boundary could not
				// be resolved and the tool stops.
				curError = GPmessages.GetMessage(0);
				if (curError.IsError())
				{
					message.AddError(2, "in_boundary not defined properly");
					blnError = true;
				}
				if (blnError)
				{
					return;
				}

				pInParam = (IGPParameter)paramvalues.get_Element(0);
				IGPValue inValue = m_GPUtilities.UnpackGPValue(pInParam);
				IFeatureClass ipBoundaryFC;
				IQueryFilter pQueryFilter;

				// Resolves the input layer value to the feature class behind it.
				m_GPUtilities.DecodeFeatureLayer(inValue, out ipBoundaryFC, out pQueryFilter);

				// Check if the layer was loaded
				if (ipBoundaryFC == null)
				{
					message.AddError(2, "Could not open input Boundary dataset.");
					return;
				}
				IGeoDataset pDS = ipBoundaryFC as IGeoDataset;
				ISpatialReference pProjected = pDS.SpatialReference;
				double xmin;
				double ymin; double ymax; double xmax;
				pProjected.GetDomain(out xmin, out xmax, out ymin, out ymax);

				pInParam = (IGPParameter)paramvalues.get_Element(1);
				// Each numeric parameter is read as text and parsed with double.TryParse under the
				// current culture; for example, "1500.5" gives 1500.5, while empty or non-numeric
				// text stops the tool with an error naming that value.
				string sValue = pInParam.Value.GetAsText();
				double dX;
				if (!double.TryParse(sValue, out dX))
				{
					message.AddError(2, "Could not get X Origin");
					return;
				}

				pInParam = (IGPParameter)paramvalues.get_Element(2);
				sValue = pInParam.Value.GetAsText();
				double dY;
				if (!double.TryParse(sValue, out dY))
				{
					message.AddError(2, "Could not get Y Origin");
					return;
				}

				// ParameterInfo limits the angle to the range 0 to 360 and requires width and
				// height above 0; the parse here only guards against text that cannot be read as a
				// number.
				pInParam = (IGPParameter)paramvalues.get_Element(3);
				sValue = pInParam.Value.GetAsText();
				double dAngle;
				if (!double.TryParse(sValue, out dAngle))
				{
					message.AddError(2, "Could not get Angle");
					return;
				}

				pInParam = (IGPParameter)paramvalues.get_Element(4);
				sValue = pInParam.Value.GetAsText();
				double dW;
				if (!double.TryParse(sValue, out dW))
				{
					message.AddError(2, "Could not get Width");
					return;
				}

				pInParam = (IGPParameter)paramvalues.get_Element(5);
				sValue = pInParam.Value.GetAsText();
				double dH;
				if (!double.TryParse(sValue, out dH))
				{
					message.AddError(2, "Could not get Height");
					return;
				}

				Hashtable forinput = new Hashtable();
				ApLayers forQuery = new ApLayersClass();
				string tagName;
				string fieldName;

				// setting up for point input checking
				layer = new ApLayerClass();
				layer.TagName = "BOUNDARY";
				layer.ForInput = true;
				ApFields apfs = layer.Fields;
				ApField pField;

				fieldName = "ORIGINX";
				pField = new ApFieldClass();
				pField.TagName = fieldName;
				// ORIGINX, ORIGINY and ANGLE use MustExist 1, while FTYPE, HydroID, HYDROCODE,
				// MODELID, WIDTH and HEIGHT use 3.
				pField.MustExist = (short)1;
				apfs.Add(ref pField, ref fieldName);

				fieldName = "ORIGINY";
				pField = new ApFieldClass();
				pField.TagName = fieldName;
				pField.MustExist = (short)1;
				apfs.Add(ref pField, ref fieldName);

				fieldName = "ANGLE";
				pField = new ApFieldClass();
				pField.TagName = fieldName;
				pField.MustExist = (short)1;
				apfs.Add(ref pField, ref fieldName);

				fieldName = "FTYPE";
				pField = new ApFieldClass();
				pField.TagName = fieldName;
				pField.MustExist = (short)3;
				apfs.Add(ref pField, ref fieldName);

				fieldName = "HydroID";
				pField = new ApFieldClass();
				pField.TagName = fieldName;
				pField.MustExist = (short)3;
				apfs.Add(ref pField, ref fieldName);

				fieldName = "HYDROCODE";
				pField = new ApFieldClass();
				pField.TagName = fieldName;
				pField.MustExist = (short)3;
				apfs.Add(ref pField, ref fieldName);

				fieldName = "MODELID";
				pField = new ApFieldClass();
				pField.TagName = fieldName;
				pField.MustExist = (short)3;
				apfs.Add(ref pField, ref fieldName);

				fieldName = "WIDTH";
				pField = new ApFieldClass();
				pField.TagName = fieldName;
				pField.MustExist = (short)3;
				apfs.Add(ref pField, ref fieldName);

				fieldName = "HEIGHT";
				pField = new ApFieldClass();
				pField.TagName = fieldName;
				pField.MustExist = (short)3;
				apfs.Add(ref pField, ref fieldName);

				tagName = layer.TagName;
				forQuery.Add(ref layer, ref tagName);
				// The shared tag name pairs the BOUNDARY layer description with the actual input
				// value for the lookup.
				forinput.Add(layer.TagName, inValue);
				string serr = "";
				ApLayers forinputlayers;
				forinputlayers = ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, forQuery, forinput, ref serr);
				// Any non-empty error text from the lookup ends the tool before the rectangle is
				// built.
				if (serr.Length > 0)
				{
					message.AddError(2, serr);
					return;
				}

				//Process the analysis                    
				bool bOK = fnBuildBoundaryRectangle(ipBoundaryFC, trackcancel, dX, dY, dAngle, dW, dH, message);

				// A false result ends the tool without assigning IDs or saving the configuration.
				if (!bOK) {return;}
                    
				//assign hydroID values since this not done in VB6
				try
				{	string lss="BOUNDARY";
					// The resolved layer supplies the dataset path, built as TargetLocation, then
					// a backslash, then Name.
					layer = forinputlayers.GetApLayerByTagName(ref lss);
					IVariantArray parameters = new VarArrayClass();
					parameters.Add(layer.TargetLocation + @"\" + layer.Name);
					parameters.Add("");
					// The toolbox is added to m_gp before AssignHydroID_archydro runs on that
					// dataset path with an empty second argument.
					ArcHydroGW.Utilities.GPUtils.AddSurfaceWaterToolbox(m_gp);
					m_gp.Execute("AssignHydroID_archydro", parameters, trackcancel);
				}
				catch (Exception ex)
				{
					// A failed ID assignment is reported only as a warning, so the rectangle stays
					// and the configuration is still saved.
					message.AddWarning(@"AssignHydroID:  " + ex.Message);
				}
				// Writes the configuration node back to the XML file named by m_ahdName.
				m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
			}
			catch (Exception ex)
			{
				// Any other exception becomes an error message instead of leaving the tool.
				message.AddError(2, ex.Message);
			}

		}

		public IName FullName
		{
			get	// Use the GPFunctionFactory that created this GPFunction to get the FunctionName object
            {
				// The factory supplies the function name object that matches this tool's Name.
				IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();          
				return (IName) functionFactory.GetFunctionName("BuildBoundaryRectangle");
			}
		}

		public object GetRenderer(IGPParameter pParam)
		{
			return null;
		}

		public int HelpContext
		{
			get	{	return m_HelpContextID;	}
		}

		public string HelpFile
		{  get {  return m_szHelpFile; }
		}

		public bool IsLicensed()
		{
			return true;
		}

		public string MetadataFile
		{  get {  return m_metadatafile; }
		}

		public string Name
		{   get {  return "BuildBoundaryRectangle";}
		}

		public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
		{
			get
			{
				try
				{
					//Get configuration Node Name
					m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
					m_ahProjName = (string) m_gp.GetEnvironmentValue("ahgwprojectname");

					// Without an ahgwdocument environment value, the default configuration file
					// from GWConfig is used; a missing project name becomes an empty string.
					if (m_ahdName == null || m_ahdName.Length == 0)
					{
						m_ahdName = GWConfig.GWConfig.GWXMlFile();
					}
					if (m_ahProjName == null || m_ahProjName.Length == 0)
					{
						m_ahProjName = "";
					}

					//Load configuration
					m_apProgMgr = new ApProgWorkMgrClass();
					// Loading the XML returns the configuration node name that the layer lookups
					// here and in Execute, and the final save, depend on.
					m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

					//Boundary Layer
					IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();
					IGPParameterEdit pQueryLayerParam;
					string serr="";
					ApLayer layer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref serr);
					// Without a configured BOUNDARY layer, no parameter list is returned.
					if (layer == null)
					{
						return null; // Must have
					}
					pQueryLayerParam = ApConfigGP.GetGPParameterFromApLayer("", layer, "in_boundary", 
						esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
					//Geom Dim Filter
					IGPFeatureClassDomain pFCDomain = new GPFeatureClassDomainClass();
					// Only simple features with polygon geometry are accepted as input.
					pFCDomain.AddFeatureType(esriFeatureType.esriFTSimple);
					pFCDomain.AddType(ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon);
					pQueryLayerParam.Domain = (IGPDomain)pFCDomain;
					pQueryLayerParam.DisplayName = "Input Boundary Features";
					// The order of additions fixes the indexes that Execute and Validate use: 0
					// boundary, 1 X, 2 Y, 3 angle, 4 width, 5 height, 6 output.
					parameters.Add(pQueryLayerParam);
                    
					//Origin X
					pQueryLayerParam = new GPParameterClass();
					pQueryLayerParam.DataType = new GPDoubleTypeClass();
					pQueryLayerParam.Value = new GPDoubleClass();
					pQueryLayerParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
					pQueryLayerParam.DisplayName = "Origin X Coordinate";
					pQueryLayerParam.Name = "origin_x";
					pQueryLayerParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
					parameters.Add(pQueryLayerParam);

					//Origin Y
					pQueryLayerParam = new GPParameterClass();
					pQueryLayerParam.DataType = new GPDoubleTypeClass();
					pQueryLayerParam.Value = new GPDoubleClass();
					pQueryLayerParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
					pQueryLayerParam.DisplayName = "Origin Y Coordinate";
					pQueryLayerParam.Name = "origin_y";
					pQueryLayerParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
					parameters.Add(pQueryLayerParam);

					//Angle
					pQueryLayerParam = new GPParameterClass();
					pQueryLayerParam.DataType = new GPDoubleTypeClass();
					pQueryLayerParam.Value = new GPDoubleClass();
					IGPNumericDomain pNumDomain = new GPNumericDomainClass();
					// The angle is bounded below by 0 inclusive and above by 360, and it may be
					// left empty.
					pNumDomain.LowLimit = 0;
					pNumDomain.LowLimitInclusive = true;
					pNumDomain.AllowEmpty = true;
					pNumDomain.SetHighLimit(true, 360);
					pQueryLayerParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
					pQueryLayerParam.DisplayName = "Angle of Rotation";
					pQueryLayerParam.Name = "angle";
					pQueryLayerParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
					pQueryLayerParam.Domain = (IGPDomain)pNumDomain;
					parameters.Add(pQueryLayerParam);

					//Width
					pQueryLayerParam = new GPParameterClass();
					pQueryLayerParam.DataType = new GPDoubleTypeClass();
					pQueryLayerParam.Value = new GPDoubleClass();
					pNumDomain = new GPNumericDomainClass();
					// Width must be strictly above 0, so 0 is rejected while 0.001 passes.
					pNumDomain.LowLimit = 0;
					pNumDomain.LowLimitInclusive = false;
					pQueryLayerParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
					pQueryLayerParam.DisplayName = "Rectangle Width";
					pQueryLayerParam.Name = "width";
					pQueryLayerParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
					pQueryLayerParam.Domain = (IGPDomain)pNumDomain;
					parameters.Add(pQueryLayerParam);

					//Height
					pQueryLayerParam = new GPParameterClass();
					pQueryLayerParam.DataType = new GPDoubleTypeClass();
					pQueryLayerParam.Value = new GPDoubleClass();
					pNumDomain = new GPNumericDomainClass();
					// Height uses the same strictly positive lower limit as width.
					pNumDomain.LowLimit = 0;
					pNumDomain.LowLimitInclusive = false;
					pQueryLayerParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
					pQueryLayerParam.DisplayName = "Rectangle Height";
					pQueryLayerParam.Name = "height";
					pQueryLayerParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
					pQueryLayerParam.Domain = (IGPDomain)pNumDomain;
					parameters.Add(pQueryLayerParam);
                    
					//Output Boundary
					IGPParameterEdit pOutputParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_boundary", 
						"Output Boundary Feature Class");
					// The derived output at index 6 gets its value in Validate, copied from the
					// input.
					parameters.Add(pOutputParam);
					return parameters;
				}
				catch (Exception)
				{
					//Hide the tool when there is an exception
					return null; // Configtables failed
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
					// Reading ParameterInfo here triggers the configuration load; if that returns
					// null, m_Parameters stays null and the read is repeated on the next
					// validation.
					m_Parameters = ParameterInfo;
				}

				IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

				// The derived output is the input the tool updates.
				IGPValue gpValue = m_GPUtilities.UnpackGPValue(paramvalues.get_Element(0));
				// A clone of the input value becomes the output, so out_boundary refers to the
				// same dataset without sharing the value object.
				IGPValue outValue = (IGPValue)((IClone)gpValue).Clone();
				m_GPUtilities.PackGPValue(outValue, (IGPParameter)paramvalues.get_Element(6));

				return validateMessages;
			}
			catch (Exception)
			{
				// Any exception during validation returns null instead of a message collection.
				return null;
			}
		}
	}
}
