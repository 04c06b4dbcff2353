// The host program's document: a plain text file <name>.mxd whose lines name the map's layers and
// standalone tables (paths relative to the document, top layer first, a definition query after
// `|`); the map takes the document's name, and the document counts as saved at its path.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.StandIn;

namespace ArcMapHost
{
    public partial class Host
    {
        public MxDocumentClass Document => (MxDocumentClass)Application.Document;
        public IMap Map => Document.FocusMap;

        /// <summary>Opens a document file: builds its focus map with the feature layers, raster
        /// layers and standalone tables its lines name.</summary>
        public void OpenDocument(string file)
        {
            string path = Path.GetFullPath(file);
            string folder = Path.GetDirectoryName(path);
            var map = new MapClass { Name = Path.GetFileNameWithoutExtension(path) };
            var layers = new List<ILayer>();
            int lineNo = 0;
            foreach (string raw in File.ReadAllLines(path))
            {
                lineNo++;
                string line = raw.Trim();
                if (line == "" || line.StartsWith("#")) continue;
                int space = line.IndexOfAny(new[] { ' ', '\t' });
                string kind = space < 0 ? line : line.Substring(0, space);
                string rest = space < 0 ? "" : line.Substring(space + 1).Trim();
                string definition = "";
                int bar = rest.IndexOf('|');
                if (bar >= 0) { definition = rest.Substring(bar + 1).Trim(); rest = rest.Substring(0, bar).Trim(); }
                if (rest == "" || (kind != "layer" && kind != "table"))
                    throw new FormatException(string.Format("{0}:{1}: expected 'layer <path> [| <query>]' or 'table <path>'", file, lineNo));
                string datasetPath = Path.Combine(folder, rest.Replace('\\', '/'));
                IDataset ds = StandInData.OpenDataset(datasetPath);
                if (ds == null) throw new FileNotFoundException(string.Format("{0}:{1}: no dataset {2}", file, lineNo, rest));
                // The map takes the spatial reference of its first layer that has one.
                if (kind == "layer" && map.SpatialReference == null && ds is IGeoDataset geo && geo.SpatialReference != null)
                    map.SpatialReference = geo.SpatialReference;
                if (kind == "table")
                    map.AddStandaloneTable(new StandaloneTable { Name = ds.Name, Table = (ITable)ds });
                else if (ds is IFeatureClass fc)
                    layers.Add(new FeatureLayerClass { FeatureClass = fc, Name = ds.Name, DefinitionExpression = definition });
                else if (ds is IRasterDataset rds)
                {
                    var rl = new RasterLayerClass();
                    rl.CreateFromDataset(rds);
                    rl.Name = ds.Name;
                    layers.Add(rl);
                }
                else
                    throw new FormatException(string.Format("{0}:{1}: {2} is a table, not a layer", file, lineNo, rest));
            }
            // The map puts each added layer on top: add the bottom one first.
            for (int i = layers.Count - 1; i >= 0; i--) map.AddLayer(layers[i]);
            Document.FocusMap = map;
            Document.SelectedItem = null;
            Document.Title = Path.GetFileName(path);
            Document.Path = path;
            StandInData.FocusMap = map;
        }

        /// <summary>The graphics of the focus map as lines: the count of elements of the map and
        /// of each named graphics layer that holds any.</summary>
        public List<string> Graphics()
        {
            var lines = new List<string>();
            var basic = (CompositeGraphicsLayerClass)Map.BasicGraphicsLayer;
            if (basic.Elements.Count > 0) lines.Add(string.Format("graphics: {0} element(s)", basic.Elements.Count));
            foreach (GraphicsSubLayer l in basic.Layers)
                if (l.Elements.Count > 0) lines.Add(string.Format("graphics layer {0}: {1} element(s)", l.Name, l.Elements.Count));
            return lines;
        }

        /// <summary>The layer of the focus map (group layers opened up) with that name.</summary>
        public ILayer FindLayer(string name)
        {
            ILayer layer = MapClass.AllLayers(Map).FirstOrDefault(l => string.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase));
            if (layer == null) throw new ArgumentException("the map has no layer " + name);
            return layer;
        }

        /// <summary>Selects the features of a layer that the where clause finds (a new selection)
        /// and makes the layer the selected item of the table of contents (a layer without
        /// features, such as a raster layer, only becomes the selected item).</summary>
        public int Select(string layerName, string where)
        {
            ILayer layer = FindLayer(layerName);
            Document.SelectedItem = layer;
            if (!(layer is IFeatureSelection selection)) return 0;
            selection.SelectFeatures(new QueryFilterClass { WhereClause = where }, esriSelectionResultEnum.esriSelectionResultNew, false);
            return selection.SelectionSet.Count;
        }
    }
}
