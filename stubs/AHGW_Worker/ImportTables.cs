// Stand-in for the native worker library AHGW_Worker.dll: the import of a MODFLOW model into the
// MODFLOW tables of a geodatabase. The model's name file and the package files it lists are read
// (see ImportFiles.cs), and each package fills the tables of the same names that the export tools
// read, with the fields named by their configuration tags. Arrays keep the values as written and
// their multiplier goes to the AM_ field of the layer (or stress period); cells are numbered
// IJ = (I-1)*NCOL + J and IJK = (K-1)*NROW*NCOL + IJ.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Geodatabase;

namespace AHGW_Worker
{
    /// <summary>Rows inserted into a table through one insert cursor, field by field in the order
    /// the writer was made with.</summary>
    internal sealed class MfRows
    {
        readonly ICursor m_cursor;
        readonly IRowBuffer m_buffer;
        readonly int[] m_idx;

        internal MfRows(ITable table, params string[] fields)
        {
            m_cursor = table.Insert(true);
            m_buffer = table.CreateRowBuffer();
            m_idx = fields.Select(f => table.FindField(f)).ToArray();
        }

        internal void Add(params object[] values)
        {
            for (int i = 0; i < m_idx.Length; i++)
                if (m_idx[i] >= 0) m_buffer.set_Value(m_idx[i], i < values.Length && values[i] != null ? values[i] : DBNull.Value);
            m_cursor.InsertRow(m_buffer);
        }

        internal void Done() { m_cursor.Flush(); }
    }

    /// <summary>The import of one model into one geodatabase.</summary>
    internal sealed class MfImport
    {
        readonly IFeatureWorkspace m_ws;
        readonly IGPMessages m_msg;
        MfModelFiles m_files;
        int m_nlay, m_nrow, m_ncol, m_nper;
        int[] m_laycbd;
        bool m_transient;
        readonly Dictionary<string, int> m_multIds = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, int> m_zoneIds = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        int m_paramId, m_instanceId, m_clusterId, m_flobId;
        readonly Dictionary<string, object> m_obsVars = new Dictionary<string, object>();
        static readonly string[] ObsVarNames = { "OUTNAM", "ISCALS", "TOMULTH", "EVH", "TOMULTGB", "EVFGB", "TOMULTDR", "EVFDR", "TOMULTRV", "EVFRV", "TOMULTCH", "EVFCH" };
        int[] m_nstp;
        readonly Dictionary<string, int?[]> m_spFlags = new Dictionary<string, int?[]>();
        readonly Dictionary<string, int?> m_cbFlags = new Dictionary<string, int?>();
        readonly Dictionary<string, ITable> m_tables = new Dictionary<string, ITable>(StringComparer.OrdinalIgnoreCase);

        static readonly string[] CbFlagNames = { "IBCFCB", "ILPFCB", "IRIVCB", "IWELCB", "IDRNCB", "IGHBCB", "IRCHCB", "IEVTCB" };
        static readonly string[] SpFlagNames = { "RIV_ITMP", "WEL_ITMP", "DRN_ITMP", "GHB_ITMP", "CHD_ITMP", "RCH_INRECH", "RCH_INIRCH", "EVT_INSURF", "EVT_INEVTR", "EVT_INEXDP", "EVT_INIEVT" };

        /// <summary>The file types of a name file that are no package (output and list files).</summary>
        static readonly string[] DataTypes = { "LIST", "DATA", "DATA(BINARY)", "DATAGLO", "DATAGLO(BINARY)", "GLOBAL" };

        /// <summary>The packages read, in the order they are read (DIS first: it gives the grid).</summary>
        static readonly string[] Packages = { "DIS", "BAS6", "MULT", "ZONE", "BCF6", "LPF", "WEL", "RIV", "DRN", "GHB", "CHD", "RCH", "EVT", "OC", "HFB6", "SIP", "SOR", "PCG", "DE4", "GMG", "LMG", "OBS", "CHOB", "DROB", "RVOB", "PES" };

        internal MfImport(IFeatureWorkspace ws, IGPMessages msg)
        {
            m_ws = ws;
            m_msg = msg;
        }

        // ---- tables ----

        /// <summary>The table of that name with the fields of the spec ("NAME:type" with the types
        /// i integer, d double, t date, s&lt;n&gt; string): made, or emptied and completed when the
        /// geodatabase has it.</summary>
        ITable Table(string name, string spec)
        {
            ITable t;
            if (m_tables.TryGetValue(name, out t)) return t;
            var fields = spec.Split(' ').Select(f => f.Split(':')).ToList();
            if (((IWorkspace2)m_ws).get_NameExists(esriDatasetType.esriDTTable, name))
            {
                t = m_ws.OpenTable(name);
                t.DeleteSearchedRows(null);
                foreach (var f in fields)
                    if (t.FindField(f[0]) < 0) t.AddField(NewField(f[0], f[1]));
            }
            else
            {
                IFieldsEdit fe = new FieldsClass();
                fe.AddField(NewField("OBJECTID", "oid"));
                foreach (var f in fields) fe.AddField(NewField(f[0], f[1]));
                t = m_ws.CreateTable(name, fe, null, null, "");
            }
            m_tables[name] = t;
            return t;
        }

        static IField NewField(string name, string type)
        {
            IFieldEdit f = new FieldClass();
            f.Name_2 = name;
            switch (type[0])
            {
                case 'o': f.Type_2 = esriFieldType.esriFieldTypeOID; break;
                case 'i': f.Type_2 = esriFieldType.esriFieldTypeInteger; break;
                case 'd': f.Type_2 = esriFieldType.esriFieldTypeDouble; break;
                case 't': f.Type_2 = esriFieldType.esriFieldTypeDate; break;
                case 'b': f.Type_2 = esriFieldType.esriFieldTypeBlob; break;
                default:
                    f.Type_2 = esriFieldType.esriFieldTypeString;
                    f.Length_2 = int.Parse(type.Substring(1), CultureInfo.InvariantCulture);
                    break;
            }
            return f;
        }

        /// <summary>Writes one row of a table: the fields of the spec, the values in that order.</summary>
        void One(string name, string spec, params object[] values)
        {
            var rows = new MfRows(Table(name, spec), spec.Split(' ').Select(f => f.Split(':')[0]).ToArray());
            rows.Add(values);
            rows.Done();
        }

        static object Obj(int? v) { return v.HasValue ? (object)v.Value : null; }

        // ---- the model ----

