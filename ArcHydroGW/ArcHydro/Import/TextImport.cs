/*
 * Adds a text-import command to ArcMap or ArcScene that reads a delimited text file, one line per
 * record, into a point feature layer or a standalone table in the open document. OnClick asks for
 * a file, then ImportTextFile lists the document's eligible layers and tables, runs an import
 * wizard to get column mappings and text options, and inserts one feature or row per line through
 * an insert cursor. The progress-bar helpers share status-bar state kept in fields, and the
 * HydroID overloads optionally run a geoprocessing tool on the target afterwards. A successful
 * import refreshes the map or scene.
 */
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

using Microsoft.Win32;

using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;

using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.Analyst3D;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataManagementTools;

using ArcHydroGW.ArcHydro.Forms;
using ArcHydroGW.DataClasses;
using ArcHydroGW.Utilities;

namespace ArcHydroGW.ArcHydro.Import
{
    /// <summary>
    /// Summary description for TextImportCommand.
    /// </summary>
    public class TextImportCommand : ESRI.ArcGIS.SystemUI.ICommand
    {
        /// <summary>
        /// Host application, set by OnCreate or the Application setter; every document, status-bar
        /// and layer lookup goes through it, so it must be set before OnClick.
        /// </summary>
        private IApplication m_application;
        /// <summary>
        /// Cached result of the last Enabled check; the getter recomputes it on every call.
        /// </summary>
        private bool m_enabled;
        /// <summary>
        /// Path chosen in GetFilename and read by ImportTextFile, so GetFilename must succeed
        /// first.
        /// </summary>
        private string m_filename;
        /// <summary>
        /// Status bar captured by SetupProgressBar; StepProgressBar and CloseProgressBar check it
        /// for null before use.
        /// </summary>
        private IStatusBar m_pStatusBar;
        /// <summary>
        /// Progress bar taken from the status bar in SetupProgressBar; stepping and hiding go
        /// through the status bar instead.
        /// </summary>
        private IStepProgressor m_pProgbar;
        /// <summary>
        /// Becomes true only when SetupProgressBar runs inside ArcMap or ArcScene; it guards the
        /// step and close calls.
        /// </summary>
        private bool m_bProgress;

        #region "constructor"
        /// <summary>
        /// Starts disabled with no progress state; the application arrives later through OnCreate.
        /// </summary>
        public TextImportCommand()
        {
            this.m_enabled = false;
            this.m_bProgress = false;
            m_pStatusBar = null;
            m_pProgbar = null;
        }

        /// <summary>
        /// Releases the COM reference to the host application when the command object is finalized.
        /// </summary>
        ~TextImportCommand()
        {
            if (m_application != null)
                Marshal.ReleaseComObject(m_application);
        }
        #endregion

