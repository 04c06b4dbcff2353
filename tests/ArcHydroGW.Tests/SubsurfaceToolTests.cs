// The groundwater and subsurface geoprocessing tools run by name as the host's tool dialog runs
// them, on a document and data each test writes; the results are read back from the tables.
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using Xunit;

namespace ArcHydroGW.Tests
{
    public class SubsurfaceToolTests
    {
        /// <summary>Runs a tool with its values as text; the messages come back as lines.</summary>
        static string[] Run(bool succeeds, string tool, params string[] values)
        {
            // Messages are collected so that a failure shows every line the tool wrote.
            IGPMessages messages = new GPMessagesClass();
            bool ok = GPToolRunner.Run(tool, values.ToList(), messages);
            var lines = Enumerable.Range(0, messages.Count).Select(i => messages.GetMessage(i))
                .Select(m => (m.IsError() ? "error: " : "") + m.Description).ToArray();
            // A run counts as succeeding only if the tool returns true and wrote no error. A true
            // return with an error message still counts as failure.
            Assert.True(succeeds == (ok && !lines.Any(l => l.StartsWith("error: "))), string.Join("\n", lines));
            return lines;
        }

        [Fact]
        public void CreateBoreLinesMakesOneVerticalLinePerLogRowFromItsTopToItsBottom()
        {
            var data = new GwData();
            // The values are the well layer and its ID, the output line class and its fields, then
            // the log table's well, unit, top and bottom fields. The closing "#" is left unset.
            Run(true, "CreateBoreLines", "Well", "HydroID", "BoreLine", "WellID", "HGUID", "BoreholeLog", "WellID", "HGUID", "TopElev", "BotElev", "#");
            // Each log row becomes a line at its well's x and y, from TopElev down to BotElev.
            // Well 11 has two rows and well 12 has one.
            Assert.Equal(new[] { "LINESTRING Z (100 200 50, 100 200 40)", "LINESTRING Z (100 200 40, 100 200 20)", "LINESTRING Z (300 400 60, 300 400 45)" },
                data.Rows("BoreLine", "Shape"));
            Assert.Equal(new[] { "11", "11", "12" }, data.Rows("BoreLine", "WellID"));
            Assert.Equal(new[] { "1", "2", "3" }, data.Rows("BoreLine", "HGUID"));
        }

        [Fact]
        public void CreateBoreLinesMakesLinesOnlyForTheWellsItsLayerShows()
        {
            var data = new GwData();
            // A definition query on the Well layer keeps HydroID 12 only. The document is reopened
            // so the layer uses it.
            File.WriteAllText(data.Doc, File.ReadAllText(data.Doc).Replace("layer gw.gdb/Well.tab\n", "layer gw.gdb/Well.tab | HydroID = 12\n"));
            TestHost.Host.OpenDocument(data.Doc);
            Run(true, "CreateBoreLines", "Well", "HydroID", "BoreLine", "WellID", "HGUID", "BoreholeLog", "WellID", "HGUID", "TopElev", "BotElev", "#");
            Assert.Equal(new[] { "12" }, data.Rows("BoreLine", "WellID"));
        }

        [Fact]
        public void TimeSeriesStatisticsGiveEachFeatureTheStatisticsOfItsSeries()
        {
            var data = new GwData();
            string output = Path.Combine(data.Gdb, "WellStats");
            // Series of type 1 are reduced to MEAN and MAX. The two "#" values leave the dates
            // unbounded.
            Run(true, "MakeTimeSeriesStatistics", "Well", "HydroID", "TimeSeries", "FeatureID", "TSDateTime", "TSValue", "TSTypeID", "1", output, "MEAN;MAX", "#", "#");
            // Each well gets one row with its own statistics, 4 and 30 for the means and 5 and 60
            // for the maxima, and keeps its Name.
            Assert.Equal(new[] { "4", "30" }, data.Rows("WellStats", "MEAN_TSValue"));
            Assert.Equal(new[] { "5", "60" }, data.Rows("WellStats", "MAX_TSValue"));
            Assert.Equal(new[] { "MW-1", "MW-2" }, data.Rows("WellStats", "Name"));
        }

