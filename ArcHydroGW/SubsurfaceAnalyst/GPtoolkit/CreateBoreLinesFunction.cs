/*
 * A geoprocessing tool that turns borehole log rows into vertical 3D bore lines. ParameterInfo
 * declares eleven parameters in a fixed order. Validate caches those parameters and adds the
 * HydroID, TopElev and BotElev fields to the described output. Execute reads the parameters by the
 * same positions and adds the two elevation fields to the bore line class if they are missing. It
 * then, for each input point, queries the log table by the point's ID and inserts one two-vertex
 * polyline per log row. Validate fills m_Parameters and Execute validates against it, so Validate
 * has to run before Execute.
 */
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.DataManagementTools;

namespace ArcHydroGW.SubsurfaceAnalyst.GPtoolkit
{
    [Guid("47be7602-6d80-44f4-ba94-af0bdf2ae9e9")]
    [ProgId("SubsurfaceAnalyst.GPtoolkit.CreateBoreLinesFromWellsFunction")]
    [ClassInterface(ClassInterfaceType.None)]
    public class CreateBoreLinesFunction : IGPFunction {

        /// <summary>
        /// Names of the double fields that Execute adds to the bore line class and Validate adds to
        /// the described output; each new line stores its top and bottom Z values in them.
        /// </summary>
        const string m_BLTopElevName = "TopElev";
        const string m_BLBotElevName = "BotElev";

        /// <summary>
        /// Parameter definitions cached by Validate from ParameterInfo and reused by Execute for
        /// its internal validation; stays null until Validate has run once.
        /// </summary>
        private IArray m_Parameters;
        private IGPUtilities m_GPUtilities;

        /// <summary>
        /// Used by FullName to look the tool up in the function factory, and returned as Name.
        /// </summary>
        private string m_ToolName = "CreateBoreLines";
        private string m_metadatafile = "CreateBoreLines.xml";

        // Help implementation.
        private int m_HelpContextID = 7340002;   // The topic ID from the help file.
        private string m_szHelpFile = "ArcHydroGW.chm";   // The name of the chm file without the directory path.

        public CreateBoreLinesFunction() {
            // One utilities object per instance, shared by Validate and Execute to unpack values,
            // decode layers and find fields.
            m_GPUtilities = new GPUtilitiesClass();
        }

        public UID DialogCLSID {
            // Null means no custom dialog class is supplied for the tool.
            get { return null; }
        }

        public string DisplayName {
            get { return "Create Borelines"; }
        }

        /// <summary>
        /// Reads the parameters by position: 0 points, 1 point ID field, 2 bore lines, 3 bore line
        /// related ID field, 4 bore line HGU field, 5 log table, 6 log related ID field, 7 log HGU
        /// field, 8 top and 9 bottom elevation fields. At the first one that cannot be opened it
        /// adds one error message and returns.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message) {

            string szValue;

            // Validate the parameters
            IGPMessages gpmsg = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            // The messages object is cast to a single message so that IsError reports whether
            // validation failed as a whole; on failure Execute returns without adding a message of
            // its own.
            IGPMessage igpm = (IGPMessage)gpmsg;
            if (igpm.IsError())
                return;

            // Open input Point Features
            IGPParameter argPoints = (IGPParameter)paramvalues.get_Element(0);
            IGPValue argPointsDis = m_GPUtilities.UnpackGPValue(argPoints);

            IFeatureClass ipFClass; IQueryFilter ipQFilter;
            // Splits the layer value into its feature class and the filter that travels with it;
            // the filter is reused later for the point search.
            m_GPUtilities.DecodeFeatureLayer(argPointsDis, out ipFClass, out ipQFilter);
            if (ipFClass == null)
            {
                message.AddError(2, "Could not open input point dataset.");
                return;
            }

            // Open unique point feature ID field
            IGPParameter argPointFielddField = (IGPParameter)paramvalues.get_Element(1);
            // The parameter holds the chosen field name as text, which is then looked up against
            // the unpacked layer value rather than the feature class itself.
            szValue = (string)argPointFielddField.Value.GetAsText();
            IField ipPointIDField = m_GPUtilities.FindField(argPointsDis, szValue);
            if (ipPointIDField == null)
            {
                message.AddError(2, "Could not open input point unique feature ID field.");
                return;
            }

