// Stand-in for the MODFLOW output readers (CppCode): the reading of a MODFLOW binary output file.
// MODFLOW writes these files either as plain binary (FORM='BINARY', no record marks) or as Fortran
// sequential unformatted records, where each record stands between two 4-byte marks holding its
// length. Reals are 4 bytes, or 8 in a double-precision build. Both forms and both sizes are read:
// the form and the size are found from the first header, which must make sense.
using System;
using System.IO;
using System.Text;

namespace CppCode
{
    /// <summary>The MODFLOW binary file a reader reads, record by record.</summary>
    internal class MfBinaryFile
    {
        BinaryReader m_reader;
        bool m_marked;
        int m_realSize = 4;

        /// <summary>Opens the file and finds its form from the first header, whose layout the
        /// probe checks; false when the file cannot be opened or its first header makes no
        /// sense in any form.</summary>
        public bool Open(string fileName, Func<MfBinaryFile, bool> headerProbe)
        {
            Close();
            try
            {
                string path = Path.DirectorySeparatorChar == '/' ? fileName.Replace('\\', '/') : fileName;
                m_reader = new BinaryReader(File.OpenRead(path));
            }
            catch (Exception)
            {
                m_reader = null;
                return false;
            }
            foreach (bool marked in new[] { false, true })
            {
                foreach (int realSize in new[] { 4, 8 })
                {
                    m_marked = marked;
                    m_realSize = realSize;
                    m_reader.BaseStream.Position = 0;
                    bool fits;
                    try { fits = headerProbe(this); }
                    catch (EndOfStreamException) { fits = false; }
                    if (fits)
                    {
                        m_reader.BaseStream.Position = 0;
                        return true;
                    }
                }
            }
            Close();
            return false;
        }

        public void Close()
        {
            if (m_reader != null) m_reader.Close();
            m_reader = null;
        }

        public bool AtEnd
        {
            get { return m_reader == null || m_reader.BaseStream.Position >= m_reader.BaseStream.Length; }
        }

        /// <summary>The size of a real in this file (4 or 8 bytes).</summary>
        public int RealSize
        {
            get { return m_realSize; }
        }

        /// <summary>Starts a record: reads its leading length mark when the file has marks.</summary>
        public int BeginRecord()
        {
            return m_marked ? m_reader.ReadInt32() : -1;
        }

        /// <summary>Ends a record: reads its trailing length mark when the file has marks.</summary>
        public void EndRecord()
        {
            if (m_marked) m_reader.ReadInt32();
        }

        public int ReadInt()
        {
            return m_reader.ReadInt32();
        }

        public double ReadReal()
        {
            return m_realSize == 8 ? m_reader.ReadDouble() : m_reader.ReadSingle();
        }

        public string ReadText(int length)
        {
            byte[] bytes = m_reader.ReadBytes(length);
            if (bytes.Length < length) throw new EndOfStreamException();
            return Encoding.ASCII.GetString(bytes);
        }

        /// <summary>Ends the file when its rest cannot hold count items of the given size.</summary>
        public void Require(long count, int size)
        {
            long rest = m_reader.BaseStream.Length - m_reader.BaseStream.Position;
            if (count < 0 || count * size > rest) throw new EndOfStreamException();
        }

        public float[] ReadReals(int count)
        {
            Require(count, m_realSize);
            float[] values = new float[count];
            for (int i = 0; i < count; i++) values[i] = (float)ReadReal();
            return values;
        }

        /// <summary>Whether a text of a header is printable, as MODFLOW's labels are.</summary>
        public static bool IsLabel(string text)
        {
            foreach (char c in text)
                if (c < ' ' || c > '~') return false;
            return true;
        }
    }
}
