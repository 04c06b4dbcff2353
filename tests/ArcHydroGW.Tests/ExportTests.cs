// The MODFLOW Analyst export tools run with the host's gp over the hand-made model: each writes its
// MODFLOW input file, read back as MODFLOW reads it; then the rules they rest on.
using System.IO;
using System.Linq;
using Xunit;

namespace ArcHydroGW.Tests
{
    public class ExportTests
    {
        /// <summary>
        /// Written once when the class is first used and shared by the tests that read it; the
        /// tests that expect a failure write under distinct names ("kept.dis", "noaux.wel") or into
        /// a folder of their own.
        /// </summary>
        static readonly string Model = ExportModel.Write();

        [Fact]
        public void DisFileHoldsTheGridTheLayersAndTheStressPeriodsBySpid()
        {
            // The single comments value is expected to come back split at its semicolon into two
            // comment lines.
            var dis = ExportModel.Export(Model, "ExportDISFile", "model.dis", ("comments", "Hand-made;grid"));
            Assert.Equal(new[] { "Hand-made", "grid" }, dis.Comments);
            // Each Text() or Array() call consumes the next item of the file, so these assertions
            // must stay in file order; this line is NLAY NROW NCOL NPER ITMUNI LENUNI: 2 layers, 3
            // rows, 4 columns and 2 stress periods.
            Assert.Equal("2 3 4 2 4 2", dis.Text());
            // LAYCBD, one flag per layer: neither layer has a confining bed below it.
            Assert.Equal("0 0", dis.Text());
            // DELR has one width per column (4 values) and DELC one per row (3 values).
            Assert.Equal(new double[] { 100, 200, 300, 400 }, dis.Array(4));
            Assert.Equal(new double[] { 50, 50, 50 }, dis.Array(3));
            // Array(12) consumes one whole 3 by 4 layer array; only the first four cells of the
            // top are checked.
            Assert.Equal(new double[] { 101, 102, 103, 104 }, dis.Array(12).Take(4));
            // Distinct().Single() holds only if every one of the 12 cells has that one value: 50
            // for the bottom of layer 1, then 0 for layer 2.
            Assert.Equal(50, dis.Array(12).Distinct().Single());
            Assert.Equal(0, dis.Array(12).Distinct().Single());
            // One line per stress period, PERLEN NSTP TSMULT and Ss/Tr: period 1 is steady state
            // with one step; period 2 is transient with 10 steps growing by 1.2.
            Assert.Equal("1 1 1 SS", dis.Text());
            Assert.Equal("30 10 1.2 TR", dis.Text());
            // Nothing may follow the last stress period line.
            Assert.True(dis.AtEnd);
        }

        [Fact]
        public void BasicFileHoldsIboundHnofloAndStartingHeads()
        {
            var bas = ExportModel.Export(Model, "ExportPackageBasic", "model.ba6");
            Assert.Equal("Hand-made", bas.Comments.Single());
            Assert.Equal("FREE", bas.Text());
            // The IBOUND array of layer 1, whose first cell is -1 and the next three are 1; the
            // following array is layer 2, active everywhere.
            Assert.Equal(new double[] { -1, 1, 1, 1 }, bas.Array(12).Take(4));
            Assert.Equal(1, bas.Array(12).Distinct().Single());
            // HNOFLO sits between the IBOUND arrays and the starting-head arrays, which are both a
            // constant 100.
            Assert.Equal("-999", bas.Text());
            Assert.Equal(100, bas.Array(12).Distinct().Single());
            Assert.Equal(100, bas.Array(12).Distinct().Single());
            Assert.True(bas.AtEnd);
        }

        [Fact]
        public void LpfFileHoldsTheLayerTypesAndEachLayersArrays()
        {
            var lpf = ExportModel.Export(Model, "ExportPackageLPF", "model.lpf");
            // ILPFCB HDRY NPLPF: cell-by-cell flows on unit 50, HDRY -888 and no parameters; the
            // next five lines are LAYTYP, LAYAVG, CHANI, LAYVKA and LAYWET, one value per layer.
            Assert.Equal("50 -888 0", lpf.Text());
            Assert.Equal(new[] { "1 0", "0 0", "1 1", "0 0", "0 0" }, Enumerable.Range(0, 5).Select(n => lpf.Text()));
            // Layer 1 (convertible, transient model): HK, VKA, Ss, Sy; layer 2: HK, VKA, Ss.
            Assert.Equal(new double[] { 11, 12, 13, 14 }, lpf.Array(12).Take(4));
            // Each lambda call consumes a whole array and keeps its first value, so these three
            // calls read VKA, Ss and Sy of layer 1 in that order.
            Assert.Equal(new[] { 1, 1E-05, 0.2 }, Enumerable.Range(0, 3).Select(n => lpf.Array(12)[0]));
            // Layer 2 has no Sy array, so after its HK, VKA and Ss the file must be at its end.
            Assert.Equal(new[] { 5, 1, 1E-05 }, Enumerable.Range(0, 3).Select(n => lpf.Array(12)[0]));
            Assert.True(lpf.AtEnd);
        }

