/*
 * Shows the layers and standalone tables of the active ArcMap or ArcScene document so the user can
 * pick a well layer, a BoreLine layer, a vertical measurements table and their fields. Choosing a
 * BoreLine layer or a measurement table fills the dependent field lists from that dataset's
 * fields. Create and Cancel only set a flag and hide the form. The caller then reads the chosen
 * names through the read-only text properties and CreateBoreLines. The application must be set
 * before the form loads, because loading and both field handlers query its document.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geoprocessing;
using ArcHydroGW.DataClasses;

namespace ArcHydroGW.SubsurfaceAnalyst.Forms
{
	/// <summary>
	/// Summary description for FormBoreLinesFromWells
	/// </summary>
	internal class FormBoreLinesFromWells : Form
	{
		private Label label1;
		private ComboBox cbxWell;
		private Label label2;
		private ComboBox cbxBoreLine;
		private Label label3;
		private ComboBox cbxBoreLineHGU;
		private Label label4;
		private ComboBox cbxMeasurementTable;
		private Label label5;
		private ComboBox cbxTableHGU;
		private Label label6;
		private ComboBox cbxTopElevFld;
		private Label label7;
		private ComboBox cbxBotElevFld;
		private System.ComponentModel.Container components = null;
		private Button btnCreate;
		private Button btnCancel;
		/// <summary>
		/// Source of the document that OnLoad and the field handlers read layers and tables from.
		/// </summary>
		private IApplication m_application;
		/// <summary>
		/// Starts false and is set true only by Create, so closing the window any other way also
		/// reads as "do not create".
		/// </summary>
		private bool m_bCreate;

		public FormBoreLinesFromWells(IApplication a_application)
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			m_application = a_application;
			m_bCreate = false;
		}

		/// <summary>
		/// The finalizer drops the reference to the application COM object; the object is shared with
		/// the command that opened the form, so it is not released.
		/// </summary>
		~FormBoreLinesFromWells()
		{
			if (m_application != null)
				m_application = null;
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null)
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormBoreLinesFromWells));
			this.label1 = new System.Windows.Forms.Label();
			this.cbxWell = new System.Windows.Forms.ComboBox();
			this.label2 = new System.Windows.Forms.Label();
			this.cbxBoreLine = new System.Windows.Forms.ComboBox();
			this.label3 = new System.Windows.Forms.Label();
			this.cbxBoreLineHGU = new System.Windows.Forms.ComboBox();
			this.label4 = new System.Windows.Forms.Label();
			this.cbxMeasurementTable = new System.Windows.Forms.ComboBox();
			this.label5 = new System.Windows.Forms.Label();
			this.cbxTableHGU = new System.Windows.Forms.ComboBox();
			this.label6 = new System.Windows.Forms.Label();
			this.cbxTopElevFld = new System.Windows.Forms.ComboBox();
			this.label7 = new System.Windows.Forms.Label();
			this.cbxBotElevFld = new System.Windows.Forms.ComboBox();
			this.btnCreate = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(8, 8);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(56, 23);
			this.label1.TabIndex = 0;
			this.label1.Text = "Well layer";
			// 
			// cbxWell
			// 
			this.cbxWell.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbxWell.Location = new System.Drawing.Point(8, 32);
			this.cbxWell.Name = "cbxWell";
			this.cbxWell.Size = new System.Drawing.Size(121, 21);
			this.cbxWell.TabIndex = 1;
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(168, 8);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(100, 23);
			this.label2.TabIndex = 2;
			this.label2.Text = "BoreLine layer";
			// 
			// cbxBoreLine
			// 
			this.cbxBoreLine.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbxBoreLine.Location = new System.Drawing.Point(168, 32);
			this.cbxBoreLine.Name = "cbxBoreLine";
			this.cbxBoreLine.Size = new System.Drawing.Size(152, 21);
			this.cbxBoreLine.TabIndex = 3;
			this.cbxBoreLine.SelectedIndexChanged += new System.EventHandler(this.OnClickBoreLine);
			this.cbxBoreLine.Click += new System.EventHandler(this.OnClickBoreLine);
			// 
			// label3
			// 
			this.label3.Location = new System.Drawing.Point(168, 72);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(152, 23);
			this.label3.TabIndex = 4;
			this.label3.Text = "BoreLine hydrogeologic unit";
			// 
			// cbxBoreLineHGU
			// 
			this.cbxBoreLineHGU.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbxBoreLineHGU.Location = new System.Drawing.Point(168, 96);
			this.cbxBoreLineHGU.Name = "cbxBoreLineHGU";
			this.cbxBoreLineHGU.Size = new System.Drawing.Size(152, 21);
			this.cbxBoreLineHGU.TabIndex = 5;
			// 
			// label4
			// 
			this.label4.Location = new System.Drawing.Point(360, 8);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(152, 23);
			this.label4.TabIndex = 6;
			this.label4.Text = "Vertical measurements table";
			// 
			// cbxMeasurementTable
			// 
			this.cbxMeasurementTable.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbxMeasurementTable.Location = new System.Drawing.Point(360, 32);
			this.cbxMeasurementTable.Name = "cbxMeasurementTable";
			this.cbxMeasurementTable.Size = new System.Drawing.Size(144, 21);
			this.cbxMeasurementTable.TabIndex = 7;
			this.cbxMeasurementTable.SelectedIndexChanged += new System.EventHandler(this.OnClickMeasurement);
			this.cbxMeasurementTable.Click += new System.EventHandler(this.OnClickMeasurement);
			// 
			// label5
			// 
			this.label5.Location = new System.Drawing.Point(360, 72);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size(128, 23);
			this.label5.TabIndex = 8;
			this.label5.Text = "Hydrogeologic unit field";
			// 
			// cbxTableHGU
			// 
			this.cbxTableHGU.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbxTableHGU.Location = new System.Drawing.Point(360, 96);
			this.cbxTableHGU.Name = "cbxTableHGU";
			this.cbxTableHGU.Size = new System.Drawing.Size(144, 21);
			this.cbxTableHGU.TabIndex = 9;
			// 
			// label6
			// 
			this.label6.Location = new System.Drawing.Point(360, 136);
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size(100, 23);
			this.label6.TabIndex = 10;
			this.label6.Text = "Top elevation field";
			// 
			// cbxTopElevFld
			// 
			this.cbxTopElevFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbxTopElevFld.Location = new System.Drawing.Point(360, 160);
			this.cbxTopElevFld.Name = "cbxTopElevFld";
			this.cbxTopElevFld.Size = new System.Drawing.Size(144, 21);
			this.cbxTopElevFld.TabIndex = 11;
			// 
			// label7
			// 
			this.label7.Location = new System.Drawing.Point(360, 200);
			this.label7.Name = "label7";
			this.label7.Size = new System.Drawing.Size(128, 23);
			this.label7.TabIndex = 12;
			this.label7.Text = "Bottom elevation field";
			// 
			// cbxBotElevFld
			// 
			this.cbxBotElevFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbxBotElevFld.Location = new System.Drawing.Point(360, 224);
			this.cbxBotElevFld.Name = "cbxBotElevFld";
			this.cbxBotElevFld.Size = new System.Drawing.Size(144, 21);
			this.cbxBotElevFld.TabIndex = 13;
			// 
			// btnCreate
			// 
			this.btnCreate.Location = new System.Drawing.Point(152, 264);
			this.btnCreate.Name = "btnCreate";
			this.btnCreate.Size = new System.Drawing.Size(109, 23);
			this.btnCreate.TabIndex = 14;
			this.btnCreate.Text = "Create BoreLines";
			this.btnCreate.Click += new System.EventHandler(this.OnClickCreate);
			// 
			// btnCancel
			// 
			this.btnCancel.Location = new System.Drawing.Point(285, 264);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(75, 23);
			this.btnCancel.TabIndex = 15;
			this.btnCancel.Text = "Cancel";
			this.btnCancel.Click += new System.EventHandler(this.OnClickCancel);
			// 
			// FormBoreLinesFromWells
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(512, 301);
			this.Controls.Add(this.btnCancel);
			this.Controls.Add(this.btnCreate);
			this.Controls.Add(this.cbxBotElevFld);
			this.Controls.Add(this.label7);
			this.Controls.Add(this.cbxTopElevFld);
			this.Controls.Add(this.label6);
			this.Controls.Add(this.cbxTableHGU);
			this.Controls.Add(this.label5);
			this.Controls.Add(this.cbxMeasurementTable);
			this.Controls.Add(this.label4);
			this.Controls.Add(this.cbxBoreLineHGU);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.cbxBoreLine);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.cbxWell);
			this.Controls.Add(this.label1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Name = "FormBoreLinesFromWells";
			this.Text = "Create BoreLines From Wells";
			this.Load += new System.EventHandler(this.OnLoad);
			this.ResumeLayout(false);
		}
		#endregion

		private void OnLoad(object sender, System.EventArgs e)
		{
			// Only map and scene documents are handled; for any other document type every list
			// stays empty.
			if (Application.Document is IMxDocument)
			{
				IMxDocument pMxDoc = (IMxDocument)Application.Document;

				for (int iLayer = 0; iLayer < pMxDoc.FocusMap.LayerCount; iLayer++)
				{
					ILayer pLayer = pMxDoc.FocusMap.get_Layer(iLayer);

					// Every layer goes into both lists without filtering by type, so a layer that
					// is not a feature layer can be chosen; OnClickBoreLine then ignores it.
					cbxBoreLine.Items.Add(pLayer.Name);
					cbxWell.Items.Add(pLayer.Name);
				}

				if (pMxDoc.FocusMap.LayerCount > 0)
				{
					// Setting SelectedIndex raises SelectedIndexChanged, which runs
					// OnClickBoreLine and fills the hydrogeologic unit field list for the first
					// layer.
					cbxBoreLine.SelectedIndex = 0;
					cbxWell.SelectedIndex = 0;
				}
				else
				{
					cbxBoreLine.Text = "";
					cbxWell.Text = "";
				}

				// The map's ITableCollection view lists its standalone tables, which are separate
				// from its layers.
				ITableCollection pTables = (ITableCollection)pMxDoc.FocusMap;

				for (int iTable = 0; iTable < pTables.TableCount; iTable++)
				{
					IDataset pDataset = (IDataset)pTables.get_Table(iTable);

					cbxMeasurementTable.Items.Add(pDataset.Name);
				}

				if (pTables.TableCount > 0)
				{
					// As with the layers, this selection runs OnClickMeasurement and fills the
					// three field lists for the first table.
					cbxMeasurementTable.SelectedIndex = 0;
				}
				else
				{
					cbxMeasurementTable.Text = "";
				}

				Marshal.ReleaseComObject(pMxDoc);
			}
			else if (Application.Document is ESRI.ArcGIS.ArcScene.ISxDocument)
			{
				ESRI.ArcGIS.ArcScene.ISxDocument pSxDoc = (ESRI.ArcGIS.ArcScene.ISxDocument)Application.Document;

				// Mirrors the map branch, reading layers and tables from the scene instead of the
				// focus map.
				for (int iLayer = 0; iLayer < pSxDoc.Scene.LayerCount; iLayer++)
				{
					ILayer pLayer = pSxDoc.Scene.get_Layer(iLayer);

					cbxBoreLine.Items.Add(pLayer.Name);
					cbxWell.Items.Add(pLayer.Name);
				}

				if (pSxDoc.Scene.LayerCount > 0)
				{
					cbxBoreLine.SelectedIndex = 0;
					cbxWell.SelectedIndex = 0;
				}
				else
				{
					cbxBoreLine.Text = "";
					cbxWell.Text = "";
				}

				ITableCollection pTables = (ITableCollection)pSxDoc.Scene;

				for (int iTable = 0; iTable < pTables.TableCount; iTable++)
				{
					IDataset pDataset = (IDataset)pTables.get_Table(iTable);

					cbxMeasurementTable.Items.Add(pDataset.Name);
				}

				if (pTables.TableCount > 0)
				{
					cbxMeasurementTable.SelectedIndex = 0;
				}
				else
				{
					cbxMeasurementTable.Text = "";
				}

				Marshal.ReleaseComObject(pSxDoc);
			}

		}

		private void OnClickBoreLine(object sender, System.EventArgs e)
		{
			// Bound to both SelectedIndexChanged and Click, so it runs again on every click and
			// rebuilds the field list each time.
			ArcHydroGW.DataClasses.LayersAndTables layersAndTables = new LayersAndTables();
			ILayer pLayer;

			if (m_application.Document is IMxDocument)
				pLayer = layersAndTables.GetLayerFromName(cbxBoreLine.Text, (IMxDocument)m_application.Document);
			else if (m_application.Document is ESRI.ArcGIS.ArcScene.ISxDocument)
				pLayer = layersAndTables.GetLayerFromName(cbxBoreLine.Text, (ESRI.ArcGIS.ArcScene.ISxDocument)m_application.Document);
			else
				pLayer = null;

			// If no layer matches the name, or it is not a feature layer with a feature class, the
			// method returns before clearing, so the list keeps the previous layer's fields.
			if (pLayer == null)
				return;

			IFeatureLayer pFeatureLayer = pLayer as IFeatureLayer;

			if (pFeatureLayer == null || pFeatureLayer.FeatureClass == null)
				return;

			IFields pFields = pFeatureLayer.FeatureClass.Fields;

			// Clearing first keeps repeated clicks from adding duplicate field names.
			cbxBoreLineHGU.Items.Clear();

			for (int iField = 0; iField < pFields.FieldCount; iField++)
			{
				IField pField = pFields.get_Field(iField);

				cbxBoreLineHGU.Items.Add(pField.Name);
			}
		}

		private void OnClickMeasurement(object sender, System.EventArgs e)
		{
			ArcHydroGW.DataClasses.LayersAndTables layersAndTables = new LayersAndTables();
			ITable pTable;

			if (m_application.Document is IMxDocument)
				pTable = layersAndTables.GetTableFromName(cbxMeasurementTable.Text, (IMxDocument)m_application.Document);
			else if (m_application.Document is ESRI.ArcGIS.ArcScene.ISxDocument)
				pTable = layersAndTables.GetTableFromName(cbxMeasurementTable.Text, (ESRI.ArcGIS.ArcScene.ISxDocument)m_application.Document);
			else
				pTable = null;

			// A failed lookup returns before the lists are cleared, so they keep the previous
			// table's fields.
			if (pTable == null)
				return;

			IFields pFields = pTable.Fields;

			// All three lists get the same field names, and no item is selected, so their Text
			// stays empty until the user picks a field.
			cbxBotElevFld.Items.Clear();
			cbxTopElevFld.Items.Clear();
			cbxTableHGU.Items.Clear();

			for (int iField = 0; iField < pFields.FieldCount; iField++)
			{
				IField pField = pFields.get_Field(iField);

				cbxBotElevFld.Items.Add(pField.Name);
				cbxTopElevFld.Items.Add(pField.Name);
				cbxTableHGU.Items.Add(pField.Name);
			}
		}

		private void OnClickCreate(object sender, System.EventArgs e)
		{
			m_bCreate = true;
			// Hiding instead of closing keeps the controls alive, so the caller can still read the
			// chosen values afterwards.
			this.Hide();
		}

		private void OnClickCancel(object sender, System.EventArgs e)
		{
			m_bCreate = false;
			this.Hide();
		}

		public IApplication Application
		{
			get
			{
				return m_application;
			}
			set
			{
				m_application = value;
			}
		}

		/// <summary>
		/// Each text property returns the combo box's current Text, which is an empty string when
		/// nothing is selected.
		/// </summary>
		public string MeasurementTableText
		{
			get { return cbxMeasurementTable.Text; }
		}

		public string BoreLineText
		{
			get { return cbxBoreLine.Text; }
		}

		public string WellText
		{
			get { return cbxWell.Text; }
		}

		public string TopElevFldText
		{
			get { return cbxTopElevFld.Text; }
		}

		public string BotElevFldText
		{
			get { return cbxBotElevFld.Text; }
		}

		public string BoreLineHGUText
		{
			get { return cbxBoreLineHGU.Text; }
		}

		public string TableHGUText
		{
			get { return cbxTableHGU.Text; }
		}

		/// <summary>
		/// True only if Create was the last button pressed before the form was hidden.
		/// </summary>
		public bool CreateBoreLines
		{
			get { return m_bCreate; }
		}
	}
}
