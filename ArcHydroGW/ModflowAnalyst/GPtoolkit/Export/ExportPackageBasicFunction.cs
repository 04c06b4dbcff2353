using System;
using System.Collections;

using System.Runtime.InteropServices;

using ESRI.APWR.ArcHydroGPTools; // ApConfigGP - functions for working with various Arc Hydro configuration related GP functions

// Arc Hydro framework objects
using ApFramework9;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;

// ESRI Namespaces
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;

using ArcHydroGW.GPFactory;

using ArcHydroGW.Utilities;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Export
{
	/// <summary>
	/// Summary description for ExportPackageBasicFunction.
	/// </summary>
	[Guid("d116a6d0-6adb-419e-be80-cb98646deb52")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.ExportPackageBasicFunction")]
	public class ExportPackageBasicFunction : IGPFunction
	{
		#region Custom dll import

		static Boolean fnExportBasic(
			[MarshalAs(UnmanagedType.IUnknown)]object a_BasicTable	, 
			[MarshalAs(UnmanagedType.IUnknown)]object a_BasicArrayMultTable ,
			String szFilename ,
			String szHeading1 ,
			String szHeading2 ,
			String szComments ,
			String szOptions ,
			Int32 numi ,
			Int32 numj ,
			Int32 numk ,
			Int32 idx_bas_IJK ,
			Int32 idx_bas_IBOUND , 
			Int32 idx_bas_STRT ,
			Int32 idx_bam_AM_IBOUND , 
			Int32 idx_bam_AM_STRT , 
			Int32 idx_bam_Layer ,
			Double dHNOFLO ,
			[MarshalAs(UnmanagedType.IUnknown)]object a_TrackCancel ,
			[MarshalAs(UnmanagedType.IUnknown)]object a_Message ) =>
		    AHGW_Worker.Worker.fnExportBasic(a_BasicTable, a_BasicArrayMultTable, szFilename, szHeading1, szHeading2, szComments, szOptions, numi, numj, numk, idx_bas_IJK, idx_bas_IBOUND, idx_bas_STRT, idx_bam_AM_IBOUND, idx_bam_AM_STRT, idx_bam_Layer, dHNOFLO, a_TrackCancel, a_Message);
		#endregion

		#region member variables

		// Metadata file name
		private String m_metadatafile = "ExportPackageBasic.xml";

		// Set the helpcontextid to the value for this function's entry in the .chm file.
		private int m_HelpContextID = 7350002;
		private String m_szHelpFile = "ArcHydroGW.chm";

		// member variables
		private IArray m_Parameters = null;
		private IGPUtilities m_GPUtilities;
		private Geoprocessor m_gp = null;

		// support functions for Arc Hydro configuration

		private String m_ahdName = "";
		private String m_ahProjName = "";
		private ApProgWorkMgr m_apProgMgr = null;
		private String m_configNodeName = "";

		#endregion

		// Constructor should always be provided with no parameters
		public ExportPackageBasicFunction()
		{
			m_GPUtilities = new GPUtilitiesClass();
			m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
		}

		#region IGPFunction implementation

		public UID DialogCLSID
		{
			get { return null; }
		}

		public string DisplayName
		{
			get{return "Export Package Basic";}
		}
      
		// Implementation of the execute function that should contain the main GP functionality.
		public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
		{
			try
			{
				// update run-time parameter information
				// this may be required on certain parameters
				IGPMessages messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
				bool bUpdateParameterValues = false;
				if(messages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
					bUpdateParameterValues = true;

				IGPParameter gpParameter;
				IGPValue gpValue;
				ApFramework9.ApLayer apLayer;
				IGPValue apGPValue;

				String pGPValueName = "";

				// A table parameter that fails validation is replaced by the table named in the
				// project configuration for the matching tag, so a tool run with empty inputs can
				// still pick up the configured tables.
				IGPMessage pGPmsg = messages.GetMessage(0);
				if(pGPmsg.IsError())
				{
					gpParameter = (IGPParameter)paramvalues.get_Element(0);
					gpValue = m_GPUtilities.UnpackGPValue(gpParameter);
               
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"BASVARS",ref pGPValueName);
					apGPValue = ApConfigGP.GPValueFromApLayer(pGPValueName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(apGPValue,gpParameter);
					bUpdateParameterValues = true;
				}

				pGPmsg = messages.GetMessage(1);
				if(pGPmsg.IsError())
				{
					gpParameter = (IGPParameter)paramvalues.get_Element(1);
					gpValue = m_GPUtilities.UnpackGPValue(gpParameter);
               
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"BASIC",ref pGPValueName);
					apGPValue = ApConfigGP.GPValueFromApLayer(pGPValueName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(apGPValue,gpParameter);
					bUpdateParameterValues = true;
				}

				pGPmsg = messages.GetMessage(2);
				if(pGPmsg.IsError())
				{
					gpParameter = (IGPParameter)paramvalues.get_Element(2);
					gpValue = m_GPUtilities.UnpackGPValue(gpParameter);
               
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"BASICARRAYMULT",ref pGPValueName);
					apGPValue = ApConfigGP.GPValueFromApLayer(pGPValueName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(apGPValue,gpParameter);
					bUpdateParameterValues = true;
				}
				pGPmsg = messages.GetMessage(3);
				if(pGPmsg.IsError())
				{
					gpParameter = (IGPParameter)paramvalues.get_Element(3);
					gpValue = m_GPUtilities.UnpackGPValue(gpParameter);
               
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"DISVARS",ref pGPValueName);
					apGPValue = ApConfigGP.GPValueFromApLayer(pGPValueName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(apGPValue,gpParameter);
					bUpdateParameterValues = true;
				}
				
				// Validation is repeated only when a parameter was repacked, so the error checks
				// below see the substituted values.
				if(bUpdateParameterValues)
					messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

				////////////////////////////////////////////////////////////////////
				// check required parameters
				bool bError = false;

				pGPmsg = messages.GetMessage(0);
				if(pGPmsg.IsError())
				{
					message.AddError(2,"in_basvars_table not defined properly");
					bError = true;
				}
				
				pGPmsg = messages.GetMessage(1);
				if(pGPmsg.IsError())
				{
					message.AddError(2,"in_basic_table not defined properly");
					bError = true;
				}
				
				pGPmsg = messages.GetMessage(2);
				if(pGPmsg.IsError())
				{
					message.AddError(2,"in_basicarraymult_table not defined properly");
					bError = true;
				}
				
				pGPmsg = messages.GetMessage(3);
				if(pGPmsg.IsError())
				{
					message.AddError(2,"in_disvars_table not defined properly");
					bError = true;
				}

				// Every table error is reported before returning, so the user sees all missing
				// inputs at once.
				if(bError)
					return;

				/////////////////////////////////////////////////////////////////////////////////
				// get required variables
				IGPValue basvars_gpvalue;
				IGPValue basic_gpvalue;
				IGPValue basicarraymult_gpvalue;
				IGPValue disvars_gpvalue;

				ITable pBasVars_Table						= ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues,0,out basvars_gpvalue);
				ITable pBasic_Table							= ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues,1,out basic_gpvalue);
				ITable pBasicArrayMult_Table				= ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues,2,out basicarraymult_gpvalue);
				ITable pDISVars_Table						= ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues,3,out disvars_gpvalue);

				gpParameter = (IGPParameter)paramvalues.get_Element(4);
				gpValue		= m_GPUtilities.UnpackGPValue(gpParameter);
				String filename = gpValue.GetAsText();

				// get the comments

				gpParameter = (IGPParameter)paramvalues.get_Element(5);
				// The comments value table is read as one text value and handed unchanged to the
				// native writer.
				String comments = gpParameter.Value.GetAsText();

				/////////////////////////////////////////////////////////////////////////
				// get the field name from the mapping
				Hashtable hash = new Hashtable();		// this hash table structure contains
				// hash(string,IGPValue)

				// use ApLayers to define expected table fields and pass that information
				// to the mapping function
				ApFramework9.ApLayers apls = new ApFramework9.ApLayersClass();
				ApFramework9.ApFields apfs;
				ApFramework9.ApField apf;

				String s = "";

				apLayer = new ApFramework9.ApLayerClass();
				apLayer.TagName = "BASVARS";
				apLayer.ForInput = true;

				apfs = apLayer.Fields;

				s = "OPTIONS";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				// MustExist 1 marks a field that the mapping must find; 3 marks one it may leave
				// unmapped.
				apf.MustExist = 1;	// must exist
				apfs.Add(ref apf,ref s);
				
				s = "HNOFLO";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 1;	// must exist
				apfs.Add(ref apf,ref s);

				s = "HEADNG1";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				// The headings are optional, so their indices are not checked after lookup below.
				apf.MustExist = 3;	// not needed
				apfs.Add(ref apf,ref s);

				s = "HEADNG2";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 3;	// not needed
				apfs.Add(ref apf,ref s);

				// add to layer collection
				s = apLayer.TagName;
				apls.Add(ref apLayer,ref s);

				// add GPValue to hash table
				// will retrieve based on TagName first
				hash.Add(apLayer.TagName,basvars_gpvalue);	

				// BASIC

				apLayer = new ApFramework9.ApLayerClass();
				apLayer.TagName = "BASIC";
				apLayer.ForInput = true;

				apfs = apLayer.Fields;

				s = "IJK";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 1;	// must exist
				apfs.Add(ref apf,ref s);

				s = "IBOUND";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 1;	// must exist
				apfs.Add(ref apf,ref s);

				s = "STRT";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 1;	// must exist
				apfs.Add(ref apf,ref s);

				// add to layer collection
				s = apLayer.TagName;
				apls.Add(ref apLayer,ref s);

				// add GPValue to hash table
				// will retrieve based on TagName first
				hash.Add(apLayer.TagName,basic_gpvalue);	

				// BASICARRAYMULT

				apLayer = new ApFramework9.ApLayerClass();
				apLayer.TagName = "BASICARRAYMULT";
				apLayer.ForInput = true;

				apfs = apLayer.Fields;

				s = "LAYER";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 3;	// do not must exist
				apfs.Add(ref apf,ref s);

				s = "AM_IBOUND";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 1;	// must exist
				apfs.Add(ref apf,ref s);

				s = "AM_STRT";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 1;	 // must exist
				apfs.Add(ref apf,ref s);

				// add to layer collection
				s = apLayer.TagName;
				apls.Add(ref apLayer,ref s);

				// add GPValue to hash table
				// will retrieve based on TagName first
				hash.Add(apLayer.TagName,basicarraymult_gpvalue);	

				// DISVARS

				apLayer = new ApFramework9.ApLayerClass();
				apLayer.TagName = "DISVARS";
				apLayer.ForInput = true;

				apfs = apLayer.Fields;

				s = "NLAY";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 1;	// must exist
				apfs.Add(ref apf,ref s);

				s = "NROW";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 1;	// must exist
				apfs.Add(ref apf,ref s);

				s = "NCOL";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 1;	// must exist
				apfs.Add(ref apf,ref s);

				s = "ITMUNI";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 3;	// may exist
				apfs.Add(ref apf,ref s);

				s = "LENUNI";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 3;	 // may exist
				apfs.Add(ref apf,ref s);

				s = "REFTIME";
				apf = new ApFramework9.ApFieldClass();
				apf.TagName = s;
				apf.MustExist = 3;	// may exist
				apfs.Add(ref apf,ref s);

				/////////////////////////////////////////////////////////////////
				// add to layer collection
				s = apLayer.TagName;
				apls.Add(ref apLayer,ref s);

				// add GPValue to hash table
				// will retrieve based on TagName first
				hash.Add(apLayer.TagName,disvars_gpvalue);	

				////////////////////////////////////////////////////////////////////
				// based on ApLayer definitions and hash of GPValues
				// determine the mapping from table fields to ApField TagName
				String pError = "";
				// Resolves, for every ApLayer, which table field carries each ApField TagName; any
				// failure comes back as text in pError rather than an exception.
				ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr,m_configNodeName,m_ahProjName,apls,hash,ref pError);
				if(pError.Length > 0)
				{
					message.AddError(2,pError);
					return;
				}

				/////////////////////////////////////////////////////////////////////
				// ready to make calls to the function support library
				//	
				if(!ExportUtils.DeleteExistingTextFile(envMgr,filename,message))
					return;

				/////////////////////////////////////////////
				// interrogate the tables to determine mapping from
				// table field to ApField information
				int idx_bas_options,idx_bas_HNOFLO,idx_bas_Heading1,idx_bas_Heading2;
				SharedFeatures.GetBASVarsFieldIdx(apls,pBasVars_Table,out idx_bas_options,out idx_bas_HNOFLO,out idx_bas_Heading1,out idx_bas_Heading2);
				// Only OPTIONS and HNOFLO are required here; the heading indices may be -1.
				if(idx_bas_options == -1 || idx_bas_HNOFLO == -1)
				{
					message.AddError(2,"Could not find BASVars table fields.");
					return;
				}

				/////////////////////////////////////////////
				// interrogate the tables to determine mapping from
				// table field to ApField information
				int idx_bas_IJK,idx_bas_IBOUND,idx_bas_STRT;
				SharedFeatures.GetBasicFieldIdx(apls,pBasic_Table,out idx_bas_IJK,out idx_bas_IBOUND,out idx_bas_STRT);
				if(idx_bas_IJK == -1 || idx_bas_IBOUND == -1 || idx_bas_STRT == -1)
				{
					message.AddError(2,"Could not find Basic table fields");
					return;
				}
				/////////////////////////////////////////////
				// interrogate the tables to determine mapping from
				// table field to ApField information
				int idx_bam_LAYER	,idx_bam_AM_IBOUND,idx_bam_AM_STRT;
				SharedFeatures.GetBasicArrayMultFieldIdx(apls,pBasicArrayMult_Table,out idx_bam_LAYER	,out idx_bam_AM_IBOUND,out idx_bam_AM_STRT);
				// LAYER is checked here as well, even though it was declared with MustExist 3
				// above.
				if(idx_bam_LAYER	== -1|| idx_bam_AM_IBOUND == -1|| idx_bam_AM_STRT == -1)
				{
					message.AddError(2,"Could not find BasicArrayMult table fields");
					return;
				}

				/////////////////////////////////////////////
				// interrogate the tables to determine mapping from
				// table field to ApField information
				int idx_dis_NLAY,idx_dis_NROW,idx_dis_NCOL;
				SharedFeatures.GetDISVarsFieldIdx(apls,pDISVars_Table,out idx_dis_NLAY,out idx_dis_NROW,out idx_dis_NCOL);
				if(idx_dis_NLAY == -1 || idx_dis_NROW == -1 || idx_dis_NCOL == -1)
				{
					message.AddError(2,"Could not find DIS table fields.");
					return;
				}

				/////////////////////////////////////////////
				// query the DISVars table to define nlay,nrow,ncol
				
				int numrow = -1;
				int numcol = -1;
				int numlay = -1;

				// The grid size comes from the DISVars table, not from the Basic table; the native
				// writer uses these counts to size its arrays.
				if(!SharedFeatures.GetDISVarsValues(pDISVars_Table,idx_dis_NLAY,idx_dis_NROW,idx_dis_NCOL,out numlay,out numrow,out numcol))
				{
					message.AddError(2,"Could not read DISVars table.");
					return;
				}

				// values stored in BASVars table
				String heading1 = "";
				String heading2 = "";
				String options = "";

				// query BASVars table - heading and OPTIONS fields
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(pBasVars_Table,idx_bas_Heading1,ref heading1);
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(pBasVars_Table,idx_bas_Heading2,ref heading2);
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(pBasVars_Table,idx_bas_options,ref options);

				// HNOFLO keeps 0.0 when no value is read, because a Double cannot hold null.
				Double HNOFLO = 0.0;	// cannot return a null Double
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(pBasVars_Table,idx_bas_HNOFLO,ref HNOFLO);

				// SUBROUTINE SubExportBasic
				if(!fnExportBasic(
						 pBasic_Table												//a_BasicTable
						,pBasicArrayMult_Table										//a_BasicArrayMultTable ,
						,filename													//szFilename ,
						,heading1													//szHeading1 ,
						,heading2													//szHeading2 ,
						,comments													//szComments ,
						,options													//szOptions ,
						,numrow														//numi ,
						,numcol														//numj ,
						,numlay 													//numk ,
						,idx_bas_IJK 												//idx_bas_IJK ,
						,idx_bas_IBOUND 											//idx_bas_IBOUND , 
						,idx_bas_STRT												//idx_bas_STRT ,
						,idx_bam_AM_IBOUND											//idx_bam_AM_IBOUND , 
						,idx_bam_AM_STRT											//idx_bam_AM_STRT , 
						,idx_bam_LAYER												//idx_bam_Layer ,
						,HNOFLO														//dHNOFLO ,
						,trackcancel												//a_TrackCancel ,
						,message)													//a_Message )
						)
				{
					// The native writer returns false on failure or cancellation through
					// trackcancel; it may already have added its own messages.
					message.AddError(2,"Could not write Basic file.");
					return;
				}

				// update the XML document
				m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName,ref m_configNodeName);
                    
			}
			catch(Exception err)
			{
				// Any managed exception becomes a tool error instead of escaping to the
				// geoprocessing framework.
				message.AddError(2,err.Message);
			}
			return;
		}

		//This method returns the GPFunctionName COM object that defines the Toolbox and Toolset.
		// Remember that the Name of the function must equal the class name of the GP function.
		public IName FullName
		{
			get 
			{
				IGPFunctionFactory functionFactory = new AHFunctionFactory();   
				// The function name given to the factory must equal Name so the toolbox entry
				// resolves to this class.
				return (IName)functionFactory.GetFunctionName("ExportPackageBasic");
			}
		}

		// This method is used to set the output type (e.g. Featureclass or raster) made available
		// when this GP function is chained to another GP function
		public object GetRenderer(ESRI.ArcGIS.Geoprocessing.IGPParameter pParam)
		{
			return null;
		}

		// HelpContext
		public int HelpContext
		{
			get
			{
				return m_HelpContextID;
			}
		}

		// HelpFile
		public string HelpFile
		{
			get
			{
				return m_szHelpFile;
			}
		}

		// IsLicensed

		public bool IsLicensed()
		{
			return true;
		}

		// This method returns the metadata file name associated with this GP function.
		public string MetadataFile
		{
			get	{return m_metadatafile;}
		}
      
		//This method returns the name of the GP function. This name must match the
		//	   Function Name specified on the _com.esri.esrigp.function file.
		public string Name
		{
			get{return "ExportPackageBasic";}
		}
      
		// This method returns the array of parameter (IGPParameter) objects.
		public IArray ParameterInfo
		{
			get
			{
				try
				{

					// read the Arc Hydro document and project name from the environment
					m_ahdName		= (String)m_gp.GetEnvironmentValue("ahgwdocument");
					m_ahProjName	= (String)m_gp.GetEnvironmentValue("ahgwprojectname");

					// if there is no Arc Hydro document, then use default
					if(m_ahdName == null || m_ahdName.Length == 0)
					{
						m_ahdName = GWConfig.GWConfig.GWXMlFile();
					}

					if(m_ahProjName == null || m_ahProjName.Length == 0)
						m_ahProjName = "";

					// A new manager is created on every read of ParameterInfo, replacing the one
					// used by Validate and Execute.
					m_apProgMgr = new ApProgWorkMgr();
					// The returned node name identifies the configuration section used by every
					// later ApConfigGP call.
					m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

					IArray gpParamArray = new ArrayClass();

					////////////////////////////////////////////////
					// define the input tables
					IGPParameterEdit pInputParameter ;

					String pGPValueName = "";
					ApFramework9.ApLayer apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"BASVARS",ref pGPValueName);
					// If any configured layer is missing, the whole parameter list is null and the
					// tool has no parameters.
					if(apLayer == null)
						return null;
					
					// Each table parameter is built from its configured layer, so its default
					// value is the configured table.
					pInputParameter = ApConfigGP.GetGPParameterFromApLayer("",apLayer,"in_basvars_table",esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
					pInputParameter.DisplayName = "Input BASVars Table";
					pInputParameter.Category = "Basic Package (BAS6)";
					gpParamArray.Add(pInputParameter);

					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"BASIC",ref pGPValueName);
					if(apLayer == null)
						return null;
					
					pInputParameter = ApConfigGP.GetGPParameterFromApLayer("",apLayer,"in_basic_table",esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
					pInputParameter.DisplayName = "Input Basic Table";
					pInputParameter.Category = "Basic Package (BAS6)";
					gpParamArray.Add(pInputParameter);

					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"BASICARRAYMULT",ref pGPValueName);
					if(apLayer == null)
						return null;
					
					pInputParameter = ApConfigGP.GetGPParameterFromApLayer("",apLayer,"in_basicarraymult_table",esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
					pInputParameter.DisplayName = "Input BasicArrayMult Table";
					pInputParameter.Category = "Basic Package (BAS6)";
					gpParamArray.Add(pInputParameter);

					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"DISVARS",ref pGPValueName);
					if(apLayer == null)
						return null;
					
					pInputParameter = ApConfigGP.GetGPParameterFromApLayer("",apLayer,"in_disvars_table",esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
					pInputParameter.DisplayName = "Input DISVars Table";
					pInputParameter.Category = "Discretization (DIS)";
					gpParamArray.Add(pInputParameter);

					// define the output file
					IGPParameterEdit pOutputParameter;

					// The output parameter is a file; its text value becomes the path passed to
					// the native writer.
					pOutputParameter = new GPParameterClass();
					pOutputParameter.DataType = new DEFileTypeClass();
					pOutputParameter.Value = new DEFileClass();
					pOutputParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
					pOutputParameter.DisplayName = "Basic Package File";
					pOutputParameter.Name = "out_basicpackage_file";
					pOutputParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
					gpParamArray.Add(pOutputParameter);

					// define comments

					IGPValueTableType pVTT = new GPValueTableTypeClass();
					IGPValueTable pVT = new GPValueTableClass();

					IGPDataType dt_string = new GPStringTypeClass();
					// A single string column named Comments, width 100; the parameter is optional,
					// so the value table may be empty.
					pVTT.AddDataType(dt_string,"Comments",100,null);
					pVT.AddDataType(dt_string);

					pOutputParameter = new GPParameterClass();
					pOutputParameter.DataType = (IGPDataType)pVTT;
					pOutputParameter.Value = (IGPValue)pVT;
					pOutputParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
					pOutputParameter.DisplayName = "Comments";
					pOutputParameter.Name = "comments";
					pOutputParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
					pOutputParameter.Category = "Comments";
					gpParamArray.Add(pOutputParameter);

					return gpParamArray;
				}
				catch(Exception)
				{
					// Any failure while reading the configuration yields a null parameter list.
					return null;
				}
			}
		}

		// This method is where you should perform validation of user inputs.  Validation is performed when
		// the user changes values in the GP Dialog rerefenced by DialogCLSID.  This method
		// allows you to check values for validity and to change parameter status and/or values.
		// The values in the input parameters are not copied to the function's member variable
		// array of parameters yet, so any changes are not kept in memory.
		public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
		{	
			try
			{
				// The parameter definitions are built once and reused across later validations.
				if(m_Parameters == null)
					m_Parameters = this.ParameterInfo;

				// update run-time parameter information
				// this may be required on certain parameters
				IGPMessages messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

				IGPParameter gpParameter;
				ApFramework9.ApLayer apLayer;
				IGPValue gpValue;
				IGPValue apGPValue;

				bool bUpdateParameterValues = false;

				String pGPValueName = "";

				// Same substitution as in Execute: a table parameter in error is replaced by its
				// configured table, then validation runs again.
				IGPMessage pGPmsg = messages.GetMessage(0);
				if(pGPmsg.IsError())
				{
					gpParameter = (IGPParameter)paramvalues.get_Element(0);
					gpValue = m_GPUtilities.UnpackGPValue(gpParameter);
               
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"BASVARS",ref pGPValueName);
					apGPValue = ApConfigGP.GPValueFromApLayer(pGPValueName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(apGPValue,gpParameter);
					bUpdateParameterValues = true;
				}

				pGPmsg = messages.GetMessage(1);
				if(pGPmsg.IsError())
				{
					gpParameter = (IGPParameter)paramvalues.get_Element(1);
					gpValue = m_GPUtilities.UnpackGPValue(gpParameter);
               
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"BASIC",ref pGPValueName);
					apGPValue = ApConfigGP.GPValueFromApLayer(pGPValueName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(apGPValue,gpParameter);
					bUpdateParameterValues = true;
				}

				pGPmsg = messages.GetMessage(2);
				if(pGPmsg.IsError())
				{
					gpParameter = (IGPParameter)paramvalues.get_Element(2);
					gpValue = m_GPUtilities.UnpackGPValue(gpParameter);
               
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"BASICARRAYMULT",ref pGPValueName);
					apGPValue = ApConfigGP.GPValueFromApLayer(pGPValueName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(apGPValue,gpParameter);
					bUpdateParameterValues = true;
				}
				pGPmsg = messages.GetMessage(3);
				if(pGPmsg.IsError())
				{
					gpParameter = (IGPParameter)paramvalues.get_Element(3);
					gpValue = m_GPUtilities.UnpackGPValue(gpParameter);
               
					apLayer = ApConfigGP.GetApLayer(ref m_apProgMgr,m_configNodeName,m_ahProjName,"DISVARS",ref pGPValueName);
					apGPValue = ApConfigGP.GPValueFromApLayer(pGPValueName,apLayer,esriGPParameterDirection.esriGPParameterDirectionInput);
					m_GPUtilities.PackGPValue(apGPValue,gpParameter);
					bUpdateParameterValues = true;
				}
				if(bUpdateParameterValues)
					messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

				esriGPMessageSeverity gpmsgsev = messages.MaxSeverity;

				return messages;
			}
			catch(Exception)
			{
				// A null result is returned instead of messages when validation throws.
				return null;
			}
		}

		#endregion

	}
}