        internal bool Run(string nameFile)
        {
            nameFile = nameFile.Trim();
            if (Path.DirectorySeparatorChar == '/') nameFile = nameFile.Replace('\\', '/');
            if (!File.Exists(nameFile)) return Fail("The name file " + nameFile + " does not exist.");
            nameFile = Path.GetFullPath(nameFile);
            m_files = new MfModelFiles(Path.GetDirectoryName(nameFile));

            // name file: Ftype Nunit Fname [Fstatus]; a commented entry "#Ftype Nunit Fname" is an
            // entry not used
            var entries = new List<Tuple<string, int, string, bool>>();
            foreach (string raw in File.ReadAllLines(nameFile))
            {
                string line = raw.Trim();
                bool use = true;
                if (line.StartsWith("#"))
                {
                    line = line.TrimStart('#').Trim();
                    use = false;
                }
                string[] t = MfFile.Split(line);
                double unit;
                if (t.Length < 3 || !MfFile.TryNumber(t[1], out unit)) continue;
                if (!use && !DataTypes.Contains(t[0].ToUpperInvariant()) && !Packages.Contains(t[0].ToUpperInvariant())) continue;
                entries.Add(Tuple.Create(t[0].ToUpperInvariant(), (int)unit, t[2], use));
                if (use) m_files.Add((int)unit, m_files.Resolve(t[2]));
            }
            foreach (var e in entries)
                if (e.Item4 && !DataTypes.Contains(e.Item1) && !Packages.Contains(e.Item1))
                    return Fail("The package " + e.Item1 + " (" + e.Item3 + ") can't be read: the import reads " + string.Join(", ", Packages) + ".");
            if (!entries.Any(e => e.Item4 && e.Item1 == "DIS")) return Fail("The name file lists no DIS file.");

            One("MDFGlobals", "MODFLOW_Version:s20 DataModelVersion:s20 NameFilePath:s255", "MODFLOW-2000", null, nameFile);
            var names = new MfRows(Table("NameFile", "FileType:s30 Nunit:i Fname:s255 Use:i"), "FileType", "Nunit", "Fname", "Use");
            foreach (var e in entries) names.Add(e.Item1, e.Item2, e.Item3, e.Item4 ? 1 : 0);
            names.Done();

            foreach (string package in Packages)
            {
                foreach (var e in entries.Where(x => x.Item4 && x.Item1 == package))
                {
                    MfFile f;
                    try { f = m_files.Unit(e.Item2, package); }
                    catch (IOException ex) { return Fail("The package " + package + " file " + e.Item3 + " can't be read: " + ex.Message); }
                    try { Read(package, f); }
                    catch (MfReadException ex) { return Fail("The package " + package + " (" + e.Item3 + ") can't be read: " + ex.Message + "."); }
                    catch (Exception ex) when (ex is FormatException || ex is IOException || ex is IndexOutOfRangeException)
                    {
                        return Fail("The package " + package + " (" + e.Item3 + ") can't be read: " + ex.Message);
                    }
                    Message("Read " + package + " from " + e.Item3 + ".");
                }
            }

            WriteStressPeriods();
            if (m_obsVars.Count > 0)
                One("OBSVars", "OUTNAM:s20 ISCALS:i " + string.Join(" ", ObsVarNames.Skip(2).Select(n => n + ":d")), ObsVarNames.Select(n => m_obsVars.ContainsKey(n) ? m_obsVars[n] : null).ToArray());
            One("CBFlags", string.Join(" ", CbFlagNames.Select(n => n + ":i")), CbFlagNames.Select(n => m_cbFlags.ContainsKey(n) ? Obj(m_cbFlags[n]) : null).ToArray());
            var index = new MfRows(Table("CellIndex", "I:i J:i K:i IJ:i IJK:i"), "I", "J", "K", "IJ", "IJK");
            for (int k = 1; k <= m_nlay; k++)
                for (int i = 1; i <= m_nrow; i++)
                    for (int j = 1; j <= m_ncol; j++)
                        index.Add(i, j, k, MfGrid.IJ(i, j, m_ncol), MfGrid.IJK(i, j, k, m_nrow, m_ncol));
            index.Done();
            // the output tables of the model, empty until its output is added and read
            Table("OutputFiles", "FileType:s50 Description:s100 Format:s50 Compress:s10 File:b Path:s255");
            Table("OutputTime", "TimeID:i SPNum:i TSNum:i TotalTime:d PeriodTime:d AbsoluteTime:t");
            Table("OutputHead", "TimeID:i IJK:i Head:d");
            Table("OutputDrawdown", "TimeID:i IJK:i Drawdown:d");
            Table("OutputFlow", "TimeID:i IJK:i FlowType:i Flow:d");
            Message("MODFLOW tables written for " + m_nlay + " layers, " + m_nrow + " rows, " + m_ncol + " columns and " + m_nper + " stress periods.");
            return true;
        }

        void Read(string package, MfFile f)
        {
            switch (package)
            {
                case "DIS": ReadDis(f); break;
                case "BAS6": ReadBas(f); break;
                case "BCF6": ReadBcf(f); break;
                case "LPF": ReadLpf(f); break;
                case "WEL": ReadList(f, "WEL", "IWELCB", new[] { "Q" }, "IFACE:i QFACT:d SOURCEID:i"); break;
                case "RIV": ReadList(f, "RIV", "IRIVCB", new[] { "STAGE", "COND", "RBOT" }, "IFACE:i CONDFACT:d SOURCEID:i"); break;
                case "DRN": ReadList(f, "DRN", "IDRNCB", new[] { "ELEVATION", "COND" }, "IFACE:i CONDFACT:d SOURCEID:i"); break;
                case "GHB": ReadList(f, "GHB", "IGHBCB", new[] { "BHEAD", "COND" }, "IFACE:i CONDFACT:d SOURCEID:i"); break;
                case "CHD": ReadList(f, "CHD", null, new[] { "SHEAD", "EHEAD" }, "SHDFACT:d EHDFACT:d SOURCEID:i"); break;
                case "RCH": ReadRch(f); break;
                case "EVT": ReadEvt(f); break;
                case "OC": ReadOc(f); break;
                case "HFB6": ReadHfb(f); break;
                case "MULT": ReadMult(f); break;
                case "ZONE": ReadZone(f); break;
                case "SIP": ReadSolver(f, "SIP", "MXITER:i NPARM:i", "ACCL:d HCLOSE:d IPCALC:i WSEED:d IPRSIP:i"); break;
                case "SOR": ReadSolver(f, "SOR", "MXITER:i", "ACCL:d HCLOSE:d IPRSOR:i"); break;
                case "PCG": ReadSolver(f, "PCG", "MXITER:i ITER1:i NPCOND:i", "HCLOSE:d RCLOSE:d RELAX:d NBPOL:i IPRPCG:i MUTPCG:i DAMP:d"); break;
                case "DE4": ReadSolver(f, "DE4", "ITMX:i MXUP:i MXLOW:i MXBW:i", "IFREQ:i MUTD4:i ACCL:d HCLOSE:d IPRD4:i"); break;
                case "GMG": ReadSolver(f, "GMG", "RCLOSE:d IITER:i HCLOSE:d MXITER:i", "DAMP:d IADAMP:i IOUTGMG:i IUNITMHC:i", "ISM:i ISC:i DUP:d DLOW:d CHGLIMIT:d", "RELAX:d"); break;
                case "LMG": ReadSolver(f, "LMG", "STOR1:d STOR2:d STOR3:d ICG:i", "MXITER:i MXCYC:i BCLOSE:d DAMP:d IOUTAMG:i", "DUP:d DLOW:d"); break;
                case "OBS":
                    string[] o = f.Tokens("OUTNAM ISCALS");
                    m_obsVars["OUTNAM"] = o[0];
                    if (o.Length > 1) m_obsVars["ISCALS"] = MfFile.Integer(o[1], "ISCALS");
                    break;
                case "CHOB": ReadFlowObservations(f, "CHD", "TOMULTCH", "EVFCH"); break;
                case "DROB": ReadFlowObservations(f, "DRN", "TOMULTDR", "EVFDR"); break;
                case "RVOB": ReadFlowObservations(f, "RIV", "TOMULTRV", "EVFRV"); break;
                case "PES": ReadSolver(f, "PES", "MAXITER:i MAXCHANGE:d TOL:d SOSC:d", "IBEFLG:i IYCFLG:i IOSTAR:i NOPT:i NFIT:i SOSR:d RMAR:d RMARM:d IAP:i", "IPRCOV:i IPRINT:i LPRINT:i", "CSA:d FCONV:d LASTX:i"); break;
            }
        }

