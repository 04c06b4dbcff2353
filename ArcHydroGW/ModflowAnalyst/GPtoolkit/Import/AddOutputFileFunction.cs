/*
 * Defines a geoprocessing tool that appends one row describing a MODFLOW output file to an
 * OutputFiles table. ParameterInfo reads the document and project names from the geoprocessor
 * environment, loads the configuration XML into m_apProgMgr and builds eight parameters, and
 * Validate caches that array in m_Parameters on its first call. Execute depends on this shared
 * state. It validates against m_Parameters and refills the table parameter from the configuration
 * if that parameter failed. It then adds any missing columns, writes type, description and format
 * plus either the file contents as a blob (zipped if asked) or the file path, and saves the
 * configuration node back to the document.
 */
using ArcHydroGW.Utilities;
using ESRI.ArcGIS.Geoprocessing;
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessor;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ApFramework9;
using ESRI.APWR.ArcHydroGPTools;
using ESRI.ArcGIS.DataSourcesFile;
using ArcHydroGW.GPFactory;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Import
{
	/// <summary>
	/// Summary description for AddOutputFileFunction.
	/// </summary>
	[Guid("25ae86ca-4032-4305-a8a5-6139879fcc09")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Import.AddOutputFileFunction")]
	public class AddOutputFileFunction : IGPFunction
	{
		/// <summary>
		/// Parameter definitions from ParameterInfo, set only by Validate and used by Execute to
		/// check incoming values; Execute reads this field without setting it.
		/// </summary>
		private IArray m_Parameters;
		private IGPUtilities m_GPUtilities;
		private Geoprocessor m_gp;
		/// <summary>
		/// Document path and project name, filled in by ParameterInfo from the environment and then
		/// used by the configuration lookups and the final save in Execute.
		/// </summary>
		private string m_ahdName;
		private string m_ahProjName;
		/// <summary>
		/// Configuration manager and the node name returned by LoadXml; both are set only in
		/// ParameterInfo, and Execute reads them without setting them.
		/// </summary>
		private ApProgWorkMgr m_apProgMgr;
		private string m_configNodeName;
		private string m_metadatafile = "AddOutputFile.xml";
		private int m_HelpContextID=7330007;
		private string m_szHelpFile = "ArcHydroGW.chm";

		public AddOutputFileFunction()
		{
			m_GPUtilities = new GPUtilitiesClass();
			m_gp = new Geoprocessor();
		}
		#region
		#region IGPFunction Members


		public ESRI.ArcGIS.esriSystem.UID DialogCLSID
		{
			get { return null; }
			
		}

		public string DisplayName
		{
			get
			{
				return "Add Output File";
			}
		}

		/// <summary>
		/// Reports problems through message instead of throwing; the table row and configuration
		/// save happen only after parameter 0 validates and the file is found on disk.
		/// </summary>
		public void Execute(IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
		{
			try
			{
				// First pass with updateValues false only checks the supplied values against the
				// cached definitions; its result decides whether parameter 0 needs repairing.
				IGPMessages returnMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

				bool bNeedRevalidate = false;
                if (returnMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    bNeedRevalidate = true; // might succeed with new values
                }

                // for these tools, always force update parameter 0 data path workspace

                // parameter 0

                string ahgwtablesNodeName="";
                // Message 0 belongs to parameter 0, the table. When it is in error, its value is
                // replaced by the table layer configured under OUTPUTFILES for the current
                // project, so the check below runs against the configured table.
                IGPMessage messageAlign = returnMessages.GetMessage(0);
                if (messageAlign.IsError())
                {
                    IGPParameter retParam0 = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(retParam0);

                    ApLayer tableLayerA = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OUTPUTFILES", ref ahgwtablesNodeName);

                    IGPValue tableGPValueAlign = ApConfigGP.GPValueFromApLayer(ahgwtablesNodeName, tableLayerA, esriGPParameterDirection.esriGPParameterDirectionInput);

                    m_GPUtilities.PackGPValue(tableGPValueAlign, retParam0);
                    bNeedRevalidate = true; // fix the message
                }


                // An earlier error or the repair triggers a fresh validation, so the check below
                // sees the current values rather than the first-pass messages.
                if (bNeedRevalidate)
                    returnMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);


                // ---------
                // if bNeedRevalidate, then returnMessages is stale so don't check again - just get out
                bNeedRevalidate = false;

                // first check the actual parameters...

                IGPMessage message0 = returnMessages.GetMessage(0);
                // Only parameter 0 is rechecked here; if it is still in error after the repair,
                // the tool reports it and stops without touching the table.
                if (message0.IsError())
                {
                    message.AddError(2, "in_table not defined properly");
                    bNeedRevalidate = true;
                }
                if (bNeedRevalidate)
                    return;
                // -----------

                //    Read input table

                ITable input = GPUtils.GetParamTable(paramvalues, 0);
                // Indices follow the order built in ParameterInfo: 1 file, 2 type, 3 description,
                // 4 format, 5 blob flag, 6 compress flag.
                string modflowFile = GPUtils.GetParamString(paramvalues, 1);
                string fileType = GPUtils.GetParamString(paramvalues, 2);
                string fileDesc = GPUtils.GetParamString(paramvalues, 3);
                string fileFormat = GPUtils.GetParamString(paramvalues, 4);
                bool isBlob = GPUtils.GetParamBool(paramvalues, 5);
                bool compress = GPUtils.GetParamBool(paramvalues, 6);

                // The file must exist even in path mode, where only its path or name is recorded.
                if (!System.IO.File.Exists(modflowFile))
                {
                    message.AddError(2, "Could not find the file.");
                    return;
                }

                string [] files = new string[]{modflowFile};
                string compressedFileName = "";
                bool mustDelete = false;
                // Compression happens only when the contents go into a blob. If creating the
                // temporary archive fails, mustDelete stays false and the uncompressed file is
                // stored instead.
                if (isBlob && compress)
                {
                    if (ZipHelper.GetTempZipArchive(modflowFile, files, out compressedFileName))
                        mustDelete = true;
                }

				// FindField gives a negative index for an absent column, and each absent one is
				// created below, so a table lacking any of these six fields still accepts the row.
				int fileTypeIdx = input.FindField("FileType");
				int descIdx = input.FindField("Description");
				int formatIdx = input.FindField("Format");
				int compressIdx = input.FindField("Compress");
				int fileIdx = input.FindField("File");
                int pathIdx = input.FindField("Path");


				if (fileTypeIdx < 0)
				{
					fileTypeIdx = GPUtils.AddField(input, "FileType", esriFieldType.esriFieldTypeString);
				}

				if (descIdx < 0)
				{
					descIdx = GPUtils.AddField(input, "Description", esriFieldType.esriFieldTypeString);
				}

				if (formatIdx < 0)
				{
					formatIdx = GPUtils.AddField(input, "Format", esriFieldType.esriFieldTypeString);
				}

				if (compressIdx < 0)
				{
					compressIdx = GPUtils.AddField(input, "Compress", esriFieldType.esriFieldTypeString);
				}

				if (fileIdx < 0)
				{
					fileIdx = GPUtils.AddField(input, "File", esriFieldType.esriFieldTypeBlob);
				}

                if (pathIdx < 0)
                {
                    pathIdx = GPUtils.AddField(input, "Path", esriFieldType.esriFieldTypeString);
                }

                // Buffered insert cursor; the row is written to the table by the InsertRow and
                // Flush calls at the end.
                ICursor cursor = input.Insert(true);

                IRowBuffer newRow = input.CreateRowBuffer();

                // Need to make sure that we are not attempting to insert a bigger strings into SDE

                int fieldLength = GPUtils.GetFieldLength(input, fileTypeIdx);
                // Text longer than its column is cut to fieldLength - 1 characters; for a 50
                // character column, a 60 character type keeps its first 49.
                if (fileType.Length > fieldLength)
                    fileType = fileType.Remove(fieldLength - 1);

                fieldLength = GPUtils.GetFieldLength(input, descIdx);
                if (fileDesc.Length > fieldLength)
                    fileDesc = fileDesc.Remove(fieldLength - 1);

                fieldLength = GPUtils.GetFieldLength(input, formatIdx);
                if (fileFormat.Length > fieldLength)
                    fileFormat = fileFormat.Remove(fieldLength - 1);

				newRow.set_Value(fileTypeIdx, fileType);
				newRow.set_Value(descIdx, fileDesc);
				newRow.set_Value(formatIdx, fileFormat);
				

                // Blob mode stores the compress flag and the bytes of the zip, or of the original
                // file when no archive was made; a null blob result is written as a database null.
                if (isBlob)
                {
                    newRow.set_Value(compressIdx, compress);
                    object blob;
                    if (mustDelete)
                    {
                        blob = BlobHelper.GetBlobFromFilename(compressedFileName);
                    }
                    else
                    {
                        blob = BlobHelper.GetBlobFromFilename(modflowFile);
                    }
                    if (BlobHelper.BlobIsNull(blob))
                    {
                        newRow.set_Value(fileIdx, DBNull.Value);
                    }
                    else
                    {
                        newRow.set_Value(fileIdx, blob);
                    }
                }
                else
                {
                    // Path mode leaves the File column null and records only the path below.
                    newRow.set_Value(fileIdx, DBNull.Value);
                }

                if (!isBlob)
                {
                    fieldLength = GPUtils.GetFieldLength(input, pathIdx);
                    // A path too long for the column is first passed through
                    // StripPathFromFilename, and only if it is still too long is it cut to
                    // fieldLength - 1 characters.
                    if (modflowFile.Length > fieldLength)
                        modflowFile = StringHelper.StripPathFromFilename(modflowFile);
                    if (modflowFile.Length > fieldLength)
                        modflowFile = modflowFile.Remove(fieldLength - 1);
                    newRow.set_Value(pathIdx, modflowFile);
                }

				cursor.InsertRow(newRow);
				cursor.Flush();


                // Writes the configuration node loaded in ParameterInfo back to the document file
                // after the row is stored.
                m_apProgMgr.pXMLMgr.SaveNode2File(ref m_ahdName, ref m_configNodeName);

                

			}
			catch(Exception ex)
			{
                // Any exception, including one from the table edits, becomes an error message
                // rather than propagating to the geoprocessing framework.
                message.AddError(2, ex.Message);
			}
		}

		/// <summary>
		/// Asks the toolbox function factory for the name registered as AddOutputFile, the same
		/// string Name returns.
		/// </summary>
		public IName FullName
		{
			get
			{
                IGPFunctionFactory AHFuncFactory = new AHFunctionFactory() as IGPFunctionFactory;
				return (IName)AHFuncFactory.GetFunctionName("AddOutputFile");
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
			return true;
		}

		public string MetadataFile
		{
			get { return m_metadatafile; }
		}


		public string Name
		{
			get
			{
				return "AddOutputFile";
			}
		}

		/// <summary>
		/// Rebuilt on every read: each access reloads the configuration and replaces m_ahdName,
		/// m_ahProjName, m_apProgMgr and m_configNodeName.
		/// </summary>
		public IArray ParameterInfo
		{
			get
			{
                try
                {


                    // Retrieve database filenames from environment variables.

                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");

                    // An empty or absent document value in the environment falls back to the
                    // default configuration file from GWConfig.
                    if (m_ahdName == null || m_ahdName.Length == 0)
                    {
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }

                    // A null project name becomes an empty string before it is passed to the
                    // configuration lookups.
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                    {
                        m_ahProjName = "";
                    }

                    //Load XML for current ahd file
                    m_apProgMgr = new ApProgWorkMgrClass();
                    m_configNodeName = m_apProgMgr.LoadXml(ref m_ahdName);

                    IArray parameters = new ArrayClass();

                    IGPParameterEdit param;

                    string tablesNodeName = "";
                    ApLayer inputlayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OUTPUTFILES", ref tablesNodeName);

                    // Without a configured OUTPUTFILES layer no parameter list is built; this
                    // return and the catch below both give null.
                    if (inputlayer == null)
                    {
                        return null;
                    }

                    // 0
                    param = ApConfigGP.GetGPParameterFromApLayer("", inputlayer, "in_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    param.DisplayName = "Input OutputFiles Table";
                    parameters.Add(param);

                    // 1
                    param = new GPParameterClass();
                    param.DataType = new DEFileTypeClass();
                    param.Value = new DEFileClass();

                    // Limits the file browse filter to these MODFLOW output extensions plus a "*"
                    // entry.
                    IGPFileDomain fileDomain = new GPFileDomainClass();
                    fileDomain.AddType("hed");
                    fileDomain.AddType("drw");
                    fileDomain.AddType("ccf");
                    fileDomain.AddType("glo");
                    fileDomain.AddType("out");
                    fileDomain.AddType("*");

                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "MODFLOW Output File";
                    param.Name = "modflow_file";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    param.Domain = (IGPDomain)fileDomain;
                    parameters.Add(param);

                    // 2
                    param = new GPParameterClass();
                    param.DataType = new GPStringTypeClass();
                    param.Value = new GPStringClass();
                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "File Type";
                    param.Name = "file_type";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    parameters.Add(param);

                    // 3
                    param = new GPParameterClass();
                    param.DataType = new GPStringTypeClass();
                    param.Value = new GPStringClass();
                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "File Description";
                    param.Name = "file_description";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    parameters.Add(param);

                    // 4
                    param = new GPParameterClass();
                    param.DataType = new GPStringTypeClass();
                    param.Value = new GPStringClass();
                    param.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    param.DisplayName = "File Format";
                    param.Name = "file_format";
                    param.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                    parameters.Add(param);

                    // 5
                    GPUtils.AddParameterBoolean(param, parameters, "Store File As BLOB", "blob", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, "BLOB", "NO_BLOB", true);
                    
                    // 6
                    GPUtils.AddParameterBoolean(param, parameters, "Compress File Before Storing", "compress", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, "COMPRESS", "DONT_COMPRESS", true);

                    // 7
                    IGPParameterEdit outParam = GWConfig.GWConfig.GetGPParameterDerivedTableClass("out_table", "Output OutputFiles Table");
                    // Derived output parameter 7; Validate passes indices 0 and 7 to
                    // ValidateOutputFilesTable to tie it to the input table.
                    parameters.Add(outParam);


                    return parameters;
                }
                catch (Exception)
                {
                    return null;
                }
			}
		}

		/// <summary>
		/// Caches the parameter definitions on first call and runs internal validation with value
		/// updates allowed. ImportMfOutputUtils checks the table pair only when that validation
		/// reports no error.
		/// </summary>
		public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
		{
			if (m_Parameters == null)
			{
				m_Parameters = this.ParameterInfo;
			}

			IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
			// The messages object is also read as a single message; its IsError decides whether
			// the table check is skipped.
			IGPMessage msg = (IGPMessage)validateMsgs;

			if (msg.IsError())
			{
				return validateMsgs;
			}

			ImportMfOutputUtils utils = new ImportMfOutputUtils();
			// Parameter 0 is the OutputFiles table the file is added to; its derived output is
			// the last parameter, 7.
			utils.ValidateOutputFilesTable(paramvalues, 0, 7);

			return validateMsgs;
		}
		#endregion
		#endregion


    }
}
