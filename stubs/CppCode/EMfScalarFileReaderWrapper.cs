// Stand-in for the MODFLOW output readers (CppCode): the reader of MODFLOW's binary head and
// drawdown files. Each record is one layer of one time step: a header
//   KSTP, KPER (int), PERTIM, TOTIM (real), TEXT (16 characters), NCOL, NROW, ILAY (int)
// followed by NCOL*NROW reals, row after row (the column index runs fastest).
using System;

namespace CppCode
{
    public class EMfScalarFileReaderWrapper
    {
        /// <summary>The header of one layer record.</summary>
        public struct Header
        {
            /// <summary>Stress period (KPER) and time step (KSTP).</summary>
            public int sp, ts;
            public int ncol, nrow;
            /// <summary>The layer of the record (ILAY).</summary>
            public int lay;
            /// <summary>Time since the start of the run (TOTIM) and of the stress period (PERTIM).</summary>
            public double totalTime, periodTime;
        }

        readonly MfBinaryFile m_file = new MfBinaryFile();
        Header m_header;
        bool m_valuesPending;

        /// <summary>Opens a head or drawdown file; false when it cannot be read as one.</summary>
        public bool OpenFile(string fileName)
        {
            m_valuesPending = false;
            return m_file.Open(fileName, f =>
            {
                Header h;
                int mark = f.BeginRecord();
                if (!ReadHeaderRecord(f, out h)) return false;
                if (mark >= 0 && mark != 8 + 2 * f.RealSize + 16 + 12) return false;
                f.EndRecord();
                f.BeginRecord();
                f.ReadReals(h.ncol * h.nrow);
                f.EndRecord();
                // The next record, if any, must start with a header of the same form.
                if (f.AtEnd) return true;
                f.BeginRecord();
                return ReadHeaderRecord(f, out h);
            });
        }

        static bool ReadHeaderRecord(MfBinaryFile f, out Header h)
        {
            h = new Header();
            h.ts = f.ReadInt();
            h.sp = f.ReadInt();
            h.periodTime = f.ReadReal();
            h.totalTime = f.ReadReal();
            string text = f.ReadText(16);
            h.ncol = f.ReadInt();
            h.nrow = f.ReadInt();
            h.lay = f.ReadInt();
            return h.ts >= 1 && h.sp >= 1 && h.ncol >= 1 && h.nrow >= 1 && h.lay != 0 &&
                !double.IsNaN(h.totalTime) && MfBinaryFile.IsLabel(text);
        }

        /// <summary>Reads the header of the next record; false at the end of the file. The values
        /// of a record whose values were not read are skipped.</summary>
        public bool ReadHeader(out Header header)
        {
            header = new Header();
            try
            {
                if (m_valuesPending)
                {
                    float[] skipped;
                    ReadValues(out skipped);
                }
                if (m_file.AtEnd)
                {
                    m_file.Close();
                    return false;
                }
                m_file.BeginRecord();
                if (!ReadHeaderRecord(m_file, out m_header)) return false;
                m_file.EndRecord();
                m_valuesPending = true;
                header = m_header;
                return true;
            }
            catch (System.IO.EndOfStreamException)
            {
                m_file.Close();
                return false;
            }
        }

        /// <summary>Reads the NCOL*NROW values of the record whose header was read last.</summary>
        public void ReadValues(out float[] values)
        {
            values = new float[0];
            if (!m_valuesPending) return;
            m_valuesPending = false;
            m_file.BeginRecord();
            values = m_file.ReadReals(m_header.ncol * m_header.nrow);
            m_file.EndRecord();
        }
    }
}