        int Cells { get { return m_nrow * m_ncol; } }

        void RequireGrid(string package)
        {
            if (m_nlay < 1) throw new MfReadException("the DIS file was not read before " + package);
        }

        // DIS: NLAY NROW NCOL NPER ITMUNI LENUNI / LAYCBD(NLAY) / DELR / DELC / Top / BOTM (and the
        // confining bed below each layer with LAYCBD) / PERLEN NSTP TSMULT Ss/tr per period
        void ReadDis(MfFile f)
        {
            string[] t = f.Tokens("item 1");
            if (t.Length < 4) throw new MfReadException("item 1 needs NLAY NROW NCOL NPER");
            m_nlay = MfFile.Integer(t[0], "NLAY");
            m_nrow = MfFile.Integer(t[1], "NROW");
            m_ncol = MfFile.Integer(t[2], "NCOL");
            m_nper = MfFile.Integer(t[3], "NPER");
            int itmuni = t.Length > 4 ? MfFile.Integer(t[4], "ITMUNI") : 0;
            int lenuni = t.Length > 5 ? MfFile.Integer(t[5], "LENUNI") : 0;
            if (m_nlay < 1 || m_nrow < 1 || m_ncol < 1 || m_nper < 1) throw new MfReadException("NLAY, NROW, NCOL and NPER must be above 0");
            m_laycbd = f.Values(m_nlay, "LAYCBD").Select(v => (int)v).ToArray();
            MfArray delr = f.Array(m_ncol, "DELR"), delc = f.Array(m_nrow, "DELC");
            One("DISVars", "NLAY:i NROW:i NCOL:i NPER:i ITMUNI:i LENUNI:i RefTime:t", m_nlay, m_nrow, m_ncol, m_nper, itmuni, lenuni, null);
            var drc = new MfRows(Table("DELRC", "Direction:s1 Num:i Width:d"), "Direction", "Num", "Width");
            for (int j = 0; j < m_ncol; j++) drc.Add("R", j + 1, delr.At(j));
            for (int i = 0; i < m_nrow; i++) drc.Add("C", i + 1, delc.At(i));
            drc.Done();

            MfArray top = f.Array(Cells, "Top");
            var tops = new MfRows(Table("TopElev", "IJK:i TopElev:d"), "IJK", "TopElev");
            for (int n = 0; n < Cells; n++) tops.Add(n + 1, top.Values[n]);
            tops.Done();
            var botm = new MfArray[m_nlay];
            var cbd = new MfArray[m_nlay];
            for (int k = 0; k < m_nlay; k++)
            {
                botm[k] = f.Array(Cells, "BOTM of layer " + (k + 1));
                if (m_laycbd[k] != 0) cbd[k] = f.Array(Cells, "BOTM of the confining bed below layer " + (k + 1));
            }
            var bots = new MfRows(Table("BotmElev", "IJK:i BotmElev:d BotmElevCBD:d"), "IJK", "BotmElev", "BotmElevCBD");
            var lays = new MfRows(Table("DISLayers", "Layer:i LAYCBD:i AM_TopElev:d AM_BotmElev:d AM_BotmElevCBD:d"), "Layer", "LAYCBD", "AM_TopElev", "AM_BotmElev", "AM_BotmElevCBD");
            for (int k = 0; k < m_nlay; k++)
            {
                for (int n = 0; n < Cells; n++) bots.Add(k * Cells + n + 1, botm[k].Values[n], cbd[k] == null ? (object)null : cbd[k].Values[n]);
                lays.Add(k + 1, m_laycbd[k], k == 0 ? top.Mult : 1.0, botm[k].Mult, cbd[k] == null ? 1.0 : cbd[k].Mult);
            }
            bots.Done();
            lays.Done();

            m_nstp = new int[m_nper];
            var sp = new MfRows(Table("StressPeriods", "SPID:i PERLEN:d NSTP:i TSMULT:d SSORTR:s2 " + string.Join(" ", SpFlagNames.Select(n => n + ":i")) + " BegDate:t EndDate:t"),
                "SPID", "PERLEN", "NSTP", "TSMULT", "SSORTR");
            for (int p = 0; p < m_nper; p++)
            {
                string[] s = f.Tokens("stress period " + (p + 1));
                if (s.Length < 4) throw new MfReadException("stress period " + (p + 1) + " needs PERLEN NSTP TSMULT Ss/tr");
                m_nstp[p] = MfFile.Integer(s[1], "NSTP");
                string sstr = s[3].ToUpperInvariant();
                if (sstr != "SS" && sstr != "TR") throw new MfReadException("stress period " + (p + 1) + " is neither SS nor TR");
                if (sstr == "TR") m_transient = true;
                sp.Add(p + 1, MfFile.Number(s[0], "PERLEN"), m_nstp[p], MfFile.Number(s[2], "TSMULT"), sstr);
            }
            // the stress periods' package flags are written at the end, when the packages are read
            sp.Done();
        }

        void WriteStressPeriods()
        {
            if (m_spFlags.Count == 0) return;
            ITable t = Table("StressPeriods", "");
            int spid = t.FindField("SPID");
            ICursor c = t.Update(null, false);
            for (IRow row = c.NextRow(); row != null; row = c.NextRow())
            {
                int p = Data.Int(row.get_Value(spid)) - 1;
                foreach (var flag in m_spFlags)
                {
                    int idx = t.FindField(flag.Key);
                    if (idx >= 0 && p >= 0 && p < m_nper) row.set_Value(idx, flag.Value[p].HasValue ? (object)flag.Value[p].Value : DBNull.Value);
                }
                c.UpdateRow(row);
            }
            c.Flush();
        }

        void SpFlag(string name, int period, int value)
        {
            int?[] v;
            if (!m_spFlags.TryGetValue(name, out v)) m_spFlags[name] = v = new int?[m_nper];
            v[period] = value;
        }

