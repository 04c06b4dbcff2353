// Stand-in for the native worker library AHGW_Worker.dll: the functions that join MODFLOW
// features to MODFLOW tables (MODFLOW Analyst Views tools).
using System;
using System.Collections.Generic;
using System.IO;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;

namespace AHGW_Worker
{
    public static partial class Worker
    {
        /// <summary>
        /// Make MODFLOW Feature Layer (output as a feature class): joins the MODFLOW features to
        /// the MODFLOW table on the cell number (IJ or IJK; through the CellIndex table when the
        /// two keys differ, through the IBOUND union table when given), keeps the rows of the SQL
        /// filter, of the grid layer and of active cells (IBOUND not 0) as asked, and writes the
        /// features with the chosen table fields to the output feature class.
        /// </summary>
        /// <param name="ipInputFC">The MODFLOW features (Cell2D, Node2D, Cell3D or Node3D).</param>
        /// <param name="ipMFTable">The MODFLOW table joined.</param>
        /// <param name="ipBasicTable">Basic table (IJK, IBOUND).</param>
        /// <param name="ipIndexTable">CellIndex table (I, J, K, IJ, IJK), or null.</param>
        /// <param name="ipEnvMgr">Environments of the run.</param>
        /// <param name="ipGPUtil">The tool's geoprocessing utilities.</param>
        /// <param name="pGPTrackCancel">Cancel tracker of the run.</param>
        /// <param name="ipOutputValue">The output feature class value (its catalog path).</param>
        /// <param name="ipGPMessages">Messages of the run.</param>
        /// <param name="szFields">The table fields copied, as the fields parameter's text ("F1;F2").</param>
        /// <param name="szSQLExpression">SQL where clause on the joined rows, or "".</param>
        /// <param name="szTableName">The MODFLOW table parameter's text.</param>
        /// <param name="szBasicTableName">The Basic table parameter's text.</param>
        /// <param name="szIndexTableName">The CellIndex table parameter's text.</param>
        /// <param name="szFCIndex">Key of the features: "IJ", "IJK" or "" (neither or both).</param>
        /// <param name="szTableIndex">Key of the table: "IJ", "IJK" or "".</param>
        /// <param name="UnionTable">The IBOUND union table (per IJ the lowest active IJK), or null.</param>
        /// <param name="szUnionTable">Name of the union table, or "".</param>
        /// <param name="lActive">1: active cells only.</param>
        /// <param name="nLayerNumer">Grid layer K kept; 0: all layers.</param>
        public static bool fnModflowQuery(ESRI.ArcGIS.Geodatabase.IFeatureClass ipInputFC, ESRI.ArcGIS.Geodatabase.ITable ipMFTable, ESRI.ArcGIS.Geodatabase.ITable ipBasicTable, ESRI.ArcGIS.Geodatabase.ITable ipIndexTable, IGPEnvironmentManager ipEnvMgr, IGPUtilities ipGPUtil, ESRI.ArcGIS.esriSystem.ITrackCancel pGPTrackCancel, ESRI.ArcGIS.Geodatabase.IGPValue ipOutputValue, ESRI.ArcGIS.Geodatabase.IGPMessages ipGPMessages, string szFields, string szSQLExpression, string szTableName, string szBasicTableName, string szIndexTableName, string szFCIndex, string szTableIndex, ESRI.ArcGIS.Geodatabase.ITable UnionTable, string szUnionTable, int lActive, int nLayerNumer)
        {
            return ModflowJoin(ipInputFC, ipMFTable, ipBasicTable, ipIndexTable, ipGPMessages, szFields, szSQLExpression, szFCIndex, szTableIndex,
                lActive, nLayerNumer, fields => CreateAt(ipOutputValue.GetAsText(), fields, ipInputFC.ShapeFieldName)) != null;
        }

