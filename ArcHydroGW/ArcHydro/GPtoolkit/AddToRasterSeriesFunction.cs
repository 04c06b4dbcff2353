/*
 * Geoprocessing tool that imports one raster into an existing raster catalog and then writes a
 * start date, and optionally an end date, into the new catalog row. ParameterInfo defines seven
 * parameters by position: raster, catalog, start field, start date, end field, end date and
 * derived output catalog. Validate and Execute read the parameters by those same indices. Validate
 * caches the parameter definitions in m_Parameters, checks that the start date is not after the
 * end date, and copies the catalog into the output slot. Execute reuses m_Parameters for its own
 * validation, runs two system geoprocessing tools, then finds the imported row whose date fields
 * are still null and writes the dates into it.
 */
using System;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;

using ArcHydroGW.GPFactory;
using ESRI.ArcGIS.DataSourcesRaster;

namespace ArcHydroGW.ArcHydro.GPtoolkit
{
    /// <summary>
    /// The class is exposed to COM with a fixed GUID and ProgId, so the geoprocessing framework can
    /// create it by those identifiers.
    /// </summary>
    [Guid("d34f38b2-f6d2-48c6-a598-0c5b4614448e")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ArcHydro.GPtoolkit.AddToRasterSeriesFunction")]
    public class AddToRasterSeriesFunction : IGPFunction
    {
        /// <summary>
        /// Holds the parameter definitions from ParameterInfo. It is filled lazily on the first
        /// Validate call and then passed to InternalValidate by both Validate and Execute.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Shared helper used to unpack parameter values, open datasets, find fields and run
        /// internal validation; it is created once per instance.
        /// </summary>
        private IGPUtilities m_GPUtilities;

        /// <summary>
        /// The tool name is returned by Name and is also the key FullName uses to ask the function
        /// factory for this tool's name object.
        /// </summary>
        private string m_ToolName = "AddToRasterSeries";
        private string m_metadatafile = "AddToRasterSeries.xml";

        /// <summary>
        /// Help topic ID and help file, reported through HelpContext and HelpFile.
        /// </summary>
        private int m_HelpContextID = 7320000;
        private string m_szHelpFile = "ArcHydroGW.chm";

        public AddToRasterSeriesFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
        }


        #region IGPFunction Members

        /// <summary>
        /// Returning null means no custom dialog, so the framework builds its default tool dialog
        /// from ParameterInfo.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Add to Raster Series"; }
          
        }
       
        

        /// <summary>
        /// The tool proceeds only when internal validation, run with updateValues false, reports no
        /// error. If the raster, the catalog or the start field can't be opened, it adds an error
        /// and returns before anything is imported.
        /// </summary>
        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            IGeoProcessor gp = new GeoProcessorClass();
            string stemp;
        
