/*
 * Runs a named geoprocessing tool from the ArcToolbox extension of an ArcGIS application, and can
 * prefill its parameters from strings. The constructor stores the application and the tool name.
 * Each Execute call then finds the toolbox extension, looks up the tool by name, writes each
 * non-empty string into the parameter at the same index, and passes the tool to a command helper
 * to invoke. If the tool is not found, the user sees a message box; any other exception is caught
 * and the call returns quietly.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.ADF.BaseClasses;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.GeoprocessingUI;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ArcHydroGW.ModflowAnalyst.Toolbar.GP_Commands
{
     [CLSCompliant(false)]
     class ExecuteGPCommand
     {
          #region fields
          string m_ToolName;
          IApplication m_application;
          #endregion

          #region constructor

          public ExecuteGPCommand(IApplication app,string tool)
          {
               m_application = app;
               m_ToolName = tool;
          }
          
          #endregion

          #region destructor

          /// <summary>
          /// Drops this object's application reference when it is collected; the shared COM
          /// reference passed in stays valid for its owner and other callers.
          /// </summary>
          ~ExecuteGPCommand()
          {
               if (m_application!=null)
               {
                    m_application = null;
               }
          }

          #endregion

          #region public methods

          /// <summary>
          /// Passing null skips the parameter loop, so no parameter value is written before the
          /// tool is invoked.
          /// </summary>
          public void ExecuteNoParams()
          {
               string[] values=null;
               ExecuteWithParams(values);
          }

          public void ExecuteWithParams(string[] values)
          {
               try
               {
                    // With no application there is no extension to query, so the call does
                    // nothing.
                    if (m_application==null)
                    {
                         return;
                    }
                    // get the toolbox
                    UID uid = new UIDClass();
                    uid.Value = "esriGeoprocessingUI.ArcToolboxExtension";
                    // If the extension is not found, the cast yields null and reading ArcToolbox
                    // on the next line throws; the outer catch absorbs that error.
                    IArcToolboxExtension toolboxExt = (IArcToolboxExtension)m_application.FindExtensionByCLSID(uid);
                    IArcToolbox toolbox = toolboxExt.ArcToolbox;

                    // get the tool
                    IGPTool tool = null;
                    try
                    {                                            
                         // A missing tool name raises COMException here, which the catch below
                         // turns into a message for the user.
                         tool = toolbox.GetToolbyNameString(m_ToolName);
                    }
                    catch (COMException)
                    {
                         tool = null;
                         // unable to find the tool
                         string message="Could not find the ";
                         message += m_ToolName;
                         message += " tool.  Please be sure the Arc Hydro Groundwater toolbox";
                         message += " is loaded and that the tool is available.";
                         MessageBoxHelper.ShowMessageBox(message);
                         return;
                    }
                    if (tool==null)
                    {
                         // we didn't find the tool
                         return;
                    }
                   
                    //find the parameters to the tool
                    IArray parameters = tool.ParameterInfo;
                    IGPParameter thisParameter;
                    IGPParameterEdit thisParameterEdit;
                   
                    // Values map to parameters by position, and the loop stops at the shorter of
                    // the two counts. For example, three values against five parameters fill
                    // parameters 0 to 2 only, and any extra values are ignored.
                    if (values!=null)
                    {
                         // which parameters have we received values for?
                         for (int i = 0; i < values.Length && i < parameters.Count; i++)
                         {
                              // get the set of parameters to pass to the tool
                              thisParameter = (IGPParameter)parameters.get_Element(i);
                              thisParameterEdit = (IGPParameterEdit)thisParameter;
                              IGPDataType dataType = thisParameter.DataType;
                              string val = values[i];
                              // An empty string leaves that parameter as it is. A null entry
                              // throws here, which ends the whole call through the outer catch.
                              if (val.Length>0)
                              {
                                   // CreateValue parses the text according to the parameter's own
                                   // data type, so the string must be in a form that type accepts.
                                   thisParameterEdit.Value = dataType.CreateValue(val);
                              }
                         }
                    }

                    // create a tool command helper object to execute the tool
                    IGPToolCommandHelper helper = new GPToolCommandHelperClass();
                    helper.SetTool(tool);
                    
                    // execute the tool
                    helper.Invoke(null);
               }
               catch (Exception)
               {
               }
          }

          #endregion
     }
}
