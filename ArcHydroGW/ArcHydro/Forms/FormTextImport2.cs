/*
 * Runs the second page of a text-file import wizard. It shows a preview grid of the parsed columns
 * and lets the user pick a target layer or table and map each column to one of that target's
 * options, then packs the choices into an Ewizdialogout. On load it lists the targets and builds
 * the grid through OnSetActive: InitSS lays out the cells, SetUpSS fills them and
 * AutoMapFromHeaders matches header text to options. It then scans the file once to set the X/Y
 * area bounds on the output filter. Data, text options and the file stream must be supplied
 * through the setters before the form loads. Finish, Back and Cancel report through DialogResult
 * OK, Abort and Cancel.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;

using SourceGrid;

using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.esriSystem;

using ArcHydroGW;
using ArcHydroGW.ArcHydro.Import;
using ArcHydroGW.Controls;
using ArcHydroGW.DataClasses;


namespace ArcHydroGW.ArcHydro.Forms
{
	internal class FormTextImport2 : Form
	{
		IApplication m_application;
		
		/// <summary>
		/// Preview columns: each entry is an ArrayList of strings for one file column, with the
		/// header text first when the text options say there is a header row.
		/// </summary>
		ArrayList m_data;
		EWizTextOpts m_textopts;
		/// <summary>
		/// Possible targets, each an Ewizdialogin with a Title, MappingOpts, Dataset flags and an
		/// Append setting; the combo box lists them in this order.
		/// </summary>
		ArrayList m_input;
		ArrayList m_columnheaders;
		Ewizdialogout m_output;
		string m_filename;
		string m_fnamewpath;
		FileStream m_fp;
		/// <summary>
		/// True until the first OnSetActive has built m_output and auto-mapped the headers; later
		/// activations keep the existing output.
		/// </summary>
		bool m_first;
		/// <summary>
		/// Parallel lists filled in OnLoad: m_map_string[i] holds the title of input i and
		/// m_map_int[i] its index, read back by GetIntFromName.
		/// </summary>
		ArrayList m_map_string;
		ArrayList m_map_int;
		/// <summary>
		/// Index of the target whose mappings the grid currently shows; OnSelChangeLayer compares
		/// against it to detect a real change.
		/// </summary>
		int m_curlayer;
		bool m_AssignHydroID;
	
		private System.ComponentModel.IContainer components;
		private SourceGrid.Grid m_grid;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ComboBox m_cbxLayer;
		private System.Windows.Forms.CheckBox m_togNoData;
		private ArcHydroGW.Controls.NumEditBox m_edtNoData;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.Button m_btnCancel;
		private System.Windows.Forms.Button m_btnFinish;
		private System.Windows.Forms.Button m_btnBack;
		private CheckBox m_togHydroID;
		private ToolTip toolTipHydroID;

		public FormTextImport2(IApplication a_application, ArrayList vecWizInInput, string filename)
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			m_application = a_application;
			m_first = true;
			m_columnheaders = new ArrayList();
			m_map_string = new ArrayList();
			m_map_int = new ArrayList();
			m_input = vecWizInInput;
			m_filename = filename;
			m_curlayer = 0;
			m_AssignHydroID = false;
		}


		/// <summary>
		/// The file stream, including one handed in through SetFile, is disposed here when the form
		/// is finalized.
		/// </summary>
		~FormTextImport2()
		{
			if (m_application != null)
				m_application = null;
			if (m_fp != null)
			{
				m_fp.Dispose();
				m_fp.Close();
			}
		}

		private void OnLoad(object sender, EventArgs e)
		{
			// input here will be available layers in the map and open tables
			m_cbxLayer.Items.Clear();
			for (int i = 0; i < m_input.Count; i++)
			{
				m_cbxLayer.Items.Add(((Ewizdialogin)m_input[i]).Title);
				m_map_int.Add(i);
				m_map_string.Add(((Ewizdialogin)m_input[i]).Title);
			}
			if (m_input.Count > 0)
			{
				m_cbxLayer.SelectedIndex = 0;
				m_curlayer = 0;
			}
			// OnSetActive must run before the scan, since on its first call it creates m_output
			// and assigns the TextOpts the scan reads; the scan also needs m_fp from SetFile.
			OnSetActive(sender, e);

			ReadInputFileButDontStoreTheValues(m_fnamewpath, ref m_fp, ref m_output);
			m_togHydroID.Checked = m_AssignHydroID;
			AutoMapFromHeaders();
		}

		public IApplication Application
		{
			get { return m_application; }
			set { m_application = value; }
		}
		
		public ArrayList Data
		{
			set { m_data = value; }
		}

		public EWizTextOpts TextOpts
		{
			set { m_textopts = value; }
		}

		private void OnTogNoData(object sender, EventArgs e)
		{
			// Runs on the checkbox Click; the flag goes straight into the text options, and the
			// value box is enabled only while it is checked.
			m_textopts.nodata = m_togNoData.Checked;
			if (m_togNoData.Checked)
			{
				m_edtNoData.Enabled = true;
			}
			else
			{
				m_edtNoData.Enabled = false;
			}
		}

		private void OnEdtNodata(object sender, EventArgs e)
		{
			// Runs on every text change, so nodatavalue follows the box as the user types;
			// OnClickFinish copies it once more.
			m_textopts.nodatavalue = m_edtNoData.Value;
		}

		/// <summary>
		/// Lays out the preview: row 0 holds one combo-box cell per file column listing the current
		/// target's options, row 1 the header, later rows the data, with column 0 fixed for labels.
		/// All cells from row 1 down are reset to empty strings for SetUpSS to fill.
		/// </summary>
		private void InitSS()
		{
			m_grid.BorderStyle = BorderStyle.FixedSingle;

			if ((m_data == null) || (m_data.Count == 0))
				return;

			ArrayList tmp = (ArrayList)m_data[0];

			m_grid.BorderStyle = BorderStyle.FixedSingle;
			m_grid.FixedColumns = 1;

			// With a header row the first string is the header, so rows = strings + 1; e.g. 5
			// strings give rows 0 to 5. Without one, row 1 stays empty and data starts at row 2,
			// needing one more row.
			if (m_textopts.headerrow)
				m_grid.RowsCount = tmp.Count + 1;
			else
				m_grid.RowsCount = tmp.Count + 2;
			
			m_grid.ColumnsCount = m_data.Count + 1;
			m_grid[0, 0] = new SourceGrid.Cells.ColumnHeader("Type");
			m_grid[1, 0] = new SourceGrid.Cells.ColumnHeader("Header");

			if (m_input.Count > 0)
			{
				string val;
				// Options come from the target named by m_output.DataType; an unknown name falls
				// back to input 0 through GetIntFromName.
				ArrayList opts = ((Ewizdialogin)m_input[GetIntFromName(m_output.DataType)]).MappingOpts;
				string[] strarr = new string[opts.Count];
				for (int j = 0; j < opts.Count; j++)
					strarr[j] = (string)opts[j];
				// Type of mapping
				for (int i = 1; i <= m_data.Count; i++)
				{
					SourceGrid.Cells.Editors.ComboBox dlcbx = 
						new SourceGrid.Cells.Editors.ComboBox(typeof(string), 
						strarr, false);
					if (m_grid[0, i] != null)
					{
						// A choice already in the cell is kept across rebuilds, so reactivating
						// the form keeps the user's mapping; an empty cell or "<Not Mapped>" gets
						// the first option.
						val = Convert.ToString(m_grid[0, i].Value);
						if (val.Length == 0 || val == "<Not Mapped>")
							val = strarr[0];
					}
					else
						val = strarr[0];

					m_grid[0, i] = new 
						SourceGrid.Cells.Cell(val, dlcbx);
				}
			}
			else
			{
				// With no targets every column only offers "<Not Mapped>".
				string[] notmapped = { "<Not Mapped>" };
				for (int i = 1; i <= m_data.Count; i++)
				{
					SourceGrid.Cells.Editors.ComboBox dlcbx =
						new SourceGrid.Cells.Editors.ComboBox(typeof(string),
						notmapped, false);
					m_grid[0, i] = new 
						SourceGrid.Cells.Cell(notmapped[0], dlcbx);
				}
			}

			// initialize the rest of the cells to be empty strings
			for (int i = 1; i < m_grid.RowsCount; i++)
				for (int j = 1; j < m_grid.ColumnsCount; j++)
					m_grid[i, j] = new SourceGrid.Cells.Cell("");

			m_grid.AutoSizeCells();
			m_grid.AutoStretchColumnsToFitWidth = true;
			m_grid.Columns.StretchToFit();

			return;
		}

		/// <summary>
		/// Copies column i-1 of m_data into grid column i; string j-1 goes to row j with a header
		/// row or row j+1 without, matching the row counts InitSS set. Each column is read for as
		/// many strings as the first column holds.
		/// </summary>
		private void SetUpSS()
		{
			if ((m_data == null) || (m_data.Count == 0))
				return;

			ArrayList tmp = (ArrayList)m_data[0];

			for (int i = 1; i <= m_data.Count; i++)
			{
				ArrayList vec = (ArrayList)m_data[i-1];

				for (int j = 1; j < tmp.Count+1; j++)
				{
					if (m_textopts.headerrow == true)
					{
						string val = (string)vec[j-1];
						m_grid[j, i].Value = val;
					}
					else
					{
						string val = (string)vec[j-1];
						m_grid[j+1, i].Value = val;
					}
				}
			}

			m_grid.AutoSizeCells();
			m_grid.AutoStretchColumnsToFitWidth = true;
			m_grid.Columns.StretchToFit();
		}

		/// <summary>
		/// Scans the data lines once to find the extent of the columns mapped to "X" and "Y", then
		/// hands the box to a_output.Filter.SetAreaBounds; no values are kept. Any cell that fails
		/// to parse as a number sets err, ending the scan after the current line. It returns true
		/// in every case.
		/// </summary>
		public bool ReadInputFileButDontStoreTheValues(
			string a_filename, 
			ref FileStream a_fp, 
			ref Ewizdialogout a_output)
		{
			bool err = false;
			double val;
			// defaults in case the user didn't specify min/max...
			double minx = double.MaxValue;
			double miny = double.MaxValue;
			double maxx = double.MinValue;
			double maxy = double.MinValue;

			int startrow, endrow, nocol;
			int a, b, j;
			string tmp;

			Pt3d pt = new Pt3d(0.0, 0.0, 0.0);

			long cur_fpos;
			cur_fpos = a_fp.Position;
			a_fp.Position = 0;
			StreamReader file = new StreamReader(a_fp);
			a_fp.Position = cur_fpos;

			// a counts the lines skipped before data: firstrow with a header row, firstrow - 1
			// without, so firstrow 3 skips three lines or two. With a header the line count from
			// NumberOfImportLines is reduced by one, as the header is not data.
			if (a_output.TextOpts.headerrow)
			{
				startrow = a_output.TextOpts.firstrow + 1;
				a = startrow - 1;
				endrow = a_output.TextOpts.NumberOfImportLines(out startrow) - 1;
			}
			else
			{
				startrow = a_output.TextOpts.firstrow;
				a = startrow - 1;
				endrow = a_output.TextOpts.NumberOfImportLines(out startrow);
			}

			ArrayList pts = new ArrayList();
			// One point per expected data line; X and Y stay 0 until a mapped column fills them.
			for (int i = 0; i < endrow; i++)
				pts.Add(new Pt3d(0.0, 0.0, 0.0));

			nocol = a_output.TextOpts.NumberOfImportColumns(ref a_fp);

			// A file with no data lines only gets a message; the scan still runs.
			if (pts.Count < 1)
				MessageBox.Show("Error reading file:  " + 
					a_filename, "Error", 
					MessageBoxButtons.OK, 
					MessageBoxIcon.Error);

			b = 0;
			// b++ < a runs the body exactly a times, and a read is skipped once the file has
			// ended.
			while (b++ < a)
				if (file.Peek() >= 0)
					tmp = file.ReadLine();

			bool bToggle = false;
			IStatusBar ipStatusBar = null;
			IProgressBar ipProgBar = null;
			// Progress is shown on the application's status bar only when an application is set;
			// bToggle records that for every later progress call.
			if (m_application != null)
			{
				bToggle = true;
				ipStatusBar = m_application.StatusBar;
				ipProgBar = ipStatusBar.ProgressBar;
				tmp = "Reading file to determine minimum/maximum X and Y values.";
				ipStatusBar.ShowProgressBar(tmp, 0, endrow, 1, true);
			}
			else
			{
				bToggle = false;
				ipStatusBar = null;
			}
			
			j = 1;
			// j is the 1-based number of the line going into pts[j-1]; the loop stops at end of
			// file, after a parse error, or once endrow lines are read.
			while (file.Peek() >= 0 && err == false)
			{
				tmp = file.ReadLine();
				string rest = tmp;
				// Each of the nocol columns is cut from the line by ReadColumn, which passes back
				// the remainder in rest; columns mapped to neither X nor Y are still parsed to
				// check they are numbers.
				for (int i = 0; i < nocol; i++)
				{
					Ewizoutarray arr = (Ewizoutarray)a_output.Array[i];
					string col = "";
					a_output.TextOpts.ReadColumn(tmp, ref rest, ref col, i);

					if (arr.Mapped == "X")
					{
						try
						{
							val = double.Parse(col, System.Globalization.NumberStyles.Float);
							Pt3d ptx = (Pt3d)pts[j-1];
							ptx.X = val;
							pts[j-1] = ptx;
						}
						catch
						{
							err = true;
						}
					}
					else if (arr.Mapped == "Y")
					{
						try
						{
							val = double.Parse(col, System.Globalization.NumberStyles.Float);
							Pt3d pty = (Pt3d)pts[j-1];
							pty.Y = val;
							pts[j-1] = pty;
						}
						catch
						{
							err = true;
						}
					}
					else
						try
						{
							val = double.Parse(col, System.Globalization.NumberStyles.Float);
						}
						catch
						{
							err = true;
						}
				}
				j++;
				if (j > endrow)
					break;

				if (bToggle)
				{
					if (ipStatusBar != null)
						ipStatusBar.StepProgressBar();
				}
			}
			if (bToggle)
			{
				if (ipStatusBar != null)
					ipStatusBar.HideProgressBar();
			}

			endrow = j - 1;

			if (bToggle)
			{
				if (ipStatusBar != null)
				{
					tmp = "Computing minimum/maximum X and Y.";
					ipStatusBar.ShowProgressBar(tmp, 0, endrow, 1, true);
				}
			}


			// Starting from MaxValue and MinValue, the first point sets all four bounds and later
			// points only widen them.
			for (int i = 0; i <= endrow && i < pts.Count; i++)
			{
				Pt3d pt3d = (Pt3d)pts[i];
				minx = Math.Min(pt3d.X, minx);
				miny = Math.Min(pt3d.Y, miny);
				maxx = Math.Max(pt3d.X, maxx);
				maxy = Math.Max(pt3d.Y, maxy);
				if (bToggle)
				{
					if (ipStatusBar != null)
						ipStatusBar.StepProgressBar();
				}
			}
			if (bToggle)
			{
				if (ipStatusBar != null)
					ipStatusBar.HideProgressBar();
			}

			// Argument order is x min, x max, y min, y max.
			a_output.Filter.SetAreaBounds(minx, maxx, miny, maxy);

			return true;
		}

		/// <summary>
		/// An empty path or a null stream leaves the stored one unchanged, so the call can update
		/// just the name.
		/// </summary>
		public void SetFile(string a_filename, string a_fnamewpath, ref FileStream a_fp)
		{
			m_filename = a_filename;
			if (a_fnamewpath != "")
				m_fnamewpath = a_fnamewpath;
			if (a_fp != null)
				m_fp = a_fp;
		}

		public void SetInput(ArrayList a_input)
		{
			m_input = a_input;
		}

		public Ewizdialogout Output
		{
			get
			{
				return m_output;
			}
			set
			{
				m_output = value;
			}
		}

		public bool AssignHydroID
		{
			get { return m_AssignHydroID; }
		}

		public void SetData(ArrayList a_data)
		{
			m_data = a_data;
		}

		public void SetTextOpts(ref EWizTextOpts opts)
		{
			m_textopts = opts;
		}

		/// <summary>
		/// Runs from OnLoad and on every Activated event. It rebuilds the header list and the grid
		/// each time, but builds m_output and auto-maps headers only on the first call.
		/// </summary>
		private void OnSetActive(object sender, EventArgs e)
		{
			if (m_first == true)
			{
				// set up the globals to the proper settings...
				Ewizdialogout eout = new Ewizdialogout(m_data.Count);
				m_output = eout;

				if (m_input.Count != 0)
					m_output.DataType = ((Ewizdialogin)m_input[0]).Title;

				// GetIntFromName returns 0 for an unknown name, so with no inputs the index is 0
				// and this guard skips the lookup.
				if (m_input.Count > GetIntFromName(m_output.DataType))
					m_output.Append = ((Ewizdialogin)m_input[GetIntFromName(m_output.DataType)]).Append;

				m_output.Name = m_filename;
			}

			// set up the ouput arrays (used to store what the columns are mapped to)
			if (m_data.Count != m_output.Array.Count)
			{
				Ewizdialogout tmp = new Ewizdialogout(m_data.Count);
				m_output.Array = tmp.Array;
			}

			m_columnheaders.Clear();
			// Header texts feed AutoMapFromHeaders; without a header row each column gets an empty
			// string, which matches only an empty option.
			if (m_textopts.headerrow)
			{
				for (int i = 0; i < m_data.Count; i++)
				{
					ArrayList vec = (ArrayList)m_data[i];
					m_columnheaders.Add((string)vec[0]);
				}
			}
			else
				for (int i = 0; i < m_data.Count; i++)
					m_columnheaders.Add("");

			// Initialize the spreadsheet
			InitSS();
			SetUpSS();

			if (m_first == true)
			{
				AutoMapFromHeaders();
				m_first = false;
			}

			if (m_textopts.nodata)
				m_edtNoData.Enabled = true;
			else
				m_edtNoData.Enabled = false;

			m_togHydroID.Checked = m_AssignHydroID;
			// The output carries the current text options, so the file scan and the Output
			// property see the same settings.
			m_output.TextOpts = m_textopts;
		}

		/// <summary>
		/// Finds the input index for a title by linear search of the lists filled in OnLoad; the
		/// first match wins for duplicate titles, and an unknown title gives 0.
		/// </summary>
		private int GetIntFromName(string name)
		{
			for (int i = 0; i < m_map_string.Count; i++)
			{
				if ((string)m_map_string[i] == name)
				{
					return (int)m_map_int[i];
				}
			}
			return 0;
		}

		/// <summary>
		/// Returns false when a mapping option is used by more than one column, e.g. two columns on
		/// the same non-vector option give cnt 2. Option 0 and options whose Dataset flag is true
		/// are not checked, and vector or scalar columns don't count. It reads m_output.Array, so
		/// grid choices must be copied there first.
		/// </summary>
		private bool CheckForDoubleMapping()
		{
			// Check for multiple mapping of critical columns
			int cnt, i, j, size;

			Ewizdialogin currentVal = (Ewizdialogin)m_input[GetIntFromName(m_output.DataType)];

			size = currentVal.MappingOpts.Count;
			for (i = 1; i < size; i++)
			{
				cnt = 0;

				// Only check the mapping type if the number of columns is
				// non-infinite
				if ((bool)currentVal.Dataset[i] == false)
				{
					string mapopt = (string)currentVal.MappingOpts[i];

					for (j = 0; j < m_data.Count; j++)
					{
						if (((Ewizoutarray)m_output.Array[j]).Mapped == mapopt)
						{
							// Vector and scalar columns may be mapped more than once
							if (!(mapopt == "Vector X" ||
								mapopt == "Vector Y" ||
								mapopt == "Vector Magnitude" ||
								mapopt == "Vector Direction" ||
								mapopt == "Scalar data"))
								cnt++;
						}
					}
				}

				if (cnt > 1) 
					return false;
			}

			return true;
		}

		private void OnBtnCancel(object sender, EventArgs e)
		{
			DialogResult = DialogResult.Cancel;
		}

		/// <summary>
		/// Setting DialogResult first doesn't end the handler; the rest still runs before the modal
		/// dialog closes. Grid column i+1 holds the choice for file column i.
		/// </summary>
		private void OnClickFinish(object sender, EventArgs e)
		{
			DialogResult = DialogResult.OK;			
			m_output.SelectedItem = m_cbxLayer.SelectedIndex;
			for (int i = 0; i < m_data.Count; i++)
				((Ewizoutarray)m_output.Array[i]).Mapped = m_grid[0, i + 1].DisplayText;
			// A name found as a layer gets OutputType 0 even if a table has the same name; 1 means
			// a table and -1 neither.
			if (IsFeatureLayer(m_cbxLayer.Text))
				m_output.OutputType = 0;
			else if (IsTable(m_cbxLayer.Text))
				m_output.OutputType = 1;
			else
				m_output.OutputType = -1;
			m_textopts.nodatavalue = m_edtNoData.Value;

			// AssignHydroID reports the checkbox as of Finish; OnSetActive sets the box back from
			// this field on each activation.
			m_AssignHydroID = m_togHydroID.Checked;
		}

		private void OnClickBack(object sender, EventArgs e)
		{
			// Abort is the result for Back, so the caller can tell it from Cancel.
			Visible = false;
			DialogResult = DialogResult.Abort;
		}

		/// <summary>
		/// True when the name resolves to a layer in an IMxDocument or ISxDocument; with no
		/// application or another document type it returns false. The document reference is
		/// released with Marshal.ReleaseComObject after the lookup.
		/// </summary>
		private bool IsFeatureLayer(string a_name)
		{
			if (m_application == null)
				return false;
			IMxDocument ipMxDoc = null;
			ISxDocument ipSxDoc = null;
			if (m_application.Document is IMxDocument)
				ipMxDoc = (IMxDocument)m_application.Document;
			else if (m_application.Document is ISxDocument)
				ipSxDoc = (ISxDocument)m_application.Document;
			else
				return false;
			if (ipMxDoc != null)
			{
				ILayer layer;
				LayersAndTables layertbl = new LayersAndTables();
				layer = layertbl.GetLayerFromName(a_name, ipMxDoc);
				Marshal.ReleaseComObject(ipMxDoc);
				if (layer != null)
					return true;
			}
			else
			{
				ILayer layer;
				LayersAndTables layertbl = new LayersAndTables();
				layer = layertbl.GetLayerFromName(a_name, ipSxDoc);
				Marshal.ReleaseComObject(ipSxDoc);
				if (layer != null)
					return true;
			}
			return false;
		}

		/// <summary>
		/// Same document handling as IsFeatureLayer, but asks LayersAndTables for a table of that
		/// name.
		/// </summary>
		private bool IsTable(string a_name)
		{
			if (m_application == null)
				return false;
			IMxDocument ipMxDoc = null;
			ISxDocument ipSxDoc = null;
			ITable table = null;
			if (m_application.Document is IMxDocument)
				ipMxDoc = (IMxDocument)m_application.Document;
			else if (m_application.Document is ISxDocument)
				ipSxDoc = (ISxDocument)m_application.Document;
			else
				return false;
			if (ipMxDoc != null)
			{
				LayersAndTables layertbl = new LayersAndTables();
				table = layertbl.GetTableFromName(a_name, ipMxDoc);
				Marshal.ReleaseComObject(ipMxDoc);
			}
			else
			{
				LayersAndTables layertbl = new LayersAndTables();
				table = layertbl.GetTableFromName(a_name, ipSxDoc);
				Marshal.ReleaseComObject(ipSxDoc);
			}
			if (table != null)
				return true;
			return false;
		}

		/// <summary>
		/// Runs on SelectionChangeCommitted, which WinForms raises only for a user's choice, so
		/// setting SelectedIndex in OnLoad doesn't trigger it.
		/// </summary>
		private void OnSelChangeLayer(object sender, EventArgs e)
		{
			if (m_curlayer != m_cbxLayer.SelectedIndex)
			{
				// save the mapping
				for (int i = 0; i < m_data.Count; i++)
				{
					((Ewizoutarray)m_output.Array[i]).Mapped = m_grid[0, i + 1].DisplayText;
					m_grid[0, i + 1].Value = "";
				}

				((Ewizdialogin)m_input[GetIntFromName(m_output.DataType)]).Append = m_output.Append;

				m_curlayer = m_cbxLayer.SelectedIndex;
				m_output.DataType = ((Ewizdialogin)m_input[m_curlayer]).Title;

				m_output.Append = ((Ewizdialogin)m_input[GetIntFromName(m_output.DataType)]).Append;

				InitSS();
				SetUpSS();
				AutoMapFromHeaders();
			}
		}

		/// <summary>
		/// Sets a column's type cell to any mapping option whose text equals the column header
		/// exactly, case included; columns with no match keep their current choice. Any exception
		/// while setting a cell is swallowed.
		/// </summary>
		private void AutoMapFromHeaders()
		{

			if (m_input.Count > 0)
			{
				ArrayList opts = ((Ewizdialogin)m_input[GetIntFromName(m_output.DataType)]).MappingOpts;
				string[] strarr = new string[opts.Count];
				for (int i = 0; i < opts.Count; i++)
					strarr[i] = (string)opts[i];

				for (int i = 0; i < m_columnheaders.Count; i++)
				{
					string colhead = (string)m_columnheaders[i];
					for (int j = 0; j < opts.Count; j++)
					{
						string mapopt = strarr[j];
						if (string.Compare(colhead, mapopt, false) == 0)
						{
							try
							{
								if (m_grid.RowsCount > 0)
									if (m_grid.RowsCount >= i + 1)
										m_grid[0, i + 1].Value = mapopt;
							}
							catch (Exception)
							{
							}
						}
					}

				}
				m_grid.AutoSizeCells();
				m_grid.AutoStretchColumnsToFitWidth = true;
				m_grid.Columns.StretchToFit();
			}

		}


		#region Windows Form Designer generated code (Edit this using the Form Editor not the code editor)

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// Only designer components are disposed here; the file stream is left to the
			// finalizer.
			if (disposing)
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormTextImport2));
			this.m_grid = new SourceGrid.Grid();
			this.label1 = new System.Windows.Forms.Label();
			this.m_cbxLayer = new System.Windows.Forms.ComboBox();
			this.m_togNoData = new System.Windows.Forms.CheckBox();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.m_btnCancel = new System.Windows.Forms.Button();
			this.m_btnFinish = new System.Windows.Forms.Button();
			this.m_btnBack = new System.Windows.Forms.Button();
			this.m_edtNoData = new ArcHydroGW.Controls.NumEditBox();
			this.m_togHydroID = new System.Windows.Forms.CheckBox();
			this.toolTipHydroID = new System.Windows.Forms.ToolTip(this.components);
			this.groupBox1.SuspendLayout();
			this.SuspendLayout();
			// 
			// m_grid
			// 
			this.m_grid.Location = new System.Drawing.Point(6, 19);
			this.m_grid.Name = "m_grid";
			this.m_grid.OptimizeMode = SourceGrid.CellOptimizeMode.ForRows;
			this.m_grid.SelectionMode = SourceGrid.GridSelectionMode.Row;
			this.m_grid.Size = new System.Drawing.Size(791, 273);
			this.m_grid.TabIndex = 0;
			this.m_grid.TabStop = true;
			this.m_grid.ToolTipText = "";
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(10, 13);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(128, 13);
			this.label1.TabIndex = 1;
			this.label1.Text = "Create Features/Rows in:";
			// 
			// m_cbxLayer
			// 
			this.m_cbxLayer.FormattingEnabled = true;
			this.m_cbxLayer.Location = new System.Drawing.Point(13, 29);
			this.m_cbxLayer.Name = "m_cbxLayer";
			this.m_cbxLayer.Size = new System.Drawing.Size(145, 21);
			this.m_cbxLayer.TabIndex = 2;
			this.m_cbxLayer.SelectionChangeCommitted += new System.EventHandler(this.OnSelChangeLayer);
			// 
			// m_togNoData
			// 
			this.m_togNoData.AutoSize = true;
			this.m_togNoData.Location = new System.Drawing.Point(13, 57);
			this.m_togNoData.Name = "m_togNoData";
			this.m_togNoData.Size = new System.Drawing.Size(84, 17);
			this.m_togNoData.TabIndex = 3;
			this.m_togNoData.Text = "No data flag";
			this.m_togNoData.UseVisualStyleBackColor = true;
			this.m_togNoData.Click += new System.EventHandler(this.OnTogNoData);
			// 
			// groupBox1
			// 
			this.groupBox1.Controls.Add(this.m_grid);
			this.groupBox1.Location = new System.Drawing.Point(13, 83);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(803, 298);
			this.groupBox1.TabIndex = 7;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "File preview";
			// 
			// m_btnCancel
			// 
			this.m_btnCancel.Location = new System.Drawing.Point(741, 390);
			this.m_btnCancel.Name = "m_btnCancel";
			this.m_btnCancel.Size = new System.Drawing.Size(75, 23);
			this.m_btnCancel.TabIndex = 8;
			this.m_btnCancel.Text = "Cancel";
			this.m_btnCancel.UseVisualStyleBackColor = true;
			this.m_btnCancel.Click += new System.EventHandler(this.OnBtnCancel);
			// 
			// m_btnFinish
			// 
			this.m_btnFinish.Location = new System.Drawing.Point(645, 390);
			this.m_btnFinish.Name = "m_btnFinish";
			this.m_btnFinish.Size = new System.Drawing.Size(75, 23);
			this.m_btnFinish.TabIndex = 9;
			this.m_btnFinish.Text = "Finish";
			this.m_btnFinish.UseVisualStyleBackColor = true;
			this.m_btnFinish.Click += new System.EventHandler(this.OnClickFinish);
			// 
			// m_btnBack
			// 
			this.m_btnBack.Location = new System.Drawing.Point(569, 390);
			this.m_btnBack.Name = "m_btnBack";
			this.m_btnBack.Size = new System.Drawing.Size(75, 23);
			this.m_btnBack.TabIndex = 10;
			this.m_btnBack.Text = "< Back";
			this.m_btnBack.UseVisualStyleBackColor = true;
			this.m_btnBack.Click += new System.EventHandler(this.OnClickBack);
			// 
			// m_edtNoData
			// 
			this.m_edtNoData.Location = new System.Drawing.Point(104, 57);
			this.m_edtNoData.MaxVal = 3.402823E+38F;
			this.m_edtNoData.MinVal = -3.402823E+38F;
			this.m_edtNoData.Name = "m_edtNoData";
			this.m_edtNoData.Size = new System.Drawing.Size(57, 20);
			this.m_edtNoData.TabIndex = 4;
			this.m_edtNoData.Text = "-999.0";
			this.m_edtNoData.ToValidate = ArcHydroGW.Controls.ValidateType.Float;
			this.m_edtNoData.Value = -999F;
			this.m_edtNoData.TextChanged += new System.EventHandler(this.OnEdtNodata);
			// 
			// m_togHydroID
			// 
			this.m_togHydroID.AutoSize = true;
			this.m_togHydroID.Location = new System.Drawing.Point(168, 57);
			this.m_togHydroID.Name = "m_togHydroID";
			this.m_togHydroID.Size = new System.Drawing.Size(163, 17);
			this.m_togHydroID.TabIndex = 11;
			this.m_togHydroID.Text = "Automatically assign HydroID";
			this.toolTipHydroID.SetToolTip(this.m_togHydroID, "Automatically assigns a HydroID (Arc Hydro) to the table\r\nor features after the te" +
                    "xt file is imported.  The Arc Hydro\r\ntoolbox (surface water) needs to be loaded " +
                    "in order to\r\nassign HydroID values.");
			this.m_togHydroID.UseVisualStyleBackColor = true;
			// 
			// FormTextImport2
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(828, 425);
			this.Controls.Add(this.m_togHydroID);
			this.Controls.Add(this.m_btnBack);
			this.Controls.Add(this.m_btnFinish);
			this.Controls.Add(this.m_btnCancel);
			this.Controls.Add(this.groupBox1);
			this.Controls.Add(this.m_edtNoData);
			this.Controls.Add(this.m_togNoData);
			this.Controls.Add(this.m_cbxLayer);
			this.Controls.Add(this.label1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Name = "FormTextImport2";
			this.Text = "File Import Wizard - Step 2 of 2";
			this.Load += new System.EventHandler(this.OnLoad);
			this.Activated += new System.EventHandler(this.OnSetActive);
			this.groupBox1.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