            // Open BoreLine layer
            IGPParameter argBoreLines = (IGPParameter)paramvalues.get_Element(2);
            IGPValue argBoreLinesDis = m_GPUtilities.UnpackGPValue(argBoreLines);

            IFeatureClass ipFClassBL; IQueryFilter ipQFilterBoreLines;
            m_GPUtilities.DecodeFeatureLayer(argBoreLinesDis, out ipFClassBL, out ipQFilterBoreLines);
            if (ipFClassBL == null)
            {
                message.AddError(2, "Could not open input BoreLine layer.");
                return;
            }

            // Open BoreLine related well ID field
            IGPParameter argBLRelatedIDField = (IGPParameter)paramvalues.get_Element(3);
            szValue = (string)argBLRelatedIDField.Value.GetAsText();
            // Fields are looked up on the unpacked bore line value, so each must exist in that
            // layer as given to the tool.
            IField ipBLRelatedIDField = m_GPUtilities.FindField(argBoreLinesDis, szValue);
            if (ipBLRelatedIDField == null)
            {
                message.AddError(2, "Could not open input BoreLine related well ID field.");
                return;
            }

            // Open BoreLine HGU field
            IGPParameter argBLHGUField = (IGPParameter)paramvalues.get_Element(4);
            szValue = (string)argBLHGUField.Value.GetAsText();
            IField ipBLHGUField = m_GPUtilities.FindField(argBoreLinesDis, szValue);
            if (ipBLHGUField == null)
            {
                message.AddError(2, "Could not open input BoreLine HGU field.");
                return;
            }

            // Open input BoreholeLog Table
            IGPParameter argTable = (IGPParameter)paramvalues.get_Element(5);
            IGPValue argTableDis = m_GPUtilities.UnpackGPValue(argTable);

            IDataset ipDataset;
            // A dataset that cannot be opened gives a null table below, which is reported as an
            // error.
            ipDataset = m_GPUtilities.OpenDataset(argTableDis);

            // Open input table
            ITable ipTable = (ITable)ipDataset;
            if (ipTable == null)
            {
                message.AddError(2, "Could not open input table.");
                return;
            }

            // Open Borehole Related ID field
            IGPParameter argTableHydroIDField = (IGPParameter)paramvalues.get_Element(6);
            szValue = (string)argTableHydroIDField.Value.GetAsText();
            // The log fields (related ID, HGU, top, bottom) are all looked up on the table value,
            // and each missing one stops the tool with its own message.
            IField ipTableHydroIDField = m_GPUtilities.FindField(argTableDis, szValue);
            if (ipTableHydroIDField == null)
            {
                message.AddError(2, "Could not open input table Related ID field.");
                return;
            }

            // Open Borehole Related HGU field
            IGPParameter argTableHGUField = (IGPParameter)paramvalues.get_Element(7);
            szValue = (string)argTableHGUField.Value.GetAsText();
            IField ipTableHGUField = m_GPUtilities.FindField(argTableDis, szValue);
            if (ipTableHGUField == null)
            {
                message.AddError(2, "Could not open input table HGU field.");
                return;
            }

            // Open Borehole Related Top Elevation Field
            IGPParameter argTableTopField = (IGPParameter)paramvalues.get_Element(8);
            szValue = (string)argTableTopField.Value.GetAsText();
            IField ipTableTopField = m_GPUtilities.FindField(argTableDis, szValue);
            if (ipTableTopField == null)
            {
                message.AddError(2, "Could not open input table Top Elevation field.");
                return;
            }

            // Open Borehole Related Bottom Elevation Field
            IGPParameter argTableBottomField = (IGPParameter)paramvalues.get_Element(9);
            szValue = (string)argTableBottomField.Value.GetAsText();
            IField ipTableBottomField = m_GPUtilities.FindField(argTableDis, szValue);
            if (ipTableBottomField == null)
            {
                message.AddError(2, "Could not open input table Bottom Elevation field.");
                return;
            }