            IGPMessages msgValidate = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            // The message list is cast to IGPMessage so that IsError can report whether validation
            // collected any error.
            IGPMessage err = msgValidate as IGPMessage;
            if (!err.IsError())
            {
                //We know these parameters must exist because we've set their minimum cardinality to 1.
                //Input Raster
                IGPParameter inputParameter = paramvalues.get_Element(0) as IGPParameter;
                IGPValue inputValue = m_GPUtilities.UnpackGPValue(inputParameter); //Raster or Raster Catalog
                // OpenDataset returns null when the value can't be opened, which ends the tool
                // with an error.
                ESRI.ArcGIS.Geodatabase.IDataset inputRasterDataset = m_GPUtilities.OpenDataset(inputValue);
                if (inputRasterDataset == null)
                {
                    message.AddError(2, "Could not open input raster dataset.");
                    return;
                }

                //we know the parameter for input Raster Catalog must exist because it's a required field
                inputParameter = paramvalues.get_Element(1) as IGPParameter;
                IGPValue rastercatalogValue = m_GPUtilities.UnpackGPValue(inputParameter);
                ESRI.ArcGIS.Geodatabase.IDataset rastercatalogDataset = m_GPUtilities.OpenDataset(rastercatalogValue);
                // The catalog must open as a table; a null from OpenDataset or a failed cast both
                // leave null here.
                ESRI.ArcGIS.Geodatabase.ITable rasterCatlog = rastercatalogDataset as ESRI.ArcGIS.Geodatabase.ITable;
                if (rasterCatlog == null)
                {
                    message.AddError(2, "Could not open the raster catalog");
                    return;
                }

                //Input field - Start Date.
                inputParameter = paramvalues.get_Element(2) as IGPParameter;
                stemp = inputParameter.Value.GetAsText();
                // The start date field is looked up among the catalog's fields by the text of
                // parameter 2.
                ESRI.ArcGIS.Geodatabase.IField inputField = m_GPUtilities.FindField(rastercatalogValue, stemp);
                if (inputField == null)
                {
                    message.AddError(2, "Could not open input field.");
                    return;
                }

                // The start date is kept as the text form of the GP date value, and that string is
                // what gets written into the field later.
                inputParameter = paramvalues.get_Element(3) as IGPParameter;
                stemp = inputParameter.Value.GetAsText();
                string start_date = stemp;

                //OPTIONAL Input field - End Date.
                inputParameter = paramvalues.get_Element(4) as IGPParameter;
                stemp = inputParameter.Value.GetAsText();
                // The end date field is optional. When FindField finds nothing, inputField2 is
                // null, and only the start field is checked and written.
                IField inputField2 = m_GPUtilities.FindField(rastercatalogValue, stemp);
                inputParameter = paramvalues.get_Element(5) as IGPParameter;
                stemp = inputParameter.Value.GetAsText();
                string end_date = stemp;

                // The catalog's workspace path comes from its full name object. The catalog path
                // is then built as workspace path, backslash, catalog name.
                IName rastercatlogIName = rastercatalogDataset.FullName;
                IDatasetName rastercatlogIDSName = rastercatlogIName as IDatasetName;
                string catalog_WS_PathName = rastercatlogIDSName.WorkspaceName.PathName;

                // Both paths join a workspace path and a dataset name with a backslash; for
                // example, workspace W and raster R give W\R.
                string input_rasterPathnames = inputRasterDataset.Workspace.PathName + "\\" + inputRasterDataset.Name;
                string output_rastercatalogPathnames = catalog_WS_PathName + "\\" + rastercatlogIDSName.Name;

                // convert the input raster to the location of the catalog
                IVariantArray args = new ESRI.ArcGIS.esriSystem.VarArrayClass();
                args.Add(input_rasterPathnames);
                args.Add(output_rastercatalogPathnames);
                // RasterToGeodatabase_conversion receives the input raster path and the target
                // catalog path, and loads the raster into that catalog as a new row.
                gp.Execute("RasterToGeodatabase_conversion", args, null);

                // run Calculate Default Grid Index Tool just added data
                args = new ESRI.ArcGIS.esriSystem.VarArrayClass();
                args.Add(output_rastercatalogPathnames);
                // The catalog's grid index is recalculated after the load, with the catalog path
                // as the only argument.
                gp.Execute("CalculateDefaultGridIndex_management", args, null);

                // Reset the Start and End Dates
                string stmp;
                IWorkspace workspace = rastercatalogDataset.Workspace;
                IFeatureWorkspace featureWorkspace = (IFeatureWorkspace)workspace;
                // The catalog table is opened again by name from its workspace, and this table is
                // the one used for the row search and the update.
                ITable table = featureWorkspace.OpenTable(rastercatalogDataset.Name);

                IRow inputRow;
                ICursor originalCursor;
                IQueryFilter queryFilter;

                // Make Sure that only the Site-Specific Raster was selected.  Verify that there were not two of them
                int inputField_Index = table.FindField(inputField.Name);
                int inputField2_Index = -1;
                if (inputField2 != null) inputField2_Index = table.FindField(inputField2.Name);

                originalCursor = null;
                queryFilter = new QueryFilterClass();
                // Single quotes in the raster name are doubled to keep them inside the SQL
                // literal; for example, a'b becomes a''b.
                string rasterName = inputRasterDataset.Name.Replace("'", "''");
                // The syntax of the null test depends on the workspace. When ComesFromFileGDB is
                // false the clause uses IsNull(field) = True, and when it is true the clause uses
                // field Is Null.
                bool bFromFileGDB = ComesFromFileGDB(workspace);
                if (bFromFileGDB == false)
                {
                    if (inputField2 == null)
                        stmp = @"Name = '" + rasterName + "' AND IsNull(" + inputField.Name + ") = " + "True";
                    else
                        stmp = @"Name = '" + rasterName + "' AND IsNull(" + inputField.Name + ") = " + "True" +
                            " AND IsNull(" + inputField2.Name + ") = " + "True";
                }
                else
                {
                    if (inputField2 == null)
                        stmp = @"Name = '" + rasterName + @"' AND " + inputField.Name + " Is Null";
                    else
                        stmp = @"Name = '" + rasterName + @"' AND " + inputField.Name +
                            " Is Null AND " + inputField2.Name + " Is Null";
                }
                // The clause matches only rows with the raster's name whose date fields are still
                // null, that is, rows not yet dated.
                queryFilter.WhereClause = stmp;
                originalCursor = table.Search(queryFilter, false);
                // More than one match makes the target row ambiguous, so the tool stops with
                // errors and writes no dates. Zero matches leave the loop with nothing to do.
                int nMatches = table.RowCount(queryFilter);
                if (nMatches > 1)
                {
                    message.AddError(2, "There is more than one raster with this name and Null dates in the catlaog.");
                    message.AddError(2, "Start and End Date fields were not updated.");
                    return;
                }

                // A row is written only if its start field, and its end field when present, read
                // as empty text. Convert.ToString turns a database null into an empty string.
                for (inputRow = originalCursor.NextRow(); inputRow != null && originalCursor != null; inputRow = originalCursor.NextRow())
                {
                    string sfield1 = Convert.ToString(inputRow.get_Value(inputField_Index));
                    string sfield2 = "";
                    if (inputField2_Index != -1)
                        sfield2 = Convert.ToString(inputRow.get_Value(inputField2_Index));
                    if (sfield1 == "" && sfield2 == "")
                    {
                        // The dates are written as the text taken from the date parameters, and
                        // Store commits each row on its own.
                        inputRow.set_Value(inputField_Index, start_date);
                        if (inputField2_Index != -1)
                            inputRow.set_Value(inputField2_Index, end_date);
                        inputRow.Store();
                    }
                }

            }

        }

        /// <summary>
        /// The name object is built on each access from the function factory, using m_ToolName as
        /// the lookup key.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                IGPFunctionFactory gpFunctionFactory = new AHFunctionFactory();
                return (IName)gpFunctionFactory.GetFunctionName(m_ToolName);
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

        /// <summary>
        /// No license check is made; the tool always reports itself as licensed.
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
            get
            {
                return m_ToolName;
            }
           
        }

        /// <summary>
        /// A new array is built on every access. The order of the Add calls fixes indices 0 to 6,
        /// which Validate and Execute read with get_Element, so any reordering here must be matched
        /// there.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get {
                IArray parameterArray = new ESRI.ArcGIS.esriSystem.ArrayClass();

                //0 Raster Input (Required Parameter)
                IGPParameterEdit inputParameter = new GPParameterClass();
                inputParameter.DataType = new GPRasterLayerTypeClass();
                inputParameter.Value = new GPRasterLayerClass();
                inputParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputParameter.DisplayName = "Input Raster Dataset";
                inputParameter.Name = "in_raster";
                inputParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameterArray.Add(inputParameter);

                //1 Input Regional Raster Catalog
                inputParameter = new GPParameterClass();
                inputParameter.DataType = new GPRasterCatalogLayerTypeClass();
                inputParameter.Value = new GPRasterCatalogLayerClass();
                inputParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputParameter.DisplayName = "Destination Raster Catalog";
                inputParameter.Name = "in_catalog";
                inputParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameterArray.Add(inputParameter);

                //2 Field Parameter 1 - Start Date
                inputParameter = new GPParameterClass();
                // Field parameters use a FieldType choice list. The dependency on in_catalog makes
                // the framework offer the catalog's fields, and the domain limits those choices to
                // string and date fields.
                IGPChoiceList gpChoiceList = new FieldTypeClass();
                inputParameter.DataType = gpChoiceList as ESRI.ArcGIS.Geodatabase.IGPDataType;
                inputParameter.Value = new FieldClass();
                IGPFieldDomain gpFieldDomain = new GPFieldDomainClass();
                gpFieldDomain.AddType(esriFieldType.esriFieldTypeString); //include string fields
                gpFieldDomain.AddType(esriFieldType.esriFieldTypeDate); //include date fields
                inputParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputParameter.DisplayName = "Start Date Field";
                inputParameter.Name = "start_date_field";
                inputParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                inputParameter.AddDependency("in_catalog");
                inputParameter.Domain = gpFieldDomain as IGPDomain;
                parameterArray.Add(inputParameter);

                //3 Value Field 1 - Start Date
                inputParameter = new GPParameterClass();
                // The start date is a required GP date, and its text form is what Execute writes
                // into the start field.
                inputParameter.DataType = new GPDateTypeClass();
                inputParameter.Value = new GPDateClass();
                inputParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputParameter.DisplayName = "Start Date";
                inputParameter.Name = "start_date";
                inputParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameterArray.Add(inputParameter);

                //4 Field Parameter 2 - End Date -Optional
                inputParameter = new GPParameterClass();
                gpChoiceList = new FieldTypeClass();
                inputParameter.DataType = gpChoiceList as ESRI.ArcGIS.Geodatabase.IGPDataType;
                inputParameter.Value = new FieldClass();
                gpFieldDomain = new GPFieldDomainClass();
                gpFieldDomain.AddType(esriFieldType.esriFieldTypeString); //include string fields
                gpFieldDomain.AddType(esriFieldType.esriFieldTypeDate); //include date fields
                inputParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputParameter.DisplayName = "End Date Field";
                inputParameter.Name = "end_date_field";
                // The end field and the end date at index 5 are optional, so Validate and Execute
                // may find them empty.
                inputParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                inputParameter.AddDependency("in_catalog");
                inputParameter.Domain = gpFieldDomain as IGPDomain;
                parameterArray.Add(inputParameter);

                //5 Value Field 2 - End Date - Optional
                inputParameter = new GPParameterClass();
                inputParameter.DataType = new GPDateTypeClass();
                inputParameter.Value = new GPDateClass();
                inputParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputParameter.DisplayName = "End Date";
                inputParameter.Name = "end_date";
                inputParameter.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                parameterArray.Add(inputParameter);

                //6 Output Raster Catalog
                IGPParameterEdit portalDest = new GPParameterClass();
                portalDest.DataType = new GPRasterCatalogLayerTypeClass();
                portalDest.Value = new GPRasterCatalogLayerClass();
                portalDest.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                portalDest.DisplayName = "Output Raster Catalog";
                portalDest.Name = "out_catalog";
                // This derived output is never set by the user; Validate copies the input catalog
                // into it so the tool reports the catalog as its output.
                portalDest.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                parameterArray.Add(portalDest);

                return parameterArray;

            }
        }


        /// <summary>
        /// On its first call, Validate caches ParameterInfo in m_Parameters. It then runs internal
        /// validation with the caller's updateValues flag, adds its own date-order check and fills
        /// the derived output.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            if (m_Parameters == null)
                m_Parameters = ParameterInfo;

            IGPMessages message = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            //Start and End Date.
            IGPParameter sDatep = paramvalues.get_Element(3) as IGPParameter;
            IGPValue sDate = m_GPUtilities.UnpackGPValue(sDatep);
            IClone cSDate = (IClone)sDate;
            IGPValue cCSDate = (IGPValue)cSDate.Clone();
            string s1;
            s1 = cCSDate.GetAsText();

            IGPParameter eDatep = paramvalues.get_Element(5) as IGPParameter;
            IGPValue eDate = m_GPUtilities.UnpackGPValue(eDatep);
            IClone cEDate = (IClone)eDate;
            IGPValue cCEDate = (IGPValue)cEDate.Clone();
            string s2;
            s2 = cCEDate.GetAsText();

            string tmpMessage;
            // The order check runs only when both dates have text; if either is empty, no error is
            // added. For example, a start later than the end adds "Start Date is after the End
            // Date", while text Convert.ToDateTime can't parse adds the exception message instead.
            if (s1 != "" && s2 != "")
            {
                try
                {
                    DateTime dt = Convert.ToDateTime(s1);
                    DateTime dt2 = Convert.ToDateTime(s2);
                    if (dt > dt2)
                    {
                        tmpMessage = "Start Date is after the End Date";
                        message.AddError(2, tmpMessage);
                    }
                }
                catch (System.Exception e)
                {
                    message.AddError(2, e.Message);
                }
            }

            //copy the input Raster Catalog value to the Output Parameter Raster Catalog
            IGPParameter catLayerp = paramvalues.get_Element(1) as IGPParameter;
            IGPValue catLayerVal = m_GPUtilities.UnpackGPValue(catLayerp);
            IClone cCatLayerVal = (IClone)catLayerVal;
            IGPValue cCCatLayerVal = (IGPValue)cCatLayerVal.Clone();
            catLayerp = paramvalues.get_Element(6) as IGPParameter;
            m_GPUtilities.PackGPValue(cCCatLayerVal, catLayerp);

            IGPMessage err = message as IGPMessage;
            if (err.IsError())
            {
                return message;
            }
            return message;
        }


        /// <summary>
        /// Returns true only when the workspace factory's class ID, as a string, equals the fixed
        /// class ID held in uID1. Execute uses the result to choose the null-test syntax of its
        /// where clause.
        /// </summary>
        protected bool ComesFromFileGDB(IWorkspace a_WS)
        {
            bool retVal = false;
            ESRI.ArcGIS.esriSystem.UID uID1 = new UIDClass();
            uID1.Value = "{71FE75F0-EA0C-4406-873E-B7D53748AE7E}";
            UID uID2 = (UID)a_WS.WorkspaceFactory.GetClassID();
            string s1 = uID1.Value.ToString();
            string s2 = uID2.Value.ToString();
            if (s1 == s2) retVal = true;

            return retVal;
        }
        #endregion
    }
}
