/*
 * Collects the settings for graphing time series: a feature layer from the focus map with its ID
 * field, and a standalone table with its ID, date, value and optional type fields. The constructor
 * stores the current settings. OnLoad lists the map's feature layers and tables and reselects the
 * stored ones. Each layer or table selection refills the dependent field lists, preselecting the
 * stored field name when it is present. OnOK checks the required boxes, then copies the choices
 * into the fields that the public properties return.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;

namespace ArcHydroGW.ArcHydro.Forms
{
    /// <summary>
    /// Setup of the time series grapher: the feature layer and its unique identifier field, the
    /// time series table with its identifier, date and value fields, and optionally a type field
    /// and the type value that limits the series.
    /// </summary>
    public class FormTimeSeriesGrapher : Form
    {
        private IApplication m_application;
        private ILayer m_SourceLayer;
        private IStandaloneTable m_TSTable;
        private string m_SourceIDFld;
        private string m_TSIDFld;
        private string m_TSDateFld;
        private string m_TSValueFld;
        private bool m_TypeEnabled;
        private string m_TypeFld;
        private string m_TypeValue;
        private System.Windows.Forms.ComboBox cbxSourceLayer;
        private System.Windows.Forms.ComboBox cbxSourceIDFld;
        private System.Windows.Forms.ComboBox cbxTSTable;
        private System.Windows.Forms.ComboBox cbxTSIDFld;
        private System.Windows.Forms.ComboBox cbxTSDateFld;
        private System.Windows.Forms.ComboBox cbxTSValueFld;
        private System.Windows.Forms.CheckBox chkType;
        private System.Windows.Forms.ComboBox cbxTypeFld;
        private System.Windows.Forms.TextBox edtTypeValue;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;

        /// <summary>
        /// Keeps the given settings as the initial selections and as the values the properties
        /// return if the dialog is cancelled; the controls are filled only later, when the Load
        /// event runs OnLoad.
        /// </summary>
        public FormTimeSeriesGrapher(IApplication a_application, ILayer a_SourceLayer, IStandaloneTable a_TSTable,
                                     string a_SourceIDFld, string a_TSIDFld, string a_TSDateFld, string a_TSValueFld,
                                     bool a_TypeEnabled, string a_TypeFld, string a_TypeValue)
        {
            InitializeComponent();
            m_application = a_application;
            m_SourceLayer = a_SourceLayer;
            m_TSTable = a_TSTable;
            m_SourceIDFld = a_SourceIDFld;
            m_TSIDFld = a_TSIDFld;
            m_TSDateFld = a_TSDateFld;
            m_TSValueFld = a_TSValueFld;
            m_TypeEnabled = a_TypeEnabled;
            m_TypeFld = a_TypeFld;
            m_TypeValue = a_TypeValue;
        }

        public ILayer SourceLayer { get { return m_SourceLayer; } }
        public IStandaloneTable TimeSeriesTable { get { return m_TSTable; } }
        public string SourceUniqueIDFldText { get { return m_SourceIDFld; } }
        public string TimeSeriesUniqueIDFld { get { return m_TSIDFld; } }
        public string TimeSeriesDateTimeFld { get { return m_TSDateFld; } }
        public string TimeSeriesValueFld { get { return m_TSValueFld; } }
        public string TimeSeriesTableText { get { return m_TSTable == null ? "" : m_TSTable.Name; } }
        public bool TimeSeriesTypeEnabled { get { return m_TypeEnabled; } }
        public string TimeSeriesTypeFld { get { return m_TypeFld; } }
        public string TimeSeriesTypeValue { get { return m_TypeValue; } }

        /// <summary>
        /// Each label and box pair sits 28 pixels below the previous one, and pairs from index 6 on
        /// are pushed down a further 24 to leave a row for the type checkbox, so the checkbox is at
        /// y 12 + 28 × 6 = 180 and the type field box at 180 + 24 = 204.
        /// </summary>
        private void InitializeComponent()
        {
            this.cbxSourceLayer = new System.Windows.Forms.ComboBox();
            this.cbxSourceIDFld = new System.Windows.Forms.ComboBox();
            this.cbxTSTable = new System.Windows.Forms.ComboBox();
            this.cbxTSIDFld = new System.Windows.Forms.ComboBox();
            this.cbxTSDateFld = new System.Windows.Forms.ComboBox();
            this.cbxTSValueFld = new System.Windows.Forms.ComboBox();
            this.chkType = new System.Windows.Forms.CheckBox();
            this.cbxTypeFld = new System.Windows.Forms.ComboBox();
            this.edtTypeValue = new System.Windows.Forms.TextBox();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            Control[] boxes = { cbxSourceLayer, cbxSourceIDFld, cbxTSTable, cbxTSIDFld, cbxTSDateFld, cbxTSValueFld, cbxTypeFld, edtTypeValue };
            string[] texts = { "Feature Layer", "Unique ID Field", "Time Series Table", "Related ID Field", "Date/Time Field", "Value Field", "Type Field", "Type Value" };
            for (int i = 0; i < boxes.Length; i++)
            {
                System.Windows.Forms.Label label = new System.Windows.Forms.Label();
                label.Location = new System.Drawing.Point(12, 15 + 28 * i + (i >= 6 ? 24 : 0));
                label.Size = new System.Drawing.Size(100, 13);
                label.Text = texts[i];
                if (boxes[i] is ComboBox)
                    ((ComboBox)boxes[i]).DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
                boxes[i].Location = new System.Drawing.Point(118, 12 + 28 * i + (i >= 6 ? 24 : 0));
                boxes[i].Size = new System.Drawing.Size(180, 21);
                boxes[i].TabIndex = i;
                this.Controls.Add(label);
                this.Controls.Add(boxes[i]);
            }
            this.chkType.Location = new System.Drawing.Point(12, 12 + 28 * 6);
            this.chkType.Size = new System.Drawing.Size(286, 20);
            this.chkType.Text = "Limit the series to one type";
            this.chkType.CheckedChanged += new System.EventHandler(this.OnTypeChecked);
            this.Controls.Add(this.chkType);
            this.cbxSourceLayer.SelectedIndexChanged += new System.EventHandler(this.OnSourceLayerChanged);
            this.cbxTSTable.SelectedIndexChanged += new System.EventHandler(this.OnTableChanged);
            this.btnOK.Location = new System.Drawing.Point(142, 270);
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.Text = "OK";
            this.btnOK.Click += new System.EventHandler(this.OnOK);
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(223, 270);
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.Text = "Cancel";
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(310, 305);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormTimeSeriesGrapher";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Time Series Grapher Setup";
            this.Load += new System.EventHandler(this.OnLoad);
            this.ResumeLayout(false);
        }

        private IMap FocusMap()
        {
            // Returns null when the application's document is not an ArcMap document, which leaves
            // the lists empty and makes every lookup return null.
            if (m_application.Document is IMxDocument)
                return ((IMxDocument)m_application.Document).FocusMap;
            return null;
        }

        private IStandaloneTableCollection Tables()
        {
            return FocusMap() as IStandaloneTableCollection;
        }

        /// <summary>
        /// Lists the feature layers and standalone tables of the focus map and selects what was
        /// chosen before.
        /// </summary>
        private void OnLoad(object sender, EventArgs e)
        {
            IMap pMap = FocusMap();
            if (pMap != null)
            {
                for (int i = 0; i < pMap.LayerCount; i++)
                    if (pMap.get_Layer(i) is IFeatureLayer)
                        cbxSourceLayer.Items.Add(pMap.get_Layer(i).Name);
            }
            IStandaloneTableCollection pTables = Tables();
            if (pTables != null)
            {
                for (int i = 0; i < pTables.StandaloneTableCount; i++)
                    cbxTSTable.Items.Add(pTables.get_StandaloneTable(i).Name);
            }
            // Setting the selection raises SelectedIndexChanged, so the dependent field lists are
            // filled and the stored field names reselected.
            if (m_SourceLayer != null)
                cbxSourceLayer.SelectedItem = m_SourceLayer.Name;
            if (m_TSTable != null)
                cbxTSTable.SelectedItem = m_TSTable.Name;
            chkType.Checked = m_TypeEnabled;
            edtTypeValue.Text = m_TypeValue;
            // Called directly because assigning Checked the value it already has raises no
            // CheckedChanged event, which would leave the type controls enabled while the box is
            // unchecked.
            OnTypeChecked(null, null);
        }

        /// <summary>
        /// Replaces the box's items with every field name in order and selects a_select only on an
        /// exact match; null fields leave the box empty, so a selection does not carry over to an
        /// object lacking that field.
        /// </summary>
        private static void FillFields(IFields a_fields, ComboBox a_box, string a_select)
        {
            a_box.Items.Clear();
            if (a_fields == null)
                return;
            for (int i = 0; i < a_fields.FieldCount; i++)
                a_box.Items.Add(a_fields.get_Field(i).Name);
            if (a_select != null && a_box.Items.Contains(a_select))
                a_box.SelectedItem = a_select;
        }

        private ILayer FindLayer(string a_name)
        {
            IMap pMap = FocusMap();
            // With duplicate names the first matching feature layer in map order is returned, and
            // layers of the same name that are not feature layers are skipped.
            for (int i = 0; pMap != null && i < pMap.LayerCount; i++)
                if (pMap.get_Layer(i) is IFeatureLayer && pMap.get_Layer(i).Name == a_name)
                    return pMap.get_Layer(i);
            return null;
        }

        private IStandaloneTable FindTable(string a_name)
        {
            IStandaloneTableCollection pTables = Tables();
            for (int i = 0; pTables != null && i < pTables.StandaloneTableCount; i++)
                if (pTables.get_StandaloneTable(i).Name == a_name)
                    return pTables.get_StandaloneTable(i);
            return null;
        }

        private void OnSourceLayerChanged(object sender, EventArgs e)
        {
            // A layer name that no longer resolves clears the ID field list instead of keeping the
            // old fields.
            IFeatureLayer pFLayer = FindLayer(cbxSourceLayer.Text) as IFeatureLayer;
            FillFields(pFLayer == null ? null : pFLayer.FeatureClass.Fields, cbxSourceIDFld, m_SourceIDFld);
        }

        private void OnTableChanged(object sender, EventArgs e)
        {
            IStandaloneTable pTable = FindTable(cbxTSTable.Text);
            IFields pFields = pTable == null ? null : pTable.Table.Fields;
            // All four table-field boxes are filled from the same field list, and each preselects
            // its own stored name.
            FillFields(pFields, cbxTSIDFld, m_TSIDFld);
            FillFields(pFields, cbxTSDateFld, m_TSDateFld);
            FillFields(pFields, cbxTSValueFld, m_TSValueFld);
            FillFields(pFields, cbxTypeFld, m_TypeFld);
        }

        private void OnTypeChecked(object sender, EventArgs e)
        {
            cbxTypeFld.Enabled = chkType.Checked;
            edtTypeValue.Enabled = chkType.Checked;
        }

        /// <summary>
        /// Keeps the choices and closes with OK once the layer, table and their fields are chosen.
        /// </summary>
        private void OnOK(object sender, EventArgs e)
        {
            // The type field is required only while the checkbox is ticked; the type value may be
            // left empty.
            if (cbxSourceLayer.Text == "" || cbxSourceIDFld.Text == "" || cbxTSTable.Text == "" ||
                cbxTSIDFld.Text == "" || cbxTSDateFld.Text == "" || cbxTSValueFld.Text == "" ||
                (chkType.Checked && cbxTypeFld.Text == ""))
            {
                MessageBox.Show("Choose the layer, the table and each of their fields.", "Time Series Grapher Setup");
                return;
            }
            // The layer and table are looked up again by name, so the stored objects are those in
            // the focus map when OK is pressed.
            m_SourceLayer = FindLayer(cbxSourceLayer.Text);
            m_TSTable = FindTable(cbxTSTable.Text);
            m_SourceIDFld = cbxSourceIDFld.Text;
            m_TSIDFld = cbxTSIDFld.Text;
            m_TSDateFld = cbxTSDateFld.Text;
            m_TSValueFld = cbxTSValueFld.Text;
            m_TypeEnabled = chkType.Checked;
            // The type field and value are kept even when the type option is off; m_TypeEnabled
            // alone says whether they apply.
            m_TypeFld = cbxTypeFld.Text;
            m_TypeValue = edtTypeValue.Text;
            // Setting DialogResult closes a modally shown form; the Cancel button closes it
            // through its own DialogResult without copying anything back.
            this.DialogResult = DialogResult.OK;
        }
    }
}