            // Add new fields to BoreLine
            IFieldEdit pField;

            // Both elevation fields are added before the insert cursor and feature buffer are
            // created, so the buffer already has slots for them. A class that already has a field
            // with that name keeps it as it is, whatever its type.
            if (ipFClassBL.FindField(m_BLTopElevName) == -1)
            {
                pField = new ESRI.ArcGIS.Geodatabase.FieldClass();
                pField.Name_2 = m_BLTopElevName;
                pField.Type_2 = esriFieldType.esriFieldTypeDouble;
                ipFClassBL.AddField(pField);
            }

            if (ipFClassBL.FindField(m_BLBotElevName) == -1)
            {
                pField = new ESRI.ArcGIS.Geodatabase.FieldClass();
                pField.Name_2 = m_BLBotElevName;
                pField.Type_2 = esriFieldType.esriFieldTypeDouble;
                ipFClassBL.AddField(pField);
            }

            // Indexes are taken by name from the actual classes and table, since the fields found
            // above come from the parameter values; FindField gives -1 for a name that is not
            // there.
            long lngPontIDIndex = ipFClass.Fields.FindField(ipPointIDField.Name);
            long lngBLRelatedIDIndex = ipFClassBL.Fields.FindField(ipBLRelatedIDField.Name);

            long lngTableTopIndex = ipTable.FindField(ipTableTopField.Name);
            long lngTableBottomIndex = ipTable.FindField(ipTableBottomField.Name);

            // Insert cursor with buffering on, so the rows written through it reach the class only
            // at Flush. One feature buffer is reused for every line, and each write overwrites the
            // shape and values left from the previous one.
            IFeatureCursor ipFCursorBL = ipFClassBL.Insert(true);
            IFeatureBuffer ipFBuffer = ipFClassBL.CreateFeatureBuffer();

            // The point layer's filter is applied, so any selection or definition query carried
            // in ipQFilter limits the points visited here.
            IFeatureCursor ipFCursor = ipFClass.Search(ipQFilter, false);
            IFeature ipFeature = ipFCursor.NextFeature();

            IQueryFilter ipQFilterBL = null;
            ICursor ipCursor = null;
            IRow ipRow = null;

            IPoint ipPoint, ipTopPoint, ipBottomPoint;
            IZAware ipZAwareTop, ipZAwareBottom;