        // BAS6: headings and comments / OPTIONS / IBOUND per layer / HNOFLO / STRT per layer
        void ReadBas(MfFile f)
        {
            RequireGrid("BAS6");
            string options = (f.TextLine() ?? "").Trim();
            var ibound = new MfArray[m_nlay];
            for (int k = 0; k < m_nlay; k++) ibound[k] = f.Array(Cells, "IBOUND of layer " + (k + 1));
            double hnoflo = f.Values(1, "HNOFLO")[0];
            var strt = new MfArray[m_nlay];
            for (int k = 0; k < m_nlay; k++) strt[k] = f.Array(Cells, "STRT of layer " + (k + 1));
            One("BASVars", "OPTIONS:s100 HNOFLO:d HEADNG1:s80 HEADNG2:s80", options.Length == 0 ? null : options, hnoflo,
                f.Comments.Count > 0 ? f.Comments[0] : null, f.Comments.Count > 1 ? f.Comments[1] : null);
            var cells = new MfRows(Table("Basic", "IJK:i IBOUND:i STRT:d"), "IJK", "IBOUND", "STRT");
            var mult = new MfRows(Table("BasicArrayMult", "Layer:i AM_IBOUND:i AM_STRT:d"), "Layer", "AM_IBOUND", "AM_STRT");
            for (int k = 0; k < m_nlay; k++)
            {
                for (int n = 0; n < Cells; n++) cells.Add(k * Cells + n + 1, (int)ibound[k].Values[n], strt[k].Values[n]);
                mult.Add(k + 1, (int)ibound[k].Mult, strt[k].Mult);
            }
            cells.Done();
            mult.Done();
        }

        // BCF6: IBCFCB HDRY IWDFLG WETFCT IWETIT IHDWET / Ltype / TRPY / per layer Sf1, Tran or HY,
        // Vcont, Sf2, WETDRY as the layer type asks
        void ReadBcf(MfFile f)
        {
            RequireGrid("BCF6");
            string[] t = f.Tokens("item 1");
            if (t.Length < 6) throw new MfReadException("item 1 needs IBCFCB HDRY IWDFLG WETFCT IWETIT IHDWET");
            m_cbFlags["IBCFCB"] = MfFile.Integer(t[0], "IBCFCB");
            int iwdflg = MfFile.Integer(t[2], "IWDFLG");
            One("BCFVars", "HDRY:d IWDFLG:i WETFCT:d IWETIT:i IHDWET:i", MfFile.Number(t[1], "HDRY"), iwdflg, MfFile.Number(t[3], "WETFCT"), MfFile.Integer(t[4], "IWETIT"), MfFile.Integer(t[5], "IHDWET"));
            int[] ltype = f.Values(m_nlay, "Ltype").Select(v => (int)v).ToArray();
            MfArray trpy = f.Array(m_nlay, "TRPY");
            var props = new MfRows(Table("BCFProperties", "IJK:i HY:d TRAN:d VCONT:d SF1:d SF2:d WETDRY:d"), "IJK", "SF1", "TRAN", "HY", "VCONT", "SF2", "WETDRY");
            var lays = new MfRows(Table("BCFLayers", "Layer:i LAYAVG:i LAYCON:i TRPY:d AM_Sf1:d AM_Tran:d AM_HY:d AM_Vcont:d AM_Sf2:d AM_WetDry:d"),
                "Layer", "LAYAVG", "LAYCON", "TRPY", "AM_Sf1", "AM_Tran", "AM_HY", "AM_Vcont", "AM_Sf2", "AM_WetDry");
            for (int k = 0; k < m_nlay; k++)
            {
                int laycon = ltype[k] % 10;
                var arrays = new MfArray[6];   // Sf1, Tran, HY, Vcont, Sf2, WETDRY
                if (m_transient) arrays[0] = f.Array(Cells, "Sf1 of layer " + (k + 1));
                if (laycon == 0 || laycon == 2) arrays[1] = f.Array(Cells, "Tran of layer " + (k + 1));
                else arrays[2] = f.Array(Cells, "HY of layer " + (k + 1));
                if (k < m_nlay - 1) arrays[3] = f.Array(Cells, "Vcont of layer " + (k + 1));
                if (m_transient && (laycon == 2 || laycon == 3)) arrays[4] = f.Array(Cells, "Sf2 of layer " + (k + 1));
                if (iwdflg != 0 && (laycon == 1 || laycon == 3)) arrays[5] = f.Array(Cells, "WETDRY of layer " + (k + 1));
                for (int n = 0; n < Cells; n++)
                    props.Add(new object[] { k * Cells + n + 1 }.Concat(arrays.Select(a => a == null ? null : (object)a.Values[n])).ToArray());
                lays.Add(new object[] { k + 1, ltype[k] / 10, laycon, trpy.At(k) }.Concat(arrays.Select(a => a == null ? null : (object)a.Mult)).ToArray());
            }
            props.Done();
            lays.Done();
        }

