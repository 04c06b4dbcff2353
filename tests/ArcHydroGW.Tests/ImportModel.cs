// A MODFLOW model written by hand as MODFLOW-2005 documents its input files (3 rows, 4 columns, 2
// layers, 2 stress periods), its binary output (heads and cell-by-cell budgets of 2 time steps)
// and an empty geodatabase with a document, and the host's gp run over them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.StandIn;
using Xunit;

namespace ArcHydroGW.Tests
{
    internal sealed class ImportModel
    {
        internal const int NRow = 3, NCol = 4, NLay = 2;
        internal readonly string Folder, Model, Gdb, Doc, Exe;

        /// <summary>The head of cell IJK at time step ts (1 or 2) as the head file holds it.</summary>
        internal static float Head(int ts, int ijk) { return 100 - ijk * 0.5f - ts; }
        /// <summary>The flow right face of cell IJK at time step ts.</summary>
        internal static float Flow(int ts, int ijk) { return ijk * 0.25f * ts; }
        internal const float WellFlow = -500;

        /// <summary>Writes the model's files in model/ (the name file's entries as given, else
        /// the whole model), an empty geodatabase out.gdb and a document that shows nothing.</summary>
        internal ImportModel(string name, params string[] nameFile)
        {
            Folder = Path.Combine(Path.GetTempPath(), "import-" + name + "-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Model = Path.Combine(Folder, "model");
            Gdb = Path.Combine(Folder, "out.gdb");
            Doc = Path.Combine(Folder, "doc.mxd");
            Exe = Path.Combine(Folder, "mf2k_ahgw.exe");
            Directory.CreateDirectory(Model);
            Directory.CreateDirectory(Gdb);
            File.WriteAllText(Doc, "# nothing shown\n");
            // the bundled MODFLOW program is not run: any file stands for it
            File.WriteAllText(Exe, "");
            Write("m.nam", nameFile.Length > 0 ? nameFile : new[] {
                "# the hand-made model", "LIST 6 m.lst", "DIS 11 m.dis", "BAS6 12 m.bas", "LPF 13 m.lpf", "WEL 14 m.wel",
                "RIV 15 m.riv", "RCH 16 m.rch", "OC 17 m.oc", "PCG 18 m.pcg", "DATA(BINARY) 30 m.hed", "DATA(BINARY) 50 m.ccf", "DATA(BINARY) 51 m.wel.ccf", "#DRN 19 m.drn" });
            Write("m.dis", "# DIS", "2 3 4 2 4 2", "0 0", "CONSTANT 100.0", "INTERNAL 1.0 (FREE) -1", "50 60", "70",
                "CONSTANT 100.0", "CONSTANT 80.0", "INTERNAL 1.0 (FREE) -1", "50 51 52 53", "54 55 56 57", "58 59 60 61", "10.0 1 1.0 SS", "5.0 2 1.2 TR");
            Write("m.bas", "# heading one", "# heading two", "FREE", "INTERNAL 1 (FREE) -1", "0 1 1 1", "1 1 1 1", "1 1 1 1", "CONSTANT 1",
                "-999.0", "OPEN/CLOSE strt1.txt 1.0 (FREE) -1", "CONSTANT 90.5");
            Write("strt1.txt", "1 2 3 4 5 6", "7 8 9 10 11 12");
            Write("m.lpf", "# LPF", "50 -1e30 0", "1 0", "0 0", "1.0 1.0", "0 0", "0 0",
                "CONSTANT 10.0", "CONSTANT 1.0", "CONSTANT 1e-5", "CONSTANT 0.2", "INTERNAL 2.0 (FREE) -1", "12*5.0", "CONSTANT 0.5", "CONSTANT 1e-5");
            Write("m.wel", "# WEL", "1 51 AUX IFACE", "1 0", "1 2 3 -500.0 6", "-1 0");
            Write("m.riv", "2 50", "2 0", "1 1 1 95.0 200.0 90.0", "1 1 2 94.0 150.0 89.0", "-1 0");
            Write("m.rch", "1 50", "1 -1", "CONSTANT 0.002", "-1 -1");
            Write("m.oc", "HEAD SAVE UNIT 30", "PERIOD 1 STEP 1", "SAVE HEAD", "SAVE BUDGET", "PERIOD 2 STEP 2", "SAVE HEAD", "SAVE BUDGET");
            Write("m.pcg", "50 30 1", "0.001 0.01 1.0 2 1 0 1.0");
            WriteHeads("m.hed");
            WriteBudget("m.ccf", true, false, false);
            WriteBudget("m.wel.ccf", false, true, true);
        }

        internal string File_(string name) { return Path.Combine(Model, name); }

        internal void Write(string name, params string[] lines)
        {
            File.WriteAllText(File_(name), string.Join("\n", lines) + "\n");
        }

        /// <summary>A head file as MODFLOW writes it in FORM='BINARY': per time step and layer
        /// KSTP KPER PERTIM TOTIM TEXT NCOL NROW ILAY, then the layer's heads.</summary>
        internal void WriteHeads(string name)
        {
            using (var w = new BinaryWriter(File.Create(File_(name))))
                foreach (int[] t in new[] { new[] { 1, 1 }, new[] { 2, 2 } })
                    for (int k = 1; k <= NLay; k++)
                    {
                        w.Write(t[1] == 2 ? 2 : 1); w.Write(t[0]);
                        w.Write(t[0] == 1 ? 10f : 5f); w.Write(t[0] == 1 ? 10f : 15f);
                        w.Write(Encoding.ASCII.GetBytes("            HEAD"));
                        w.Write(NCol); w.Write(NRow); w.Write(k);
                        for (int n = 1; n <= NRow * NCol; n++) w.Write(Head(t[0], (k - 1) * NRow * NCol + n));
                    }
        }

        /// <summary>A budget file of sequential records (each between two length marks): per time
        /// step the FLOW RIGHT FACE record of the whole grid (in full or compact form) and, with
        /// wells, a compact WELLS list record.</summary>
        internal void WriteBudget(string name, bool rightFace, bool wells, bool compact)
        {
            using (var w = new BinaryWriter(File.Create(File_(name))))
            {
                Action<Action<BinaryWriter>> record = body =>
                {
                    var m = new MemoryStream();
                    body(new BinaryWriter(m));
                    w.Write((int)m.Length); w.Write(m.ToArray()); w.Write((int)m.Length);
                };
                for (int ts = 1; ts <= 2; ts++)
                {
                    int kstp = ts == 1 ? 1 : 2, kper = ts;
                    if (rightFace)
                    {
                        record(b => { b.Write(kstp); b.Write(kper); b.Write(Encoding.ASCII.GetBytes("FLOW RIGHT FACE ")); b.Write(NCol); b.Write(NRow); b.Write(compact ? -NLay : NLay); });
                        if (compact) record(b => { b.Write(1); b.Write(1f); b.Write(5f); b.Write(ts == 1 ? 10f : 15f); });
                        record(b => { for (int n = 1; n <= NRow * NCol * NLay; n++) b.Write(Flow(ts, n)); });
                    }
                    if (wells)
                    {
                        record(b => { b.Write(kstp); b.Write(kper); b.Write(Encoding.ASCII.GetBytes("           WELLS")); b.Write(NCol); b.Write(NRow); b.Write(-NLay); });
                        record(b => { b.Write(2); b.Write(1f); b.Write(5f); b.Write(ts == 1 ? 10f : 15f); });
                        record(b => b.Write(1));
                        record(b => { b.Write(7); b.Write(WellFlow * ts); });
                    }
                }
            }
        }

        /// <summary>Runs a tool with the host's gp run over the document; the messages printed.</summary>
        internal string Gp(bool succeeds, string tool, params string[] values)
        {
            return Gp(Doc, succeeds, tool, values);
        }

        internal static string Gp(string doc, bool succeeds, string tool, params string[] values)
        {
            lock (TestHost.Host)
            {
                TestHost.Host.OpenDocument(doc);
                var output = new StringWriter();
                TextWriter console = Console.Out;
                Console.SetOut(output);
                bool ok;
                try { ok = ArcMapHost.Host.RunTool(tool, values); }
                finally { Console.SetOut(console); }
                Assert.True(ok == succeeds, tool + ": " + output);
                return output.ToString();
            }
        }

        internal string T(string table) { return Path.Combine(Gdb, table); }

        internal void ImportTables()
        {
            Gp(true, "ImportMODFLOWTables", Exe, File_("m.nam"), Gdb);
        }

        /// <summary>The rows of a table: each field by name.</summary>
        internal static List<Dictionary<string, object>> Rows(string path)
        {
            var table = (ITable)StandInData.OpenDataset(path);
            var rows = new List<Dictionary<string, object>>();
            ICursor cursor = table.Search(null, false);
            for (IRow row = cursor.NextRow(); row != null; row = cursor.NextRow())
            {
                var r = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                for (int i = 0; i < row.Fields.FieldCount; i++)
                    r[row.Fields.get_Field(i).Name] = row.get_Value(i) is DBNull ? null : row.get_Value(i);
                rows.Add(r);
            }
            return rows;
        }

        /// <summary>The rows of a table as text: the fields given, separated by spaces.</summary>
        internal static List<string> Text(string path, params string[] fields)
        {
            return Rows(path).Select(r => string.Join(" ", fields.Select(f => Convert.ToString(r[f], System.Globalization.CultureInfo.InvariantCulture)))).ToList();
        }
    }
}