            while (ipFeature != null)
            {
                int lngWellID = 0;
                // The ID value is converted to a 32-bit integer, so a text ID field's stored value
                // has to be numeric.
                lngWellID = Convert.ToInt32(ipFeature.get_Value((int)lngPontIDIndex));

                bool blnError = false;
                ipRow = null;
                ipCursor = null;
                try
                {
                    // Builds the where clause from the log table's related ID field name and the
                    // well ID; for example, a field HydroID and well 42 give "HydroID = 42". Any
                    // exception while building or running the query marks the well as failed, and
                    // no lines are made for it.
                    ipQFilterBL = new QueryFilterClass();
                    string szQuery = ipTableHydroIDField.Name + " = " + lngWellID;
                    ipQFilterBL.WhereClause = szQuery;

                    // Recycling cursor: the same row object is reused on each NextRow, so every
                    // value is read from the row before the cursor moves on.
                    ipCursor = ipTable.Search(ipQFilterBL, true);
                }
                catch(Exception)
                {
                    blnError = true;
                    ipRow = null;
                    ipCursor = null;
                }

                ipPoint = new PointClass();
                ipPoint = (IPoint)ipFeature.Shape;

                ipTopPoint = new PointClass();
                ipBottomPoint = new PointClass();
                // ipTopPoint refers to the same object as the feature's shape point, so Z values
                // set on it are set on that object. The bottom point is a separate object that
                // copies only X and Y.
                ipTopPoint = ipPoint;
                ipBottomPoint.X = ipPoint.X;
                ipBottomPoint.Y = ipPoint.Y;

                // Both points are made Z-aware so that the Z values set for each row are kept when
                // the points go into the Z-aware polyline.
                ipZAwareTop = ipTopPoint as IZAware;
                ipZAwareTop.ZAware = true;
                ipZAwareBottom = ipBottomPoint as IZAware;
                ipZAwareBottom.ZAware = true;

                // After a failed query ipCursor is null and ipRow stays null, so the row loop
                // below is skipped for this well.
                if (!blnError)
                {
                    ipRow = ipCursor.NextRow();
                }

                // Makes one bore line per log row. For example, a well at (100, 200) with a row
                // whose top is 50 and bottom is 30 yields a line from (100, 200, 50) to (100, 200,
                // 30), stored with TopElev 50 and BotElev 30.
                while ((ipRow != null) && (ipCursor != null))
                {
                    IPointCollection ipPointCollection = new PolylineClass();

                    // Elevation values are converted to double; a row with a null elevation is
                    // skipped with a warning.
                    object objTopValue = ipRow.get_Value((int)lngTableTopIndex);
                    object objBottomValue = ipRow.get_Value((int)lngTableBottomIndex);
                    if (objTopValue is DBNull || objBottomValue is DBNull)
                    {
                        message.AddWarning("Skipped a log row with a null elevation for well " + lngWellID + ".");
                        ipRow = ipCursor.NextRow();
                        continue;
                    }
                    ipTopPoint.Z = Convert.ToDouble(objTopValue);
                    ipBottomPoint.Z = Convert.ToDouble(objBottomValue);

                    // The polyline's point collection must also be Z-aware, or the Z values of the
                    // added points would not be kept in the geometry.
                    IZAware ipZAwareLine = ipPointCollection as IZAware;
                    ipZAwareLine.ZAware = true;

                    object objMissing = System.Type.Missing;
                    // Top is added first, so each line runs downward from the top elevation to the
                    // bottom elevation.
                    ipPointCollection.AddPoint(ipTopPoint, ref objMissing, ref objMissing);
                    ipPointCollection.AddPoint(ipBottomPoint, ref objMissing, ref objMissing);

                    IPolyline ipPolyline = new PolylineClass();
                    ipPolyline = ipPointCollection as IPolyline;

                    IFields ipTargetFields = ipFClassBL.Fields;
                    // The HGU field indexes are looked up again for every row, in the bore line
                    // class and in the log table respectively.
                    long lngTargetHGUIndex = ipTargetFields.FindField(ipBLHGUField.Name);

                    long lngTableHGUIndex = ipTable.FindField(ipTableHGUField.Name);
                    object objTableHGUValue = ipRow.get_Value((int)lngTableHGUIndex);
                    // The HGU value is copied as text whatever its field type; a DBNull value
                    // becomes an empty string through ToString.
                    string szTableHGUValue = objTableHGUValue.ToString();

                    try
                    {
                        ipFBuffer.Shape = ipPolyline;
                        // The bore line's related ID field gets the integer well ID, which links
                        // every line back to its source point.
                        ipFBuffer.set_Value((int)lngBLRelatedIDIndex, lngWellID);
                        ipFBuffer.set_Value((int)lngTargetHGUIndex, szTableHGUValue);

                        // Indexes are looked up again by name, and each value is written only if
                        // the field exists in the class; the same variable is reused for the
                        // bottom field.
                        int lngTopIndex = ipFClassBL.FindField(m_BLTopElevName);
                        if (lngTopIndex != -1)
                        {
                            ipFBuffer.set_Value(lngTopIndex, ipTopPoint.Z);
                        }

                        lngTopIndex = ipFClassBL.FindField(m_BLBotElevName);
                        if (lngTopIndex != -1)
                        {
                            ipFBuffer.set_Value(lngTopIndex, ipBottomPoint.Z);
                        }                        
                        
                        // A failed write is reported as an error message, but the loop goes on
                        // with the next row and with later wells. A run can therefore finish with
                        // some lines missing.
                        ipFCursorBL.InsertFeature(ipFBuffer);
                    }
                    catch (Exception ex)
                    {
                        message.AddError(2, "Could not insert bore line for well " + lngWellID + ": " + ex.Message);
                    }

                    ipRow = ipCursor.NextRow();
                }

                // The query cursor and filter are released for each well, so COM objects do not
                // pile up across many wells; both are created again on the next pass.
                if (ipCursor != null)
                {
                    Marshal.ReleaseComObject(ipCursor);
                    ipCursor = null;
                }

                if (ipRow != null)
                {
                    Marshal.ReleaseComObject(ipRow);
                    ipRow = null;
                }

                if (ipQFilterBL != null)
                {
                    Marshal.ReleaseComObject(ipQFilterBL);
                    ipQFilterBL = null;
                }

                ipFeature = ipFCursor.NextFeature();
            }

