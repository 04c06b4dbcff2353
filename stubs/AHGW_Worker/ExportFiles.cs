// Stand-in for the native worker library AHGW_Worker.dll: what its export functions share to
// write MODFLOW input files in free format from the tables they are handed (rows read through
// ITable, cells numbered IJK = (K-1)*NROW*NCOL + (I-1)*NCOL + J, arrays with their array control
// record, the messages and cancel tracker of the run).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace AHGW_Worker
{
    /// <summary>A MODFLOW input file being written: comment lines, item lines and arrays.</summary>
    internal sealed class ModflowFile : IDisposable
    {
        readonly StreamWriter m_writer;

        /// <summary>Creates the file and writes the headings given, then each item of the comments
        /// text (rows separated by ';', items with spaces in '...'), as comment lines.</summary>
        public ModflowFile(string path, string comments, params string[] headings)
        {
            m_writer = new StreamWriter(path, false, new UTF8Encoding(false));
            m_writer.NewLine = "\n";
            foreach (string heading in headings)
                if (!string.IsNullOrWhiteSpace(heading)) Comment(heading.Trim());
            foreach (string piece in (comments ?? "").Split(';'))
            {
                string text = piece.Trim().Trim('\'').Trim();
                if (text.Length > 0) Comment(text);
            }
        }

        public void Comment(string text)
        {
            m_writer.WriteLine("# " + text);
        }

        /// <summary>One line of items separated by a space.</summary>
        public void Line(params object[] items)
        {
            m_writer.WriteLine(string.Join(" ", items.Select(Text)));
        }

        /// <summary>A real array of rows of ncol values: CONSTANT when all values are equal, else
        /// INTERNAL with the multiplier and the values in row order, a new line for each row.</summary>
        public void RealArray(double[] values, int ncol, double mult)
        {
            if (values.All(v => v == values[0])) { Line("CONSTANT", values[0] * mult); return; }
            Line("INTERNAL", mult, "(FREE)", -1);
            Values(values.Select(v => (object)v).ToArray(), ncol);
        }

        /// <summary>An integer array as RealArray writes a real one.</summary>
        public void IntArray(int[] values, int ncol, int mult)
        {
            if (values.All(v => v == values[0])) { Line("CONSTANT", values[0] * mult); return; }
            Line("INTERNAL", mult, "(FREE)", -1);
            Values(values.Select(v => (object)v).ToArray(), ncol);
        }

        void Values(object[] values, int ncol)
        {
            for (int start = 0; start < values.Length; start += ncol)
                for (int s = start; s < Math.Min(start + ncol, values.Length); s += 10)
                    Line(values.Skip(s).Take(Math.Min(10, start + ncol - s)).ToArray());
        }

        public static string Text(object value)
        {
            if (value is double d) return d.ToString("G15", CultureInfo.InvariantCulture);
            if (value is float f) return ((double)f).ToString("G7", CultureInfo.InvariantCulture);
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        public void Dispose()
        {
            m_writer.Dispose();
        }
    }

    /// <summary>Reading the tables the export functions are handed.</summary>
    internal static class ExportTables
    {
        /// <summary>The rows of a table in their stored order.</summary>
        public static List<IRow> Rows(object table)
        {
            var rows = new List<IRow>();
            ICursor cursor = ((ITable)table).Search(null, false);
            for (IRow row = cursor.NextRow(); row != null; row = cursor.NextRow()) rows.Add(row);
            return rows;
        }

        public static bool IsNull(IRow row, int idx)
        {
            if (idx < 0) return true;
            object v = row.get_Value(idx);
            return v == null || v is DBNull || (v is string s && s.Trim().Length == 0);
        }

        public static double D(IRow row, int idx, double empty = 0)
        {
            return IsNull(row, idx) ? empty : Convert.ToDouble(row.get_Value(idx), CultureInfo.InvariantCulture);
        }

        public static int I(IRow row, int idx, int empty = 0)
        {
            return IsNull(row, idx) ? empty : (int)Math.Round(Convert.ToDouble(row.get_Value(idx), CultureInfo.InvariantCulture));
        }

        public static string S(IRow row, int idx)
        {
            return IsNull(row, idx) ? "" : Convert.ToString(row.get_Value(idx), CultureInfo.InvariantCulture).Trim();
        }

        /// <summary>The raw value of a field, 0 when empty (for values written as they are).</summary>
        public static object V(IRow row, int idx)
        {
            return IsNull(row, idx) ? (object)0 : row.get_Value(idx);
        }

        /// <summary>True when the table is given and every field index is found; otherwise adds an
        /// error naming the table and the fields (names separated by spaces, in index order).</summary>
        public static bool Need(object message, object table, string tableName, string fieldNames, params int[] indexes)
        {
            string[] names = fieldNames.Split(' ');
            string missing = string.Join(", ", Enumerable.Range(0, indexes.Length).Where(i => indexes[i] < 0).Select(i => names[i]));
            if (table is ITable && missing.Length == 0) return true;
            string text = table is ITable
                ? string.Format("The {0} table lacks the fields {1}.", tableName, missing)
                : string.Format("The {0} table is not given.", tableName);
            if (message is IGPMessages m) m.AddError(2, text);
            return false;
        }

        public static void Error(object message, string text)
        {
            if (message is IGPMessages m) m.AddError(2, text);
        }

        /// <summary>False when the run has been cancelled.</summary>
        public static bool Go(object trackCancel)
        {
            return !(trackCancel is ITrackCancel t) || t.Continue();
        }

        /// <summary>Layer, row and column of a cell number (IJK, or IJ in layer 1), all 1-based.</summary>
        public static void Cell(int id, int nrow, int ncol, out int k, out int i, out int j)
        {
            int n = id - 1;
            k = n / (nrow * ncol) + 1;
            n %= nrow * ncol;
            i = n / ncol + 1;
            j = n % ncol + 1;
        }

        /// <summary>The values of a field in nlay layer arrays of nrow*ncol cells (row order), each
        /// row placed by its cell number (IJK or IJ); cells without a row stay 0.</summary>
        public static double[][] LayerArrays(IEnumerable<IRow> rows, int idxCell, int idxValue, int nlay, int nrow, int ncol)
        {
            var arrays = new double[nlay][];
            for (int k = 0; k < nlay; k++) arrays[k] = new double[nrow * ncol];
            foreach (IRow row in rows)
            {
                int id = I(row, idxCell);
                if (id < 1 || id > nlay * nrow * ncol) continue;
                arrays[(id - 1) / (nrow * ncol)][(id - 1) % (nrow * ncol)] = D(row, idxValue);
            }
            return arrays;
        }

        public static int[] Ints(double[] values)
        {
            return values.Select(v => (int)Math.Round(v)).ToArray();
        }

        /// <summary>The rows ordered by a numeric field (stress period, layer...), stable.</summary>
        public static List<IRow> OrderBy(IEnumerable<IRow> rows, int idx)
        {
            return rows.OrderBy(r => D(r, idx)).ToList();
        }

        /// <summary>The row whose numeric field equals the value, or null.</summary>
        public static IRow Find(IEnumerable<IRow> rows, int idx, double value)
        {
            return idx < 0 ? null : rows.FirstOrDefault(r => !IsNull(r, idx) && D(r, idx) == value);
        }

        /// <summary>True when some stress period is transient (SS/TR field starting with T).</summary>
        public static bool Transient(object stressPeriods, int idxSsTr)
        {
            return stressPeriods is ITable && idxSsTr >= 0
                && Rows(stressPeriods).Any(r => S(r, idxSsTr).ToUpperInvariant().StartsWith("T"));
        }

        /// <summary>Writes the array-defining parameters of a package: PARNAM PARTYP Parval NCLU
        /// [INSTANCES n], the instance names, and for each instance its clusters ([Layer] Mltarr
        /// Zonarr [IZ...]) from the clusters of its instance, the multiplier and zone array names
        /// and the zone numbers. Returns the parameters written, as (name, instance names, layers
        /// their clusters cover, type).</summary>
        public static List<Parameter> WriteParameters(ModflowFile file, Func<string, bool> isType, bool withLayer,
            object a_Params, int idx_par_paramid, int idx_par_parnam, int idx_par_partype, int idx_par_parval,
            object a_ParInstances, int idx_pin_parinstid, int idx_pin_paramid,
            object a_Clusters, int idx_clu_clusterid, int idx_clu_parinstid, int idx_clu_zoneid, int idx_clu_multid, int idx_clu_layer,
            object a_MultNames, int idx_mnm_multid, int idx_mnm_multname, object a_ZoneNames,
            int idx_znm_zoneid, int idx_znm_zonename, object a_IZ, int idx_iz_clusterid, int idx_iz_iz, bool write = true)
        {
            var written = new List<Parameter>();
            List<IRow> instances = Rows(a_ParInstances), clusters = Rows(a_Clusters), mults = Rows(a_MultNames),
                zones = Rows(a_ZoneNames), iz = Rows(a_IZ);
            foreach (IRow par in Rows(a_Params).Where(p => isType(S(p, idx_par_partype).ToUpperInvariant())))
            {
                double id = D(par, idx_par_paramid);
                List<IRow> parInst = instances.Where(r => D(r, idx_pin_paramid) == id).ToList();
                var blocks = parInst.Select(inst => clusters.Where(c => D(c, idx_clu_parinstid) == D(inst, idx_pin_parinstid)).ToList()).ToList();
                var p = new Parameter { Name = S(par, idx_par_parnam), Type = S(par, idx_par_partype).ToUpperInvariant() };
                p.Instances = parInst.Select((r, n) => r.Table.FindField("INSTNAME") is int f && f >= 0 && S(r, f).Length > 0 ? S(r, f) : p.Name + "_" + (n + 1)).ToList();
                written.Add(p);
                if (!write) continue;
                int nclu = blocks.Count == 0 ? 0 : blocks[0].Count;
                if (parInst.Count > 1) file.Line(p.Name, p.Type, D(par, idx_par_parval), nclu, "INSTANCES", parInst.Count);
                else file.Line(p.Name, p.Type, D(par, idx_par_parval), nclu);
                for (int n = 0; n < blocks.Count; n++)
                {
                    if (parInst.Count > 1) file.Line(p.Instances[n]);
                    foreach (IRow c in blocks[n])
                    {
                        IRow m = Find(mults, idx_mnm_multid, D(c, idx_clu_multid));
                        IRow z = Find(zones, idx_znm_zoneid, D(c, idx_clu_zoneid));
                        var items = new List<object>();
                        if (withLayer) items.Add(I(c, idx_clu_layer));
                        items.Add(m == null ? "NONE" : S(m, idx_mnm_multname));
                        string zonarr = z == null ? "ALL" : S(z, idx_znm_zonename);
                        items.Add(zonarr);
                        if (!zonarr.Equals("ALL", StringComparison.OrdinalIgnoreCase))
                            items.AddRange(iz.Where(r => D(r, idx_iz_clusterid) == D(c, idx_clu_clusterid)).Select(r => (object)I(r, idx_iz_iz)));
                        file.Line(items.ToArray());
                    }
                }
            }
            return written;
        }
    }

    /// <summary>A parameter as written: its name, type and instance names.</summary>
    internal sealed class Parameter
    {
        public string Name;
        public string Type;
        public List<string> Instances;
    }
}
