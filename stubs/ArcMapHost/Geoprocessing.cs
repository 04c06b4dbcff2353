// Stand-in for the desktop host's geoprocessing catalogue: the tools of every registered function
// factory, by category and name, and the parameters a tool declares.
using System.Collections.Generic;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;

namespace ArcMapHost
{
    public partial class Host
    {
        /// <summary>The registered geoprocessing function factories.</summary>
        public static List<IGPFunctionFactory> Factories()
        {
            var factories = new List<IGPFunctionFactory>();
            foreach (var id in ComponentCategories.Members("GPFunctionFactories"))
                if (System.Activator.CreateInstance(ComClasses.Resolve(id)) is IGPFunctionFactory f) factories.Add(f);
            return factories;
        }

        /// <summary>One line per tool of every registered factory: category, name, display name.</summary>
        public List<string> Tools()
        {
            var lines = new List<string>();
            foreach (IGPFunctionFactory factory in Factories())
            {
                IEnumGPName names = factory.GetFunctionNames();
                names.Reset();
                for (var name = names.Next() as IGPName; name != null; name = names.Next() as IGPName)
                    lines.Add(string.Format("{0}\t{1}\t{2}", name.Category, name.Name, name.DisplayName));
            }
            return lines;
        }

        /// <summary>The parameters of a tool: name, display name, data type, direction and whether
        /// it is required, optional or derived.</summary>
        public List<string> Parameters(string toolName)
        {
            foreach (IGPFunctionFactory factory in Factories())
            {
                if (factory.GetFunctionName(toolName) == null) continue;
                IGPFunction function = factory.GetFunction(toolName);
                if (function == null) throw new System.ArgumentException("the factory does not create " + toolName);
                IArray info = function.ParameterInfo;
                if (info == null) throw new System.InvalidOperationException(toolName + " gives no parameters");
                var lines = new List<string>();
                for (int i = 0; i < info.Count; i++)
                {
                    var p = (IGPParameter)info.get_Element(i);
                    lines.Add(string.Format("{0}\t{1}\t{2}\t{3}\t{4}", p.Name, p.DisplayName,
                        p.DataType == null ? "" : p.DataType.DisplayName,
                        p.Direction == esriGPParameterDirection.esriGPParameterDirectionOutput ? "output" : "input",
                        p.ParameterType.ToString().Replace("esriGPParameterType", "").ToLowerInvariant()));
                }
                return lines;
            }
            throw new System.ArgumentException("no tool named " + toolName);
        }
    }
}
