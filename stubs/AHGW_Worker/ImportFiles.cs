// Stand-in for the native worker library AHGW_Worker.dll: the reading of a MODFLOW model's input
// files as MODFLOW reads them, for the import of the MODFLOW tables. Each read is one Fortran
// list-directed READ: it starts on the next line that is not a comment ('#') and takes as many
// lines as its values need; values are separated by blanks or commas, "n*v" repeats v n times and
// a Fortran "D" exponent is read as "E". Arrays are read as MODFLOW's U2DREL / U2DINT / U1DREL:
// a control record CONSTANT c, INTERNAL c, EXTERNAL unit c, OPEN/CLOSE file c (format and print
// code after), or the older LOCAT CNSTNT form.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace AHGW_Worker
{
    /// <summary>An array as the file gives it: the values as written and the multiplier
    /// (CNSTNT; 1 where the file gives 0 or a CONSTANT, whose value is then every value).</summary>
    internal sealed class MfArray
    {
        internal double[] Values;
        internal double Mult = 1;

        /// <summary>The value MODFLOW uses: the value times the multiplier.</summary>
        internal double At(int n) { return Values[n] * Mult; }
    }

    /// <summary>One input file of a MODFLOW model, read line by line.</summary>
    internal sealed class MfFile
    {
        readonly string[] m_lines;
        int m_next;
        readonly MfModelFiles m_model;
        internal readonly string Path;
        internal readonly int Unit;
        /// <summary>The comment lines ('#') before the first data line, without the '#'.</summary>
        internal readonly List<string> Comments = new List<string>();

        internal MfFile(string path, int unit, MfModelFiles model)
        {
            Path = path;
            Unit = unit;
            m_model = model;
            m_lines = File.ReadAllLines(path);
            while (m_next < m_lines.Length && m_lines[m_next].TrimStart().StartsWith("#"))
                Comments.Add(m_lines[m_next++].TrimStart().Substring(1).Trim());
        }

        /// <summary>The next line that is not a comment; null at the end of the file.</summary>
        internal string Line()
        {
            while (m_next < m_lines.Length)
            {
                string line = m_lines[m_next++];
                string t = line.Trim();
                if (t.Length == 0 || t.StartsWith("#")) continue;
                return line;
            }
            return null;
        }

        /// <summary>The next line that is not a comment, blank or not (a line of options may be
        /// blank); null at the end of the file.</summary>
        internal string TextLine()
        {
            while (m_next < m_lines.Length)
            {
                string line = m_lines[m_next++];
                if (!line.TrimStart().StartsWith("#")) return line;
            }
            return null;
        }

        /// <summary>Whether a data line follows.</summary>
        internal bool More
        {
            get
            {
                for (int i = m_next; i < m_lines.Length; i++)
                {
                    string t = m_lines[i].Trim();
                    if (t.Length > 0 && !t.StartsWith("#")) return true;
                }
                return false;
            }
        }

        internal static string[] Split(string line)
        {
            return line.Split(new[] { ' ', '\t', ',' }, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>The tokens of the next data line; an error at the end of the file.</summary>
        internal string[] Tokens(string what)
        {
            string line = Line();
            if (line == null) throw new MfReadException("the file ends before " + what);
            return Split(line);
        }

        internal static bool TryNumber(string t, out double v)
        {
            return double.TryParse(t.Replace('D', 'E').Replace('d', 'e'), NumberStyles.Float, CultureInfo.InvariantCulture, out v);
        }

        internal static double Number(string t, string what)
        {
            double v;
            if (!TryNumber(t, out v)) throw new MfReadException("\"" + t + "\" is not a number (" + what + ")");
            return v;
        }

        internal static int Integer(string t, string what)
        {
            return (int)Math.Round(Number(t, what));
        }

        /// <summary>One READ of count values, from the next data line on.</summary>
        internal double[] Values(int count, string what)
        {
            var values = new List<double>(count);
            while (values.Count < count)
            {
                string line = Line();
                if (line == null) throw new MfReadException("the file ends in " + what);
                foreach (string t in Split(line))
                {
                    if (values.Count >= count) break;
                    int star = t.IndexOf('*');
                    if (star > 0)
                    {
                        int n = Integer(t.Substring(0, star), what);
                        double v = Number(t.Substring(star + 1), what);
                        for (int k = 0; k < n && values.Count < count; k++) values.Add(v);
                    }
                    else values.Add(Number(t, what));
                }
            }
            return values.ToArray();
        }

        /// <summary>An array of count values (a layer of NROW x NCOL, or a 1-D array), from its
        /// control record on.</summary>
        internal MfArray Array(int count, string what)
        {
            string[] t = Tokens(what);
            string kw = t[0].ToUpperInvariant();
            var a = new MfArray();
            if (kw == "CONSTANT")
            {
                double c = Number(Arg(t, 1, what), what);
                a.Values = Enumerable.Repeat(c, count).ToArray();
                return a;
            }
            MfFile from;
            double mult;
            if (kw == "INTERNAL")
            {
                mult = Number(Arg(t, 1, what), what);
                from = this;
            }
            else if (kw == "EXTERNAL")
            {
                from = m_model.Unit(Integer(Arg(t, 1, what), what), what);
                mult = Number(Arg(t, 2, what), what);
            }
            else if (kw == "OPEN/CLOSE")
            {
                from = new MfFile(m_model.Resolve(Arg(t, 1, what)), 0, m_model);
                mult = Number(Arg(t, 2, what), what);
            }
            else
            {
                int locat = Integer(t[0], what);
                mult = Number(Arg(t, 1, what), what);
                if (locat == 0)
                {
                    a.Values = Enumerable.Repeat(mult, count).ToArray();
                    return a;
                }
                if (locat < 0) throw new MfReadException("binary arrays are not read (" + what + ")");
                from = locat == Unit ? this : m_model.Unit(locat, what);
            }
            a.Mult = mult == 0 ? 1 : mult;
            a.Values = from.Values(count, what);
            return a;
        }

        static string Arg(string[] t, int i, string what)
        {
            if (i >= t.Length) throw new MfReadException("the array control record of " + what + " is short");
            return t[i];
        }
    }

    /// <summary>A fault of a model's input file.</summary>
    internal sealed class MfReadException : Exception
    {
        internal MfReadException(string message) : base(message) { }
    }

    /// <summary>The files of a model by unit number, as its name file lists them.</summary>
    internal sealed class MfModelFiles
    {
        internal readonly string Folder;
        readonly Dictionary<int, string> m_paths = new Dictionary<int, string>();
        readonly Dictionary<int, MfFile> m_open = new Dictionary<int, MfFile>();

        internal MfModelFiles(string folder) { Folder = folder; }

        /// <summary>A file name of the model: relative to the name file's folder, '\' or '/'.</summary>
        internal string Resolve(string name)
        {
            string n = name.Trim().Trim('\'', '"');
            if (System.IO.Path.DirectorySeparatorChar == '/') n = n.Replace('\\', '/');
            return System.IO.Path.IsPathRooted(n) ? n : System.IO.Path.Combine(Folder, n);
        }

        internal void Add(int unit, string path) { m_paths[unit] = path; }

        /// <summary>The file of a unit, opened once and read on from where the last read ended.</summary>
        internal MfFile Unit(int unit, string what)
        {
            MfFile f;
            if (m_open.TryGetValue(unit, out f)) return f;
            string path;
            if (!m_paths.TryGetValue(unit, out path)) throw new MfReadException("unit " + unit + " is not in the name file (" + what + ")");
            f = new MfFile(path, unit, this);
            m_open[unit] = f;
            return f;
        }
    }
}
