// The MODFLOW output import tools run through the host's gp on the hand-made model (ImportModel)
// imported first: a head file and budget files written in MODFLOW's binary layout (2 time steps,
// 3 x 4 x 2 cells) come into OutputTime, OutputHead and OutputFlow, from the OutputFiles table
// (AddOutputFile, FillOutputArrays) or from the name file (ImportModflowOutput).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using Xunit;

namespace ArcHydroGW.Tests
{
    public class ImportOutputTests
    {
        /// <summary>
        /// Converting with the invariant culture keeps the well-flow strings built below, such as
        /// "1 7 -500", the same on any machine culture, because the decimal and minus signs don't
        /// follow the local settings.
        /// </summary>
        static string Num(object v) { return Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture); }

        /// <summary>The times, heads and flows of the model's output files in the output tables:
        /// the heads when heads, the flows right face when flows, the wells' flows when wells.</summary>
        static void CheckOutput(ImportModel m, bool heads, bool wells, bool flows = true)
        {
            // There are two time steps, one in each stress period. Sorting the "TimeID SPNum
            // TSNum" strings makes the check independent of the order in which the tool writes its
            // rows.
            Assert.Equal(new[] { "1 1 1", "2 2 2" }, ImportModel.Text(m.T("OutputTime"), "TimeID", "SPNum", "TSNum").OrderBy(r => r));
            var head = ImportModel.Rows(m.T("OutputHead"));
            // 48 is 2 time steps times the 24 cells of 3 x 4 x 2. Without heads the table must
            // hold no row at all, not just fewer rows.
            Assert.Equal(heads ? 48 : 0, head.Count);
            if (heads)
            {
                // Time step 1 ends period 1 at 10. The step with TSNum 2 ends period 2 at a total
                // of 10 + 5 = 15, which is 5 into that period.
                Assert.Equal(new[] { "1 1 10 10", "2 2 15 5" }, ImportModel.Text(m.T("OutputTime"), "TimeID", "TSNum", "TotalTime", "PeriodTime").OrderBy(r => r));
                // Each stored head is compared, to 4 decimals, with the value ImportModel.Head
                // gives for the same TimeID and IJK, so every cell of every step is checked
                // against its own expected number.
                foreach (var r in head)
                    Assert.Equal(ImportModel.Head(Convert.ToInt32(r["TimeID"]), Convert.ToInt32(r["IJK"])), Convert.ToDouble(r["Head"]), 4);
            }
            var flow = ImportModel.Rows(m.T("OutputFlow"));
            // When flows are off, the check returns here. No flow row of any type, wells included,
            // may exist.
            if (!flows) { Assert.Empty(flow); return; }
            var rightFace = flow.Where(r => Convert.ToInt32(r["FlowType"]) == 1).ToList();
            // As with heads, 48 right-face rows means one per cell per time step.
            Assert.Equal(48, rightFace.Count);
            foreach (var r in rightFace)
                Assert.Equal(ImportModel.Flow(Convert.ToInt32(r["TimeID"]), Convert.ToInt32(r["IJK"])), Convert.ToDouble(r["Flow"]), 4);
            // Well rows are type 4: cell 7 at -500 for time 1 and -1000 for time 2. When wells are
            // not expected, the sequence must be empty.
            Assert.Equal(wells ? new[] { "1 7 -500", "2 7 -1000" } : new string[0],
                flow.Where(r => Convert.ToInt32(r["FlowType"]) == 4).Select(r => Num(r["TimeID"]) + " " + Num(r["IJK"]) + " " + Num(r["Flow"])).OrderBy(r => r));
        }

        /// <summary>
        /// The five tables are given in the order in which they are passed to FillOutputArrays,
        /// with OutputFiles first.
        /// </summary>
        static string[] OutputTables(ImportModel m)
        {
            return new[] { "OutputFiles", "OutputTime", "OutputHead", "OutputDrawdown", "OutputFlow" }.Select(m.T).ToArray();
        }

        static string ImportOutput(ImportModel m, bool succeeds, bool heads, bool flows = true)
        {
            // The three leading flags are heads, a fixed "false", and flows. The input tables
            // follow, then the four output tables. The returned text is what a test searches for a
            // reported message.
            return m.Gp(succeeds, "ImportModflowOutput", new[] { heads ? "true" : "false", "false", flows ? "true" : "false" }
                .Concat(new[] { "MDFGlobals", "NameFile", "OCVars", "CBFlags", "OutputTime", "OutputHead", "OutputDrawdown", "OutputFlow" }.Select(m.T)).ToArray());
        }

        [Fact]
        public void AddOutputFileStoresTheFileAsABlobOrByPath()
        {
            var m = new ImportModel("addfile");
            m.ImportTables();
            // The sixth value "true" makes AddOutputFile keep the head file's bytes in the File
            // blob. The seventh value "false" leaves the blob uncompressed.
            m.Gp(true, "AddOutputFile", m.T("OutputFiles"), m.File_("m.hed"), "Head", "heads of the run", "binary", "true", "false");
            m.Gp(true, "AddOutputFile", m.T("OutputFiles"), m.File_("m.ccf"), "CCF", "budget", "binary", "false", "false");
            var rows = ImportModel.Rows(m.T("OutputFiles"));
            Assert.Equal(new[] { "Head heads of the run binary", "CCF budget binary" }, rows.Select(r => r["FileType"] + " " + r["Description"] + " " + r["Format"]));
            string saved = Path.Combine(m.Folder, "saved.hed");
            ((IMemoryBlobStream)rows[0]["File"]).SaveToFile(saved);
            Assert.Equal(File.ReadAllBytes(m.File_("m.hed")), File.ReadAllBytes(saved));
            // A file added with "false" has no blob. Its full path is kept in Path instead.
            Assert.Null(rows[1]["File"]);
            Assert.Equal(m.File_("m.ccf"), rows[1]["Path"]);
        }

