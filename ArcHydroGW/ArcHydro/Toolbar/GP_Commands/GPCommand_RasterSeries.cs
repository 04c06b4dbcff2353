/*
 * Wraps the Add to Raster Series geoprocessing tool as a toolbar command for ArcMap and ArcScene.
 * OnCreate stores the application hook when it comes from either host. OnClick passes that
 * application and the tool name to ExecuteGPCommand, which runs the tool without parameters. The
 * command reports itself enabled from construction onward, and the finalizer releases the stored
 * application reference.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.ADF;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Carto;

using GIS =ESRI.ArcGIS;
using ARC = ESRI.ArcGIS.ArcMapUI;
using SYS_UI=ESRI.ArcGIS.SystemUI;
using CARTO = ESRI.ArcGIS.Carto;
using DATA = ESRI.ArcGIS.Geodatabase; 
using ESRI.ArcGIS.Controls;

using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.SystemUI;

namespace ArcHydroGW.ArcHydro.Toolbar.GP_Commands
{
	[ClassInterface(ClassInterfaceType.None)]
   [ProgId("ArcHydroGW.ArcHydro.Toolbar.GP_Commands.GPCommand_RasterSeries")]
   [Guid("B5E18E39-88B7-4885-AADE-AB7786BA3A9E")]	
	public class GPCommand_RasterSeries : ESRI.ArcGIS.SystemUI.ICommand
	{   
      #region Member Variables
      IApplication m_application;
      bool m_enabled;
      #endregion
		
      #region Class Constructor and Deconstructor
      public GPCommand_RasterSeries()
      {
			m_enabled =true;
      	
      }

      /// <summary>
      /// Releases the COM application reference stored by OnCreate, if any.
      /// </summary>
      ~ GPCommand_RasterSeries()
		{
			if (m_application!=null)
				Marshal.ReleaseComObject(m_application);
		}
		#endregion
		
      #region ICommand Members
		public int Bitmap
		{
			get
			{				
				// Zero tells the framework that the command has no bitmap.
				return 0;
			}
		}
		
		public string Caption
		{
			get {return "Add to Raster Series";}
		}
		
		public string Category
		{
			get {return "Arc Hydro GW Tools"; }
		}
		
		public bool Checked
		{
			get {return false;}
		}
		
		public bool Enabled
		{
			get {return m_enabled;}
		}
		
		public int HelpContextID
		{
			get {return 0;}
		}
		
		public string HelpFile
		{
			get {return null;}
		}
		
		public string Message
		{
			get {return "Runs the Add to Raster Series Command";}
		}
		
		public string Name
		{
			get {return "Arc Hydro GW Tools_Add to Raster Series";}
		}
		
		public void OnClick()
		{
			ExecuteGPFunction();
		}
		
		public void OnCreate(object hook)
		{
         // Either host type is accepted. A null or other hook leaves m_application unset, while
         // m_enabled stays true from the constructor.
         if (hook !=null)
         {
            if (hook is ARC.IMxApplication)
            {
               m_application =(IApplication)hook;
					m_enabled =true;
            }
            if (hook is ESRI.ArcGIS.ArcScene.ISxApplication)
            {
               m_application =(IApplication)hook;
					m_enabled =true;
            }
         }
		}
		
		public string Tooltip
      {
			get { return "Runs the Add to Raster Series geoprocessing tool."; }
      }
      #endregion
		
		#region User Methods
      public void ExecuteGPFunction()
      {
			// The string is the geoprocessing tool name that ExecuteGPCommand runs against the
			// stored application.
			ExecuteGPCommand executeGPFunction1 = new ExecuteGPCommand(m_application,"AddToRasterSeries");		
			//no parameters
			executeGPFunction1.ExecuteNoParams();
      }
		#endregion  
	}
}