        [Fact]
        public void BcfFileHoldsTheLayerTypesAndEachLayersArrays()
        {
            var bcf = ExportModel.Export(Model, "ExportPackageBCF", "model.bcf");
            // IBCFCB HDRY IWDFLG WETFCT IWETIT IHDWET, then the layer types on the next line and
            // the two-value TRPY anisotropy array.
            Assert.Equal("50 -888 0 1 1 0", bcf.Text());
            Assert.Equal("1 0", bcf.Text());
            Assert.Equal(new double[] { 1, 1 }, bcf.Array(2));
            // Layer 1 (LAYCON 1): Sf1, HY, Vcont; layer 2 (LAYCON 0, bottom): Sf1, Tran.
            Assert.Equal(new[] { 0.0001, 10, 0.01, 0.0001, 1000 }, Enumerable.Range(0, 5).Select(n => bcf.Array(12)[0]));
            Assert.True(bcf.AtEnd);
        }

        [Theory]
        [InlineData("ExportPackageWell", "1 50 AUX IFACE", "2 2 2 -500 6", "2 2 2 -1000 6")]
        [InlineData("ExportPackageRiver", "2 50", "1 1 3 95 500 90", "1 1 3 96 500 90")]
        [InlineData("ExportPackageDrain", "1 50", "1 3 1 90 100", "1 3 1 90 100")]
        [InlineData("ExportPackageGHB", "1 50", "1 3 4 95 200", "1 3 4 95 200")]
        [InlineData("ExportPackageCHD", "1", "1 1 1 100 100", "1 1 1 100 99")]
        public void ListPackageListsTheCellsOfEachStressPeriod(string tool, string head, string firstOfPeriod1, string firstOfPeriod2)
        {
            // Only the well tool is given an auxiliary field, which shows up as "AUX IFACE" in its
            // first line and as the last value of each well line.
            var values = tool == "ExportPackageWell" ? new[] { ("package_aux_fields", "IFACE") } : new (string, string)[0];
            var list = ExportModel.Export(Model, tool, tool + ".txt", values);
            // The first line holds the maximum count of cells and the cell-by-cell unit; the CHD
            // line has only the count.
            Assert.Equal(head, list.Text());
            foreach (string first in new[] { firstOfPeriod1, firstOfPeriod2 })
            {
                // The first token of each period's line is ITMP, the number of cell lines that
                // follow; the first cell line is compared and the other ITMP - 1 are skipped.
                int itmp = int.Parse(list.Line()[0]);
                Assert.Equal(first, list.Text());
                // The loop starts at 1 because the first cell line has already been read.
                for (int n = 1; n < itmp; n++) list.Line();
            }
            Assert.True(list.AtEnd);
        }

        [Theory]
        [InlineData("ExportPackageRecharge", "3 50", "1")]
        [InlineData("ExportPackageEVT", "1 50", "1 1 1")]
        public void RechargeAndEvtFilesHoldTheArraysOfEachStressPeriod(string tool, string head, string flags)
        {
            var file = ExportModel.Export(Model, tool, tool + ".txt");
            // For recharge this is NRCHOP 3 and unit 50; for ET it is NEVTOP 1 and unit 50. The
            // next line holds the period's read flags (INRECH, or INSURF INEVTR INEXDP).
            Assert.Equal(head, file.Text());
            Assert.Equal(flags, file.Text());
            // For recharge this is the rate of period 1; for ET it is the surface elevation.
            double[] first = file.Array(12);
            if (tool == "ExportPackageRecharge")
            {
                // Period 1 recharge is one uniform rate; period 2 repeats the flag and then gives
                // cell-by-cell rates.
                Assert.Equal(0.001, first.Distinct().Single());
                Assert.Equal(flags, file.Text());
                Assert.Equal(new[] { 0.001, 0.002, 0.003, 0.004 }, file.Array(12).Take(4));
            }
            else
            {
                Assert.Equal(new double[] { 101, 102, 103, 104 }, first.Take(4));
                // The rate array and then the extinction-depth array follow the surface, each
                // checked only at its first cell.
                Assert.Equal(new[] { 0.0005, 5 }, new[] { file.Array(12)[0], file.Array(12)[0] });
            }
        }

