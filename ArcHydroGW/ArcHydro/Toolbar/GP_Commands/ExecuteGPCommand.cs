using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.GeoprocessingUI;

namespace ArcHydroGW.ArcHydro.Toolbar.GP_Commands
{
  /// <summary>
  /// Opens a geoprocessing tool, looked up by name in the toolbox, with optional preset parameter
  /// values.
  /// </summary>
  class ExecuteGPCommand
  {
    private string m_ToolName;
    private IApplication m_application;

    public ExecuteGPCommand(IApplication app, string tool)
    {
      m_application = app;
      m_ToolName = tool;
    }

    /// <summary>
    /// The finalizer drops this instance's application reference; the application object stays
    /// valid for the command that passed it in.
    /// </summary>
    ~ExecuteGPCommand()
    {
      if (m_application != null)
        m_application = null;
    }

    public void ExecuteNoParams()
    {
      ExecuteWithParams(null);
    }

    /// <summary>
    /// Values are matched to tool parameters by position; extra values beyond the parameter count
    /// are ignored. Any exception is swallowed, so failures show nothing beyond the missing-tool
    /// message.
    /// </summary>
    public void ExecuteWithParams(string[] values)
    {
      // Execute one of the toolbox's Geoprocessing tools.

      // Get the GP toolbox
      IApplication app = null;
      try
      {
        app = m_application;

        if (app == null)
          return;

        // Get the toolbox
        UID pUID = new UIDClass();
        pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension";
        IArcToolboxExtension pExt = (IArcToolboxExtension)
                                       app.FindExtensionByCLSID(pUID);
        IArcToolbox toolbox = pExt.ArcToolbox;

        // Get the Tool
        IGPTool tool = null;
        try
        {
          tool = toolbox.GetToolbyNameString(m_ToolName);
        }
        catch (System.Runtime.InteropServices.COMException)
        {
          tool = null;
          // A missing tool surfaces as a COMException rather than a null return, so the user is
          // told here and the method stops.
          string errmsg = "Could not find the ";
          errmsg += m_ToolName;
          errmsg += " tool.  Please be sure the Arc Hydro Groundwater toolbox";
          errmsg += " is loaded and that the tool is available.";
          System.Windows.Forms.MessageBox.Show(errmsg, "Error",
            System.Windows.Forms.MessageBoxButtons.OK,
            System.Windows.Forms.MessageBoxIcon.Hand);
          return;
        }

        if (tool == null)
          return;

        //Set the parameters
        IArray parameters = tool.ParameterInfo;
        if (values != null)
        {
          for (int i = 0; i < values.Length && i < parameters.Count; i++)
          {
            IGPParameter param = (IGPParameter)parameters.get_Element(i);
            IGPParameterEdit edit_param = (IGPParameterEdit)param;
            ESRI.ArcGIS.Geodatabase.IGPDataType datatype = param.DataType;
            string value = values[i];

            // Don't parse NULL strings, just leave the parameter NULL
            if (value.Length > 0)
            {
              edit_param.Value = datatype.CreateValue(value);
            }
          }
        }

        // Create the helper object
        IGPToolCommandHelper helper = new GPToolCommandHelperClass();
        helper.SetTool(tool);
        // Opens the tool's dialog with the preset values rather than running it directly.
        helper.Invoke(null);
      }
      catch (Exception) { }
    }
  }
}