        [Fact]
        public void TimeSeriesStatisticsOverDatesWithoutValuesLeaveTheStatisticsEmpty()
        {
            var data = new GwData();
            string output = Path.Combine(data.Gdb, "WellStats");
            // No value falls in 2021, yet each well still gets a row with its name and empty
            // statistics.
            Run(true, "MakeTimeSeriesStatistics", "Well", "HydroID", "TimeSeries", "FeatureID", "TSDateTime", "TSValue", "TSTypeID", "1", output, "MEAN;MAX", "2021-01-01", "2021-12-31");
            Assert.Equal(new[] { "", "" }, data.Rows("WellStats", "MEAN_TSValue"));
            Assert.Equal(new[] { "MW-1", "MW-2" }, data.Rows("WellStats", "Name"));
        }

        static void WriteVolume(GwData data, string faces)
        {
            // A multipatch class with HydroCode and HGUID fields is created to receive the solids.
            data.Write("GeoVolume", "!features multipatch Z", "!spatialreference Local_Meters Meter", "OBJECTID:oid\tShape:geometry\tHydroCode:string(20)\tHGUID:integer");
            // One solid, ID 7 with HGUID 2, has four vertices numbered from 1. The caller supplies
            // its faces.
            File.WriteAllText(Path.Combine(data.Folder, "vol.xml"), "<GeoVolumes><Solid ID=\"7\" HGUID=\"2\"><Vertices NUM=\"4\">" +
                "<Vertex X=\"0\" Y=\"0\" Z=\"0\"/><Vertex X=\"10\" Y=\"0\" Z=\"0\"/><Vertex X=\"0\" Y=\"10\" Z=\"0\"/><Vertex X=\"0\" Y=\"0\" Z=\"10\"/>" +
                "</Vertices><Faces>" + faces + "</Faces></Solid></GeoVolumes>");
            // The class is added as a layer and the document reopened, so the tool can take the
            // layer by name.
            File.AppendAllText(data.Doc, "layer gw.gdb/GeoVolume.tab\n");
            TestHost.Host.OpenDocument(data.Doc);
        }

        [Fact]
        public void ImportGeoVolumeMakesAMultipatchOfEachSolidsFaces()
        {
            var data = new GwData();
            WriteVolume(data, "<Face Visible=\"1\" V1=\"1\" V2=\"2\" V3=\"3\"/><Face Visible=\"1\" V1=\"1\" V2=\"2\" V3=\"4\"/>");
            Run(true, "ImportGeoVolumeFromXML", Path.Combine(data.Folder, "vol.xml"), "GeoVolume", "#");
            // Faces 1-2-3 and 1-2-4 become closed rings that repeat their first vertex. Both sit
            // in one feature.
            Assert.Equal(new[] { "MULTIPOLYGON Z (((0 0 0, 10 0 0, 0 10 0, 0 0 0)), ((0 0 0, 10 0 0, 0 0 10, 0 0 0)))" }, data.Rows("GeoVolume", "Shape"));
            // The solid's ID 7 becomes HydroCode.
            Assert.Equal(new[] { "7" }, data.Rows("GeoVolume", "HydroCode"));
            Assert.Equal(new[] { "2" }, data.Rows("GeoVolume", "HGUID"));
        }

        [Fact]
        public void ImportGeoVolumeStopsAtAFaceNamingAMissingVertex()
        {
            var data = new GwData();
            // With vertices numbered 1 to 4, both 0 and 9 name no vertex.
            WriteVolume(data, "<Face Visible=\"1\" V1=\"0\" V2=\"1\" V3=\"9\"/>");
            Run(false, "ImportGeoVolumeFromXML", Path.Combine(data.Folder, "vol.xml"), "GeoVolume", "#");
            // The failing run leaves the class without any row.
            Assert.Equal(0, data.Table("GeoVolume").RowCount(null));
        }

        static void WriteSectionClasses(GwData data)
        {
            data.Write("GeoSection", "!features multipatch Z", "!spatialreference Local_Meters Meter",
                "OBJECTID:oid\tShape:geometry\tHydroID:integer\tHYDROCODE:string(20)\tSECTIONID:integer\tSNAME:string(20)\tHGUID:integer\tHGUCODE:string(20)");
            data.Write("SectionLine", "!features polyline Z", "!spatialreference Local_Meters Meter",
                "OBJECTID:oid\tShape:geometry\tHydroID:integer\tHYDROCODE:string(20)\tSNAME:string(20)");
        }

