// The groundwater toolbars and the geoprocessing factory as the host finds them after registering the parts.
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Geoprocessing;
using Xunit;

namespace ArcHydroGW.Tests
{
    /// <summary>
    /// Two tests read the shared TestHost.Host, which is built once per test run, so both see the
    /// same registered toolbars and factories. One test compares the full text listing of each
    /// toolbar, nested by indentation, against expected lines. The other checks the tool count and
    /// that several tool names resolve through the single factory to the expected classes.
    /// </summary>
    public class ToolbarTests
    {
        /// <summary>
        /// Returns the lines that follow the toolbar header and start with a space, which are that
        /// toolbar's nested entries. For example, with the header at index 4, it takes from index 5
        /// up to the next unindented line, such as the following toolbar header.
        /// </summary>
        static List<string> BarLines(List<string> lines, string toolbar)
        {
            // IndexOf needs an exact match on the whole line and returns the first match, or -1 if
            // the header is absent.
            int i = lines.IndexOf(toolbar);
            // When the header is missing, the message prints the whole listing so the actual
            // headers can be compared.
            Assert.True(i >= 0, string.Join("\n", lines));
            // TakeWhile stops at the first line without a leading space, so entries of the next
            // toolbar are never included.
            return lines.Skip(i + 1).TakeWhile(l => l.StartsWith(" ")).ToList();
        }

        [Fact]
        public void BothToolbarsListTheirMenusAndItems()
        {
            // Assert.Equal compares the sequences element by element, so any added, removed,
            // renamed or reordered entry fails the test.
            var lines = TestHost.Host.Bars();
            Assert.Equal(new[] {
                "  menu \"Arc Hydro GW\" (ArcHydroGW.ArcHydro.Toolbar.AHGWMenu)",
                "    command \"Text Import\" (ArcHydroGW.ArcHydro.Import.TextImportCommand)",
                "    command \"Flow Direction Generator\" (ArcHydroGW.ArcHydro.FlowDirection.FlowDirection)",
                "    command \"Add to Raster Series\" (ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_RasterSeries)",
                "    | command \"Make Time Series Statistics\" (ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_TsStats)",
                "    command \"Time Series Grapher Setup\" (ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapherSetupCommand)",
                "  menu \"Subsurface\" (ArcHydroGW.ArcHydro.Toolbar.SubsurfaceMenu)",
                "    command \"Import GeoSection From XML\" (ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_GeoSection)",
                "    command \"Import GeoVolume From XML\" (ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_GeoVolume)",
                "    | command \"HGU Color Manager\" (ArcHydroGW.ArcHydro.HGUManager.HGUManagerCommand)",
                "    command \"Borehole/Well Editor\" (ArcHydroGW.SubsurfaceAnalyst.Wells.BoreholeEditorCommand)",
                "    command \"Create BoreLines\" (ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_Borelines)",
                "  menu \"ApUtilities\" (ArcHydroGW.ArcHydro.Toolbar.ApUtilitiesMenu)",
                "    command \"Create Arc Hydro GW Configuration\" (ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_CreateGWConfig)",
                "    command \"Open Arc Hydro GW Configuration\" (ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_OpenGWConfig)",
                "  | tool \"Assign Related ID\" (ArcHydroGW.ArcHydro.General.AssignRelatedId)",
                "  tool \"Time Series Grapher\" (ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapher)",
                "  | control \"Definition Query\" (ArcHydroGW.ArcHydro.Toolbar.DefinitionQueryCB)",
                "  | menu \"Help\" (ArcHydroGW.ArcHydro.Toolbar.AHGWHelpMenu)",
                "    control \"Open Online Help\" (ArcHydroGW.ArcHydro.Toolbar.OpenWikiCommand)",
                "    | command \"About...\" (ArcHydroGW.ArcHydro.Toolbar.AboutCommand)",
                "    | command \"Register\" (ArcHydroGW.ArcHydro.Toolbar.RegisterCommand)" },
                BarLines(lines, "toolbar \"Arc Hydro Groundwater Toolbar\" (ArcHydroGW.ArcHydro.Toolbar.ArcHydroGWToolbar)"));
            // This Help menu uses its own OpenWikiCommand class, but it lists the same
            // AboutCommand and RegisterCommand classes as the groundwater toolbar.
            Assert.Equal(new[] {
                "  menu \"MODFLOW Analyst\" (ArcHydroGW.ModflowAnalyst.Toolbar.ModflowAnalystMenu)",
                "    command \"Import MODFLOW Model\" (ArcHydroGW.ModflowAnalyst.Toolbar.GP_Commands.GPCommand_ImportModflowModel)",
                "  | control \"MODFLOW Query Filter\" (ArcHydroGW.ModflowAnalyst.Toolbar.ToolbarFilter)",
                "  | menu \"Help\" (ArcHydroGW.ModflowAnalyst.Toolbar.MAHelpMenu)",
                "    control \"Open Online Help\" (ArcHydroGW.ModflowAnalyst.Toolbar.OpenWikiCommand)",
                "    | command \"About...\" (ArcHydroGW.ArcHydro.Toolbar.AboutCommand)",
                "    | command \"Register\" (ArcHydroGW.ArcHydro.Toolbar.RegisterCommand)" },
                BarLines(lines, "toolbar \"MODFLOW Analyst Toolbar\" (ArcHydroGW.ModflowAnalyst.Toolbar.ModflowAnalystToolbar)"));
        }

