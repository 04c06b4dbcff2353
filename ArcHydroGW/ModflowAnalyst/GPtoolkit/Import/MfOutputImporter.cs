/*
 * Imports model output files into geodatabase tables: one shared times table plus separate head,
 * drawdown and flow tables. Run checks that file names and file types pair up, then clears the
 * times table. For each file it adds any missing columns and hands the file to a reader chosen by
 * its type. Each reader walks the file header by header through a native reader wrapper and looks
 * up or inserts the times row for the header's stress period and time step. It then writes one row
 * per value, keyed by that TimeID and a 1-based cell number (IJK). The TimeID counter and the
 * message sink are instance state shared by every reader during a Run.
 */
using System;
using System.Windows.Forms;
using DevAge.Drawing;

using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.ADF;

using CppCode;

using ArcHydroGW.Utilities;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Import
{
    class MfOutputImporter
    {
        /// <summary>
        /// Column positions in the times table as returned by FindField, where -1 marks a column
        /// the table lacks.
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
        /// Column positions in the head table. TimeID links each row back to the times table, and
        /// IJK holds the 1-based cell number.
        /// </summary>
        private struct FieldIndices_OutputHead
        {
            public int timeId;
            public int ijk;
            public int head;
        }

        private struct FieldIndices_OutputDrawdown
        {
            public int timeId;
            public int ijk;
            public int drawdown;
        }

        /// <summary>
        /// FlowType holds the integer code produced by FlowTypeStringToCodedValueDomain, and Flow
        /// holds the value read from the file.
        /// </summary>
        private struct FieldIndices_OutputFlow
        {
            public int timeId;
            public int ijk;
            public int type;
            public int flow;
        }

        /// <summary>
        /// Keys matched by the switch in Run. The head and drawdown keys also serve as the value
        /// column names in their tables.
        /// </summary>
        public const string OFT_HEAD = "Head";
        public const string OFT_DRAWDOWN = "Drawdown";
        public const string OFT_CCF = "CCF";


        /// <summary>
        /// Last TimeID handed out by NextTimeId. It starts at 0, so the first id issued is 1, and
        /// Run does not reset it.
        /// </summary>
        int m_timeId;

        /// <summary>
        /// Assigned by Run and used by every reader for progress and error messages, so the readers
        /// depend on Run having set it first.
        /// </summary>
        IGPMessages m_ExecuteMessage;

        /// <summary>
        /// Returns true once every file has been dispatched. A reader that fails logs its error
        /// through a_message and returns false, and the loop moves on to the next file. Throws on
        /// empty or unequal arrays or on an unknown type.
        /// </summary>
        public bool Run(
            string[] a_fileNames,
            string[] a_fileTypes,
            ITable a_tblOutputTimes,
            ITable a_tblOutputHead,
            ITable a_tblOutputDrawdown,
            ITable a_tblOutputFlow,
            IGPMessages a_message)
        {
            try
            {
                m_ExecuteMessage = a_message;
                // a_fileTypes[i] describes a_fileNames[i], so both arrays must be non-empty and of
                // the same length.
                if (a_fileNames.Length <= 0 || a_fileTypes.Length <= 0 ||
                    a_fileNames.Length != a_fileTypes.Length)
                {
                    throw new Exception("ImportMfOutput::Run being called incorrectly.");
                }

                // Cleared once, before any file is read. Head, drawdown and flow files in the same
                // call therefore reuse one TimeID for the same stress period and time step.
                GPUtils.ClearTable(a_tblOutputTimes);
                FieldIndices_OutputTimes fi_times = new FieldIndices_OutputTimes();
                GetFieldIndices_OutputTimes(a_tblOutputTimes, out fi_times);
                AddMissingFieldsToTable_OutputTimes(a_tblOutputTimes, fi_times);

                for (int i = 0; i < a_fileNames.Length; i++)
                {
                    switch (a_fileTypes[i])
                    {
                        case OFT_HEAD:
                            // Cleared each time a head file is met, so a second head file in the
                            // same call replaces the rows of the first.
                            GPUtils.ClearTable(a_tblOutputHead);
                            FieldIndices_OutputHead fi_head = new FieldIndices_OutputHead();
                            GetFieldIndices_OutputHead(a_tblOutputHead, out fi_head);
                            AddMissingFieldsToTable_OutputHead(a_tblOutputHead, fi_head);
                            ReadHeadOrDrawdownFile(true, a_fileNames[i],
                                a_tblOutputTimes, a_tblOutputHead);
                            break;
                        case OFT_DRAWDOWN:
                            GPUtils.ClearTable(a_tblOutputDrawdown);
                            FieldIndices_OutputDrawdown fi_dd = new FieldIndices_OutputDrawdown();
                            GetFieldIndices_OutputDrawdown(a_tblOutputDrawdown, out fi_dd);
                            AddMissingFieldsToTable_OutputDrawdown(a_tblOutputDrawdown, fi_dd);
                            ReadHeadOrDrawdownFile(false, a_fileNames[i],
                                a_tblOutputTimes, a_tblOutputDrawdown);
                            break;
                        case OFT_CCF:
                            // The flow table is not cleared here: each budget file (one per unit)
                            // adds its flows to those of the files before it.
                            FieldIndices_OutputFlow fi_flow = new FieldIndices_OutputFlow();
                            GetFieldIndices_OutputFlow(a_tblOutputFlow, out fi_flow);
                            AddMissingFieldsToTable_OutputFlow(a_tblOutputFlow, fi_flow);
                            ReadCcfOrCbfFile(a_fileNames[i], a_tblOutputTimes, a_tblOutputFlow);
                            break;
                        // The exception leaves Run through the catch below, and no further files
                        // are read.
                        default:
                            string s = "Unrecognized file type " + a_fileTypes[i] + "\n";
                            throw new Exception(s);
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }

            return true;
        }

        /// <summary>
        /// FindField returns -1 for a column that does not exist, which is the value the
        /// AddMissingFields methods test for.
        /// </summary>
        private void GetFieldIndices_OutputTimes(
            ITable a_table, out FieldIndices_OutputTimes a_idxs)
        {
            a_idxs.timeId = a_table.FindField("TimeID");
            a_idxs.spNum = a_table.FindField("SPNum");
            a_idxs.tsNum = a_table.FindField("TSNum");
            a_idxs.totalTime = a_table.FindField("TotalTime");
            a_idxs.periodTime = a_table.FindField("PeriodTime");
            a_idxs.absoluteTime = a_table.FindField("AbsoluteTime");
        }

        private void GetFieldIndices_OutputHead(
            ITable a_table, out FieldIndices_OutputHead a_idxs)
        {
            a_idxs.timeId = a_table.FindField("TimeID");
            a_idxs.ijk = a_table.FindField("IJK");
            a_idxs.head = a_table.FindField(OFT_HEAD);
        }

        private void GetFieldIndices_OutputDrawdown(
            ITable a_table, out FieldIndices_OutputDrawdown a_idxs)
        {
            a_idxs.timeId = a_table.FindField("TimeID");
            a_idxs.ijk = a_table.FindField("IJK");
            a_idxs.drawdown = a_table.FindField(OFT_DRAWDOWN);
        }

        private void GetFieldIndices_OutputFlow(
            ITable a_table, out FieldIndices_OutputFlow a_idxs)
        {
            a_idxs.timeId = a_table.FindField("TimeID");
            a_idxs.ijk = a_table.FindField("IJK");
            a_idxs.type = a_table.FindField("FlowType");
            a_idxs.flow = a_table.FindField("Flow");
        }

        /// <summary>
        /// Adds every column whose index is negative, with the field type shown here. Columns that
        /// are already present are left unchanged. TimeID, SPNum and TSNum are integers, the two
        /// times are doubles, and AbsoluteTime is a date.
        /// </summary>
        private void AddMissingFieldsToTable_OutputTimes(
            ITable a_table, FieldIndices_OutputTimes a_idxs)
        {
            if (a_idxs.timeId < 0)
            {
                a_idxs.timeId = GPUtils.AddField(
                    a_table, "TimeID", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.spNum < 0)
            {
                a_idxs.spNum = GPUtils.AddField(
                    a_table, "SPNum", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.tsNum < 0)
            {
                a_idxs.tsNum = GPUtils.AddField(
                    a_table, "TSNum", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.totalTime < 0)
            {
                a_idxs.totalTime = GPUtils.AddField(
                    a_table, "TotalTime", esriFieldType.esriFieldTypeDouble);
            }
            if (a_idxs.periodTime < 0)
            {
                a_idxs.periodTime = GPUtils.AddField(
                    a_table, "PeriodTime", esriFieldType.esriFieldTypeDouble);
            }
            if (a_idxs.absoluteTime < 0)
            {
                a_idxs.absoluteTime = GPUtils.AddField(
                    a_table, "AbsoluteTime", esriFieldType.esriFieldTypeDate);
            }
        }

        /// <summary>
        /// Same rule for the head table: TimeID and IJK are integer columns, and the value column
        /// named by OFT_HEAD is a double.
        /// </summary>
        private void AddMissingFieldsToTable_OutputHead(
            ITable a_table, FieldIndices_OutputHead a_idxs)
        {
            if (a_idxs.timeId < 0)
            {
                a_idxs.timeId = GPUtils.AddField(
                    a_table, "TimeID", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.ijk < 0)
            {
                a_idxs.ijk = GPUtils.AddField(
                    a_table, "IJK", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.head < 0)
            {
                a_idxs.head = GPUtils.AddField(
                    a_table, OFT_HEAD, esriFieldType.esriFieldTypeDouble);
            }
        }

        private void AddMissingFieldsToTable_OutputDrawdown(
            ITable a_table, FieldIndices_OutputDrawdown a_idxs)
        {
            if (a_idxs.timeId < 0)
            {
                a_idxs.timeId = GPUtils.AddField(
                    a_table, "TimeID", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.ijk < 0)
            {
                a_idxs.ijk = GPUtils.AddField(
                    a_table, "IJK", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.drawdown < 0)
            {
                a_idxs.drawdown = GPUtils.AddField(
                    a_table, OFT_DRAWDOWN, esriFieldType.esriFieldTypeDouble);
            }
        }

        /// <summary>
        /// Same rule for the flow table: FlowType is an integer code and Flow is a double.
        /// </summary>
        private void AddMissingFieldsToTable_OutputFlow(
            ITable a_table, FieldIndices_OutputFlow a_idxs)
        {
            if (a_idxs.timeId < 0)
            {
                a_idxs.timeId = GPUtils.AddField(
                    a_table, "TimeID", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.ijk < 0)
            {
                a_idxs.ijk = GPUtils.AddField(
                    a_table, "IJK", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.type < 0)
            {
                a_idxs.type = GPUtils.AddField(
                    a_table, "FlowType", esriFieldType.esriFieldTypeInteger);
            }
            if (a_idxs.flow < 0)
            {
                a_idxs.flow = GPUtils.AddField(
                    a_table, "Flow", esriFieldType.esriFieldTypeDouble);
            }
        }

        /// <summary>
        /// Increments before returning, so successive calls give 1, 2, 3 and so on for the life of
        /// the instance.
        /// </summary>
        private int NextTimeId()
        {
            m_timeId++;
            return m_timeId;
        }

        /// <summary>
        /// Finds the times row for a stress period and time step. For example, sp 3 and ts 1 give
        /// the where clause "SPNum = 3 AND TSNum = 1". It returns the first match, or null when
        /// NextRow finds none. The non-recycling cursor means the returned row stays valid after
        /// the method returns.
        /// </summary>
        private IRow FindTimeRow(
            ITable a_table, int a_sp, int a_ts)
        {
            ICursor cursor;

            //query filter
            IQueryFilter queryFilter = new QueryFilterClass();
            string whereClause = "SPNum = " + a_sp.ToString() +
                " AND TSNum = " + a_ts.ToString();
            queryFilter.WhereClause = whereClause;
            cursor = a_table.Search(queryFilter, false);

            IRow row = cursor.NextRow();

            return row;
        }


        /// <summary>
        /// Reads a layered scalar file one header and one layer grid at a time and writes one row
        /// per cell into the head or drawdown table, with a_head choosing which columns. Returns
        /// false for an empty name, or after logging any error.
        /// </summary>
        private bool ReadHeadOrDrawdownFile(
            bool a_head,
            string a_fileName,
            ITable a_tblOutputTimes,
            ITable a_tblOutputHorD)
        {
            try
            {
                // An empty name returns false without logging anything.
                if ("" == a_fileName)
                {
                    return false;
                }

                FieldIndices_OutputTimes fi_times;
                FieldIndices_OutputHead fi_head = new FieldIndices_OutputHead();
                FieldIndices_OutputDrawdown fi_drawdown = new FieldIndices_OutputDrawdown();

                // The indices are looked up again here, after Run has added any missing columns,
                // so they point at columns that exist.
                GetFieldIndices_OutputTimes(a_tblOutputTimes, out fi_times);

                if (a_head)
                {
                    GetFieldIndices_OutputHead(a_tblOutputHorD, out fi_head);
                }
                else 
                {
                    GetFieldIndices_OutputDrawdown(a_tblOutputHorD, out fi_drawdown);
                }
                AddMissingFieldsToTable_OutputTimes(a_tblOutputTimes, fi_times);
                if (a_head)
                {
                    AddMissingFieldsToTable_OutputHead(a_tblOutputHorD, fi_head);
                }
                else
                {
                    AddMissingFieldsToTable_OutputDrawdown(a_tblOutputHorD, fi_drawdown);
                }

                IRow timeRow;
                // With buffering on (true), inserted rows are collected and then written out. The
                // Flush calls at the end push out whatever is still pending.
                ICursor timeCursor = a_tblOutputTimes.Insert(true);
                ICursor hOrDCursor = a_tblOutputHorD.Insert(true);
                // One row buffer per table is reused for every insert. Each of its fields is
                // overwritten before every InsertRow.
                IRowBuffer timeBuffer = a_tblOutputTimes.CreateRowBuffer();
                IRowBuffer hOrDBuffer = a_tblOutputHorD.CreateRowBuffer();

                EMfScalarFileReaderWrapper fileReader = new EMfScalarFileReaderWrapper();

                EMfScalarFileReaderWrapper.Header fileHeader =
                    new EMfScalarFileReaderWrapper.Header();

                if (false == fileReader.OpenFile(a_fileName))
                {
                    string s = "Could not open file " + a_fileName;
                    throw new Exception(s);
                }

                string heOrDr = "Reading head";
                if (!a_head)
                {
                    heOrDr = "Reading drawdown";
                }

                float[] values = null;
                int nLoc;
                //initialize to invalid values
                int ts = -1;
                int sp = -1;
                int timeId = 0;

                while (true == fileReader.ReadHeader(out fileHeader))
                {
                    // Each header describes one layer of nrow*ncol values, and those values are
                    // read right after it.
                    nLoc = fileHeader.ncol * fileHeader.nrow;
                    values = new float[nLoc];
                    fileReader.ReadValues(out values);

                    // The times lookup runs only when the period or step differs from the previous
                    // header, so all layers of one step reuse the same timeId.
                    if (sp != fileHeader.sp || ts != fileHeader.ts)
                    {
                        timeRow = FindTimeRow(a_tblOutputTimes, fileHeader.sp, fileHeader.ts);

                        //insert if not found
                        if (null == timeRow)
                        {
                            // A new times row from a head or drawdown file also records the total
                            // time and period time given in the header.
                            timeId = NextTimeId();

                            timeBuffer.set_Value(fi_times.timeId, timeId);
                            timeBuffer.set_Value(fi_times.spNum, fileHeader.sp);
                            timeBuffer.set_Value(fi_times.tsNum, fileHeader.ts);
                            timeBuffer.set_Value(fi_times.totalTime, fileHeader.totalTime);
                            timeBuffer.set_Value(fi_times.periodTime, fileHeader.periodTime);

                            timeCursor.InsertRow(timeBuffer);
                        }
                        else 
                        {
                            // An existing row, for example one written by an earlier file in this
                            // Run, supplies its TimeID. This lets rows from different files for
                            // the same step share that TimeID.
                            object timeIdObj = timeRow.get_Value(fi_times.timeId);
                            timeId = (int)timeIdObj;
                        }
                        string str = heOrDr + 
                            " stress period " + fileHeader.sp + "; time step " + fileHeader.ts;
                        m_ExecuteMessage.AddMessage(str);

                        sp = fileHeader.sp;
                        ts = fileHeader.ts;
                    }

                    // IJK numbers cells from 1, layer after layer. With nrow 5, ncol 10 and layer
                    // 3 the offset is 100, so that layer's values get IJK 101 through 150.
                    int offset = fileHeader.ncol * fileHeader.nrow * (fileHeader.lay - 1);
                    if (a_head)
                    {
                        for (int i = 0; i < values.Length; i++)
                        {
                            hOrDBuffer.set_Value(fi_head.timeId, timeId);
                            hOrDBuffer.set_Value(fi_head.ijk, i + offset + 1);
                            hOrDBuffer.set_Value(fi_head.head, values[i]);

                            hOrDCursor.InsertRow(hOrDBuffer);
                        }
                    }
                    else
                    {
                        for (int i = 0; i < values.Length; i++)
                        {
                            hOrDBuffer.set_Value(fi_drawdown.timeId, timeId);
                            hOrDBuffer.set_Value(fi_drawdown.ijk, i + offset + 1);
                            hOrDBuffer.set_Value(fi_drawdown.drawdown, values[i]);

                            hOrDCursor.InsertRow(hOrDBuffer);
                        }
                    }
                }

                // Flush writes any rows still buffered, and then the COM cursors are released.
                timeCursor.Flush();
                hOrDCursor.Flush();
                Marshal.ReleaseComObject(timeCursor);
                Marshal.ReleaseComObject(hOrDCursor);
            }
            catch (Exception e)
            {
                m_ExecuteMessage.AddError(2, e.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Writes one flow row per value. IJK is j+1 across the whole array, which covers every
        /// layer in turn, and every row carries the same type code from the record's label.
        /// </summary>
        void InsertCcfFlows(
            IRowBuffer a_rowBufferOs,
            ICursor a_cursorOf,
            FieldIndices_OutputFlow a_idxsOs,
            int a_timeId,
            string a_type,
            float[] a_values)
        {
            int type = FlowTypeStringToCodedValueDomain(a_type);

            for (int j = 0; j < a_values.Length; j++)
            {
                a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                a_rowBufferOs.set_Value(a_idxsOs.ijk, j + 1);
                a_rowBufferOs.set_Value(a_idxsOs.type, type);
                a_rowBufferOs.set_Value(a_idxsOs.flow, a_values[j]);

                a_cursorOf.InsertRow(a_rowBufferOs);
            }
        }

        /// <summary>
        /// Maps a budget label to an integer code by testing substrings in the order shown, and the
        /// first match wins. A label containing both WELLS and ET gets 4, and a label that matches
        /// none of the tests gets 0.
        /// </summary>
        int FlowTypeStringToCodedValueDomain(string a_str)
        {
            int type = 0;

            if (a_str.Contains("FLOW RIGHT FACE"))
            {
                type = 1;
            }
            else if (a_str.Contains("FLOW FRONT FACE")) 
            {
                type = 2;
            }
            else if (a_str.Contains("FLOW LOWER FACE"))
            {
                type = 3;
            }
            else if (a_str.Contains("WELLS"))
            {
                type = 4;
            }
            else if (a_str.Contains("DRAINS"))
            {
                type = 5;
            }
            else if (a_str.Contains("RIVER LEAKAGE"))
            {
                type = 6;
            }
            else if (a_str.Contains("ET"))
            {
                type = 7;
            }
            else if (a_str.Contains("HEAD DEP BOUNDS"))
            {
                type = 8;
            }
            else if (a_str.Contains("RECHARGE"))
            {
                type = 9;
            }
            else if (a_str.Contains("CONSTANT HEAD"))
            {
                type = 10;
            }
            else if (a_str.Contains("STREAM LEAKAGE"))
            {
                type = 11;
            }
            else if (a_str.Contains("STORAGE"))
            {
                type = 12;
            }
            else if (a_str.Contains("LAKE  SEEPAGE"))
            {
                type = 13;
            }

            return type;
        }

        /// <summary>
        /// Writes the rows for one compact-budget record, laid out according to a_values.type. A
        /// type not listed in the switch writes nothing. Errors are logged and swallowed, so
        /// ReadCbfFile carries on with the next record.
        /// </summary>
        void InsertCbfFlows(
            IRowBuffer a_rowBufferOs,
            ICursor a_cursorOf,
            FieldIndices_OutputFlow a_idxsOs,
            int a_timeId,
            string a_type,
            EMfCbfReaderWrapper.Values a_values)
        {
            try
            {
                int type = FlowTypeStringToCodedValueDomain(a_type);

                switch ((EMfCbfReaderWrapper.CBF_LIST_ENUM)a_values.type)
                {
                    case EMfCbfReaderWrapper.CBF_LIST_ENUM.CLE_CBF_FLOWFACE:
                    {
                        // Full-grid record: one value per cell, numbered sequentially from 1 in
                        // the same way as InsertCcfFlows.
                        for (int j = 0; j < a_values.values.Length; j++)
                        {
                            a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                            a_rowBufferOs.set_Value(a_idxsOs.ijk, j + 1);
                            a_rowBufferOs.set_Value(a_idxsOs.type, type);
                            a_rowBufferOs.set_Value(a_idxsOs.flow, a_values.values[j]);

                            a_cursorOf.InsertRow(a_rowBufferOs);
                        }
                    }
                    break;
                    case EMfCbfReaderWrapper.CBF_LIST_ENUM.CLE_CBF_WELL:
                    {
                        // List record: nTimes entries, each pairing an explicit cell id with its
                        // flow. The cell id is written to IJK unchanged.
                        for (int j = 0; j < a_values.nTimes; j++)
                        {
                            a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                            a_rowBufferOs.set_Value(a_idxsOs.ijk, a_values.cellIds[j]);
                            a_rowBufferOs.set_Value(a_idxsOs.type, type);
                            a_rowBufferOs.set_Value(a_idxsOs.flow, a_values.flows[j]);

                            a_cursorOf.InsertRow(a_rowBufferOs);
                        }
                    }
                    break;
                    case EMfCbfReaderWrapper.CBF_LIST_ENUM.CLE_CBF_DRAIN_ET:
                    {
                        // vals2d holds one flow per row and column of a layer, and vals2di holds
                        // the layer number for that cell. IJK = nrow*ncol*(layer-1) + i*ncol + j +
                        // 1. For example, nrow 5, ncol 10 and cell (2,3) in layer 2 give 50 + 23 +
                        // 1 = 74.
                        int nrow = a_values.vals2d.GetLength(0);
                        int ncol = a_values.vals2d.GetLength(1);
                        int nLayerRowCol = nrow * ncol;

                        for (int i = 0; i < nrow; i++)
                        {
                            for (int j = 0; j < ncol; j++)
                            {
                                a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                                int layOffset = nLayerRowCol * (a_values.vals2di[i, j] - 1);
                                a_rowBufferOs.set_Value(a_idxsOs.ijk, 
                                    (int)(layOffset + (i * ncol + j + 1)));
                                a_rowBufferOs.set_Value(a_idxsOs.type, type);
                                a_rowBufferOs.set_Value(a_idxsOs.flow, a_values.vals2d[i, j]);

                                a_cursorOf.InsertRow(a_rowBufferOs);
                            }
                        }
                    }
                    break;
                    case EMfCbfReaderWrapper.CBF_LIST_ENUM.CLE_CBF_RIV_RECH_STRM:
                    {
                        // No layer array is used here, so IJK stays within 1 to nrow*ncol. For
                        // example, cell (2,3) with ncol 10 gets 24.
                        int nrow = a_values.vals2d.GetLength(0);
                        int ncol = a_values.vals2d.GetLength(1);

                        for (int i = 0; i < nrow; i++)
                        {
                            for (int j = 0; j < ncol; j++)
                            {
                                a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                                a_rowBufferOs.set_Value(a_idxsOs.ijk, i * ncol + j + 1);
                                a_rowBufferOs.set_Value(a_idxsOs.type, type);
                                a_rowBufferOs.set_Value(a_idxsOs.flow, a_values.vals2d[i, j]);

                                a_cursorOf.InsertRow(a_rowBufferOs);
                            }
                        }
                    }
                    break;
                    // Handled the same way as the list record above: explicit cell ids and flows,
                    // nTimes entries.
                    case EMfCbfReaderWrapper.CBF_LIST_ENUM.CLE_CBF_GEN:
                    {
                        for (int i = 0; i < a_values.nTimes; i++)
                        {
                            a_rowBufferOs.set_Value(a_idxsOs.timeId, a_timeId);
                            a_rowBufferOs.set_Value(a_idxsOs.ijk, a_values.cellIds[i]);
                            a_rowBufferOs.set_Value(a_idxsOs.type, type);
                            a_rowBufferOs.set_Value(a_idxsOs.flow, a_values.flows[i]);

                            a_cursorOf.InsertRow(a_rowBufferOs);
                        }
                    }
                    break;
                }
            }
            catch(Exception e)
            {
                m_ExecuteMessage.AddError(2, e.Message);
            }
        }

        /// <summary>
        /// Opens the file with the CCF reader and reads only the first header. A negative nlay
        /// marks the compact budget layout (CBF), and anything else is CCF. Returns -1 when the
        /// file cannot be opened or has no header.
        /// </summary>
        private int DetermineCcfFileType(string fileName)
        {
            EMfCcfReaderWrapper fileReader = new EMfCcfReaderWrapper();
            EMfCcfReaderWrapper.Header fileHeader = new EMfCcfReaderWrapper.Header();

            if (false == fileReader.OpenFile(fileName))
            {
                return -1;
            }

            if (false == fileReader.ReadHeader(out fileHeader))
            {
                return -1;
            }

            if (fileHeader.nlay < 0)
            {
                return (int)EMfCcfFileType.CFT_CBF;
            }


            return (int)EMfCcfFileType.CFT_CCF;
        }

        /// <summary>
        /// Chooses a reader from the first header and lets it open the file again, so reading
        /// starts from the first record. An unreadable file (-1) is logged here and returns false.
        /// </summary>
        bool ReadCcfOrCbfFile(string a_fileName, ITable a_tblOutputTimes, ITable a_tblOutputFlow)
        {
            try
            {
                if ("" == a_fileName)
                {
                    return false;
                }

                int fileType = DetermineCcfFileType(a_fileName);

                switch (fileType)
                {
                    case (int)EMfCcfFileType.CFT_CCF:
                    {
                        return ReadCcfFile(a_fileName, a_tblOutputTimes, a_tblOutputFlow);
                    }
                    case (int)EMfCcfFileType.CFT_CBF:
                    {
                        return ReadCbfFile(a_fileName, a_tblOutputTimes, a_tblOutputFlow);
                    }
                    default:
                    {
                        throw new Exception("Could not read CCF file.");
                    }
                }
            }
            catch (Exception e)
            {
                m_ExecuteMessage.AddError(2, e.Message);
                return false;
            }
        }

        /// <summary>
        /// Works like ReadHeadOrDrawdownFile, except that each header covers the whole grid and the
        /// times rows it inserts hold only TimeID, SPNum and TSNum, with no time values.
        /// </summary>
        bool ReadCcfFile(string a_fileName, ITable a_tblOutputTimes, ITable a_tblOutputFlow)
        {
            try
            {
                if ("" == a_fileName)
                {
                    return false;
                }


                FieldIndices_OutputTimes fi_times;
                FieldIndices_OutputFlow fi_flow = new FieldIndices_OutputFlow();
                GetFieldIndices_OutputTimes(a_tblOutputTimes, out fi_times);
                GetFieldIndices_OutputFlow(a_tblOutputFlow, out fi_flow);

                AddMissingFieldsToTable_OutputTimes(a_tblOutputTimes, fi_times);
                AddMissingFieldsToTable_OutputFlow(a_tblOutputFlow, fi_flow);

                IRow timeRow;
                ICursor timeCursor = a_tblOutputTimes.Insert(true);
                ICursor flowCursor = a_tblOutputFlow.Insert(true);
                IRowBuffer timeBuffer = a_tblOutputTimes.CreateRowBuffer();
                IRowBuffer flowBuffer = a_tblOutputFlow.CreateRowBuffer();

                EMfCcfReaderWrapper fileReader = new EMfCcfReaderWrapper();

                EMfCcfReaderWrapper.Header fileHeader =
                    new EMfCcfReaderWrapper.Header();

                if (false == fileReader.OpenFile(a_fileName))
                {
                    string s = "Could not open file " + a_fileName;
                    throw new Exception(s);
                }

                float[] values = null;
                int nLoc;
                //initialize to invalid values
                int ts = -1;
                int sp = -1;
                int timeId = 0;

                while (true == fileReader.ReadHeader(out fileHeader))
                {
                    // Each record holds the full grid, for example 5 * 10 * 3 = 150 values for
                    // nrow 5, ncol 10 and nlay 3.
                    nLoc = fileHeader.ncol * fileHeader.nrow * fileHeader.nlay;
                    values = new float[nLoc];
                    fileReader.ReadValues(out values);

                    // Several budget records in a row share one step, and only a change of step
                    // triggers another times lookup.
                    if (sp != fileHeader.sp || ts != fileHeader.ts)
                    {
                        timeRow = FindTimeRow(a_tblOutputTimes, fileHeader.sp, fileHeader.ts);

                        //insert if not found
                        if (null == timeRow)
                        {
                            timeId = NextTimeId();

                            timeBuffer.set_Value(fi_times.timeId, timeId);
                            timeBuffer.set_Value(fi_times.spNum, fileHeader.sp);
                            timeBuffer.set_Value(fi_times.tsNum, fileHeader.ts);

                            timeCursor.InsertRow(timeBuffer);
                        }
                        else
                        {
                            object timeIdObj = timeRow.get_Value(fi_times.timeId);
                            timeId = (int)timeIdObj;
                        }
                        string str = "Reading CCF " + 
                            "stress period " + fileHeader.sp + "; time step " + fileHeader.ts;
                        m_ExecuteMessage.AddMessage(str);

                        sp = fileHeader.sp;
                        ts = fileHeader.ts;
                    }

                    // The label is trimmed before FlowTypeStringToCodedValueDomain tests it.
                    string strType = fileHeader.str.Trim();
                    InsertCcfFlows(flowBuffer, flowCursor, fi_flow, timeId, strType, values);
                }

                timeCursor.Flush();
                flowCursor.Flush();
                Marshal.ReleaseComObject(timeCursor);
                Marshal.ReleaseComObject(flowCursor);
            }
            catch (Exception e)
            {
                m_ExecuteMessage.AddError(2, e.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Uses the same times handling as ReadCcfFile, but the values come as an
        /// EMfCbfReaderWrapper.Values whose layout varies per record and is unpacked by
        /// InsertCbfFlows.
        /// </summary>
        bool ReadCbfFile(string a_fileName, ITable a_tblOutputTimes, ITable a_tblOutputFlow)
        {
            try
            {
                if ("" == a_fileName)
                {
                    return false;
                }

                FieldIndices_OutputTimes fi_times;
                FieldIndices_OutputFlow fi_flow = new FieldIndices_OutputFlow();
                GetFieldIndices_OutputTimes(a_tblOutputTimes, out fi_times);
                GetFieldIndices_OutputFlow(a_tblOutputFlow, out fi_flow);

                AddMissingFieldsToTable_OutputTimes(a_tblOutputTimes, fi_times);
                AddMissingFieldsToTable_OutputFlow(a_tblOutputFlow, fi_flow);

                IRow timeRow;
                ICursor timeCursor = a_tblOutputTimes.Insert(true);
                ICursor flowCursor = a_tblOutputFlow.Insert(true);
                IRowBuffer timeBuffer = a_tblOutputTimes.CreateRowBuffer();
                IRowBuffer flowBuffer = a_tblOutputFlow.CreateRowBuffer();

                EMfCbfReaderWrapper fileReader = new EMfCbfReaderWrapper();

                EMfCbfReaderWrapper.Header fileHeader =
                    new EMfCbfReaderWrapper.Header();

                if (false == fileReader.OpenFile(a_fileName))
                {
                    string s = "Could not open file " + a_fileName;
                    throw new Exception(s);
                }

                // One Values object is created up front, and each ReadValues call fills it with
                // the current record.
                EMfCbfReaderWrapper.Values values = new EMfCbfReaderWrapper.Values();

                //initialize to invalid values
                int ts = -1;
                int sp = -1;
                int timeId = 0;

                while (true == fileReader.ReadHeader(out fileHeader))
                {
                    if (sp != fileHeader.sp || ts != fileHeader.ts)
                    {
                        timeRow = FindTimeRow(a_tblOutputTimes, fileHeader.sp, fileHeader.ts);

                        //insert if not found
                        if (null == timeRow)
                        {
                            timeId = NextTimeId();

                            timeBuffer.set_Value(fi_times.timeId, timeId);
                            timeBuffer.set_Value(fi_times.spNum, fileHeader.sp);
                            timeBuffer.set_Value(fi_times.tsNum, fileHeader.ts);

                            timeCursor.InsertRow(timeBuffer);
                        }
                        else
                        {
                            object timeIdObj = timeRow.get_Value(fi_times.timeId);
                            timeId = (int)timeIdObj;
                        }
                        string str = "Reading CCF " +
                            "stress period " + fileHeader.sp + "; time step " + fileHeader.ts;
                        m_ExecuteMessage.AddMessage(str);

                        sp = fileHeader.sp;
                        ts = fileHeader.ts;
                    }

                    // Each header's values are read here, before the loop asks the reader for the
                    // next header.
                    fileReader.ReadValues(out values);

                    string strType = fileHeader.str.Trim();
                    InsertCbfFlows(flowBuffer, flowCursor, fi_flow, timeId, strType, values);
                }

                timeCursor.Flush();
                flowCursor.Flush();
                Marshal.ReleaseComObject(timeCursor);
                Marshal.ReleaseComObject(flowCursor);
            }
            catch (Exception e)
            {
                m_ExecuteMessage.AddError(2, e.Message);
                return false;
            }

            return true;
        }

    }
}
