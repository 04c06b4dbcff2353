// The host program writes down the state a command leaves in the map besides its graphics and
// data graphs: the layers' definition queries and unique-value renderers (field, values and their
// colours) and the graph windows shown.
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
