/*
 * Implements a geoprocessing tool that writes an HFB6 package text file from three input tables:
 * barrier rows, parameters and DISVars grid dimensions. ParameterInfo reads the project document
 * named by the ahgwdocument environment value, or the GWConfig default, into m_apProgMgr and
 * builds five parameters from the layers stored there. Validate and Execute both depend on that
 * loaded state through m_apProgMgr, m_configNodeName and m_ahProjName, so ParameterInfo must run
 * first. When any of the three table parameters fails validation, both methods refill it from the
 * document's stored layer and validate again. Execute then maps the needed fields to column
 * indexes, reads the grid size, calls the worker export and, on success, saves the configuration
 * node back to the document.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.esriSystem;
using ESRI.APWR.ArcHydroGPTools;

using ApFramework9;

using ArcHydroGW.GPFactory;
using ArcHydroGW.Utilities;

using GWConfig;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
	/// <summary>
	/// The fixed GUID and ProgId register the class for COM so the geoprocessing framework can
	/// create it, and ClassInterfaceType.None exposes it only through IGPFunction.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("79090cea-b06f-45d8-8d52-5bcde63c7f4d")]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageHFB")]
	public class ExportPackageHFB : IGPFunction
	{

        /// <summary>
        /// Forwards every argument unchanged to the worker export and returns its result, which
        /// Execute treats as failure when false. Each idx_ argument is a column index in the table
        /// passed just before it, as found by Execute, and the table, message and cancel objects
        /// are marshalled as IUnknown.
        /// </summary>
        static private bool fnExportPackgeHFB6(
              string    szFilename 
            , string    szComments 
            , int       numi
            , int       numj
            , int       numk
            , [MarshalAs(UnmanagedType.IUnknown)] object    a_HFB6
            , int               idx_hfb_ijk1
            , int               idx_hfb_ijk2
            , int               idx_hfb_hydchr
            , int               idx_hfb_factor
            , int               idx_hfb_sourceid
            , [MarshalAs(UnmanagedType.IUnknown)] object    a_Params
            , int               idx_par_paramid
            , int               idx_par_parnam
            , int               idx_par_partype
            , int               idx_par_parval
            , int               idx_par_keyval
            , [MarshalAs(UnmanagedType.IUnknown)] object    a_Message
            , [MarshalAs(UnmanagedType.IUnknown)] object    a_TrackCancel
        ) =>
            AHGW_Worker.Worker.fnExportPackgeHFB6(szFilename, szComments, numi, numj, numk, a_HFB6, idx_hfb_ijk1, idx_hfb_ijk2, idx_hfb_hydchr, idx_hfb_factor, idx_hfb_sourceid, a_Params, idx_par_paramid, idx_par_parnam, idx_par_partype, idx_par_parval, idx_par_keyval, a_Message, a_TrackCancel);

        // property variables
        private string m_metadatafile = "ExportPackageHFB.xml";
        /// <summary>
        /// Returned by HelpContext and paired with m_szHelpFile, which HelpFile returns.
        /// </summary>
        private int m_HelpContextID = 7350023;
        private string m_szHelpFile = "ArcHydroGW.chm";

        // member variables
        private IArray m_Parameters;
        /// <summary>
        /// Validates parameter arrays and moves values in and out of parameters with UnpackGPValue
        /// and PackGPValue.
        /// </summary>
        private IGPUtilities m_GPUtilities;
		/// <summary>
		/// In the code shown, this is only read in ParameterInfo, to fetch the ahgwdocument and
		/// ahgwprojectname environment values.
		/// </summary>
		ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;


        #region internal members

        /// <summary>
        /// Path of the project document, set in ParameterInfo and used again at the end of Execute
        /// when the configuration node is saved.
        /// </summary>
        string m_ahdName;
		string m_ahProjName;
        /// <summary>
        /// Holds the loaded document. It stays null until ParameterInfo runs, so every XML lookup
        /// in Validate and Execute relies on that call having happened.
        /// </summary>
        ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml. Every layer lookup and the final save use it to address
        /// the right part of the document.
        /// </summary>
        string  m_configNodeName;

        #endregion

        /// <summary>
        /// Only creates helpers; the document is not loaded here but in ParameterInfo.
        /// </summary>
        public ExportPackageHFB()
		{
			//Initialize our GP Util object.
			m_GPUtilities = new GPUtilitiesClass();

			//Create the GP
			m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();

		}

        public UID DialogCLSID
        {
            // Returning null means the tool has no custom dialog class.
            get { return null; }
        }

		public string DisplayName
		{
            get { return "Export Package HFB"; }
		}

		/// <summary>
		/// Runs the export. Each failure adds an error to message and returns before writing, and
		/// any exception is reported as its message text. Parameter positions are fixed by
		/// ParameterInfo: 0 HFB6 table, 1 PARAMS table, 2 DISVARS table, 3 output file, 4 comments.
		/// </summary>
		public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
		{
            try
            {

                //gather parameter variables
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                // This flag is set by any refill below and then decides whether a second
                // validation pass is run.
                bool recalculateParameters = false;

                // An error here only marks the array for revalidation; the blocks below look at
                // each parameter's message on its own.
                if (gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    recalculateParameters = true;

                IGPValue gpValue;
                ApLayer apLayer;

                //=========================================================================================
                // "HFB6" Input or derived from XML
                //=========================================================================================
                IGPMessage firstGPMessage = gpMessages.GetMessage(0);
                // Example: if in_hfb6_table was left empty, message 0 is an error, so the HFB6
                // layer stored in the document is turned into a GP value and packed into parameter
                // 0 in its place.
                if (firstGPMessage.IsError())
                {
                    IGPParameter outParameter = (IGPParameter)paramvalues.get_Element(0);
                    gpValue = m_GPUtilities.UnpackGPValue(outParameter);

                    // get value from XML
                    string display_name = "";
                    // The lookup fills display_name, which then names the GP value built from the
                    // layer.
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "HFB6", ref display_name);
                    IGPValue outputGPValue = ApConfigGP.GPValueFromApLayer(display_name, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outputGPValue, outParameter);
                    recalculateParameters = true;
                }

                //=========================================================================================
                // "PARAMS" Input or derived from XML
                //=========================================================================================
                firstGPMessage = gpMessages.GetMessage(1);
                // Same refill for the PARAMS table held in parameter 1.
                if (firstGPMessage.IsError())
                {
                    IGPParameter outParameter = (IGPParameter)paramvalues.get_Element(1);
                    gpValue = m_GPUtilities.UnpackGPValue(outParameter);

                    // get value from XML
                    string display_name = "";
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref display_name);
                    IGPValue outputGPValue = ApConfigGP.GPValueFromApLayer(display_name, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outputGPValue, outParameter);
                    recalculateParameters = true;
                }

                //=========================================================================================
                // "DISVARS" Input or derived from XML
                //=========================================================================================
                firstGPMessage = gpMessages.GetMessage(2);
                // Same refill for the DISVARS table held in parameter 2.
                if (firstGPMessage.IsError())
                {
                    IGPParameter outParameter = (IGPParameter)paramvalues.get_Element(2);
                    gpValue = m_GPUtilities.UnpackGPValue(outParameter);

                    // get value from XML
                    string display_name = "";
                    apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref display_name);
                    IGPValue outputGPValue = ApConfigGP.GPValueFromApLayer(display_name, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outputGPValue, outParameter);
                    recalculateParameters = true;
                }

                // Validation is repeated so that the checks below see the values packed from the
                // document rather than the messages from the first pass.
                if (recalculateParameters)
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                //Process GP Message - note that the IGPMessages object uses zero-based indexing.
                recalculateParameters = false;
                firstGPMessage = gpMessages.GetMessage(0);
                // All three parameters are checked before returning, so every table that is still
                // bad gets its own error in a single run.
                if ( firstGPMessage.IsError()) 
                {
                    message.AddError(2, "in_hfb6_table not defined properly");
                    recalculateParameters = true;
                }
                firstGPMessage = gpMessages.GetMessage(1);
                if ( firstGPMessage.IsError()) 
                {
                    message.AddError(2, "in_params_table not defined properly");
                    recalculateParameters = true;
                }
                firstGPMessage = gpMessages.GetMessage(2);
                if ( firstGPMessage.IsError()) 
                {
                    message.AddError(2, "in_disvars_table not defined properly");
                    recalculateParameters = true;
                }
                // Stops before any table is opened or any file is touched when a table is still
                // invalid after the refill.
                if (recalculateParameters)
                    return;

                // all the parameters are now stored in either xml or param table on .ahd     
                ITable inTable, inTable1, inTable2;
                IGPValue inGpValue, inGpValue1, inGpValue2;

                // Each call opens the table in the parameter at the given position and also
                // returns its GP value, which is later tied to that table's layer definition
                // through htGPValues.
                inTable = GPUtils.GetParamTableAndGPValue(paramvalues, 0, out inGpValue);
                inTable1 = GPUtils.GetParamTableAndGPValue(paramvalues, 1, out inGpValue1);
                inTable2 = GPUtils.GetParamTableAndGPValue(paramvalues, 2, out inGpValue2);

                IGPParameter paramVar;

                paramVar = (IGPParameter) paramvalues.get_Element(3);
                gpValue = m_GPUtilities.UnpackGPValue(paramVar);
                // Path of the output file. Any existing file at this path is deleted later, once
                // the layers have resolved.
                string outputName = gpValue.GetAsText();

                paramVar = (IGPParameter) paramvalues.get_Element(4);
                // Comments come from the optional value table parameter and are read in its text
                // form, so they may be empty.
                string comments = paramVar.Value.GetAsText();

                #region construct Ap XML layers

                // store them in Ap XML
                System.Collections.Hashtable htGPValues = new System.Collections.Hashtable();
                // The layers built below list the fields each table must or may have. htGPValues
                // maps each layer tag to its table's GP value so the lookup can match them.
                ApLayers apLayers = new ApLayersClass();
                ApFields apFields;
                ApField apField;
                // Shared as an in/out string by every GetApField and Add call below.
                string errString ="";

                // Each layer lists the fields the export needs. Fields marked apFMERequired must exist in
                // the table, while apFMEOptional fields are looked up only if they are present.
                apLayer = new ApLayerClass();
                apLayer.TagName = "HFB6";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                apField = GWConfig.GWConfig.GetApField("IJK1", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add( ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("IJK2", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add( ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("HYDCHR", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add( ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("FACTOR", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add (ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("SOURCEID", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add (ref apField, ref errString);

                // Before each layer is added, errString is overwritten with that layer's tag,
                // replacing whatever the field calls left in it.
                errString = apLayer.TagName;
                apLayers.Add( ref apLayer, ref errString );

                // Tags are the keys, so each tag must be distinct across the three layers, because
                // Hashtable.Add throws on a duplicate key.
                htGPValues.Add(apLayer.TagName, inGpValue );

                //-------------------------------------------------------
                apLayer = new ApLayerClass();
                apLayer.TagName = "PARAMS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                apField = GWConfig.GWConfig.GetApField("PARAMID", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add (ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("PARNAM", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add (ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("PARTYPE", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add (ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("TABLECODE", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add (ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("FIELDCODE", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add (ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("PARVAL", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add (ref apField, ref errString);
                // KEYVAL is marked optional in this layer, yet Execute still stops after
                // GetParamsFieldIdx if its index is -1, so the export needs the field in the
                // table.
                apField = GWConfig.GWConfig.GetApField("KEYVAL", ApFieldMustExist.apFMEOptional, ref errString );
                apFields.Add (ref apField, ref errString);

                //optional fields
                apField = GWConfig.GWConfig.GetApField("B", ApFieldMustExist.apFMEOptional, ref errString);
                apFields.Add(ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("BL", ApFieldMustExist.apFMEOptional, ref errString);
                apFields.Add(ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("BU", ApFieldMustExist.apFMEOptional, ref errString);
                apFields.Add(ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("BSCAL", ApFieldMustExist.apFMEOptional, ref errString);
                apFields.Add(ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("LN", ApFieldMustExist.apFMEOptional, ref errString);
                apFields.Add(ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("ISENS", ApFieldMustExist.apFMEOptional, ref errString);
                apFields.Add(ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("LOGINTERP", ApFieldMustExist.apFMEOptional, ref errString);
                apFields.Add(ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("LOGMINVAL", ApFieldMustExist.apFMEOptional, ref errString);
                apFields.Add(ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("TIED", ApFieldMustExist.apFMEOptional, ref errString);
                apFields.Add(ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("SOURCE", ApFieldMustExist.apFMEOptional, ref errString);
                apFields.Add(ref apField, ref errString);

                errString = apLayer.TagName;
                apLayers.Add( ref apLayer, ref errString );

                htGPValues.Add(apLayer.TagName, inGpValue1 );
                //-------------------------------------------------------
                apLayer = new ApLayerClass();
                apLayer.TagName = "DISVARS";
                apLayer.ForInput = true;
                apFields = apLayer.Fields;
                // NLAY, NROW and NCOL supply the grid size passed to the export; the unit and time
                // fields are only listed as optional.
                apField = GWConfig.GWConfig.GetApField("NLAY", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add (ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("NROW", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add (ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("NCOL", ApFieldMustExist.apFMERequired, ref errString );
                apFields.Add (ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("ITMUNI", ApFieldMustExist.apFMEOptional, ref errString );
                apFields.Add (ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("LENUNI", ApFieldMustExist.apFMEOptional, ref errString );
                apFields.Add (ref apField, ref errString);
                apField = GWConfig.GWConfig.GetApField("REFTIME", ApFieldMustExist.apFMEOptional, ref errString );
                apFields.Add (ref apField, ref errString);

                errString = apLayer.TagName;
                apLayers.Add( ref apLayer, ref errString );

                htGPValues.Add(apLayer.TagName, inGpValue2 );
                #endregion

                string xmlTable = "";
                // Resolves every layer against the document and its matching GP value. Problem
                // text comes back in xmlTable, and any non-empty text stops the tool before the
                // output file is deleted or written.
                ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, htGPValues, ref xmlTable);
                if(xmlTable.Length > 0 )
                {
                    message.AddError(2, xmlTable);
                    return;
                }

                // Reached only after all three layers resolve, so bad input never removes an
                // existing output; a false return from the helper ends the tool here.
                if (!ExportUtils.DeleteExistingTextFile(envMgr, outputName, message))
                    return;

                // get DISVars variables 
                int idxNCOL, idxNROW, idxNLAY;
                // Field indexes are looked up in the DISVars table by layer definition, and -1
                // marks a field that could not be found.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsFieldIdx( apLayers, inTable2, out idxNLAY, out idxNROW, out idxNCOL );
                if ( idxNCOL == -1 || idxNROW == -1 || idxNLAY == -1 )
                {
                    message.AddError( 2, "Could not find DISVars table fields.");
                    return;
                }
                int numColumns = -1, numRows = -1, numLayers = -1;
                // Reads the layer, row and column counts from the DISVars table; a false return
                // means they could not be read.
                if( ! ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetDISVarsValues(inTable2, idxNLAY, idxNROW, idxNCOL, out numLayers, out numRows, out numColumns ) )
                {
                    message.AddError( 2, "Could not read DISVars table.");
                    return;
                }
       
                // get HFB Tables/fields
                int idxIJK1,idxIJK2,idxHydchr, idxFactor, idxHfbSourceId;
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetHFB6FieldIdx( apLayers, inTable, out idxIJK1, out idxIJK2, out idxHydchr, out idxFactor, out idxHfbSourceId);
                // Only IJK1, IJK2, HYDCHR and FACTOR have to be found; idxHfbSourceId is passed to
                // the export whatever value it has.
                if ( idxIJK1 == -1 || idxIJK2 == -1 || idxHydchr == -1 || idxFactor == -1 )
                {
                    message.AddError( 2, "Could not find HFB6 table fields.");
                    return;
                }

                // get PARAM table fields
                int idxPARAMID, idxPARNAM, idxPARTYPE, idxTABLECODE, idxFIELDCODE, idxPARVAL, idxKEYVAL, idxB, idxBL, idxBU, idxBSCAL, idxLN, idxISENS, idxLOGINTERP, idxLOGMINVAL, idxTIED, idxSOURCE;
                // Fills indexes for every PARAMS field, but only PARAMID, PARNAM, PARTYPE, PARVAL
                // and KEYVAL are checked and passed on. In this argument list idxB comes before
                // idxKEYVAL, unlike the declaration order.
                ArcHydroGW.ModflowAnalyst.GPtoolkit.Features.SharedFeatures.GetParamsFieldIdx( apLayers, inTable1, out idxPARAMID, out idxPARNAM, out idxPARTYPE, out idxTABLECODE, out idxFIELDCODE, out idxPARVAL, out idxB, out idxKEYVAL, out idxBL, out idxBU, out idxBSCAL, out idxLN, out idxISENS, out idxLOGINTERP, out idxLOGMINVAL, out idxTIED, out idxSOURCE );
                // check PARAMS that HFB6 requires

                if (idxPARAMID == -1 || idxPARNAM== -1 || idxPARTYPE== -1 || idxPARVAL== -1 || idxKEYVAL== -1)
                {
                    message.AddError( 2, "Could not find Params table fields.");
                    return;
                }

                // Rows map to numi, columns to numj and layers to numk. The HFB6 and PARAMS tables
                // go in as objects with their column indexes, together with message and
                // trackcancel.
                if(! fnExportPackgeHFB6( outputName,
                                        comments,
                                        numRows, 
                                        numColumns,
                                        numLayers, 
                                        inTable,
                                        idxIJK1, idxIJK2,
                                        idxHydchr, idxFactor, idxHfbSourceId,
                                        inTable1, 
                                        idxPARAMID, idxPARNAM, idxPARTYPE, idxPARVAL, idxKEYVAL,
                                        message,
                                        trackcancel) 
                  )
                {
                    message.AddError( 2, "Could not write HFB6 file.");
                    return;
                }


                
                // Saving the configuration node to the document runs only after a successful
                // write; every earlier return skips it.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);
            }
            catch (Exception ex)
            {
                // Any exception from the lookups, layer building or export is turned into a tool
                // error instead of leaving Execute.
                message.AddError(2, ex.Message);
            }
		}

		public IName FullName
		{
            get
            {
                // The function name is looked up through the factory under the same string that
                // Name returns, so the two must stay in step.
                IGPFunctionFactory functionFactory = new AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName("ExportPackageHFB");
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
			// The tool always reports itself as licensed.
			return true;
		}

		public string MetadataFile
		{
            get { return m_metadatafile; }
		}

		public string Name
		{
            get { return "ExportPackageHFB"; }
		}

		/// <summary>
		/// Each read reloads the document and rebuilds all five parameters. It returns null when
		/// any of the three layers is missing from the document or anything throws; Validate keeps
		/// the first result in m_Parameters.
		/// </summary>
		public IArray ParameterInfo
		{
			get
			{
                try
                {
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    // A missing or empty document value falls back to the GWConfig default path,
                    // and a missing project name becomes an empty string.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";

                    //load ahd xml
                    m_apProgMgr = new ApProgWorkMgrClass();
                    // A new manager is created on every call, replacing any document that was
                    // loaded before.
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    //Create the parameters
                    IArray paramArray = new ArrayClass();
                    IGPParameterEdit paramEdit;
                    string errString = "";
                    //=====================================================================================
                    // HFB6 Input
                    //=====================================================================================
                    ApLayer apLayer = ApConfigGP.GetApLayer( ref m_apProgMgr, m_configNodeName, m_ahProjName, "HFB6", ref errString);
                    // Without the layer no parameter can be built, so the whole list is abandoned
                    // rather than returned with entries missing.
                    if (apLayer == null)
                        return null;
                    // The order in which parameters are added here fixes the positions Execute and
                    // Validate read: 0 HFB6, 1 PARAMS, 2 DISVARS, 3 output file, 4 comments.
                    paramEdit = ApConfigGP.GetGPParameterFromApLayer("", apLayer, 
                        "in_hfb6_table", 
                        esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    paramEdit.DisplayName = "Input HFB6 Table";
                    paramEdit.Category = "List-Based Stress Packages";
                    paramArray.Add(paramEdit);

                    //=====================================================================================
                    // PARAMS Input
                    //=====================================================================================
                    apLayer = ApConfigGP.GetApLayer( ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref errString);
                    if (apLayer == null)
                        return null;
                    paramEdit = ApConfigGP.GetGPParameterFromApLayer("", apLayer, 
                        "in_params_table", 
                        esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    paramEdit.DisplayName = "Input Params Table";
                    paramEdit.Category = "Parameters";
                    paramArray.Add(paramEdit);

                    //=====================================================================================
                    // DISVars Input
                    //=====================================================================================
                    apLayer = ApConfigGP.GetApLayer( ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref errString);
                    if (apLayer == null)
                        return null;
                    paramEdit = ApConfigGP.GetGPParameterFromApLayer("", apLayer, 
                        "in_disvars_table", 
                        esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired);
                    paramEdit.DisplayName = "Input DISVars Table";
                    paramEdit.Category = "Discretization (DIS)";
                    paramArray.Add(paramEdit);

                    //=====================================================================================
                    // Output File 
                    //=====================================================================================
                    paramEdit = new GPParameterClass();
                    // A file parameter with an empty file value; Execute reads its text as the
                    // output path.
                    paramEdit.DataType = new DEFileTypeClass();
                    paramEdit.Value = new DEFileClass();
                    paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                    paramEdit.DisplayName = "Output HFB6 Package file";
                    paramEdit.Name ="out_hfb6_file";
                    paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    paramArray.Add(paramEdit);

                    //=====================================================================================
                    // Comments
                    //=====================================================================================
                    IGPValueTableType tableType = new GPValueTableTypeClass();
                    IGPValueTable tableValue = new GPValueTableClass();
                    IGPDataType stringType = new GPStringTypeClass();
                    // A one-column value table of strings with display width 100 and no domain,
                    // which lets the user enter several comment lines.
                    tableType.AddDataType(stringType, "Comments", 100, null);
                    tableValue.AddDataType(stringType);

                    paramEdit = new GPParameterClass();
                    paramEdit.DataType = (IGPDataType)tableType;
                    paramEdit.Value = (IGPValue)tableValue;
                    paramEdit.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    paramEdit.DisplayName = "Comments";
                    paramEdit.Name = "comments";
                    paramEdit.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    paramEdit.Category = "Comments";
                    paramArray.Add(paramEdit);

                    //=====================================================================================
                    return paramArray;
                }
                catch (Exception ex)
                {
                    // Any failure yields null instead of a partly built list.
                    return null;
                }
			}
		}

		/// <summary>
		/// Called by the framework while the tool is edited. It loads the parameter list once,
		/// refills any failing table from the document as Execute does, and validates again so the
		/// returned messages reflect the filled values; it returns null on an exception.
		/// </summary>
		public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
		{
            try
            {
                // The lazy load also loads the document, which the refill steps below need through
                // m_apProgMgr.
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;

                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                bool recalculateParameters = false;
                //Message #1 is the first parameter 
                IGPMessage firstGPMessage = gpMessages.GetMessage(0);
                // derive from XML
                if (firstGPMessage.IsError())
                {
                    IGPParameter outParameter = (IGPParameter)paramvalues.get_Element(0);
                    IGPValue gpValue = m_GPUtilities.UnpackGPValue(outParameter);

                    // get value from XML
                    string display_name = "";
                    ApLayer apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "HFB6", ref display_name);
                    IGPValue outputGPValue = ApConfigGP.GPValueFromApLayer(display_name, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outputGPValue, outParameter);
                    recalculateParameters = true;

                }

                //Message #2 is the second parameter 
                firstGPMessage = gpMessages.GetMessage(1);
                // derive from XML
                if (firstGPMessage.IsError())
                {
                    IGPParameter outParameter = (IGPParameter)paramvalues.get_Element(1);
                    IGPValue gpValue = m_GPUtilities.UnpackGPValue(outParameter);

                    // get value from XML
                    string display_name = "";
                    ApLayer apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "PARAMS", ref display_name);
                    IGPValue outputGPValue = ApConfigGP.GPValueFromApLayer(display_name, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outputGPValue, outParameter);
                    recalculateParameters = true;
                }

                //Message #3 is the third parameter 
                firstGPMessage = gpMessages.GetMessage(2);
                // derive from XML
                if (firstGPMessage.IsError())
                {
                    IGPParameter outParameter = (IGPParameter)paramvalues.get_Element(2);
                    IGPValue gpValue = m_GPUtilities.UnpackGPValue(outParameter);

                    // get value from XML
                    string display_name = "";
                    ApLayer apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref display_name);
                    IGPValue outputGPValue = ApConfigGP.GPValueFromApLayer(display_name, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(outputGPValue, outParameter);
                    recalculateParameters = true;
                }

                // The returned messages come from the second pass whenever a refill happened, so
                // errors cleared by the document values are not shown.
                if (recalculateParameters)
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                return gpMessages;
            }
            catch (Exception ex)
            {
                return null;
            }
        }


	}
}