        [Fact]
        public void ImportGeoSectionMakesSectionLinesAndCrossSections()
        {
            var data = new GwData();
            WriteSectionClasses(data);
            string xml = Path.Combine(data.Folder, "sections.xml");
            // The section line has two points. The section has four points, forming a closed
            // panel.
            File.WriteAllText(xml, "<GeoSections><SectionLine HydroCode=\"A-A'\" SName=\"A\"><Points><Point X=\"0\" Y=\"0\" Z=\"10\"/><Point X=\"100\" Y=\"0\" Z=\"12\"/></Points></SectionLine>" +
                "<GeoSection HydroCode=\"A-1\" SectionID=\"1\" SName=\"A\" HGUID=\"2\" HGUCode=\"Clay\"><Points><Point X=\"0\" Y=\"0\" Z=\"10\"/><Point X=\"100\" Y=\"0\" Z=\"12\"/>" +
                "<Point X=\"100\" Y=\"0\" Z=\"5\"/><Point X=\"0\" Y=\"0\" Z=\"4\"/></Points></GeoSection></GeoSections>");
            File.AppendAllText(data.Doc, "layer gw.gdb/GeoSection.tab\nlayer gw.gdb/SectionLine.tab\n");
            TestHost.Host.OpenDocument(data.Doc);
            Run(true, "ImportGeoSectionFromXML", xml, "GeoSection", "SectionLine", "#");
            Assert.Equal(new[] { "LINESTRING Z (0 0 10, 100 0 12)" }, data.Rows("SectionLine", "Shape"));
            Assert.Equal(new[] { "A-A'" }, data.Rows("SectionLine", "HYDROCODE"));
            // The section's four points become one ring, closed by repeating the first point.
            Assert.Equal(new[] { "MULTIPOLYGON Z (((0 0 10, 100 0 12, 100 0 5, 0 0 4, 0 0 10)))" }, data.Rows("GeoSection", "Shape"));
            Assert.Equal(new[] { "Clay" }, data.Rows("GeoSection", "HGUCODE"));
        }

        [Fact]
        public void ImportGeoSectionLeavesAnAttributeEmptyWhereItsElementHasNone()
        {
            var data = new GwData();
            WriteSectionClasses(data);
            string xml = Path.Combine(data.Folder, "sections.xml");
            string points = "<Points><Point X=\"0\" Y=\"0\" Z=\"10\"/><Point X=\"100\" Y=\"0\" Z=\"12\"/><Point X=\"100\" Y=\"0\" Z=\"5\"/></Points>";
            File.WriteAllText(xml, "<GeoSections><SectionLine HydroCode=\"A-A'\" SName=\"A\"><Points><Point X=\"0\" Y=\"0\" Z=\"10\"/><Point X=\"100\" Y=\"0\" Z=\"12\"/></Points></SectionLine>" +
                "<GeoSection HydroCode=\"A-1\" SectionID=\"1\" SName=\"A\" HGUID=\"2\" HGUCode=\"Clay\">" + points + "</GeoSection>" +
                "<GeoSection HydroCode=\"A-2\" SectionID=\"1\" SName=\"A\" HGUID=\"3\" HGUCode=\"\">" + points + "</GeoSection></GeoSections>");
            File.AppendAllText(data.Doc, "layer gw.gdb/GeoSection.tab\nlayer gw.gdb/SectionLine.tab\n");
            TestHost.Host.OpenDocument(data.Doc);
            Run(true, "ImportGeoSectionFromXML", xml, "GeoSection", "SectionLine", "#");
            Assert.Equal(new[] { "A-1", "A-2" }, data.Rows("GeoSection", "HYDROCODE"));
            // The empty attribute gives an empty text field.
            Assert.Equal(new[] { "Clay", "" }, data.Rows("GeoSection", "HGUCODE"));
        }