        // LPF: ILPFCB HDRY NPLPF [options] / LAYTYP / LAYAVG / CHANI / LAYVKA / LAYWET /
        // [WETFCT IWETIT IHDWET] / per layer HK, HANI, VKA, Ss, Sy, VKCB, WETDRY as asked
        void ReadLpf(MfFile f)
        {
            RequireGrid("LPF");
            string[] t = f.Tokens("item 1");
            if (t.Length < 3) throw new MfReadException("item 1 needs ILPFCB HDRY NPLPF");
            m_cbFlags["ILPFCB"] = MfFile.Integer(t[0], "ILPFCB");
            int nplpf = MfFile.Integer(t[2], "NPLPF");
            int[] laytyp = f.Values(m_nlay, "LAYTYP").Select(v => (int)v).ToArray();
            int[] layavg = f.Values(m_nlay, "LAYAVG").Select(v => (int)v).ToArray();
            double[] chani = f.Values(m_nlay, "CHANI");
            int[] layvka = f.Values(m_nlay, "LAYVKA").Select(v => (int)v).ToArray();
            int[] laywet = f.Values(m_nlay, "LAYWET").Select(v => (int)v).ToArray();
            object wetfct = null, iwetit = null, ihdwet = null;
            if (laywet.Any(w => w != 0))
            {
                string[] w = f.Tokens("WETFCT IWETIT IHDWET");
                wetfct = MfFile.Number(w[0], "WETFCT");
                iwetit = MfFile.Integer(w[1], "IWETIT");
                ihdwet = MfFile.Integer(w[2], "IHDWET");
            }
            One("LPFVars", "HDRY:d WETFCT:d IWETIT:i IHDWET:i", MfFile.Number(t[1], "HDRY"), wetfct, iwetit, ihdwet);
            var defined = ReadParameters(f, nplpf, true);
            // an array of a type that any parameter defines is given by its print code only
            Func<string[], int, string, MfArray> array = (types, k, what) =>
            {
                if (!defined.Any(types.Contains)) return f.Array(Cells, what);
                f.Tokens("the print code of " + what);
                return null;
            };
            string[] names = { "HK", "HANI", "VKA", "SS", "SY", "VKCB", "WETDRY" };
            var props = new MfRows(Table("LPFProperties", "IJK:i HK:d HANI:d VKA:d SS:d SY:d WETDRY:d VKCB:d"), new[] { "IJK" }.Concat(names).ToArray());
            var lays = new MfRows(Table("LPFLayers", "Layer:i LAYTYP:i LAYAVG:i CHANI:d LAYVKA:i LAYWET:i AM_HK:d AM_HANI:d AM_VKA:d AM_SS:d AM_SY:d AM_WETDRY:d AM_VKCB:d"),
                new[] { "Layer", "LAYTYP", "LAYAVG", "CHANI", "LAYVKA", "LAYWET" }.Concat(names.Select(n => "AM_" + n)).ToArray());
            for (int k = 0; k < m_nlay; k++)
            {
                string l = " of layer " + (k + 1);
                var a = new MfArray[7];
                a[0] = array(new[] { "HK" }, k, "HK" + l);
                if (chani[k] <= 0) a[1] = array(new[] { "HANI" }, k, "HANI" + l);
                a[2] = array(new[] { "VK", "VANI" }, k, "VKA" + l);
                if (m_transient) a[3] = array(new[] { "SS" }, k, "Ss" + l);
                if (m_transient && laytyp[k] != 0) a[4] = array(new[] { "SY" }, k, "Sy" + l);
                if (m_laycbd[k] != 0) a[5] = array(new[] { "VKCB" }, k, "VKCB" + l);
                if (laywet[k] != 0 && laytyp[k] != 0) a[6] = f.Array(Cells, "WETDRY" + l);
                for (int n = 0; n < Cells; n++)
                    props.Add(new object[] { k * Cells + n + 1 }.Concat(a.Select(x => x == null ? null : (object)x.Values[n])).ToArray());
                lays.Add(new object[] { k + 1, laytyp[k], layavg[k], chani[k], layvka[k], laywet[k] }.Concat(a.Select(x => x == null ? null : (object)x.Mult)).ToArray());
            }
            props.Done();
            lays.Done();
        }

        // WEL, RIV, DRN, GHB, CHD: [PARAMETER] / MXACT IxxCB [AUX names] / per period ITMP NP and
        // ITMP lines Layer Row Column values [aux]; ITMP < 0 keeps the cells of the period before
        void ReadList(MfFile f, string table, string cbFlag, string[] values, string extra)
        {
            RequireGrid(table);
            string[] t = f.Tokens("item 2");
            if (t[0].Equals("PARAMETER", StringComparison.OrdinalIgnoreCase))
            {
                if (t.Length > 1 && MfFile.Integer(t[1], "NP") > 0) throw new MfReadException(table + " parameters are not read");
                t = f.Tokens("item 2");
            }
            int next = 1;
            if (cbFlag != null)
            {
                if (t.Length < 2) throw new MfReadException("item 2 needs MXACT and " + cbFlag);
                m_cbFlags[cbFlag] = MfFile.Integer(t[1], cbFlag);
                next = 2;
            }
            var aux = new List<string>();
            for (int i = next; i < t.Length; i++)
                if ((t[i].Equals("AUX", StringComparison.OrdinalIgnoreCase) || t[i].Equals("AUXILIARY", StringComparison.OrdinalIgnoreCase)) && i + 1 < t.Length)
                    aux.Add(t[++i]);
            string spec = "IJK:i SPID:i " + string.Join(" ", values.Select(v => v + ":d")) + " " + extra;
            foreach (string a in aux)
                if (!spec.Split(' ').Any(s => s.Split(':')[0].Equals(a, StringComparison.OrdinalIgnoreCase))) spec += " " + a + ":d";
            var rows = new MfRows(Table(table, spec), new[] { "IJK", "SPID" }.Concat(values).Concat(aux).ToArray());
            var last = new List<object[]>();
            for (int p = 0; p < m_nper; p++)
            {
                if (!f.More) break;
                string[] s = f.Tokens("stress period " + (p + 1));
                int itmp = MfFile.Integer(s[0], "ITMP");
                SpFlag(table + "_ITMP", p, itmp);
                if (itmp >= 0)
                {
                    last = new List<object[]>();
                    for (int n = 0; n < itmp; n++)
                    {
                        string[] c = f.Tokens("cell " + (n + 1) + " of stress period " + (p + 1));
                        if (c.Length < 3 + values.Length + aux.Count) throw new MfReadException("cell " + (n + 1) + " of stress period " + (p + 1) + " is short");
                        int k = MfFile.Integer(c[0], "Layer"), i = MfFile.Integer(c[1], "Row"), j = MfFile.Integer(c[2], "Column");
                        if (k < 1 || k > m_nlay || i < 1 || i > m_nrow || j < 1 || j > m_ncol) throw new MfReadException("cell " + k + " " + i + " " + j + " is outside the grid");
                        var r = new List<object> { MfGrid.IJK(i, j, k, m_nrow, m_ncol) };
                        for (int v = 0; v < values.Length + aux.Count; v++) r.Add(MfFile.Number(c[3 + v], table));
                        last.Add(r.ToArray());
                    }
                }
                foreach (object[] r in last)
                    rows.Add(new object[] { r[0], p + 1 }.Concat(r.Skip(1)).ToArray());
            }
            rows.Done();
        }

        // RCH: [PARAMETER] / NRCHOP IRCHCB / per period INRECH INIRCH, RECH, [IRCH]
        void ReadRch(MfFile f)
        {
            RequireGrid("RCH");
            string[] t = f.Tokens("item 2");
            int np = 0;
            if (t[0].Equals("PARAMETER", StringComparison.OrdinalIgnoreCase))
            {
                np = t.Length > 1 ? MfFile.Integer(t[1], "NPRCH") : 0;
                t = f.Tokens("item 2");
            }
            int nrchop = MfFile.Integer(t[0], "NRCHOP");
            m_cbFlags["IRCHCB"] = t.Length > 1 ? MfFile.Integer(t[1], "IRCHCB") : 0;
            ReadParameters(f, np, false);
            One("RCHVars", "NRCHOP:i", nrchop);
            var arrays = new MfRows(Table("RCHArrays", "IJ:i SPID:i RECH:d IRCH:i"), "IJ", "SPID", "RECH", "IRCH");
            var mult = new MfRows(Table("RCHArrayMult", "SPID:i AM_RECH:d AM_IRCH:i"), "SPID", "AM_RECH", "AM_IRCH");
            for (int p = 0; p < m_nper; p++)
            {
                if (!f.More) break;
                string[] s = f.Tokens("stress period " + (p + 1));
                int inrech = MfFile.Integer(s[0], "INRECH"), inirch = s.Length > 1 ? MfFile.Integer(s[1], "INIRCH") : -1;
                SpFlag("RCH_INRECH", p, inrech);
                SpFlag("RCH_INIRCH", p, inirch);
                MfArray rech = inrech >= 0 && np == 0 ? f.Array(Cells, "RECH of stress period " + (p + 1)) : null;
                // with parameters, the names of the INRECH parameters of the period
                for (int n = 0; np > 0 && n < inrech; n++) f.Tokens("parameter " + (n + 1) + " of stress period " + (p + 1));
                MfArray irch = nrchop == 2 && inirch >= 0 ? f.Array(Cells, "IRCH of stress period " + (p + 1)) : null;
                if (rech == null && irch == null) continue;
                for (int n = 0; n < Cells; n++)
                    arrays.Add(n + 1, p + 1, rech == null ? null : (object)rech.Values[n], irch == null ? null : (object)(int)irch.Values[n]);
                mult.Add(p + 1, rech == null ? null : (object)rech.Mult, irch == null ? null : (object)(int)irch.Mult);
            }
            arrays.Done();
            mult.Done();
        }

