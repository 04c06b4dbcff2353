using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Xml.XPath;
using Microsoft.Win32;

using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.DataManagementTools;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Controls;
using ESRI.ArcGIS.Geoprocessor ;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.SystemUI;

using SourceGrid;
using MSXML2;

using System.IO;


namespace ArcHydroGW.ArcHydro.GPtoolkit.Setup
{
    /// <summary>
    /// The type is registered for COM by this fixed GUID and ProgId, so changing either breaks any
    /// existing registration or toolbox reference to the tool.
    /// </summary>
    [Guid("be711a87-158d-47f5-b52b-3aa96b2b5e52")]

    [ClassInterface(ClassInterfaceType.None)]

    [ProgId("ArcHydroGW.ArcHydro.GPtoolkit.Setup.OpenGWConfigFunction")]

    public class OpenGWConfigFunction : IGPFunction
    {

        /// <summary>
        /// Filled lazily by Validate from ParameterInfo and then reused as the parameter
        /// definitions that Execute validates against.
        /// </summary>
        private IArray m_Parameters;
        private IGPUtilities m_GPUtilities;

        // The name of the tool as exposed to the interop caller and is defined
        // in the ArcGIS Model Builder dialog. This property is required.
        private string m_ToolName = "OpenGroundwaterConfig";

        // The metadata file is a file included on the end of the toolbox gpk file
        private string m_metadatafile = "OpenGroundwaterConfig.xml";

        // Help Support
        int m_HelpContextID = 7310001;
        string m_szHelpFile = "ArcHydroGW.chm";

        //--------------------------------------------------------------------------
        //  Constructor
        //--------------------------------------------------------------------------

        public OpenGWConfigFunction()
        {
            // One utilities object serves validation, unpacking and packing of values for every
            // call on this instance.
            m_GPUtilities = new GPUtilitiesClass();
        }

        //--------------------------------------------------------------------------
        //  IGPFunction Implementation
        //--------------------------------------------------------------------------

        #region IGPFunction Members

        /// <summary>
        /// This property is required. 'GetRenderer' method' on the
        /// geoprocessing function is invoked to show the UI when the
        /// the tool dialog is created.
        /// </summary>
        public UID DialogCLSID
        {
            get
            {
                // Null means the standard geoprocessing dialog is built from ParameterInfo.
                return null;
            }
        }

        // The display name of the tool. This will apprear within the
        // dialog box title when the tool is launched by the user.
        public string DisplayName
        {
            get
            {
                return "Open Arc Hydro GW Configuration";
            }
        }

        /// <summary>
        /// This method provides the client a way for turning the tool into
        /// actual work. This method is called by both the GP validate and open
        /// methods. Therefore, before doing any work check the validate flag value.
        /// </summary>
        /// <param name="paramvalues">Current value(s) array</param>
        /// <param name="trackcancel">Reports the progress of a geoprocessing function.</param>
        /// <param name="envMgr">Environment manager manages geoprocessing objects needed to manage environment.</param>
        /// <param name="message">Geoprocessing message object.</param>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try 
            {
                // The two false flags validate without updating derived values and without the
                // extra add-in checks that Validate asks for.
                IGPMessages pResultMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                IGPMessage m_pMessage = (IGPMessage)pResultMessages;

                // Only the first returned message is inspected to report a bad document input; the
                // later branch still decides from the combined result whether work proceeds.
                if (pResultMessages.GetMessage(0).IsError())
                    message.AddError(2, "Invalid AHD File input");


                if (!m_pMessage.IsError())
                {
                    IGPParameter pParam;
                    IGPParameter pOutputParam;
                    IGPValue pValue;
                    IGPValue pOutputValue;
                    string szAHDFile;
                    string szProjectName;
                    string szGDBName;
                    ESRI.ArcGIS.Geoprocessor.Geoprocessor m_GP;

                    // Element order follows ParameterInfo: 0 is the document file, 1 the project
                    // name, 2 the derived output document.
                    pParam = (IGPParameter)paramvalues.get_Element(0);
                    pValue = m_GPUtilities.UnpackGPValue(pParam);
                    szAHDFile = pValue.GetAsText();

                    pParam = (IGPParameter)paramvalues.get_Element(1);
                    pValue = m_GPUtilities.UnpackGPValue(pParam);
                    szProjectName = pValue.GetAsText();

                    pOutputParam = (IGPParameter)paramvalues.get_Element(2);
                    pOutputValue = m_GPUtilities.UnpackGPValue(pOutputParam);

                    // A fresh geoprocessor writes the document path and project name into the
                    // environment under "ahgwdocument" and "ahgwprojectname", so later tools can
                    // read the open configuration from there.
                    m_GP = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
                    m_GP.SetEnvironmentValue("ahgwdocument", szAHDFile);
                    m_GP.SetEnvironmentValue("ahgwprojectname", szProjectName);

                    // The name passed on as the geodatabase name is the document file name with
                    // its path removed.
                    szGDBName = Utilities.StringHelper.StripPathFromFilename(szAHDFile);

                    // Runs after both environment values are set, so the configuration sees the
                    // new document and project together.
                    GWConfig.GWConfig.GPEnvironmentSettingsChanged(m_GP, szAHDFile, szGDBName, szProjectName);

                    m_GP = null;

                    // The derived output is packed with the input document value, so the
                    // output always names the same file that was opened.
                    m_GPUtilities.PackGPValue(m_GPUtilities.UnpackGPValue((IGPParameter)paramvalues.get_Element(0)), pOutputParam);
                }
            }
            catch (Exception e)
            {
                // Any failure while opening is reported as a tool error and not rethrown, so the
                // host sees a failed run instead of an exception.
                message.AddError(2, e.Message);
            }
        }



