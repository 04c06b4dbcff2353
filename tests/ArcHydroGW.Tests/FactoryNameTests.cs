// Every tool of the groundwater function factory, as the host lists them: the factory creates it,
// the tool finds its own name back through the factory, and its parameters build.
using System.Collections.Generic;
using ArcHydroGW.GPFactory;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using Xunit;

namespace ArcHydroGW.Tests
{
    public class FactoryNameTests
    {
        public static IEnumerable<object[]> ToolNames()
        {
            IEnumGPName names = new AHFunctionFactory().GetFunctionNames();
            names.Reset();
            for (var name = names.Next() as IGPName; name != null; name = names.Next() as IGPName)
                yield return new object[] { name.Name };
        }

        [Theory]
        [MemberData(nameof(ToolNames))]
        public void ToolFindsItsNameBackAndBuildsItsParameters(string toolName)
        {
            // The host registers the install folder where the tools find their configuration.
            Assert.NotNull(TestHost.Host);
            IGPFunction function = new AHFunctionFactory().GetFunction(toolName);
            Assert.NotNull(function);
            Assert.Equal(toolName, function.Name);
            var fullName = function.FullName as IGPName;
            Assert.NotNull(fullName);
            Assert.Equal(toolName, fullName.Name);
            IArray parameters = function.ParameterInfo;
            Assert.NotNull(parameters);
            Assert.True(parameters.Count > 0);
        }
    }
}