        // EVT: [PARAMETER] / NEVTOP IEVTCB / per period INSURF INEVTR INEXDP [INIEVT], SURF, EVTR,
        // EXDP, [IEVT]
        void ReadEvt(MfFile f)
        {
            RequireGrid("EVT");
            string[] t = f.Tokens("item 2");
            int np = 0;
            if (t[0].Equals("PARAMETER", StringComparison.OrdinalIgnoreCase))
            {
                np = t.Length > 1 ? MfFile.Integer(t[1], "NPEVT") : 0;
                t = f.Tokens("item 2");
            }
            int nevtop = MfFile.Integer(t[0], "NEVTOP");
            m_cbFlags["IEVTCB"] = t.Length > 1 ? MfFile.Integer(t[1], "IEVTCB") : 0;
            ReadParameters(f, np, false);
            One("EVTVars", "NEVTOP:i", nevtop);
            var arrays = new MfRows(Table("EVTArrays", "IJ:i SPID:i SURF:d EVTR:d EXPD:d IEVT:i"), "IJ", "SPID", "SURF", "EVTR", "EXPD", "IEVT");
            var mult = new MfRows(Table("EVTArrayMult", "SPID:i AM_SURF:d AM_EVTR:d AM_EXPD:d AM_IEVT:i"), "SPID", "AM_SURF", "AM_EVTR", "AM_EXPD", "AM_IEVT");
            string[] flags = { "EVT_INSURF", "EVT_INEVTR", "EVT_INEXDP", "EVT_INIEVT" };
            for (int p = 0; p < m_nper; p++)
            {
                if (!f.More) break;
                string[] s = f.Tokens("stress period " + (p + 1));
                var a = new MfArray[4];
                for (int v = 0; v < 4; v++)
                {
                    int flag = v < s.Length ? MfFile.Integer(s[v], flags[v]) : -1;
                    SpFlag(flags[v], p, flag);
                    // with parameters, EVTR is given by the names of the INEVTR parameters of the period
                    if (v == 1 && np > 0)
                        for (int n = 0; n < flag; n++) f.Tokens("parameter " + (n + 1) + " of stress period " + (p + 1));
                    else if (flag >= 0 && (v < 3 || nevtop == 2)) a[v] = f.Array(Cells, flags[v].Substring(6) + " of stress period " + (p + 1));
                }
                if (a.All(x => x == null)) continue;
                for (int n = 0; n < Cells; n++)
                    arrays.Add(n + 1, p + 1, a[0] == null ? null : (object)a[0].Values[n], a[1] == null ? null : (object)a[1].Values[n],
                        a[2] == null ? null : (object)a[2].Values[n], a[3] == null ? null : (object)(int)a[3].Values[n]);
                mult.Add(p + 1, a[0] == null ? null : (object)a[0].Mult, a[1] == null ? null : (object)a[1].Mult, a[2] == null ? null : (object)a[2].Mult, a[3] == null ? null : (object)(int)a[3].Mult);
            }
            arrays.Done();
            mult.Done();
        }

        // OC, in words (HEAD SAVE UNIT, PERIOD n STEP m, SAVE HEAD...) or in numbers (IHEDFM
        // IDDNFM IHEDUN IDDNUN / per time step INCODE IHDDFL IBUDFL ICBCFL and Hdpr Ddpr Hdsv Ddsv)
        void ReadOc(MfFile f)
        {
            RequireGrid("OC");
            var vars = new Dictionary<string, int> { { "IHEDFM", 0 }, { "IDDNFM", 0 }, { "IHEDUN", 0 }, { "IDDNUN", 0 }, { "IBDOPT", 1 }, { "IAUXSV", 0 } };
            string[] ts = { "SPID", "TSNum", "IHDDFL", "IBUDFL", "ICBCFL", "HDPR", "DDPR", "HDSV", "DDSV" };
            var octs = new MfRows(Table("OCTS", string.Join(" ", ts.Select(n => n + ":i"))), ts);
            string first = f.Line();
            if (first == null) throw new MfReadException("the file is empty");
            string[] t = MfFile.Split(first);
            double dummy;
            if (MfFile.TryNumber(t[0], out dummy))
            {
                string[] v = { "IHEDFM", "IDDNFM", "IHEDUN", "IDDNUN" };
                for (int i = 0; i < v.Length && i < t.Length; i++) vars[v[i]] = MfFile.Integer(t[i], v[i]);
                int[] flags = new int[4];
                for (int p = 0; p < m_nper; p++)
                    for (int s = 0; s < m_nstp[p]; s++)
                    {
                        if (!f.More) break;
                        string[] c = f.Tokens("time step " + (s + 1) + " of stress period " + (p + 1));
                        int incode = MfFile.Integer(c[0], "INCODE");
                        int[] fl = c.Skip(1).Take(3).Select(x => MfFile.Integer(x, "OC flag")).ToArray();
                        if (incode >= 0)
                        {
                            string[] l = f.Tokens("Hdpr Ddpr Hdsv Ddsv");
                            flags = l.Take(4).Select(x => MfFile.Integer(x, "OC flag")).ToArray();
                            for (int k = 1; k < m_nlay && incode > 0; k++) f.Tokens("Hdpr Ddpr Hdsv Ddsv");
                        }
                        octs.Add(p + 1, s + 1, fl.ElementAtOrDefault(0), fl.ElementAtOrDefault(1), fl.ElementAtOrDefault(2), flags.ElementAtOrDefault(0), flags.ElementAtOrDefault(1), flags.ElementAtOrDefault(2), flags.ElementAtOrDefault(3));
                    }
            }
            else
            {
                int[] row = null;
                Action flush = () => { if (row != null) octs.Add(row.Cast<object>().ToArray()); };
                for (string line = first; line != null; line = f.Line())
                {
                    string[] w = MfFile.Split(line.ToUpperInvariant());
                    string two = w.Length > 1 ? w[0] + " " + w[1] : w[0];
                    int last = 0;
                    if (w.Length > 0) int.TryParse(w[w.Length - 1], NumberStyles.Integer, CultureInfo.InvariantCulture, out last);
                    if (w.Length > 3 && two == "HEAD PRINT" && w[2] == "FORMAT") vars["IHEDFM"] = last;
                    else if (w.Length > 3 && two == "HEAD SAVE" && w[2] == "UNIT") vars["IHEDUN"] = last;
                    else if (w.Length > 3 && two == "DRAWDOWN PRINT" && w[2] == "FORMAT") vars["IDDNFM"] = last;
                    else if (w.Length > 3 && two == "DRAWDOWN SAVE" && w[2] == "UNIT") vars["IDDNUN"] = last;
                    else if (two == "COMPACT BUDGET")
                    {
                        vars["IBDOPT"] = 2;
                        if (w.Length > 2 && w[2].StartsWith("AUX")) vars["IAUXSV"] = 1;
                    }
                    else if (w[0] == "PERIOD" && w.Length > 3)
                    {
                        flush();
                        row = new int[9];
                        row[0] = MfFile.Integer(w[1], "PERIOD");
                        row[1] = MfFile.Integer(w[3], "STEP");
                    }
                    else if (row != null && two == "PRINT HEAD") { row[5] = 1; row[2] = 1; }
                    else if (row != null && two == "PRINT DRAWDOWN") { row[6] = 1; row[2] = 1; }
                    else if (row != null && two == "SAVE HEAD") { row[7] = 1; row[2] = 1; }
                    else if (row != null && two == "SAVE DRAWDOWN") { row[8] = 1; row[2] = 1; }
                    else if (row != null && two == "PRINT BUDGET") row[3] = 1;
                    else if (row != null && two == "SAVE BUDGET") row[4] = 1;
                }
                flush();
            }
            octs.Done();
            One("OCVars", "IHEDFM:i IDDNFM:i IHEDUN:i IDDNUN:i IBDOPT:i IAUXSV:i", vars["IHEDFM"], vars["IDDNFM"], vars["IHEDUN"], vars["IDDNUN"], vars["IBDOPT"], vars["IAUXSV"]);
        }

