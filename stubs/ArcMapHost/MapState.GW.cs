// The host program writes down the state a command leaves in the map besides its graphics: the
// layers' definition queries and unique-value renderers (field, values and their colours), the
// document's data graphs (title, and each series with its where clause, fields and points in
// order) and the graph windows shown.
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;

namespace ArcMapHost
{
    public partial class Host
    {
        public List<string> MapState()
        {
            var lines = new List<string>();
            foreach (ILayer l in MapClass.AllLayers(Map))
            {
                if (l is IFeatureLayerDefinition def && !string.IsNullOrEmpty(def.DefinitionExpression))
                    lines.Add(string.Format("layer {0}: definition query {1}", l.Name, def.DefinitionExpression));
                if (!(l is IGeoFeatureLayer geo) || !(geo.Renderer is IUniqueValueRenderer u) || u.FieldCount == 0) continue;
                var values = Enumerable.Range(0, u.ValueCount).Select(i => u.get_Value(i)).Select(v => v + " " + ColorText(u.get_Symbol(v)));
                lines.Add(string.Format("layer {0}: unique values of {1}: {2}", l.Name, u.get_Field(0), string.Join(", ", values)));
            }
            var graphs = (IDataGraphCollection)Document;
            for (int i = 0; i < graphs.DataGraphCount; i++)
            {
                if (!(graphs.get_DataGraph(i) is DataGraphTClass graph)) continue;
                lines.Add(string.Format("data graph {0} \"{1}\": {2} series", graph.Name, graph.GeneralProperties.Title, graph.Series.Count));
                foreach (SeriesPropertiesClass s in graph.Series)
                    lines.Add(string.Format("  series {0}: where {1}, x {2}, y {3}: {4}", s.Name, s.WhereClause, s.Fields[0], s.Fields[1], string.Join(", ", Points(s))));
            }
            int windows = ((IApplicationWindows)Application).DataWindows.Count;
            if (windows > 0) lines.Add(string.Format("data windows: {0}", windows));
            return lines;
        }

        /// <summary>The points of a series: its table's rows that the where clause finds, in the
        /// series' sort order, each as (x y).</summary>
        static IEnumerable<string> Points(SeriesPropertiesClass s)
        {
            var table = (ITable)s.SourceData;
            string order = string.Join(", ", s.SortFields.Select(f => f.Key + (f.Value ? "" : " DESC")));
            ICursor cursor = table.Search(new QueryFilterClass { WhereClause = s.WhereClause + (order == "" ? "" : " ORDER BY " + order) }, false);
            int x = table.FindField(s.Fields[0]), y = table.FindField(s.Fields[1]);
            for (IRow row = cursor.NextRow(); row != null; row = cursor.NextRow())
                yield return "(" + CellText(row.get_Value(x)) + " " + CellText(row.get_Value(y)) + ")";
        }

        static string CellText(object v) =>
            v is System.DateTime d ? d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) : System.Convert.ToString(v, CultureInfo.InvariantCulture);

        static string ColorText(ISymbol symbol)
        {
            IColor color = (symbol as ISimpleFillSymbol)?.Color ?? (symbol as ILineSymbol)?.Color ?? (symbol as IMarkerSymbol)?.Color;
            return color is IRgbColor rgb ? string.Format("rgb({0},{1},{2})", rgb.Red, rgb.Green, rgb.Blue) : "(default)";
        }
    }
}
