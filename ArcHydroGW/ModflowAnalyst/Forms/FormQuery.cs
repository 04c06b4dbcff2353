/*
 * A toolbar user control that filters the selected feature layers in an ArcMap or ArcScene
 * document by setting each layer's definition expression. The expression is built from two numeric
 * spinners (K and SPID) and a time combo box. Callers set Application and CompNotify, and fill
 * ranges and lists through SetMaxScl, SetSclValues and SetCbxItems. Any change to the controls
 * runs OnClick, which collects the selected layers, builds an expression per feature layer with
 * GetExpression, applies it through QueryDef and then signals completion. The time box's context
 * menu sets m_TimeValue, which GetExpression reads to choose which time field the filter targets.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.ADF;
using System.Windows.Forms;
using ArcHydroGW.ModflowAnalyst.Toolbar;

namespace ArcHydroGW.ModflowAnalyst.Forms
{
	public class FormQuery : System.Windows.Forms.UserControl
	{
		#region const strings
		/// <summary>
		/// Logical filter names handed to ToolbarFilterHelper.FindFilterField, which returns the
		/// real field name on the feature class; the three time names also serve as menu captions
		/// and as the values SetTimeValueOption accepts.
		/// </summary>
		const string K_VALUE = "k";
		const string SPID_VALUE = "SPID";
		const string TOTAL_TIME = "TotalTime";
		const string PERIOD_TIME = "PeriodTime";
		const string ABSOLUTE_TIME = "AbsoluteTime";
		#endregion
		#region class private members
		private IApplication		m_application;
		private ICompletionNotify	m_CompNotify;
		/// <summary>
		/// Logical name of the time field the time filter compares against; it starts as TotalTime
		/// and changes only through the three menu handlers or SetTimeValueOption.
		/// </summary>
		private string				m_TimeValue = TOTAL_TIME;
		#endregion
		#region Windows Form Designer generated fields
		// Required designer variable.
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Both spinners start with Maximum 0 in InitializeComponent, so they can only show 0 (no
		/// filter) until SetMaxScl raises them.
		/// </summary>
		private System.Windows.Forms.NumericUpDown sclK;
		private System.Windows.Forms.Label labelK;
		private System.Windows.Forms.ContainerControl ctrContain;
		private System.Windows.Forms.Label labelSPID;
		private System.Windows.Forms.NumericUpDown sclSPID;
		private System.Windows.Forms.Label labelTime;
		private System.Windows.Forms.ComboBox cbxTime;
		private ContextMenuStrip contextMenuStripTime;
		private ToolStripMenuItem totalTimeToolStripMenuItem;
		private ToolStripMenuItem periodTimeToolStripMenuItem;
		private ToolStripMenuItem absoluteTimeToolStripMenuItem;
		#endregion
		public FormQuery()
		{
			InitializeComponent();
		}

		~FormQuery()
		{
			if (m_application != null)
				m_application = null;
		}

		public string TimeValue
		{
			get { return m_TimeValue; }
		}

		/// <summary>
		/// Sets the time field and syncs the menu check marks; any unrecognised string, null
		/// included, falls back to TotalTime. Passing null sender and args works because the
		/// handlers never read them.
		/// </summary>
		public void SetTimeValueOption(string szTime)
		{
			//this is always called AFTER the constructor
			switch (szTime)
			{
				case TOTAL_TIME:
					m_TimeValue = TOTAL_TIME;
					OnClickTotalTime(null, null);
					break;
				case PERIOD_TIME:
					m_TimeValue = szTime;
					OnClickPeriodTime(null, null);
					break;
				case ABSOLUTE_TIME:
					m_TimeValue = szTime;
					OnClickAbsoluteTIme(null, null);
					break;
				default:
					m_TimeValue = TOTAL_TIME;
					OnClickTotalTime(null, null);
					break;
			}
		}

		public ICompletionNotify CompNotify
		{
			set{m_CompNotify = value;}
		}

		/// <summary>
		/// Builds an AND-joined list of equality tests, e.g. K 3, SPID 0 and time "1/1/2000" on a
		/// file geodatabase layer gives "&lt;kfield&gt; = 3 AND &lt;timefield&gt; = date
		/// '1/1/2000'". A spinner at 0 adds no test, a field not found (index -1) is skipped, and a
		/// null layer or no tests gives "", which clears the filter.
		/// </summary>
		private string GetExpression(IFeatureLayer pLayer)
		{
			string szExpression = "";
			if (pLayer == null)
				return szExpression;
			string szKField, szSPIDField, szTimeField;
			
			//get the actual field name for the three filter fields
			int nKFieldIndex = ToolbarFilterHelper.FindFilterField(pLayer.FeatureClass, K_VALUE, out szKField);
			int nSPIDFieldIndex = ToolbarFilterHelper.FindFilterField(pLayer.FeatureClass, SPID_VALUE, out szSPIDField);
			// Which time field is looked up depends on the menu choice stored in m_TimeValue.
			int nTimeFieldIndex = ToolbarFilterHelper.FindFilterField(pLayer.FeatureClass, m_TimeValue, out szTimeField);

			//build the expression
			if ( 0 != sclK.Value && -1 != nKFieldIndex )
				szExpression += szKField + " = " + sclK.Value;
			if (0 != sclSPID.Value && -1 != nSPIDFieldIndex)
			{
				if (szExpression.Length != 0)
					szExpression += " AND ";
				szExpression += szSPIDField + " = " + sclSPID.Value;
			}
			// Empty text is the blank first entry added by SetCbxItems and means no time filter.
			if (cbxTime.Text != "" && -1 != nTimeFieldIndex)
			{
				if (szExpression.Length != 0)
					szExpression += " AND ";
				szExpression += szTimeField + " = " + GetFormattedSQLDateString(pLayer, cbxTime.Text);
			}
			return szExpression;
		}
		/// <summary>
		/// ArcScene variant: after setting the expression it invalidates the layer in the scene
		/// graph and then refreshes every viewer through RefreshDocument.
		/// </summary>
		private void QueryDef(ISxDocument pSxDoc, IFeatureLayer pLayer)
		{
			if (pLayer == null)
				return;	//pLayer is not a valid feature layer
			
			IFeatureLayerDefinition pFeatureDef = pLayer as IFeatureLayerDefinition;
			try
			{
				pFeatureDef.DefinitionExpression = GetExpression(pLayer);
			}
			catch (Exception)
			{
				// If building or assigning the expression throws, the layer is left unfiltered
				// rather than keeping its previous expression.
				pFeatureDef.DefinitionExpression = "";
			}

			pSxDoc.Scene.SceneGraph.Invalidate(pLayer, true, true);
			RefreshDocument();
		}

		/// <summary>
		/// ArcMap variant: only the geography draw phase of this one layer is redrawn, not the
		/// whole view.
		/// </summary>
		private void QueryDef(IMxDocument pMxDoc, IFeatureLayer pLayer)
		{
			if (pLayer == null)
				return;	//pLayer is not a valid feature layer

			IFeatureLayerDefinition pFeatureDef = pLayer as IFeatureLayerDefinition;
			try
			{
				pFeatureDef.DefinitionExpression = GetExpression(pLayer);
			}
			catch (Exception)
			{
				pFeatureDef.DefinitionExpression = "";
			}

			//redraw the display
			pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pLayer, null);
		}

		/// <summary>
		/// Redraws the full view of whichever document type the application holds, then releases
		/// that COM reference.
		/// </summary>
		private void RefreshDocument()
		{
			IDocument pDoc = Application.Document;
			if (pDoc is ISxDocument)
			{
				ISxDocument pSxDoc = pDoc as ISxDocument;
				pSxDoc.Scene.SceneGraph.RefreshViewers();
				Marshal.ReleaseComObject(pSxDoc);
			}
			else if (pDoc is IMxDocument)
			{
				IMxDocument pMxDoc = pDoc as IMxDocument;
				pMxDoc.ActiveView.Refresh();
				Marshal.ReleaseComObject(pMxDoc);
			}
		}
		public IApplication	Application
		{
			get{return m_application;}
			set	{m_application = value;}
		}
		/// <summary>
		/// Handle of the inner container control, not of the user control itself.
		/// </summary>
		public int FormHwnd
		{
			get{return ctrContain.Handle.ToInt32();}
		}
		/// <summary>
		/// Wired to both spinners' ValueChanged and the combo box's SelectedValueChanged, so each
		/// change re-filters every selected feature layer; selected layers that are not feature
		/// layers are skipped.
		/// </summary>
		private void OnClick(object sender, System.EventArgs e)
		{
			//if appliation is not set, cannot build expression for feature definition: Query
			if (m_application == null)
			{
				//have to notify the menu system our work is done. otherwise the menu will get a spurious click sent to it
				if(m_CompNotify != null)
					m_CompNotify.SetComplete();
				return;
			}
			IMxDocument		pMxDoc;
			ISxDocument		pSxDoc;
			ILayer[]		pLayers;
			IFeatureLayer	pLayer;
			// The application type decides which document interface and redraw path are used; an
			// application of neither type filters nothing but still signals completion below.
			if	(m_application is IMxApplication)
			{
				pMxDoc =  (IMxDocument)m_application.Document;
				pLayers = SelectedLayers(pMxDoc);
				if (pLayers != null)
				{
					foreach(ILayer pl in pLayers)
					{
						pLayer = pl as IFeatureLayer;
						if (pLayer != null)
							QueryDef(pMxDoc, pLayer);
					}
				}
				Marshal.ReleaseComObject(pMxDoc);

			}
			else if (m_application is ISxApplication)
			{
				pSxDoc = (ISxDocument)m_application.Document;
				pLayers = SelectedLayers(pSxDoc);
				if (pLayers != null)
				{
					foreach (ILayer pl in pLayers)
					{
						pLayer = pl as IFeatureLayer;
						if (pLayer != null)
							QueryDef(pSxDoc, pLayer);
					}
				}
				Marshal.ReleaseComObject(pSxDoc);
			}
			// Completion is signalled on every path, including when the selection holds no layers.
			if(m_CompNotify != null)
				m_CompNotify.SetComplete();
		}

		public void EnableItems(bool a_enabled)
		{
			sclK.Enabled = a_enabled;
			sclSPID.Enabled = a_enabled;
			cbxTime.Enabled = a_enabled;
		}
		/// <summary>
		/// A maximum of 0 pins a spinner at 0, which GetExpression treats as no filter.
		/// </summary>
		public void SetMaxScl(int a_maxk, bool a_enablek, int a_maxspid, bool a_enablespid)
		{
			sclK.Maximum = a_maxk;
			sclK.Enabled = a_enablek;
			sclSPID.Maximum = a_maxspid;
			sclSPID.Enabled = a_enablespid;
		}

		/// <summary>
		/// Negative values are clamped to 0. NumericUpDown throws when Value exceeds Maximum, so
		/// SetMaxScl must raise the maximum first. A changed value fires ValueChanged and so runs
		/// OnClick.
		/// </summary>
		public void SetSclValues(int a_kval, int a_spidval)
		{
			if (a_kval < 0)
				a_kval = 0;
			if (a_spidval < 0)
				a_spidval = 0;
			sclK.Value = a_kval;
			sclSPID.Value = a_spidval;
		}
		/// <summary>
		/// Rebuilds the list with a blank first entry meaning no time filter; with null times only
		/// the blank entry remains.
		/// </summary>
		public void SetCbxItems(string[] a_times, bool a_enabletime)
		{
			cbxTime.Enabled = a_enabletime;
			cbxTime.Items.Clear();
			cbxTime.Items.Add("");//default to nothing selected
			if (a_times == null)
				return;
			foreach (string sz in a_times)
			{
				cbxTime.Items.Add(sz);
			}
		}

		/// <summary>
		/// Selects the entry whose text equals szTime, or the blank entry if there is none; a
		/// changed selection fires SelectedValueChanged and so runs OnClick.
		/// </summary>
		public void SetCbxValue(string szTime)
		{
			int nIndex;
			bool bFound = false;
			for (nIndex=0;nIndex<cbxTime.Items.Count;nIndex++)
			{
				if (cbxTime.Items[nIndex].ToString() == szTime)
				{
					bFound = true;
					cbxTime.Text = szTime;
				}
			}
			if (!bFound)
				cbxTime.Text = "";
		}

		/// <summary>
		/// Returns null when nothing is selected, an empty array when the selected item is a map or
		/// anything else that is neither a layer nor a set, one element for a single layer, and
		/// every layer in a selected set.
		/// </summary>
		private ILayer[] SelectedLayers(IMxDocument pMxDoc)
		{
			ILayer[] pLayerArray = new ILayer[0];

			if (pMxDoc.SelectedItem == null)
				return null;

			//ArcMap returns either 1) a Map, or
			// 2) a layer, or 3) a Set

			//Case 2) layer
			if (pMxDoc.SelectedItem is ILayer)
			{
				//Merely grow the layer to fit 1 new layer in
				pLayerArray = GrowArray(pLayerArray, 1);
				pLayerArray[0] = pMxDoc.SelectedItem as ILayer;
			}

			//Case 3) a set
			if (pMxDoc.SelectedItem is ESRI.ArcGIS.esriSystem.ISet)
			{
				int nSelected = 0;
				ILayer pLayer = null;
				ISet pSet = pMxDoc.SelectedItem as ISet;

				// Rewinds the set's enumerator so that Next starts from the first element.
				pSet.Reset();

				object pObj = pSet.Next();
				while (pObj != null)
				{
					// Each layer grows the array by one copy, e.g. three layers give lengths 1, 2
					// and 3, with the newest at the last index; elements that are not layers are
					// skipped.
					if (pObj is ILayer)
					{
						nSelected += 1;
						//Allow for MULTIPLE layers to be selected
						pLayer = pObj as ILayer;
						//Grow our array one larger each time
						pLayerArray = GrowArray(pLayerArray, pLayerArray.Length + 1);
						//add the current layer to the last element in the array
						pLayerArray[pLayerArray.Length-1] = pLayer;
					}
					pObj = pSet.Next();
				}
			}
			return pLayerArray;
		}
		/// <summary>
		/// Same selection logic as the ArcMap overload, applied to a scene document.
		/// </summary>
		private ILayer[] SelectedLayers(ISxDocument pSxDoc)
		{
			ILayer[] pLayerArray = new ILayer[0];

			if (pSxDoc.SelectedItem == null)
				return null;

			//ArcMap returns either 1) a Map, or
			// 2) a layer, or 3) a Set

			//Case 2) layer
			if (pSxDoc.SelectedItem is ILayer)
			{
				//Merely grow the layer to fit 1 new layer in
				pLayerArray = GrowArray(pLayerArray, 1);
				pLayerArray[0] = pSxDoc.SelectedItem as ILayer;
			}

			//Case 3) a set
			if (pSxDoc.SelectedItem is ESRI.ArcGIS.esriSystem.ISet)
			{
				int nSelected = 0;
				ILayer pLayer = null;
				ISet pSet = pSxDoc.SelectedItem as ISet;

				pSet.Reset();

				object pObj = pSet.Next();
				while (pObj != null)
				{
					if (pObj is ILayer)
					{
						nSelected += 1;
						//Allow for MULTIPLE layers to be selected
						pLayer = pObj as ILayer;
						//Grow our array one larger each time
						pLayerArray = GrowArray(pLayerArray, pLayerArray.Length + 1);
						//add the current layer to the last element in the array
						pLayerArray[pLayerArray.Length-1] = pLayer;
					}
					pObj = pSet.Next();
				}
			}
			return pLayerArray;
		}

		/// <summary>
		/// Copies the old elements to the front of a new array and leaves the rest null; returns
		/// the same array when the new size is not larger, and null when given null.
		/// </summary>
		private ILayer[] GrowArray(ILayer[] pOldArray, int pNewSize)
		{
			int i = 0;
			ILayer[] pNewArray = null;

			if (pOldArray != null)
			{
				if (pNewSize <= pOldArray.Length)
					pNewArray = pOldArray;
				else
				{
					pNewArray = new ILayer[pNewSize];
					foreach (ILayer pLayer in pOldArray)
					{
						pNewArray[i] = pLayer;
						i += 1;
					}
				}
			}
			return pNewArray;
		}

		/// <summary>
		/// On every paint of the container, repaints the labels and inputs and raises them to the
		/// front of the z-order.
		/// </summary>
		private void OnPaintContainer(object sender, PaintEventArgs e)
		{
			labelK.Invalidate();
			sclK.Invalidate();
			labelSPID.Invalidate();
			sclSPID.Invalidate();
			labelTime.Invalidate();
			cbxTime.Invalidate();

			//Bring to front so the controls are visible
			labelK.BringToFront();
			sclK.BringToFront();
			labelSPID.BringToFront();
			sclSPID.BringToFront();
			labelTime.BringToFront();
			cbxTime.BringToFront();
		}

		/// <summary>
		/// Wraps the combo text as a date literal whose form depends on the workspace, e.g.
		/// "1/1/2000" becomes "date '1/1/2000'" for a file geodatabase and "#1/1/2000#" otherwise;
		/// empty input returns "".
		/// </summary>
		private string GetFormattedSQLDateString(IFeatureLayer pFL, string szDate)
		{
			string szFormattedDate = "";
			if (szDate.Length == 0)
				return szFormattedDate;
			IWorkspace pWS;

			IFeatureClass pFC = pFL.FeatureClass;
			IDataset pDS = pFC as IDataset;
			pWS = pDS.Workspace;

			bool bComesFromFileGDB = ComesFromFileGDB(pWS);

			//For some odd reason, the SDE query must be of form #mm/dd/yyyy # whereas... (the datestring signifies an access like database)...
			if (!bComesFromFileGDB)
			{
				szFormattedDate = "#";
				szFormattedDate += szDate;
				szFormattedDate += "#";
			}
			else //for some odd reason, a FileGDB query must be of form date 'mm/dd/yyyy' (note datestring signifies we are NOT in access like database)...
			{
				szFormattedDate = "date '";
				szFormattedDate += szDate;
				szFormattedDate += "'";
			}
			return szFormattedDate;
		}
		
		/// <summary>
		/// Check if the Workspace is from a file Geodatabase
		/// </summary>
		/// <param name="a_WS">Input Workspace</param>
		/// <returns>true if the Workspace comes from a file Geodatabase, false otherwise</returns>
		protected bool ComesFromFileGDB(IWorkspace a_WS)
		{
			bool bRes = false;

			// Compares the string form of the workspace factory's class ID with the fixed class ID
			// set here; equal strings mean the workspace came from that factory.
			UID fileGdbFactoryId = new UIDClass();
			fileGdbFactoryId.Value = "{71FE75F0-EA0C-4406-873E-B7D53748AE7E}";

			UID pCurrentWorkspaceFactoryID = a_WS.WorkspaceFactory.GetClassID() as UID;
			
			string szWorkspaceFactoryId = fileGdbFactoryId.Value.ToString();//value of stock FileGDB factory
			
			string szCurrentWorkspaceFactoryID = pCurrentWorkspaceFactoryID.Value.ToString();//value of current WS factory
			
			if (szWorkspaceFactoryId == szCurrentWorkspaceFactoryID)
				bRes = true;//its a file Geodatabase

			return bRes;
		}

		/// <summary>
		/// Each menu handler leaves exactly one item checked and sets m_TimeValue; it does not
		/// re-run the query, so the chosen field takes effect on the next control change.
		/// </summary>
		private void OnClickTotalTime(object sender, System.EventArgs e)
		{
			totalTimeToolStripMenuItem.Checked = true;
			periodTimeToolStripMenuItem.Checked = false;
			absoluteTimeToolStripMenuItem.Checked = false;
			m_TimeValue = TOTAL_TIME;
		}

		private void OnClickPeriodTime(object sender, System.EventArgs e)
		{
			totalTimeToolStripMenuItem.Checked = false;
			periodTimeToolStripMenuItem.Checked = true;
			absoluteTimeToolStripMenuItem.Checked = false;
			m_TimeValue = PERIOD_TIME;
		}

		private void OnClickAbsoluteTIme(object sender, System.EventArgs e)
		{
			totalTimeToolStripMenuItem.Checked = false;
			periodTimeToolStripMenuItem.Checked = false;
			absoluteTimeToolStripMenuItem.Checked = true;
			m_TimeValue = ABSOLUTE_TIME;
		}

		/// <summary>
		/// re-draw display to show selected items, in case selction semantics have changed
		/// </summary>
		private void OnMouseUpToolbar(object sender, MouseEventArgs e)
		{
			// Wired to MouseUp on both spinners; it redraws the selected feature layers without
			// changing their definition expressions.
			IMxDocument pMxDoc;
			ISxDocument pSxDoc;
			ILayer[] pLayers;
			IFeatureLayer pLayer;
			if	(m_application is IMxApplication)
			{
				pMxDoc =  (IMxDocument)m_application.Document;
				pLayers = SelectedLayers(pMxDoc);
				if (pLayers != null)
				{
					foreach (ILayer pl in pLayers)
					{
						pLayer = pl as IFeatureLayer;
						if (pLayer != null)
						{
							//redraw the display
							pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, pLayer, null);
						}
					}
				}
				Marshal.ReleaseComObject(pMxDoc);

			}
			else if (m_application is ISxApplication)
			{
				pSxDoc = (ISxDocument)m_application.Document;
				pLayers = SelectedLayers(pSxDoc);
				if (pLayers != null)
				{
					foreach (ILayer pl in pLayers)
					{
						pLayer = pl as IFeatureLayer;
						if (pLayer != null)
						{
							//redraw the display
							pSxDoc.Scene.SceneGraph.Invalidate(pLayer, true, true);
						}
					}
				}
				Marshal.ReleaseComObject(pSxDoc);
			}
		}
		#region Component Designer generated code
		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// components owns the time context menu strip, so disposing it here frees that menu
			// along with the container.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.ctrContain = new System.Windows.Forms.ContainerControl();
			this.sclK = new System.Windows.Forms.NumericUpDown();
			this.labelK = new System.Windows.Forms.Label();
			this.labelSPID = new System.Windows.Forms.Label();
			this.sclSPID = new System.Windows.Forms.NumericUpDown();
			this.cbxTime = new System.Windows.Forms.ComboBox();
			this.contextMenuStripTime = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.totalTimeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.periodTimeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.absoluteTimeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.labelTime = new System.Windows.Forms.Label();
			this.ctrContain.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.sclK)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.sclSPID)).BeginInit();
			this.contextMenuStripTime.SuspendLayout();
			this.SuspendLayout();
			// 
			// ctrContain
			// 
			this.ctrContain.Controls.Add(this.sclK);
			this.ctrContain.Controls.Add(this.labelK);
			this.ctrContain.Controls.Add(this.labelSPID);
			this.ctrContain.Controls.Add(this.sclSPID);
			this.ctrContain.Controls.Add(this.cbxTime);
			this.ctrContain.Controls.Add(this.labelTime);
			this.ctrContain.Location = new System.Drawing.Point(0, 0);
			this.ctrContain.Name = "ctrContain";
			this.ctrContain.Size = new System.Drawing.Size(288, 26);
			this.ctrContain.TabIndex = 0;
			this.ctrContain.Paint += new System.Windows.Forms.PaintEventHandler(this.OnPaintContainer);
			// 
			// sclK
			// 
			this.sclK.Location = new System.Drawing.Point(18, 2);
			this.sclK.Maximum = new decimal(new int[] {
															 0,
															 0,
															 0,
															 0});
			this.sclK.Name = "sclK";
			this.sclK.Size = new System.Drawing.Size(44, 20);
			this.sclK.TabIndex = 2;
			this.sclK.ValueChanged += new System.EventHandler(this.OnClick);
			this.sclK.MouseUp += new System.Windows.Forms.MouseEventHandler(this.OnMouseUpToolbar);
			// 
			// labelK
			// 
			this.labelK.AutoSize = true;
			this.labelK.Location = new System.Drawing.Point(0, 4);
			this.labelK.Name = "labelK";
			this.labelK.Size = new System.Drawing.Size(17, 13);
			this.labelK.TabIndex = 0;
			this.labelK.Text = "K:";
			// 
			// labelSPID
			// 
			this.labelSPID.AutoSize = true;
			this.labelSPID.Location = new System.Drawing.Point(64, 4);
			this.labelSPID.Name = "labelSPID";
			this.labelSPID.Size = new System.Drawing.Size(35, 13);
			this.labelSPID.TabIndex = 1;
			this.labelSPID.Text = "SPID:";
			// 
			// sclSPID
			// 
			this.sclSPID.Location = new System.Drawing.Point(99, 2);
			this.sclSPID.Maximum = new decimal(new int[] {
															 0,
															 0,
															 0,
															 0});
			this.sclSPID.Name = "sclSPID";
			this.sclSPID.Size = new System.Drawing.Size(44, 20);
			this.sclSPID.TabIndex = 2;
			this.sclSPID.ValueChanged += new System.EventHandler(this.OnClick);
			this.sclSPID.MouseUp += new System.Windows.Forms.MouseEventHandler(this.OnMouseUpToolbar);
			// 
			// cbxTime
			// 
			this.cbxTime.ContextMenuStrip = this.contextMenuStripTime;
			this.cbxTime.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbxTime.FormattingEnabled = true;
			this.cbxTime.Location = new System.Drawing.Point(176, 2);
			this.cbxTime.Name = "cbxTime";
			this.cbxTime.Size = new System.Drawing.Size(108, 21);
			this.cbxTime.TabIndex = 2;
			this.cbxTime.SelectedValueChanged += new System.EventHandler(this.OnClick);
			// 
			// contextMenuStripTime
			// 
			this.contextMenuStripTime.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
																								  this.totalTimeToolStripMenuItem,
																								  this.periodTimeToolStripMenuItem,
																								  this.absoluteTimeToolStripMenuItem});
			this.contextMenuStripTime.Name = "contextMenuStripTime";
			this.contextMenuStripTime.ShowCheckMargin = true;
			this.contextMenuStripTime.ShowImageMargin = false;
			this.contextMenuStripTime.Size = new System.Drawing.Size(150, 70);
			// 
			// totalTimeToolStripMenuItem
			// 
			this.totalTimeToolStripMenuItem.Checked = true;
			this.totalTimeToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked;
			this.totalTimeToolStripMenuItem.Name = "totalTimeToolStripMenuItem";
			this.totalTimeToolStripMenuItem.Size = new System.Drawing.Size(149, 22);
			this.totalTimeToolStripMenuItem.Text = TOTAL_TIME;
			this.totalTimeToolStripMenuItem.ToolTipText = "Base the Time definition query on the TotalTime field";
			this.totalTimeToolStripMenuItem.Click += new System.EventHandler(this.OnClickTotalTime);
			// 
			// periodTimeToolStripMenuItem
			// 
			this.periodTimeToolStripMenuItem.Name = "periodTimeToolStripMenuItem";
			this.periodTimeToolStripMenuItem.Size = new System.Drawing.Size(149, 22);
			this.periodTimeToolStripMenuItem.Text = PERIOD_TIME;
			this.periodTimeToolStripMenuItem.ToolTipText = "Base the Time definition query on the PeriodTime field";
			this.periodTimeToolStripMenuItem.Click += new System.EventHandler(this.OnClickPeriodTime);
			// 
			// absoluteTimeToolStripMenuItem
			// 
			this.absoluteTimeToolStripMenuItem.Name = "absoluteTimeToolStripMenuItem";
			this.absoluteTimeToolStripMenuItem.Size = new System.Drawing.Size(149, 22);
			this.absoluteTimeToolStripMenuItem.Text = ABSOLUTE_TIME;
			this.absoluteTimeToolStripMenuItem.ToolTipText = "Base the Time definition query on the AbsoluteTime field";
			this.absoluteTimeToolStripMenuItem.Click += new System.EventHandler(this.OnClickAbsoluteTIme);
			// 
			// labelTime
			// 
			this.labelTime.AutoSize = true;
			this.labelTime.Location = new System.Drawing.Point(144, 4);
			this.labelTime.Name = "labelTime";
			this.labelTime.Size = new System.Drawing.Size(33, 13);
			this.labelTime.TabIndex = 1;
			this.labelTime.Text = "Time:";
			// 
			// FormQuery
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
			this.BackColor = System.Drawing.SystemColors.Menu;
			this.Controls.Add(this.ctrContain);
			this.Name = "FormQuery";
			this.Size = new System.Drawing.Size(288, 26);
			this.ctrContain.ResumeLayout(false);
			this.ctrContain.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.sclK)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.sclSPID)).EndInit();
			this.contextMenuStripTime.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion
	}
}
