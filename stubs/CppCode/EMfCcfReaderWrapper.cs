// Stand-in for the MODFLOW output readers (CppCode): the reader of MODFLOW's cell-by-cell budget
// files written in full form, one record per budget term and time step holding the whole grid
// (see MfBudgetRecord for the layout). A negative layer count in a header marks a file written
// in compact form, which EMfCbfReaderWrapper reads.
namespace CppCode
{
    /// <summary>The two forms of a cell-by-cell budget file.</summary>
    public enum EMfCcfFileType
    {
        CFT_CCF = 0,
        CFT_CBF = 1
    }

    public class EMfCcfReaderWrapper
    {
        /// <summary>The header of one budget record.</summary>
        public struct Header
        {
            /// <summary>Stress period (KPER) and time step (KSTP).</summary>
            public int sp, ts;
            /// <summary>The grid size; nlay is negative for a record in compact form.</summary>
            public int ncol, nrow, nlay;
            /// <summary>The budget term, e.g. "FLOW RIGHT FACE " or "           WELLS".</summary>
            public string str;
        }

        readonly MfBinaryFile m_file = new MfBinaryFile();
        MfBudgetRecord m_record;
        bool m_valuesPending;

        /// <summary>Opens a budget file; false when it cannot be read as one.</summary>
        public bool OpenFile(string fileName)
        {
            m_valuesPending = false;
            return m_file.Open(fileName, MfBudgetRecord.Probe);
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
                if (m_file.AtEnd || !MfBudgetRecord.ReadHeader(m_file, out m_record))
                {
                    m_file.Close();
                    return false;
                }
                m_valuesPending = true;
                header.sp = m_record.sp;
                header.ts = m_record.ts;
                header.ncol = m_record.ncol;
                header.nrow = m_record.nrow;
                header.nlay = m_record.nlay;
                header.str = m_record.text;
                return true;
            }
            catch (System.IO.EndOfStreamException)
            {
                m_file.Close();
                return false;
            }
        }

        /// <summary>Reads the NCOL*NROW*NLAY values of the record whose header was read last; a
        /// compact record gives its whole-grid values, or none when it holds a list or a layer.</summary>
        public void ReadValues(out float[] values)
        {
            values = new float[0];
            if (!m_valuesPending) return;
            m_valuesPending = false;
            EMfCbfReaderWrapper.Values v;
            if (m_record.ReadBody(m_file, out v) && v.values != null) values = v.values;
        }
    }
}