        // The FullName should be a unique string across your application
        // and be formatted as '<Namespace>.<FunctionClassName>'
        public IName FullName
        {

            get
            {
                // The name comes from the toolkit's function factory so that it matches the name
                // the factory registers for this tool.
                IGPFunctionFactory aHFunctionFactory = new GPFactory.AHFunctionFactory();
                return (IName)aHFunctionFactory.GetFunctionName( m_ToolName);
            }
        }

        /// <summary>
        /// Return the path to the file that is used for the dialog image renderer.
        /// </summary>
        /// <param name="pParam">Parameter object</param>
        /// <returns>Renderer reference</returns>
        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }

        // The help context parameter is the integer ID of the help topic from the help file
        // that you would like to show when the Help request is invoked.
        public int HelpContext
        {
            get
            {
                return m_HelpContextID;
            }
        }

        // The help file parameter is the file name, including the path to the correct help file that you
        // would like to show when the Help request is invoked.
        public string HelpFile
        {
            get
            {
                return m_szHelpFile;
            }
        }

        // For any of these functions to participate in a model.
        // the software is required to verify that the client has the appropriate licenses.
        public bool IsLicensed()
        {
            // No licence check is made here, so the tool is always reported as licensed.
            return true;
        }

        // The metadata file is used as the client-side repository for custom properties. Client-side
        // custom properties are used for special client-side-only behavior. The gpk stores the metadata
        // file name; when the user adds the function to ArcToolbox, the software gets the file from the
        // gpk, saves it to disk, and sets the path to this property; you return the path to the metadata
        // file from the MetadataFile property. This property is optional.
        public string MetadataFile
        {
            get
            {
                return m_metadatafile;
            }
        }

        // The name of the tool as exposed to the interop caller and is defined
        // in the ArcGIS Model Builder dialog. This property is required.
        public string Name
        {
            get
            {
                return m_ToolName;
            }
        }

        // The ParameterInfo contains the input and output arguments.
        // The parameters are returned as an array of type IGPParameterEdit.
        // The number of parameters within the array MUST match the number of arguemnts
        // that the gp tool specifies through the Execute method. The ordering of 
        // the parameters within this array. This property is required.
        public IArray ParameterInfo
        {
            get
            {
                try 
                {
                    // A new array is built on every call; Validate keeps the first one it gets in
                    // m_Parameters.
                    IArray paramArray = new ESRI.ArcGIS.esriSystem.ArrayClass();
                    IGPParameterEdit pParam;

                    // Configuration file
                    //
                    pParam = new GPParameterClass();
                    // Both the input and the derived output accept only files ending in .ahd or
                    // .xml, enforced by the shared file domain.
                    pParam.DataType = new DEFileTypeClass();
                    pParam.Value = new DEFileClass();
                    
                    IGPFileDomain pGPFileDomain = new GPFileDomainClass();
                    pGPFileDomain.AddType("ahd");
                    pGPFileDomain.AddType("xml");
                    pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pParam.DisplayName = "Open ArcHydro Groundwater Document (*.ahd)";
                    pParam.Name = "ahdfile";
                    pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                    pParam.Domain = pGPFileDomain as IGPDomain;
                    paramArray.Add(pParam);

                    // Project name
                    //
                    pParam = new GPParameterClass();
                    pParam.DataType = new GPStringTypeClass();
                    pParam.Value = new GPStringClass();
                    pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                    pParam.DisplayName = "Project Name";
                    pParam.Name = "ahprojectname";
                    pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
  
                    paramArray.Add(pParam);

                    // Derived Output AH Document
                    //

                      pParam = new GPParameterClass();
                      pParam.DataType = new DEFileTypeClass();
                      pParam.Value = new DEFileClass();
                      pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                      pParam.DisplayName = "ArcHydro Groundwater Document (*.ahd)";
                      pParam.Name = "out_ahdfile";
                      // The output is derived rather than entered; the dependency on "ahdfile"
                      // makes it refresh whenever the input document changes.
                      pParam.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;

                      pParam.Domain = pGPFileDomain as IGPDomain;
                      pParam.AddDependency("ahdfile");

                      paramArray.Add(pParam);



                    return paramArray;

                }
                catch ( Exception e)
                {
                    // A failure while building the definitions yields null instead of an
                    // exception.
                    return null;
                }
             }
        }

        /// <summary>
        /// This method provides you a way to perform validation in addition to the
        /// validation that is performed by the geodatabase. You will want to perform
        /// additional validation if the basic data type and domain validation provided
        /// by the geodatabase is not enough for your tool. For example, some tools might
        /// have a dependency between two parameters and the valid values of one depend
        /// on the value of the other. The minimum value might depend on the value of the
        /// maximum value. Or an input featureclass might have some specific schema 
        /// restrictions. To perform these sorts of validation you can use this method. 
        /// </summary>
        /// <param name="paramvalues">List of the parameters to the tool arguments.</param>
        /// <param name="updateValues">Indicate whether to update the derived output.</param>
        /// <param name="envMgr">Geoprocessing environment manager.</param>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            try 
            {
                // Parameter definitions are built once and cached for later Validate and Execute
                // calls.
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;

                // The true flag adds the extra checks that Execute leaves out; updateValues lets
                // derived outputs be filled in while the user edits.
                IGPMessages pResultMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
                IGPMessage pMessage = (IGPMessage)pResultMessages;

                // Check for any messages in the return value from the InternalValidate method
                if (pMessage.IsError())
                    return pResultMessages;


                return pResultMessages;
            }
            catch (Exception e)
            {
                    // Exceptions during validation are swallowed and null is returned in place of
                    // messages.
                    return null;
            }   
           }

        #endregion

 
    }
}
