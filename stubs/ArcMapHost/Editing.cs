// The host program's editing: the editor's edit session on a layer's workspace, and a feature
// made as the editor's sketch makes it (inside an edit operation, so the editor's events fire).
using System;
using System.Globalization;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Editor;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ArcMapHost
{
    public partial class Host
    {
        /// <summary>The application's editor extension.</summary>
        public EditorClass Editor =>
            (EditorClass)Application.FindExtensionByCLSID(new UIDClass { Value = "esriCore.Editor" });

        /// <summary>Starts the editor's edit session on the workspace of a layer's dataset.</summary>
        public void StartEditing(string layerName)
        {
            IWorkspace ws = ((IDataset)LayerClass(layerName)).Workspace;
            if (Editor.EditState == esriEditState.esriStateEditing)
            {
                if (Editor.EditWorkspace == ws) return;
                throw new InvalidOperationException("the editor is already editing another workspace");
            }
            if (!m_editorWatched)
            {
                // The host writes down the editor's events.
                m_editorWatched = true;
                Editor.OnCreateFeature += o => Console.WriteLine("editor: created {0} {1}", ((IDataset)o.Class).Name, o.OID);
            }
            Editor.StartEditing(ws);
            Console.WriteLine("editing {0}", ws.PathName);
            foreach (var ext in Editor.Extensions) Console.WriteLine("editor extension: {0}", ext.GetType().FullName);
        }

        bool m_editorWatched;

        /// <summary>Ends the edit session, saving its edits.</summary>
        public void StopEditing()
        {
            if (Editor.EditState != esriEditState.esriStateNotEditing) Editor.StopEditing(true);
        }

        IObjectClass LayerClass(string layerName)
        {
            ILayer layer = FindLayer(layerName);
            if (layer is IFeatureLayer fl) return fl.FeatureClass;
            throw new ArgumentException(layerName + " is not a feature layer");
        }

        /// <summary>Creates a feature in a layer's feature class from WKT and field=value texts,
        /// in an edit operation of the editor's session (started on the layer's workspace when it is
        /// not editing); returns the stored feature.</summary>
        public IFeature CreateFeature(string layerName, string wkt, string[] fieldValues)
        {
            var fc = (IFeatureClass)LayerClass(layerName);
            StartEditing(layerName);
            Editor.StartOperation();
            try
            {
                IFeature feature = fc.CreateFeature();
                feature.Shape = GeometryText.FromWkt(wkt);
                foreach (string fv in fieldValues)
                {
                    int eq = fv.IndexOf('=');
                    if (eq <= 0) throw new ArgumentException("expected <field>=<value>: " + fv);
                    string name = fv.Substring(0, eq), text = fv.Substring(eq + 1);
                    int index = fc.FindField(name);
                    if (index < 0) throw new ArgumentException(layerName + " has no field " + name);
                    feature.set_Value(index, FieldValue(fc.Fields.get_Field(index).Type, text));
                }
                feature.Store();
                Editor.StopOperation("Create Feature");
                return feature;
            }
            catch
            {
                Editor.StopOperation("Create Feature");
                throw;
            }
        }

        static object FieldValue(esriFieldType type, string text)
        {
            if (text == "") return DBNull.Value;
            var inv = CultureInfo.InvariantCulture;
            switch (type)
            {
                case esriFieldType.esriFieldTypeSmallInteger: return short.Parse(text, inv);
                case esriFieldType.esriFieldTypeInteger: return int.Parse(text, inv);
                case esriFieldType.esriFieldTypeSingle: return float.Parse(text, inv);
                case esriFieldType.esriFieldTypeDouble: return double.Parse(text, inv);
                case esriFieldType.esriFieldTypeDate: return DateTime.Parse(text, inv);
                default: return text;
            }
        }

        /// <summary>The values of a row as name=value texts.</summary>
        public static string Describe(IRow row)
        {
            var parts = new System.Collections.Generic.List<string>();
            IFields fields = row.Fields;
            for (int i = 0; i < fields.FieldCount; i++)
            {
                IField f = fields.get_Field(i);
                object v = row.get_Value(i);
                string text = v is IGeometry g ? GeometryText.ToWkt(g) : v == null || v is DBNull ? "" : Convert.ToString(v, CultureInfo.InvariantCulture);
                parts.Add(f.Name + "=" + text);
            }
            return string.Join(" ", parts);
        }
    }
}
