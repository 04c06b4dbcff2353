/*
 * Shows a dialog where the user picks a table from the active ArcMap or ArcScene document, then
 * picks an ID field and a name field from that table. The constructor stores the caller's starting
 * choices. On load, the table combo box is filled from the focus map or scene, and UpdateInitial
 * then reselects the stored table and fields where they exist. Choosing a table refills both field
 * combo boxes with that table's field names. OK copies the three combo box texts into the stored
 * strings, and the caller reads them back with GetSetupResults once the dialog closes.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;

using ArcHydroGW.DataClasses;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.DataSourcesFile;

namespace ArcHydroGW.ArcHydro.Forms
{
    public class FormHGUSetup : Form
    {
        private System.ComponentModel.IContainer components;
        private IApplication m_application;
        private System.Windows.Forms.ComboBox cbxTable;
        private System.Windows.Forms.Label txtTable;
        private System.Windows.Forms.ComboBox cbxIDField;
        private System.Windows.Forms.ComboBox cbxNameField;
        private System.Windows.Forms.Label txtID;
        private System.Windows.Forms.Label txtName;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;



        /// <summary>
        /// These hold the caller's starting values until OnOK replaces them with the user's
        /// choices, so they serve as both input and result.
        /// </summary>
        private string m_szTable;
        private string m_szIDField;
        private string m_szNameField;
        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormHGUSetup));
            this.cbxTable = new System.Windows.Forms.ComboBox();
            this.txtTable = new System.Windows.Forms.Label();
            this.cbxIDField = new System.Windows.Forms.ComboBox();
            this.cbxNameField = new System.Windows.Forms.ComboBox();
            this.txtID = new System.Windows.Forms.Label();
            this.txtName = new System.Windows.Forms.Label();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // cbxTable
            // 
            this.cbxTable.FormattingEnabled = true;
            this.cbxTable.Location = new System.Drawing.Point(106, 9);
            this.cbxTable.Name = "cbxTable";
            this.cbxTable.Size = new System.Drawing.Size(121, 21);
            this.cbxTable.TabIndex = 0;
            this.cbxTable.SelectedIndexChanged += new System.EventHandler(this.OnClickTable);
            this.cbxTable.Click += new System.EventHandler(this.OnClickTable);
            // 
            // txtTable
            // 
            this.txtTable.AutoSize = true;
            this.txtTable.Location = new System.Drawing.Point(12, 9);
            this.txtTable.Name = "txtTable";
            this.txtTable.Size = new System.Drawing.Size(61, 13);
            this.txtTable.TabIndex = 1;
            this.txtTable.Text = "HGU Table";
            // 
            // cbxIDField
            // 
            this.cbxIDField.FormattingEnabled = true;
            this.cbxIDField.Location = new System.Drawing.Point(106, 37);
            this.cbxIDField.Name = "cbxIDField";
            this.cbxIDField.Size = new System.Drawing.Size(121, 21);
            this.cbxIDField.TabIndex = 2;
            // 
            // cbxNameField
            // 
            this.cbxNameField.FormattingEnabled = true;
            this.cbxNameField.Location = new System.Drawing.Point(106, 65);
            this.cbxNameField.Name = "cbxNameField";
            this.cbxNameField.Size = new System.Drawing.Size(121, 21);
            this.cbxNameField.TabIndex = 3;
            // 
            // txtID
            // 
            this.txtID.AutoSize = true;
            this.txtID.Location = new System.Drawing.Point(13, 37);
            this.txtID.Name = "txtID";
            this.txtID.Size = new System.Drawing.Size(70, 13);
            this.txtID.TabIndex = 4;
            this.txtID.Text = "HGU ID Field";
            // 
            // txtName
            // 
            this.txtName.AutoSize = true;
            this.txtName.Location = new System.Drawing.Point(13, 65);
            this.txtName.Name = "txtName";
            this.txtName.Size = new System.Drawing.Size(87, 13);
            this.txtName.TabIndex = 5;
            this.txtName.Text = "HGU Name Field";
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(70, 107);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 6;
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.OnOK);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(152, 107);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 7;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.OnCancel);
            // 
            // FormHGUSetup
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(244, 142);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.txtName);
            this.Controls.Add(this.txtID);
            this.Controls.Add(this.cbxNameField);
            this.Controls.Add(this.cbxIDField);
            this.Controls.Add(this.txtTable);
            this.Controls.Add(this.cbxTable);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormHGUSetup";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Text = "HGU Setup";
            this.Load += new System.EventHandler(this.OnLoad);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        /// <summary>
        /// The combo boxes stay empty here, because OnLoad fills them and then applies the stored
        /// names through UpdateInitial.
        /// </summary>
        public FormHGUSetup(IApplication a_application, string a_table, string a_idfield, string a_namefield)
        {
            InitializeComponent();

            // Set application
            m_application = a_application;

            this.m_szTable = a_table;
            this.m_szIDField = a_idfield;
            this.m_szNameField = a_namefield;

            CenterToParent();
        }

        ~FormHGUSetup()
        {
            if (null != m_application)
            {
                // The application object is shared with the caller, so only the reference is dropped.
                m_application = null;
            }

        }

        /// <summary>
        /// The results come from each combo box's Text rather than its selected item, so a name the
        /// user typed that is not in the list is accepted as it is. Setting DialogResult closes the
        /// dialog when it is shown modally.
        /// </summary>
        private void OnOK(object sender, EventArgs e)
        {
            m_szTable = cbxTable.Text;
            m_szIDField = cbxIDField.Text;
            m_szNameField = cbxNameField.Text;
            this.DialogResult = DialogResult.OK;
        }

        private void OnCancel(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
        }


        /// <summary>
        /// This handler is wired to both SelectedIndexChanged and Click, so even clicking the table
        /// box rebuilds the field lists. If the document is neither a map nor a scene document, or
        /// no table matches the name, the field lists are left as they were.
        /// </summary>
        private void OnClickTable(object sender, EventArgs e)
        {
            ITable pTable;
            IFields pFields;

            LayersAndTables aTable = new LayersAndTables();

            if (m_application.Document is IMxDocument)
            {
                pTable = aTable.GetTableFromName(cbxTable.Text, (IMxDocument)m_application.Document);
            }
            else if (m_application.Document is ISxDocument)
            {
                pTable = aTable.GetTableFromName(cbxTable.Text, (ISxDocument)m_application.Document);
            }
            else
            {
                pTable = null;
            }

            if (null == pTable)
            {
                return;
            }

            pFields = pTable.Fields;

            // Clearing both lists before refilling them drops any field selection made for the
            // previous table.
            cbxIDField.Items.Clear();
            cbxNameField.Items.Clear();
            for (int i = 0; i < pFields.FieldCount; i++)
            {
                IField pField = pFields.get_Field(i);
                cbxIDField.Items.Add(pField.Name);
                cbxNameField.Items.Add(pField.Name);
            }
        }

        /// <summary>
        /// The listed names are the dataset names of each table in the focus map or scene table
        /// collection. Setting SelectedIndex to 0 raises SelectedIndexChanged, which fills the
        /// field lists for the first table.
        /// </summary>
        private void OnLoad(object sender, EventArgs e)
        {
            if (m_application.Document is IMxDocument)
            {
                IMxDocument pDoc = (IMxDocument)m_application.Document;
                ITableCollection pLayerColl = (ITableCollection)pDoc.FocusMap;

                for (int ippLayers = 0; ippLayers < pLayerColl.TableCount; ippLayers++)
                {
                    IDataset pLayerDataSet = (IDataset)pLayerColl.get_Table(ippLayers);
                    cbxTable.Items.Add(pLayerDataSet.Name);
                }

                if (pLayerColl.TableCount > 0)
                {
                    cbxTable.SelectedIndex = 0;
                }
                else
                {
                    cbxTable.Text = "";
                }

                Marshal.ReleaseComObject(pDoc);
            }
            else if (m_application.Document is ISxDocument)
            {
                ISxDocument pDoc = (ISxDocument)m_application.Document;
                ITableCollection pLayerColl = (ITableCollection)pDoc.Scene;

                for (int ippLayers = 0; ippLayers < pLayerColl.TableCount; ippLayers++)
                {
                    IDataset pLayerDataSet = (IDataset)pLayerColl.get_Table(ippLayers);
                    cbxTable.Items.Add(pLayerDataSet.Name);
                }

                if (pLayerColl.TableCount > 0)
                {
                    cbxTable.SelectedIndex = 0;
                }
                else
                {
                    cbxTable.Text = "";
                }

                Marshal.ReleaseComObject(pDoc);
            }

            // This has to run after the table list is filled, because it searches those items for
            // the stored table name.
            UpdateInitial();
        }

        /// <summary>
        /// Matching uses exact, case-sensitive string comparison. For example, if the stored table
        /// name equals the item at index 2, that item is selected, its fields are loaded, and the
        /// stored ID and name fields are selected wherever they appear. If nothing matches, the
        /// first table selected by OnLoad stays selected.
        /// </summary>
        private void UpdateInitial()
        {
            for (int i = 0; i < cbxTable.Items.Count; i++)
            {
                if (cbxTable.Items[i].ToString() == m_szTable)
                {
                    cbxTable.SelectedText = m_szTable;
                    cbxTable.SelectedIndex = i;
                    // This explicit call makes sure the field lists belong to the matched table
                    // even when its index was already selected, since SelectedIndexChanged does
                    // not fire in that case.
                    OnClickTable(null, null);

                    for (int j = 0; j < cbxIDField.Items.Count; j++)
                    {
                        if (cbxIDField.Items[j].ToString() == m_szIDField)
                        {
                            cbxIDField.SelectedText = m_szIDField;
                            cbxIDField.SelectedIndex = j;
                        }
                    }

                    for (int j = 0; j < cbxNameField.Items.Count; j++)
                    {
                        if (cbxNameField.Items[j].ToString() == m_szNameField)
                        {
                            cbxNameField.SelectedText = m_szNameField;
                            cbxNameField.SelectedIndex = j;
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Call this after the dialog closes. If OK was not pressed, it returns the values passed
        /// to the constructor.
        /// </summary>
        public void GetSetupResults(out string a_table, out string a_idfield, out string a_namefield)
        {
            a_table = this.m_szTable;
            a_idfield = this.m_szIDField;
            a_namefield = this.m_szNameField;
        }
    }
}
