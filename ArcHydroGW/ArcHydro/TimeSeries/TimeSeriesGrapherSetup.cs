/*
 * Holds the time-series grapher settings chosen in a modal form, and controls which feature layers
 * can be selected in ArcMap or ArcScene while graphing. OpenTimeSeriesGrapherForm shows the form.
 * On OK it copies the chosen table, layer and field names into public fields, records each
 * top-level layer's selectable flag, leaves only the source layer selectable and clears the
 * selection. Otherwise it makes the default select tool current. RestoreSelectableLayers writes
 * the recorded flags back, and both it and MakeOnlyThisLayerSelectable return early unless
 * StoreSelectableLayers has run since the last restore.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Configuration.Install;
using ArcHydroGW.Controls;
using SourceGrid;
using SourceGrid.Cells;
using SourceGrid.Cells.Editors;

using ESRI.ArcGIS;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.ArcScene;
using ESRI.ArcGIS.Analyst3D;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Display3D;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.GeoprocessingUI;

using ESRI.APWR.ArcHydroGPTools;

using ArcHydroGW.ArcHydro;
using ArcHydroGW.ArcHydro.Forms;

namespace ArcHydroGW.ArcHydro.TimeSeries
{
	/// <summary>
	/// The fixed Guid and ProgId give the class a stable COM identity, and ClassInterfaceType.None
	/// stops COM interop from generating an automatic class interface.
	/// </summary>
	[Guid("8a5052f7-9226-438e-bb8b-1aa2308eb3f5")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("ArcHydroGW.ArcHydro.TimeSeries.TimeSeriesGrapherSetup")]
	public class TimeSeriesGrapherSetup
	{
		public IApplication m_application;
		public IHookHelper m_HookHelper;
		public ILayer m_SourceLayer;
		public IStandaloneTable m_TSTable;
		public string m_SourceLayerUniqueIDFld;
		public string m_TSTableUniqueIDFld;
		public string m_TSTableDateTimeFld;
		public string m_TSTableValueFld;
		public string m_TSTableTypeFld;
		public string m_TSTableTypeValue;
		public string m_TSTableName;
		public bool m_enabled;
		/// <summary>
		/// Set by StoreSelectableLayers and cleared by RestoreSelectableLayers; while it is false,
		/// restoring and MakeOnlyThisLayerSelectable do nothing.
		/// </summary>
		public bool m_bStored;
		/// <summary>
		/// Indexed by top-level layer position in the focus map or scene, with non-feature layers
		/// recorded as false; it stays null until a store sees at least one layer.
		/// </summary>
		public bool [] m_bSelectableLayers;
		public bool m_TSTableTypeEnabled;

		public bool m_Error;
		public FormError m_frmErr;

		/// <summary>The one setup that the Setup command and the grapher tool share.</summary>
		public static readonly TimeSeriesGrapherSetup Shared = new TimeSeriesGrapherSetup();

		public TimeSeriesGrapherSetup()
		{
		}

		/// <summary>
		/// Returns the form's DialogResult unchanged; the form's choices are copied into this
		/// object's fields only when that result is OK.
		/// </summary>
		public System.Windows.Forms.DialogResult OpenTimeSeriesGrapherForm(
			IApplication a_application,
			ILayer a_SourceLayer,
			IStandaloneTable a_TSTable,
			string a_SourceLayerUniqueIDFld,
			string a_TSTableUniqueIDFld,
			string a_TSTableDateTimeFld,
			string a_TSTableValueFld,
			bool a_TSTableTypeEnabled,
			string a_TSTableTypeFld,
			string a_TSTableTypeValue)
		{
			// Assigned before either branch because the layer methods and the select-tool lookup
			// below all read m_application.
			m_application = a_application;
			FormTimeSeriesGrapher frmForm = new FormTimeSeriesGrapher(
				a_application, 
				a_SourceLayer,
				a_TSTable,
				a_SourceLayerUniqueIDFld,
				a_TSTableUniqueIDFld,
				a_TSTableDateTimeFld,
				a_TSTableValueFld,
				a_TSTableTypeEnabled,
				a_TSTableTypeFld,
				a_TSTableTypeValue);

			System.Windows.Forms.DialogResult dlgResult = frmForm.ShowDialog();

			if( dlgResult == System.Windows.Forms.DialogResult.OK )
			{  // get the stored dataset
				m_TSTable = frmForm.TimeSeriesTable;
				m_SourceLayer = frmForm.SourceLayer;
				m_SourceLayerUniqueIDFld = frmForm.SourceUniqueIDFldText;
				m_TSTableUniqueIDFld = frmForm.TimeSeriesUniqueIDFld;
				m_TSTableDateTimeFld = frmForm.TimeSeriesDateTimeFld;
				m_TSTableValueFld = frmForm.TimeSeriesValueFld;
				m_TSTableName = frmForm.TimeSeriesTableText;
				m_TSTableTypeFld = frmForm.TimeSeriesTypeFld;
				m_TSTableTypeValue = frmForm.TimeSeriesTypeValue;
				m_TSTableTypeEnabled = frmForm.TimeSeriesTypeEnabled;


				// remember the current setting of all the layers so that we can set them back after the modal form is closed
				StoreSelectableLayers();
				// Must follow StoreSelectableLayers, because it returns at once unless m_bStored
				// is true.
				MakeOnlyThisLayerSelectable(m_SourceLayer);
				ClearAllSelections();
			}
			else
			{  // reactivate the default select tool when closing the form in case we turned it off

				ICommandBars a_CommandBars;
				ICommandItem a_SelectTool;
				UID a_UID = new UIDClass();

				// Only ArcMap and ArcScene set a tool UID; any other application searches with an
				// unset UID.
				if (m_application is IMxApplication)
				{
					a_UID.Value = "esriArcMapUI.SelectFeaturesTool";
				}
				else if (m_application is ISxApplication)
				{
					a_UID.Value = "esriArcScene.SxSelectFeaturesTool";
				}
				a_CommandBars = (ICommandBars)m_application.Document.CommandBars;
				a_SelectTool = a_CommandBars.Find(a_UID, false, false);
				// Find returns null when no command bar holds the tool, and then the current tool
				// is left as it was.
				if (a_SelectTool != null)
					m_application.CurrentTool = a_SelectTool;
			}

			return dlgResult;
		}

		// this is the public portion of the stuff that we need to access the table and an optional connection
		//      to a layer
		public ILayer SourceLayer { get { return m_SourceLayer; } }
		public IStandaloneTable TimeSeriesTable { get { return m_TSTable; } }

		/// <summary>
		/// Gives an empty string instead of null when no source layer has been chosen.
		/// </summary>
		public string SourceLayerText { get 
										{ 
											if (m_SourceLayer!= null)
												return m_SourceLayer.Name;
											else
												return "";
										} }
		public string SourceUniqueIDFldText { get { return m_SourceLayerUniqueIDFld; } }

		public string TimeSeriesTableText { get { return m_TSTableName; } }
		public string TimeSeriesUniqueIDFld { get { return m_TSTableUniqueIDFld; } }
		public string TimeSeriesDateTimeFld { get { return m_TSTableDateTimeFld; } }
		public string TimeSeriesValueFld { get { return m_TSTableValueFld; } }
		public string TimeSeriesTypeFld { get { return m_TSTableTypeFld; } }
		public string TimeSeriesTypeValue { get { return m_TSTableTypeValue; } }
		public bool TimeSeriesTypeEnabled { get { return m_TSTableTypeEnabled; } }

		/// <summary>
		/// Reads only top-level layers by index; sublayers of group layers are never visited. With
		/// a raster layer at index 0 and a selectable feature layer at index 1, the stored array is
		/// {false, true}. m_bStored becomes true even when the application is neither ArcMap nor
		/// ArcScene or has no layers, and in those cases the array keeps whatever it held before.
		/// </summary>
		public void StoreSelectableLayers()
		{
			int nLayers;
			int iLayer;
			ILayer aGroupLayer;
			IFeatureLayer aFLayer;

			if (m_application is IMxApplication)
			{
				IMxDocument aMxDoc = (IMxDocument)m_application.Document;
				nLayers = aMxDoc.FocusMap.LayerCount;
				if (nLayers > 0)
				{
					m_bSelectableLayers = new bool[nLayers];
					for (iLayer = 0; iLayer < nLayers; ++iLayer)
					{
						aGroupLayer = aMxDoc.FocusMap.get_Layer(iLayer);
						if (aGroupLayer is IFeatureLayer)
						{
							aFLayer = (IFeatureLayer)aGroupLayer;
							m_bSelectableLayers[iLayer] = aFLayer.Selectable;
						}
						else
						{
							m_bSelectableLayers[iLayer] = false;
						}
					}
				}
				// Releases this reference to the document, which was obtained through COM interop.
				Marshal.ReleaseComObject(aMxDoc);
			}
			else if (m_application is ISxApplication)
			{
				ISxDocument aSxDoc = (ISxDocument)m_application.Document;
				nLayers = aSxDoc.Scene.LayerCount;
				if (nLayers > 0)
				{
					m_bSelectableLayers = new bool[nLayers];
					for (iLayer = 0; iLayer < nLayers; ++iLayer)
					{
						aGroupLayer = aSxDoc.Scene.get_Layer(iLayer);
						if (aGroupLayer is IFeatureLayer)
						{
							aFLayer = (IFeatureLayer)aGroupLayer;
							m_bSelectableLayers[iLayer] = aFLayer.Selectable;
						}
						else
						{
							m_bSelectableLayers[iLayer] = false;
						}
					}
				}
				Marshal.ReleaseComObject(aSxDoc);
			}
			m_bStored = true; // flag that we now have the selectability stored
		}

		/// <summary>
		/// Flags are matched to layers by position, so layers that were added, removed or reordered
		/// since the store get the flag of whatever layer was at that index.
		/// </summary>
		public void RestoreSelectableLayers()
		{
			if (!m_bStored)
				return;

			int nLayers;
			int iLayer;
			ILayer aGroupLayer;
			IFeatureLayer aFLayer;

			if (m_application is IMxApplication)
			{
				IMxDocument aMxDoc = (IMxDocument)m_application.Document;
				nLayers = aMxDoc.FocusMap.LayerCount;
				if (nLayers > 0)
				{
					for (iLayer = 0; iLayer < nLayers; ++iLayer)
					{
						aGroupLayer = aMxDoc.FocusMap.get_Layer(iLayer);
						// The length check skips layers beyond the stored array, for example ones
						// added after the store, instead of indexing past its end.
						if (aGroupLayer is IFeatureLayer && m_bSelectableLayers != null && iLayer < m_bSelectableLayers.Length)
						{
							aFLayer = (IFeatureLayer)aGroupLayer;
							aFLayer.Selectable = m_bSelectableLayers[iLayer];
						}
					}
				}
				Marshal.ReleaseComObject(aMxDoc);
			}
			else if (m_application is ISxApplication)
			{
				ISxDocument aSxDoc = (ISxDocument)m_application.Document;
				nLayers = aSxDoc.Scene.LayerCount;
				if (nLayers > 0)
				{
					for (iLayer = 0; iLayer < nLayers; ++iLayer)
					{
						aGroupLayer = aSxDoc.Scene.get_Layer(iLayer);
						if (aGroupLayer is IFeatureLayer && m_bSelectableLayers != null && iLayer < m_bSelectableLayers.Length)
						{
							aFLayer = (IFeatureLayer)aGroupLayer;
							aFLayer.Selectable = m_bSelectableLayers[iLayer];
						}
					}
				}
				Marshal.ReleaseComObject(aSxDoc);
			}
			// Cleared so that a second restore, or a later MakeOnlyThisLayerSelectable call, does
			// nothing until the flags are stored again.
			m_bStored = false; // flag that the selectability is no longer stored
		}

		/// <summary>
		/// Sets every top-level feature layer to unselectable, then sets the one that is the same
		/// object reference as a_Layer back to selectable. If a_Layer is null or sits inside a
		/// group layer, no layer stays selectable.
		/// </summary>
		public void MakeOnlyThisLayerSelectable(ILayer a_Layer)
		{
			if (!m_bStored)
				return;

			int nLayers;
			int iLayer;
			ILayer aGroupLayer;
			IFeatureLayer aFLayer;

			if (m_application is IMxApplication)
			{
				IMxDocument aMxDoc = (IMxDocument)m_application.Document;
				nLayers = aMxDoc.FocusMap.LayerCount;
				if (nLayers > 0)
				{
					for (iLayer = 0; iLayer < nLayers; ++iLayer)
					{
						aGroupLayer = aMxDoc.FocusMap.get_Layer(iLayer);
						if (aGroupLayer is IFeatureLayer)
						{
							aFLayer = (IFeatureLayer)aGroupLayer;
							aFLayer.Selectable = false;
							// turn OFF the rest of the layers
							if (aGroupLayer == a_Layer)
							{
								aFLayer.Selectable = true;
							}
						}
					}
				}
				Marshal.ReleaseComObject(aMxDoc);
			}
			else if (m_application is ISxApplication)
			{
				ISxDocument aSxDoc = (ISxDocument)m_application.Document;
				nLayers = aSxDoc.Scene.LayerCount;
				if (nLayers > 0)
				{
					for (iLayer = 0; iLayer < nLayers; ++iLayer)
					{
						aGroupLayer = aSxDoc.Scene.get_Layer(iLayer);
						if (aGroupLayer is IFeatureLayer)
						{
							aFLayer = (IFeatureLayer)aGroupLayer;
							aFLayer.Selectable = false;
							// turn OFF the rest of the layers
							if (aGroupLayer == a_Layer)
							{
								aFLayer.Selectable = true;
							}
						}
					}
				}
				Marshal.ReleaseComObject(aSxDoc);
			}
		}

		/// <summary>
		/// Handles the map and the scene in separate if blocks rather than an else-if. Type.Missing
		/// fills the optional data argument, so the geo-selection phase of the whole view is
		/// redrawn before the selection is cleared.
		/// </summary>
		public void ClearAllSelections()
		{
			object Missing = Type.Missing;
			if (m_application is IMxApplication)
			{
				IMxDocument aMxDoc = (IMxDocument)m_application.Document;
				IMap aMap = aMxDoc.FocusMap;
				IActiveView aActiveView = (IActiveView)aMap;
				aActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Missing, null);
				aMap.ClearSelection();
				Marshal.ReleaseComObject(aMxDoc);
			}
			if (m_application is ISxApplication)
			{
				ISxDocument aSxDoc = (ISxDocument)m_application.Document;
				IScene aScene = aSxDoc.Scene;
				IActiveView aActiveView = (IActiveView)aScene;
				aActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Missing, null);
				aScene.ClearSelection();
				Marshal.ReleaseComObject(aSxDoc);
			}
		}
	}
}
