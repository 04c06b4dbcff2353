/*
 * Loads MODFLOW output files into four tables as a geoprocessing tool: times, cell heads, cell
 * drawdowns and cell flows. Execute takes the first Head, Drawdown and CCF rows of the files
 * table, empties the four output tables, and adds any absent columns. It then reads each file
 * through the native reader wrappers, head first, then drawdown, then flows. Whenever the stress
 * period or time step changes, a reader looks for a time row holding that pair and takes its
 * TimeID; if none exists, it adds a row with the next value of the instance counter m_timeId. Each
 * cell row carries that TimeID, a 1-based cell number IJK and the value, and progress and errors
 * go to the messages object that Execute stores.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.esriSystem;

using ArcHydroGW.GPFactory;
using ArcHydroGW.Utilities;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Import
{
    /// <summary>
    /// COM registration for the tool: the Guid and ProgId identify the class to COM, and
    /// ClassInterfaceType.None exposes it only through the interfaces it implements, here
    /// IGPFunction. Changing either identifier makes it a different COM class to anything
    /// registered under the old one.
    /// </summary>
    [Guid("e20224c4-629a-42c8-a306-5aeaa2c8a679")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Import.FillOutputArraysFunction")]
    public class FillOutputArraysFunction : IGPFunction
    {
        /// <summary>
        /// Creates the geoprocessing utilities object that both Execute and Validate use to check
        /// parameter values against m_Parameters.
        /// </summary>
        public FillOutputArraysFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
        }
        #region IGPFunction Members

        public UID DialogCLSID
        {
            // Returning null gives no custom dialog class, so the tool uses the standard
            // geoprocessing dialog.
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Fill Output Arrays"; }
        }

        /// <summary>
        /// Column positions in the OutputTimes table as ITable.FindField returns them; a member is
        /// -1 when its column is absent, which the AddMissingFields methods test with &lt; 0.
        /// </summary>
        private struct FieldIndices_OutputTimes
        {
            public int timeId;
            public int spNum;
            public int tsNum;
            public int totalTime;
            public int periodTime;
            public int absoluteTime;
        }

        /// <summary>
        /// Column positions in the head table, -1 for an absent column, filled by
        /// GetFieldIndices_OutputHead.
        /// </summary>
        private struct FieldIndices_OutputHead
        {
            public int timeId;
            public int ijk;
            public int head;
        }

        /// <summary>
        /// Column positions in the drawdown table, -1 for an absent column, filled by
        /// GetFieldIndices_OutputDrawdown.
        /// </summary>
        private struct FieldIndices_OutputDrawdown
        {
            public int timeId;
            public int ijk;
            public int drawdown;
        }

        /// <summary>
        /// Column positions in the flow table; type is the FlowType column that receives the code
        /// from FlowTypeStringToCodedValueDomain.
        /// </summary>
        private struct FieldIndices_OutputFlow
        {
            public int timeId;
            public int ijk;
            public int type;
            public int flow;
        }

        /// <summary>
        /// Looks up each time column by name; the names must stay the same as those
        /// AddMissingFieldsToTable_OutputTimes creates, or a later lookup will not find the added
        /// column.
        /// </summary>
        private void GetFieldIndices_OutputTimes(ITable a_table, out FieldIndices_OutputTimes a_idxs)
        {
            a_idxs.timeId = a_table.FindField("TimeID");
            a_idxs.spNum = a_table.FindField("SPNum");
            a_idxs.tsNum = a_table.FindField("TSNum");
            a_idxs.totalTime = a_table.FindField("TotalTime");
            a_idxs.periodTime = a_table.FindField("PeriodTime");
            a_idxs.absoluteTime = a_table.FindField("AbsoluteTime");
        }

        private void GetFieldIndices_OutputHead(ITable a_table, out FieldIndices_OutputHead a_idxs)
        {
            a_idxs.timeId = a_table.FindField("TimeID");
            a_idxs.ijk = a_table.FindField("IJK");
            a_idxs.head = a_table.FindField("Head");
        }

        private void GetFieldIndices_OutputDrawdown(ITable a_table, out FieldIndices_OutputDrawdown a_idxs)
        {
            a_idxs.timeId = a_table.FindField("TimeID");
            a_idxs.ijk = a_table.FindField("IJK");
            a_idxs.drawdown = a_table.FindField("Drawdown");
        }

        private void GetFieldIndices_OutputFlow(ITable a_table, out FieldIndices_OutputFlow a_idxs)
        {
            a_idxs.timeId = a_table.FindField("TimeID");
            a_idxs.ijk = a_table.FindField("IJK");
            a_idxs.type = a_table.FindField("FlowType");
            a_idxs.flow = a_table.FindField("Flow");
        }

        /// <summary>
        /// Adds each time column whose index is negative: TimeID, SPNum and TSNum as integers,
        /// TotalTime and PeriodTime as doubles, AbsoluteTime as a date. Columns already present are
        /// left alone, so a complete table is not changed. Callers find the positions of added
        /// columns by running the GetFieldIndices method again, as the readers do after Execute has
        /// added them.
        /// </summary>
        private void AddMissingFieldsToTable_OutputTimes(ITable a_table, FieldIndices_OutputTimes a_idxs)
        {
            if (a_idxs.timeId < 0)
            {
                a_idxs.timeId = GPUtils.AddField(a_table, "TimeID", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.spNum < 0)
            {
                a_idxs.spNum = GPUtils.AddField(a_table, "SPNum", esriFieldType.esriFieldTypeInteger);
            }

            if (a_idxs.tsNum < 0)
            {
                a_idxs.tsNum = GPUtils.AddField(a_table, "TSNum", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.totalTime < 0)
            {
                a_idxs.totalTime = GPUtils.AddField(a_table, "TotalTime", esriFieldType.esriFieldTypeDouble);
            }
            if (a_idxs.periodTime < 0)
            {
                a_idxs.periodTime = GPUtils.AddField(a_table, "PeriodTime", esriFieldType.esriFieldTypeDouble);
            }
            if (a_idxs.absoluteTime < 0)
            {
                a_idxs.absoluteTime = GPUtils.AddField(a_table, "AbsoluteTime", esriFieldType.esriFieldTypeDate);
            }
        }

        /// <summary>
        /// Adds the TimeID, IJK and Head columns that the head table lacks; existing columns are
        /// untouched.
        /// </summary>
        private void AddMissingFieldsToTable_OutputHead(ITable a_table, FieldIndices_OutputHead a_idxs)
        {
            if (a_idxs.timeId < 0)
            {
                a_idxs.timeId = GPUtils.AddField(a_table, "TimeID", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.ijk < 0)
            {
                a_idxs.ijk = GPUtils.AddField(a_table, "IJK", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.head < 0)
            {
                a_idxs.head = GPUtils.AddField(a_table, "Head", esriFieldType.esriFieldTypeDouble);
            }
        }

        /// <summary>
        /// Adds the TimeID, IJK and Drawdown columns that the drawdown table lacks; existing
        /// columns are untouched.
        /// </summary>
        private void AddMissingFieldsToTable_OutputDrawdown(ITable a_table, FieldIndices_OutputDrawdown a_idxs)
        {
            if (a_idxs.timeId < 0)
            {
                a_idxs.timeId = GPUtils.AddField(a_table, "TimeID", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.ijk < 0)
            {
                a_idxs.ijk = GPUtils.AddField(a_table, "IJK", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.drawdown < 0)
            {
                a_idxs.drawdown = GPUtils.AddField(a_table, "Drawdown", esriFieldType.esriFieldTypeDouble);
            }
        }

        /// <summary>
        /// Adds the TimeID, IJK, FlowType and Flow columns that the flow table lacks; FlowType is
        /// an integer to hold the codes from FlowTypeStringToCodedValueDomain.
        /// </summary>
        private void AddMissingFieldsToTable_OutputFlow(ITable a_table, FieldIndices_OutputFlow a_idxs)
        {
            if (a_idxs.timeId < 0)
            {
                a_idxs.timeId = GPUtils.AddField(a_table, "TimeID", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.ijk < 0)
            {
                a_idxs.ijk = GPUtils.AddField(a_table, "IJK", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.type < 0)
            {
                a_idxs.type = GPUtils.AddField(a_table, "FlowType", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.flow < 0)
            {
                a_idxs.flow = GPUtils.AddField(a_table, "Flow", esriFieldType.esriFieldTypeDouble);
            }
        }

        /// <summary>
        /// Last TimeID issued by this instance; it starts at 0, so the first new time row gets 1.
        /// </summary>
        private int m_timeId;

        /// <summary>
        /// Increments first and then returns, so IDs run 1, 2, 3 and each call gives a value not
        /// yet issued by this instance.
        /// </summary>
        private int NextTimeId()
        {
            m_timeId++;
            return m_timeId;
        }

        /// <summary>
        /// Returns the first row of the times table whose SPNum and TSNum equal the given pair, or
        /// null when none matches. Example: sp 2 and ts 5 give the where clause "SPNum = 2 AND
        /// TSNum = 5". Only the cursor's first row is read.
        /// </summary>
        private IRow FindTimeRow(ITable a_table, int a_sp, int a_ts)
        {
            ICursor cursor;
            IQueryFilter queryFilter = new QueryFilterClass();
            string w = "SPNum = " + a_sp.ToString() + " AND TSNum = " + a_ts.ToString();
            queryFilter.WhereClause = w;
            cursor = a_table.Search(queryFilter, false);
            IRow row = cursor.NextRow();
            return row;
        }

        /// <summary>
        /// Builds "field = value" with the value exactly as passed, so a text value must carry its
        /// own single quotes, as Execute's "'Head'" does; returns the first matching row or null.
        /// </summary>
        private IRow FindFileRow(ITable a_table, string a_field, string a_str)
        {
            ICursor cursor;
            IQueryFilter queryFilter = new QueryFilterClass();
            string w = a_field + " = " + a_str;
            queryFilter.WhereClause = w;
            cursor = a_table.Search(queryFilter, false);
            IRow row = cursor.NextRow();
            return row;
        }

        /// <summary>
        /// A blob stored in the File field wins. It is written to a new temporary file and that
        /// path is returned (the file's own when Compress says the blob is a zip archive). The
        /// Path field is used only when there is no File field, the blob is null, or the save
        /// failed. An empty result makes the readers return false.
        /// </summary>
        private string GetFileName(IRow a_row)
        {
            string fileName = "";
            int idx = a_row.Fields.FindField("File");
            if (-1 != idx)
            { // file is in the database as a binary file...
                object obj = a_row.get_Value(idx); // get the value
                if (BlobHelper.BlobIsNull(obj) == false)
                {
                    fileName = System.IO.Path.GetTempFileName(); // create a default temporary file
                    if (BlobHelper.SaveBlobToFile(fileName, obj) == false)
                    {
                        fileName = ""; // failed
                    }
                }
            }
            idx = a_row.Fields.FindField("Compress");
            // The DBNull test comes before Convert.ToBoolean because DBNull cannot be converted; a
            // null Compress value is treated as not compressed.
            if ("" != fileName && -1 != idx && !(a_row.get_Value(idx) is DBNull) && Convert.ToBoolean(a_row.get_Value(idx)))
            { // a compressed BLOB holds a zip archive of the file (AddOutputFile): the file is taken out of it
                IZipArchive zip = new ZipArchiveClass();
                zip.OpenArchive(fileName);
                // The archive is unpacked into a folder named after the temporary file plus
                // ".files", e.g. tmp12.tmp becomes tmp12.tmp.files.
                zip.ExtractFiles(fileName + ".files");
                zip.CloseArchive();
                // The first entry of the folder listing becomes the file to read; if extraction
                // leaves the folder empty, the index throws and Execute's catch logs it.
                fileName = System.IO.Directory.GetFiles(fileName + ".files")[0];
            }
            idx = a_row.Fields.FindField("Path");
            if ("" == fileName && -1 != idx)
            { // file is stored on a sever
                object obj = a_row.get_Value(idx);
                fileName = (string)obj;
            }
            return fileName;
        }

        /// <summary>
        /// Reads a head file (a_head true) or a drawdown file into the times table and the matching
        /// cell table. Returns false for an empty name or after any exception, whose message is
        /// logged as error code 2. Execute does not check the result.
        /// </summary>
        private bool ReadHeadOrDrawdownFile(bool a_head, string a_fileName, ITable a_tblOutputTimes, ITable a_tblOutputHorD)
        {
            try
            {
                if ("" == a_fileName)
                {
                    return false;
                }

                FieldIndices_OutputTimes fldIdxsT;
                FieldIndices_OutputHead fldIdxsH = new FieldIndices_OutputHead();
                FieldIndices_OutputDrawdown fldIdxsD = new FieldIndices_OutputDrawdown();
                // Indices are looked up here rather than passed in; when called from Execute, the
                // AddMissingFields calls there have already run, so this lookup sees every column.
                GetFieldIndices_OutputTimes(a_tblOutputTimes, out fldIdxsT);
                if (a_head)
                {
                    GetFieldIndices_OutputHead(a_tblOutputHorD, out fldIdxsH);
                }
                else
                {
                    GetFieldIndices_OutputDrawdown(a_tblOutputHorD, out fldIdxsD);
                }
                // Has an effect only for columns still absent at this point; from Execute, the
                // columns were added before this call.
                AddMissingFieldsToTable_OutputTimes(a_tblOutputTimes, fldIdxsT);
                if (a_head)
                {
                    AddMissingFieldsToTable_OutputHead(a_tblOutputHorD, fldIdxsH);
                }
                else
                {
                    AddMissingFieldsToTable_OutputDrawdown(a_tblOutputHorD, fldIdxsD);
                }

                IRow row;
                // Insert(true) gives buffered insert cursors: rows are held until Flush, which is
                // why both cursors are flushed after the loop. One row buffer per table is
                // refilled and inserted for every record.
                ICursor cursorOT = a_tblOutputTimes.Insert(true);
                ICursor cursorOHD = a_tblOutputHorD.Insert(true);
                IRowBuffer rowBufferOT = a_tblOutputTimes.CreateRowBuffer();
                IRowBuffer rowBufferOHD = a_tblOutputHorD.CreateRowBuffer();

                CppCode.EMfScalarFileReaderWrapper rdr = new CppCode.EMfScalarFileReaderWrapper();
                CppCode.EMfScalarFileReaderWrapper.Header hdr = new CppCode.EMfScalarFileReaderWrapper.Header();

                rdr.OpenFile(a_fileName);
                string msg = "Reading head";
                if (!a_head)
                {
                    msg = "Reading drawdown";
                }
                float[] values = null;
                int numVals;
                int prevTs = -1;
                int prevSp = -1;
                int timeId = 0;
                // Each header describes one layer (hdr.lay) of one stress period and time step;
                // the loop ends when the reader returns no further header.
                while (rdr.ReadHeader(out hdr))
                {
                    // One record holds ncol x nrow values for a single layer; ReadValues replaces
                    // the array through its out parameter, so the loops below use values.Length.
                    numVals = hdr.ncol * hdr.nrow;
                    values = new float[numVals];
                    rdr.ReadValues(out values);
                    // Consecutive layers of the same period and step skip this block and keep
                    // timeId, so one time row serves every layer of that step. Both previous
                    // values start at -1 so that the first header counts as a new time.
                    if (prevSp != hdr.sp ||
                        prevTs != hdr.ts)
                    { // a new time
                        // A row with this pair may already come from an earlier file of the same
                        // run, since head is read before drawdown and drawdown before flows; its
                        // TimeID is then reused so the files line up in time.
                        row = FindTimeRow(a_tblOutputTimes, hdr.sp, hdr.ts);
                        if (null == row)
                        { // not found; add a row to the table
                            timeId = NextTimeId();
                            rowBufferOT.set_Value(fldIdxsT.timeId, timeId);
                            rowBufferOT.set_Value(fldIdxsT.spNum, hdr.sp);
                            rowBufferOT.set_Value(fldIdxsT.tsNum, hdr.ts);
                            rowBufferOT.set_Value(fldIdxsT.totalTime, hdr.totalTime);
                            rowBufferOT.set_Value(fldIdxsT.periodTime, hdr.periodTime);

                            cursorOT.InsertRow(rowBufferOT);
                        }
                        else
                        { // found; 
                            object obj = row.get_Value(fldIdxsT.timeId);
                            // The stored TimeID is unboxed as int, which matches the integer type
                            // the column is created with.
                            timeId = (int)obj;
                        }
                        string msg2 = msg + " stress period " + hdr.sp.ToString() + "; time step " + hdr.ts.ToString();
                        m_ExecuteMessage.AddMessage(msg2);
                        prevSp = hdr.sp;
                        prevTs = hdr.ts;
                    }
                    // Cells are numbered layer by layer from 1, and offset skips the cells of the
                    // layers above. Example: ncol 10, nrow 5 and lay 3 give an offset of 100, so
                    // the layer's first value gets IJK 101 and its last (ii 49) gets 150.
                    int offset = hdr.ncol * hdr.nrow * (hdr.lay - 1);
                    if (a_head)
                    {
                        for (int ii = 0; ii < values.Length; ++ii)
                        {
                            rowBufferOHD.set_Value(fldIdxsH.timeId, timeId);
                            rowBufferOHD.set_Value(fldIdxsH.ijk, ii + offset + 1);
                            rowBufferOHD.set_Value(fldIdxsH.head, values[ii]);
                            cursorOHD.InsertRow(rowBufferOHD);
                        }
                    }
                    else
                    {
                        for (int ii = 0; ii < values.Length; ++ii)
                        {
                            rowBufferOHD.set_Value(fldIdxsD.timeId, timeId);
                            rowBufferOHD.set_Value(fldIdxsD.ijk, ii + offset + 1);
                            rowBufferOHD.set_Value(fldIdxsD.drawdown, values[ii]);
                            cursorOHD.InsertRow(rowBufferOHD);
                        }
                    }
                }
                // Flush writes the rows still held in the insert buffers; ReleaseComObject then
                // frees the COM cursors at once instead of waiting for garbage collection.
                cursorOT.Flush();
                cursorOHD.Flush();
                Marshal.ReleaseComObject(cursorOT);
                Marshal.ReleaseComObject(cursorOHD);
            }
            catch (System.Exception e)
            {
                // Logs error code 2 with the exception text and returns false instead of throwing,
                // so Execute goes on to the next file.
                m_ExecuteMessage.AddError(2, e.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Inserts one flow row per value of a full-array record. Cells are numbered from 1 in
        /// array order, and every row gets the same TimeID and the flow-type code from the record's
        /// label. Example: a record whose array holds 24 values gives 24 rows with IJK 1 to 24.
        /// </summary>
        private void InsertCcfFlows(IRowBuffer a_rowBufferOs, ICursor a_cursorOf, FieldIndices_OutputFlow a_idxsOs, int a_timeId, string a_type, float[] a_values)
        {
            int code = FlowTypeStringToCodedValueDomain(a_type);

            for (int ii = 0; ii < a_values.Length; ++ii)
            {
                a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                a_rowBufferOs.set_Value(a_idxsOs.ijk, ii + 1);
                a_rowBufferOs.set_Value(a_idxsOs.type, code);
                a_rowBufferOs.set_Value(a_idxsOs.flow, a_values[ii]);
                a_cursorOf.InsertRow(a_rowBufferOs);
            }
        }

        /// <summary>
        /// Maps a budget label to an integer code by case-sensitive substring tests in the order
        /// written; the first match wins and an unmatched label gives 0. Example: "CONSTANT HEAD"
        /// gives 10 and "RIVER LEAKAGE" gives 6. Because "ET" is tested before the labels after it,
        /// any label containing those two letters and none of the earlier phrases maps to 7, so a
        /// new test must be placed with that in mind.
        /// </summary>
        private int FlowTypeStringToCodedValueDomain(string a_str)
        {
            int retVal = 0; // Unknown
            if (a_str.Contains("FLOW RIGHT FACE"))
            {
                retVal = 1;
            }
            else if (a_str.Contains("FLOW FRONT FACE"))
            {
                retVal = 2;
            }
            else if (a_str.Contains("FLOW LOWER FACE"))
            {
                retVal = 3;
            }
            else if (a_str.Contains("WELLS"))
            {
                retVal = 4;
            }
            else if (a_str.Contains("DRAINS"))
            {
                retVal = 5;
            }
            else if (a_str.Contains("RIVER LEAKAGE"))
            {
                retVal = 6;
            }
            else if (a_str.Contains("ET"))
            {
                retVal = 7;
            }
            else if (a_str.Contains("HEAD DEP BOUNDS"))
            {
                retVal = 8;
            }

            else if (a_str.Contains("RECHARGE"))
            {
                retVal = 9;
            }
            else if (a_str.Contains("CONSTANT HEAD"))
            {
                retVal = 10;
            }
            else if (a_str.Contains("STREAM LEAKAGE"))
            {
                retVal = 11;
            }
            else if (a_str.Contains("STORAGE"))
            {
                retVal = 12;
            }
            else if (a_str.Contains("LAKE  SEEPAGE"))
            {
                retVal = 13;
            }
            return retVal;
        }

        /// <summary>
        /// Inserts the flow rows of one compact-budget record, choosing how cells are numbered by
        /// values.type; a type not listed inserts nothing. Exceptions are logged and not rethrown,
        /// so ReadCbfFile goes on with its next header.
        /// </summary>
        private void InsertCbfFlows(IRowBuffer a_rowBufferOs, ICursor a_cursorOf, FieldIndices_OutputFlow a_idxsOs, int a_timeId, string a_type, CppCode.EMfCbfReaderWrapper.Values a_values)
        {
            try
            {
                int code = FlowTypeStringToCodedValueDomain(a_type);

                switch ((int)a_values.type)
                {
                    // These types give a full array in values.values, numbered from 1 in array
                    // order, as InsertCcfFlows does.
                    case -4281974:
                    case 0:
                    case 1:
                        for (int ii = 0; ii < a_values.values.Length; ++ii)
                        {
                            a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                            a_rowBufferOs.set_Value(a_idxsOs.ijk, ii + 1);
                            a_rowBufferOs.set_Value(a_idxsOs.type, code);
                            a_rowBufferOs.set_Value(a_idxsOs.flow, a_values.values[ii]);
                            a_cursorOf.InsertRow(a_rowBufferOs);
                        }
                        break;
                    // A list of nTimes entries: each pairs a cell number from cellIds, used as
                    // given, with its flow from flows.
                    case 2:
                        for (int ii = 0; ii < a_values.nTimes; ++ii)
                        {
                            a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                            a_rowBufferOs.set_Value(a_idxsOs.ijk, a_values.cellIds[ii]);
                            a_rowBufferOs.set_Value(a_idxsOs.type, code);
                            a_rowBufferOs.set_Value(a_idxsOs.flow, a_values.flows[ii]);
                            a_cursorOf.InsertRow(a_rowBufferOs);
                        }
                        break;
                    // A 2-D array vals2d whose matching vals2di entry selects a block of nVals
                    // cell numbers: IJK = nVals x (vals2di - 1) + position in the array + 1.
                    // Example: a 4 x 5 array (nVals 20) with vals2di[1,2] = 3 gives 40 + 1 x 5 + 2
                    // + 1 = 48.
                    case 3:
                        {
                            int nLay = a_values.vals2d.GetLength(0);
                            int nCol = a_values.vals2d.GetLength(1);
                            int nVals = nLay * nCol;
                            for (int lay = 0; lay < nLay; ++lay)
                            {
                                for (int col = 0; col < nCol; ++col)
                                {
                                    a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                                    int inc = (nVals) * (a_values.vals2di[lay, col] - 1);
                                    a_rowBufferOs.set_Value(a_idxsOs.ijk, inc + lay * nCol + col + 1);
                                    a_rowBufferOs.set_Value(a_idxsOs.type, code);
                                    a_rowBufferOs.set_Value(a_idxsOs.flow, a_values.vals2d[lay, col]);
                                    a_cursorOf.InsertRow(a_rowBufferOs);
                                }
                            }
                        }
                        break;
                    // The 2-D array is numbered from 1 in row order with no block offset, so its
                    // values land on the first GetLength(0) x GetLength(1) cell numbers. Example:
                    // for a 4 x 5 array, entry [1,2] gets IJK 8.
                    case 4:
                        {
                            int nLay = a_values.vals2d.GetLength(0);
                            int nCol = a_values.vals2d.GetLength(1);
                            for (int lay = 0; lay < nLay; ++lay)
                            {
                                for (int col = 0; col < nCol; ++col)
                                {
                                    a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                                    a_rowBufferOs.set_Value(a_idxsOs.ijk, lay * nCol + col + 1);
                                    a_rowBufferOs.set_Value(a_idxsOs.type, code);
                                    a_rowBufferOs.set_Value(a_idxsOs.flow, a_values.vals2d[lay, col]);
                                    a_cursorOf.InsertRow(a_rowBufferOs);
                                }
                            }
                        }
                        break;
                    // Handled the same way as type 2: cell numbers and flows taken in pairs from
                    // the two lists.
                    case 5:
                        for (int ii = 0; ii < a_values.nTimes; ++ii)
                        {
                            a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                            a_rowBufferOs.set_Value(a_idxsOs.ijk, a_values.cellIds[ii]);
                            a_rowBufferOs.set_Value(a_idxsOs.type, code);
                            a_rowBufferOs.set_Value(a_idxsOs.flow, a_values.flows[ii]);
                            a_cursorOf.InsertRow(a_rowBufferOs);
                        }
                        break;
                }
            }
            catch (System.Exception e)
            {
                m_ExecuteMessage.AddError(2, e.Message);
            }
        }

        /// <summary>
        /// Opens the file with the full-array reader and reads only its first header. A negative
        /// nlay there selects the compact reader (1) and any other value the full-array reader (0);
        /// -1 comes back when the file cannot be opened or has no readable header. The chosen Read
        /// method opens the file again with its own reader.
        /// </summary>
        private int DetermineCcfFileType(string fileName)
        {
            CppCode.EMfCcfReaderWrapper rdr = new CppCode.EMfCcfReaderWrapper();
            CppCode.EMfCcfReaderWrapper.Header hdr = new CppCode.EMfCcfReaderWrapper.Header();
            if (!rdr.OpenFile(fileName))
            {
                return -1;
            }
            bool yesno = rdr.ReadHeader(out hdr);
            if (!yesno)
            {
                return -1;
            }

            if (hdr.nlay < 0)
            {
                return 1;
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Dispatches on DetermineCcfFileType: 0 goes to ReadCcfFile and 1 to ReadCbfFile. For -1
        /// an exception is thrown, and the catch turns it into a logged error and a false result.
        /// </summary>
        private bool ReadCcfOrCbfFile(string a_fileName, ITable a_tblOutputTimes, ITable a_tblOutputFlow)
        {
            try
            {
                if ("" == a_fileName)
                {
                    return false;
                }
                int type = DetermineCcfFileType(a_fileName);
                switch (type)
                {
                    case 0:
                        return ReadCcfFile(a_fileName, a_tblOutputTimes, a_tblOutputFlow);
                    case 1:
                        return ReadCbfFile(a_fileName, a_tblOutputTimes, a_tblOutputFlow);
                    default:
                        throw (new System.Exception("Could not read CCF file."));
                }
            }
            catch (System.Exception e)
            {
                m_ExecuteMessage.AddError(2, e.Message);
                return false;
            }
        }

        /// <summary>
        /// Reads a full-array flow file: each header carries a label and an ncol x nrow x nlay
        /// array, which InsertCcfFlows turns into rows. Time rows are handled as in
        /// ReadHeadOrDrawdownFile, but only TimeID, SPNum and TSNum are set on new ones.
        /// </summary>
        private bool ReadCcfFile(string a_fileName, ITable a_tblOutputTimes, ITable a_tblOutputFlow)
        {
            try
            {
                if ("" == a_fileName)
                {
                    return false;
                }

                FieldIndices_OutputTimes fldIdxsT;
                FieldIndices_OutputFlow fldIdxsF;
                GetFieldIndices_OutputTimes(a_tblOutputTimes, out fldIdxsT);
                GetFieldIndices_OutputFlow(a_tblOutputFlow, out fldIdxsF);
                AddMissingFieldsToTable_OutputTimes(a_tblOutputTimes, fldIdxsT);
                AddMissingFieldsToTable_OutputFlow(a_tblOutputFlow, fldIdxsF);

                IRow row;
                ICursor cursorOT = a_tblOutputTimes.Insert(true);
                ICursor cursorOF = a_tblOutputFlow.Insert(true);
                IRowBuffer rowBufferOT = a_tblOutputTimes.CreateRowBuffer();
                IRowBuffer rowBufferOF = a_tblOutputFlow.CreateRowBuffer();

                CppCode.EMfCcfReaderWrapper rdr = new CppCode.EMfCcfReaderWrapper();
                CppCode.EMfCcfReaderWrapper.Header hdr = new CppCode.EMfCcfReaderWrapper.Header();

                rdr.OpenFile(a_fileName);
                float[] values = null;
                int numVals;
                int prevTs = -1;
                int prevSp = -1;
                int timeId = 0;
                while (rdr.ReadHeader(out hdr))
                {
                    // Unlike a head record, one flow record covers all layers, so its length
                    // includes nlay and IJK needs no layer offset.
                    numVals = hdr.ncol * hdr.nrow * hdr.nlay;
                    values = new float[numVals];
                    rdr.ReadValues(out values);
                    if (prevSp != hdr.sp ||
                        prevTs != hdr.ts)
                    { // a new time
                        row = FindTimeRow(a_tblOutputTimes, hdr.sp, hdr.ts);
                        if (null == row)
                        { // not found; add a row to the table
                            timeId = NextTimeId();
                            rowBufferOT.set_Value(fldIdxsT.timeId, timeId);
                            rowBufferOT.set_Value(fldIdxsT.spNum, hdr.sp);
                            rowBufferOT.set_Value(fldIdxsT.tsNum, hdr.ts);
                            cursorOT.InsertRow(rowBufferOT);
                        }
                        else
                        { // found; 
                            object obj = row.get_Value(fldIdxsT.timeId);
                            timeId = (int)obj;
                        }
                        string msg = "Reading CCF stress period " + hdr.sp.ToString() + "; time step " + hdr.ts.ToString();
                        m_ExecuteMessage.AddMessage(msg);
                        prevSp = hdr.sp;
                        prevTs = hdr.ts;
                    }
                    // Trim removes the padding around the label before the substring tests in
                    // FlowTypeStringToCodedValueDomain.
                    string type = hdr.str.Trim();
                    InsertCcfFlows(rowBufferOF, cursorOF, fldIdxsF, timeId, type, values);
                }
                cursorOT.Flush();
                cursorOF.Flush();
                Marshal.ReleaseComObject(cursorOT);
                Marshal.ReleaseComObject(cursorOF);
            }
            catch (System.Exception e)
            {
                m_ExecuteMessage.AddError(2, e.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Reads a compact budget file with the same time handling as ReadCcfFile. Its values come
        /// as a Values structure whose type field decides the cell numbering in InsertCbfFlows.
        /// </summary>
        private bool ReadCbfFile(string a_fileName, ITable a_tblOutputTimes, ITable a_tblOutputFlow)
        {
            try
            {
                if ("" == a_fileName)
                {
                    return false;
                }

                FieldIndices_OutputTimes fldIdxsT;
                FieldIndices_OutputFlow fldIdxsF;
                GetFieldIndices_OutputTimes(a_tblOutputTimes, out fldIdxsT);
                GetFieldIndices_OutputFlow(a_tblOutputFlow, out fldIdxsF);
                AddMissingFieldsToTable_OutputTimes(a_tblOutputTimes, fldIdxsT);
                AddMissingFieldsToTable_OutputFlow(a_tblOutputFlow, fldIdxsF);

                IRow row;
                ICursor cursorOT = a_tblOutputTimes.Insert(true);
                ICursor cursorOF = a_tblOutputFlow.Insert(true);
                IRowBuffer rowBufferOT = a_tblOutputTimes.CreateRowBuffer();
                IRowBuffer rowBufferOF = a_tblOutputFlow.CreateRowBuffer();

                CppCode.EMfCbfReaderWrapper rdr = new CppCode.EMfCbfReaderWrapper();
                CppCode.EMfCbfReaderWrapper.Header hdr = new CppCode.EMfCbfReaderWrapper.Header();
                CppCode.EMfCbfReaderWrapper.Values values = new CppCode.EMfCbfReaderWrapper.Values();

                rdr.OpenFile(a_fileName);
                int prevTs = -1;
                int prevSp = -1;
                int timeId = 0;
                while (rdr.ReadHeader(out hdr))
                {
                    if (prevSp != hdr.sp ||
                       prevTs != hdr.ts)
                    { // a new time
                        row = FindTimeRow(a_tblOutputTimes, hdr.sp, hdr.ts);
                        if (null == row)
                        { // not found; add a row to the table
                            timeId = NextTimeId();
                            rowBufferOT.set_Value(fldIdxsT.timeId, timeId);
                            rowBufferOT.set_Value(fldIdxsT.spNum, hdr.sp);
                            rowBufferOT.set_Value(fldIdxsT.tsNum, hdr.ts);
                            cursorOT.InsertRow(rowBufferOT);
                        }
                        else
                        { // found; 
                            object obj = row.get_Value(fldIdxsT.timeId);
                            timeId = (int)obj;
                        }
                        string msg = "Reading CCF stress period " + hdr.sp.ToString() + "; time step " + hdr.ts.ToString();
                        m_ExecuteMessage.AddMessage(msg);
                        prevSp = hdr.sp;
                        prevTs = hdr.ts;
                    }
                    // Values are read after the time block here, while the full-array reader reads
                    // them before it; either order keeps header and values paired, because the
                    // time block reads only the table and not the file.
                    rdr.ReadValues(out values);
                    string type = hdr.str.Trim();
                    InsertCbfFlows(rowBufferOF, cursorOF, fldIdxsF, timeId, type, values);
                }
                cursorOT.Flush();
                cursorOF.Flush();
                Marshal.ReleaseComObject(cursorOT);
                Marshal.ReleaseComObject(cursorOF);
            }
            catch (System.Exception e)
            {
                m_ExecuteMessage.AddError(2, e.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Validates the parameters, looks up the file rows, resets the output tables and imports
        /// the head, drawdown and flow files in that order. Any exception, including the one raised
        /// when none of the three file types is listed, is logged as error code 2 and not passed to
        /// the caller.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                // Kept in a field so the private readers, which take no messages parameter, can
                // log progress and errors.
                m_ExecuteMessage = message;
                // Uses m_Parameters, which only Validate fills, so Validate must have run on this
                // instance before Execute.
                IGPMessages messages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                IGPMessage aMessage = (IGPMessage)messages;

                if (aMessage.IsError()) // basic sanity checks
                {
                    return;
                }

                // Fill the output tables table
                ITable tblFiles = GPUtils.GetParamTable(paramvalues, 0);
                // Indices 0 to 4 follow the order of the five input tables in ParameterInfo; the
                // derived outputs at 5 to 8 are not read here.
                ITable tblOutputTimes = GPUtils.GetParamTable(paramvalues, 1);
                ITable tblOutputHead = GPUtils.GetParamTable(paramvalues, 2);
                ITable tblOutputDrawdown = GPUtils.GetParamTable(paramvalues, 3);
                ITable tblOutputFlow = GPUtils.GetParamTable(paramvalues, 4);

                IRow fRow;
                // Only the first row of each FileType is used, and further rows of the same type
                // are ignored; the single quotes make the value a SQL string literal.
                fRow = FindFileRow(tblFiles, "FileType", "'Head'");
                IRow drAwdownRow;
                drAwdownRow = FindFileRow(tblFiles, "FileType", "'Drawdown'");
                IRow cCrow;
                cCrow = FindFileRow(tblFiles, "FileType", "'CCF'");

                // When none of the three is found, the exception is raised before anything is
                // cleared, so the output tables keep their earlier rows.
                if (null == fRow && null == drAwdownRow && null == cCrow)
                {
                    throw new System.Exception("Could not find a FileType of Head, Drawdown, or CCF. Nothing to import.");
                }

                // All four tables are emptied, even one whose file type is absent, so no rows of
                // an earlier run remain. m_timeId is not reset here, so new TimeIDs continue from
                // the last one this instance issued.
                GPUtils.ClearTable(tblOutputTimes);
                GPUtils.ClearTable(tblOutputHead);
                GPUtils.ClearTable(tblOutputDrawdown);
                GPUtils.ClearTable(tblOutputFlow);

                FieldIndices_OutputTimes fldIdxsT = new FieldIndices_OutputTimes();
                FieldIndices_OutputHead fldIdxsH = new FieldIndices_OutputHead();
                FieldIndices_OutputDrawdown fldIdxsD = new FieldIndices_OutputDrawdown();
                FieldIndices_OutputFlow fldIdxsF = new FieldIndices_OutputFlow();

                // Columns are added up front for each file type present, so each reader's own
                // lookup finds every column it writes.
                GetFieldIndices_OutputTimes(tblOutputTimes, out fldIdxsT);
                if (null != fRow)
                {
                    GetFieldIndices_OutputHead(tblOutputHead, out fldIdxsH);
                }
                if (null != drAwdownRow)
                {
                    GetFieldIndices_OutputDrawdown(tblOutputDrawdown, out fldIdxsD);
                }
                if (null != cCrow)
                {
                    GetFieldIndices_OutputFlow(tblOutputFlow, out fldIdxsF);
                }
                AddMissingFieldsToTable_OutputTimes(tblOutputTimes, fldIdxsT);
                if (null != fRow)
                {
                    AddMissingFieldsToTable_OutputHead(tblOutputHead, fldIdxsH);
                }
                if (null != drAwdownRow)
                {
                    AddMissingFieldsToTable_OutputDrawdown(tblOutputDrawdown, fldIdxsD);
                }
                if (null != cCrow)
                {
                    AddMissingFieldsToTable_OutputFlow(tblOutputFlow, fldIdxsF);
                }

                // Order matters: the head file creates the time rows, and the drawdown and flow
                // files then find them by period and step and reuse their TimeIDs. The readers'
                // false results are not checked, so a failed file does not stop the others.
                if (null != fRow)
                {
                    ReadHeadOrDrawdownFile(true, GetFileName(fRow), tblOutputTimes, tblOutputHead);
                }
                if (null != drAwdownRow)
                {
                    ReadHeadOrDrawdownFile(false, GetFileName(drAwdownRow), tblOutputTimes, tblOutputDrawdown);
                }
                if (null != cCrow)
                {
                    ReadCcfOrCbfFile(GetFileName(cCrow), tblOutputTimes, tblOutputFlow);
                }
            }
            catch (System.Exception e)
            {
                m_ExecuteMessage.AddError(2, e.Message);
                message = m_ExecuteMessage;
            }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // The name comes from the toolbox's function factory using m_ToolName, so the tool
                // name must be one that the factory knows.
                IGPFunctionFactory functionFactory = new AHFunctionFactory();
                return (IName)functionFactory.GetFunctionName(m_ToolName);
            }
        }

        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        public int HelpContext
        {
            get { return m_HelpContextID; }
        }

        public string HelpFile
        {
            get { return m_szHelpFile; }
        }

        public bool IsLicensed()
        {
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return m_ToolName; }
        }

        /// <summary>
        /// Nine parameters: five required input tables at 0 to 4 (files, times, head, drawdown,
        /// flow) and four derived outputs at 5 to 8. Each output is derived from the input whose
        /// name it passes, e.g. out_time_table from in_time_table. This order fixes the indices
        /// Execute and Validate use, and each get builds a new array.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();
                IGPParameterEdit paramTableEdit = null;

                GPUtils.AddParameterTable(paramTableEdit, parameters, "Input MODFLOW OutputFiles Table", "in_files_table", "", "Output Tables", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                GPUtils.AddParameterTable(paramTableEdit, parameters, "Input MODFLOW OutputTime Table", "in_time_table", "", "Output Tables", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                GPUtils.AddParameterTable(paramTableEdit, parameters, "Input MODFLOW OutputHead Table", "in_head_table", "", "Output Tables", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                GPUtils.AddParameterTable(paramTableEdit, parameters, "Input MODFLOW OutputDrawdown Table", "in_drawdown_table", "", "Output Tables", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                GPUtils.AddParameterTable(paramTableEdit, parameters, "Input MODFLOW OutputFlow Table", "in_flow_table", "", "Output Tables", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);

                GPUtils.AddParameterTable(paramTableEdit, parameters, "Output OutputTime Table", "out_time_table", "in_time_table", "", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived);
                GPUtils.AddParameterTable(paramTableEdit, parameters, "Output OutputHead Table", "out_head_table", "in_head_table", "", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived);
                GPUtils.AddParameterTable(paramTableEdit, parameters, "Output OutputDrawdown Table", "out_drawdown_table", "in_drawdown_table", "", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived);
                GPUtils.AddParameterTable(paramTableEdit, parameters, "Output OutputFlow Table", "out_flow_table", "in_flow_table", "", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived);

                return parameters;
            }
        }

        /// <summary>
        /// Fills m_Parameters from ParameterInfo on the first call and runs the standard checks,
        /// returning at once if they report an error. Otherwise it checks each input table from
        /// index 1 on against its derived output four places later.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            if (m_Parameters == null)
            {
                m_Parameters = this.ParameterInfo;
            }

            IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            IGPMessage msg = (IGPMessage)validateMsgs;

            if (msg.IsError())
            {
                return validateMsgs;
            }

            ImportMfOutputUtils utils = new ImportMfOutputUtils();
            // pidx and vidx step together: (1,5) times, (2,6) head, (3,7) drawdown and (4,8) flow,
            // matching the input and output positions in ParameterInfo.
            int pidx = 1;
            int vidx = 1 + 4;
            utils.ValidateOutputTimeTable(paramvalues, pidx++, vidx++);
            utils.ValidateOutputHeadTable(paramvalues, pidx++, vidx++);
            utils.ValidateOutputDrawdownTable(paramvalues, pidx++, vidx++);
            utils.ValidateOutputFlowTable(paramvalues, pidx++, vidx++);

            return validateMsgs;
        }

        /// <summary>
        /// Parameter definitions, null until Validate first runs; Execute passes them to
        /// InternalValidate.
        /// </summary>
        private ESRI.ArcGIS.esriSystem.IArray m_Parameters;
        private IGPUtilities m_GPUtilities;

        /// <summary>
        /// The tool name is used by Name and FullName; the metadata file, help context and help
        /// file below are returned unchanged by their properties.
        /// </summary>
        private string m_ToolName = "FillOutputArrays";
        private string m_metadatafile = "FillOutputArrays.xml";
        private int m_HelpContextID = 7330008;
        private string m_szHelpFile = "ArcHydroGW.chm";

        /// <summary>
        /// Messages object of the current Execute call, which every reader uses to log; null until
        /// Execute has run.
        /// </summary>
        private IGPMessages m_ExecuteMessage;
    }
    #endregion
}