        #region "private functions"
        /// <summary>
        /// Shows an open-file dialog and stores the chosen path in m_filename; returns false when
        /// the user cancels, which stops OnClick before any import.
        /// </summary>
        private bool GetFilename()
        {
            OpenFileDialog fileDialog     = new OpenFileDialog();
            // Three filter entries: text, comma-separated and all files.
            fileDialog.Filter = "txt files (*.txt)|*.txt|csv files (*.csv)|*.csv|All files (*.*)|*.*";
            fileDialog.FilterIndex = 0;
            fileDialog.RestoreDirectory = true;

            // Only an OK result records the file name, so a cancelled dialog leaves m_filename
            // unchanged.
            if (fileDialog.ShowDialog() == DialogResult.OK)
            {
                m_filename = fileDialog.FileName;
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Runs the whole import: builds the list of target datasets, lets the wizard collect
        /// options, skips leading lines, then reads the wanted lines into either a feature class or
        /// a table. Returns true only when the wizard finished and the import loop ran to its end
        /// without a line error; a cancelled wizard, a missing target or a bad line returns false,
        /// so OnClick skips the refresh.
        /// </summary>
        private bool ImportTextFile()
        {
            bool ret = false;
            bool AssignHydroId = false;
            ret = false;

            int Result;
            // The options objects are passed by ref to the wizard and read back after it runs;
            // they carry the chosen target, column mappings and text settings.
            Ewizdialogout OutOpts = new Ewizdialogout(0);
            Ewizopts WizOpts = new Ewizopts();

            // get GW database layers
            ArrayList input = new ArrayList();
            // The order of this list matters: OutOpts.SelectedItem later indexes into it to find
            // the target's title, so layers come first, then standalone tables.
            this.GetAttributes(ref input);

            // The display form and the wizard both receive the dataset list and the file name, so
            // the wizard's choices refer to entries in input.
            FormTextImport2 DisplayForm = new FormTextImport2(m_application, input, m_filename);
            ETextImportWizard Wizard = new ETextImportWizard(m_filename, false, 0, input, ref OutOpts, ref WizOpts, ref DisplayForm, m_application);
            // A zero result ends the method with false and nothing read from the file.
            Result = Wizard.RunWizard();

            int NumCreated = 0;

            if (Result != 0)
            {
                // Reads back the final wizard state, including whether HydroIDs should be assigned
                // after the import.
                Wizard.GetOutputAndWizOpts(ref OutOpts, ref WizOpts, ref AssignHydroId);

                bool HasZ = false;
                int j;
                int i;
                int numcols;
                int numlines;

                string csvline;
                bool fielderror = false;
                bool checkvalues = false;

                // The file is opened read-only; the stream is also handed to NumberOfImportColumns
                // for each line.
                FileStream csvstream = new FileStream(m_filename, FileMode.Open, FileAccess.Read);
                StreamReader readcsv = new StreamReader(csvstream);

                if (OutOpts.TextOpts != null)
                {
                    // Both branches take the skip count i from the out parameter of
                    // NumberOfImportLines; with a header row the number of lines to import is one
                    // less, and without one the skip count is one less.
                    if (OutOpts.TextOpts.headerrow)
                    {
                        i = OutOpts.TextOpts.firstrow + 1;
                        numlines = OutOpts.TextOpts.NumberOfImportLines(out i) - 1;
                    }
                    else
                    {
                        i = OutOpts.TextOpts.firstrow - 1;
                        numlines = OutOpts.TextOpts.NumberOfImportLines(out i);
                        i--;
                    }
                }
                else
                {
                    i = OutOpts.TextOpts.firstrow - 1;
                    numlines = OutOpts.TextOpts.NumberOfImportLines(out i);
                    i--;
                }

                // Discards the first i lines. Peek stops the reads once the reader reaches the end
                // of the file, so a short file cannot raise an error here.
                for (j = 0; j < i; j++)
                {
                    if (readcsv.Peek() > 0)
                        csvline = readcsv.ReadLine();
                }

                // use the selected item to find the (shape) layer to place in file
                string featurename = ((Ewizdialogin)input[OutOpts.SelectedItem]).Title;

                // The well path writes point features built from the columns mapped to X and Y;
                // the records path writes table rows only. Any other output type reads nothing but
                // still returns true.
                if (OutOpts.OutputType == (eWizOptTypes.WizOptTypesWells))
                {
                    IFeatureLayer flayer = this.FindFeatureLayer(featurename);
                    if (flayer == null)
                    {
                        System.Windows.Forms.MessageBox.Show("Could not open the specified well feature layer.");
                        return false;
                    }

                    IFeatureClass featclass = flayer.FeatureClass;
                    // A buffered insert cursor: rows are collected and written when Flush is
                    // called, which is why every exit path below flushes before releasing the
                    // cursor.
                    IFeatureCursor cursor = featclass.Insert(true);
                    IFeatureBuffer buffer = featclass.CreateFeatureBuffer();

                    // Checked once per import, because a Z-enabled class needs each new point made
                    // Z-aware before it is set as the shape.
                    HasZ = FeatureClassHasZ(featclass);

                    // The bar's range is the expected line count; it steps only for inserted
                    // features, so skipped rows leave it short of full.
                    this.SetupProgressBar(numlines, "Reading point features");

                    // Reads at most numlines lines. An empty line, or the end of the file, ends
                    // the loop normally, so lines after a blank line are never read.
                    for (j = 0; j < numlines; j++)
                    {
                        csvline = "";
                        if (readcsv.Peek() > 0)
                            csvline = readcsv.ReadLine();
                        if (csvline.Length == 0)
                            break;

                        // The column count is taken for every line, and both arrays below are
                        // sized from it; OutOpts.Array must have at least this many entries.
                        numcols = OutOpts.TextOpts.NumberOfImportColumns(ref csvstream);

                        string mappedstr;
                        string inputline = csvline;
                        string checkline = csvline;
                        string outputstr = "";
                        double dx = 0;
                        double dy = 0;
                        fielderror = false;

                        // mappedarr keeps the target field name for each column and returnarr the
                        // text to store; an empty name means the column is not written as an
                        // attribute.
                        string[] mappedarr = new string[numcols];
                        string[] returnarr = new string[numcols];

                        // initialize values
                        for (i = 0; i < numcols; i++)
                        {
                            mappedarr[i] = "";
                            returnarr[i] = "";
                        }
                        // read values
                        for (i = 0; (i < numcols) && (fielderror == false); i++)
                        {
                            mappedstr = ((Ewizoutarray)OutOpts.Array[i]).Mapped;
                            bool isnull = (inputline.Length == 0);
                            if ((inputline.Length > 0) && (OutOpts.TextOpts.ReadColumn(checkline, ref inputline, ref outputstr, i) == false))
                                fielderror = true;
                            else
                            {
                                if (OutOpts.TextOpts.qualifier != TextQualifier.None)
                                    OutOpts.TextOpts.RemoveTextQualifier(ref outputstr, OutOpts.TextOpts.qualifier);
                                // outputstr still holds the previous column's text when ReadColumn
                                // was skipped, so it is cleared here for null columns.
                                if (isnull)
                                    outputstr = "";
                                // In the well path, no-data matching is applied when the nodata
                                // option is on, before the X/Y check. So an X or Y equal to the
                                // no-data value becomes empty, fails double.TryParse and stops the import.
                                if (OutOpts.TextOpts.nodata)
                                    outputstr = this.ParseNoData(OutOpts.TextOpts.nodatavalue, outputstr);
                                // Unmapped columns are read to move through the line but are not
                                // stored.
                                if (mappedstr == "<Not Mapped>")
                                    continue;
                                else if (mappedstr == "X")
                                {
                                    if (double.TryParse(outputstr, out dx) == false && !isnull)
                                        fielderror = true;
                                    continue;
                                }
                                else if (mappedstr == "Y")
                                {
                                    if (double.TryParse(outputstr, out dy) == false && !isnull)
                                        fielderror = true;
                                    continue;
                                }

                                // Only attribute columns reach mappedarr; X and Y have already
                                // continued out of the loop.
                                mappedarr[i] = mappedstr;
                                if (isnull)
                                    returnarr[i] = "";
                                else
                                    returnarr[i] = outputstr;
                            }
                        }
                        // One bad line aborts the rest of the file. Features already passed to the
                        // insert cursor are flushed and kept, but the summary message and HydroID
                        // step are skipped.
                        if (fielderror)
                        {
                            string msgerror = "An error occurred in line ";
                            msgerror += (j + 1);
                            msgerror += ".";
                            msgerror += "The rest of the file will not be imported.";
                            System.Windows.Forms.MessageBox.Show(msgerror);
                            cursor.Flush();
                            Marshal.ReleaseComObject(cursor);
                            csvstream.Close();
                            this.CloseProgressBar();
                            return false;

                        }

                        // Create the new object
                        IPoint point = new PointClass();
                        // dx and dy are reset to 0 at the start of each line, so a point never
                        // takes coordinates from an earlier line.
                        point.X = dx;
                        point.Y = dy;

                        //Z for PointClass
                        if (HasZ)
                        {
                            // The point is made Z-aware with Z set to 0 so its geometry matches a
                            // class whose geometry definition has Z.
                            IZAware hasZ = (IZAware)point;
                            hasZ.ZAware = true;
                            point.Z = 0;
                        }

                        IFields fields = featclass.Fields;
                        int iidattr;
                        // A failed shape assignment does not abort the import; it marks only this
                        // row, so the row is skipped and the loop goes on to the next line.
                        try
                        {
                            //create new feature
                            buffer.Shape = point;
                        }
                        catch (Exception ex)
                        {
                            fielderror = true;
                            // Out-of-bounds coordinates are recognised by the exception's message
                            // text, and checkvalues triggers a single warning after the loop
                            // instead of one per row.
                            if (ex.Message == "The coordinates or measures are out of bounds.")
                                checkvalues = true;
                        }

                        // Field names are looked up in the class at insert time; a mapped name not
                        // found there returns -1 and the column is silently skipped.
                        for (i = 0; i < numcols; i++)
                        {
                            if (mappedarr[i].Length > 0)
                            {
                                iidattr = fields.FindField(mappedarr[i]);
                                if (iidattr != -1)
                                {
                                    try
                                    {
                                        // An empty string is stored as DBNull, so no-data matches
                                        // and missing trailing columns become nulls. Values go in
                                        // as strings, and a conversion failure marks the row so
                                        // that it is not inserted.
                                        if (returnarr[i].Length > 0)
                                            buffer.set_Value(iidattr, returnarr[i]);
                                        else
                                            buffer.set_Value(iidattr, DBNull.Value);
                                    }
                                    catch (Exception) { fielderror = true; }
                                }
                            }
                        }
                        if (!fielderror)
                        {
                            // The same buffer is reused for every row. A field that is not mapped
                            // carries over the value from the previous inserted row.
                            cursor.InsertFeature(buffer);
                            NumCreated++;

                            this.StepProgressBar();
                        }
                    } // end for (j = 0; j < numlines; j++)
                    // Writes the buffered features, including all rows inserted before any skipped
                    // ones, and releases the cursor.
                    cursor.Flush();
                    Marshal.ReleaseComObject(cursor);
                    // Runs after Flush so the HydroID tool sees the new features; its true or
                    // false result is not checked here.
                    if (AssignHydroId)
                        this.AssignHydroId(flayer);
                    // Shown even when other rows were created, since out-of-bounds rows were only
                    // skipped.
                    if (checkvalues)
                        System.Windows.Forms.MessageBox.Show("One or more wells could not be created because their XY coordinates are out of bounds.  Please be sure the XY coordinates are inside the domain for the feature class.");

                    this.CloseProgressBar();
                } // end of handle point features
                else if (OutOpts.OutputType == (eWizOptTypes.WizOptTypesRecords))
                {
                    // Looked up by the same title as the wizard entry; a missing table ends the
                    // import before the file is read further.
                    ITable recordset = this.FindTable(featurename);
                    if (recordset == null)
                    {
                        System.Windows.Forms.MessageBox.Show("Could not open the specified table.");
                        return false;
                    }

                    // Buffered like the feature path, so Flush is required before the cursor is
                    // released.
                    ICursor cursor = recordset.Insert(true);
                    IRowBuffer buffer = recordset.CreateRowBuffer();

                    this.SetupProgressBar(numlines, "Reading table rows");

                    // Same line loop as the well path, with no X/Y handling and no geometry; every
                    // mapped column becomes a field value.
                    for (j = 0; j < numlines; j++)
                    {
                        csvline = "";
                        if (readcsv.Peek() > 0)
                            csvline = readcsv.ReadLine();
                        if (csvline.Length == 0)
                            break;

                        numcols = OutOpts.TextOpts.NumberOfImportColumns(ref csvstream);

                        string mappedstr;
                        string inputline = csvline;
                        string checkline = csvline;
                        string outputstr = "";
                        fielderror = false;

                        string[] mappedarr = new string[numcols];
                        string[] returnarr = new string[numcols];

                        // initialize values
                        for (i = 0; i < numcols; i++)
                        {
                            mappedarr[i] = "";
                            returnarr[i] = "";
                        }
                        // read values
                        for (i = 0; (i < numcols) && (fielderror == false); i++)
                        {
                            mappedstr = ((Ewizoutarray)OutOpts.Array[i]).Mapped;
                            bool isnull = (inputline.Length == 0);
                            // Null handling matches the well path: an empty remainder of the line
                            // skips ReadColumn and stores an empty value.
                            if ((inputline.Length > 0) && (OutOpts.TextOpts.ReadColumn(checkline, ref inputline, ref outputstr, i) == false))
                                fielderror = true;
                            else
                            {
                                if (OutOpts.TextOpts.qualifier != TextQualifier.None)
                                    OutOpts.TextOpts.RemoveTextQualifier(ref outputstr, OutOpts.TextOpts.qualifier);
                                // As in the well path, no-data matching runs here only when the
                                // nodata option is on.
                                if (mappedstr != "<Not Mapped>")
                                {
                                    // Here the no-data test runs only on non-null text, after the
                                    // mapping is known; an empty result is written as DBNull
                                    // below.
                                    mappedarr[i] = mappedstr;
                                    if (isnull)
                                        returnarr[i] = "";
                                    else if (OutOpts.TextOpts.nodata)
                                        returnarr[i] = this.ParseNoData(OutOpts.TextOpts.nodatavalue, outputstr);
                                    else
                                        returnarr[i] = outputstr;
                                }
                            }
                        }
                        // A ReadColumn failure stops the whole import, keeping rows already
                        // inserted once the cursor is flushed.
                        if (fielderror)
                        {
                            string msgerror = "An error occurred in line ";
                            msgerror += (j + 1);
                            msgerror += ".";
                            msgerror += "The rest of the file will not be imported.";
                            System.Windows.Forms.MessageBox.Show(msgerror);
                            cursor.Flush();
                            Marshal.ReleaseComObject(cursor);
                            csvstream.Close();
                            this.CloseProgressBar();
                            return false;
                        }

                        // Values are set on the shared row buffer by field index; a name not found
                        // in the table returns -1 and is skipped.
                        IFields fields = recordset.Fields;
                        int iidattr;
                        for (i = 0; i < numcols; i++)
                        {
                            if (mappedarr[i].Length > 0)
                            {
                                iidattr = fields.FindField(mappedarr[i]);
                                if (iidattr != -1)
                                {
                                    try
                                    {
                                        if (returnarr[i].Length > 0)
                                            buffer.set_Value(iidattr, returnarr[i]);
                                        else
                                            buffer.set_Value(iidattr, DBNull.Value);
                                    }
                                    catch (Exception) { fielderror = true; }
                                }
                            }
                        }
                        // A row whose value conversion failed is not inserted, and the loop
                        // continues with the next line.
                        if (!fielderror)
                        {
                            cursor.InsertRow(buffer);
                            NumCreated++;
                            this.StepProgressBar();
                        }
                    } // end for (j = 0; j < numlines; j++)
                    // Commits the buffered rows before the optional HydroID step reads the table.
                    cursor.Flush();
                    Marshal.ReleaseComObject(cursor);
                    // The table path never reports out-of-bounds values, because there is no
                    // geometry. Field errors here are the ReadColumn failures that abort the
                    // import and conversion failures that skip a row.
                    if (AssignHydroId)
                        this.AssignHydroId(recordset);

                    this.CloseProgressBar();
                } // end of handle records

                // Reached only when no line error returned early, so a run that creates no rows
                // still counts as a success and triggers the refresh.
                ret = true;

                // The count message is shown only when at least one feature or row was inserted.
                if (NumCreated > 0)
                {
                    string CreateMsg;
                    if (OutOpts.OutputType == (eWizOptTypes.WizOptTypesWells))
                        CreateMsg = NumCreated + " features created.";
                    else
                        CreateMsg = NumCreated + " rows created.";
                    MessageBox.Show(CreateMsg, "Text Import", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
                // The reader and stream are closed only on this path; the line-error paths close
                // the stream directly.
                readcsv.Dispose();
                readcsv.Close();

                csvstream.Dispose();
                csvstream.Close();
            } // end if form returns with ok
            // False when the wizard returned 0, and true after a completed loop.
            return ret;
        }

        /// <summary>
        /// Redraws the active view in ArcMap or the scene viewers in ArcScene so the new features
        /// appear; other hosts are left as they are.
        /// </summary>
        private void RefreshMapOrScene()
        {
            if (m_application is IMxApplication)
            {
                IMxDocument mxdoc = (IMxDocument)m_application.Document;
                mxdoc.ActiveView.Refresh();
                Marshal.ReleaseComObject(mxdoc);
            }
            else if (m_application is ISxApplication)
            {
                ISxDocument sxdoc = (ISxDocument)m_application.Document;
                sxdoc.Scene.SceneGraph.RefreshViewers();
                Marshal.ReleaseComObject(sxdoc);
            }
        }

        /// <summary>
        /// Returns an empty string when the text parses as a number within 0.0001 of the no-data
        /// value, otherwise the text unchanged. With a no-data value of -999, "-999.00" gives "",
        /// and "abc" is returned as is.
        /// </summary>
        private string ParseNoData(double nodatavalue, string returnstr)
        {
            double returnval;
            if (double.TryParse(returnstr, out returnval))
            {
                // The tolerance is absolute, so -999.00005 also matches a no-data value of -999,
                // while -999.001 does not.
                if (Math.Abs(returnval - nodatavalue) < 0.0001)
                    return "";
                else
                    return returnstr;
            }
            else
                return returnstr;
        }

        /// <summary>
        /// This method checks to determine if a given feature class has the Z property
        /// </summary>
        /// <param name="pFC">The input feature class</param>
        /// <returns>true if the feature class has Z, false otherwise</returns>
        private bool FeatureClassHasZ(IFeatureClass pFC)
        {
            //Use the name of the shape field to get the geometry definition
            string shapeFieldName = pFC.ShapeFieldName;
            // The geometry definition sits on the shape field, found by the class's shape field
            // name.
            IFields pFields = pFC.Fields;
            int shapeFieldIndex = pFields.FindField(shapeFieldName);
            // If the shape field cannot be found the method reports no Z, so points are created
            // without Z.
            if (shapeFieldIndex >= 0)
            {
                //Now that we have the shape field, get its geometry definition
                IField shapeField = pFields.get_Field(shapeFieldIndex);
                IGeometryDef geomDef = shapeField.GeometryDef;

                //return whether that geometry has Z
                if (geomDef.HasZ)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// This function initializes a progress bar to be used during a long process
        /// </summary>
        /// <param name="numpts">The number of points that will be processed</param>
        /// <param name="a_msg">An optional message to accompany the progress bar</param>
        private void SetupProgressBar(int numpts, string a_msg)
        {
            // Nothing is set up outside ArcMap or ArcScene, leaving m_bProgress false so the step
            // and close calls do nothing.
            if ((m_application is IMxApplication) || (m_application is ISxApplication))
            {
                // initialize progress bar
                this.m_bProgress = true;

                // Setup progress message, progress and cursor
                this.m_pStatusBar = m_application.StatusBar;

                this.m_pProgbar = m_pStatusBar.ProgressBar;

                // Set the properties of the Step Progessor
                m_pStatusBar.ShowProgressBar(a_msg, 0, numpts, 1, true);
                // Sets the mouse cursor to id 2 while the bar is shown; CloseProgressBar sets it
                // to 0.
                ESRI.ArcGIS.Framework.IMouseCursor mouseCursor = new ESRI.ArcGIS.Framework.MouseCursorClass();
                mouseCursor.SetCursor(2);
            }
        }

        /// <summary>
        /// This function bumps up the progress bar
        /// </summary>
        private void StepProgressBar()
        {
            // Each call advances the bar by the step size of 1 given to ShowProgressBar.
            if ((this.m_bProgress) && (m_pStatusBar != null))
            {
                this.m_pStatusBar.StepProgressBar();
            }
        }

        /// <summary>
        /// This function closes the progress bar
        /// </summary>
        private void CloseProgressBar()
        {
            // Hides the bar and resets the mouse cursor; it runs on both normal and line-error
            // exits from ImportTextFile.
            if (this.m_bProgress)
            {
                if(m_pStatusBar != null)
                    m_pStatusBar.HideProgressBar();
                ESRI.ArcGIS.Framework.IMouseCursor mouseCursor = new ESRI.ArcGIS.Framework.MouseCursorClass();
                mouseCursor.SetCursor(0);
            }
        }
        #endregion

        #region Overriden Class Methods

        /// <summary>
        /// Occurs when this command is clicked
        /// </summary>
        public void OnClick()
        {
            // The map or scene is refreshed only when the import reports success, so a cancelled
            // dialog or wizard redraws nothing.
            if (this.GetFilename() == true)
            {
                if (this.ImportTextFile() == true)
                {
                    this.RefreshMapOrScene();
                }
            }
        }

        /// <summary>
        /// Occurs when this command is created
        /// </summary>
        /// <param name="hook">Instance of the application</param>
        public void OnCreate(object hook)
        {
            // Only an ArcMap or ArcScene application hook is kept; any other hook leaves
            // m_application null, and Enabled then stays false.
            if (hook != null)
            {
                if (hook is IMxApplication)
                {
                    m_application = (IApplication)hook;
                    return;
                }
                else if (hook is ISxApplication)
                {
                    m_application = (IApplication)hook;
                    return;
                }
            }
        }

        /// <summary>
        /// Disables the command when the document is empty 
        /// (need to add data before using)
        /// </summary>
        public bool Enabled
        {
            // The command is enabled when the focus map or scene holds at least one layer or
            // standalone table; the layers themselves are not checked for suitability here.
            get 
            {
                this.m_enabled = false;
                if (m_application != null)
                {
                    if (m_application is IMxApplication)
                    {
                        IMxDocument pMxDoc = (IMxDocument)(m_application.Document);

                        // check for feature layers
                        if (pMxDoc.FocusMap.LayerCount > 0)
                            this.m_enabled = true;

                        // check for tables
                        IStandaloneTableCollection pSTC = (IStandaloneTableCollection)(pMxDoc.FocusMap);
                        if (pSTC.StandaloneTableCount > 0)
                            this.m_enabled = true;

                        Marshal.ReleaseComObject(pMxDoc);
                    }
                    else if (m_application is ISxApplication)
                    {
                        ISxDocument pSxDoc = (ISxDocument)(m_application.Document);

                        // check for feature layers
                        if (pSxDoc.Scene.LayerCount > 0)
                            this.m_enabled = true;

                        // check for tables
                        IStandaloneTableCollection pSTC = (IStandaloneTableCollection)(pSxDoc.Scene);
                        if (pSTC.StandaloneTableCount > 0)
                            this.m_enabled = true;

                        Marshal.ReleaseComObject(pSxDoc);
                    }
                }
                return this.m_enabled;
            }
        }

        /// <summary>
        /// This property is not currently used
        /// </summary>
        public int HelpContextID
        {
            get{return 0;}
        }

        /// <summary>
        /// This property is not currently used
        /// </summary>
        public string HelpFile
        {
            get{return null;}
        }

        /// <summary>
        /// The message that appears for this command in the ArcMap status bar
        /// </summary>
        public string Message
        {
            get{return "This command imports data into Feature Classes or Tables";}
        }

        /// <summary>
        /// The title of this command
        /// </summary>
        public string Name
        {
            get{ return "Arc Hydro GW Tools_Text Import";}
        }

        /// <summary>
        /// The tooltip of this command
        /// </summary>
        public string Tooltip
        {
            get{return "This command imports data into Feature Classes";}
        }

        #endregion

        #region Overriden Properties

        /// <summary>
        /// The Application object
        /// </summary>
        public IApplication Application
        {
            // Lets the host set the application directly; everything else in the class reads
            // m_application.
            set{m_application = value;}
            get{return m_application;}
        }

        /// <summary>
        /// This Command does not use a bitmap
        /// </summary>
        public int Bitmap
        {
            get{return 0;}
        }

        /// <summary>
        /// This is the caption for this command
        /// </summary>
        public string Caption
        {
            get{return "Text Import";}
        }

        /// <summary>
        /// This is the category for this command
        /// </summary>
        public string Category
        {
            get {return "Arc Hydro GW Tools";}
        }
        /// <summary>
        /// This command never should have a check mark
        /// </summary>
        public bool Checked
        {
            get{return false;}
        }

        #endregion

        #region Protected Functions
        /// <summary>
        /// This function assigns a HydroId to the input feature layer
        /// </summary>
        /// <param name="pLayer">A feature layer to have its HydroIDs assigned</param>
        /// <returns>True if the HydroIDs were assigned successfully, false otherwise</returns>
        protected bool AssignHydroId(IFeatureLayer pLayer)
        {
            // Passes the layer's feature class and an empty second argument to the
            // AssignHydroID_archydro tool; any failure shows a warning and returns false.
            try
            {
                IFeatureClass pFClass = pLayer.FeatureClass;
                IVariantArray parameters = new VarArrayClass(); 
                parameters.Add(pFClass); 
                parameters.Add(""); 
                Geoprocessor gp = new Geoprocessor(); 
                // The toolbox is added to the geoprocessor before Execute so the tool name can be
                // resolved.
                GPUtils.AddSurfaceWaterToolbox(gp);
                gp.Execute("AssignHydroID_archydro", parameters, null); 
            }
            catch (System.Runtime.InteropServices.COMException e)
            {
                string eString = e.Message;
                // COM errors get a hint appended about having the toolbox open.
                eString += "\nIs the Arc Hydro toolbox open in Arc Toolbox?";
                MessageBox.Show(eString, "Could Not Assign HydroID", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Could Not Assign HydroID", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            return true;

        }

        /// <summary>
        /// Same tool call as the layer overload, with the table passed straight in as the first
        /// parameter.
        /// </summary>
        protected bool AssignHydroId(ITable pTable)
        {
            try
            {
                IVariantArray parameters = new VarArrayClass(); 
                parameters.Add(pTable); 
                parameters.Add(""); 
                Geoprocessor gp = new Geoprocessor(); 
                GPUtils.AddSurfaceWaterToolbox(gp);
                gp.Execute("AssignHydroID_archydro", parameters, null); 
            }
            catch (System.Runtime.InteropServices.COMException e)
            {
                string eString = e.Message;
                eString += "\nIs the Arc Hydro toolbox open in Arc Toolbox?";
                MessageBox.Show(eString, "Could Not Assign HydroID", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Could Not Assign HydroID", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            return true;

        }

        #endregion
        #region Private functions (Modified from AHDataClasses)

        /// <summary>
        /// This function finds a feature layer given a layer name
        /// </summary>
        /// <param name="a_name">The name of the desired feature layer</param>
        /// <returns>A feature layer having the given name or null if one could not be found</returns>
        private IFeatureLayer FindFeatureLayer(string a_name)
        {
            // Resolves the title through the LayersAndTables helper against whichever document
            // type the host has; any other document type returns null.
            IMxDocument pMxDoc = null;
            ISxDocument pSxDoc = null;
            ILayer pLayer;
            IFeatureLayer pFeatLayer = null;

            if (m_application.Document is IMxDocument)
                pMxDoc = (IMxDocument)m_application.Document;
            else if (m_application.Document is ISxDocument)
                pSxDoc = (ISxDocument)m_application.Document;
            else
                return null;

            if (pMxDoc != null)
            {
                LayersAndTables layerTables = new LayersAndTables();
                // The found layer is cast to a feature layer, so the name must refer to a feature
                // layer to reach the well path.
                pLayer = layerTables.GetLayerFromName(a_name, (pMxDoc));
                if (pLayer != null)
                    pFeatLayer = (IFeatureLayer)pLayer;

                Marshal.ReleaseComObject(pMxDoc);
            }
            else
            {
                LayersAndTables layerTables = new LayersAndTables();
                pLayer = layerTables.GetLayerFromName(a_name, (pSxDoc));
                if (pLayer != null)
                    pFeatLayer = (IFeatureLayer)pLayer;
            }
            return pFeatLayer;
        }

        /// <summary>
        /// This function finds a table given its name
        /// </summary>
        /// <param name="a_name">The name of the desired table</param>
        /// <returns>A table with the given name or null if one could not be found</returns>
        private ITable FindTable(string a_name)
        {
            // Works like FindFeatureLayer but asks the helper for a table by name, and releases
            // the document reference in both branches.
            IMxDocument pMxDoc = null;
            ISxDocument pSxDoc = null;
            ITable theDataset = null;

            if (m_application.Document is IMxDocument)
                pMxDoc = (IMxDocument)m_application.Document;
            else if (m_application.Document is ISxDocument)
                pSxDoc = (ISxDocument)m_application.Document;
            else
                return null;

            if (pMxDoc != null)
            {
                LayersAndTables layerTables = new LayersAndTables();
                theDataset = layerTables.GetTableFromName(a_name, (pMxDoc));
                Marshal.ReleaseComObject(pMxDoc);
            }
            else
            {
                LayersAndTables layerTables = new LayersAndTables();
                theDataset = layerTables.GetTableFromName(a_name, (pSxDoc));
                Marshal.ReleaseComObject(pSxDoc);
            }
            return theDataset;
        }

        /// <summary>
        /// This function gets the ArcMap attribute list
        /// </summary>
        /// <returns>A string array list of the ArcMap attribute list</returns>
        private bool GetAttributes(ref ArrayList input)
        {
            // Fills input with one Ewizdialogin per eligible layer and then per eligible
            // standalone table, each carrying its title, mapping options, required flags and
            // dataset flags. Returns false without adding anything when the host is neither ArcMap
            // nor ArcScene.
            int j;
            ArrayList mappingopts;
            ArrayList required;
            ArrayList dataset;

            // Only layers of the focus map are listed, so the wizard offers no targets from other
            // data frames.
            if (m_application is IMxApplication)
            {
                // setup current ArcMap session
                IMxDocument pMxDoc = (IMxDocument)m_application.Document;
                ILayer pLayer;
                IMap map = pMxDoc.FocusMap;

                // Layers that GetLayerMapping rejects are left out, so list positions count only
                // eligible layers.
                for (j = 0; j < map.LayerCount; j++)
                {
                    Ewizdialogin datasetrec = new Ewizdialogin();
                    pLayer = map.get_Layer(j);
                    bool valid = this.GetLayerMapping(pLayer, out mappingopts, out required, out dataset);
                    if (valid == true)
                    {
                        datasetrec.Title = pLayer.Name;
                        datasetrec.MappingOpts = mappingopts;
                        datasetrec.Required = required;
                        datasetrec.Dataset = dataset;
                        input.Add(datasetrec);
                    }
                }
                // Tables come after all layers; GetTableMapping accepts every table, so each one
                // is listed.
                IStandaloneTableCollection pStandAloneTableCol = (IStandaloneTableCollection)pMxDoc.FocusMap;
                for (j = 0; j < pStandAloneTableCol.StandaloneTableCount; j++)
                {
                    Ewizdialogin datasetrec = new Ewizdialogin();
                    IStandaloneTable standAloneTable = pStandAloneTableCol.get_StandaloneTable(j);
                    bool valid = this.GetTableMapping(standAloneTable, out mappingopts, out required, out dataset);
                    if (valid == true)
                    {
                        datasetrec.Title = standAloneTable.Name;
                        datasetrec.MappingOpts = mappingopts;
                        datasetrec.Required = required;
                        datasetrec.Dataset = dataset;
                        input.Add(datasetrec);
                    }
                }
                Marshal.ReleaseComObject(pMxDoc);
            }
            else if ((m_application is ISxApplication))
            {
                // setup current ArcScene session
                ISxDocument pSxDoc = (ISxDocument)m_application.Document;
                ILayer pLayer;
                IScene pScene = pSxDoc.Scene;
                // The scene branch repeats the map branch against the scene's layers and
                // standalone tables.
                for (j = 0; j < pScene.LayerCount; j++)
                {
                    Ewizdialogin datasetrec = new Ewizdialogin();
                    pLayer = pScene.get_Layer(j);
                    bool valid = this.GetLayerMapping(pLayer, out mappingopts, out required, out dataset);
                    if (valid == true)
                    {
                        datasetrec.Title = pLayer.Name;
                        datasetrec.MappingOpts = mappingopts;
                        datasetrec.Required = required;
                        datasetrec.Dataset = dataset;
                        input.Add(datasetrec);
                    }
                }
                IStandaloneTableCollection pStandAloneTableCol = (IStandaloneTableCollection)pSxDoc.Scene;
                for (j = 0; j < pStandAloneTableCol.StandaloneTableCount; j++)
                {
                    Ewizdialogin datasetrec = new Ewizdialogin();
                    IStandaloneTable standAloneTable = pStandAloneTableCol.get_StandaloneTable(j);
                    bool valid = this.GetTableMapping(standAloneTable, out mappingopts, out required, out dataset);
                    if (valid == true)
                    {
                        datasetrec.Title = standAloneTable.Name;
                        datasetrec.MappingOpts = mappingopts;
                        datasetrec.Required = required;
                        datasetrec.Dataset = dataset;
                        input.Add(datasetrec);
                    }
                }
                Marshal.ReleaseComObject(pSxDoc);
            }
            else
                return false;
            // True means the list was built, even when it ended up empty.
            return true;
        }

        /// <summary>
        /// This function gets the mapping source for the input ILayer
        /// </summary>
        /// <param name="pLayer">The input ILayer</param>
        /// <param name="mappingopts">The mapping option source fields</param>
        /// <param name="required">A string array representing the required source fields</param>
        /// <param name="dataset">A string array of the data types</param>
        /// <returns>True if the layer is appropriate for the wizard, false otherwise</returns>
        private bool GetLayerMapping(ILayer pLayer, out ArrayList mappingopts, out ArrayList required, out ArrayList dataset)
        {
            // Builds the wizard's target choices for a point or multipoint feature layer: options
            // 0 to 2 are the fixed entries, followed by each field that is not a blob, raster or
            // geometry.
            mappingopts = new ArrayList();
            required = new ArrayList();
            dataset = new ArrayList();

            // These three entries must keep their text and order: ImportTextFile matches the same
            // strings, and index 1 and 2 are flagged as required below.
            mappingopts.Add("<Not Mapped>");
            mappingopts.Add("X");
            mappingopts.Add("Y");

            if (pLayer is IFeatureLayer)
            {
                IFeatureLayer pFeatLayer = (IFeatureLayer)pLayer;
                IFeatureClass pFeatclass = pFeatLayer.FeatureClass;
                esriGeometryType geomtype = pFeatclass.ShapeType;
                // Layers of any other geometry type are not offered as well targets.
                if ((geomtype != esriGeometryType.esriGeometryPoint) && (geomtype != esriGeometryType.esriGeometryMultipoint))
                {
                    return false;
                }
                IDisplayTable pDispTable = (IDisplayTable)pFeatLayer;
                if (pDispTable == null)
                    return false;
                ITable pTable = pDispTable.DisplayTable;
                IFields theFields = pTable.Fields;
                // With fields OBJECTID, Shape and WellName, the options become <Not Mapped>, X, Y,
                // OBJECTID and WellName, since Shape is a geometry field.
                for (int j = 0; j < theFields.FieldCount; j++)
                {
                    IField theField = theFields.get_Field(j);
                    if ((theField.Type != esriFieldType.esriFieldTypeBlob) &&
                        (theField.Type != esriFieldType.esriFieldTypeRaster) &&
                        (theField.Type != esriFieldType.esriFieldTypeGeometry))
                        mappingopts.Add(theField.Name);
                }
            }
            else
                return false;

                required = new ArrayList();
                dataset = new ArrayList();
            // One flag per option keeps the three lists the same length; for the example above,
            // required is false, true, true, false, false and dataset is all false.
            for (int j = 0; j < mappingopts.Count; j++)
            {
                // Only the X and Y entries are marked as required.
                if ((j == 1) || (j == 2))
                    required.Add(true);
                else
                    required.Add(false);
                dataset.Add(false);
            }
            return true;
        }

        /// <summary>
        /// This function gets the mapping source for the given standalone table
        /// </summary>
        /// <param name="standAloneTable">The input standalone table</param>
        /// <param name="mappingopts">The mapping option source fields</param>
        /// <param name="required">A string array representing the required source fields</param>
        /// <param name="dataset">A string array of the data types</param>
        /// <returns>True if the table is appropriate for the wizard, false otherwise</returns>
        private bool GetTableMapping(IStandaloneTable standAloneTable, out ArrayList mappingopts, out ArrayList required, out ArrayList dataset)
        {
            // Builds the choices for a table: the not-mapped entry followed by each field that is
            // not a blob, raster or geometry, with nothing required.
            mappingopts = new ArrayList();
            required = new ArrayList();
            dataset = new ArrayList();

            mappingopts.Add("<Not Mapped>");

            // A table that is not an ITable still returns true, offering only the not-mapped
            // entry.
            if (standAloneTable is ITable)
            {
                ITable pTable = (ITable)standAloneTable;
                IFields theFields = pTable.Fields;
                for (int j = 0; j < theFields.FieldCount; j++)
                {
                    IField theField = theFields.get_Field(j);
                    if ((theField.Type != esriFieldType.esriFieldTypeBlob) &&
                        (theField.Type != esriFieldType.esriFieldTypeRaster) &&
                        (theField.Type != esriFieldType.esriFieldTypeGeometry))
                        mappingopts.Add(theField.Name);
                }
            }

            required = new ArrayList();
            dataset = new ArrayList();
            // Every entry gets a false required flag and a false dataset flag, matching the option
            // count.
            for (int j = 0; j < mappingopts.Count; j++)
            {
                required.Add(false);
                dataset.Add(false);
            }
            return true;
        }

        #endregion
    }
    #region "Types"
    ///<summary>
    ///This class stores points that have been assigned X, Y, and Z coordinates from a binary file.  This class
    /// is used to create point feature classes from binary datasets
    ///</summary>
    class EBinPoint
    {
        /// <summary>
        /// Holds one Z value for all the points kept in the three lists below.
        /// </summary>
        private double m_z;
        /// <summary>
        /// X values, Y values and scalar values are kept in parallel lists, so entries at the same
        /// index belong together.
        /// </summary>
        public System.Collections.ArrayList m_vecX;
        public System.Collections.ArrayList m_vecY;
        public System.Collections.ArrayList m_scalar;
        /// <summary>
        /// Starts with Z at 0 and all three lists empty.
        /// </summary>
        public EBinPoint() 
        {
            this.m_z = 0;
            m_vecX = new ArrayList();
            m_vecY = new ArrayList();
            m_scalar = new ArrayList();
        }
        public double Z 
        {
            set { m_z = value; }
            get { return m_z; }
        }
    }
    #endregion
}
