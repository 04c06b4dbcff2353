/*
 * Defines a geoprocessing tool that deletes MODFLOW tables from a geodatabase workspace.
 * ParameterInfo describes the tool's two parameters. Validate caches that list in m_Parameters and
 * copies the input workspace into the derived output parameter. Execute validates again against
 * the cached list, so it relies on Validate having set m_Parameters first. It then opens the
 * workspace, walks its tables and deletes each one whose name exactly matches a fixed set of
 * names, reporting a failed delete as a warning so the remaining tables are still tried.
 */
using System;
using System.Runtime.InteropServices;

using Microsoft.Win32;

using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataManagementTools;




namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables
{
    /// <summary>
    /// ClassInterfaceType.None exposes the class to COM only through the interfaces it implements,
    /// and the fixed Guid and ProgId identify it once it is registered.
    /// </summary>
    [
      ClassInterface(ClassInterfaceType.None),
      Guid("e3eaa873-9f32-4547-93f7-c47398a91b1b"),
      ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables.DeleteModflowTablesFunction"),
    ]
    public class DeleteModflowTablesFunction : IGPFunction
    {
        #region local variables

        /// <summary>
        /// Parameter definitions cached by Validate from ParameterInfo; Execute validates against
        /// this same list, so it stays null until Validate has run.
        /// </summary>
        private IArray m_Parameters;
        private IGPUtilities m_GPUtilities;
        private Geoprocessor m_gp;

        /// <summary>
        /// Metadata file name, help context ID and help file name are returned unchanged by the
        /// matching properties.
        /// </summary>
        private string m_metadatafile = "DeleteMODFLOWTables.xml";
        private int m_HelpContextID = 7330024;
        private string m_szHelpFile = "ArcHydroGW.chm";

        #endregion

        #region constructors

        public DeleteModflowTablesFunction()
        {
            m_GPUtilities = new GPUtilitiesClass();
            m_gp = new Geoprocessor();
        }

        #endregion

        #region IGPFunction Members

        public UID DialogCLSID
        {
            // Null means the tool supplies no custom dialog class.
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Delete MODFLOW Tables"; }
        }

        public void Execute(IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                // Validates again without updating values; these messages are not copied into
                // message, so an error here ends the run silently with nothing deleted.
                ESRI.ArcGIS.Geodatabase.IGPMessages validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                ESRI.ArcGIS.Geodatabase.IGPMessage msg = (ESRI.ArcGIS.Geodatabase.IGPMessage)validateMsgs;
                if (!msg.IsError())
                {
                    // Read parameters
                    ESRI.ArcGIS.Geoprocessing.IGPParameter mpGPParameter; 
                    ESRI.ArcGIS.Geodatabase.IGPValue gpValue;

                    // in_geodatabase
                    mpGPParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(0);
                    // Element 0 is in_geodatabase, matching its position in ParameterInfo; its
                    // packed value is unpacked and then opened as a dataset.
                    gpValue = m_GPUtilities.UnpackGPValue(mpGPParameter);
                    IDataset inputWorkspace = m_GPUtilities.OpenDataset(gpValue);
                    ESRI.ArcGIS.Geodatabase.IWorkspace2 gdbFWS = inputWorkspace as ESRI.ArcGIS.Geodatabase.IWorkspace2;

                    ESRI.ArcGIS.Geodatabase.IWorkspace gdbWS = inputWorkspace as ESRI.ArcGIS.Geodatabase.IWorkspace;

                    // Only the IWorkspace cast is checked: if the opened dataset is not a
                    // workspace, an error is reported and nothing is deleted.
                    if (gdbWS == null)
                    {
                        message.AddError(2, "Could not open geodatabase");
                        return;
                    }

                    int i;
                    // Names are compared with ==, so matching is exact and case-sensitive; a table
                    // whose name differs in any character, including case, is left in place.
                    string[] ModflowTableNames = { "CellIndex", "MDFGlobals", "NameFile", 
                                                     "DISVars", "DELRC", "TopElev", "BotmElev", "DISLayers","StressPeriods",
                                                     "BASVars", "Basic", "BasicArrayMult", 
                                                     "OCVars", "OCTS", "CBFlags",
                                                     "BCFVars", "BCFLayers", "BCFProperties",
                                                     "LPFVars", "LPFLayers", "LPFProperties",                                                      
                                                     "RIV", "CHD", "WEL", "DRN","GHB", "HFB6",
                                                     "RCHVars", "RCHArrays", "RCHArrayMult", 
                                                     "EVTVars", "EVTArrays", "EVTArrayMult", 
                                                     "SIP", "GMG","LMG","PCG","DE4","SOR",
                                                     "Params","PilotPts","ParInstSP", "ParInstances", "Clusters","IZ", "ZoneNames", "Zones", "Multipliers", "MultNames", 
                                                     "OBSVars","HOB", "HOBLayers", "HOBTimes","FLOB", "FLOBFactors", "SEN", "PES",
                                                     "OutputFiles","OutputTime", "OutputFlow", "OutputHead", "OutputDrawdown" };

                    // delete the tables
                    ESRI.ArcGIS.Geoprocessor.Geoprocessor gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
                    IEnumDataset enumDS;
                    IDataset dataset;
                    // Only datasets of table type are enumerated, so feature classes and other
                    // dataset kinds are never considered for deletion.
                    enumDS = gdbWS.get_Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTTable); // Initialize enumerator
                    dataset = enumDS.Next();
                    while (dataset != null)
                    {
                        string tableName = dataset.Name;
                        // This table is not in the list but is deleted the same way as the listed
                        // ones.
                        if (tableName == "OutputParameterByStressPeriod")
                        {
                            ESRI.ArcGIS.DataManagementTools.Delete delTB = new ESRI.ArcGIS.DataManagementTools.Delete();
                            // Joins the workspace path and table name with a backslash for the
                            // Delete tool; for example, model.gdb and CellIndex give
                            // model.gdb\CellIndex.
                            string sTableName = gdbWS.PathName + "\\" + dataset.Name;
                            delTB.in_data = sTableName;
                            delTB.data_type = "Table";
                            // A failed delete becomes a warning and the loop moves on, so one
                            // failure does not stop the other tables from being tried.
                            try
                            {
                                gp.Execute(delTB, trackcancel);
                            }
                            catch (Exception e)
                            {
                                message.AddWarning(e.Message);
                            }

                        }
                        else
                        {
                            // Linear scan of the name list for the current table; a table whose
                            // name is in none of the entries is skipped.
                            for (i = 0; i < ModflowTableNames.Length; i++)
                            {
                                if (tableName == ModflowTableNames[i])
                                {
                                    ESRI.ArcGIS.DataManagementTools.Delete delTB = new ESRI.ArcGIS.DataManagementTools.Delete();
                                    string sTableName = gdbWS.PathName + "\\" + dataset.Name;
                                    delTB.in_data = sTableName;
                                    delTB.data_type = "Table";
                                    // As above, a failure on one listed table is reported as a
                                    // warning and the loop continues.
                                    try
                                    {
                                        gp.Execute(delTB, trackcancel);
                                    }
                                    catch (Exception e)
                                    {
                                        message.AddWarning(e.Message);
                                    }
                                }
                            }
                        }
                        // Advances to the next table; the loop ends when the enumerator returns
                        // null.
                        dataset = enumDS.Next();
                    }
                }
            }
            catch (Exception e)
            {
                // Any other exception, such as one raised while opening the workspace or
                // enumerating it, ends the run with an error.
                message.AddError(2, e.Message);
            }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // Looks up the tool's name object in the tool factory using the same string that
                // Name returns.
                IGPFunctionFactory pGPFunctionFactory = new GPFactory.AHFunctionFactory();
                return (IName)pGPFunctionFactory.GetFunctionName("DeleteMODFLOWTables");                
            }


        }

        public object GetRenderer(IGPParameter pParam)
        {
            return null;
        }


        public int HelpContext
        {
            get { return m_HelpContextID; }
        }

        public string HelpFile
        {
            get { return m_szHelpFile; }
        }

        public bool IsLicensed()
        {
            // Always reports the tool as licensed.
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return "DeleteMODFLOWTables"; }
        }

        /// <summary>
        /// A new array is built on every access; the order matters because Execute and Validate
        /// read the input at index 0 and the output at index 1.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get
            {
                // Create the parameter array.
                IArray parameters = new ArrayClass();
                IGPParameterEdit3 inputWorkspaceParam;
                IGPParameterEdit3 outputWorkspaceParam;


                //in_geodatabase
                inputWorkspaceParam = new GPParameterClass();
                inputWorkspaceParam.DataType = new DEWorkspaceTypeClass();
                inputWorkspaceParam.Value = new DEWorkspaceClass();
                inputWorkspaceParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                inputWorkspaceParam.DisplayName = "Input MODFLOW Geodatabase";
                inputWorkspaceParam.Name = "in_geodatabase";
                inputWorkspaceParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameters.Add(inputWorkspaceParam);

                //out_geodatabase
                outputWorkspaceParam = new GPParameterClass();
                outputWorkspaceParam.DataType = new DEWorkspaceTypeClass();
                outputWorkspaceParam.Value = new DEWorkspaceClass();
                outputWorkspaceParam.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                outputWorkspaceParam.DisplayName = "Output MODFLOW Geodatabase";
                outputWorkspaceParam.Name = "out_geodatabase";
                // Derived output: the user does not enter it, and Validate fills it with a copy of
                // the input workspace.
                outputWorkspaceParam.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                parameters.Add(outputWorkspaceParam);

                return parameters;
            }
        }

        public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {

            ESRI.ArcGIS.Geodatabase.IGPMessages validateMsgs = null;
            try
            {
                // Builds the parameter list only once and reuses it on later calls.
                if (m_Parameters == null)
                    m_Parameters = ParameterInfo;
                // The messages from this call are what the method returns on every path that
                // reaches it.
                validateMsgs = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                ESRI.ArcGIS.Geoprocessing.IGPParameter mpGPParameter;
                ESRI.ArcGIS.Geodatabase.IGPValue gpValue;

                // in_geodatabase
                mpGPParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(0);
                gpValue = m_GPUtilities.UnpackGPValue(mpGPParameter);
                // Clones the input workspace value so the output parameter gets its own object,
                // then packs the copy into element 1, making out_geodatabase the same workspace as
                // in_geodatabase.
                ESRI.ArcGIS.esriSystem.IClone clone = (ESRI.ArcGIS.esriSystem.IClone)gpValue;
                ESRI.ArcGIS.Geodatabase.IGPValue newGPValue = (ESRI.ArcGIS.Geodatabase.IGPValue)clone.Clone();

                mpGPParameter = (ESRI.ArcGIS.Geoprocessing.IGPParameter)paramvalues.get_Element(1);
                m_GPUtilities.PackGPValue(newGPValue, mpGPParameter);

                ESRI.ArcGIS.Geodatabase.IGPMessage msg = (ESRI.ArcGIS.Geodatabase.IGPMessage)validateMsgs;
                // Both branches return the same messages, so an error does not change what is
                // returned.
                if (msg.IsError())
                {
                    return validateMsgs;
                }

                return validateMsgs;
            }
            catch (Exception)
            {
                // Returns whatever messages were gathered, which is null if the exception came
                // before InternalValidate returned.
                return validateMsgs;
            }
        }



        #endregion
    }
}