        [Fact]
        public void OutputControlWritesEachTimeStepsRequestsInWords()
        {
            var oc = ExportModel.Export(Model, "ExportOutputControl", "model.oc");
            // Four header lines, then for each time step a PERIOD line followed by its requests:
            // step 1 of period 1 and step 10 of period 2.
            Assert.Equal(new[] { "HEAD PRINT FORMAT 0", "HEAD SAVE UNIT 30", "DRAWDOWN PRINT FORMAT 0", "COMPACT BUDGET",
                "PERIOD 1 STEP 1", "PRINT HEAD", "PRINT BUDGET", "SAVE HEAD",
                "PERIOD 2 STEP 10", "PRINT BUDGET", "SAVE HEAD", "SAVE BUDGET" }, Enumerable.Range(0, 12).Select(n => oc.Text()));
            Assert.True(oc.AtEnd);
        }

        [Fact]
        public void NameFileListsEachPackageInUseWithUnitAndFile()
        {
            var nam = ExportModel.Export(Model, "ExportNameFile", "model.nam");
            // Each line is file type, unit and file name; the heads file is on unit 30, the unit
            // that the output control saves heads to.
            Assert.Equal(new[] { "LIST 6 model.lst", "DIS 11 model.dis", "BAS6 12 model.ba6", "LPF 13 model.lpf", "WEL 15 model.wel",
                "PCG 16 model.pcg", "OC 17 model.oc", "DATA(BINARY) 30 model.hds" }, Enumerable.Range(0, 8).Select(n => nam.Text()));
            Assert.True(nam.AtEnd);
        }

        [Theory]
        [InlineData("ExportSolverPCG", "50 30 1|0.001 0.01 1 0 1 0 1")]
        [InlineData("ExportSolverSIP", "50 5|1 0.01 1 0.001 1")]
        [InlineData("ExportSolverSOR", "50|1 0.01 1")]
        [InlineData("ExportSolverDE4", "50 0 0 0|3 0 1 0.01 1")]
        [InlineData("ExportSolverGMG", "0.01 100 0.01 50|1 0 0 0|0 1|1")]
        [InlineData("ExportSolverLMG", "1.5 1.2 1.8 1|50 50 0.01 1 0")]
        public void SolverFileHoldsTheSolverTablesValues(string tool, string lines)
        {
            var solver = ExportModel.Export(Model, tool, tool + ".txt");
            // Expected lines are joined by '|'; the lambda ignores its argument and consumes one
            // line per expected line.
            Assert.Equal(lines.Split('|'), lines.Split('|').Select(l => solver.Text()));
            Assert.True(solver.AtEnd);
        }

        [Theory]
        [InlineData("ExportMLTFile", "MULT1", 0.5)]
        [InlineData("ExportZONFile", "ZONE1", 2)]
        public void MultiplierAndZoneFilesHoldEachNamedArray(string tool, string name, double third)
        {
            var file = ExportModel.Export(Model, tool, tool + ".txt");
            // The count of arrays, then the array's name, then its values; cells three and four
            // carry the value that differs.
            Assert.Equal("1", file.Text());
            Assert.Equal(name, file.Text());
            Assert.Equal(new[] { 1, 1, third, third }, file.Array(12).Take(4));
            Assert.True(file.AtEnd);
        }

        [Fact]
        public void HfbFileListsTheBarrierBetweenItsTwoCells()
        {
            var hfb = ExportModel.Export(Model, "ExportPackageHFB", "model.hfb");
            // NPHFB MXFB NHFBNP, the barrier line (layer, two row-column pairs, hydraulic
            // characteristic), then NACTP 0.
            Assert.Equal(new[] { "0 0 1", "1 2 2 2 3 0.001", "0" }, Enumerable.Range(0, 3).Select(n => hfb.Text()));
            Assert.True(hfb.AtEnd);
        }

