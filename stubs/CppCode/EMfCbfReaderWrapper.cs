// Stand-in for the MODFLOW output readers (CppCode): the reader of MODFLOW's cell-by-cell budget
// files written in compact form (COMPACT BUDGET), where each record says by its method how its
// values are stored (see MfBudgetRecord for the layout).
namespace CppCode
{
    public class EMfCbfReaderWrapper
    {
        /// <summary>How a compact record stores its values (MODFLOW's IMETH).</summary>
        public enum CBF_LIST_ENUM
        {
            /// <summary>The whole grid (IMETH 0 or 1), as the flows across cell faces are written.</summary>
            CLE_CBF_FLOWFACE = 1,
            /// <summary>A list of cells and flows (IMETH 2), as wells are written.</summary>
            CLE_CBF_WELL = 2,
            /// <summary>One value per column of cells with its layer (IMETH 3), as drains or ET are written.</summary>
            CLE_CBF_DRAIN_ET = 3,
            /// <summary>One value per cell of layer 1 (IMETH 4), as river, recharge or stream terms are written.</summary>
            CLE_CBF_RIV_RECH_STRM = 4,
            /// <summary>A list of cells and flows with auxiliary values (IMETH 5).</summary>
            CLE_CBF_GEN = 5
        }

        /// <summary>The header of one budget record.</summary>
        public struct Header
        {
            /// <summary>Stress period (KPER) and time step (KSTP).</summary>
            public int sp, ts;
            /// <summary>The budget term, e.g. "           WELLS".</summary>
            public string str;
        }

        /// <summary>The values of one budget record, by its method.</summary>
        public struct Values
        {
            public CBF_LIST_ENUM type;
            /// <summary>The whole grid, cell IJK-1 at each position (CLE_CBF_FLOWFACE).</summary>
            public float[] values;
            /// <summary>The number of cells of a list, their IJK numbers and flows (CLE_CBF_WELL, CLE_CBF_GEN).</summary>
            public int nTimes;
            public int[] cellIds;
            public float[] flows;
            /// <summary>One value per row and column [nrow, ncol] (CLE_CBF_DRAIN_ET, CLE_CBF_RIV_RECH_STRM).</summary>
            public float[,] vals2d;
            /// <summary>The 1-based layer of each value of vals2d (CLE_CBF_DRAIN_ET).</summary>
            public int[,] vals2di;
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
                    Values skipped;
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
                header.str = m_record.text;
                return true;
            }
            catch (System.IO.EndOfStreamException)
            {
                m_file.Close();
                return false;
            }
        }

        /// <summary>Reads the values of the record whose header was read last.</summary>
        public void ReadValues(out Values values)
        {
            values = new Values();
            if (!m_valuesPending) return;
            m_valuesPending = false;
            m_record.ReadBody(m_file, out values);
        }
    }
}
