// The host program writes down the state a command leaves in the map besides its graphics: the
// layers' definition queries and unique-value renderers (field, values and their colours) and the
// document's data graphs with their series and the graph windows shown.
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;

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
                lines.Add(string.Format("data graph {0}: {1} series", graph.Name, graph.Series.Count));
                foreach (SeriesPropertiesClass s in graph.Series)
                    lines.Add(string.Format("  series {0}: {1} where {2}, sorted by {3}", s.Name, s.SeriesType, s.WhereClause,
                        string.Join(", ", s.SortFields.Select(f => f.Key + (f.Value ? "" : " desc")))));
            }
            int windows = ((IApplicationWindows)Application).DataWindows.Count;
            if (windows > 0) lines.Add(string.Format("data windows: {0}", windows));
            return lines;
        }

        static string ColorText(ISymbol symbol)
        {
            IColor color = (symbol as ISimpleFillSymbol)?.Color ?? (symbol as ILineSymbol)?.Color ?? (symbol as IMarkerSymbol)?.Color;
            return color is IRgbColor rgb ? string.Format("rgb({0},{1},{2})", rgb.Red, rgb.Green, rgb.Blue) : "(default)";
        }
    }
}