        /// <summary>
        /// Create MODFLOW Features: the work of fnModflowQuery with the objects untyped and the
        /// host's version given.
        /// </summary>
        /// <param name="ipOutputValue">The output feature class value (IGPValue).</param>
        /// <param name="nVersion92">1 when the host is version 9.2 (its workspaces are handled the older way), else 0.</param>
        public static bool fnCreateMFFeatures(object ipInputFC, object ipMFTable, object ipBasicTable, object ipIndexTable, object ipEnvMgr, object ipGPUtil, object pGPTrackCancel, object ipOutputValue, object ipGPMessages, string szFields, string szSQLExpression, string szTableName, string szBasicTableName, string szIndexTableName, string szFCIndex, string szTableIndex, object UnionTable, string szUnionTable, Int32 lActive, Int32 nLayerNum, Int32 nVersion92)
        {
            var input = (IFeatureClass)ipInputFC;
            return ModflowJoin(input, (ITable)ipMFTable, ipBasicTable as ITable, ipIndexTable as ITable, ipGPMessages as IGPMessages, szFields, szSQLExpression,
                szFCIndex, szTableIndex, lActive, nLayerNum, fields => CreateAt(((IGPValue)ipOutputValue).GetAsText(), fields, input.ShapeFieldName)) != null;
        }

        /// <summary>
        /// Make MODFLOW Feature Layer: the join of fnModflowQuery made into a feature layer of
        /// the given name (the joined tables are copied to a workspace in memory) instead of a
        /// feature class.
        /// </summary>
        /// <param name="szOutputLayer">Name of the layer made.</param>
        /// <param name="nVersion92">1 when the host is version 9.2, else 0.</param>
        public static bool fnMakeMFFeatureLayer(object ipInputFC, object ipMFTable, object ipBasicTable, object ipIndexTable, object ipEnvMgr, object ipGPUtil, object pGPTrackCancel, string szOutputLayer, object ipGPMessages, string szFields, string szSQLExpression, string szTableName, string szBasicTableName, string szIndexTableName, string szFCIndex, string szTableIndex, object UnionTable, string szUnionTable, int lActive, int nLayerNum, int nVersion92)
        {
            var input = (IFeatureClass)ipInputFC;
            var messages = ipGPMessages as IGPMessages;
            IFeatureClass joined = ModflowJoin(input, (ITable)ipMFTable, ipBasicTable as ITable, ipIndexTable as ITable, messages, szFields, szSQLExpression,
                szFCIndex, szTableIndex, lActive, nLayerNum, fields =>
                {
                    IWorkspace scratch = new ScratchWorkspaceFactory().DefaultScratchWorkspace;
                    string name = LayerName(szOutputLayer) + "_" + Guid.NewGuid().ToString("N").Substring(0, 8);
                    return ((IFeatureWorkspace)scratch).CreateFeatureClass(name, fields, null, null, esriFeatureType.esriFTSimple, input.ShapeFieldName, "");
                });
            if (joined == null) return false;
            var layer = new FeatureLayerClass();
            layer.FeatureClass = joined;
            layer.Name = LayerName(szOutputLayer);
            var map = ESRI.ArcGIS.StandIn.StandInData.FocusMap as IMap;
            if (map != null) map.AddLayer(layer);
            return true;
        }

