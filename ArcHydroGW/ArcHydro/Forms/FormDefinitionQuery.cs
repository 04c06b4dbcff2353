/*
 * Filters the selected feature layer of a map or scene application by setting its definition
 * expression from two drop-down lists. Opening the field list fills it with "All" and the layer's
 * short-integer, integer, string and date fields, then refills the value list. Opening the value
 * list fills it with subtype names or with the distinct values of the chosen field, clearing the
 * layer's filter during the search and restoring it afterwards. Picking from either list builds an
 * equality expression for the chosen field and value, redraws the view, and signals completion
 * through the host's notify object. Without Application set, the lists report no layer selected
 * and picks only signal completion.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Globalization;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ArcHydroGW.Utilities;

namespace ArcHydroGW.ArcHydro.Forms
{
	internal class FormDefinitionQuery : System.Windows.Forms.UserControl
	{
		private System.ComponentModel.Container components;
		/// <summary>
		/// Host application, set through the Application property; every handler reads the selected
		/// layer from its document.
		/// </summary>
		private ESRI.ArcGIS.Framework.IApplication m_application;
		private System.Windows.Forms.ComboBox cbDQ;
		private System.Windows.Forms.ContainerControl ctrContainer;
		private System.Windows.Forms.ComboBox cbxField;
		private System.Windows.Forms.Label labelField;
		/// <summary>
		/// Optional completion callback from the host; LoseFocus calls it after each pick.
		/// </summary>
		private ESRI.ArcGIS.SystemUI.ICompletionNotify m_CompNotify;
        public FormDefinitionQuery()
		{
			//This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}
		/// <summary>
		/// Drops the application reference when the control is finalized; the application object is
		/// shared with the host, so it is not released.
		/// </summary>
		~FormDefinitionQuery()
		{
			if (m_application != null)
				m_application = null;
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.cbDQ = new System.Windows.Forms.ComboBox();
			this.ctrContainer = new System.Windows.Forms.ContainerControl();
			this.cbxField = new System.Windows.Forms.ComboBox();
			this.labelField = new System.Windows.Forms.Label();
			this.ctrContainer.SuspendLayout();
			this.SuspendLayout();
			// 
			// cbDQ
			// 
			this.cbDQ.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cbDQ.ForeColor = SystemColors.ControlText;
			this.cbDQ.ItemHeight = 13;
			this.cbDQ.Location = new System.Drawing.Point(148, 1);
			this.cbDQ.Name = "cbDQ";
			this.cbDQ.Size = new System.Drawing.Size(156, 21);
			this.cbDQ.TabIndex = 1;
			this.cbDQ.SelectedValueChanged +=new EventHandler(OnClick);
			this.cbDQ.DropDown +=new EventHandler(OnDropDown);
			// 
			// ctrContainer
			// 
			this.ctrContainer.Controls.Add(this.cbxField);
			this.ctrContainer.Controls.Add(this.labelField);
			this.ctrContainer.Controls.Add(this.cbDQ);
			this.ctrContainer.Location = new System.Drawing.Point(0, 0);
			this.ctrContainer.Name = "ctrContainer";
			this.ctrContainer.Size = new System.Drawing.Size(304, 26);
			this.ctrContainer.TabIndex = 2;
			this.ctrContainer.Paint += new System.Windows.Forms.PaintEventHandler(this.OnPaintContainer);

			// 
			// cbxField
			// 
			this.cbxField.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cbxField.ForeColor = SystemColors.ControlText;
			this.cbxField.Location = new System.Drawing.Point(29, 1);
			this.cbxField.Name = "cbxField";
			this.cbxField.Size = new System.Drawing.Size(117, 21);
			this.cbxField.TabIndex = 3;
			this.cbxField.SelectedValueChanged += new EventHandler(OnClickField);
			this.cbxField.DropDown += new EventHandler(OnDropDownField);

			// 
			// labelField
			// 
			this.labelField.AutoSize = true;
			this.labelField.Location = new System.Drawing.Point(-1, 4);
			this.labelField.Name = "labelField";
			this.labelField.Size = new System.Drawing.Size(32, 13);
			this.labelField.TabIndex = 2;
			this.labelField.Text = "Field:";
			// 
			// FormDefinitionQuery
			// 
			this.AutoScaleMode = AutoScaleMode.Inherit;
			this.BackColor = SystemColors.Menu;
			this.Controls.Add(this.ctrContainer);
			this.Name = "FormDefinitionQuery";
			this.Size = new System.Drawing.Size(304, 26);
			this.ctrContainer.ResumeLayout(false);
			this.ctrContainer.PerformLayout();
			this.ResumeLayout(false);

		}
		#endregion

        /// <summary>
        /// Write-only; the host hands in the object that LoseFocus notifies.
        /// </summary>
        public ICompletionNotify CompNotify
		{
			set
			{
				m_CompNotify = value;
			}
		}

		/// <summary>
		/// Fills the value list each time it opens. A subtype class lists its subtype names when its
		/// subtype field is chosen, otherwise it lists the distinct non-null values of the chosen
		/// field. "All" always comes first.
		/// </summary>
		private void OnDropDown(object sender, System.EventArgs e)
		{
			ILayer pLayer;
			IFeatureLayer pFLayer;
			IFeatureClass pFClass;
			IEnumSubtype pEnumSubtypes;
			ISubtypes pSubtypes;
			IMxDocument pMxDocument;
			ISxDocument pSxDocument;
			// Receives each subtype code during enumeration; the codes are not used here because
			// only names are listed.
			int testCode=0;
			// Cleared first so that repeated openings do not pile up entries.
			cbDQ.Items.Clear();

			// The selected layer comes from whichever document type the host provides, map or
			// scene.
			if(Application is IMxApplication)
			{
				pMxDocument = (IMxDocument)Application.Document;
				pLayer = pMxDocument.SelectedLayer;
				// Only the document is released; the layer reference is kept for the rest of the
				// method.
				Marshal.ReleaseComObject(pMxDocument);
			}
			else if(Application is ISxApplication)
			{
				pSxDocument = (ISxDocument)Application.Document;
				pLayer = pSxDocument.SelectedLayer;
				Marshal.ReleaseComObject(pSxDocument);
			}
			else
				pLayer = null;

			if (pLayer == null)
			{
				MessageBox.Show("No layer selected", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}

			if (!(pLayer is IFeatureLayer))
			{
				MessageBox.Show("Select layer is not a feature layer", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}

			pFLayer = (IFeatureLayer)pLayer;
			pFClass = pFLayer.FeatureClass;
			if (pFClass == null)
				return;
			// A failed cast means the class has no subtype support, and the list stays empty.
			try
			{
				pSubtypes = (ISubtypes)pFClass;
			}
			catch
			{
				return;
			}
			// Subtype names are listed only when the subtype field is chosen. DoQueryDef looks the
			// chosen name up to get its subtype code.
			if (pSubtypes.HasSubtype && string.Equals(pSubtypes.SubtypeFieldName, cbxField.Text, StringComparison.OrdinalIgnoreCase))
			{
				pEnumSubtypes = pSubtypes.Subtypes;
				cbDQ.Items.Add("All");
				string s = pEnumSubtypes.Next(out testCode);
				while (s != null)
				{
					cbDQ.Items.Add(s);
					s = pEnumSubtypes.Next(out testCode);
				}
				return;
			}
			string sFName = cbxField.Text;
			// When the chosen field text, such as "All" or an empty string, is not a field of the
			// class, the value list stays empty.
			if (-1 == pFClass.FindField(sFName))
				return;

			// The current filter is removed so the search sees every feature; the finally block
			// puts it back even if the search throws.
			string hold1 = ClearDefinitionExpression(pFLayer);

			string[] values = null;
			IFeatureCursor pCursor;
			IQueryFilter pFilter = new QueryFilterClass();
            // Null values are excluded, so none of them reach the list.
            pFilter.WhereClause = sFName + " IS NOT NULL ORDER BY " + sFName;
			try
			{
				pCursor = pFLayer.Search(pFilter, false);
				// A null result still leaves "All" as the only entry.
				values = GetUniqueValues(pCursor, sFName);
				Marshal.ReleaseComObject(pCursor);
				cbDQ.Items.Add("All");
				if (values != null)
					foreach (string o in values)
						cbDQ.Items.Add(o);
			}
			finally
			{
				SetDefinitionExpression(pFLayer, hold1);
			}
		}

		/// <summary>
		/// Applies the chosen value to the selected layer; if that layer is not a feature layer,
		/// nothing is filtered, but completion is still signalled.
		/// </summary>
		private void OnClick(object sender, System.EventArgs e)
		{
			if (m_application == null)
			{
				LoseFocus();
				return;
			}

			ILayer pLayer;
			IFeatureLayer pFLayer;

			if (m_application is IMxApplication)
			{
				IMxDocument pMxDocument = (IMxDocument)m_application.Document;
				pLayer = pMxDocument.SelectedLayer;
				pFLayer = pLayer as IFeatureLayer;
				if (pFLayer != null)
					QueryDef(pMxDocument, pFLayer);
				Marshal.ReleaseComObject(pMxDocument);
			}
			else if (m_application is ISxApplication)
			{
				ISxDocument pSxDocument = (ISxDocument)m_application.Document;
				pLayer = pSxDocument.SelectedLayer;
				pFLayer = pLayer as IFeatureLayer;
				if (pFLayer != null)
					QueryDef(pSxDocument, pFLayer);
				Marshal.ReleaseComObject(pSxDocument);
			}
			LoseFocus();
		}


		/// <summary>
		/// Window handle of the inner container as an int; reading Handle creates the handle if it
		/// does not exist yet.
		/// </summary>
		public int ContainerHwnd
		{
			get
			{
				return ctrContainer.Handle.ToInt32();
			}
		}
		#region Query Definition
        /// <summary>
        /// Scene path: sets the expression, invalidates that layer in the scene graph, then redraws
        /// all viewers.
        /// </summary>
        private void QueryDef(ISxDocument pSxDoc, IFeatureLayer pLayer)
		{
			DoQueryDef(pLayer);
			pSxDoc.Scene.SceneGraph.Invalidate(pLayer, true, true);
			RefreshDocument();
		}
        /// <summary>
        /// Map path: sets the expression, partially redraws the geography and selection phases for
        /// the layer, then refreshes the whole active view.
        /// </summary>
        private void QueryDef(IMxDocument pMxDoc, IFeatureLayer pLayer)
		{
			DoQueryDef(pLayer);
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography | esriViewDrawPhase.esriViewGeoSelection, pLayer, null);
			RefreshDocument();
		}
		/// <summary>
		/// Builds "field = value" and writes it to the layer's definition expression; the form of
		/// the value depends on whether the field is the subtype field, a string field, a date
		/// field or another field.
		/// </summary>
		private void DoQueryDef(IFeatureLayer pLayer)
		{
			try
			{
				IFeatureLayer pFLayer;
				pFLayer = (IFeatureLayer)pLayer;
				IFeatureLayerDefinition pFDef;
				pFDef = (IFeatureLayerDefinition)pFLayer;

				string sFName;
				sFName = cbxField.Text;

				// A filter is written only when both a real field and a real value are chosen;
				// "All" or empty text in either list clears the expression so every feature shows.
				if (sFName != "All" && sFName != "" && cbDQ.Text != "" && cbDQ.Text != "All")
				{
					// For the subtype field, the stored code is used. A chosen name whose code is
					// 2 gives "FIELD = 2".
					if (HasSubType(pLayer) && string.Equals(((ISubtypes)pLayer.FeatureClass).SubtypeFieldName, sFName, StringComparison.OrdinalIgnoreCase))
					{
						// The subtype code is looked up from the chosen subtype name.
						pFDef.DefinitionExpression = sFName + " = " + GetSubtypeCode(pLayer, cbDQ.Text).ToString();
					}
					else if (FieldIsString(pLayer, sFName))
						pFDef.DefinitionExpression = sFName + " = '" + cbDQ.Text.Replace("'", "''") + "'";
					else if (FieldIsDate(pLayer, sFName))
					{
						IDataset inData;
						IWorkspace inWS;
						inData = (IDataset)pFLayer;
						inWS = inData.Workspace;
						string predate, postdate;
						// The delimiters depend on the workspace holding the layer's data.
						GetDateDelimiters(inWS, out predate, out postdate);
						string hold;
						// The value text is parsed in the current culture and written back as
						// yyyy-MM-dd HH:mm:ss in the invariant culture, between the delimiters.
						hold = sFName + " = " + predate + DateTime.Parse(cbDQ.Text).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + postdate;
						pFDef.DefinitionExpression = hold;
					}
					else
						pFDef.DefinitionExpression = sFName + " = " + cbDQ.Text;
				}
				else pFDef.DefinitionExpression = "";
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Redraws the whole scene or map after a filter change; errors are swallowed.
		/// </summary>
		private void RefreshDocument()
		{
			try
			{
				IDocument pDoc = Application.Document;
				if (pDoc is ISxDocument)
				{
					ISxDocument pSxDoc = (ISxDocument)pDoc;
					pSxDoc.Scene.SceneGraph.RefreshViewers();
					Marshal.ReleaseComObject(pSxDoc);
				}
				else if (pDoc is IMxDocument)
				{
					IMxDocument pMxDoc = (IMxDocument)pDoc;
					pMxDoc.ActiveView.Refresh();
					Marshal.ReleaseComObject(pMxDoc);
				}
			}
			catch (Exception)
			{
			}
		}

		#endregion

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
		/// Tells the host the control is done, so focus can return to it; does nothing without a
		/// callback.
		/// </summary>
		private void LoseFocus()
		{
			if (m_CompNotify != null)
				m_CompNotify.SetComplete();
		}
		#region Unique Values
		/// <summary>
		/// Returns null when the field is missing or on any error, and the caller then lists only
		/// "All". The array grows if there are more values than UniqueValueCount reported.
		/// </summary>
		private string[] GetUniqueValues(IFeatureCursor pCursor, string a_fieldname)
		{
			string[] valarray = null;

			try
			{
				int i = 0;
				//search layer get values for this one field
				if (-1 == pCursor.FindField(a_fieldname))
					return valarray;

				IDataStatistics pDS;
				System.Collections.IEnumerator pEnumVar;

				//get the unique values for the field names on this layer
                pDS = new DataStatisticsClass();
				pDS.Field = a_fieldname;
				pDS.Cursor = (ICursor)pCursor;

				// Sized from the statistics' unique count; extra values still fit because the
				// array grows by one slot each time.
				valarray = new string[pDS.UniqueValueCount];
				pEnumVar = pDS.UniqueValues;
				pEnumVar.Reset();
				while (pEnumVar.MoveNext())
				{
					object V = pEnumVar.Current;
					// Values are stored as text; date values become current-culture text, which
					// DoQueryDef later parses back with DateTime.Parse.
					string V2 = V.ToString();
					if (i >= valarray.Length)
						valarray = GrowArray(valarray, valarray.Length + 1);
					valarray[i] = V2;
					i++;
				}
			}
			catch (Exception)
			{
			}
			return valarray;
		}
		/// <summary>
		/// Returns a copy enlarged to pNewSize with the old items first, the same array when
		/// pNewSize is not larger, and null for a null input.
		/// </summary>
		private string[] GrowArray(string[] pOldArray, int pNewSize)
		{
			int i = 0;
			string[] returnArray = null;
			if (pOldArray != null)
			{
				if (pNewSize <= pOldArray.Length)
					returnArray = pOldArray;
				else
				{
					returnArray = new string[pNewSize];
					foreach (string o in pOldArray)
					{
						returnArray[i] = o;
						i++;
					}
				}
			}
			return returnArray;
		}
		/// <summary>
		/// Removes the layer's filter and returns the old expression, or an empty string if the
		/// layer cannot be read.
		/// </summary>
		private string ClearDefinitionExpression(IFeatureLayer pLayer)
		{
			string hold1 = "";
			try
			{
				IFeatureLayerDefinition pDefLayer = (IFeatureLayerDefinition)pLayer;
				hold1 = pDefLayer.DefinitionExpression;
				pDefLayer.DefinitionExpression = "";
			}
			catch (Exception)
			{
				hold1 = "";
			}
			return hold1;
		}
		/// <summary>
		/// Writes the expression back and ignores any failure.
		/// </summary>
		private void SetDefinitionExpression(IFeatureLayer pLayer, string expression)
		{
			try
			{
				IFeatureLayerDefinition pDefLayer = (IFeatureLayerDefinition)pLayer;
				pDefLayer.DefinitionExpression = expression;
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// False both when the class has no subtypes and when the layer or class cannot be read as
		/// one with subtypes.
		/// </summary>
		private bool HasSubType(IFeatureLayer pLayer)
		{
			bool retVal = false;
			try
			{
				IFeatureLayer pFLayer = (IFeatureLayer)pLayer as IFeatureLayer;
				IFeatureClass pFclass = (IFeatureClass)pFLayer.FeatureClass;
				ISubtypes pSubtypes = (ISubtypes)pFclass;

				if (pSubtypes.HasSubtype)
				{
					retVal = true;
				}
			}
			catch (Exception)
			{
				retVal = false;
			}
			return retVal;
		}
		/// <summary>
		/// Linear, case-sensitive search of subtype names; it throws ArgumentException when no name
		/// matches, which DoQueryDef catches.
		/// </summary>
		private int GetSubtypeCode(IFeatureLayer pLayer, string name)
		{
			int code = 0;
			IEnumSubtype pEnumSubtypes = ((ISubtypes)pLayer.FeatureClass).Subtypes;
			string s = pEnumSubtypes.Next(out code);
			while (s != null)
			{
				if (s == name)
					return code;
				s = pEnumSubtypes.Next(out code);
			}
			throw new ArgumentException("Unknown subtype", "name");
		}
		/// <summary>
		/// True only when the field exists and has string type; a null layer, a missing field or an
		/// error gives false.
		/// </summary>
		private bool FieldIsString(IFeatureLayer pLayer, string fld)
		{
			bool bFld = false;
			try
			{
				if (pLayer == null)
					return bFld;
				IFeatureLayer pFLayer = (IFeatureLayer)pLayer as IFeatureLayer;
				IFeatureClass pFC = (IFeatureClass)pFLayer.FeatureClass;
				int iFld = pFC.FindField(fld);
				if (-1 != iFld)
				{
					IField pField = pFC.Fields.get_Field(iFld);
					if (pField.Type == esriFieldType.esriFieldTypeString)
						bFld = true;
				}
			}
			catch (Exception)
			{
			}
			return bFld;
		}
		#endregion
		/// <summary>
		/// After the container paints, the label and both lists are redrawn and raised so they stay
		/// visible above it.
		/// </summary>
		private void OnPaintContainer(object sender, System.Windows.Forms.PaintEventArgs e)
		{
			labelField.Invalidate();
			cbxField.Invalidate();
			cbDQ.Invalidate();

			labelField.BringToFront();
			cbxField.BringToFront();
			cbDQ.BringToFront();

		}

		/// <summary>
		/// Rebuilds the field list from the selected layer, then runs OnDropDown so the value list
		/// matches the current field text.
		/// </summary>
		private void OnDropDownField(object sender, System.EventArgs e)
		{
			cbxField.Items.Clear();
			ILayer pLayer;
			IFeatureLayer pFLayer;
			IFeatureClass pFClass;

			if(Application is IMxApplication)
			{
				IMxDocument pMxDocument = (IMxDocument)Application.Document;
				pLayer = pMxDocument.SelectedLayer;
				Marshal.ReleaseComObject(pMxDocument);
			}
			else if(Application is ISxApplication)
			{
				ISxDocument pSxDocument = (ISxDocument)Application.Document;
				pLayer = pSxDocument.SelectedLayer;
				Marshal.ReleaseComObject(pSxDocument);
			}
			else
				pLayer = null;

			if (pLayer == null)
			{
				MessageBox.Show("No layer selected", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}

			if (!(pLayer is IFeatureLayer))
			{
				MessageBox.Show("Select layer is not a feature layer", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}

			pFLayer = (IFeatureLayer)pLayer;
			pFClass = pFLayer.FeatureClass;
			if (pFClass == null)
				return;
			string[] fieldNames = this.GetDesiredFields(pFClass);
			// "All" comes first; choosing it makes DoQueryDef clear the filter.
			cbxField.Items.Add("All");
			foreach (string s in fieldNames)
			{
				cbxField.Items.Add(s);
			}
			this.OnDropDown(sender, e);
		}

		/// <summary>
		/// Reapplies the filter using the new field and the current value text; when that text is
		/// empty or "All", the layer's filter is cleared.
		/// </summary>
		private void OnClickField(object sender, System.EventArgs e)
		{
			if (m_application == null)
			{
				LoseFocus();
				return;
			}

			ILayer pLayer;
			IFeatureLayer pFLayer;

			if (m_application is IMxApplication)
			{
				IMxDocument pMxDocument = (IMxDocument)m_application.Document;
				pLayer = pMxDocument.SelectedLayer;
				pFLayer = pLayer as IFeatureLayer;
				if (pFLayer != null)
					QueryDef(pMxDocument, pFLayer);
				Marshal.ReleaseComObject(pMxDocument);
			}
			else if (m_application is ISxApplication)
			{
				ISxDocument pSxDocument = (ISxDocument)m_application.Document;
				pLayer = pSxDocument.SelectedLayer;
				pFLayer = pLayer as IFeatureLayer;
				if (pFLayer != null)
					QueryDef(pSxDocument, pFLayer);
				Marshal.ReleaseComObject(pSxDocument);
			}
			LoseFocus();
		}
		/// <summary>
		/// Two passes: the first marks each eligible field name and counts it, and the second
		/// compacts the marks into an array of that count. Fields OID, Shape, NAME (string), DEPTH
		/// (double) and WELLID (integer) give ["NAME", "WELLID"]. Any error gives null.
		/// </summary>
		private string[] GetDesiredFields(IFeatureClass pFC)
		{
			int i, j;
			int num = 0;
			string[] temparray;
			string[] destringarray = null;
			try
			{
				temparray = new string[pFC.Fields.FieldCount];
				for (i = 0; i < pFC.Fields.FieldCount; i++)
				{
					IField pField = pFC.Fields.get_Field(i);
					switch (pField.Type)
					{
						case esriFieldType.esriFieldTypeSmallInteger:
						case esriFieldType.esriFieldTypeInteger:
						case esriFieldType.esriFieldTypeString:
						case esriFieldType.esriFieldTypeDate:
							num++;
							temparray[i] = pField.Name;
							break;
						default:
							temparray[i] = "";
							break;
					}
				}
				destringarray = new string[num];
				for (i = 0, j = 0; i < pFC.Fields.FieldCount; i++)
				{
					if (temparray[i] != "")
					{
						destringarray[j] = temparray[i];
						j = j + 1;
					}
				}
			}
			catch (Exception)
			{
				destringarray = null;
			}
			return destringarray;
		}

		/// <summary>
		/// True only when the field exists and has date type; errors give false.
		/// </summary>
		private bool FieldIsDate(IFeatureLayer pLayer, string a_name)
		{
			try
			{
				int ifld = ((IFeatureLayer)pLayer).FeatureClass.FindField(a_name);
				if (ifld != -1)
				{
					IField pField = ((IFeatureLayer)pLayer).FeatureClass.Fields.get_Field(ifld);
					if (pField.Type == esriFieldType.esriFieldTypeDate)
						return true;
				}
			}
			catch (Exception)
			{
			}
			return false;
		}
		/// <summary>
		/// Date literal wrapping: date '...' when GPUtils.ComesFromFileGDB reports true for the
		/// workspace, otherwise #...#.
		/// </summary>
		private void GetDateDelimiters(IWorkspace pWS, out string pre, out string post)
		{
			if(GPUtils.ComesFromFileGDB(pWS))
			{
				pre = "date '";
				post = "'";
				return;
			}
			else
			{
				pre = "#";
				post = "#";
				return;
			}
		}

	}
}