        [Fact]
        public void FillOutputArraysReadsTheFilesOfTheOutputFilesTable()
        {
            var m = new ImportModel("fill");
            m.ImportTables();
            // "#" leaves the description and the format unset.
            m.Gp(true, "AddOutputFile", m.T("OutputFiles"), m.File_("m.hed"), "Head", "#", "#", "true", "false");
            m.Gp(true, "AddOutputFile", m.T("OutputFiles"), m.File_("m.ccf"), "CCF", "#", "#", "false", "false");
            m.Gp(true, "FillOutputArrays", OutputTables(m));
            // Only the unit-50 budget m.ccf is listed, so no well flows are expected.
            CheckOutput(m, true, false);
        }

        [Fact]
        public void ACompressedBlobIsReadBack()
        {
            var m = new ImportModel("zip");
            m.ImportTables();
            m.Gp(true, "AddOutputFile", m.T("OutputFiles"), m.File_("m.hed"), "Head", "#", "#", "true", "true");
            m.Gp(true, "AddOutputFile", m.T("OutputFiles"), m.File_("m.ccf"), "CCF", "#", "#", "true", "true");
            var row = ImportModel.Rows(m.T("OutputFiles")).First();
            // The first row is the head file. It was added with both flags true, so its Compress
            // field is set.
            Assert.True(Convert.ToBoolean(row["Compress"]));
            string saved = Path.Combine(m.Folder, "saved.zip");
            ((IMemoryBlobStream)row["File"]).SaveToFile(saved);
            byte[] zip = File.ReadAllBytes(saved);
            // "PK" starts a zip archive, so the compressed blob is stored as a zip of the file.
            Assert.Equal("PK", System.Text.Encoding.ASCII.GetString(zip, 0, 2));
            // The zip keeps its entry names as plain text, so the source name m.hed can be found
            // in the archive's bytes.
            Assert.Contains("m.hed", System.Text.Encoding.ASCII.GetString(zip));
            m.Gp(true, "FillOutputArrays", OutputTables(m));
            CheckOutput(m, true, false);
        }

        [Fact]
        public void ImportOutputReadsTheFilesOfTheNameFileWithSeveralBudgetUnits()
        {
            // LPF, RIV and RCH save their budgets on unit 50, WEL on unit 51
            var m = new ImportModel("output");
            m.ImportTables();
            // heads alone: no budget file is read
            ImportOutput(m, true, true, false);
            CheckOutput(m, true, false, false);
            // The second run imports into tables that already hold heads. CheckOutput counts
            // exactly 48 head rows, so the rerun must replace the earlier rows rather than add to
            // them.
            ImportOutput(m, true, true);
            CheckOutput(m, true, true);
        }

        [Fact]
        public void ABudgetUnitMissingFromTheNameFileIsReportedAndTheOtherFilesImported()
        {
            var m = new ImportModel("nounit");
            // Dropping the entry with unit 51 removes the file the WEL budget is saved to.
            m.Write("m.nam", File.ReadAllLines(m.File_("m.nam")).Where(l => !l.Contains(" 51 ")).ToArray());
            m.ImportTables();
            // The run is reported as failing, yet the head file and the unit-50 budget are still
            // imported, without well flows.
            ImportOutput(m, false, true);
            CheckOutput(m, true, false);
        }

        [Fact]
        public void ImportOutputReadsOneBudgetUnit()
        {
            var m = new ImportModel("oneunit");
            // The WEL file saves its budget on unit 50 and puts one well at -500, IFACE 6, in
            // layer 1, row 2, column 3. In a grid of 4 columns that cell is IJK (2 - 1) * 4 + 3 =
            // 7. The final -1 reuses the well in period 2.
            m.Write("m.wel", "# WEL", "1 50 AUX IFACE", "1 0", "1 2 3 -500.0 6", "-1 0");
            // m.ccf is rewritten to match a single budget unit. The well flows are then expected
            // from it alone.
            m.WriteBudget("m.ccf", true, true, true);
            m.ImportTables();
            ImportOutput(m, true, true);
            CheckOutput(m, true, true);
        }

        [Fact]
        public void ATextHeadFileIsReportedAndSkipped()
        {
            var m = new ImportModel("text");
            // Dropping "(BINARY)" declares unit 30 as a formatted data file.
            m.Write("m.nam", File.ReadAllLines(m.File_("m.nam")).Select(l => l.Replace("DATA(BINARY) 30", "DATA 30")).ToArray());
            // The head file is replaced by text lines, so it no longer has the binary layout.
            m.Write("m.hed", "  HEAD IN LAYER   1 AT END OF TIME STEP   1 IN STRESS PERIOD    1", "  99.5 99.0 98.5 98.0");
            m.ImportTables();
            // The run fails with the binary-only message. The heads are skipped, but the flows and
            // well flows are still imported.
            string output = ImportOutput(m, false, true);
            Assert.Contains("only reads solution files in binary format", output);
            CheckOutput(m, false, true);
        }

        [Fact]
        public void AHeadFileNotUsedIsLeftOut()
        {
            var m = new ImportModel("unused");
            // A "#" comments out the head entry. The import then treats it as unused and succeeds
            // without heads.
            m.Write("m.nam", File.ReadAllLines(m.File_("m.nam")).Select(l => l.Replace("DATA(BINARY) 30", "#DATA(BINARY) 30")).ToArray());
            m.ImportTables();
            ImportOutput(m, true, true);
            CheckOutput(m, false, true);
        }
    }
}
