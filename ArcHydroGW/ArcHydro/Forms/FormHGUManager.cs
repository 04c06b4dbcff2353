using System;
using System.Collections;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using SourceGrid;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.CartoUI;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.DisplayUI;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ArcHydroGW.ArcHydro.Forms
{
	/// <summary>
	/// Summary description for FormHGUManager.
	/// </summary>
	public class FormHGUManager : System.Windows.Forms.Form
	{
		// Private Members
		private System.ComponentModel.IContainer components;
		private Grid m_gridData;
		private System.Windows.Forms.Button btnSetup;
		private Grid m_gridLayers;
		private System.Windows.Forms.Button btnApply;
		private System.Windows.Forms.Button btnExit;

		private IApplication m_application = null;
		private string m_szTable;
		private string m_szIDField;
		private string m_szNameField;
		private ArrayList m_ValidLayers;
		private int[] m_HGUIDs;
		private string[] m_HGUNames;
		private ArrayList m_Colors;
		private Color m_color;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components !=  null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormHGUManager));
			this.m_gridData = new SourceGrid.Grid();
			this.btnSetup = new System.Windows.Forms.Button();
			this.m_gridLayers = new SourceGrid.Grid();
			this.btnApply = new System.Windows.Forms.Button();
			this.btnExit = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// m_gridData
			// 
			this.m_gridData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.m_gridData.Location = new System.Drawing.Point(13, 13);
			this.m_gridData.Name = "m_gridData";
			this.m_gridData.OptimizeMode = SourceGrid.CellOptimizeMode.ForRows;
			this.m_gridData.SelectionMode = SourceGrid.GridSelectionMode.Row;
			this.m_gridData.Size = new System.Drawing.Size(267, 134);
			this.m_gridData.TabIndex = 0;
			this.m_gridData.TabStop = true;
			this.m_gridData.ToolTipText = "";
			// 
			// btnSetup
			// 
			this.btnSetup.Location = new System.Drawing.Point(13, 281);
			this.btnSetup.Name = "btnSetup";
			this.btnSetup.Size = new System.Drawing.Size(75, 23);
			this.btnSetup.TabIndex = 1;
			this.btnSetup.Text = "Setup";
			this.btnSetup.UseVisualStyleBackColor = true;
			this.btnSetup.Click += new System.EventHandler(this.OnClickSetup);
			// 
			// m_gridLayers
			// 
			this.m_gridLayers.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.m_gridLayers.Location = new System.Drawing.Point(13, 153);
			this.m_gridLayers.Name = "m_gridLayers";
			this.m_gridLayers.OptimizeMode = SourceGrid.CellOptimizeMode.ForRows;
			this.m_gridLayers.SelectionMode = SourceGrid.GridSelectionMode.Row;
			this.m_gridLayers.Size = new System.Drawing.Size(267, 116);
			this.m_gridLayers.TabIndex = 2;
			this.m_gridLayers.TabStop = true;
			this.m_gridLayers.ToolTipText = "";
			// 
			// btnApply
			// 
			this.btnApply.Location = new System.Drawing.Point(123, 281);
			this.btnApply.Name = "btnApply";
			this.btnApply.Size = new System.Drawing.Size(75, 23);
			this.btnApply.TabIndex = 3;
			this.btnApply.Text = "Apply";
			this.btnApply.UseVisualStyleBackColor = true;
			this.btnApply.Click += new System.EventHandler(this.OnClickApply);
			// 
			// btnExit
			// 
			this.btnExit.Location = new System.Drawing.Point(204, 281);
			this.btnExit.Name = "btnExit";
			this.btnExit.Size = new System.Drawing.Size(75, 23);
			this.btnExit.TabIndex = 4;
			this.btnExit.Text = "Exit";
			this.btnExit.UseVisualStyleBackColor = true;
			this.btnExit.Click += new System.EventHandler(this.OnClickExit);
			// 
			// FormHGUManager
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(292, 316);
			this.Controls.Add(this.btnExit);
			this.Controls.Add(this.btnApply);
			this.Controls.Add(this.m_gridLayers);
			this.Controls.Add(this.btnSetup);
			this.Controls.Add(this.m_gridData);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "FormHGUManager";
			this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
			this.Text = "HGU Color Manager";
			this.Load += new System.EventHandler(this.OnLoad);
			this.ResumeLayout(false);

		}
		#endregion

		public FormHGUManager(IApplication a_application, string a_table, string a_idfield, 
			string a_namefield, ArrayList a_colors)
		{
			InitializeComponent();

			m_application = a_application;
			m_szTable = a_table;
			m_szIDField = a_idfield;
			m_szNameField = a_namefield;
			m_ValidLayers = new ArrayList();
			// The caller's list is kept by reference, so colour edits made here change that same
			// list even when the dialog is closed with Exit.
			m_Colors = a_colors;
			if (m_Colors == null)
			{
				m_Colors = new ArrayList();
			}
			this.CenterToParent();
		}

		/// <summary>
		/// Drops the application reference when the form is finalized; the application object is
		/// shared with the command that opened the form, so it is not released.
		/// </summary>
		~FormHGUManager()
		{
			if (m_application != null)
				m_application = null;
		}

		// Control Events
		private void OnClickSetup(object sender, EventArgs e)
		{
			int i;

			FormHGUSetup dlgSetup = new FormHGUSetup(m_application, m_szTable, m_szIDField, m_szNameField);

			// Show Setup form
			if (dlgSetup.ShowDialog() == DialogResult.OK)
			{
				// Get Setup Results
				dlgSetup.GetSetupResults(out m_szTable, out m_szIDField, out m_szNameField);

				// Update
				SetupHGUGrid();
				// Both grids are rebuilt before the colour list is resized. Buttons for rows past
				// the old colour count therefore show their own default colour.
				SetupLayersGrid();

				// Fix the colors if the number of IDs has changed
				for (i = m_Colors.Count; i < m_HGUIDs.Length; i++)
				{
					// New Colors Added must be black
					Color tcolor = Color.Black;
					m_Colors.Add(tcolor);
				}
				// Reduce the colors ArrayList depending on the number of IDs
				if (m_Colors.Count > m_HGUIDs.Length)
				{
					// Colors Must Be Removed
					m_Colors.RemoveRange(m_HGUIDs.Length, m_Colors.Count - m_HGUIDs.Length);
				}
			}
		}

		private void OnClickApply(object sender, EventArgs e)
		{
			ApplySymbology();
			// Setting DialogResult on a modal form closes it. The caller then reads
			// GetTableResults.
			DialogResult = DialogResult.OK;
		}

		private void OnClickExit(object sender, EventArgs e)
		{
			DialogResult = DialogResult.Cancel;
		}

		// Function to actually apply the HGU symbology to the
		//  checked feature layers
		void ApplySymbology()
		{
			int i;
			bool bApply;
			// Loop through the layers checked and apply the color renderer
			for (i = 0; i < m_ValidLayers.Count; i++)
			{
				ILayer pLayer = (ILayer)m_ValidLayers[i];
				IFeatureLayer pFeatureLayer = (IFeatureLayer)pLayer;
				// Grid row i+1 holds m_ValidLayers[i], because row 0 is the header. This only
				// holds while SetupLayersGrid builds the rows in m_ValidLayers order.
				bApply = (bool)m_gridLayers[i+1, 0].Value;
				if (pFeatureLayer != null)
				{
					if (bApply == true)
					{
						// Get GeoFeatureLayer Interface
						IGeoFeatureLayer geoLayer = pFeatureLayer as IGeoFeatureLayer;
					
						IFeatureClass pFC = pFeatureLayer.FeatureClass;
						IFeatureCursor csrFeatureClass = pFC.Search(null, false);
						Marshal.ReleaseComObject(csrFeatureClass);
						IRandomColorRamp rampColor = new RandomColorRampClass();
						rampColor.MinSaturation = 25;
						rampColor.MaxSaturation = 65;
						rampColor.MinValue = 33;
						rampColor.MaxValue = 90;
						rampColor.StartHue = 5;
						rampColor.EndHue = 225;
						rampColor.UseSeed = true;
						rampColor.Seed = 42;
						IUniqueValueRenderer uvrRenderer = new UniqueValueRendererClass();
						uvrRenderer.FieldCount = 1;
						uvrRenderer.set_Field(0, m_szIDField);
						// Set Renderer Symbols
						Color defaultColor = Color.Black;
						// A null index and no colour give a default symbol that keeps the
						// library's default colour, sized from the layer's current default symbol
						// when one exists.
						uvrRenderer.DefaultSymbol = GetSymbol(pFeatureLayer, pFC, false, defaultColor, -1);
						uvrRenderer.UseDefaultSymbol = true;
						for (int j = 0; j < m_HGUIDs.Length; j++)
						{
							// One colour per ID, in the same order as m_HGUIDs; an ID past the stored
							// colours gets black.
							Color color = j < m_Colors.Count ? (Color)m_Colors[j] : Color.Black;
							// Add Value
							ISymbol pSymbol = GetSymbol(pFeatureLayer, pFC, true, color, j);
							// The value key and its label are both the ID text, so the legend
							// shows IDs rather than unit names.
							uvrRenderer.AddValue(m_HGUIDs[j].ToString(), "HGUID", pSymbol);
							uvrRenderer.set_Label(m_HGUIDs[j].ToString(), m_HGUIDs[j].ToString());
							uvrRenderer.set_Symbol(m_HGUIDs[j].ToString(), pSymbol);
						}
						uvrRenderer.ColorScheme = "Custom";
						uvrRenderer.set_FieldType(0, true);
	
						// Set Renderer and Display Field
						geoLayer.Renderer = uvrRenderer as IFeatureRenderer;
						geoLayer.DisplayField = m_szIDField;
						// Update the layer property page 
						IRendererPropertyPage propPage = new UniqueValuePropertyPageClass();
						geoLayer.RendererPropertyPageClassID = propPage.ClassID;

						// Refresh view
						if (m_application.Document is IMxDocument)
						{
							IMxDocument pMxDoc = (IMxDocument) m_application.Document;
							pMxDoc.ActiveView.ContentsChanged();
							pMxDoc.UpdateContents();
							pMxDoc.ActiveView.Refresh();

							Marshal.ReleaseComObject(pMxDoc);
						}
						else if (m_application.Document is ISxDocument)
						{
							ISxDocument pSxDoc = (ISxDocument) m_application.Document;
							// Refresh
							pSxDoc.UpdateContents();
							pSxDoc.Scene.SceneGraph.RefreshViewers();
							IActiveView activeView = (IActiveView)pSxDoc.Scene;
							activeView.PartialRefresh(esriViewDrawPhase.esriViewGeography, 
								pFeatureLayer, null);

							Marshal.ReleaseComObject(pSxDoc);
						}
					}
				}
			}
		}

		/// <summary>
		/// Builds a simple marker, line or fill symbol that matches the feature class shape type.
		/// When the layer already has a unique-value renderer, size or width is taken from its
		/// default symbol, or from its symbol at idx. Returns null for shape types not listed, or
		/// when any step throws.
		/// </summary>
		private ISymbol GetSymbol(IFeatureLayer pFL, IFeatureClass pFC, bool bColor, Color a_color, int idx)
		{
			ISymbol ret = null;
			IRgbColor pColor = null;
			
			try
			{
				// Get GeoFeatureLayer Interface
				IGeoFeatureLayer geoLayer = pFL as IGeoFeatureLayer;
				IFeatureRenderer pFR = geoLayer.Renderer;
				IUniqueValueRenderer pUVR = null;
				ISymbol pSymb = null;
				if (pFR is IUniqueValueRenderer)
				{
					pUVR = (IUniqueValueRenderer) pFR;
					pSymb = pUVR.DefaultSymbol;
					// idx is a position in the layer's current renderer value list. When that list
					// is shorter, the lookup throws and the default symbol is kept.
					if (idx != -1)
					{
						try
						{
							string key = pUVR.get_Value(idx);
							pSymb = pUVR.get_Symbol(key);
						}
						catch (Exception)
						{
							// No key, use default symbol
						}
					}
				}
				if (bColor)
				{
					pColor = new RgbColorClass();
					pColor.Red = a_color.R;
					pColor.Green = a_color.G;
					pColor.Blue = a_color.B;
				}
				// Determine geometry type from feature class
				switch (pFC.ShapeType)
				{
					case esriGeometryType.esriGeometryPoint:
					case esriGeometryType.esriGeometryMultipoint:
					{
						// Handle marker simple renderer
						ISimpleMarkerSymbol pMarkerSymbol = GetSimpleMarkerSymbol(pSymb);
						if (bColor)
						{
							pMarkerSymbol.Color = pColor;
						}
						ret = pMarkerSymbol as ISymbol;
						break;
					}
					case esriGeometryType.esriGeometryPolyline:
					case esriGeometryType.esriGeometryLine:
					case esriGeometryType.esriGeometryCircularArc:
					case esriGeometryType.esriGeometryEllipticArc:
					case esriGeometryType.esriGeometryBezier3Curve:
					case esriGeometryType.esriGeometryRay:
					{
						// Handle line simple renderer
						ISimpleLineSymbol pLineSymbol = GetSimpleLineSymbol(pSymb);
						if (bColor)
						{
							pLineSymbol.Color = pColor;
						}
						ret = pLineSymbol as ISymbol;
						break;
					}
					case esriGeometryType.esriGeometryPolygon:
					case esriGeometryType.esriGeometryMultiPatch:
					case esriGeometryType.esriGeometryRing:
					case esriGeometryType.esriGeometrySphere:
					case esriGeometryType.esriGeometryTriangleFan:
					case esriGeometryType.esriGeometryTriangleStrip:
					case esriGeometryType.esriGeometryTriangles:
					{
						// Handle polygon simple renderer
						ISimpleFillSymbol pFillSymbol = GetSimpleFillSymbol(pSymb);
						if (bColor)
						{
							pFillSymbol.Color = pColor;
						}
						ret = pFillSymbol as ISymbol;
						break;
					}
				}
			}
			catch (Exception)
			{
			}

			return ret;
		}

		ISimpleMarkerSymbol GetSimpleMarkerSymbol(ISymbol pDefSymbol)
		{
			ISimpleMarkerSymbol newSymbol = new SimpleMarkerSymbolClass();
			// A null symbol casts to null and keeps the 4.0 size. A symbol of another kind throws,
			// and GetSymbol's catch turns that into a null result.
			ISimpleMarkerSymbol defSymbol = (ISimpleMarkerSymbol)pDefSymbol;
			double size = 4.0;
			if (defSymbol != null)
			{
				size = defSymbol.Size;
			}
			newSymbol.Size = size;
			newSymbol.Style = esriSimpleMarkerStyle.esriSMSCircle;

			return newSymbol;
		}

		ISimpleLineSymbol GetSimpleLineSymbol(ISymbol pDefSymbol)
		{
			ISimpleLineSymbol newSymbol = new SimpleLineSymbolClass();
			// A null symbol keeps the 2.0 width. A non-line symbol throws, and GetSymbol's catch
			// handles it.
			ISimpleLineSymbol defSymbol = (ISimpleLineSymbol)pDefSymbol;
			double width = 2.0;
			if (defSymbol != null)
			{
				width = defSymbol.Width;
			}
			newSymbol.Style = esriSimpleLineStyle.esriSLSSolid;
			newSymbol.Width = width;

			return newSymbol;
		}

		ISimpleFillSymbol GetSimpleFillSymbol(ISymbol pDefSymbol)
		{
			ISimpleFillSymbol newSymbol = new SimpleFillSymbolClass();
			ISimpleFillSymbol defSymbol = (ISimpleFillSymbol)pDefSymbol;
			double width = 0.0;
			if (defSymbol != null)
			{
				width = defSymbol.Outline.Width;
			}
			newSymbol.Style = esriSimpleFillStyle.esriSFSSolid;
			newSymbol.Outline.Width = 0.4;

			return newSymbol;
		}

		public void GetTableResults(out string a_table, out string a_idfield, out string a_namefield, 
			out ArrayList a_colors)
		{
			a_table = m_szTable;
			a_idfield = m_szIDField;
			a_namefield = m_szNameField;
			a_colors = m_Colors;
		}

		// Setup the HGU side of the grid
		private void SetupHGUGrid ()
		{
			try
			{
				try
				{
					// Free previous resources
					m_gridData.Redim(0, 0);
				}
				catch (ArgumentOutOfRangeException)
				{
					// No Problem
				}
				catch (Exception)
				{
					// Other problem
				}

				GetHGUInfo();

				int i;
				int rowCount = m_HGUIDs.Length;

				// Set Props
				m_gridData.BorderStyle = BorderStyle.FixedSingle;
				m_gridData.FixedColumns = 0;

				// Set Number of Rows and Columns
				m_gridData.RowsCount = rowCount+1;
				m_gridData.ColumnsCount = 3;
				m_gridData.AutoStretchColumnsToFitWidth = true;

				// Set Column Widths and AutoSizes
				m_gridData.Columns[0].Width = 50;
				m_gridData.Columns[0].AutoSizeMode = SourceGrid.AutoSizeMode.MinimumSize;
				m_gridData.Columns[2].Width = 70;
				m_gridData.Columns[2].AutoSizeMode = SourceGrid.AutoSizeMode.MinimumSize;


				// Set Column Names
				m_gridData[0, 0] = new SourceGrid.Cells.ColumnHeader("HGU ID");
				m_gridData[0, 1] = new SourceGrid.Cells.ColumnHeader("HGU Name");
				m_gridData[0, 2] = new SourceGrid.Cells.ColumnHeader("Symbology");

				SourceGrid.Cells.Controllers.Button btnController = new SourceGrid.Cells.Controllers.Button();
				btnController.Executed += new EventHandler(this.symbEvent_Click);

				for (i = 1; i < rowCount+1; i++)
				{
					int value = m_HGUIDs[i-1];
					string value2 = m_HGUNames[i-1];

					m_gridData.Rows.Insert(i);
					m_gridData[i, 0] = new SourceGrid.Cells.Cell(value);
					m_gridData[i, 1] = new SourceGrid.Cells.Cell(value2);

					// Create the symbol button
					ArcHydroGW.Controls.HGUColorButton btnColor = new ArcHydroGW.Controls.HGUColorButton();
					// Default Color is Black
					if (m_Colors.Count >= i)
					{
						btnColor.CenterColor = (Color)m_Colors[i-1];
					}
					btnColor.Click += new EventHandler(this.colorButton_Click);
					// Code is the zero-based colour index that UpdateColors uses. Grid row i shows
					// entry i-1.
					btnColor.Code = i-1;
					// Else This Color is Null (Black)
					m_gridData.LinkedControls.Add(new LinkedControlValue(btnColor, new SourceGrid.Position(i, 2)));
				}

				// Stretch To Fit After Column Widths Specified
				m_gridData.Columns.StretchToFit();
			}
			catch (Exception)
			{
			}
		}

		// For Symbology Selection
		private void symbEvent_Click(object sender, EventArgs e)
		{
			ColorSelectorClick(sender, e);
		}

		// Setup the Layers side of the grid to identify and apply only to valid applicable layers
		private void SetupLayersGrid()
		{
			// Clears the previous rows so a second setup does not stack rows on the old ones.
			m_gridLayers.Redim(0, 0);
			GetLayers();

			// Set Props
			m_gridLayers.BorderStyle = BorderStyle.FixedSingle;
			m_gridLayers.FixedColumns = 0;

			// Set Number of Rows and Columns
			m_gridLayers.RowsCount = m_ValidLayers.Count + 1;
			m_gridLayers.ColumnsCount = 2;
			m_gridLayers.AutoStretchColumnsToFitWidth = true;

			// Set Column Widths and AutoSizes
			m_gridLayers.Columns[0].Width = 40;
			m_gridLayers.Columns[0].AutoSizeMode = SourceGrid.AutoSizeMode.MinimumSize;

			// Set Column Names
			m_gridLayers[0, 0] = new SourceGrid.Cells.ColumnHeader("Apply");
			m_gridLayers[0, 1] = new SourceGrid.Cells.ColumnHeader("Layer");

			for (int i = 1; i < m_ValidLayers.Count+1; i++)
			{
				// Add Rows
				ILayer pLayer = (ILayer)m_ValidLayers[i-1];
				string storageName = pLayer.Name;

				m_gridLayers.Rows.Insert(i);
				// Every layer starts checked. ApplySymbology casts this value to bool.
				m_gridLayers[i, 0] = new SourceGrid.Cells.CheckBox(null, true);
				m_gridLayers[i, 1] = new SourceGrid.Cells.Cell(storageName);
			}

			// Stretch To Fit After Column Widths Specified
			m_gridLayers.Columns.StretchToFit();
		}

		// Get List of Current Layers
		private void GetLayers()
		{
			int i, j;
			// Get Layers within the current map
			ArrayList layers = new ArrayList();
			if (m_ValidLayers.Count > 0)
			{
				// Clear The Valid Layers List First
				m_ValidLayers.Clear();
			}

			// Check that we actually have input
			if (m_szTable.Length == 0 || m_szIDField.Length == 0)
			{
				return;
			}

			// Retrieve Layers at appropriate level
			if (m_application.Document is IMxDocument)
			{
				IMxDocument pMxDoc = (IMxDocument) m_application.Document;
				for(i = 0; i < pMxDoc.FocusMap.LayerCount; i++)
				{
					ILayer pLayer = (ILayer)pMxDoc.FocusMap.get_Layer(i);
					// Add layer to collection
					layers.Add(pLayer);
				}

				Marshal.ReleaseComObject(pMxDoc);
			}
			else if (m_application.Document is ISxDocument)
			{
				ISxDocument pSxDoc = (ISxDocument)m_application.Document;
				for (i = 0; i < pSxDoc.Scene.LayerCount; i++)
				{
					ILayer pLayer = (ILayer)pSxDoc.Scene.get_Layer(i);
					layers.Add(pLayer);
				}

				Marshal.ReleaseComObject(pSxDoc);
			}

			// Limit to feature classes with HGU ID field
			for (j = 0; j < layers.Count; j++)
			{
				ILayer pLayer = (ILayer)layers[j];
				if (pLayer is IFeatureLayer)
				{
					IFeatureLayer pFL = (IFeatureLayer)pLayer;
					IFeatureClass pFC = pFL.FeatureClass;
					if (pFC != null)
					{
						// Check that the field exists in the feature class
						if (pFC.FindField(m_szIDField) != -1)
						{
							// Add to valid layers
							m_ValidLayers.Add(pLayer);
						}
					}
				}
			}
		}

		// Gets the HGU IDs and Names
		private void GetHGUInfo()
		{
			int i;
			// Look through the tables for our table by name
			ITable pSearchTable = null;
			// Initialize to empty
			m_HGUIDs = new int[0];
			m_HGUNames = new string[0];

			// Check that we actually have input
			if (m_szTable.Length == 0 || m_szIDField.Length == 0)
			{
				return;
			}

			if (m_application.Document is IMxDocument)
			{
				IMxDocument pMxDoc = (IMxDocument) m_application.Document;
				ITableCollection tables = (ITableCollection)pMxDoc.FocusMap;
				for (i = 0; i < tables.TableCount; i++)
				{
					IDataset pDS = (IDataset)tables.get_Table(i);
					// There is no break, so when several tables share the name, the last one wins.
					if (pDS.Name == m_szTable)
					{
						// It's what we're looking for
						pSearchTable = (ITable)pDS;
					}
				}

				Marshal.ReleaseComObject(pMxDoc);
			}
			else if (m_application.Document is ISxDocument)
			{
				ISxDocument pSxDoc = (ISxDocument)m_application.Document;
				ITableCollection tables = (ITableCollection)pSxDoc.Scene;
				for (i = 0; i < tables.TableCount; i++)
				{
					IDataset pDS = (IDataset)tables.get_Table(i);
					if (pDS.Name == m_szTable)
					{
						// It's what we're looking for
						pSearchTable = (ITable)pDS;
					}
				}

				Marshal.ReleaseComObject(pSxDoc);
			}

			if (pSearchTable != null)
			{
				int j;
				// Get rows from table
				int rowCount = pSearchTable.RowCount(null);
				m_HGUIDs = new int[rowCount];
				m_HGUNames = new string[rowCount];

				// Find field ids
				int idIdx = pSearchTable.FindField(m_szIDField);
				int nameIdx = pSearchTable.FindField(m_szNameField);
				// Get cursor and use it to loop
				IRow pSearchRow;
				// The recycling cursor reuses one row object, so each value is read before the
				// next NextRow call.
				ICursor csrSearch = pSearchTable.Search(null, true);
				pSearchRow = csrSearch.NextRow();
				j = 0;
				while (pSearchRow != null)
				{
					// Cell 0
					if (idIdx != -1)
					{
						try
						{
							// Get HGUID value
							int value = Convert.ToInt32(pSearchRow.get_Value(idIdx));
							m_HGUIDs[j] = value;
							// Cell 1
							if (nameIdx != -1)
							{
								string value2 = pSearchRow.get_Value(nameIdx).ToString();
								m_HGUNames[j] = value2;
							}
							else
							{
								m_HGUNames[j] = "";
							}
						}
						catch (Exception)
						{
							m_HGUIDs[j] = 0;
							m_HGUNames[j] = "";
						}
					}
					
					// Move to next record
					j++;
					pSearchRow = csrSearch.NextRow();
				}
			}
		}

		// Make things happen once the form is loaded
		private void OnLoad(object sender, EventArgs e)
		{
			// Setup the grid
			SetupHGUGrid();
			SetupLayersGrid();

			SetupButtonTooltip();
		}

		private void SetupButtonTooltip()
		{
			ToolTip toolTip1 = new ToolTip();
			toolTip1.AutoPopDelay = 5000;
			toolTip1.InitialDelay = 1000;
			toolTip1.ReshowDelay = 500;
			toolTip1.ShowAlways = true;
			String msg = "Choose an HGU table as the source for the Hydrogeologic";
			msg += " Unit ID information.";
			toolTip1.SetToolTip(this.btnSetup, msg);
		}

		private void SymbolSelectorClick()
		{
			//Manually create a new symbol
			ISymbol symbol = new SimpleFillSymbolClass();
			ISymbolSelector symbolSelector = new SymbolSelectorClass();
			if (symbolSelector.AddSymbol(symbol))
			{
				//Set a specific symbol as the currently selected symbol.
				if(symbolSelector.SelectSymbol(0))
				{
					symbolSelector.GetSymbolAt(0);
				}
			}
		}

		// The popout color picker selection
		private void ColorSelectorClick(object sender, EventArgs e)
		{
			try
			{
				int r;
				int code = -1;
				Color currentColor = Color.Black;
				SourceGrid.CellContext ctx = (SourceGrid.CellContext)sender;
				SourceGrid.Cells.Button parent = (SourceGrid.Cells.Button)ctx.Cell;
				r = ((SourceGrid.Cells.Cell)parent).Row.Index;

                //Bring up color chooser screen and set the color
                int index = r - 1;
                if ( index < m_HGUIDs.Length )
                {
                    code = m_HGUIDs[ index ];
                }
                if ( index < m_Colors.Count )
                {
                    currentColor = (Color)m_Colors[ index ];
                }

                var colorSelector = new HGUColorSelector(code, currentColor);
                if ( colorSelector.ShowDialog() == DialogResult.OK )
                {
                    // Only overwrites an existing slot; the colour list never grows here.
                    if ( index < m_Colors.Count )
                    {
                        Color pickedColor = colorSelector.Color;
                        m_Colors[index] = pickedColor;
                    }
                }
			}
			catch (Exception up) 
			{
				System.Windows.Forms.MessageBox.Show(up.Message);
			}
		}

		private void colorButton_Click(object sender, EventArgs e) 
		{
			// Get button that was clicked
			ArcHydroGW.Controls.HGUColorButton btn = (ArcHydroGW.Controls.HGUColorButton)sender;
			// Create Point below button
			System.Drawing.Point pt = new System.Drawing.Point(btn.Left, btn.Top + btn.Height);
			// Convert Point to Screen Coordinates
			pt = this.PointToScreen(pt);
			// Create New Dialog Window at the Point location
			HGUColorPaletteDialog dlgColor = new HGUColorPaletteDialog(pt.X, pt.Y);
			// Dialog Handles All Processing
			dlgColor.ShowDialog();
			// Check to see if the dialog was closed with OK button as the result
			if (dlgColor.DialogResult == DialogResult.OK)
			{
				// Acquire the color selected from the dialog window
				m_color = dlgColor.Color;
				// Apply the color just selected to the color button
				btn.CenterColor = m_color;
				// Update the colors stored in the main form container class
				UpdateColors(btn.Code, m_color);
			}
			// Repaints so the button's new centre colour shows.
			this.Invalidate();
			// Free resources used by the dialog
			dlgColor.Dispose();
		}

		/// <summary>
		/// When m_Colors holds fewer entries than there are IDs, the missing entries are added as
		/// black before this one is stored. For example, 2 colours and 4 IDs keep the two colours
		/// and add two blacks, and then slot idx is set. An idx outside the list is ignored.
		/// </summary>
		private void UpdateColors(int idx, Color setColor)
		{
			int i;
			int rowCount = m_HGUIDs.Length;
			if (m_Colors.Count < rowCount)
			{
				for (i = m_Colors.Count; i < rowCount; i++)
				{
					Color tcolor = Color.Black;
					m_Colors.Add(tcolor);
				}
			}

			// Set Color from index
			if (idx >= 0 && idx < m_Colors.Count)
			{
				m_Colors[idx] = setColor;
			}
		}
	}
}
