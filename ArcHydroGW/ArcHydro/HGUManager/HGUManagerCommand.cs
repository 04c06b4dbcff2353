        /*
         * Exposes an ArcMap and ArcScene toolbar command that opens the HGU color manager dialog.
         * OnCreate keeps the host application, and Enabled checks that host each time it is read.
         * OnClick hands the last table, ID field, name field and color list to FormHGUManager, and
         * stores what the dialog returns only when it closes with OK. These four values live only
         * in this instance, so the dialog reopens with the previous choices for as long as the
         * command object exists.
         */
        using System;
        using System.Runtime.InteropServices;
        using System.Windows.Forms;
        using System.Collections;
        using ESRI.ArcGIS.Geodatabase ;
        using ESRI.ArcGIS.Geometry;
        using ESRI.ArcGIS.SystemUI;
        using ESRI.ArcGIS.Framework;
        using ESRI.ArcGIS.ArcMapUI;
        using ESRI.ArcGIS.ArcScene;
        using ESRI.ArcGIS.Carto;
        using ESRI.ArcGIS.Geoprocessing;
        using ESRI.ArcGIS.Geoprocessor;
        using ESRI.ArcGIS.ADF.CATIDs;
        using ArcHydroGW.ArcHydro.Forms;
        namespace ArcHydroGW.ArcHydro.HGUManager
{

	/// <summary>
	/// Command that manages layer symbology based on HGU IDs.
	/// </summary>
	[Guid("c789bba0-108c-446d-8c06-e8f205af9238")]
	[ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ArcHydro.HGUManager.HGUManagerCommand")]
	public class HGUManagerCommand : ICommand
	{
		#region class members
		/// <summary>
		/// Recomputed on every read of Enabled; the constructor's false is only a starting value.
		/// </summary>
		private bool m_bEnabled;
		private IApplication m_application;
		/// <summary>
		/// Table, ID field, name field and colors from the last dialog closed with OK; they stay
		/// empty until that first happens.
		/// </summary>
		private string m_szTable;
		private string m_szIDField;
		private string m_szNameField;
		private ArrayList m_Colors;
		#endregion
		public HGUManagerCommand()
		{	m_bEnabled = false;
			m_szTable = "";
			m_szIDField = "";
			m_szNameField = "";
			m_Colors = new ArrayList();
		}

		#region overriden class methods 
		/// <summary>
		/// Releases the COM reference to the host application, if OnCreate stored one.
		/// </summary>
		~HGUManagerCommand ()
		{
			if (m_application != null)
				Marshal.ReleaseComObject(m_application);
		}
		#region COM Registration Function(s)
		[ComRegisterFunction()]
		[ComVisible(false)]
		static void RegisterFunction(Type registerType)
		{
			// Required for ArcGIS Component Category Registrar support
			ArcGISCategoryRegistration(registerType);
		}

		[ComVisible(false)]
		[ComUnregisterFunction()]
		static void UnregisterFunction(Type registerType)
		{
			// Required for ArcGIS Component Category Registrar support
			ArcGISCategoryUnregistration(registerType);

		}

		#region ArcGIS Component Category Registrar generated code
		/// <summary>
		/// Required method for ArcGIS Component Category registration -
		/// Do not modify the contents of this method with the code editor.
		/// </summary>
		private static void ArcGISCategoryRegistration(Type registerType)
		{
			// Builds the class's CLSID registry key; the doubled braces in the format string emit
			// literal braces around the GUID.
			string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
			// Registering under both the ArcMap and ArcScene command categories lets either host
			// list the command.
			MxCommands.Register(regKey);
			SxCommands.Register(regKey);

		}
		/// <summary>
		/// Required method for ArcGIS Component Category unregistration -
		/// Do not modify the contents of this method with the code editor.
		/// </summary>
		private static void ArcGISCategoryUnregistration(Type registerType)
		{
			string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
			MxCommands.Unregister(regKey);
			SxCommands.Unregister(regKey);

		}

		#endregion
		#endregion
		#endregion
		#region Commmand methods to override
		public int Bitmap
		{
			get 
			{
				System.Drawing.Bitmap image = null;
				try 
				{
					image = global::ArcHydroGW.Properties.Resources.HGUColorManagerBmp;
				}
				catch (Exception)
				{
				}
				if (image != null)
				{
					// The pixel at (15,15) is treated as the background color and made
					// transparent; if the resource could not be loaded, the host gets 0 instead of
					// a bitmap handle.
					image.MakeTransparent(image.GetPixel(15,15));
					return image.GetHbitmap().ToInt32();
				}
				return 0;
			}
		}
		public string Caption
		{
			get { return "HGU Color Manager";}
		}
		public string Category
		{
			get 
			{ 
				return "Arc Hydro GW Tools";
			} 
		}
		public bool Checked
		{
			get { return false;}
		}
		public bool Enabled
		{
			get 
			{	m_bEnabled = false;
				// Stays disabled until OnCreate has received an ArcMap or ArcScene application.
				if (m_application != null)
				{	if (m_application is IMxApplication)
					{	IMxDocument pMxDoc = (IMxDocument)m_application.Document;
						IStandaloneTableCollection pSTabColl = (IStandaloneTableCollection) (pMxDoc.FocusMap );
						// Enabled only when the focus map has at least one layer and at least one
						// standalone table; for example, 3 layers and 0 tables gives false.
						if (pMxDoc.FocusMap.LayerCount > 0 && pSTabColl.StandaloneTableCount > 0)
						{	m_bEnabled = true;
						}
						Marshal.ReleaseComObject(pMxDoc);
					}
					else if (m_application is ISxApplication)
					{	ISxDocument pSxDoc = (ISxDocument)m_application.Document;
						// Same test against the scene's layers and standalone tables when hosted
						// in ArcScene.
						IStandaloneTableCollection pSTabColl = (IStandaloneTableCollection) (pSxDoc.Scene);
						if (pSxDoc.Scene.LayerCount > 0 && pSTabColl.StandaloneTableCount > 0)
						{	m_bEnabled = true;
						}
						Marshal.ReleaseComObject(pSxDoc);
					}
				}
				return m_bEnabled;
			}
		}
		public int HelpContextID
		{
			get { return 0; }
		}
		public string HelpFile
		{
			get {return null;}
		}
		public string Message
		{
			get { return "This command manages layer symbology based on HGU IDs"; }
		}
		public string Name
		{
			get 
			{
				return "Arc Hydro GW Tools_HGU Color Manager"; 
			}
		}
		public void OnClick()
		{
			FormHGUManager pForm = new FormHGUManager(m_application, m_szTable, m_szIDField, m_szNameField, m_Colors);
			// Cancelling the dialog leaves the stored table, fields and colors unchanged, so the
			// next click shows them again.
			if (pForm.ShowDialog() == DialogResult.OK)
			{	pForm.GetTableResults(out m_szTable, out m_szIDField, out m_szNameField, out m_Colors);
			}
  
		}
		public void OnCreate(object hook)
		{
			if (hook != null)
			{
                // Any other kind of hook leaves m_application null, which keeps Enabled false.
                if (hook is IMxApplication)
				{	m_application = ((IApplication)hook);
				}
                else if (hook is ISxApplication)
				{	m_application = ((IApplication)hook);
				}
			}
		}
		public string Tooltip
		{
			get 
			{ 
				return "This command manages layer symbology based on HGU IDs"; 
			}
		}
		#endregion
	}
}