        [Theory]
        [InlineData("ExportPackageCHOB", "1 1 1|1 1|1 1|ch1 1 0 -100 1 1 1|1 1 1 1")]
        [InlineData("ExportPackageDROB", "1 1 1|1 1|1 1|dr1 1 0 -50 1 1 2|1 3 1 1")]
        [InlineData("ExportPackageRVOB", "1 2 1|1 1|1 2|rv1 2 0 -300 1 1 3|1 1 3 1|1 1 4 0.5")]
        public void FlowObservationFileHoldsItsGroupsObservationsAndCells(string tool, string lines)
        {
            var obs = ExportModel.Export(Model, tool, tool + ".txt");
            // The group, observation and cell lines of each observation type, in file order.
            Assert.Equal(lines.Split('|'), lines.Split('|').Select(l => obs.Text()));
            Assert.True(obs.AtEnd);
        }

        [Fact]
        public void PesFileHoldsTheEstimationSettings()
        {
            var pes = ExportModel.Export(Model, "ExportPackagePES", "model.pes");
            Assert.Equal(new[] { "10 2 0.01 0", "0 1 0 0 0 0 0.1 1.5 0", "0 0 0", "0.08 0 0", "0 0 0" }, Enumerable.Range(0, 5).Select(n => pes.Text()));
            Assert.True(pes.AtEnd);
        }

        [Theory]
        [InlineData("ExportPackageLPFParameters")]
        [InlineData("ExportPackageRCHParameters")]
        [InlineData("ExportPackageEVTParameters")]
        public void ParameterVersionsWriteTheParametersOfTheirPackage(string tool)
        {
            var file = ExportModel.Export(Model, tool, tool + ".txt");
            if (tool == "ExportPackageLPFParameters")
            {
                // NPLPF 1; the HK parameter with its cluster in layer 1; then HK of every layer is a
                // print code only (MODFLOW reads no HK array once an HK parameter exists): layer 1
                // with VKA, Ss and Sy, layer 2 with VKA and Ss.
                Assert.Equal("50 -888 1", file.Text());
                // Skips the five layer-flag lines, which the plain LPF test already checks.
                for (int n = 0; n < 5; n++) file.Line();
                Assert.Equal(new[] { "HK_1 HK 10 1", "1 MULT1 ZONE1 1", "0" }, Enumerable.Range(0, 3).Select(n => file.Text()));
                // Layer 1's VKA, Ss and Sy arrays after its HK print code.
                for (int n = 0; n < 3; n++) file.Array(12);
                // Layer 2's HK print code, followed by its VKA and Ss arrays.
                Assert.Equal("0", file.Text());
                for (int n = 0; n < 2; n++) file.Array(12);
                Assert.True(file.AtEnd);
            }
            else
            {
                // The model has no recharge or ET parameter: the package as without parameters.
                Assert.Equal(tool.Contains("RCH") ? "3 50" : "1 50", file.Text());
            }
        }

        [Fact]
        public void AnExistingFileIsKeptWithoutOverwrite()
        {
            string output = Path.Combine(Model, "kept.dis");
            File.WriteAllText(output, "old");
            // Run returns whether the tool succeeded together with the text of its messages.
            var (ok, messages) = ExportModel.Run(Model, "ExportDISFile", output);
            Assert.False(ok);
            Assert.Contains("File already exists", messages);
            // The failed export must leave the earlier content untouched.
            Assert.Equal("old", File.ReadAllText(output));
        }

        [Fact]
        public void AMissingConfiguredTableStopsTheExport()
        {
            // A separate model folder, so that the shared model stays complete for the other
            // tests.
            string folder = ExportModel.Write("PCG");
            string output = Path.Combine(folder, "model.pcg");
            var (ok, messages) = ExportModel.Run(folder, "ExportSolverPCG", output);
            // The messages are passed as the failure text so that they show up if the assertion
            // fails.
            Assert.False(ok, messages);
            Assert.False(File.Exists(output));
        }

        [Fact]
        public void AnAuxiliaryFieldThatDoesNotExistStopsTheExport()
        {
            string output = Path.Combine(Model, "noaux.wel");
            // Names an auxiliary field that the well data does not have.
            var (ok, messages) = ExportModel.Run(Model, "ExportPackageWell", output, ("package_aux_fields", "NOSUCH"));
            Assert.False(ok);
            Assert.Contains("Could not write WEL file.", messages);
        }
    }
}