        // HFB6: NPHFB MXFB NHFBNP / NHFBNP lines Layer IROW1 ICOL1 IROW2 ICOL2 Hydchr / NACTHFB
        void ReadHfb(MfFile f)
        {
            RequireGrid("HFB6");
            string[] t = f.Tokens("item 1");
            int np = MfFile.Integer(t[0], "NPHFB");
            int n = MfFile.Integer(t.Length > 2 ? t[2] : "0", "NHFBNP");
            var barriers = new List<object[]>();
            Func<string, object, object[]> barrier = (what, key) =>
            {
                string[] c = f.Tokens(what);
                if (c.Length < 6) throw new MfReadException(what + " is short");
                int[] v = c.Take(5).Select(x => MfFile.Integer(x, "barrier cell")).ToArray();
                double value = MfFile.Number(c[5], "Hydchr");
                // a barrier of a parameter has the parameter's key value as HYDCHR and its factor
                return new object[] { MfGrid.IJK(v[1], v[2], v[0], m_nrow, m_ncol), MfGrid.IJK(v[3], v[4], v[0], m_nrow, m_ncol), key ?? value, key == null ? null : (object)value };
            };
            // parameters: PARNAM HFB Parval NLST and their NLST barriers Layer IROW1 ICOL1 IROW2 ICOL2 Factor
            for (int p = 0; p < np; p++)
            {
                string[] d = f.Tokens("parameter " + (p + 1));
                if (d.Length < 4) throw new MfReadException("parameter " + (p + 1) + " needs PARNAM PARTYP Parval NLST");
                Add("Params", "PARAMID:i PARNAM:s10 PARTYPE:s10 TABLECODE:i FIELDCODE:i PARVAL:d B:d KEYVAL:d BL:d BU:d BSCAL:d LN:i ISENS:i LOGINTERP:i LOGMINVAL:d TIED:i SOURCE:i",
                    ++m_paramId, d[0], d[1].ToUpperInvariant(), null, null, MfFile.Number(d[2], "Parval"), null, (double)m_paramId);
                int nlst = MfFile.Integer(d[3], "NLST");
                for (int b = 0; b < nlst; b++) barriers.Add(barrier("barrier " + (b + 1) + " of " + d[0], (double)m_paramId));
            }
            for (int b = 0; b < n; b++) barriers.Add(barrier("barrier " + (b + 1), null));
            var rows = new MfRows(Table("HFB6", "IJK1:i IJK2:i HYDCHR:d FACTOR:d SOURCEID:i"), "IJK1", "IJK2", "HYDCHR", "FACTOR");
            foreach (object[] r in barriers) rows.Add(r);
            rows.Done();
        }

        // MULT: NML / per multiplier MLTNAM [FUNCTION] and its array or function line
        void ReadMult(MfFile f)
        {
            RequireGrid("MULT");
            int nml = MfFile.Integer(f.Tokens("NML")[0], "NML");
            var names = new MfRows(Table("MultNames", "MULTID:i MULTNAME:s10 ARRAYMULT:d FUNCTION:s100"), "MULTID", "MULTNAME", "ARRAYMULT", "FUNCTION");
            var cells = new MfRows(Table("Multipliers", "MULTID:i IJ:i RMLT:d"), "MULTID", "IJ", "RMLT");
            for (int m = 1; m <= nml; m++)
            {
                string[] t = f.Tokens("multiplier " + m);
                if (t.Length > 1 && t[1].Equals("FUNCTION", StringComparison.OrdinalIgnoreCase))
                {
                    names.Add(m, t[0], null, (f.Line() ?? "").Trim());
                    m_multIds[t[0]] = m;
                    continue;
                }
                MfArray a = f.Array(Cells, "multiplier " + t[0]);
                names.Add(m, t[0], a.Mult, null);
                m_multIds[t[0]] = m;
                for (int n = 0; n < Cells; n++) cells.Add(m, n + 1, a.Values[n]);
            }
            names.Done();
            cells.Done();
        }

        // ZONE: NZN / per zone array ZONNAM and its IZON array
        void ReadZone(MfFile f)
        {
            RequireGrid("ZONE");
            int nzn = MfFile.Integer(f.Tokens("NZN")[0], "NZN");
            var names = new MfRows(Table("ZoneNames", "ZONEID:i ZONENAME:s10 ARRAYMULT:d"), "ZONEID", "ZONENAME", "ARRAYMULT");
            var cells = new MfRows(Table("Zones", "ZONEID:i IJ:i IZON:i"), "ZONEID", "IJ", "IZON");
            for (int z = 1; z <= nzn; z++)
            {
                string name = f.Tokens("zone " + z)[0];
                MfArray a = f.Array(Cells, "zone " + name);
                names.Add(z, name, a.Mult);
                m_zoneIds[name] = z;
                for (int n = 0; n < Cells; n++) cells.Add(z, n + 1, (int)a.Values[n]);
            }
            names.Done();
            cells.Done();
        }

