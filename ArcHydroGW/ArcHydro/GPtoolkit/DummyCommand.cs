using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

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

namespace ArcHydroGW.ArcHydro.GPtoolkit
{
    /// <summary>
    /// Summary description for Function.
    /// </summary>
    [Guid("15e29fa7-a299-446b-9006-cbe296cc0a64")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ArcHydro.GPtoolkit.DummyCommand")]
    public class DummyCommand : IGPFunction
    {
        #region  Protection Routine

        /// <summary>
        /// Both checks live in the worker library; a failure there
        /// surfaces as an exception inside Execute's try block.
        /// </summary>
        private static bool fnCopyProtectionCheck(int nEnumValue) => AHGW_Worker.Worker.fnCopyProtectionCheck(nEnumValue);
        
        private static int CheckLicense() => AHGW_Worker.Worker.CheckLicense();
        #endregion  Protection Routine

        /// <summary>
        /// Set by Validate; Execute validates against it.
        /// </summary>
        private IArray m_Parameters;
        private IGPUtilities m_GPUtilities;

        // The name of the tool as exposed to the interop caller and is defined
        // in the ArcGIS Model Builder dialog. This property is required.
        private string m_ToolName = "DummyCommand";

        // The metadata file is a file included on the end of the toolbox gpk file
        private string m_metadatafile = "DummyCommand.xml";

        //--------------------------------------------------------------------------
        //  Constructor
        //--------------------------------------------------------------------------

        public DummyCommand()
        {
            m_GPUtilities = new GPUtilitiesClass();
        }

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
                return null;
            }
        }

        // The display name of the tool. This will apprear within the
        // dialog box title when the tool is launched by the user.
        public string DisplayName
        {
            get
            {
                return "Dummy Command";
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
        public void Execute(IArray paramvalues, ITrackCancel trackcancel,
            IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // This geoprocessor is created but not used further in Execute.
            Geoprocessor geoProcessor = new Geoprocessor();


            // Validation runs without updating values and without the extra checks used in
            // Validate.
            IGPMessages pResultMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
            IGPMessage m_pMessage = (IGPMessage)pResultMessages;
            if (!m_pMessage.IsError())
            {
                IGPParameter ipgparam = null;
                ipgparam = (IGPParameter)paramvalues.get_Element(0);
                // The single parameter is read as text even though it is declared as a long.
                string szValue = ipgparam.Value.GetAsText();
               
                // A null text value ends the run with an error before either check is called.
                if (szValue == null)
                {
                    message.AddError(2, "Cound not find value.");
                    return;
                }

                try
                {

                    bool bProtectionCheck = false;

                    int i;

                    // Text that is not an integer falls back to level 1.
                    if (!Int32.TryParse(szValue, out i))
                    {
                        i = 1; // set it to 1 -- basic functionality
                    }


                    // Values above 4 are clamped to 4, so 7 becomes 4; zero and negative values
                    // pass through unchanged.
                    i = (i > 4) ? 4 : i;
                    // Each check is announced before it runs, so if a native call fails the log
                    // shows which one was reached.
                    message.AddMessage(@"About to call CheckLicense (ESRI check)...");
                    // The desktop-licence result is reported as the raw integer returned, without
                    // interpreting it.
                    int iRes = CheckLicense();
                    string s = @"Checking ESRI license.  Result:  " + iRes.ToString();
                    message.AddMessage(s);

                    message.AddMessage(@"About to call fnCopyProtectionCheck (AHGW check)...");
                    // The copy-protection check gets the clamped level, and only its true or false
                    // result is reported.
                    bProtectionCheck = fnCopyProtectionCheck(i);
                    string s2 = @"Checking AHGW license.  Result:  " + bProtectionCheck.ToString();
                    message.AddMessage(s2);

                }
                catch (Exception e)
                {
                    // Exceptions from either native call become tool errors instead of ending the
                    // host process.
                    message.AddError(2, e.Message);
                }
            }
        }

        // The FullName should be a unique string across your application
        // and be formatted as '<Namespace>.<FunctionClassName>'
        public IName FullName
        {

            get
            {
                IGPFunctionFactory aHFunctionFactory = new GPFactory.AHFunctionFactory();
                return (IName)aHFunctionFactory.GetFunctionName(m_ToolName);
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
                // Zero with an empty help file means no help topic is offered.
                return 0;
            }
        }

        // The help file parameter is the file name, including the path to the correct help file that you
        // would like to show when the Help request is invoked.
        public string HelpFile
        {
            get
            {
                return "";
            }
        }

        // For any of these functions to participate in a model.
        // the software is required to verify that the client has the appropriate licenses.
        public bool IsLicensed()
        {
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
                // A single required long input; Execute reads it as element 0.
                IArray paramArray = new ESRI.ArcGIS.esriSystem.ArrayClass();
                IGPParameterEdit pParam = null;

                pParam = new GPParameterClass();
                pParam.DataType = new GPLongTypeClass();
                pParam.Value = new GPLongClass();

                pParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParam.DisplayName = "Value";
                pParam.Name = "in_value";
                pParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;

                paramArray.Add(pParam);

                return paramArray;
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
        public IGPMessages Validate(IArray paramvalues, bool updateValues,
            IGPEnvironmentManager envMgr)
        {
            // Definitions are cached on first validation so that Execute can validate against
            // them.
            if (m_Parameters == null)
                m_Parameters = ParameterInfo;

            IGPMessages pResultMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            IGPMessage pMessage = (IGPMessage)pResultMessages;

            // Check for any messages in the return value from the InternalValidate method
            if (pMessage.IsError())
                return pResultMessages;


            return pResultMessages;
        }

        #endregion

    }
}
