/*
 * Imports MODFLOW solution files (head, drawdown and cell-by-cell flow output) into geodatabase
 * tables as an ArcGIS geoprocessing function. ParameterInfo loads the Arc Hydro configuration XML
 * into m_apProgMgr and either returns null or builds fifteen parameters in a fixed order. Validate
 * caches that list in m_Parameters. Execute needs both of these fields, and only ParameterInfo and
 * Validate set them, so one of those must run first. Execute fixes failing table parameters from
 * the configuration, clears the destination tables, turns OCVars and CBFlags unit numbers into
 * file names through the NameFile table in m_tblNameFile, and hands the file list to
 * MfOutputImporter.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;

using System.Windows.Forms;
using System.Configuration.Install;

using System.Collections;


namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Import
{
    /// <summary>
    /// The COM attributes let geoprocessing create the tool by Guid or ProgId, and
    /// ClassInterfaceType.None exposes it to COM only through the interfaces it implements, here
    /// IGPFunction. The class keeps state between calls: ParameterInfo writes the document, project
    /// and configuration fields, and Execute and both GetNameFileInfo overloads read them.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
	[Guid("31b0d7c0-144e-4184-87eb-1d42a7fcb82a")]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Importer.ImportMODFLOWOutputFunction")]
	public class ImportModflowOutputFunction: IGPFunction
	{
        /// <summary>
        /// Holds the parameter definitions built by ParameterInfo. Validate fills it lazily on its
        /// first call, and Execute passes it to InternalValidate as the schema for the incoming
        /// values. It stays null until Validate has run.
        /// </summary>
        private ESRI.ArcGIS.esriSystem.IArray m_Parameters=null;
        /// <summary>
        /// Used to validate the parameter array, to read a parameter's value (UnpackGPValue) and to
        /// write a replacement value back into a parameter (PackGPValue).
        /// </summary>
        private ESRI.ArcGIS.Geoprocessing.IGPUtilities m_GPUtilities=null;
        /// <summary>
        /// The NameFile table. Execute sets it from parameter 4 before the first lookup, and both
        /// GetNameFileInfo overloads search it. Calling either overload while it is still null ends
        /// in a NullReferenceException.
        /// </summary>
        private ITable m_tblNameFile = null;
        /// <summary>
        /// Returned unchanged by MetadataFile.
        /// </summary>
        string m_metadatafile = "ImportModflowOutput.xml";
        /// <summary>
        /// Path of the Arc Hydro document XML. It comes from the "ahgwdocument" environment value,
        /// or from GWConfig when that is empty. It is passed by ref to LoadXml and, at the end of
        /// Execute, to SaveNode2File.
        /// </summary>
        private string m_ahdName;
        /// <summary>
        /// Project name from the "ahgwprojectname" environment value, or "" when it is unset. It is
        /// passed to every ApConfigGP lookup so the tables are resolved within that project.
        /// </summary>
        private string m_ahProjName;
        /// <summary>
        /// Configuration manager. Each ParameterInfo call replaces it with a newly loaded one, so
        /// Execute uses the most recently loaded XML. Execute passes it by ref to the ApConfigGP
        /// helpers and saves the configuration through its pXMLMgr.
        /// </summary>
        private ApFramework9.ApProgWorkMgr m_apProgMgr;
        /// <summary>
        /// Node name returned by LoadXml. The same node is used for every layer lookup and for the
        /// save at the end of Execute.
        /// </summary>
        private string m_configNodeName;
        /// <summary>
        /// Used here only to read the two environment values in ParameterInfo.
        /// </summary>
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;
        /// <summary>
        /// Returned by HelpContext.
        /// </summary>
        int m_HelpContextID=7330011;
        /// <summary>
        /// Returned by HelpFile together with the context id.
        /// </summary>
        string m_szHelpFile="ArcHydroGW.chm";
		/// <summary>
		/// Positions of the eight CBFlags unit fields within the ccfIUNITs, ccfUniqueIUNITs,
		/// fnamesCcfs, fmtsCcfs and ccfUseArray arrays. Execute reads the fields in this same
		/// order, one QuerySingleField call per member.
		/// </summary>
		private enum CCF_IUNIT_ENUM : int
		{
			CIE_IBCFCB=0,
			CIE_ILPFCB=1,
			CIE_IRIVCB=2,
			CIE_IWELCB=3,
			CIE_IDRNCB=4,
			CIE_IGHBCB=5,
			CIE_IRCHCB=6,
			CIE_IEVTCB=7,
			/// <summary>
			/// Takes the value 8, one past the last flag. It serves as array length and loop bound.
			/// A new flag inserted before it also needs its own QuerySingleField line in Execute
			/// and a matching name in the CBFlags layer's field list.
			/// </summary>
			CIE_LAST
		} ;


        /// <summary>
        /// Only creates the helper objects. The configuration is not loaded here but in
        /// ParameterInfo.
        /// </summary>
        public ImportModflowOutputFunction()
		{
            m_GPUtilities = new ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();

		}


        //IGPFunction Interface

        /// <summary>
        /// Dialog Class ID. UID or nothing when there is no custom dialog. 
        /// Used when a dialog entry added to context menu item of tool.
        /// </summary>
        public UID DialogCLSID
        {
            get
            {
                // Null means the tool has no custom dialog, so the standard geoprocessing dialog
                // is used.
                return null;
            }
        }

        /// <summary>
        /// Function Name to be displayed in the user interface.
        /// </summary>
        public string DisplayName
        {
            get
            {
                // The label shown in the user interface. Name, not this string, identifies the
                // tool to the function factory.
                return "Import MODFLOW Output";
            }
        }

        /// <summary>
        /// Helper function to get header information from the NameFile
        /// </summary>
        private void GetNameFileInfo(
            int a_IUNIT,
            ref string a_fname,
            ref int a_format,
            ref bool a_use)
        {
            // Finds the NameFile row whose Nunit equals the given unit and copies its Fname,
            // FileType and Use into the ref arguments. Each output is written only when its column
            // exists and the value is not DBNull. So when no row matches, the caller's initial
            // values remain, for example "" for the name, 0 for the format and false for Use.
            // Execute relies on that 0 to report a missing unit as a non-binary file.
            IQueryFilter qFilt = new ESRI.ArcGIS.Geodatabase.QueryFilterClass();
            // The unit is an int, so the value needs no quoting. For example, unit 40 gives the
            // clause "Nunit = 40".
            qFilt.WhereClause = "Nunit = " + a_IUNIT.ToString();

            // The cursor is a recycling one, so the returned row is valid only until the next
            // NextRow call. Only the first match is read, so when a unit appears in several rows,
            // the first row the cursor returns wins.
            ICursor pCursor = m_tblNameFile.Search(qFilt, true);
            IRow pRow = pCursor.NextRow();

            // Without a match none of the ref outputs is touched.
            if (pRow != null)
            {
                object v;
                int fieldIndex;
                // FindField returns -1 for a missing column, and that output is then skipped
                // instead of being read.
                fieldIndex = m_tblNameFile.Fields.FindField("Fname");
                if (fieldIndex != -1)
                {
                    v = pRow.get_Value(fieldIndex);
                    if(!(v is System.DBNull))
                    {
                        a_fname = System.Convert.ToString(v);
                    }
                }
                fieldIndex = m_tblNameFile.Fields.FindField("FileType");
                if (fieldIndex != -1)
                {
                    v = pRow.get_Value(fieldIndex);
                    if(!(v is System.DBNull))
                    {
                        System.String fileType = System.Convert.ToString(v);
                        // The comparison is exact and case-sensitive. DATA and DATAGLO give format
                        // 0, and their "(BINARY)" forms give 1. Any other text, for example
                        // "DATA(binary)", leaves a_format at the caller's value, which Execute
                        // starts at 0.
                        switch (fileType)
                        {
                            case "DATA":
                                a_format = 0;
                                break;
                            case "DATAGLO":
                                a_format = 0;
                                break;
                            case "DATA(BINARY)":
                                a_format = 1;
                                break;
                            case "DATAGLO(BINARY)":
                                a_format = 1;
                                break;
                        }
                    }
                }
                fieldIndex = m_tblNameFile.Fields.FindField("Use");
	            if (fieldIndex != -1)
	            {
	                v = pRow.get_Value(fieldIndex);
	                if(!(v is System.DBNull))
	                {
	                    // Convert.ToBoolean turns a numeric Use value into false for 0 and true
	                    // for anything else. A string must read "True" or "False", or it throws
	                    // FormatException, which the catch in Execute reports as a tool error.
	                    a_use = System.Convert.ToBoolean(v);
	                }
	            }
            }
        }

        /// <summary>
        /// Helper function to get header information from the NameFile
        /// </summary>
        private void GetNameFileInfo(
            string a_ftype,
            ref string a_fname,
            ref bool a_use)
        {
            // Same lookup keyed by the FileType text. It has no format output, because the file
            // type is itself the key.
            IQueryFilter qFilt = new ESRI.ArcGIS.Geodatabase.QueryFilterClass();
            // Each apostrophe is doubled so that the value stays one SQL string literal. For
            // example, A'B becomes 'A''B', and a null type becomes the empty literal ''.
            qFilt.WhereClause = "FileType = " + '\'' + (a_ftype ?? "").Replace("'", "''") + '\'';

            // As in the unit overload, only the first matching row is read, and no match leaves
            // both ref outputs unchanged.
            ICursor pCursor = m_tblNameFile.Search(qFilt, true);
            IRow pRow = pCursor.NextRow();

            if (pRow != null)
            {
                object v;
                int fieldIndex;
                fieldIndex = m_tblNameFile.Fields.FindField("Fname");
                if (fieldIndex != -1)
                {
                    v = pRow.get_Value(fieldIndex);
                    if(!(v is System.DBNull))
                    {
                        a_fname = System.Convert.ToString(v);
                    }
                }
                    // Use is read whether or not the Fname column exists.
                    fieldIndex = m_tblNameFile.Fields.FindField("Use");
                    if (fieldIndex != -1)
                    {
                        v = pRow.get_Value(fieldIndex);
                        if(!(v is System.DBNull))
                        {
                            a_use = System.Convert.ToBoolean(v);
                        }
                    }

            }
        }

        /// <summary>
        /// Helper function to figure out number of output files
        /// </summary>
        private int CountOutputFiles(
            bool useHead,
            bool useDrawdown,
            int nUniqueCcfFiles)
        {
            // Sums one slot each for head and drawdown, then CCF slots: one for a single shared
            // unit, or one per unique unit when there are more. For example, head on, drawdown off
            // and three unique units give 1 + 0 + 3 = 4. Zero or negative counts add nothing.
            int nCountOutputFiles = 0;

            // head output file
            if (useHead)
                ++nCountOutputFiles;
            // drawdown output file
            if (useDrawdown)
                ++nCountOutputFiles;

            // one ccf output file (combined)
            if (nUniqueCcfFiles == 1)
            {
                ++nCountOutputFiles;
            }
            // up to 8 individual files
            else if (nUniqueCcfFiles > 1)
            {
                // one file of each unique unit of ibcfcb,ilpfcb,iriver,iwelcb,
                // idrncb,ighbcb,ircbcb,ievtcb
                nCountOutputFiles += nUniqueCcfFiles;
            }

            return nCountOutputFiles;
        }

        /// <summary>
        /// Helper function to fill out arrays of file names and types
        /// </summary>
        private void FillFileNamesAndTypes(
            bool a_useHead,
            bool a_useDrawdown,
            bool a_useCcf,
            bool[] a_useCcfs,
            string a_fnameHead,
            string a_fnameDrawdown,
            string a_fnameCcf,
            string[] a_fnamesCcfs,
            int a_nUniqueCcfFiles,
            out string[] a_fileNames,
            out string[] a_fileTypes)
        {
            // The arrays are sized with the same conditions that fill them below, so the two must
            // stay in step. An extra fill condition would run past the array end, and a missing
            // one would leave null slots.
            int numberOfFiles = CountOutputFiles(a_useHead, a_useDrawdown, a_nUniqueCcfFiles);
            a_fileNames = new string[numberOfFiles];
            a_fileTypes = new string[numberOfFiles];

            // Slots are filled in a fixed order: head, then drawdown, then CCF. With head and
            // drawdown on and two units, the names are [head, drawdown, ccf0, ccf1] and the types
            // are [Head, Drawdown, CCF, CCF]. The two arrays run in parallel by index.
            int currentFileIndex = 0;
            if (a_useHead)
            {
                a_fileNames[currentFileIndex] = a_fnameHead;
                a_fileTypes[currentFileIndex] = "Head";
                ++currentFileIndex;
            }
            if (a_useDrawdown)
            {
                a_fileNames[currentFileIndex] = a_fnameDrawdown;
                a_fileTypes[currentFileIndex] = "Drawdown";
                ++currentFileIndex;
            }
            // Execute passes 0 here when flow import is off, so a flow unit alone never adds a CCF
            // slot.
            if (a_nUniqueCcfFiles == 1)
            {
                a_fileNames[currentFileIndex] = a_fnameCcf;
                a_fileTypes[currentFileIndex] = "CCF";
                ++currentFileIndex;
            }
            else if (a_nUniqueCcfFiles > 1)
            {
                // The name of each unique unit is copied, even of an unused file; a_useCcf and
                // a_useCcfs are not consulted here.
                for (int ci = 0; ci < a_nUniqueCcfFiles; ++ci)
                {
                    // a_fnamesCcfs must hold at least a_nUniqueCcfFiles entries. An entry whose
                    // unit had no NameFile row is still null here and is copied as null.
                    a_fileNames[currentFileIndex] = a_fnamesCcfs[ci];
                    a_fileTypes[currentFileIndex] = "CCF";
                    ++currentFileIndex;
                }
            }
        }

        /// <summary>
        /// Helper function to search through IUNIT-s to find unique ccf ones
        /// </summary>
        private void GetUniqueCcfFiles(
            int[] nunitsCcfs,
            int[] nunitsCcfsUnique,
            out int nUniqueCcfFiles)
        {
            // count number of unique IUNIT-s that hold data
            nUniqueCcfFiles = 0;
            // Collects the distinct positive units in first-seen order. For example,
            // [0,50,50,51,0,50,-1,51] gives unique [50,51] and a count of 2. nunitsCcfsUnique must
            // have room for eight entries, because every flag could name a different unit.
            for (int i = 0; i < (int)CCF_IUNIT_ENUM.CIE_LAST; ++i)
            {
                // a unit of 0 (no budget saved) or NODATA (no package) is no file
                if (nunitsCcfs[i] > 0)
                {
                    // check if the same as one of previous ones
                    bool bFound = false;
                    // A linear search through the units found so far. There are at most eight
                    // flags, so this is at most 8 × 8 comparisons.
                    for (int j = 0; j < nUniqueCcfFiles && !bFound; ++j)
                    {
                        if (nunitsCcfs[i] == nunitsCcfsUnique[j])
                            bFound = true;
                    }
                    if (!bFound)
                    {
                        // The unit is stored before the count grows, so entries [0, count) are
                        // always valid. Entries at count and beyond keep whatever the caller put
                        // there, zeros for a new array.
                        nunitsCcfsUnique[nUniqueCcfFiles] = nunitsCcfs[i];
                        ++nUniqueCcfFiles;
                    }
                }
            }
        }

        /// <summary>
        /// Main function to import MODFLOW output
        /// <para> method used to execute the geoprocess
        /// <para>Parameters:
        /// <para>paramvalues: the array containing the input parameters values
        /// <para>trackcancel: the trackcancel is used to check if after while the user wants to cancel the geoprocess
        /// <para>envMgr: contains env variables, such as current workspace and snap raster
        /// <para>message: response messages
        /// </summary>
		public void	Execute (ESRI.ArcGIS.esriSystem.IArray paramvalues,ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
		{
			// Any exception becomes one error message built from ex.Message. The configuration
			// save is the last step of the try block, so a failure anywhere skips it.
			try 
			{
				IGPMessages gpMessages;
				// The first pass validates without updating values. The code reads message k as
				// the result for parameter k, so messages 3 to 10 belong to the eight table
				// parameters.
				gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr); 
				IGPParameter gpParam;

                bool bNeedToRevalidate=false;
                // An overall error forces the second validation even when none of the table checks
                // below finds an error.
                if (gpMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                {
                    bNeedToRevalidate = true;
                }
                // Each table parameter from 3 to 10 that failed is replaced by the table that the
                // configuration XML assigns to its layer tag. The boolean parameters 0 to 2 are
                // never replaced this way.
                IGPMessage m=gpMessages.GetMessage(3);
                if(m.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(3);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    string tablename="";
                    // GetApLayer also writes the configured table name into tablename, and that
                    // name is used to build the new GP value.
                    ApFramework9.ApLayer layer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "MDFGlobals", ref tablename);
                    IGPValue gpval = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tablename, layer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    // PackGPValue writes the replacement into the parameter inside paramvalues, so
                    // the second validation and the reads further down see the configured table.
                    m_GPUtilities.PackGPValue(gpval,gpParam);
                    bNeedToRevalidate=true;
                }
                m=gpMessages.GetMessage(4);
                if(m.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(4);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    string tablename="";
                    ApFramework9.ApLayer layer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "NAMEFILE", ref tablename);
                    IGPValue gpval = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tablename, layer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpval,gpParam);
                    bNeedToRevalidate=true;
                }
                m=gpMessages.GetMessage(5);
                if(m.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(5);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    string tablename="";
                    ApFramework9.ApLayer layer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OCVARS", ref tablename);
                    IGPValue gpval = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tablename, layer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpval,gpParam);
                    bNeedToRevalidate=true;
                }
                m=gpMessages.GetMessage(6);
                if(m.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(6);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    string tablename="";
                    ApFramework9.ApLayer layer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "CBFlags", ref tablename);
                    IGPValue gpval = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tablename, layer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpval,gpParam);
                    bNeedToRevalidate=true;
                }
                m=gpMessages.GetMessage(7);
                if(m.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(7);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    string tablename="";
                    ApFramework9.ApLayer layer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OUTPUTTIME", ref tablename);
                    IGPValue gpval = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tablename, layer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpval,gpParam);
                    bNeedToRevalidate=true;
                }
                m=gpMessages.GetMessage(8);
                if(m.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(8);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    string tablename="";
                    ApFramework9.ApLayer layer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OUTPUTHEAD", ref tablename);
                    IGPValue gpval = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tablename, layer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpval,gpParam);
                    bNeedToRevalidate=true;
                }
                m=gpMessages.GetMessage(9);
                if(m.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(9);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    string tablename="";
                    ApFramework9.ApLayer layer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OUTPUTDRAWDOWN", ref tablename);
                    IGPValue gpval = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tablename, layer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpval,gpParam);
                    bNeedToRevalidate=true;
                }
                m=gpMessages.GetMessage(10);
                if(m.IsError())
                {
                    gpParam = (IGPParameter)paramvalues.get_Element(10);
                    m_GPUtilities.UnpackGPValue(gpParam);
                    string tablename="";
                    ApFramework9.ApLayer layer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OUTPUTFLOW", ref tablename);
                    IGPValue gpval = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GPValueFromApLayer(tablename, layer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(gpval,gpParam);
                    bNeedToRevalidate=true;
                }
                // This pass checks the values as they are after the replacements.
                if (bNeedToRevalidate) //potentially, revalidate only if needed
                {
                    gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }


                // The flag now means that a table is still invalid. Every failing table is
                // reported before the method returns.
                bNeedToRevalidate = false;
                m = gpMessages.GetMessage(3);
                if (m.IsError())
                {
                    // Each error names the tool parameter, so a user can tell which table could
                    // not be resolved even from the configuration.
                    message.AddError(2, "in_mdfglobals_table not defined properly");
                    bNeedToRevalidate = true;
                }
                m = gpMessages.GetMessage(4);
                if (m.IsError())
                {
                    message.AddError(2, "in_name_file_table not defined properly");
                    bNeedToRevalidate = true;
                }
                m = gpMessages.GetMessage(5);
                if (m.IsError())
                {
                    message.AddError(2, "in_ocvars_table not defined properly");
                    bNeedToRevalidate = true;
                }
                m = gpMessages.GetMessage(6);
                if (m.IsError())
                {
                    message.AddError(2, "in_cbflags_table not defined properly");
                    bNeedToRevalidate = true;
                }
                m = gpMessages.GetMessage(7);
                if (m.IsError())
                {
                    message.AddError(2, "in_time_table not defined properly");
                    bNeedToRevalidate = true;
                }
                m = gpMessages.GetMessage(8);
                if (m.IsError())
                {
                    message.AddError(2, "in_head_table not defined properly");
                    bNeedToRevalidate = true;
                }
                m = gpMessages.GetMessage(9);
                if (m.IsError())
                {
                    message.AddError(2, "in_drawdown_table not defined properly");
                    bNeedToRevalidate = true;
                }
                m = gpMessages.GetMessage(10);
                if (m.IsError())
                {
                    message.AddError(2, "in_flow_table not defined properly");
                    bNeedToRevalidate = true;
                }
                // Leaving here means no table has been cleared yet and the configuration is not
                // saved.
                if (bNeedToRevalidate)
                {
                    return;
                }


                // Parameters 0, 1 and 2 are the head, drawdown and flow switches, in the order
                // ParameterInfo adds them.
                bool bImportHeadFile = ArcHydroGW.Utilities.GPUtils.GetParamBool(paramvalues, 0);
                bool bImportDrawdownFile = ArcHydroGW.Utilities.GPUtils.GetParamBool(paramvalues, 1);
                bool bImportFlowFile = ArcHydroGW.Utilities.GPUtils.GetParamBool(paramvalues, 2);

                // For each table parameter, the GP value is kept for the layer binding below, and
                // the ITable is opened for the reads, clears and writes that follow.
                gpParam=(IGPParameter)paramvalues.get_Element(3);
                ESRI.ArcGIS.Geodatabase.IGPValue mdfGlobalsTableValue = null;
				mdfGlobalsTableValue = m_GPUtilities.UnpackGPValue(gpParam);
                ESRI.ArcGIS.Geodatabase.ITable tblMDFGlobals =
                    ArcHydroGW.Utilities.GPUtils.GetParamTable(paramvalues, 3);

                gpParam = (IGPParameter)paramvalues.get_Element(4);
                ESRI.ArcGIS.Geodatabase.IGPValue nameFileTableValue = null;
                nameFileTableValue = m_GPUtilities.UnpackGPValue(gpParam);
                // Stored in the field because both GetNameFileInfo overloads read it. It must be
                // assigned before the NameFile lookups further down.
                m_tblNameFile =
                    ArcHydroGW.Utilities.GPUtils.GetParamTable(paramvalues, 4);
                gpParam = (IGPParameter)paramvalues.get_Element(5);
                ESRI.ArcGIS.Geodatabase.IGPValue ocVarsTableValue = null;
                ocVarsTableValue = m_GPUtilities.UnpackGPValue(gpParam);
                ESRI.ArcGIS.Geodatabase.ITable tblOCVars = 
                    ArcHydroGW.Utilities.GPUtils.GetParamTable(paramvalues, 5);
                gpParam = (IGPParameter)paramvalues.get_Element(6);
                ESRI.ArcGIS.Geodatabase.IGPValue cbFlagsTableValue = null;
                cbFlagsTableValue = m_GPUtilities.UnpackGPValue(gpParam);
                ESRI.ArcGIS.Geodatabase.ITable tblCBFlags =
                    ArcHydroGW.Utilities.GPUtils.GetParamTable(paramvalues, 6);

                gpParam = (IGPParameter)paramvalues.get_Element(7);
                ESRI.ArcGIS.Geodatabase.IGPValue outputTimeTableValue = null;
                outputTimeTableValue = m_GPUtilities.UnpackGPValue(gpParam);
                ESRI.ArcGIS.Geodatabase.ITable tblOutputTime =
                    ArcHydroGW.Utilities.GPUtils.GetParamTable(paramvalues, 7);
                gpParam = (IGPParameter)paramvalues.get_Element(8);
                ESRI.ArcGIS.Geodatabase.IGPValue outputHeadTableValue = null;
                outputHeadTableValue = m_GPUtilities.UnpackGPValue(gpParam);
                ESRI.ArcGIS.Geodatabase.ITable tblOutputHead =
                    ArcHydroGW.Utilities.GPUtils.GetParamTable(paramvalues, 8);
                gpParam = (IGPParameter)paramvalues.get_Element(9);
                ESRI.ArcGIS.Geodatabase.IGPValue outputDrawdownTableValue=null;
                outputDrawdownTableValue = m_GPUtilities.UnpackGPValue(gpParam);
                ESRI.ArcGIS.Geodatabase.ITable tblOutputDrawdown =
                    ArcHydroGW.Utilities.GPUtils.GetParamTable(paramvalues, 9);

                gpParam = (IGPParameter)paramvalues.get_Element(10);
                ESRI.ArcGIS.Geodatabase.IGPValue outputFlowTableValue=null;
                outputFlowTableValue = m_GPUtilities.UnpackGPValue(gpParam);
                ESRI.ArcGIS.Geodatabase.ITable tblOutputFlow =
                    ArcHydroGW.Utilities.GPUtils.GetParamTable(paramvalues, 10);




                // hash maps each layer tag to its GP value, and layers holds the required field
                // list for the same tags. GetApLayersByGPValueCollection matches the two by tag
                // against the configuration. Hashtable.Add throws on a repeated key, so every tag
                // added below must be unique.
                Hashtable hash = new Hashtable();
                ApFramework9.ApLayers layers = new ApFramework9.ApLayersClass();

                // mdfGlobalsTableValue
                ApFramework9.ApLayer pLayer1;
                ApFramework9.ApFields pFields;
                ApFramework9.ApField pField;
                {
                    // The field tag names in each block must match those in the configuration XML
                    // for the layer's tag, or the binding below reports an error.
                    string s = "";
                    pLayer1 = new ApFramework9.ApLayerClass();
                    pLayer1.TagName = "MDFGlobals";
                    pLayer1.ForInput = true;
                    pFields = pLayer1.Fields;
                    s = "MODFLOW_Version";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "DataModelVersion";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "NAMEFILEPATH";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName

                    // The layer collection and the hash both use pLayer1.TagName as the key, which
                    // keeps the two lined up.
                    s = pLayer1.TagName;    //this is ApLayer.ApAttributes.Item(index)
                    layers.Add(ref pLayer1, ref s);     //layers is ApLayers object
                    hash.Add(pLayer1.TagName, mdfGlobalsTableValue); //use the Layer TagName
                }
                // nameFileTableValue
                {
                    string s = "";
                    pLayer1 = new ApFramework9.ApLayerClass();
                    // NAMEFILE lists the columns that GetNameFileInfo reads, plus NUNIT, which it
                    // searches on.
                    pLayer1.TagName = "NAMEFILE";
                    pLayer1.ForInput = true;
                    pFields = pLayer1.Fields;
                    s = "FILETYPE";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "NUNIT";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "FNAME";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "USE";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName

                    s = pLayer1.TagName;    //this is ApLayer.ApAttributes.Item(index)
                    layers.Add(ref pLayer1, ref s);     //layers is ApLayers object
                    hash.Add(pLayer1.TagName, nameFileTableValue); //use the Layer TagName
                }
                // ocVarsTableValue
                {
                    string s = "";
                    pLayer1 = new ApFramework9.ApLayerClass();
                    // IHEDUN and IDDNUN are read below as the head and drawdown units. All six
                    // fields are required for the binding.
                    pLayer1.TagName = "OCVARS";
                    pLayer1.ForInput = true;
                    pFields = pLayer1.Fields;
                    s = "IHEFM";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "IDDNFM";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "IHEDUN";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "IDDNUN";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "IBDOPT";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "IAUXSV";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName

                    s = pLayer1.TagName;    //this is ApLayer.ApAttributes.Item(index)
                    layers.Add(ref pLayer1, ref s);     //layers is ApLayers object
                    hash.Add(pLayer1.TagName, ocVarsTableValue); //use the Layer TagName
                }
                // cbFlagsTableValue
                {
                    string s = "";
                    pLayer1 = new ApFramework9.ApLayerClass();
                    pLayer1.TagName = "CBFlags";
                    pLayer1.ForInput = true;
                    pFields = pLayer1.Fields;
                    // num must equal the length of ss. The names follow the same order as
                    // CCF_IUNIT_ENUM and the QuerySingleField calls below.
                    int num = 8;
                    string[] ss = { "IBCFCB", "ILPFCB", "IRIVCB", "IWELCB", "IDRNCB", "IGHBCB", "IRCHCB", "IEVTCB" };
                    for (int i = 0; i < num; ++i)
                    {
                        s = ss[i];     //the field tag name: must match XML
                        pField = new ApFramework9.ApFieldClass();
                        pField.TagName = s;
                        pField.MustExist = 3;
                        pFields.Add(ref pField, ref s);     //s is ApFieldName
                    }

                    s = pLayer1.TagName;    //this is ApLayer.ApAttributes.Item(index)
                    layers.Add(ref pLayer1, ref s);     //layers is ApLayers object
                    hash.Add(pLayer1.TagName, cbFlagsTableValue); //use the Layer TagName
                }
                // outputTimeTableValue
                {
                    string s = "";
                    pLayer1 = new ApFramework9.ApLayerClass();
                    pLayer1.TagName = "OUTPUTTIME";
                    pLayer1.ForInput = true;
                    pFields = pLayer1.Fields;
                    // Six time fields. num again has to match the length of the array.
                    int num = 6;
                    string[] ss = { "TIMEID", "SPNUM", "TSNUM", "TOTALTIME", "PERIODTIME", "ABSOLUTETIME" };
                    for (int i = 0; i < num; ++i)
                    {
                        s = ss[i];     //the field tag name: must match XML
                        pField = new ApFramework9.ApFieldClass();
                        pField.TagName = s;
                        pField.MustExist = 3;
                        pFields.Add(ref pField, ref s);     //s is ApFieldName
                    }

                    s = pLayer1.TagName;    //this is ApLayer.ApAttributes.Item(index)
                    layers.Add(ref pLayer1, ref s);     //layers is ApLayers object
                    hash.Add(pLayer1.TagName, outputTimeTableValue); //use the Layer TagName
                }
                // outputHeadTableValue
                {
                    string s = "";
                    pLayer1 = new ApFramework9.ApLayerClass();
                    // Head and drawdown layers share TIMEID and IJK and differ only in the value
                    // field.
                    pLayer1.TagName = "OUTPUTHEAD";
                    pLayer1.ForInput = true;
                    pFields = pLayer1.Fields;
                    s = "TIMEID";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "IJK";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "HEAD";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName

                    s = pLayer1.TagName;    //this is ApLayer.ApAttributes.Item(index)
                    layers.Add(ref pLayer1, ref s);     //layers is ApLayers object
                    hash.Add(pLayer1.TagName, outputHeadTableValue); //use the Layer TagName
                }
                // outputDrawdownTableValue
                {
                    string s = "";
                    pLayer1 = new ApFramework9.ApLayerClass();
                    pLayer1.TagName = "OUTPUTDRAWDOWN";
                    pLayer1.ForInput = true;
                    pFields = pLayer1.Fields;
                    s = "TIMEID";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "IJK";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName
                    s = "DRAWDOWN";     //the field tag name: must match XML
                    pField = new ApFramework9.ApFieldClass();
                    pField.TagName = s;
                    pField.MustExist = 3;
                    pFields.Add(ref pField, ref s);     //s is ApFieldName

                    s = pLayer1.TagName;    //this is ApLayer.ApAttributes.Item(index)
                    layers.Add(ref pLayer1, ref s);     //layers is ApLayers object
                    hash.Add(pLayer1.TagName, outputDrawdownTableValue); //use the Layer TagName
                }
                // outputFlowTableValue
                {
                    string s = "";
                    pLayer1 = new ApFramework9.ApLayerClass();
                    pLayer1.TagName = "OUTPUTFLOW";
                    pLayer1.ForInput = true;
                    pFields = pLayer1.Fields;
                    // Four flow fields. num again has to match the length of the array.
                    int num = 4;
                    string[] ss = { "TIMEID", "IJK", "FLOWTYPE", "FLOW" };
                    for (int i = 0; i < num; ++i)
                    {
                        s = ss[i];     //the field tag name: must match XML
                        pField = new ApFramework9.ApFieldClass();
                        pField.TagName = s;
                        pField.MustExist = 3;
                        pFields.Add(ref pField, ref s);     //s is ApFieldName
                    }

                    s = pLayer1.TagName;    //this is ApLayer.ApAttributes.Item(index)
                    layers.Add(ref pLayer1, ref s);     //layers is ApLayers object
                    hash.Add(pLayer1.TagName, outputFlowTableValue); //use the Layer TagName
                }

                string errorMsg = "";
                // A non-empty errorMsg means a layer could not be bound. The method stops before
                // any table is cleared.
                ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, layers, hash, ref errorMsg);
                if (errorMsg.Length > 0)
                {
                    message.AddError(2, errorMsg);
                    return;
                }


                // Execution continues after this error. With all three switches off,
                // FillFileNamesAndTypes builds empty arrays, because head and drawdown are off and
                // the CCF count is passed as 0.
                if (!bImportHeadFile && !bImportFlowFile && !bImportDrawdownFile)
                {
                    message.AddError(2, "At least one output must be selected");
                }

                // The time table is always cleared. The other three are cleared only when they are
                // selected, so an unselected output keeps its earlier rows. Clearing happens
                // before the NameFile lookups, so an error after this point leaves the selected
                // tables empty.
                ArcHydroGW.Utilities.GPUtils.ClearTable(tblOutputTime);
                if(bImportHeadFile)
                {
                    ArcHydroGW.Utilities.GPUtils.ClearTable(tblOutputHead);
                }
                if(bImportDrawdownFile)
                {
                    ArcHydroGW.Utilities.GPUtils.ClearTable(tblOutputDrawdown);
                }
                if(bImportFlowFile)
                {
                    ArcHydroGW.Utilities.GPUtils.ClearTable(tblOutputFlow);
                }

                string strNameFilePath = "";
                // Relative file names are resolved against the folder of the name file. For
                // example, NameFilePath "C:\m\model.nam" gives the folder "C:\m", so "out.hds"
                // becomes "C:\m\out.hds".
                ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblMDFGlobals, "NameFilePath", ref strNameFilePath);
                string strWorkingDirectory = System.IO.Path.GetDirectoryName(strNameFilePath);

                int headIUNIT = 0;
                // IHEDUN and IDDNUN are the unit numbers that MODFLOW writes head and drawdown to.
                // Each one is later looked up in NameFile.
                ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblOCVars, "IHEDUN", ref headIUNIT);
                int drawdownIUNIT = 0;
                ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblOCVars, "IDDNUN", ref drawdownIUNIT);
                // Set only when all positive CBFlags units are the same one. In every other case
                // it stays 0 and is not used.
                int ccfIUNIT = 0; // either one value or several (8 at most)
                int[] ccfIUNITs = new int[(int)CCF_IUNIT_ENUM.CIE_LAST];
				// Each index comes from the enum, so the array order matches the field order of
				// the CBFlags layer.
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblCBFlags, "IBCFCB", ref ccfIUNITs[(int)CCF_IUNIT_ENUM.CIE_IBCFCB]);
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblCBFlags, "ILPFCB", ref ccfIUNITs[(int)CCF_IUNIT_ENUM.CIE_ILPFCB]);
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblCBFlags, "IRIVCB", ref ccfIUNITs[(int)CCF_IUNIT_ENUM.CIE_IRIVCB]);
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblCBFlags, "IWELCB", ref ccfIUNITs[(int)CCF_IUNIT_ENUM.CIE_IWELCB]);
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblCBFlags, "IDRNCB", ref ccfIUNITs[(int)CCF_IUNIT_ENUM.CIE_IDRNCB]);
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblCBFlags, "IGHBCB", ref ccfIUNITs[(int)CCF_IUNIT_ENUM.CIE_IGHBCB]);
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblCBFlags, "IRCHCB", ref ccfIUNITs[(int)CCF_IUNIT_ENUM.CIE_IRCHCB]);
				ArcHydroGW.Utilities.GPUtils.QuerySingleField(tblCBFlags, "IEVTCB", ref ccfIUNITs[(int)CCF_IUNIT_ENUM.CIE_IEVTCB]);

                int[] ccfUniqueIUNITs = new int[(int)CCF_IUNIT_ENUM.CIE_LAST];
                int nUnique = 0;
                // For example, flags [0,40,40,0,0,0,0,0] give nUnique 1 and ccfIUNIT 40. Flags
                // [40,41,0,...] give nUnique 2, and the per-unit branch is taken.
                GetUniqueCcfFiles(ccfIUNITs, ccfUniqueIUNITs, out nUnique);
                if (1==nUnique)
                {
                    ccfIUNIT = ccfUniqueIUNITs[0];
                }

                // search NAMEFILE for file names and types
                string fnameHead ="";
                string fnameDrawdown = "";
                string fnameCcf = "";
                string[] fnamesCcfs;

                int fmtHead = 0;
                int fmtDrawdown = 0;
                int fmtCcf = 0;
                int[] fmtsCcfs;

                bool bUseHeadFile = false;
                bool bUseDrawdownFile = false;
                bool bUseCcfFile = false;

                // head
                if (bImportHeadFile)
                {
                    // With no NameFile row for the unit, the name stays "" and the format 0, which
                    // reports the binary error, and Use stays false. Path.Combine with an empty
                    // second part returns just the folder, but the false Use flag leaves the head
                    // file out of the import list.
                    GetNameFileInfo(headIUNIT, ref fnameHead, ref fmtHead, ref bUseHeadFile);
                    // The error is posted but execution carries on, so the remaining files are
                    // still looked up and imported.
                    if (fmtHead == 0)
                    {
                        message.AddError(2, "Arc Hydro Groundwater currently only reads solution files in binary format. Please change your Head file to be in binary format.");
                    }
                    // Rooted names such as "C:\x.hds" or "\x.hds" are kept as they are. Any other
                    // name is joined to the name file's folder.
                    if (!System.IO.Path.IsPathRooted(fnameHead))
                    {
                        fnameHead = System.IO.Path.Combine(strWorkingDirectory, fnameHead);
                    }
                }
                // drawdown
                if (bImportDrawdownFile)
                {
                    GetNameFileInfo(drawdownIUNIT, ref fnameDrawdown, ref fmtDrawdown, ref bUseDrawdownFile);
                    if (fmtDrawdown == 0)
                    {
                        message.AddError(2, "Arc Hydro Groundwater currently only reads solution files in binary format. Please change your Drawdown file to be in binary format.");
                    }
                    if (!System.IO.Path.IsPathRooted(fnameDrawdown))
                    {
                        fnameDrawdown = System.IO.Path.Combine(strWorkingDirectory, fnameDrawdown);
                    }
                }
                // ccf(s)
                fnamesCcfs = new String[(int)CCF_IUNIT_ENUM.CIE_LAST];
                fmtsCcfs = new int[(int)CCF_IUNIT_ENUM.CIE_LAST];
                bool[] ccfUseArray = new bool[(int)CCF_IUNIT_ENUM.CIE_LAST];

                // With zero unique units the else branch still runs and queries no unit, so the
                // names stay null.
                if (bImportFlowFile)
                {
                    // look for single combined CCF file first
                    if (nUnique == 1)
                    {
                        // The combined case: all budget flags write to one unit, so there is one
                        // file.
                        GetNameFileInfo(ccfIUNIT, ref fnameCcf, ref fmtCcf, ref bUseCcfFile);
                        if (fmtCcf == 0)
                        {
                            message.AddError(2, "Arc Hydro Groundwater currently only reads solution files in binary format. Please change your Ccf file to be in binary format.");
                        }
                        if (!System.IO.Path.IsPathRooted(fnameCcf))
                        {
                            fnameCcf = System.IO.Path.Combine(strWorkingDirectory, fnameCcf);
                        }
                    }
                    // otherwise look for individual ccf's
                    else
                    {
                        int i;
                        // With nUnique 0 this loop does not run. Slots from nUnique to 7 keep
                        // null, 0 and false.
                        for (i = 0; i < nUnique; ++i)
                        {
                            // Passing array elements by ref lets GetNameFileInfo write straight
                            // into slot i.
                            GetNameFileInfo(ccfUniqueIUNITs[i], ref fnamesCcfs[i], ref fmtsCcfs[i],
                                ref ccfUseArray[i]);
                            if (fmtsCcfs[i] == 0)
                            {
                                message.AddError(2, "Arc Hydro Groundwater currently only reads solution files in binary format. Please change your Ccf file to be in binary format.");
                            }
                            // A unit with no NameFile row keeps its null name.
                            if (fnamesCcfs[i] != null && !System.IO.Path.IsPathRooted(fnamesCcfs[i]))
                            {
                                fnamesCcfs[i] = System.IO.Path.Combine(strWorkingDirectory, fnamesCcfs[i]);
                            }
                        }
                    }
                }


                // print out the file names
                string strMsg = "";
                // Only files marked Use in NameFile are listed. The same flags decide which files
                // FillFileNamesAndTypes passes on.
                if (bUseHeadFile)
                {
                    strMsg += "Head solution file: " + fnameHead + '\n';
                }
                if (bUseDrawdownFile)
                {
                    strMsg += "Drawdown solution file: " + fnameDrawdown + '\n';
                }
                // The else branch also runs when nUnique is 0 or flow import is off. ccfUseArray
                // is then all false, so only the heading line is added.
                if (nUnique == 1)
                {
                    if (bUseCcfFile)
                    {
                        strMsg += "CCF solution file: " + fnameCcf + '\n';
                    }
                }
                else
                {
                    strMsg += "CCF solution files:\n";
                    for (int i = 0; i < (int)CCF_IUNIT_ENUM.CIE_LAST; ++i)
                    {
                        // A slot is listed when its Use flag is set. Slots whose unit had no
                        // NameFile row keep false and are skipped.
                        if (ccfUseArray[i] && fnamesCcfs[i] != "")
                        {
                            strMsg += fnamesCcfs[i];
                            strMsg += '\n';
                        }
                    }
                    message.AddMessage(strMsg);
                }

                // write file names to output
                message.AddMessage(strMsg);

                string[] outputFileNames = null;
                string[] outputFileTypes = null;
                // bImportFlowFile ? nUnique : 0 keeps CCF files out of the list when flow import
                // is off, even when CBFlags names units.
                FillFileNamesAndTypes(
                    bUseHeadFile,
                    bUseDrawdownFile,
                    bUseCcfFile,
                    ccfUseArray,
                    fnameHead,
                    fnameDrawdown,
                    fnameCcf,
                    fnamesCcfs,
                    bImportFlowFile ? nUnique : 0,
                    out outputFileNames,
                    out outputFileTypes);

                // The importer receives the parallel name and type arrays, the four destination
                // tables and message for progress and errors. After it returns, the configuration
                // node is written back to m_ahdName.
                MfOutputImporter importer = new MfOutputImporter();
                importer.Run(
                    outputFileNames,
                    outputFileTypes,
                    tblOutputTime,
                    tblOutputHead,
                    tblOutputDrawdown,
                    tblOutputFlow,
                    message);


                // save xml file before exiting
                ((ApFramework9._ApXmlMgr)m_apProgMgr.pXMLMgr).SaveNode2File(ref m_ahdName, ref m_configNodeName);      //ahd;node
            }  
			catch(Exception ex) 
			{
				// Every exception, including one from the importer or from Convert in the NameFile
				// lookup, is reported here as a single error.
				message.AddError(2, ex.Message);
			}

		
		}
 
        /// <summary>
        /// Full name of the function
        /// </summary>
        public IName FullName
        {
            get
            {
                // The factory is asked for the name registered as "ImportModflowOutput", the same
                // string that Name returns.
                IGPFunctionFactory gpFunctionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)gpFunctionFactory.GetFunctionName("ImportModflowOutput");
            }
        }

        /// <summary>
        /// Used to provide specialized render info for parameters
        /// </summary>
        /// <param name="pParam"></param>
        /// <returns></returns>
        public object GetRenderer(IGPParameter pParam)
        {
            // No custom renderer, so each parameter uses the default rendering.
            return null;
        }

        /// <summary>
        /// Assists in context-sensitive help by integrating into the help file
        /// </summary>
        public int HelpContext
        {
            get
            {
                // Context id within the help file that HelpFile names.
                return m_HelpContextID;
            }
        }

        /// <summary>
        /// Name of the compiled help file, paired with HelpContext.
        /// </summary>
        public string HelpFile
        {
            get
            {
                return m_szHelpFile;
            }
        }

        /// <summary>
        /// Function availability
        /// </summary>
        public bool IsLicensed()
        {
            // Returns true unconditionally, so the tool is always reported as licensed.
            return true;
        }

        /// <summary>
        /// Metadata file of the tool
        /// </summary>
        public string MetadataFile
        {
            get
            {
                // The metadata file name returned to geoprocessing.
                return m_metadatafile ;
	    
            }
        }

        /// <summary>
        /// Function Name called to execute the geoprocessing function
        /// </summary>
		public string Name
        {
            get
            {
                // The name used to call the tool. It must stay equal to the string in FullName and
                // to the factory's registration.
                return "ImportModflowOutput";
            }
        }

        /// <summary>
        /// Parameter/output information for the function
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                // Any exception is swallowed and null is returned instead of a parameter list.
                try
                {
                    // Both values are cast to string, so a non-string environment value throws and
                    // ends in a null result.
                    this.m_ahdName = (string)this.m_gp.GetEnvironmentValue("ahgwdocument");
                    this.m_ahProjName = (string)this.m_gp.GetEnvironmentValue("ahgwprojectname");
                    // A missing or empty document path falls back to the path from GWConfig.
                    if (this.m_ahdName == null || this.m_ahdName.Length == 0)
                    {
                        this.m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    }
                    if (this.m_ahProjName == null || this.m_ahProjName.Length == 0)
                    {
                        this.m_ahProjName = "";
                    }
                    // A new manager is created on every call, so each call reloads the XML and
                    // replaces the one that Execute will use.
                    this.m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    // LoadXml reads the document at m_ahdName and returns the configuration node
                    // name used by every lookup and by the final save.
                    this.m_configNodeName = this.m_apProgMgr.LoadXml(ref m_ahdName);


                    // Parameters are added in a fixed order: 0 to 2 are the switches, 3 to 10 the
                    // input tables and 11 to 14 the derived tables. Execute and Validate address
                    // them by these indexes, so reordering here breaks both.
                    IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();

                    // Boolean - ImportHead

                    IGPParameterEdit ipGPParamEdit;

                    // A required boolean with a coded-value domain, so it takes the keywords
                    // IMPORT_HEAD and NO_HEAD. The plain GPBoolean set here is replaced by the
                    // default value below.
                    ipGPParamEdit = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    ipGPParamEdit.DataType = new ESRI.ArcGIS.Geoprocessing.GPBooleanTypeClass();
                    ipGPParamEdit.Value = new ESRI.ArcGIS.Geoprocessing.GPBooleanClass();


                    string strTableName = "";

                    // CODED VALUE DOMAIN
                    IGPBoolean trueValue = new ESRI.ArcGIS.Geoprocessing.GPBooleanClass();
                    IGPBoolean falseValue = new ESRI.ArcGIS.Geoprocessing.GPBooleanClass();
                    trueValue.Value = true;
                    falseValue.Value = false;
                    IGPCodedValueDomain cvDomain = new ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass();
                    cvDomain.AddCode((IGPValue)trueValue, "IMPORT_HEAD");
                    cvDomain.AddCode((IGPValue)falseValue, "NO_HEAD");

                    ipGPParamEdit.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.
                        esriGPParameterDirectionInput;
                    ipGPParamEdit.DisplayName = "Import Head File";
                    ipGPParamEdit.Name = "import_head";
                    ipGPParamEdit.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.
                        esriGPParameterTypeRequired;
                    ipGPParamEdit.Domain = (IGPDomain)cvDomain;

                    // Head import defaults to true. Drawdown and flow default to false.
                    ipGPParamEdit.Value = (new ESRI.ArcGIS.Geoprocessing.GPBooleanTypeClass()).CreateValue("true");
                    parameters.Add(ipGPParamEdit);



                    // Boolean - ImportDrawdown

                    ipGPParamEdit = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    ipGPParamEdit.DataType = new ESRI.ArcGIS.Geoprocessing.GPBooleanTypeClass();
                    ipGPParamEdit.Value = new ESRI.ArcGIS.Geoprocessing.GPBooleanClass();


                    // CODED VALUE DOMAIN
                    trueValue = new ESRI.ArcGIS.Geoprocessing.GPBooleanClass();
                    falseValue = new ESRI.ArcGIS.Geoprocessing.GPBooleanClass();
                    trueValue.Value = true;
                    falseValue.Value = false;
                    cvDomain = new ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass();
                    cvDomain.AddCode((IGPValue)trueValue, "IMPORT_DRAWDOWN");
                    cvDomain.AddCode((IGPValue)falseValue, "NO_DRAWDOWN");

                    ipGPParamEdit.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.
                        esriGPParameterDirectionInput;
                    ipGPParamEdit.DisplayName = "Import Drawdown File";
                    ipGPParamEdit.Name = "import_drawdown";
                    ipGPParamEdit.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.
                        esriGPParameterTypeRequired;
                    ipGPParamEdit.Domain = (IGPDomain)cvDomain;

                    // Drawdown is off by default.
                    ipGPParamEdit.Value = (new ESRI.ArcGIS.Geoprocessing.GPBooleanTypeClass()).CreateValue("false");
                    parameters.Add(ipGPParamEdit);


                    // Boolean - ImportFlow

                    ipGPParamEdit = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                    ipGPParamEdit.DataType = new ESRI.ArcGIS.Geoprocessing.GPBooleanTypeClass();
                    ipGPParamEdit.Value = new ESRI.ArcGIS.Geoprocessing.GPBooleanClass();


                    // CODED VALUE DOMAIN
                    trueValue = new ESRI.ArcGIS.Geoprocessing.GPBooleanClass();
                    falseValue = new ESRI.ArcGIS.Geoprocessing.GPBooleanClass();
                    trueValue.Value = true;
                    falseValue.Value = false;
                    cvDomain = new ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass();
                    cvDomain.AddCode((IGPValue)trueValue, "IMPORT_FLOW");
                    cvDomain.AddCode((IGPValue)falseValue, "NO_FLOW");

                    ipGPParamEdit.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.
                        esriGPParameterDirectionInput;
                    ipGPParamEdit.DisplayName = "Import Flow File";
                    ipGPParamEdit.Name = "import_flow";
                    ipGPParamEdit.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.
                        esriGPParameterTypeRequired;
                    ipGPParamEdit.Domain = (IGPDomain)cvDomain;

                    // Flow is off by default.
                    ipGPParamEdit.Value = (new ESRI.ArcGIS.Geoprocessing.GPBooleanTypeClass()).CreateValue("false");
                    parameters.Add(ipGPParamEdit);

                    //
                    // Input Tables
                    //
                    ApFramework9.ApLayer pLayer;
                    // If the configuration has no layer for a tag, the whole method returns null,
                    // and no parameter list is produced. strTableName is reused for every lookup
                    // and its value is not read here.
                    pLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref this.m_apProgMgr, this.m_configNodeName, this.m_ahProjName,
                        "MDFGlobals", ref strTableName); //what's in XML
                    if (pLayer == null) return null;
                    // The parameter is built from the configured layer, and only its display name
                    // and category are changed here.
                    ipGPParamEdit = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pLayer,
                        "in_mdfglobals_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired); //for GP parameters
                    ipGPParamEdit.DisplayName = "Input MDFGlobals Table";
                    // Categories group the parameters in the tool dialog: global settings, output
                    // control and output tables.
                    ipGPParamEdit.Category = "Global Settings / Name File";
                    parameters.Add(ipGPParamEdit);

                    pLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref this.m_apProgMgr, this.m_configNodeName, this.m_ahProjName,
                        "NAMEFILE", ref strTableName); //what's in XML
                    if (pLayer == null) return null;
                    ipGPParamEdit = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pLayer,
                        "in_name_file_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired); //for GP parameters
                    ipGPParamEdit.DisplayName = "Input NameFile Table";
                    ipGPParamEdit.Category = "Global Settings / Name File";
                    parameters.Add(ipGPParamEdit);

                    pLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref this.m_apProgMgr, this.m_configNodeName, this.m_ahProjName,
                        "OCVARS", ref strTableName); //what's in XML
                    if (pLayer == null) return null;
                    ipGPParamEdit = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pLayer,
                        "in_ocvars_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired); //for GP parameters
                    ipGPParamEdit.DisplayName = "Input OCVars Table";
                    ipGPParamEdit.Category = "Output control";
                    parameters.Add(ipGPParamEdit);

                    pLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref this.m_apProgMgr, this.m_configNodeName, this.m_ahProjName,
                        "CBFlags", ref strTableName); //what's in XML
                    if (pLayer == null) return null;
                    ipGPParamEdit = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pLayer,
                        "in_cbflags_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired); //for GP parameters
                    ipGPParamEdit.DisplayName = "Input CBFlags Table";
                    ipGPParamEdit.Category = "Output control";
                    parameters.Add(ipGPParamEdit);


                    pLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref this.m_apProgMgr, this.m_configNodeName, this.m_ahProjName,
                        "OUTPUTTIME", ref strTableName); //what's in XML
                    if (pLayer == null) return null;
                    ipGPParamEdit = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pLayer,
                        "in_time_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired); //for GP parameters
                    ipGPParamEdit.DisplayName = "Input OutputTime Table";
                    ipGPParamEdit.Category = "Output tables";
                    parameters.Add(ipGPParamEdit);

                    pLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref this.m_apProgMgr, this.m_configNodeName, this.m_ahProjName,
                        "OUTPUTHEAD", ref strTableName); //what's in XML
                    if (pLayer == null) return null;
                    ipGPParamEdit = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pLayer,
                        "in_head_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired); //for GP parameters
                    ipGPParamEdit.DisplayName = "Input OutputHead Table";
                    ipGPParamEdit.Category = "Output tables";
                    parameters.Add(ipGPParamEdit);

                    pLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref this.m_apProgMgr, this.m_configNodeName, this.m_ahProjName,
                        "OUTPUTDRAWDOWN", ref strTableName); //what's in XML
                    if (pLayer == null) return null;
                    ipGPParamEdit = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pLayer,
                        "in_drawdown_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired); //for GP parameters
                    ipGPParamEdit.DisplayName = "Input OutputDrawdown Table";
                    ipGPParamEdit.Category = "Output tables";
                    parameters.Add(ipGPParamEdit);

                    pLayer = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetApLayer(ref this.m_apProgMgr, this.m_configNodeName, this.m_ahProjName,
                        "OUTPUTFLOW", ref strTableName); //what's in XML
                    if (pLayer == null) return null;
                    ipGPParamEdit = ESRI.APWR.ArcHydroGPTools.ApConfigGP.GetGPParameterFromApLayer("", pLayer,
                        "in_flow_table", esriGPParameterDirection.esriGPParameterDirectionInput,
                        esriGPParameterType.esriGPParameterTypeRequired); //for GP parameters
                    ipGPParamEdit.DisplayName = "Input OutputFlow Table";
                    ipGPParamEdit.Category = "Output tables";
                    parameters.Add(ipGPParamEdit);


                    // Derived Tables

                    // OutTimeTable
                    ipGPParamEdit = GWConfig.GWConfig.GetGPParameterDerivedTableClass("out_time_table", "Output OutputTime Table");
                    parameters.Add(ipGPParamEdit);

                    ipGPParamEdit = GWConfig.GWConfig.GetGPParameterDerivedTableClass("out_head_table", "Output Head Table");
                    parameters.Add(ipGPParamEdit);

                    ipGPParamEdit = GWConfig.GWConfig.GetGPParameterDerivedTableClass("out_drawdown_table", "Output Drawdown Table");
                    parameters.Add(ipGPParamEdit);

                    ipGPParamEdit = GWConfig.GWConfig.GetGPParameterDerivedTableClass("out_flow_table", "Output Flow Table");
                    parameters.Add(ipGPParamEdit);

                    return parameters;
                }
                catch (Exception)
                {
                }

                // Reached only after an exception.
                return null;
            }
        }

        /// <summary>
        /// Standard validation comes first. Only when it reports no error are the four output
        /// tables checked against their derived outputs.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            if (m_Parameters == null)
            {
                // ParameterInfo returns null on failure, and in that case m_Parameters stays null
                // and is rebuilt on the next call.
                m_Parameters = this.ParameterInfo;
            }

            // This call passes updateValues through and true for the fourth argument, while
            // Execute passes false for both.
            IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            // The messages object is read through IGPMessage so that IsError can be checked once
            // for the whole set.
            IGPMessage msg = (IGPMessage)validateMsgs;

            if (msg.IsError())
            {
                return validateMsgs;
            }

            // Each check gets the input table's index and the index of its derived output. The
            // post-increments move both indexes forward together.
            ImportMfOutputUtils utils = new ImportMfOutputUtils();
            // Parameters 7 to 10 are the time, head, drawdown and flow tables. The matching derived
            // outputs sit four places later, at 11 to 14.
            int pidx = 7;
            int vidx = 7 + 4;
            utils.ValidateOutputTimeTable(paramvalues, pidx++, vidx++);
            utils.ValidateOutputHeadTable(paramvalues, pidx++, vidx++);
            utils.ValidateOutputDrawdownTable(paramvalues, pidx++, vidx++);
            utils.ValidateOutputFlowTable(paramvalues, pidx++, vidx++);

            return validateMsgs;
        }
	}
}