            // Flush pushes the buffered inserts into the bore line class before both cursors are
            // released.
            ipFCursorBL.Flush();
            Marshal.ReleaseComObject(ipFCursorBL);
            Marshal.ReleaseComObject(ipFCursor);
        }

        public IName FullName {
            get {
                // Looked up through the project's function factory by tool name, so m_ToolName has
                // to match the name that factory knows.
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName(m_ToolName);
            }
        }

        public object GetRenderer(IGPParameter pParam) {
            return null;
        }

        public int HelpContext {
            get { return m_HelpContextID; }
        }

        public string HelpFile {
            get { return m_szHelpFile; }
        }

        public bool IsLicensed() {
            // Reports the tool as licensed in every case.
            return true;
        }

        public string MetadataFile {
            get {
                return m_metadatafile;
            }
        }

        public string Name {
            get {
                return m_ToolName;
            }
        }

        /// <summary>
        /// Builds a fresh array on every read. Execute and Validate read the eleven parameters by
        /// their order here, so inserting or moving one shifts every index used there. Each field
        /// parameter depends on its source by name, which lets the tool dialog fill its field list
        /// from that layer or table.
        /// </summary>
        public IArray ParameterInfo {
            get {
                //Define new parameters array
                IArray parameters = new ArrayClass();

                //Create input parameter - Input Point Features
                IGPParameterEdit pTablesToDetabaseParameter = new GPParameterClass();
                pTablesToDetabaseParameter.DataType = new GPFeatureLayerTypeClass() as IGPDataType;
                pTablesToDetabaseParameter.Value = new GPFeatureLayerClass() as IGPValue;

                // Restricts the first input to simple point feature classes.
                IGPFeatureClassDomain pWellPointsDomain = new GPFeatureClassDomainClass();
                pWellPointsDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                pWellPointsDomain.AddType(esriGeometryType.esriGeometryPoint);

                pTablesToDetabaseParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pTablesToDetabaseParameter.DisplayName = "Input Point Features";
                pTablesToDetabaseParameter.Name = "in_points";
                pTablesToDetabaseParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pTablesToDetabaseParameter.Domain = (IGPDomain)pWellPointsDomain;
                parameters.Add(pTablesToDetabaseParameter);

                //Create input parameter - Sites and Wells unique ID field
                pTablesToDetabaseParameter = new GPParameterClass();
                IGPChoiceList colFieldType = new FieldTypeClass() as IGPChoiceList;
                pTablesToDetabaseParameter.DataType = colFieldType as IGPDataType;
                pTablesToDetabaseParameter.Value = new ESRI.ArcGIS.Geodatabase.FieldClass() as ESRI.ArcGIS.Geodatabase.IGPValue;

                // The point ID may be an integer, OID, small integer or string field; Execute
                // converts whatever value is stored to a 32-bit integer.
                IGPFieldDomain pPointsIDFieldDomain = new GPFieldDomainClass();
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeOID);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeString);

                pTablesToDetabaseParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pTablesToDetabaseParameter.DisplayName = "Unique Point Identifier Field";
                pTablesToDetabaseParameter.Name = "point_id";
                pTablesToDetabaseParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                // The field list comes from the layer chosen for in_points.
                pTablesToDetabaseParameter.AddDependency("in_points");
                pTablesToDetabaseParameter.Domain = (IGPDomain)pPointsIDFieldDomain;
                parameters.Add(pTablesToDetabaseParameter);

