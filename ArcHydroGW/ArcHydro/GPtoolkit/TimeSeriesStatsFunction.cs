/*
 * Summarises the time series values of each feature and attaches the summaries to a copy of the
 * features. ParameterInfo builds the parameter definitions, which Validate and Execute each build
 * and cache in m_Parameters on first use. Validate also requires the features and the time series
 * table to share one workspace. Execute builds a where clause from the helpers and makes a query
 * table joining the two inputs. It then runs Statistics on that table with the identifier as case
 * field, copies the features to the output, joins the matching statistics fields back by
 * identifier and deletes the intermediate statistics table; any exception in that chain becomes
 * one error message.
 */
using System;
using System.Linq;

namespace ArcHydroGW.ArcHydro.GPtoolkit
{
	using ESRI.ArcGIS.esriSystem;			//IArray
	using ESRI.ArcGIS.Geoprocessing;		//IGPFunction
	using ESRI.ArcGIS.Geodatabase;
	using ESRI.ArcGIS.Framework;
    using ESRI.ArcGIS.DataSourcesFile;

    using ESRI.ArcGIS.DataManagementTools;

    using ArcHydroGW;
	using System.Reflection;
	using ArcHydroGW.Utilities;
    using System.Runtime.InteropServices;

    [Guid("d789a351-5de0-412d-b46a-bb10e966641b")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ArcHydro.GPtoolkit.TimeSeriesStatsFunction")]

    public class TimeSeriesStatsFunction  : IGPFunction
    {
        /// <summary>
        /// Parameter definitions built on the first Validate or Execute; both check the incoming
        /// values against them through InternalValidate.
        /// </summary>
        private IArray m_Parameters;
        private IGPUtilities m_GPUtilities;
        /// <summary>
        /// Returned by Name and looked up in the function factory by FullName, so the factory has
        /// to know the tool under this exact string.
        /// </summary>
        private string m_ToolName = "MakeTimeSeriesStatistics";
        private string m_metadatafile = "MakeTimeSeriesStatistics.xml";
        private int m_HelpContextID = 7320001;
        private string m_szHelpFile = "ArcHydroGW.chm";
        /// <summary>
        /// Statistic keywords offered in the statistic list and searched for by GetStatisticsArray.
        /// Their order here fixes the order of the statistics fields, and each keyword is passed as
        /// written to Statistics_analysis.
        /// </summary>
        private string[] m_szStatistics = new string[] { "MEAN", "MIN", "MAX", "STD", "SUM" };

        public TimeSeriesStatsFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
        }

        #region IGPFunction Members

        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            // No custom dialog class is supplied.
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Make Time Series Statistics"; }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // A new factory is created on each call and asked for the name registered under
                // m_ToolName.
                IGPFunctionFactory pFactory = new GPFactory.AHFunctionFactory();
                return (IName)(pFactory.GetFunctionName(m_ToolName));
            }
        }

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

        public bool IsLicensed()
        {
            // Reports the tool as licensed without any check.
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return m_ToolName; }
        }

        /// <summary>
        /// Summarises the time series of each feature: the time series rows of the chosen type (and
        /// date range) are joined to their features, the chosen statistics of the values field are
        /// computed per feature, and the features are copied to the output with one field per
        /// statistic. Parameter indexes follow the order of ParameterInfo.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // Execute may run on an instance that never ran Validate, so the definitions are built
            // here as well.
            if (m_Parameters == null)
                m_Parameters = ParameterInfo;
            // Values are checked with updateValues false, so they are not altered; any error stops
            // the tool before any data is read or written.
            IGPMessages gpmsg = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, true, envMgr);
            if (((IGPMessage)gpmsg).IsError())
            {
                message.AddError(2, "Invalid parameters.");
                return;
            }

            try
            {
                // Indexes follow the order in which ParameterInfo adds parameters, not their
                // DisplayOrder. For example, the date range sits at 10 and 11 although it is shown
                // sixth and seventh. The second index given to GetParamField is the index of the
                // parameter that the field depends on: 0 for the features and 2 for the table.
                IFeatureClass pFeatureClass = GPUtils.GetParamFeatureClass(paramvalues, 0);
                IDataset pFeatureDS = (IDataset)pFeatureClass;
                IField pUniqueIDField = GPUtils.GetParamField(paramvalues, 1, 0);
                ITable pTimeSeriesTable = GPUtils.GetParamTable(paramvalues, 2);
                IDataset pTimeSeriesDS = (IDataset)pTimeSeriesTable;
                IField pRelatedIDField = GPUtils.GetParamField(paramvalues, 3, 2);
                IField pDateField = GPUtils.GetParamField(paramvalues, 4, 2);
                IField pValueField = GPUtils.GetParamField(paramvalues, 5, 2);
                IField pTypeField = GPUtils.GetParamField(paramvalues, 6, 2);
                int tsType = GPUtils.GetParamInt(paramvalues, 7);
                string szOutFeatures = GPUtils.GetParamString(paramvalues, 8);
                // An empty statistic string yields all five keywords; see GetStatisticsArray.
                string[] stats = GetStatisticsArray(GPUtils.GetParamString(paramvalues, 9));
                string szStartDate = GPUtils.GetParamString(paramvalues, 10);
                string szEndDate = GPUtils.GetParamString(paramvalues, 11);

                string szFeatures = GPUtils.GetPathFromFeatures(pFeatureClass);
                string szTimeSeries = GPUtils.GetPathOfTable(pTimeSeriesTable);
                // The statistics table is created in the time series table's workspace; Validate
                // requires the features to be in the same one.
                string szWorkspace = pTimeSeriesDS.Workspace.PathName;

                // Join the time series rows of the type and date range to their features.
                string query = GetQueryDefWhereClause(pFeatureDS, pUniqueIDField, pTimeSeriesDS, pRelatedIDField);
                // Joined with AND, the full clause reads like "F.ID = TS.FID AND TS.TSType=3 AND
                // (TS.D>=#S#)" for features F, table TS, type 3 and only a start date S.
                query += " AND " + GetTimeSeriesWhereClause(pTimeSeriesDS, pTypeField, tsType, pDateField, szStartDate, szEndDate);
                string szQueryTable = pTimeSeriesDS.Name + "_QueryTable";
                IGeoProcessor gp = new GeoProcessorClass();
                IVariantArray args = new VarArrayClass();
                // MakeQueryTable takes both inputs as one semicolon-separated list, with
                // NO_KEY_FIELD, empty key and field arguments, and the where clause last as the
                // join condition. Rows of the query table carry fields qualified by table name,
                // which is why the later steps use "Table.Field" names.
                args.Add(szFeatures + ";" + szTimeSeries);
                args.Add(szQueryTable);
                args.Add("NO_KEY_FIELD");
                args.Add("");
                args.Add("");
                args.Add(query);
                gp.Execute("MakeQueryTable_management", args, null);
                message.AddMessage("Joined the time series to the features: " + query);

                // One row of statistics per feature.
                ESRI.ArcGIS.Geoprocessor.Geoprocessor gpTools = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
                // The workspace path plus feature name and the suffix go to GetUniqueFeaturesName.
                // The Substring drops the leading workspace path and one separator, which expects
                // the returned string to begin with szWorkspace followed by one character. The
                // full path is then rebuilt from the remaining name.
                string szStatsTable = szWorkspace + "\\" + GPUtils.GetUniqueFeaturesName(gpTools, szWorkspace + "\\" + pFeatureDS.Name, "TSStats").Substring(szWorkspace.Length + 1);
                // Qualified with the feature class name because the query table's fields are
                // qualified.
                string szCaseField = pFeatureDS.Name + "." + pUniqueIDField.Name;
                args = new VarArrayClass();
                args.Add(szQueryTable);
                args.Add(szStatsTable);
                // With value field TSValue on table TS and statistics MEAN and MAX this passes
                // "TS.TSValue MEAN;TS.TSValue MAX".
                args.Add(GetStatisticsFields(pTimeSeriesDS.Name + "." + pValueField.Name, stats));
                args.Add(szCaseField);
                // The statistics table gets one row per distinct identifier value among the
                // matched query rows; features with no matching time series rows get no row.
                gp.Execute("Statistics_analysis", args, null);

                // The output features carry the statistics fields of their own identifier.
                args = new VarArrayClass();
                args.Add(szFeatures);
                args.Add(szOutFeatures);
                // The whole input feature class is copied; the statistics are added to the copy
                // afterwards.
                gp.Execute("CopyFeatures_management", args, null);

                // OpenTable needs the name relative to the workspace, so the same workspace prefix
                // and separator are stripped again.
                ITable pStatsTable = ((IFeatureWorkspace)pTimeSeriesDS.Workspace).OpenTable(szStatsTable.Substring(szWorkspace.Length + 1));
                string szStatsCaseField = "";
                string szStatsFields = "";
                // Scans the statistics table for the column holding the identifier and for the
                // columns holding the requested statistics. The identifier test runs first, so
                // that column is never also listed as a statistic. Matching statistics fields are
                // kept in table order and joined with semicolons; for example, "MEAN_TSValue" and
                // "MAX_TSValue" become "MEAN_TSValue;MAX_TSValue".
                for (int i = 0; i < pStatsTable.Fields.FieldCount; i++)
                {
                    string szName = pStatsTable.Fields.get_Field(i).Name;
                    // A column counts as the identifier when its stripped name equals the feature
                    // identifier name or its full name equals the qualified case field. If no
                    // column matches, szStatsCaseField stays empty and JoinField receives an empty
                    // join field.
                    if (StripTableFromFieldName(szName) == pUniqueIDField.Name || szName == szCaseField)
                        szStatsCaseField = szName;
                    else if (FieldNameContainsStatisticAndValueField(szName, stats, pValueField.Name))
                        szStatsFields += (szStatsFields.Length > 0 ? ";" : "") + szName;
                }
                args = new VarArrayClass();
                args.Add(szOutFeatures);
                args.Add(pUniqueIDField.Name);
                args.Add(szStatsTable);
                args.Add(szStatsCaseField);
                args.Add(szStatsFields);
                // JoinField adds the listed statistics fields to the output, matching the output's
                // identifier field against the statistics case field.
                gp.Execute("JoinField_management", args, null);

                args = new VarArrayClass();
                args.Add(szStatsTable);
                // The statistics table is only needed for the join. It is deleted here, which is
                // reached only when every earlier step ran without an exception.
                gp.Execute("Delete_management", args, null);
                message.AddMessage("Statistics " + szStatsFields + " written to " + szOutFeatures);
            }
            catch (Exception ex)
            {
                // Any exception thrown by the steps above, including a failed tool run, is
                // reported as one error with code 2, and the method returns normally.
                message.AddError(2, ex.Message);
            }
        }

        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get
            {
                // Parameters must be added in the index order that Execute reads. DisplayOrder
                // only sets the position in the dialog, so inserting or moving an Add shifts every
                // later index in Execute.
                IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();

                //Input Features --------------------------------

                IGPParameterEdit inputFeatureClass = new GPParameterClass();
                inputFeatureClass.DataType = new GPFeatureLayerTypeClass();
                inputFeatureClass.Value = new GPFeatureLayerClass() as IGPValue;
                inputFeatureClass.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputFeatureClass.DisplayName = "Input Features Related to Time Series Data";
                inputFeatureClass.Name = "in_features";
                inputFeatureClass.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                inputFeatureClass.DisplayOrder = 1;
                parameters.Add(inputFeatureClass);

                //Feature Identification Field -----------------------------------------

                IGPParameterEdit featureidfield = new GPParameterClass();
                // Reused for each field parameter below; each one receives a fresh domain object.
                IGPFieldDomain typeDomain;

                IGPChoiceList fieldtype = new FieldTypeClass();
                featureidfield.DataType = fieldtype as IGPDataType;
                featureidfield.Value = new FieldClass() as IGPValue;

                typeDomain = new GPFieldDomainClass();
                // The identifier may be an integer, OID, single, small integer, string or GUID
                // field; double fields are not offered.
                typeDomain.AddType(esriFieldType.esriFieldTypeInteger);
                typeDomain.AddType(esriFieldType.esriFieldTypeOID);
                typeDomain.AddType(esriFieldType.esriFieldTypeSingle);
                typeDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                typeDomain.AddType(esriFieldType.esriFieldTypeString);
                typeDomain.AddType(esriFieldType.esriFieldTypeGUID);

                featureidfield.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                featureidfield.DisplayName = "Unique Feature Identifier Field";
                featureidfield.Name = "feature_id";
                featureidfield.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                // The dependency makes the field list come from the chosen input features.
                featureidfield.AddDependency("in_features");
                featureidfield.Domain = typeDomain as IGPDomain;
                featureidfield.DisplayOrder = 2;
                parameters.Add(featureidfield);

                // Input Time Series Table

                IGPParameterEdit inputTable = new GPParameterClass();
                inputTable.DataType = new GPTableViewTypeClass();
                inputTable.Value = new GPTableViewClass() as IGPValue;
                inputTable.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputTable.DisplayName = "Input Time Series Table";
                inputTable.Name = "in_ts_table";
                inputTable.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                inputTable.DisplayOrder = 3;
                parameters.Add(inputTable);

                // Related Feature Id Field -----------------------------------------

                featureidfield = new GPParameterClass();

                fieldtype = new FieldTypeClass();
                featureidfield.DataType = fieldtype as IGPDataType;
                featureidfield.Value = new FieldClass() as IGPValue;

                typeDomain = new GPFieldDomainClass();
                typeDomain.AddType(esriFieldType.esriFieldTypeInteger);
                typeDomain.AddType(esriFieldType.esriFieldTypeOID);
                typeDomain.AddType(esriFieldType.esriFieldTypeSingle);
                typeDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                typeDomain.AddType(esriFieldType.esriFieldTypeString);
                typeDomain.AddType(esriFieldType.esriFieldTypeGUID);

                featureidfield.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                featureidfield.DisplayName = "Related Feature Identifier Field";
                featureidfield.Name = "rel_feature_id";
                featureidfield.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                // The related identifier is chosen from the time series table's fields and accepts
                // the same field types as the feature identifier.
                featureidfield.AddDependency("in_ts_table");
                featureidfield.Domain = typeDomain as IGPDomain;
                featureidfield.DisplayOrder = 4;
                parameters.Add(featureidfield);

                //Time Series Date Field -----------------------------------------

                IGPParameterEdit tsdatefield = new GPParameterClass();

                fieldtype = new FieldTypeClass();
                tsdatefield.DataType = fieldtype as IGPDataType;
                tsdatefield.Value = new FieldClass() as IGPValue;

                typeDomain = new GPFieldDomainClass();
                // Accepts string or date fields; GetTimeSeriesWhereClause builds the same literal
                // for both.
                typeDomain.AddType(esriFieldType.esriFieldTypeString);
                typeDomain.AddType(esriFieldType.esriFieldTypeDate);

                tsdatefield.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                tsdatefield.DisplayName = "Time Series Date Field";
                tsdatefield.Name = "ts_date_field";
                tsdatefield.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                tsdatefield.AddDependency("in_ts_table");
                tsdatefield.Domain = typeDomain as IGPDomain;
                tsdatefield.DisplayOrder = 5;
                parameters.Add(tsdatefield);

                // Time Series Values Field -----------------------------------------

                IGPParameterEdit tsvaluesfield = new GPParameterClass();

                fieldtype = new FieldTypeClass();
                tsvaluesfield.DataType = fieldtype as IGPDataType;
                tsvaluesfield.Value = new FieldClass() as IGPValue;

                // No domain is set here, so any field type of the table is offered as the values
                // field.
                tsvaluesfield.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                tsvaluesfield.DisplayName = "Time Series Values Field";
                tsvaluesfield.Name = "ts_values_field";
                tsvaluesfield.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                tsvaluesfield.AddDependency("in_ts_table");
                tsvaluesfield.DisplayOrder = 8;
                parameters.Add(tsvaluesfield);

                // Time Series Type Field -----------------------------------------

                IGPParameterEdit tstypefield = new GPParameterClass();

                fieldtype = new FieldTypeClass();
                tstypefield.DataType = fieldtype as IGPDataType;
                tstypefield.Value = new FieldClass() as IGPValue;

                typeDomain = new GPFieldDomainClass();
                typeDomain.AddType(esriFieldType.esriFieldTypeInteger);
                typeDomain.AddType(esriFieldType.esriFieldTypeOID);
                typeDomain.AddType(esriFieldType.esriFieldTypeSingle);
                typeDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                typeDomain.AddType(esriFieldType.esriFieldTypeString);
                typeDomain.AddType(esriFieldType.esriFieldTypeGUID);

                tstypefield.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                tstypefield.DisplayName = "Time Series Type Field";
                tstypefield.Name = "ts_type_field";
                tstypefield.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                tstypefield.AddDependency("in_ts_table");
                tstypefield.Domain = typeDomain as IGPDomain;
                tstypefield.DisplayOrder = 9;
                parameters.Add(tstypefield);

                // Time Series Type -------------------------------

                IGPParameterEdit tstype = new GPParameterClass();
                // A long value that GetTimeSeriesWhereClause writes unquoted after "=".
                tstype.DataType = new GPLongTypeClass();
                tstype.Value = new GPLongClass() as IGPValue;
                tstype.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                tstype.DisplayName = "Time Series Type";
                tstype.Name = "ts_type";
                tstype.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                tstype.Enabled = true;
                tstype.DisplayOrder = 10;
                parameters.Add(tstype);

                // Output Features --------------------------------

                IGPParameterEdit outputfc = new GPParameterClass();
                outputfc.DataType = new GPFeatureLayerTypeClass();
                outputfc.Value = new GPFeatureLayerClass() as IGPValue;
                outputfc.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                outputfc.DisplayName = "Output Feature Class";
                outputfc.Name = "out_features";
                outputfc.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                // The output parameter depends on the input features.
                outputfc.AddDependency("in_features");
                outputfc.DisplayOrder = 12;
                parameters.Add(outputfc);

                IGPParameterEdit tsstatsValues = new GPParameterClass();
                // The optional statistic list offers the keywords of m_szStatistics; Execute reads
                // its string at index 9.
                GPUtils.AddParameterStringListControl(tsstatsValues,
                  parameters,
                  "Statistic",
                  "statistic",
                  "",
                  esriGPParameterDirection.esriGPParameterDirectionInput,
                  esriGPParameterType.esriGPParameterTypeOptional,
                  11,
                  m_szStatistics);

                // start_date ------------------------------------------
                IGPParameterEdit startdate = new GPParameterClass();
                startdate.DataType = new GPDateTypeClass();
                startdate.Value = new GPDateClass() as IGPValue;
                startdate.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                startdate.DisplayName = "Start Date";
                startdate.Name = "start_date";
                // Both dates are optional; an empty value leaves that bound out of the where
                // clause.
                startdate.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                startdate.DisplayOrder = 6;
                parameters.Add(startdate);

                // end_date ------------------------------------------
                IGPParameterEdit enddate = new GPParameterClass();
                enddate.DataType = new GPDateTypeClass();
                enddate.Value = new GPDateClass() as IGPValue;
                enddate.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                enddate.DisplayName = "End Date";
                enddate.Name = "end_date";
                enddate.ParameterType = esriGPParameterType.esriGPParameterTypeOptional;
                enddate.DisplayOrder = 7;
                parameters.Add(enddate);

                return parameters;
            }
        }

        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            if (m_Parameters == null)
                m_Parameters = ParameterInfo;

            // Framework validation runs first; the workspace check below only appends to the
            // returned messages.
            IGPMessages msgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            IWorkspace pFeatureWS = null;
            IWorkspace pTimeSeriesWS = null;

            // The features at index 0 are unpacked and cloned, and the decoding works on the
            // clone.
            IGPParameter pParam = (IGPParameter)paramvalues.get_Element(0);
            IGPValue pGPFeatures = (IGPValue)m_GPUtilities.UnpackGPValue(pParam);

            IClone pClone = (IClone)pGPFeatures;
            IGPValue pGPFeaturesClone = (IGPValue)pClone.Clone();

            IFeatureClass pFeatureClass;
            IQueryFilter pQF;
            // An empty or undecodable input leaves its workspace null, which skips the workspace
            // check below.
            if (!pGPFeaturesClone.IsEmpty())
            {
                m_GPUtilities.DecodeFeatureLayer(pGPFeaturesClone, out pFeatureClass, out pQF);

                if (pFeatureClass != null)
                {
                    IDataset pFeatureDS = (IDataset)pFeatureClass;
                    pFeatureWS = pFeatureDS.Workspace;
                }
            }

            // The table at index 2 is opened as a dataset only to read its workspace.
            pParam = (IGPParameter)paramvalues.get_Element(2);
            IGPValue pGPInTimeSeriesTable = (IGPValue)m_GPUtilities.UnpackGPValue(pParam);

            pClone = (IClone)pGPInTimeSeriesTable;
            IGPValue pGPInTimeSeriesTableClone = (IGPValue)pClone.Clone();

            if (!pGPInTimeSeriesTableClone.IsEmpty())
            {
                IDataset pDataset = m_GPUtilities.OpenDataset(pGPInTimeSeriesTableClone);
                if (pDataset != null)
                    pTimeSeriesWS = pDataset.Workspace;
            }

            string msg;
            // An error is added only when both workspaces were resolved and they are different
            // object references.
            if (pFeatureWS != null && pTimeSeriesWS != null && pFeatureWS != pTimeSeriesWS)
            {
                msg = "Input features and time series table need ";
                msg += "to be in the same workspace.";
                msgs.AddError(2, msg);
            }

            IGPMessage pGPMessage = (IGPMessage)msgs;
            if (pGPMessage.IsError())
                return msgs;

            return msgs;
        }

        #endregion

        #region Helpers
        protected bool ComesFromFileGDB(IWorkspace a_WS)
        {
            // Compares the string form of the workspace factory's class ID with a fixed class ID
            // and is true only on exact string equality. The result picks the date literal style
            // in GetFormattedSQLDateString.
            bool bRes = (false);

            ESRI.ArcGIS.esriSystem.UID filegdbUID = new ESRI.ArcGIS.esriSystem.UIDClass();
            filegdbUID.Value = "{71FE75F0-EA0C-4406-873E-B7D53748AE7E}";

            // a_WS must be non-null, because its factory is read here.
            ESRI.ArcGIS.esriSystem.UID wss_clsid = a_WS.WorkspaceFactory.GetClassID();
            string s_wdk = filegdbUID.Value.ToString();
            string s_wss = wss_clsid.Value.ToString();
            if ((s_wdk == s_wss))
            {
                bRes = true;
            }

            return bRes;
        }

        protected string GetTimeSeriesWhereClause(IDataset timeSeriesDataset, 
            IField tsTypeField, 
            int tsType, 
            IField dateField, 
            string startdate,
            string enddate)
        {
            // Starts with "Table.TypeField=type" and appends a parenthesised range when either
            // date is given. For example, table TS, type field TSType, type 3, date field D and
            // start S with no end gives "TS.TSType=3 AND (TS.D>=#S#)". Both dates give "(TS.D>=...
            // AND TS.D<=...)".
            string query = "";

            // Both dates are formatted up front; an empty date formats to an empty string, and
            // that string is never used below.
            string szFullStartDate = GetFormattedSQLDateString(startdate, timeSeriesDataset.Workspace);
            string szFullEndDate = GetFormattedSQLDateString(enddate, timeSeriesDataset.Workspace);
            query = timeSeriesDataset.Name + "." + tsTypeField.Name + "=" + tsType;
            // startdate and enddate must be non-null, because their Length is read directly.
            if ((startdate.Length > 0) || (enddate.Length > 0))
            {
                query += " AND (";
                if (startdate.Length > 0)
                {
                    query += timeSeriesDataset.Name + "." + dateField.Name + ">=" + szFullStartDate;
                }
                if ((startdate.Length > 0) && (enddate.Length > 0))
                {
                    query += " AND ";
                }
                if (enddate.Length > 0)
                {
                    query += timeSeriesDataset.Name + "." + dateField.Name + "<=" + szFullEndDate;
                }
                query += ")";
            }

            return query;
        }

        protected string GetQueryDefWhereClause(IDataset featureDataset, IField uniqueIDField, IDataset summaryDataset, IField relatedIDField)
        {
            // Builds an equality of qualified names. For example, features F with field ID and
            // table TS with field FID give "F.ID = TS.FID". Execute appends the type and date
            // clause to this with AND.
            string query = featureDataset.Name + "." + uniqueIDField.Name + " = ";
            query += summaryDataset.Name + "." + relatedIDField.Name;

            return (query);
        }

        protected string GetFormattedSQLDateString(string szDate, IWorkspace pWS)
        {
            string szFullDate = "";

            // An empty date returns an empty string without touching the workspace.
            if (szDate.Length == 0)
            {
                return szFullDate;
            }

            // Workspaces that fail the class ID test get "#S#" and matching ones get "date 'S'".
            // szDate is inserted exactly as given, without parsing.
            bool bGDB = this.ComesFromFileGDB(pWS);
            if (!bGDB)
            {
                szFullDate = "#";
                szFullDate += szDate;
                szFullDate += "#";
            }
            else
            {
                szFullDate = "date '";
                szFullDate += szDate;
                szFullDate += "'";
            }

            return (szFullDate);
        }

        protected string StripTableFromFieldName(string s_Name)
        {
            string s_FieldName = "";

            // An empty name is returned unchanged.
            if (s_Name.Length == 0)
            {
                return s_Name;
            }

            // When StripAllButExtension yields nothing, the whole name is returned, so non-empty
            // input never gives an empty result.
            s_FieldName = StringHelper.StripAllButExtension(s_Name);
            if (s_FieldName.Length == 0)
            {
                s_FieldName = s_Name;
            }

            return s_FieldName;
        }

        protected string[] GetStatisticsArray(string a_value)
        {
            // The buffer is sized for every keyword; i counts the matches and fixes the length of
            // the result.
            string[] stVals = new string[m_szStatistics.Length];
            int i = 0;

            // An empty selection means every statistic, in list order.
            if (a_value.Length == 0)
            {
                stVals = m_szStatistics;
                i = m_szStatistics.Length;
            }
            else
            {
                // Each keyword is tested with a case-sensitive substring check in the order of
                // m_szStatistics, so the order of the input and any duplicates in it have no
                // effect. "MAX;MEAN" gives ["MEAN","MAX"], and "mean" gives an empty array.
                foreach (string stat in m_szStatistics)
                {
                    if (a_value.Contains(stat))
                    {
                        stVals[i] = stat;
                        i++;
                    }
                }
            }

            // Copies the first i entries so the result holds no unused slots.
            string[] results = new string[i];
            for (int j = 0; j < i; j++)
            {
                results[j] = stVals[j];
            }

            return results;
        }

        protected string GetStatisticsFields(string a_fieldname, string[] a_statistics)
        {
            string expression = "";

            // Produces "field STAT" pairs separated by semicolons. "TS.V" with ["MEAN","SUM"]
            // gives "TS.V MEAN;TS.V SUM", and an empty array gives an empty string.
            for (int i = 0; i < a_statistics.Length; i++)
            {
                if (i > 0)
                {
                    expression += ";";
                }
                expression += a_fieldname;
                expression += " ";
                expression += a_statistics[i];
            }

            return expression;
        }

        /// <summary>
        /// Checks if a string contains a statistic and the Value Field.
        /// </summary>
        /// <param name="a_FieldName">String (A_Statistic_TSValue for example)</param>
        /// <param name="a_tsValueField">String like TSValue (as defined in ts_values geoprocessing parameter)</param>
        /// <param name="a_stats_values">Sring that contains the different statistics (i.e. MEAN) that are meant to be summarized (outgoging from ts_stats_values geoprocessing parameter)</param>
        protected bool FieldNameContainsStatisticAndValueField(string a_FieldName, string[] a_stats_values, string a_tsValueField)
        {
            // Returns true at the first statistic whose keyword and the value field name both
            // appear in the field name, each tested as given and upper-cased. For example,
            // "MEAN_TSValue" with ["MEAN"] and "TSValue" is true, while "MEAN_Other" is false. An
            // empty statistics array always gives false.
            foreach (string stat in a_stats_values)
            {
                if (a_FieldName.Contains(stat) || a_FieldName.Contains(stat.ToUpper()))
                {
                    if (a_FieldName.Contains(a_tsValueField) || a_FieldName.Contains(a_tsValueField.ToUpper()))
                    {
                        return true;
                    }
                }                
            }
            return false;
        }

#endregion
    }
}