        [Fact]
        public void CreateGroundwaterConfigWritesItsDocumentAndTheNextRunsSeeItsEnvironments()
        {
            var data = new GwData();
            Directory.CreateDirectory(Path.Combine(data.Gdb, "Model"));
            string ahd = Path.Combine(data.Folder, "project.ahd");
            // A project name with a space has its element named with an underscore.
            Run(true, "CreateGroundwaterConfig", data.Folder, Path.Combine(data.Gdb, "Model"), "Proj 1", ahd);
            var doc = new System.Xml.XmlDocument();
            doc.Load(ahd);
            // The settings are found under the project's element, with its underscored name.
            var settings = doc.SelectSingleNode("/ROOT/ArcHydroGW/MapViews/Proj_1/ApSettings");
            Assert.Equal(data.Folder, settings.SelectSingleNode("RasterLocation").InnerText);
            Assert.Equal(Path.Combine(data.Gdb, "Model"), settings.SelectSingleNode("VectorLocation").InnerText);
            // A new geoprocessor reads the environment values that the tool set.
            var gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
            Assert.Equal(ahd, gp.GetEnvironmentValue("ahgwdocument").ToString());
            Assert.Equal("Proj 1", gp.GetEnvironmentValue("ahgwprojectname").ToString());
            // Opening the document with another project name replaces the project environment.
            Run(true, "OpenGroundwaterConfig", ahd, "Proj2", "#");
            Assert.Equal("Proj2", gp.GetEnvironmentValue("ahgwprojectname").ToString());
        }

        [Fact]
        public void OpenGroundwaterConfigGivesTheOpenedDocumentAsItsOutput()
        {
            var data = new GwData();
            string ahd = Path.Combine(data.Folder, "project.ahd");
            Run(true, "CreateGroundwaterConfig", data.Folder, data.Gdb, "Proj1", ahd);
            IGPMessages messages = new GPMessagesClass();
            ESRI.ArcGIS.esriSystem.IArray parameters = null;
            // Running the function directly hands back its parameters, so the output value can be
            // read.
            Assert.True(GPToolRunner.RunFunction(GPToolRunner.Find("OpenGroundwaterConfig"), new[] { ahd, "Proj1", "#" }, messages, ref parameters));
            Assert.Equal(ahd, ((IGPParameter)parameters.get_Element(0)).Value.GetAsText());
            // Element 0, the document given, and element 2, the output, both hold the opened
            // document.
            Assert.Equal(ahd, ((IGPParameter)parameters.get_Element(2)).Value.GetAsText());
        }

        [Fact]
        public void AddToRasterSeriesPutsTheRasterInTheCatalogWithItsDates()
        {
            var data = new GwData();
            data.Write("Heads", "!features polygon", "OBJECTID:oid\tShape:geometry\tName:string(50)\tStartDate:date\tEndDate:date");
            // Copying dem.asc gives a raster whose file name is head2020.
            File.Copy(Path.Combine(data.Folder, "dem.asc"), Path.Combine(data.Folder, "head2020.asc"));
            Run(true, "AddToRasterSeries", Path.Combine(data.Folder, "head2020.asc"), Path.Combine(data.Gdb, "Heads"), "StartDate", "2020-01-01", "EndDate", "2020-12-31", "#");
            // The raster is copied into the geodatabase folder.
            Assert.True(File.Exists(Path.Combine(data.Gdb, "head2020.asc")));
            // The catalog row takes the raster's name without its extension.
            Assert.Equal(new[] { "head2020" }, data.Rows("Heads", "Name"));
            // The dates are compared in their invariant-culture text form.
            Assert.Equal(new System.DateTime(2020, 1, 1).ToString(System.Globalization.CultureInfo.InvariantCulture), data.Rows("Heads", "StartDate").Single());
            Assert.Equal(new System.DateTime(2020, 12, 31).ToString(System.Globalization.CultureInfo.InvariantCulture), data.Rows("Heads", "EndDate").Single());
        }

        [Fact]
        public void RastersToGeoVolumesAndTheLicenceTestStopAtTheirRefusedChecks()
        {
            new GwData();
            // RastersToGeoVolumes reports itself as unlicensed here.
            IGPFunction rasters = ArcMapHost.Host.Factories().Single().GetFunction("RastersToGeoVolumes");
            Assert.False(rasters.IsLicensed());
            // DummyCommand succeeds even though both of its checks refuse. Its messages give each
            // check's result.
            var lines = Run(true, "DummyCommand", "1");
            Assert.Equal(new[] { "About to call CheckLicense (ESRI check)...", "Checking ESRI license.  Result:  0",
                "About to call fnCopyProtectionCheck (AHGW check)...", "Checking AHGW license.  Result:  False" }, lines);
        }
    }
}