                //Create input parameter - Input Borelines
                pTablesToDetabaseParameter = new GPParameterClass();
                pTablesToDetabaseParameter.DataType = new GPFeatureLayerTypeClass() as IGPDataType;
                pTablesToDetabaseParameter.Value = new GPFeatureLayerClass() as IGPValue;

                // The bore line input reuses the domain variable, now restricted to simple
                // polyline feature classes.
                pWellPointsDomain = new GPFeatureClassDomainClass();
                pWellPointsDomain.AddFeatureType(esriFeatureType.esriFTSimple);
                pWellPointsDomain.AddType(esriGeometryType.esriGeometryPolyline);

                pTablesToDetabaseParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pTablesToDetabaseParameter.DisplayName = "Input BoreLine Features";
                pTablesToDetabaseParameter.Name = "in_borelines";
                pTablesToDetabaseParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pTablesToDetabaseParameter.Domain = (IGPDomain)pWellPointsDomain;
                parameters.Add(pTablesToDetabaseParameter);

                //Create input parameter - Borelines Related ID
                pTablesToDetabaseParameter = new GPParameterClass();
                colFieldType = new FieldTypeClass() as IGPChoiceList;
                pTablesToDetabaseParameter.DataType = colFieldType as IGPDataType;
                pTablesToDetabaseParameter.Value = new ESRI.ArcGIS.Geodatabase.FieldClass() as ESRI.ArcGIS.Geodatabase.IGPValue;