        /// <summary>
        /// IBOUND to Polygon: adds to the (empty, polygon) feature class the fields of the query
        /// table that joins Cell2D, Basic and CellIndex.
        /// </summary>
        /// <param name="ipInputFC">The temporary polygon feature class written.</param>
        /// <param name="ipTable">The query table (Cell2D joined to the active Basic rows by IJ and IJK).</param>
        public static bool fnAddFldsToFC(IFeatureClass ipInputFC, ITable ipTable)
        {
            try
            {
                IFields fields = ipTable.Fields;
                for (int n = 0; n < fields.FieldCount; n++)
                {
                    IField field = fields.get_Field(n);
                    if (field.Type == esriFieldType.esriFieldTypeOID || field.Type == esriFieldType.esriFieldTypeGeometry) continue;
                    string name = Unqualified(field.Name);
                    if (ipInputFC.FindField(name) >= 0) continue;
                    var copy = new FieldClass();
                    var edit = (IFieldEdit)copy;
                    edit.Name_2 = name;
                    edit.Type_2 = field.Type;
                    edit.Length_2 = field.Length;
                    ipInputFC.AddField(copy);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// IBOUND to Polygon: copies each row of the query table, with its Cell2D shape, into the
        /// feature class that fnAddFldsToFC prepared.
        /// </summary>
        /// <param name="ipInputFC">The temporary polygon feature class written.</param>
        /// <param name="ipTable">The query table.</param>
        public static bool fnAddDataToFC(IFeatureClass ipInputFC, ITable ipTable)
        {
            try
            {
                IFields fields = ipTable.Fields;
                int shape = -1;
                var targets = new int[fields.FieldCount];
                var taken = new HashSet<int>();
                for (int n = 0; n < fields.FieldCount; n++)
                {
                    IField field = fields.get_Field(n);
                    targets[n] = -1;
                    if (field.Type == esriFieldType.esriFieldTypeGeometry) { if (shape < 0) shape = n; continue; }
                    if (field.Type == esriFieldType.esriFieldTypeOID) continue;
                    int idx = ipInputFC.FindField(Unqualified(field.Name));
                    if (idx >= 0 && taken.Add(idx)) targets[n] = idx;
                }
                if (shape < 0) return false;
                foreach (IRow row in Data.Rows(ipTable))
                {
                    IFeature f = ipInputFC.CreateFeature();
                    f.Shape = row.get_Value(shape) as ESRI.ArcGIS.Geometry.IGeometry;
                    for (int n = 0; n < targets.Length; n++)
                        if (targets[n] >= 0) f.set_Value(targets[n], row.get_Value(n));
                    f.Store();
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>A field name without the table name that qualifies it.</summary>
        static string Unqualified(string name)
        {
            int dot = name.LastIndexOf('.');
            return dot >= 0 ? name.Substring(dot + 1) : name;
        }

        /// <summary>A layer name from a text that may be a path: its last part without extension.</summary>
        static string LayerName(string text)
        {
            string name = text.Replace('\\', '/');
            name = name.Substring(name.LastIndexOf('/') + 1);
            return name.EndsWith(".lyr", StringComparison.OrdinalIgnoreCase) ? name.Substring(0, name.Length - 4) : name;
        }

        /// <summary>Creates the feature class at a catalog path: in a geodatabase (.gdb / .mdb
        /// folder), in one of its feature datasets, or as a shapefile in a folder.</summary>
        static IFeatureClass CreateAt(string path, IFields fields, string shapeFieldName)
        {
            path = path.Replace('\\', '/').TrimEnd('/');
            string folder = path.Substring(0, Math.Max(path.LastIndexOf('/'), 0));
            string name = path.Substring(path.LastIndexOf('/') + 1);
            if (name.EndsWith(".shp", StringComparison.OrdinalIgnoreCase)) name = name.Substring(0, name.Length - 4);
            Func<string, bool> isGdb = p => p.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) || p.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase);
            Func<string, IWorkspaceFactory> factory = p => p.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase)
                ? (IWorkspaceFactory)new AccessWorkspaceFactoryClass() : new FileGDBWorkspaceFactoryClass();
            string parent = Path.GetDirectoryName(folder) ?? "";
            if (isGdb(folder))
                return ((IFeatureWorkspace)factory(folder).OpenFromFile(folder, 0)).CreateFeatureClass(name, fields, null, null, esriFeatureType.esriFTSimple, shapeFieldName, "");
            if (isGdb(parent))
            {
                IFeatureDataset dataset = ((IFeatureWorkspace)factory(parent).OpenFromFile(parent, 0)).OpenFeatureDataset(Path.GetFileName(folder));
                return dataset.CreateFeatureClass(name, fields, null, null, esriFeatureType.esriFTSimple, shapeFieldName, "");
            }
            return ((IFeatureWorkspace)new ShapefileWorkspaceFactoryClass().OpenFromFile(folder, 0)).CreateFeatureClass(name, fields, null, null, esriFeatureType.esriFTSimple, shapeFieldName, "");
        }

        /// <summary>The join of the MODFLOW features and table: per table row of the SQL filter,
        /// each feature of its cell (keys IJ or IJK, taken across through CellIndex where they
        /// differ), kept for the grid layer (0: all) and, with lActive, for an active cell (IBOUND
        /// not 0; with IJ on both sides: active in some layer). Writes the features with their own
        /// fields and the chosen table fields into the class that create makes; null on failure.</summary>
        static IFeatureClass ModflowJoin(IFeatureClass input, ITable table, ITable basic, ITable index, IGPMessages messages, string szFields,
            string sql, string fcIndex, string tableIndex, int lActive, int layer, Func<IFields, IFeatureClass> create)
        {
            if ((fcIndex != "IJ" && fcIndex != "IJK") || (tableIndex != "IJ" && tableIndex != "IJK"))
            {
                Data.Fail(messages, "The features and the table must each have one of the fields IJ and IJK.");
                return null;
            }
            bool needIndex = fcIndex != tableIndex || layer != 0 || lActive == 1;
            if (needIndex && index == null)
            {
                Data.Fail(messages, "The CellIndex table is needed.");
                return null;
            }
            // CellIndex: IJK -> {IJ, K} and IJ -> the IJK of each layer.
            var cellOf = new Dictionary<int, int[]>();
            var layersOf = new Dictionary<int, List<int[]>>();
            if (index != null)
            {
                int iIJ = Data.Field(index, "IJ"), iIJK = Data.Field(index, "IJK"), iK = Data.Field(index, "K");
                foreach (IRow row in Data.Rows(index))
                {
                    int ij = Data.Int(Data.Get(row, iIJ)), ijk = Data.Int(Data.Get(row, iIJK)), k = Data.Int(Data.Get(row, iK));
                    cellOf[ijk] = new[] { ij, k };
                    List<int[]> list;
                    if (!layersOf.TryGetValue(ij, out list)) layersOf[ij] = list = new List<int[]>();
                    list.Add(new[] { k, ijk });
                }
            }
            var ibound = new Dictionary<int, int>();
            if (basic != null)
            {
                int iIJK = Data.Field(basic, "IJK"), iIB = Data.Field(basic, "IBOUND");
                foreach (IRow row in Data.Rows(basic)) ibound[Data.Int(Data.Get(row, iIJK))] = Data.Int(Data.Get(row, iIB), 1);
            }
            Func<int, bool> isActive = ijk => { int v; return !ibound.TryGetValue(ijk, out v) || v != 0; };

            // The features by their key.
            int iFeatureKey = input.FindField(fcIndex);
            var features = new Dictionary<int, List<IFeature>>();
            foreach (IFeature f in Data.Features(input))
            {
                int key = Data.Int(f.get_Value(iFeatureKey));
                List<IFeature> list;
                if (!features.TryGetValue(key, out list)) features[key] = list = new List<IFeature>();
                list.Add(f);
            }

            // The output fields: the features' own, then the chosen table fields.
            IFields inFields = input.Fields;
            var outFields = new FieldsClass();
            var edit = (IFieldsEdit)outFields;
            var names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            for (int n = 0; n < inFields.FieldCount; n++)
            {
                edit.AddField(inFields.get_Field(n));
                names.Add(inFields.get_Field(n).Name);
            }
            var chosen = new List<string>();
            foreach (string part in (szFields ?? "").Split(';'))
            {
                string name = Unqualified(part.Trim().Trim('\'', '"').Trim());
                if (name.Length > 0) chosen.Add(name);
            }
            IFields tableFields = table.Fields;
            var copied = new List<KeyValuePair<int, string>>();
            for (int n = 0; n < tableFields.FieldCount; n++)
            {
                IField field = tableFields.get_Field(n);
                if (field.Type == esriFieldType.esriFieldTypeOID || field.Type == esriFieldType.esriFieldTypeGeometry) continue;
                if (chosen.Count > 0 && !chosen.Exists(c => string.Equals(c, field.Name, StringComparison.OrdinalIgnoreCase))) continue;
                string name = field.Name;
                if (names.Contains(name)) name = ((IDataset)table).Name + "_" + name;
                names.Add(name);
                var copy = new FieldClass();
                var fe = (IFieldEdit)copy;
                fe.Name_2 = name;
                fe.Type_2 = field.Type;
                fe.Length_2 = field.Length;
                edit.AddField(copy);
                copied.Add(new KeyValuePair<int, string>(n, name));
            }
            IFeatureClass output = create(outFields);
            if (output == null)
            {
                Data.Fail(messages, "Could not create the output features.");
                return null;
            }
            var inTargets = new int[inFields.FieldCount];
            for (int n = 0; n < inFields.FieldCount; n++)
            {
                IField field = inFields.get_Field(n);
                inTargets[n] = field.Type == esriFieldType.esriFieldTypeOID || field.Type == esriFieldType.esriFieldTypeGeometry ? -1 : output.FindField(field.Name);
            }

            IQueryFilter filter = null;
            if (!string.IsNullOrEmpty(sql))
            {
                filter = new QueryFilterClass();
                filter.WhereClause = sql;
            }
            int iTableKey = table.FindField(tableIndex), written = 0;
            foreach (IRow row in Data.Rows(table, filter))
            {
                int key = Data.Int(row.get_Value(iTableKey));
                // The (feature key, IJK) pairs of this row; IJK 0 where no layer is known.
                var pairs = new List<int[]>();
                if (tableIndex == "IJK")
                {
                    int[] cell;
                    bool known = cellOf.TryGetValue(key, out cell);
                    if (layer != 0 && (!known || cell[1] != layer)) continue;
                    if (fcIndex == "IJK") pairs.Add(new[] { key, key });
                    else if (known) pairs.Add(new[] { cell[0], key });
                }
                else
                {
                    List<int[]> cellLayers;
                    layersOf.TryGetValue(key, out cellLayers);
                    cellLayers = cellLayers ?? new List<int[]>();
                    if (fcIndex == "IJK")
                    {
                        foreach (int[] kk in cellLayers)
                            if (layer == 0 || kk[0] == layer) pairs.Add(new[] { kk[1], kk[1] });
                    }
                    else if (layer != 0)
                    {
                        int[] kk = cellLayers.Find(c => c[0] == layer);
                        if (kk != null) pairs.Add(new[] { key, kk[1] });
                    }
                    else if (lActive == 1)
                    {
                        if (cellLayers.Exists(c => isActive(c[1]))) pairs.Add(new[] { key, 0 });
                    }
                    else pairs.Add(new[] { key, 0 });
                }
                foreach (int[] pair in pairs)
                {
                    if (lActive == 1 && pair[1] != 0 && !isActive(pair[1])) continue;
                    List<IFeature> matches;
                    if (!features.TryGetValue(pair[0], out matches)) continue;
                    foreach (IFeature f in matches)
                    {
                        IFeature o = output.CreateFeature();
                        o.Shape = f.ShapeCopy;
                        for (int n = 0; n < inTargets.Length; n++)
                            if (inTargets[n] >= 0) o.set_Value(inTargets[n], f.get_Value(n));
                        foreach (var c in copied)
                            o.set_Value(output.FindField(c.Value), row.get_Value(c.Key));
                        o.Store();
                        written++;
                    }
                }
            }
            Data.Message(messages, string.Format("{0} features written.", written));
            return output;
        }
    }
}
