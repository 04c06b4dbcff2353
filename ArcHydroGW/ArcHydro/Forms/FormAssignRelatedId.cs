/*
 * Lets the user pick a source feature layer and field and a target feature layer and field from
 * the focus map, starting from choices passed in. On load, both layer lists are filled and the
 * earlier layers reselected. Each layer change refills that side's field list, and the earlier
 * field is preselected when the new layer has it. OK requires all four boxes to be set. It then
 * stores the layers, found again by name, and the field names, which the caller reads through the
 * properties.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;

namespace ArcHydroGW.ArcHydro.Forms
{
    /// <summary>
    /// Picks the source layer and field whose value is copied, and the target layer and field that
    /// receive it, among the feature layers of the focus map.
    /// </summary>
    public class FormAssignRelatedId : Form
    {
        private IApplication m_application;
        /// <summary>
        /// These start as the constructor arguments and are replaced only when OK passes its check,
        /// so after Cancel the properties return the values passed in.
        /// </summary>
        private ILayer m_SourceLayer;
        private ILayer m_TargetLayer;
        private string m_SourceField;
        private string m_TargetField;
        private System.Windows.Forms.Label txtSourceLayer;
        private System.Windows.Forms.Label txtSourceField;
        private System.Windows.Forms.Label txtTargetLayer;
        private System.Windows.Forms.Label txtTargetField;
        private System.Windows.Forms.ComboBox cbxSourceLayer;
        private System.Windows.Forms.ComboBox cbxSourceField;
        private System.Windows.Forms.ComboBox cbxTargetLayer;
        private System.Windows.Forms.ComboBox cbxTargetField;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;

        /// <summary>
        /// Any layer or field argument may be null; a null leaves the matching box unselected.
        /// </summary>
        public FormAssignRelatedId(IApplication a_application, ILayer a_SourceLayer, ILayer a_TargetLayer,
                                   string a_SourceField, string a_TargetField)
        {
            InitializeComponent();
            m_application = a_application;
            m_SourceLayer = a_SourceLayer;
            m_TargetLayer = a_TargetLayer;
            m_SourceField = a_SourceField;
            m_TargetField = a_TargetField;
        }

        public ILayer SourceLayer
        {
            get { return m_SourceLayer; }
        }

        public ILayer TargetLayer
        {
            get { return m_TargetLayer; }
        }

        public string SourceFieldText
        {
            get { return m_SourceField; }
        }

        public string TargetFieldText
        {
            get { return m_TargetField; }
        }

        /// <summary>
        /// Lays out the four label/box pairs in one loop, each row 28 pixels below the previous
        /// one. For example, i = 2 (Target Layer) puts its box at y = 12 + 56 = 68. The boxes are
        /// drop-down lists, so their text is either a listed item or empty.
        /// </summary>
        private void InitializeComponent()
        {
            this.txtSourceLayer = new System.Windows.Forms.Label();
            this.txtSourceField = new System.Windows.Forms.Label();
            this.txtTargetLayer = new System.Windows.Forms.Label();
            this.txtTargetField = new System.Windows.Forms.Label();
            this.cbxSourceLayer = new System.Windows.Forms.ComboBox();
            this.cbxSourceField = new System.Windows.Forms.ComboBox();
            this.cbxTargetLayer = new System.Windows.Forms.ComboBox();
            this.cbxTargetField = new System.Windows.Forms.ComboBox();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            Label[] labels = { txtSourceLayer, txtSourceField, txtTargetLayer, txtTargetField };
            string[] texts = { "Source Layer", "Source Field", "Target Layer", "Target Field" };
            ComboBox[] boxes = { cbxSourceLayer, cbxSourceField, cbxTargetLayer, cbxTargetField };
            for (int i = 0; i < 4; i++)
            {
                labels[i].Location = new System.Drawing.Point(12, 15 + 28 * i);
                labels[i].Size = new System.Drawing.Size(80, 13);
                labels[i].Text = texts[i];
                boxes[i].DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
                boxes[i].Location = new System.Drawing.Point(98, 12 + 28 * i);
                boxes[i].Size = new System.Drawing.Size(180, 21);
                boxes[i].TabIndex = i;
                this.Controls.Add(labels[i]);
                this.Controls.Add(boxes[i]);
            }
            this.cbxSourceLayer.SelectedIndexChanged += new System.EventHandler(this.OnSourceLayerChanged);
            this.cbxTargetLayer.SelectedIndexChanged += new System.EventHandler(this.OnTargetLayerChanged);
            this.btnOK.Location = new System.Drawing.Point(122, 128);
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 4;
            this.btnOK.Text = "OK";
            this.btnOK.Click += new System.EventHandler(this.OnOK);
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(203, 128);
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 5;
            this.btnCancel.Text = "Cancel";
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(290, 163);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormAssignRelatedId";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Assign Related Identifier";
            this.Load += new System.EventHandler(this.OnLoad);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Lists the feature layers of the focus map in both layer boxes and selects the layers
        /// chosen before.
        /// </summary>
        private void OnLoad(object sender, EventArgs e)
        {
            // Only layers that implement IFeatureLayer are listed, by name, and both boxes get the
            // same list.
            IMap pMap = ((IMxDocument)m_application.Document).FocusMap;
            for (int i = 0; i < pMap.LayerCount; i++)
            {
                if (pMap.get_Layer(i) is IFeatureLayer)
                {
                    cbxSourceLayer.Items.Add(pMap.get_Layer(i).Name);
                    cbxTargetLayer.Items.Add(pMap.get_Layer(i).Name);
                }
            }
            // Setting SelectedItem raises SelectedIndexChanged, which fills that side's field box.
            // If the earlier layer's name is not in the list, nothing is selected.
            if (m_SourceLayer != null)
                cbxSourceLayer.SelectedItem = m_SourceLayer.Name;
            if (m_TargetLayer != null)
                cbxTargetLayer.SelectedItem = m_TargetLayer.Name;
        }

        /// <summary>
        /// Compares names exactly and case-sensitively, and returns the first matching feature
        /// layer in map order, so duplicate names always resolve to the first. Returns null when
        /// none matches.
        /// </summary>
        private ILayer FindLayer(string a_name)
        {
            IMap pMap = ((IMxDocument)m_application.Document).FocusMap;
            for (int i = 0; i < pMap.LayerCount; i++)
            {
                if (pMap.get_Layer(i) is IFeatureLayer && pMap.get_Layer(i).Name == a_name)
                    return pMap.get_Layer(i);
            }
            return null;
        }

        private static void FillFields(ILayer a_layer, ComboBox a_box, string a_select)
        {
            // Clearing first means that a layer that is not found, or has no feature class, leaves
            // the field box empty.
            a_box.Items.Clear();
            IFeatureLayer pFLayer = a_layer as IFeatureLayer;
            if (pFLayer == null || pFLayer.FeatureClass == null)
                return;
            IFields pFields = pFLayer.FeatureClass.Fields;
            for (int i = 0; i < pFields.FieldCount; i++)
                a_box.Items.Add(pFields.get_Field(i).Name);
            // The earlier field is reselected only if the new layer has a field of that exact
            // name. Otherwise nothing is selected, and OK will ask for a field.
            if (a_select != null && a_box.Items.Contains(a_select))
                a_box.SelectedItem = a_select;
        }

        private void OnSourceLayerChanged(object sender, EventArgs e)
        {
            FillFields(FindLayer(cbxSourceLayer.Text), cbxSourceField, m_SourceField);
        }

        private void OnTargetLayerChanged(object sender, EventArgs e)
        {
            FillFields(FindLayer(cbxTargetLayer.Text), cbxTargetField, m_TargetField);
        }

        /// <summary>
        /// Keeps the choices and closes with OK once both layers and both fields are chosen.
        /// </summary>
        private void OnOK(object sender, EventArgs e)
        {
            // Empty text means no choice was made. The dialog then stays open.
            if (cbxSourceLayer.Text == "" || cbxTargetLayer.Text == "" || cbxSourceField.Text == "" || cbxTargetField.Text == "")
            {
                MessageBox.Show("Choose the source and target layers and their fields.", "Assign Related Identifier");
                return;
            }
            // The layers are looked up again by the chosen names, so they come from the focus map
            // as it is now.
            m_SourceLayer = FindLayer(cbxSourceLayer.Text);
            m_TargetLayer = FindLayer(cbxTargetLayer.Text);
            m_SourceField = cbxSourceField.Text;
            m_TargetField = cbxTargetField.Text;
            // btnOK has no DialogResult of its own; setting it here is what closes a modal dialog
            // with OK.
            this.DialogResult = DialogResult.OK;
        }
    }
}
