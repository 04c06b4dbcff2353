// Stand-in for the MODFLOW output readers (CppCode): one record of a MODFLOW cell-by-cell budget
// file. Its first part is
//   KSTP, KPER (int), TEXT (16 characters), NCOL, NROW, NLAY (int).
// A full record (NLAY > 0) goes on with NCOL*NROW*NLAY reals. A compact record (COMPACT BUDGET,
// NLAY < 0) goes on with IMETH (int), DELT, PERTIM, TOTIM (real) and then, by IMETH:
//   0, 1  NCOL*NROW*|NLAY| reals (the whole grid)
//   2     NLIST (int), then NLIST times ICELL (int), Q (real)
//   3     NCOL*NROW layer numbers (int), then NCOL*NROW reals (one value per column of cells)
//   4     NCOL*NROW reals (layer 1)
//   5     NVAL (int), NVAL-1 auxiliary names (16 characters each), NLIST (int), then NLIST times
//         ICELL (int), Q and NVAL-1 auxiliary values (real)
// ICELL = (K-1)*NROW*NCOL + (I-1)*NCOL + J; arrays run row after row, the column index fastest.
namespace CppCode
{
    internal class MfBudgetRecord
    {
        public int sp, ts, ncol, nrow, nlay;
        public string text;

        /// <summary>Reads the first part of a record; false when it makes no sense.</summary>
        public static bool ReadHeader(MfBinaryFile f, out MfBudgetRecord r)
        {
            r = new MfBudgetRecord();
            int mark = f.BeginRecord();
            r.ts = f.ReadInt();
            r.sp = f.ReadInt();
            r.text = f.ReadText(16);
            r.ncol = f.ReadInt();
            r.nrow = f.ReadInt();
            r.nlay = f.ReadInt();
            f.EndRecord();
            return (mark < 0 || mark == 36) && r.ts >= 1 && r.sp >= 1 && r.ncol >= 1 && r.nrow >= 1 &&
                r.nlay != 0 && MfBinaryFile.IsLabel(r.text);
        }

        /// <summary>Reads the rest of a record; false when its method is unknown.</summary>
        public bool ReadBody(MfBinaryFile f, out EMfCbfReaderWrapper.Values v)
        {
            v = new EMfCbfReaderWrapper.Values();
            int nCells = ncol * nrow;
            if (nlay > 0)
            {
                v.type = EMfCbfReaderWrapper.CBF_LIST_ENUM.CLE_CBF_FLOWFACE;
                f.BeginRecord();
                v.values = f.ReadReals(nCells * nlay);
                f.EndRecord();
                return true;
            }
            f.BeginRecord();
            int method = f.ReadInt();
            double delt = f.ReadReal();
            f.ReadReal();
            f.ReadReal();
            f.EndRecord();
            if (double.IsNaN(delt) || delt < 0) return false;
            switch (method)
            {
                case 0:
                case 1:
                    v.type = EMfCbfReaderWrapper.CBF_LIST_ENUM.CLE_CBF_FLOWFACE;
                    f.BeginRecord();
                    v.values = f.ReadReals(nCells * -nlay);
                    f.EndRecord();
                    return true;
                case 2:
                    v.type = EMfCbfReaderWrapper.CBF_LIST_ENUM.CLE_CBF_WELL;
                    ReadList(f, ref v, 1);
                    return true;
                case 3:
                    v.type = EMfCbfReaderWrapper.CBF_LIST_ENUM.CLE_CBF_DRAIN_ET;
                    f.Require((long)nCells, 4);
                    v.vals2di = new int[nrow, ncol];
                    f.BeginRecord();
                    for (int i = 0; i < nrow; i++)
                        for (int j = 0; j < ncol; j++) v.vals2di[i, j] = f.ReadInt();
                    f.EndRecord();
                    v.vals2d = ReadArray2d(f);
                    return true;
                case 4:
                    v.type = EMfCbfReaderWrapper.CBF_LIST_ENUM.CLE_CBF_RIV_RECH_STRM;
                    v.vals2d = ReadArray2d(f);
                    return true;
                case 5:
                    v.type = EMfCbfReaderWrapper.CBF_LIST_ENUM.CLE_CBF_GEN;
                    f.BeginRecord();
                    int nval = f.ReadInt();
                    f.EndRecord();
                    if (nval < 1) return false;
                    if (nval > 1)
                    {
                        f.BeginRecord();
                        for (int n = 1; n < nval; n++) f.ReadText(16);
                        f.EndRecord();
                    }
                    ReadList(f, ref v, nval);
                    return true;
                default:
                    return false;
            }
        }

        float[,] ReadArray2d(MfBinaryFile f)
        {
            f.Require((long)ncol * nrow, f.RealSize);
            float[,] a = new float[nrow, ncol];
            f.BeginRecord();
            for (int i = 0; i < nrow; i++)
                for (int j = 0; j < ncol; j++) a[i, j] = (float)f.ReadReal();
            f.EndRecord();
            return a;
        }

        /// <summary>NLIST, then per cell its number and nval reals of which the first is the flow.</summary>
        static void ReadList(MfBinaryFile f, ref EMfCbfReaderWrapper.Values v, int nval)
        {
            f.BeginRecord();
            v.nTimes = f.ReadInt();
            f.EndRecord();
            f.Require(v.nTimes, 4 + nval * f.RealSize);
            v.cellIds = new int[v.nTimes];
            v.flows = new float[v.nTimes];
            for (int n = 0; n < v.nTimes; n++)
            {
                f.BeginRecord();
                v.cellIds[n] = f.ReadInt();
                v.flows[n] = (float)f.ReadReal();
                for (int a = 1; a < nval; a++) f.ReadReal();
                f.EndRecord();
            }
        }

        /// <summary>Whether a file starts with budget records: the first record reads whole and
        /// the next one, if any, starts with a header.</summary>
        public static bool Probe(MfBinaryFile f)
        {
            MfBudgetRecord r;
            EMfCbfReaderWrapper.Values v;
            if (!ReadHeader(f, out r) || !r.ReadBody(f, out v)) return false;
            return f.AtEnd || ReadHeader(f, out r);
        }
    }
}
