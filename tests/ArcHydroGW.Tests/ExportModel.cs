// A small MODFLOW geodatabase written by hand as the stand-in stores one (.tab tables), with the
// document that shows its tables, and the host's gp run of the export tools over it; the files
// written are read back as MODFLOW reads them. Grid: 3 rows, 4 columns, 2 layers, 2 stress periods.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Xunit;

// The host runs one tool at a time, as the desktop program does: each export rewrites the
// groundwater document that every tool reads its configuration from.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ArcHydroGW.Tests
{
    internal static class ExportModel
    {
        /// <summary>The cell number IJK of layer k, row i, column j.</summary>
        internal static int Ijk(int k, int i, int j) => (k - 1) * 12 + (i - 1) * 4 + j;

        static IEnumerable<string> Cells(Func<int, int, int, string> row, int layers = 2)
        {
            for (int k = 1; k <= layers; k++)
                for (int i = 1; i <= 3; i++)
                    for (int j = 1; j <= 4; j++)
                        yield return row(k, i, j);
        }

        /// <summary>The tables: a header of name:type fields (space separated) and rows of
        /// space-separated values (~ for an empty one).</summary>
        static Dictionary<string, string[]> Tables()
        {
            var t = new Dictionary<string, string[]>
            {
                ["DISVARS"] = new[] { "NLAY:integer NROW:integer NCOL:integer ITMUNI:integer LENUNI:integer REFTIME:date", "2 3 4 4 2 ~" },
                ["DELRC"] = new[] { "DIRECTION:string(1) NUM:integer WIDTH:double", "R 1 100", "R 2 200", "R 3 300", "R 4 400", "C 1 50", "C 2 50", "C 3 50" },
                ["DISLAYERS"] = new[] { "LAYER:integer LAYCBD:integer AM_TOPELEV:double AM_BOTMELEV:double AM_BOTMELEVCBD:double", "1 0 1 1 1", "2 0 1 1 1" },
                ["STRESSPERIODS"] = new[] { "SPID:integer PERLEN:double NSTP:integer TSMULT:double SSORTR:string(2) RIV_ITMP:integer WEL_ITMP:integer DRN_ITMP:integer GHB_ITMP:integer CHD_ITMP:integer RCH_INRECH:integer RCH_INIRCH:integer EVT_INSURF:integer EVT_INEVTR:integer EVT_INEXDP:integer EVT_INIEVT:integer",
                    "2 30 10 1.2 TR 1 1 1 1 1 1 1 1 1 1 1", "1 1 1 1 SS 1 1 1 1 1 1 1 1 1 1 1" },
                ["CBFlags"] = new[] { "IBCFCB:integer ILPFCB:integer IRIVCB:integer IWELCB:integer IDRNCB:integer IGHBCB:integer IRCHCB:integer IEVTCB:integer", "50 50 50 50 50 50 50 50" },
                ["BASVARS"] = new[] { "OPTIONS:string(50) HNOFLO:double HEADNG1:string(80) HEADNG2:string(80)", "~ -999 Hand-made ~" },
                ["BASICARRAYMULT"] = new[] { "LAYER:integer AM_IBOUND:integer AM_STRT:double", "1 1 1", "2 1 1" },
                ["BCFVARS"] = new[] { "HDRY:double IWDFLG:integer WETFCT:double IWETIT:integer IHDWET:integer", "-888 0 1 1 0" },
                ["BCFLAYERS"] = new[] { "LAYER:integer LAYAVG:integer LAYCON:integer TRPY:double AM_SF1:double AM_TRAN:double AM_HY:double AM_VCONT:double AM_SF2:double AM_WETDRY:double", "1 0 1 1 1 1 1 1 1 1", "2 0 0 1 1 1 1 1 1 1" },
                ["LPFVARS"] = new[] { "HDRY:double WETFCT:double IWETIT:integer IHDWET:integer", "-888 1 1 0" },
                ["LPFLAYERS"] = new[] { "LAYER:integer LAYTYP:integer LAYAVG:integer CHANI:double LAYVKA:integer LAYWET:integer AM_HK:double AM_HANI:double AM_VKA:double AM_SS:double AM_SY:double AM_WETDRY:double AM_VKCB:double",
                    "1 1 0 1 0 0 1 1 1 1 1 1 1", "2 0 0 1 0 0 1 1 1 1 1 1 1" },
                ["RCHVARS"] = new[] { "NRCHOP:integer", "3" },
                ["RCHARRAYMULT"] = new[] { "SPID:integer AM_RECH:double AM_IRCH:integer", "1 1 1", "2 1 1" },
                ["EVTVARS"] = new[] { "NEVTOP:integer", "1" },
                ["EVTARRAYMULT"] = new[] { "SPID:integer AM_SURF:double AM_EVTR:double AM_EXPD:double AM_IEVT:integer", "1 1 1 1 1", "2 1 1 1 1" },
                // A river reach over two cells of row 1, a drain, a head boundary, one well in
                // layer 2 and a constant-head cell, in both stress periods.
                ["RIV"] = new[] { "IJK:integer SPID:integer STAGE:double COND:double RBOT:double IFACE:integer CONDFACT:double SOURCEID:integer", "3 1 95 500 90 0 1 1", "4 1 95 500 90 0 1 1", "3 2 96 500 90 0 1 1", "4 2 96 500 90 0 1 1" },
                ["DRN"] = new[] { "IJK:integer SPID:integer ELEVATION:double COND:double IFACE:integer CONDFACT:double SOURCEID:integer", "9 1 90 100 0 1 1", "9 2 90 100 0 1 1" },
                ["GHB"] = new[] { "IJK:integer SPID:integer BHEAD:double COND:double IFACE:integer CONDFACT:double SOURCEID:integer", "12 1 95 200 0 1 1", "12 2 95 200 0 1 1" },
                ["WEL"] = new[] { "IJK:integer SPID:integer Q:double QFACT:double IFACE:integer SOURCEID:integer", "18 1 -500 1 6 1", "18 2 -1000 1 6 1" },
                ["CHD"] = new[] { "IJK:integer SPID:integer SHEAD:double EHEAD:double SHDFACT:double EHDFACT:double SOURCEID:integer", "1 1 100 100 1 1 1", "1 2 100 99 1 1 1" },
                ["HFB6"] = new[] { "IJK1:integer IJK2:integer HYDCHR:double FACTOR:double SOURCEID:integer", "6 7 0.001 1 1" },
                // One LPF parameter: HK of layer 1 in zone 1 with multiplier array MULT1 (none in layer 2).
                ["Params"] = new[] { "PARAMID:integer PARNAM:string(10) PARTYPE:string(10) TABLECODE:integer FIELDCODE:integer PARVAL:double B:double KEYVAL:double BL:double BU:double BSCAL:double LN:integer ISENS:integer LOGINTERP:integer LOGMINVAL:double TIED:integer SOURCE:integer",
                    "1 HK_1 HK ~ ~ 10 10 ~ 1 100 1 0 1 0 0 0 0" },
                ["PARINSTANCES"] = new[] { "PARINSTID:integer INSTNAME:string(10) PARAMID:integer", "1 ~ 1" },
                ["CLUSTERS"] = new[] { "CLUSTERID:integer PARINSTID:integer LAYER:integer ZONEID:integer MULTID:integer", "1 1 1 1 1" },
                ["IZ"] = new[] { "CLUSTERID:integer IZ:integer", "1 1" },
                ["ZONENAMES"] = new[] { "ZONEID:integer ZONENAME:string(10) ARRAYMULT:integer", "1 ZONE1 ~" },
                ["MULTNAMES"] = new[] { "MULTID:integer MULTNAME:string(10) ARRAYMULT:double FUNCTION:string(50)", "1 MULT1 ~ ~" },
                ["OBSVARS"] = new[] { "OUTNAM:string(20) ISCALS:integer TOMULTH:double EVH:double TOMULTGB:double EVFGB:double TOMULTDR:double EVFDR:double TOMULTRV:double EVFRV:double TOMULTCH:double EVFCH:double", "model 0 1 1 1 1 1 1 1 1 1 1" },
                ["FLOB"] = new[] { "FLOBID:integer FLOBTYPE:string(4) OBSNAM:string(12) IREFSP:integer TOFFSET:double HOBS:double HSIM:double STATISTIC:double STATFLAG:integer PLOTSYMBOL:integer",
                    "1 CHD ch1 1 0 -100 0 1 1 1", "2 DRN dr1 1 0 -50 0 1 1 2", "3 RIV rv1 2 0 -300 0 1 1 3" },
                ["FLOBFACTORS"] = new[] { "FLOBID:integer IJK:integer FACTOR:double", "1 1 1", "2 9 1", "3 3 1", "3 4 0.5" },
                ["PES"] = new[] { "MAXITER:integer MAXCHANGE:double TOL:double SOSC:double IBEFLG:integer IYCFLG:integer IOSTAR:integer NOPT:integer NFIT:integer SOSR:double RMAR:double RMARM:double IAP:integer IPRCOV:integer IPRINT:integer LPRINT:integer CSA:double FCONV:double LASTX:integer",
                    "10 2 0.01 0 0 1 0 0 0 0 0.1 1.5 0 0 0 0 0.08 0 0" },
                ["NAMEFILE"] = new[] { "FILETYPE:string(20) NUNIT:integer FNAME:string(50) USE:integer",
                    "LIST 6 model.lst 1", "DIS 11 model.dis 1", "BAS6 12 model.ba6 1", "LPF 13 model.lpf 1", "BCF6 14 model.bcf 0", "WEL 15 model.wel 1", "PCG 16 model.pcg 1", "OC 17 model.oc 1", "DATA(BINARY) 30 model.hds 1" },
                ["OCVARS"] = new[] { "IHEDFM:integer IDDNFM:integer IHEDUN:integer IDDNUN:integer IBDOPT:integer IAUXSV:integer", "0 0 30 0 2 0" },
                ["OCTS"] = new[] { "SPID:integer TSNUM:integer IHDDFL:integer IBUDFL:integer ICBCFL:integer HDPR:integer DDPR:integer HDSV:integer DDSV:integer", "2 10 1 1 1 0 0 1 0", "1 1 1 1 0 1 0 1 0" },
                ["SIP"] = new[] { "MXITER:integer NPARM:integer ACCL:double HCLOSE:double IPCALC:integer WSEED:double IPRSIP:integer", "50 5 1 0.01 1 0.001 1" },
                ["GMG"] = new[] { "RCLOSE:double IITER:integer HCLOSE:double MXITER:integer DAMP:double IADAMP:integer IOUTGMG:integer IUNITMHC:integer ISM:integer ISC:integer DUP:double DLOW:double CHGLIMIT:double RELAX:double", "0.01 100 0.01 50 1 0 0 0 0 1 0.7 0.001 0.01 1" },
                ["LMG"] = new[] { "STOR1:double STOR2:double STOR3:double ICG:integer MXITER:integer MXCYC:integer BCLOSE:double DAMP:double IOUTAMG:integer DUP:double DLOW:double", "1.5 1.2 1.8 1 50 50 0.01 1 0 0.7 0.001" },
                ["PCG"] = new[] { "MXITER:integer ITER1:integer NPCOND:integer HCLOSE:double RCLOSE:double RELAX:double NBPOL:integer IPRPCG:integer MUTPCG:integer DAMP:double", "50 30 1 0.001 0.01 1 0 1 0 1" },
                ["DE4"] = new[] { "ITMX:integer MXUP:integer MXLOW:integer MXBW:integer IFREQ:integer MUTD4:integer ACCL:double HCLOSE:double IPRD4:integer", "50 0 0 0 3 0 1 0.01 1" },
                ["SOR"] = new[] { "MXITER:integer ACCL:double HCLOSE:double IPRSOR:integer", "50 1 0.01 1" },
            };
            // Arrays: the top of layer 1 rises by column, layer 1 has the constant-head cell 1.
            t["TOPELEV"] = new[] { "IJK:integer TOPELEV:double" }.Concat(Cells((k, i, j) => $"{Ijk(k, i, j)} {(k == 1 ? 100 + j : 50)}")).ToArray();
            t["BOTMELEV"] = new[] { "IJK:integer BOTMELEV:double BOTMELEVCBD:double" }.Concat(Cells((k, i, j) => $"{Ijk(k, i, j)} {(k == 1 ? 50 : 0)} ~")).ToArray();
            t["BASIC"] = new[] { "IJK:integer IBOUND:integer STRT:double" }.Concat(Cells((k, i, j) => $"{Ijk(k, i, j)} {(Ijk(k, i, j) == 1 ? -1 : 1)} 100")).ToArray();
            t["BCFPROPERTIES"] = new[] { "IJK:integer HY:double TRAN:double VCONT:double SF1:double SF2:double WETDRY:double" }.Concat(Cells((k, i, j) => $"{Ijk(k, i, j)} 10 1000 0.01 0.0001 0.1 0")).ToArray();
            t["LPFPROPERTIES"] = new[] { "IJK:integer HK:double HANI:double VKA:double SS:double SY:double WETDRY:double VKCB:double" }.Concat(Cells((k, i, j) => $"{Ijk(k, i, j)} {(k == 1 ? 10 + j : 5)} 1 1 1E-05 0.2 0 0")).ToArray();
            t["RCHARRAYS"] = new[] { "IJ:integer SPID:integer RECH:double IRCH:integer" }.Concat(Cells((k, i, j) => $"{Ijk(1, i, j)} 1 0.001 1", 1)).Concat(Cells((k, i, j) => $"{Ijk(1, i, j)} 2 {0.001 * j} 1", 1)).ToArray();
            t["EVTARRAYS"] = new[] { "IJ:integer SPID:integer SURF:double EVTR:double EXPD:double IEVT:integer" }.Concat(Cells((k, i, j) => $"{Ijk(1, i, j)} 1 {100 + j} 0.0005 5 1", 1)).Concat(Cells((k, i, j) => $"{Ijk(1, i, j)} 2 {100 + j} 0.0005 5 1", 1)).ToArray();
            t["ZONES"] = new[] { "ZONEID:integer IJ:integer IZON:integer" }.Concat(Cells((k, i, j) => $"1 {Ijk(1, i, j)} {(j <= 2 ? 1 : 2)}", 1)).ToArray();
            t["MULTIPLIERS"] = new[] { "MULTID:integer IJ:integer RMLT:double" }.Concat(Cells((k, i, j) => $"1 {Ijk(1, i, j)} {(j <= 2 ? 1 : 0.5)}", 1)).ToArray();
            return t;
        }

        /// <summary>Writes the geodatabase model.gdb and its document model.mxd (every table shown
        /// in the map) in a new folder, without the tables named in leaveOut; returns the folder.</summary>
        internal static string Write(params string[] leaveOut)
        {
            string folder = Path.Combine(Path.GetTempPath(), "export-model-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            string gdb = Path.Combine(folder, "model.gdb");
            Directory.CreateDirectory(gdb);
            var doc = new List<string> { "# the MODFLOW tables of the hand-made model" };
            foreach (var table in Tables().Where(t => !leaveOut.Contains(t.Key)))
            {
                var fields = table.Value[0].Split(' ');
                var lines = new List<string> { "!table", string.Join("\t", new[] { "OBJECTID:oid" }.Concat(fields)) };
                int oid = 1;
                foreach (string row in table.Value.Skip(1))
                    lines.Add(string.Join("\t", new[] { (oid++).ToString() }.Concat(row.Split(' ').Select(v => v == "~" ? "" : v))));
                File.WriteAllLines(Path.Combine(gdb, table.Key + ".tab"), lines);
                doc.Add("table model.gdb/" + table.Key);
            }
            File.WriteAllLines(Path.Combine(folder, "model.mxd"), doc);
            return folder;
        }

        /// <summary>Runs an export tool with the host's gp run over the document of the folder:
        /// every table parameter left empty (Validate fills the configured table), the output file
        /// and any values given by parameter name. Returns the messages the host printed and
        /// whether the run succeeded.</summary>
        internal static (bool ok, string messages) Run(string folder, string tool, string output, params (string name, string value)[] values)
        {
            var host = TestHost.Host;
            lock (host)
            {
                host.OpenDocument(Path.Combine(folder, "model.mxd"));
                var texts = host.Parameters(tool).Select(line => line.Split('\t')).Select(p =>
                    p[3] == "output" ? output : values.Where(v => v.name == p[0]).Select(v => v.value).DefaultIfEmpty("#").First()).ToList();
                var console = Console.Out;
                var printed = new StringWriter();
                Console.SetOut(printed);
                try
                {
                    bool ok = ArcMapHost.Host.RunTool(tool, texts);
                    return (ok, printed.ToString());
                }
                finally
                {
                    Console.SetOut(console);
                }
            }
        }

        /// <summary>Runs an export tool that must succeed and reads its file back.</summary>
        internal static ModflowInput Export(string folder, string tool, string fileName, params (string name, string value)[] values)
        {
            string output = Path.Combine(folder, fileName);
            var (ok, messages) = Run(folder, tool, output, values);
            Assert.True(ok, messages);
            Assert.True(File.Exists(output), messages);
            return new ModflowInput(output);
        }
    }

    /// <summary>A MODFLOW input file read as MODFLOW reads free format: comment lines (#) skipped,
    /// items line by line, arrays by their control record (CONSTANT c, or INTERNAL mult (FREE)
    /// iprn followed by the values over as many lines as they take).</summary>
    internal sealed class ModflowInput
    {
        readonly List<string[]> m_lines;
        int m_at;

        public ModflowInput(string file)
        {
            string[] all = File.ReadAllLines(file);
            Comments = all.Where(l => l.StartsWith("#")).Select(l => l.Substring(1).Trim()).ToList();
            m_lines = all.Where(l => !l.StartsWith("#") && l.Trim() != "")
                .Select(l => l.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries)).ToList();
        }

        public List<string> Comments { get; }

        public bool AtEnd => m_at >= m_lines.Count;

        /// <summary>The items of the next line.</summary>
        public string[] Line() => m_lines[m_at++];

        public string Text() => string.Join(" ", Line());

        /// <summary>An array of n values.</summary>
        public double[] Array(int n)
        {
            string[] control = Line();
            double Num(string s) => double.Parse(s, System.Globalization.CultureInfo.InvariantCulture);
            if (control[0] == "CONSTANT") return Enumerable.Repeat(Num(control[1]), n).ToArray();
            Assert.Equal("INTERNAL", control[0]);
            double mult = Num(control[1]);
            var values = new List<double>();
            while (values.Count < n) values.AddRange(Line().Select(v => Num(v) * mult));
            return values.ToArray();
        }
    }
}
