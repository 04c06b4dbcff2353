/*
 * Implements the Boundary to DIS geoprocessing tool: it reads a polygon boundary, row and column
 * counts, an optional layer count and MODFLOW time and length units, and passes them to the
 * worker, which writes one DISVars row and the DELRC widths. The ParameterInfo getter loads the
 * XML configuration and keeps the document, project, manager and node name in fields. Validate
 * caches that getter's result in m_Parameters, and Execute relies on both, so Execute can only run
 * after a validation. Execute finds the output tables through the configuration's tag names, opens
 * them by path, runs the worker and then saves the configuration node back to its file.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor; 
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.APWR.ArcHydroGPTools;
using System.Collections;
using ESRI.ArcGIS.Geometry;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Features
{
  [Guid("b02a82f1-d04f-4e4f-917c-d3b2677e9c65")]
  [ClassInterface(ClassInterfaceType.None)]
  [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.BoundaryToDISFunction")]
  public class BoundaryToDISFunction : IGPFunction
  {
		/// <summary>
		/// Parameter definitions that Validate caches from ParameterInfo; Execute validates the
		/// incoming values against them.
		/// </summary>
		private IArray m_Parameters;
		private string m_metadatafile = "BoundaryToDIS.xml";
		private IGPUtilities m_GPUtilities;
    private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;
		private string m_ahdName;
		private string m_ahProjName;

    /// <summary>
    /// Configuration manager and node name. They stay null until the ParameterInfo getter has run,
    /// and Execute uses them to map tag names such as BOUNDARY to datasets.
    /// </summary>
    private ApFramework9.ApProgWorkMgr m_apProgMgr;
    private string m_configNodeName;

    private int m_HelpContextID = 7330000;
    private string m_szHelpFile = @"ArcHydroGW.chm";

    /// <summary>
    /// Forwards to AHGW_Worker.Worker.fnBoundaryToDIS. That method divides the boundary's extent,
    /// in the boundary's own turned frame, evenly into nCols widths and nRows heights, and it
    /// returns false after adding its own error message.
    /// </summary>
    private static bool fnBoundaryToDIS( 
      ESRI.ArcGIS.Geodatabase.IFeatureClass pFC, 
      ESRI.ArcGIS.esriSystem.ITrackCancel ipTrackCancel, 
      string szXField, 
      string szYField,
      string szAngleField,
      int nRows, int nCols, 
      ESRI.ArcGIS.Geodatabase.ITable ipDISVarsTable, 
      ESRI.ArcGIS.Geodatabase.ITable ipDELRCTable,
      int nLayers,
      int nTimeUnit,
      int nLengthUnit,
	   IGPMessages message
    ) => AHGW_Worker.Worker.fnBoundaryToDIS(pFC, ipTrackCancel, szXField, szYField, szAngleField, nRows, nCols, ipDISVarsTable, ipDELRCTable, nLayers, nTimeUnit, nLengthUnit, message);

		/// <summary>
		/// ParameterInfo reads the environment values through m_gp; the GP utilities do the
		/// validation, unpacking and table opening.
		/// </summary>
		public BoundaryToDISFunction()
		{
			m_GPUtilities = new GPUtilitiesClass();
			m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
		}

		public UID DialogCLSID
		{
			get { return null; }
		}

		public string DisplayName
		{
			get { return "Boundary to DIS"; }
		}

		public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
		{
			try 
      {
				// look for "unknown value"
				// if unknown, then set from ArcHydro preference
				IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

				// if there are errors, look for Unknown and set them with the setting from ArcHydro preferences
				bool seterrors = false;
				// An error on any parameter sets up a second validation below, even when the error
				// does not belong to the boundary.
				if (gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError) 
				{
					seterrors = true;
				}
			
        string parametername = "";
				// Message 0 goes with parameter 0, the boundary, and the error text added below
				// assumes the same.
				IGPMessage gpMessage = gpMessages.GetMessage(0);

				// see if the input map is set properly.
				// fix any unknowns
				if(gpMessage.IsError())
				{
					// An invalid boundary is replaced by the BOUNDARY layer that the configuration
					// names for this project, and that value is packed into parameter 0 before
					// validating again.
					IGPParameter hguMapParam = (IGPParameter) paramvalues.get_Element(0);
          m_GPUtilities.UnpackGPValue(hguMapParam);
          ApFramework9.ApLayer aApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref parametername);
          IGPValue aGPValue = ApConfigGP.GPValueFromApLayer(parametername, aApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

					m_GPUtilities.PackGPValue(aGPValue, hguMapParam);

					seterrors = true;
				}

				// if  had unknowns, then re-validate before continuing
				if (seterrors)
				{
					// Validate again so the replaced boundary value is checked, not the earlier
					// messages.
					gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
				}

				// Now check to see if there are any errors ...
				seterrors = false;
				gpMessage = gpMessages.GetMessage(0);
				// Only the boundary's message decides whether to stop here; the other parameters
				// are not checked again at this point.
				if(gpMessage.IsError())
				{
					message.AddError(2, "in_boundary not defined properly");
					seterrors = true;
				}

				// don't continue if there are errors
				if(seterrors)  return;

        IGPParameter pGPParam;

        // get input shapefile
        pGPParam = (IGPParameter) paramvalues.get_Element(0);
        string map = pGPParam.Value.GetAsText();

        // Parameter 0 is unpacked and decoded into a feature class and a query filter; only the
        // feature class is passed to the worker.
        IGPValue gpvalue = m_GPUtilities.UnpackGPValue(pGPParam);
        ESRI.ArcGIS.Geodatabase.IFeatureClass pFC = null;
        ESRI.ArcGIS.Geodatabase.IQueryFilter pQF = null;
        m_GPUtilities.DecodeFeatureLayer(gpvalue, out pFC, out pQF);
        if (null == pFC) {
          message.AddError(2, "Could not open input Boundary Features");
          return;
        }


        // find numrows
        pGPParam = (IGPParameter) paramvalues.get_Element(1);
        string numrows = pGPParam.Value.GetAsText();
        // Convert.ToInt32 throws on text that is not a whole number, and the outer catch turns
        // that into an error. The shared domain in ParameterInfo keeps both counts at 1 or more.
        int nRows = System.Convert.ToInt32(numrows);

        // find numcols
        pGPParam = (IGPParameter) paramvalues.get_Element(2);
        string numcols = pGPParam.Value.GetAsText();
        int nCols = System.Convert.ToInt32(numcols);

        // get output DISvars Table
        IGPParameter pGPParam2 = (IGPParameter) paramvalues.get_Element(3);
        pGPParam.Value.GetAsText();
        // The output tables stay GP values for now; their paths come from the configuration below.
        // pGPParam2 and pGPParam3 are kept so the final outputs can be packed into them.
        IGPValue outDISVarsGPValue = m_GPUtilities.UnpackGPValue(pGPParam2);

        // get output DELRC Table
        IGPParameter pGPParam3 = (IGPParameter) paramvalues.get_Element(4);
        pGPParam.Value.GetAsText();
        IGPValue outDELRCGPValue = m_GPUtilities.UnpackGPValue(pGPParam3);

        // get numlayers
        pGPParam = (IGPParameter) paramvalues.get_Element(5);
        string layers = pGPParam.Value.GetAsText();
        // An empty optional layer count gives one layer: "" yields nLayers 1, while "3" yields 3.
        int nLayers=1;
        if (layers.Length>0) {
          nLayers = System.Convert.ToInt32(layers);
        }

        // get ITMUNI
        pGPParam = (IGPParameter) paramvalues.get_Element(6);
        string timeunits = pGPParam.Value.GetAsText();
        // ITMUNI is 0 when left empty. Text that parses as a whole number, such as "4", is used as
        // is; any other text is passed to GetITMUNIFromString to get its code.
        int nTimeUnits=0;
        if (timeunits.Length>0) {
          if (false==Int32.TryParse(timeunits, out nTimeUnits)) {
            SharedBoundaryToDIS p = new SharedBoundaryToDIS();
            nTimeUnits = p.GetITMUNIFromString(timeunits);
          }
        }

        // get LENUNI
        pGPParam = (IGPParameter) paramvalues.get_Element(7);
        string lengthunits = pGPParam.Value.GetAsText();
        // LENUNI follows the same rule: empty gives 0, a whole number is kept, and any other text
        // goes through GetLENUNIFromString.
        int nLengthUnits=0;
        if (lengthunits.Length>0) {
          if (false==Int32.TryParse(lengthunits, out nLengthUnits)) {
            SharedBoundaryToDIS p = new SharedBoundaryToDIS();
            nLengthUnits = p.GetLENUNIFromString(lengthunits);
          }
        }

        // ----------------------------------------------------------
        // all the variables are set, now let's do the work

        // First, make a hashtable of input/output datasets and a list of tablenames
        Hashtable ht = new Hashtable();
        // tableLayers describes the three datasets by tag name and field tags, and ht maps each
        // tag name to the GP value chosen for it; GetApLayersByGPValueCollection combines both
        // with the configuration.
        ApFramework9.ApLayers tableLayers = new ApFramework9.ApLayersClass();
        // the input feature boundary
        ApFramework9.ApLayer pTbl = new ApFramework9.ApLayerClass();
        pTbl.TagName = "BOUNDARY";
        pTbl.ForInput = true;
        ApFramework9.ApFields fields = pTbl.Fields;

        // The three fields the worker reads, passed by these same names in the call below, get
        // MustExist 1; the rest get 3.
        string fieldname = "ORIGINX";
        ApFramework9.ApField pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)1;
        fields.Add( ref pField, ref fieldname);

        fieldname = "ORIGINY";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)1;  
        fields.Add( ref pField, ref fieldname);

        fieldname = "ANGLE";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)1;
        fields.Add( ref pField, ref fieldname);

        fieldname = "FTYPE";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        fieldname = "HydroID";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        fieldname = "HYDROCODE";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        fieldname = "MODELID";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        string tableName = pTbl.TagName;
        tableLayers.Add( ref pTbl, ref tableName);
        // The key must equal the ApLayer's tag name so the configuration call can pair each
        // description with its value.
        ht.Add (pTbl.TagName, gpvalue);


        // input/output of the DISVARs table
        pTbl = new ApFramework9.ApLayerClass();
        // DISVARS and DELRC are outputs. Their tag names are looked up again after this point, so
        // the strings must stay identical everywhere.
        pTbl.TagName = "DISVARS";
        pTbl.ForInput = false;
        fields = pTbl.Fields;

        fieldname = "NLAY";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        fieldname = "NROW";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        fieldname = "NCOL";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        fieldname = "ITMUNI";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        fieldname = "LENUNI";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        fieldname = "REFTIME";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        tableName = pTbl.TagName;
        tableLayers.Add( ref pTbl, ref tableName);
        ht.Add (pTbl.TagName, outDISVarsGPValue);

        // input/output of the DELRC table
        pTbl = new ApFramework9.ApLayerClass();
        pTbl.TagName = "DELRC";
        pTbl.ForInput = false;
        fields = pTbl.Fields;

        fieldname = "DIRECTION";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        fieldname = "NUM";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        fieldname = "WIDTH";
        pField = new ApFramework9.ApFieldClass();
        pField.TagName = fieldname;
        pField.MustExist = (short)3;  
        fields.Add( ref pField, ref fieldname);

        tableName = pTbl.TagName;
        tableLayers.Add( ref pTbl, ref tableName);
        ht.Add (pTbl.TagName, outDELRCGPValue);

        string problemtablename="";
        ApFramework9.ApLayers qLayers = ApConfigGP.GetApLayersByGPValueCollection(
          ref m_apProgMgr,
          m_configNodeName,
          m_ahProjName,
          tableLayers,
          ht,
          ref problemtablename
          );

        // A non-empty problemtablename stops the run, and its text is reported as the error
        // exactly as returned.
        if (problemtablename.Length>0) {
          message.AddError(2, problemtablename);
          return;
        }

        object missing = Type.Missing;
        tableName = "DISVARS";
        ApFramework9.ApLayer qTable = qLayers.GetApLayerByTagName(ref tableName);
        // The table path is the configured target location and the table name, joined with a
        // backslash.
        string outDISVars = qTable.TargetLocation + "\\" + qTable.Name;
        ESRI.ArcGIS.Geodatabase.ITable outDISVarsTable = null;
        try {
          // If the table cannot be opened, the run ends with an error and the worker is never
          // called with a null table.
          outDISVarsTable = m_GPUtilities.OpenTableFromString(outDISVars);
        } catch (Exception) {
          outDISVarsTable=null;
          message.AddError(2, "Could not open DISVars Table");
          return;
        }

        tableName = "DELRC";
        qTable = qLayers.GetApLayerByTagName(ref tableName);
        string outDELRC = qTable.TargetLocation + "\\" + qTable.Name;
        ESRI.ArcGIS.Geodatabase.ITable outDELRCTable = null;
        try {
          outDELRCTable = m_GPUtilities.OpenTableFromString(outDELRC);
        } catch (Exception) {
          outDELRCTable=null;
          message.AddError(2, "Could not open DELRC Table");
          return;
        }


        // The worker writes the rows itself and adds its own message on failure, so a false result
        // simply returns. For example, 3 rows and 4 columns give 4 "R" rows and 3 "C" rows in
        // DELRC.
        bool success = fnBoundaryToDIS( pFC, trackcancel, "ORIGINX", "ORIGINY", "ANGLE",
          nRows, nCols, outDISVarsTable, outDELRCTable, nLayers, nTimeUnits, nLengthUnits, message
        );
        if(!success)
          return;


        // The output parameters are repacked with the resolved table paths only when the tool is
        // allowed to add to the map.
        if ( m_GPUtilities.CanAddToMap()){

          // Set output tables
          tableName = "DISVARS";
          qTable = qLayers.GetApLayerByTagName(ref tableName);
          outDISVarsGPValue = m_GPUtilities.CreateParameterValue(qTable.TargetLocation + "\\" + qTable.Name, new GPFeatureLayerTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput);
          m_GPUtilities.PackGPValue(outDISVarsGPValue, pGPParam2);


          tableName = "DELRC";
          qTable = qLayers.GetApLayerByTagName(ref tableName);
          outDELRCGPValue = m_GPUtilities.CreateParameterValue(qTable.TargetLocation + "\\" + qTable.Name, new GPFeatureLayerTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput);
          m_GPUtilities.PackGPValue(outDELRCGPValue, pGPParam3);

        }

        // Writes the configuration node back to the document file. This line is reached only when
        // every earlier step has succeeded.
        m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
      
      } 
      catch(Exception e) 
      {
				 // Any exception, including a failed number conversion, becomes a single error
				 // that carries its full text.
				 message.AddError(2, e.ToString());
      }
    }


    /// <summary>
    /// Looks the tool up through the function factory by the same name that Name returns.
    /// </summary>
    public ESRI.ArcGIS.esriSystem.IName FullName
    {
      get {
        IGPFunctionFactory pGPfactory;

        pGPfactory = new ArcHydroGW.GPFactory.AHFunctionFactory();

        return (IName) pGPfactory.GetFunctionName("BoundaryToDIS");
      }
    }

		public object GetRenderer(IGPParameter pParam)
		{
			return null;
		}

    public int HelpContext
    {
			get {return m_HelpContextID; }
    }

    public string HelpFile
    {
			get {return m_szHelpFile; }
    }

		public bool IsLicensed()
		{
			return true;
		}

    public string MetadataFile 
    {
			get {return m_metadatafile; }
		}

    public string Name
		{
			get { return "BoundaryToDIS";	}
		}

    public IArray ParameterInfo
		{
			get
      {
        try {
          // The document and project come from the geoprocessing environment. An empty document
          // falls back to GWConfig's XML file, and a null project name becomes an empty string.
          m_ahdName = (string) m_gp.GetEnvironmentValue("ahgwdocument");
			    m_ahProjName = (string) m_gp.GetEnvironmentValue("ahgwprojectname");
          if (m_ahdName==null || m_ahdName.Length==0)
          {
            m_ahdName = GWConfig.GWConfig.GWXMlFile();
          }
          if (m_ahProjName==null || m_ahProjName.Length==0)
          {
            m_ahProjName="";
          }

          // Every read of this property creates and loads a new manager, which replaces the one
          // that Execute will use.
          m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
          m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

          // Parameters are added in the order Execute reads them by index: boundary 0, rows 1,
          // columns 2, DISVars 3, DELRC 4, layers 5, ITMUNI 6, LENUNI 7. Changing this order
          // breaks Execute.
          IArray parameters = new ArrayClass();
          IGPParameterEdit parameter;

          string parametername="";

          // boundary
          ApFramework9.ApLayer aApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "BOUNDARY", ref parametername);
          // If the configuration lacks any of the three layers, the whole property returns null
          // and the tool has no parameters.
          if (aApLayer == null) {
            return null;
          }
          parameter = ApConfigGP.GetGPParameterFromApLayer("", aApLayer, "in_boundary", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
          // Only simple polygon feature classes are accepted as the boundary.
          IGPFeatureClassDomain domain = new GPFeatureClassDomainClass();
          domain.AddFeatureType(esriFeatureType.esriFTSimple);
          domain.AddType(esriGeometryType.esriGeometryPolygon);

          parameter.Domain = (IGPDomain)domain;
          parameter.DisplayName = @"Input Boundary Polygon Feature";
          parameters.Add(parameter);


          parameter = new GPParameterClass();

          parameter.DataType = new GPLongTypeClass();
          parameter.Value = (IGPValue)new GPLongClass();

          // Rows and columns share this one domain, which requires a value of at least 1 and does
          // not allow an empty value.
          IGPNumericDomain ndomain = new GPNumericDomainClass();
          ndomain.LowLimit = 1;
          ndomain.LowLimitInclusive = true;
          ndomain.AllowEmpty = false;

          parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          parameter.DisplayName = @"Number of Rows (i)";
          parameter.Name = "numrows";
          parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
          parameter.Domain = (IGPDomain)ndomain;

          parameters.Add(parameter);

          parameter = new GPParameterClass();

          parameter.DataType = new GPLongTypeClass();
          parameter.Value = (IGPValue)new GPLongClass();

          parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          parameter.DisplayName = @"Number of Columns (j)";
          parameter.Name = "numcols";
          parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
          parameter.Domain = (IGPDomain)ndomain;

          parameters.Add(parameter);


          // disvars
          aApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref parametername);
          if (aApLayer == null) {
            return null;
          }
          parameter = ApConfigGP.GetGPParameterFromApLayer(parametername, aApLayer, "out_disvars", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired);
          parameter.DisplayName = @"Output DISVars Table";
          parameters.Add(parameter);


          // delrc
          aApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DELRC", ref parametername);
          if (aApLayer == null) {
            return null;
          }
          parameter = ApConfigGP.GetGPParameterFromApLayer(parametername, aApLayer, "out_delrc", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired);
          parameter.DisplayName = @"Output DELRC Table";
          parameters.Add(parameter);


		      parameter = new GPParameterClass();

          parameter.DataType = new GPLongTypeClass();
          parameter.Value = (IGPValue)new GPLongClass();

          // Layers get a new domain that allows an empty value, which Execute turns into one
          // layer.
          ndomain = new GPNumericDomainClass();
          ndomain.LowLimit = 1;
          ndomain.LowLimitInclusive = true;
          ndomain.AllowEmpty = true;

          parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          parameter.DisplayName = @"Number of Layers (k)";
          parameter.Name = "numlay";
          parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
          parameter.Domain = (IGPDomain)ndomain;

          parameters.Add(parameter);

          parameter = new GPParameterClass();

          parameter.DataType = new GPLongTypeClass();
          parameter.Value = (IGPValue)new GPLongClass();

          // ITMUNI and LENUNI take their coded value domains from SharedBoundaryToDIS. Both are
          // optional, and Execute uses 0 when they are left empty.
          SharedBoundaryToDIS s = new SharedBoundaryToDIS();
          IGPCodedValueDomain codedDomain = s.GetITMUNICodedValueDomain();

          parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          parameter.DisplayName = @"ITMUNI (Time Unit)";
          parameter.Name = "itmuni";
          parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
          parameter.Domain = (IGPDomain)codedDomain;

          parameters.Add(parameter);



          parameter = new GPParameterClass();

          parameter.DataType = new GPLongTypeClass();
          parameter.Value = (IGPValue)new GPLongClass();

          codedDomain = s.GetLENUNICodedValueDomain();

          parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
          parameter.DisplayName = @"LENUNI (Length Unit)";
          parameter.Name = "lenuni";
          parameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
          parameter.Domain = (IGPDomain)codedDomain;

          parameters.Add(parameter);

          
          return parameters;
        } catch (Exception) {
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

        IGPMessages validateMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

        return validateMessages;
      }
      catch (Exception)
      {
        // Any exception during validation returns null instead of messages.
        return null;
      }
    }
  }
}