        [Fact]
        public void FactoryCreatesTheGroundwaterAndSubsurfaceTools()
        {
            var host = TestHost.Host;
            // Each tool line is split on tabs and its second field is kept as the tool name; a
            // line with no tab would throw here.
            var tools = host.Tools().Select(l => l.Split('\t')[1]).ToList();
            // The exact total ties this test to every registered tool, not only the nine checked
            // below.
            Assert.Equal(63, tools.Count);
            // Maps a tool name to the full class name the factory must return for it; only these
            // entries are checked one by one.
            var classes = new Dictionary<string, string> {
                { "MakeTimeSeriesStatistics", "ArcHydroGW.ArcHydro.GPtoolkit.TimeSeriesStatsFunction" },
                { "AddToRasterSeries", "ArcHydroGW.ArcHydro.GPtoolkit.AddToRasterSeriesFunction" },
                { "CreateGroundwaterConfig", "ArcHydroGW.ArcHydro.GPtoolkit.Setup.CreateGWConfigFunction" },
                { "OpenGroundwaterConfig", "ArcHydroGW.ArcHydro.GPtoolkit.Setup.OpenGWConfigFunction" },
                { "CreateBoreLines", "ArcHydroGW.SubsurfaceAnalyst.GPtoolkit.CreateBoreLinesFunction" },
                { "ImportGeoVolumeFromXML", "ArcHydroGW.SubsurfaceAnalyst.GPtoolkit.Import3D.ImportGeoVolumeFromXMLFunction" },
                { "ImportGeoSectionFromXML", "ArcHydroGW.SubsurfaceAnalyst.GPtoolkit.Import3D.ImportGeoSectionFromXMLFunction" },
                { "RastersToGeoVolumes", "ArcHydroGW.SubsurfaceAnalyst.GPtoolkit.RastersToGeoVolumes" },
                { "DummyCommand", "ArcHydroGW.ArcHydro.GPtoolkit.DummyCommand" } };
            // Single throws if the host reports no factory or more than one.
            IGPFunctionFactory factory = ArcMapHost.Host.Factories().Single();
            foreach (var pair in classes)
            {
                // Each name must appear in the host's listing, come back from GetFunction as
                // exactly the mapped type, and report itself under the same Name.
                Assert.Contains(pair.Key, tools);
                IGPFunction function = factory.GetFunction(pair.Key);
                Assert.Equal(pair.Value, function.GetType().FullName);
                Assert.Equal(pair.Key, function.Name);
            }
        }
    }
}