        /// <summary>Appends one row to a table (made with the spec when new).</summary>
        void Add(string name, string spec, params object[] values)
        {
            var rows = new MfRows(Table(name, spec), spec.Split(' ').Select(x => x.Split(':')[0]).ToArray());
            rows.Add(values);
            rows.Done();
        }

        /// <summary>The np parameter definitions of a package: PARNAM PARTYP Parval NCLU
        /// [INSTANCES n], the instance names, and per instance NCLU clusters [Layer] Mltarr Zonarr
        /// [IZ...], into Params, ParInstances, Clusters and IZ (the multiplier and zone arrays by
        /// the ids the MULT and ZONE files gave them). Returns the type of each parameter.</summary>
        List<string> ReadParameters(MfFile f, int np, bool withLayer)
        {
            var types = new List<string>();
            for (int n = 0; n < np; n++)
            {
                string[] t = f.Tokens("parameter " + (n + 1));
                if (t.Length < 4) throw new MfReadException("parameter " + (n + 1) + " needs PARNAM PARTYP Parval NCLU");
                string type = t[1].ToUpperInvariant();
                types.Add(type);
                int nclu = MfFile.Integer(t[3], "NCLU");
                int ninst = t.Length > 5 && t[4].Equals("INSTANCES", StringComparison.OrdinalIgnoreCase) ? MfFile.Integer(t[5], "NUMINST") : 0;
                Add("Params", "PARAMID:i PARNAM:s10 PARTYPE:s10 TABLECODE:i FIELDCODE:i PARVAL:d B:d KEYVAL:d BL:d BU:d BSCAL:d LN:i ISENS:i LOGINTERP:i LOGMINVAL:d TIED:i SOURCE:i",
                    ++m_paramId, t[0], type, null, null, MfFile.Number(t[2], "Parval"));
                for (int i = 0; i < Math.Max(1, ninst); i++)
                {
                    string instance = ninst > 0 ? f.Tokens("instance " + (i + 1) + " of " + t[0])[0] : null;
                    Add("ParInstances", "PARINSTID:i INSTNAME:s10 PARAMID:i", ++m_instanceId, instance, m_paramId);
                    for (int c = 0; c < nclu; c++)
                    {
                        string[] cl = f.Tokens("cluster " + (c + 1) + " of " + t[0]);
                        int at = withLayer ? 1 : 0;
                        if (cl.Length < at + 2) throw new MfReadException("cluster " + (c + 1) + " of " + t[0] + " is short");
                        int? layer = withLayer ? MfFile.Integer(cl[0], "Layer") : (int?)null;
                        int id;
                        object mult = m_multIds.TryGetValue(cl[at], out id) ? (object)id : null;
                        object zone = m_zoneIds.TryGetValue(cl[at + 1], out id) ? (object)id : null;
                        Add("Clusters", "CLUSTERID:i PARINSTID:i LAYER:i ZONEID:i MULTID:i", ++m_clusterId, m_instanceId, Obj(layer), zone, mult);
                        if (zone != null)
                            foreach (string iz in cl.Skip(at + 2))
                                Add("IZ", "CLUSTERID:i IZ:i", m_clusterId, MfFile.Integer(iz, "IZ"));
                    }
                }
            }
            return types;
        }

        // CHOB, DROB, RVOB (MODFLOW-2000): NQ NQC NQT [IUOBSV] / TOMULT EVF / per group NQOB NQCL,
        // its observations OBSNAM IREFSP TOFFSET HOBS STATISTIC STAT-FLAG PLOT-SYMBOL and its
        // cells Layer Row Column Factor
        void ReadFlowObservations(MfFile f, string type, string tomult, string evf)
        {
            RequireGrid(type + " observations");
            int nq = MfFile.Integer(f.Tokens("item 1")[0], "NQ");
            string[] t = f.Tokens(tomult);
            m_obsVars[tomult] = MfFile.Number(t[0], tomult);
            if (t.Length > 1) m_obsVars[evf] = MfFile.Number(t[1], evf);
            for (int g = 0; g < nq; g++)
            {
                string[] n = f.Tokens("group " + (g + 1));
                int nqob = MfFile.Integer(n[0], "NQOB"), nqcl = Math.Abs(MfFile.Integer(n[1], "NQCL"));
                m_flobId++;
                for (int o = 0; o < nqob; o++)
                {
                    string[] ob = f.Tokens("observation " + (o + 1) + " of group " + (g + 1));
                    if (ob.Length < 4) throw new MfReadException("observation " + (o + 1) + " of group " + (g + 1) + " is short");
                    Func<int, object> num = i => i < ob.Length ? (object)MfFile.Number(ob[i], "observation") : null;
                    Func<int, object> integer = i => i < ob.Length ? (object)MfFile.Integer(ob[i], "observation") : null;
                    Add("FLOB", "FLOBID:i FLOBTYPE:s4 OBSNAM:s12 IREFSP:i TOFFSET:d HOBS:d HSIM:d STATISTIC:d STATFLAG:i PLOTSYMBOL:i",
                        m_flobId, type, ob[0], integer(1), num(2), num(3), null, num(4), integer(5), integer(6));
                }
                for (int c = 0; c < nqcl; c++)
                {
                    string[] cell = f.Tokens("cell " + (c + 1) + " of group " + (g + 1));
                    int k = MfFile.Integer(cell[0], "Layer"), i = MfFile.Integer(cell[1], "Row"), j = MfFile.Integer(cell[2], "Column");
                    Add("FLOBFactors", "FLOBID:i IJK:i FACTOR:d", m_flobId, MfGrid.IJK(i, j, k, m_nrow, m_ncol), MfFile.Number(cell[3], "Factor"));
                }
            }
        }

        /// <summary>A solver file: one line per group of fields, each line holding as many of
        /// its fields as it gives (optional ones may be left off, lines at the end too).</summary>
        void ReadSolver(MfFile f, string table, params string[] lines)
        {
            string spec = string.Join(" ", lines);
            var names = new List<string>();
            var values = new List<object>();
            foreach (string line in lines)
            {
                if (!f.More) break;
                string[] t = f.Tokens(line);
                string[][] fields = line.Split(' ').Select(x => x.Split(':')).ToArray();
                for (int i = 0; i < fields.Length && i < t.Length; i++)
                {
                    double v;
                    if (!MfFile.TryNumber(t[i], out v)) break;
                    names.Add(fields[i][0]);
                    values.Add(fields[i][1] == "i" ? (object)(int)Math.Round(v) : v);
                }
            }
            var rows = new MfRows(Table(table, spec), names.ToArray());
            rows.Add(values.ToArray());
            rows.Done();
        }

        void Message(string text) { Data.Message(m_msg, text); }

        bool Fail(string text)
        {
            return Data.Fail(m_msg, text);
        }
    }
}