                // Integer types only, without string; Execute writes the integer well ID into this
                // field.
                pPointsIDFieldDomain = new GPFieldDomainClass();
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeOID);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);

                pTablesToDetabaseParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pTablesToDetabaseParameter.DisplayName = "BoreLine Related Identifier";
                pTablesToDetabaseParameter.Name = "boreline_relatedid";
                pTablesToDetabaseParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pTablesToDetabaseParameter.AddDependency("in_borelines");
                pTablesToDetabaseParameter.Domain = (IGPDomain)pPointsIDFieldDomain;
                parameters.Add(pTablesToDetabaseParameter);

                //Create input parameter - Borelines GroupID
                pTablesToDetabaseParameter = new GPParameterClass();
                colFieldType = new FieldTypeClass() as IGPChoiceList;
                pTablesToDetabaseParameter.DataType = colFieldType as IGPDataType;
                pTablesToDetabaseParameter.Value = new ESRI.ArcGIS.Geodatabase.FieldClass() as ESRI.ArcGIS.Geodatabase.IGPValue;

                // Execute uses this field as the bore line HGU field, and it receives the log
                // row's value as text.
                pPointsIDFieldDomain = new GPFieldDomainClass();
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeOID);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeString);

                pTablesToDetabaseParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pTablesToDetabaseParameter.DisplayName = "BoreLine GroupID";
                pTablesToDetabaseParameter.Name = "boreline_groupid";
                pTablesToDetabaseParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pTablesToDetabaseParameter.AddDependency("in_borelines");
                pTablesToDetabaseParameter.Domain = (IGPDomain)pPointsIDFieldDomain;
                parameters.Add(pTablesToDetabaseParameter);

                //Create input parameter - Input Borehole Log
                pTablesToDetabaseParameter = new GPParameterClass();
                // A table view with no domain, so any table can be chosen as the log.
                pTablesToDetabaseParameter.DataType = new GPTableViewTypeClass() as IGPDataType;
                pTablesToDetabaseParameter.Value = new GPTableViewClass() as IGPValue;

                pTablesToDetabaseParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pTablesToDetabaseParameter.DisplayName = "Input BoreholeLog Table";
                pTablesToDetabaseParameter.Name = "in_table";
                pTablesToDetabaseParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameters.Add(pTablesToDetabaseParameter);

                //Create input parameter - Borehole Log Related ID
                pTablesToDetabaseParameter = new GPParameterClass();
                colFieldType = new FieldTypeClass() as IGPChoiceList;
                pTablesToDetabaseParameter.DataType = colFieldType as IGPDataType;
                pTablesToDetabaseParameter.Value = new ESRI.ArcGIS.Geodatabase.FieldClass() as ESRI.ArcGIS.Geodatabase.IGPValue;

                // Execute puts this field's name into the where clause, comparing it with the
                // integer well ID.
                pPointsIDFieldDomain = new GPFieldDomainClass();
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeOID);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeSingle);

                pTablesToDetabaseParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pTablesToDetabaseParameter.DisplayName = "BoreholeLog Related Identifier";
                pTablesToDetabaseParameter.Name = "table_relatedid";
                pTablesToDetabaseParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pTablesToDetabaseParameter.AddDependency("in_table");
                pTablesToDetabaseParameter.Domain = (IGPDomain)pPointsIDFieldDomain;
                parameters.Add(pTablesToDetabaseParameter);

                //Create input parameter - BoreholeLog related GroupID             
                pTablesToDetabaseParameter = new GPParameterClass();
                colFieldType = new FieldTypeClass() as IGPChoiceList;
                pTablesToDetabaseParameter.DataType = colFieldType as IGPDataType;
                pTablesToDetabaseParameter.Value = new ESRI.ArcGIS.Geodatabase.FieldClass() as ESRI.ArcGIS.Geodatabase.IGPValue;

                // Execute reads this field as the HGU value of each log row.
                pPointsIDFieldDomain = new GPFieldDomainClass();
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeOID);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeString);

                pTablesToDetabaseParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pTablesToDetabaseParameter.DisplayName = "BoreholeLog GroupID";
                pTablesToDetabaseParameter.Name = "table_groupid";
                pTablesToDetabaseParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pTablesToDetabaseParameter.AddDependency("in_table");
                pTablesToDetabaseParameter.Domain = (IGPDomain)pPointsIDFieldDomain;
                parameters.Add(pTablesToDetabaseParameter);

                //Create input parameter - BoreholeLog Top Elevation Field
                pTablesToDetabaseParameter = new GPParameterClass();
                colFieldType = new FieldTypeClass() as IGPChoiceList;
                pTablesToDetabaseParameter.DataType = colFieldType as IGPDataType;
                pTablesToDetabaseParameter.Value = new ESRI.ArcGIS.Geodatabase.FieldClass() as ESRI.ArcGIS.Geodatabase.IGPValue;

                // Numeric types only, since Execute converts each top and bottom value to double.
                pPointsIDFieldDomain = new GPFieldDomainClass();
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeSingle);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeDouble);

                pTablesToDetabaseParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pTablesToDetabaseParameter.DisplayName = "BoreholeLog Top Elevation";
                pTablesToDetabaseParameter.Name = "table_top";
                pTablesToDetabaseParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pTablesToDetabaseParameter.AddDependency("in_table");
                pTablesToDetabaseParameter.Domain = (IGPDomain)pPointsIDFieldDomain;
                parameters.Add(pTablesToDetabaseParameter);

                //Create input parameter - BoreholeLog Bottom Elevation Field
                pTablesToDetabaseParameter = new GPParameterClass();
                colFieldType = new FieldTypeClass() as IGPChoiceList;
                pTablesToDetabaseParameter.DataType = colFieldType as IGPDataType;
                pTablesToDetabaseParameter.Value = new ESRI.ArcGIS.Geodatabase.FieldClass() as ESRI.ArcGIS.Geodatabase.IGPValue;

                pPointsIDFieldDomain = new GPFieldDomainClass();
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeSingle);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                pPointsIDFieldDomain.AddType(esriFieldType.esriFieldTypeDouble);

                pTablesToDetabaseParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pTablesToDetabaseParameter.DisplayName = "BoreholeLog Bottom Elevation";
                pTablesToDetabaseParameter.Name = "table_bottom";
                pTablesToDetabaseParameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pTablesToDetabaseParameter.AddDependency("in_table");
                pTablesToDetabaseParameter.Domain = (IGPDomain)pPointsIDFieldDomain;
                parameters.Add(pTablesToDetabaseParameter);

                //Create output parameter
                IGPParameterEdit pOutParameter = new GPParameterClass();
                pOutParameter.DataType = new GPFeatureLayerTypeClass() as IGPDataType;
                pOutParameter.Value = new GPFeatureLayerClass() as IGPValue;

                pOutParameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                pOutParameter.DisplayName = "Output BoreLine Features";
                pOutParameter.Name = "out_borelines";
                pOutParameter.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                parameters.Add(pOutParameter);

                return parameters;

            }
        }

        /// <summary>
        /// Caches the parameter definitions on the first call, runs the framework's internal
        /// validation and returns its messages on error. Otherwise it clones the bore line value at
        /// index 2 and adds HydroID, TopElev and BotElev to that clone's fields where they are
        /// absent. It then packs the clone into the output at index 10. Only the described schema
        /// changes here; Execute is what writes data.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr) {
            // Set the parameters if they have not already been initialized.
            if (m_Parameters == null)
                m_Parameters = ParameterInfo;

            IGPMessages messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            IGPMessage igpm = (IGPMessage)messages;
            if (igpm.IsError())
                return messages;

            IGPParameter argTable = (IGPParameter)paramvalues.get_Element(2);
            IGPValue argTableDis = m_GPUtilities.UnpackGPValue(argTable);

            IClone clsDis = (IClone)argTableDis;
            // Working on a clone leaves the input parameter's value unchanged while the output
            // gets the extra fields.
            IGPValue gpValue = (IGPValue)clsDis.Clone();

            // If the value cannot be decoded as a described table, the output parameter is left as
            // it is.
            IDETable ipTable = m_GPUtilities.DecodeDETable(gpValue);
            if (ipTable != null) {
                // Check if HydroID field exists
                IField ipField = m_GPUtilities.FindField(gpValue, "HydroID");
                if (ipField == null) {
                    IFieldsEdit ipFieldsEdit = (IFieldsEdit)ipTable.Fields;
                    IFieldEdit ipFieldEdit = new ESRI.ArcGIS.Geodatabase.FieldClass();
                    ipFieldEdit.Name_2 = "HydroID";
                    ipFieldEdit.Type_2 = esriFieldType.esriFieldTypeInteger;
                    ipFieldsEdit.AddField(ipFieldEdit);
                    // The edited field collection is assigned back so the described table shows
                    // the new field; the two elevation blocks below do the same.
                    ipTable.Fields = ipFieldsEdit;
                }

                // Check if Top Elevation field exists
                IField pFld = m_GPUtilities.FindField(gpValue, m_BLTopElevName);
                if (pFld == null)
                {
                    IFieldsEdit pFldsEdit = (IFieldsEdit)ipTable.Fields;
                    IFieldEdit pFldEdt = new ESRI.ArcGIS.Geodatabase.FieldClass();
                    pFldEdt.Name_2 = m_BLTopElevName;
                    pFldEdt.Type_2 = esriFieldType.esriFieldTypeDouble;
                    pFldsEdit.AddField(pFldEdt);
                    ipTable.Fields = pFldsEdit;
                }

                // Check if Bottom Elevation field exists
                IField pFld2 = m_GPUtilities.FindField(gpValue, m_BLBotElevName);
                if (pFld2 == null)
                {
                    IFieldsEdit pFldsEdit = (IFieldsEdit)ipTable.Fields;
                    IFieldEdit pFldEdt = new ESRI.ArcGIS.Geodatabase.FieldClass();
                    pFldEdt.Name_2 = m_BLBotElevName;
                    pFldEdt.Type_2 = esriFieldType.esriFieldTypeDouble;
                    pFldsEdit.AddField(pFldEdt);
                    ipTable.Fields = pFldsEdit;
                }

                // Update the value of output parameter
                argTable = (IGPParameter)paramvalues.get_Element(10);
                // Packs the extended description into the derived output so that tools which
                // follow see the new fields before Execute runs.
                m_GPUtilities.PackGPValue(gpValue, argTable);
            }
            return messages;
        }
    }
}
