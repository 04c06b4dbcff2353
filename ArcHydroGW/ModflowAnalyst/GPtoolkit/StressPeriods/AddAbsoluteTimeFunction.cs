/*
 * Fills the ABSOLUTETIME column of an output-time table with calendar dates. Each date is
 * MODFLOW's reference time plus that row's elapsed TOTALTIME, using the model's ITMUNI time unit.
 * ParameterInfo loads the Arc Hydro configuration and builds the DISVARS input, the OUTPUTTIME
 * input and a derived output that mirrors the OUTPUTTIME table. Validate and Execute both repack
 * any failing input with the default from its configured layer and validate again. Execute then
 * checks the required fields against an expected layer layout. It reads ITMUNI and REFTIME from
 * the first DISVARS row and writes the computed date back into each output row in place.
 */
using System;
using System.Collections;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geoprocessor;

using System.Runtime.InteropServices;

using ApFramework9;
using ESRI.APWR.ArcHydroGPTools;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.StressPeriods
{
    /// <summary>
    /// COM registration attributes; the ProgId here ends in AddAbsoluteTime, not in the class name.
    /// </summary>
    [Guid("eb0d19a7-9a14-43dd-90e0-a8ea68e9371c")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.StressPeriods.AddAbsoluteTime")]
    public class AddAbsoluteTimeFunction : IGPFunction
    {
        // Declare member variables
        private IArray m_Parameters;
        /// <summary>
        /// Shared helper for validation and for unpacking and packing parameter values.
        /// </summary>
        IGPUtilities m_GPUtilities;
        Geoprocessor m_gp;

        /// <summary>
        /// ParameterInfo assigns these four, and Validate and Execute depend on them to look up the
        /// DISVARS and OUTPUTTIME layers.
        /// </summary>
        string m_ahdName;
        string m_ahProjName;
        ApProgWorkMgr m_apProgMgr;
        string m_configNodeName;

        /// <summary>
        /// Metadata file, help topic and help file returned unchanged by the matching IGPFunction
        /// properties.
        /// </summary>
        string m_metadatafile = "AddAbsoluteTime.xml";
        int m_HelpContextID = 7330027;
        string m_szHelpFile = @"ArcHydroGW.chm";

        public AddAbsoluteTimeFunction()
        {
            // instantiate GPUtility and Geoprocessor class
            m_GPUtilities = new ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        #region IGPFunction Members

        public UID DialogCLSID
        {
            // not implemented
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Add Absolute Time"; }
        }

        /// <summary>
        /// Runs in stages and stops at the first stage that reports an error. It revalidates the
        /// inputs and fills in defaults, resolves the expected fields, then reads the reference
        /// time and unit. Finally it rewrites ABSOLUTETIME on every OUTPUTTIME row that has a
        /// TOTALTIME.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            // Validation runs again here with updateValues false, so the values the user supplied
            // are checked as they stand before any defaults are applied.
            IGPMessages origionalMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

            bool hasError = false;
            // This flag is only a placeholder here; it is set again below and then reset before
            // errors are reported.
            if (origionalMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
            {
                hasError = true;
            }


            IGPParameter pParam;
            ApLayer pApLayer;
            IGPValue pGPValue;
            string sGPValue = "";

            {
                // Message 0 belongs to in_disvars; when it is an error, the parameter is refilled
                // from the configured DISVARS layer.
                IGPMessage apMessages = origionalMessages.GetMessage(0);
                if (apMessages.IsError())
                {
                    pParam = (IGPParameter)paramvalues.get_Element(0);
                    m_GPUtilities.UnpackGPValue(pParam);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref sGPValue);
                    pGPValue = ApConfigGP.GPValueFromApLayer(sGPValue, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParam);
                    hasError = true;
                }
            }
            {
                // Message 1 belongs to in_outputtime and is refilled from the OUTPUTTIME layer in
                // the same way.
                IGPMessage apMessages = origionalMessages.GetMessage(1);
                if (apMessages.IsError())
                {
                    pParam = (IGPParameter)paramvalues.get_Element(1);
                    m_GPUtilities.UnpackGPValue(pParam);
                    pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OUTPUTTIME", ref sGPValue);
                    pGPValue = ApConfigGP.GPValueFromApLayer(sGPValue, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                    m_GPUtilities.PackGPValue(pGPValue, pParam);
                    hasError = true;
                }
            }

            // A second validation runs only if a default was packed, so the checks below see the
            // repaired values.
            if (hasError)
                origionalMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

            // The flag is reset so that only errors still present after the defaults were applied
            // stop the run.
            hasError = false;
            {
                IGPMessage apMessages = origionalMessages.GetMessage(0);
                if (apMessages.IsError())
                {
                    message.AddError(2, "in_disvars not defined properly");
                    hasError = true;
                }

                apMessages = origionalMessages.GetMessage(1);
                if (apMessages.IsError())
                {
                    message.AddError(2, "in_outputtime not defined properly");
                    hasError = true;
                }
            }
            if (hasError)
                return;

            // get input tables
            IGPValue pGPValue_DisVars, pGPValue_OutputTime;
            // Index 0 is the DISVARS table and index 1 the OUTPUTTIME table; the matching GP
            // values are kept to map each layer to its source.
            ITable pTable_DisVars = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 0, out pGPValue_DisVars);
            ITable pTable_OutputTime = ArcHydroGW.Utilities.GPUtils.GetParamTableAndGPValue(paramvalues, 1, out pGPValue_OutputTime);

            // validate inputs
            Hashtable htAL = new Hashtable();
            // pApLayers describes the fields this tool expects in each table, and htAL maps each
            // layer tag to the GP value of the table that should supply it.
            ApLayers pApLayers = new ApLayersClass();
            ApLayer pLayer;
            ApFields pFields;
            ApField pField;
            string name = "";


            // set the defaults conditions for DISVARS and OUTPUTTIME
            pLayer = new ApLayerClass();
            // ITMUNI and REFTIME are the fields this tool reads from DISVARS. REFTIME is given
            // MustExist 3 rather than 1.
            pLayer.TagName = "DISVARS";
            pLayer.ForInput = true;     // for input --> the Tablename field will be active    
            pFields = pLayer.Fields;
            name = "NLAY";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 1;      // for input --> must already be defined --> the Fieldname field will be active    
            pFields.Add(pField, name);
            name = "NROW";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 1;      // for input --> must already be defined --> the Fieldname field will be active    
            pFields.Add(pField, name);
            name = "NCOL";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 1;      // for input --> must already be defined --> the Fieldname field will be active    
            pFields.Add(pField, name);
            name = "ITMUNI";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 1;      // for input --> must already be defined --> the Fieldname field will be active    
            pFields.Add(pField, name);
            name = "LENUNI";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 1;      // for input --> must already be defined --> the Fieldname field will be active    
            pFields.Add(pField, name);
            name = "REFTIME";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 3;
            pFields.Add(pField, name);
            name = pLayer.TagName;
            pApLayers.Add(pLayer, name);
            // The hashtable key must equal the layer's TagName, because the collection lookup
            // pairs layers with values by that tag.
            htAL.Add(pLayer.TagName, pGPValue_DisVars);

            pLayer = new ApLayerClass();
            // Of these OUTPUTTIME fields, TOTALTIME is read and ABSOLUTETIME is written.
            // ABSOLUTETIME is given MustExist 3 like REFTIME.
            pLayer.TagName = "OUTPUTTIME";
            pLayer.ForInput = true;     // for input --> the Tablename field will be active    
            pFields = pLayer.Fields;
            name = "TIMEID";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 1;      // for input --> must already be defined --> the Fieldname field will be active    
            pFields.Add(pField, name);
            name = "SPNUM";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 1;      // for input --> must already be defined --> the Fieldname field will be active    
            pFields.Add(pField, name);
            name = "TSNUM";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 1;      // for input --> must already be defined --> the Fieldname field will be active    
            pFields.Add(pField, name);
            name = "TOTALTIME";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 1;      // for input --> must already be defined --> the Fieldname field will be active    
            pFields.Add(pField, name);
            name = "PERIODTIME";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 1;      // for input --> must already be defined --> the Fieldname field will be active    
            pFields.Add(pField, name);
            name = "ABSOLUTETIME";
            pField = new ApFieldClass();
            pField.TagName = name;
            pField.MustExist = 3;
            pFields.Add(pField, name);
            name = pLayer.TagName;
            pApLayers.Add(pLayer, name);
            htAL.Add(pLayer.TagName, pGPValue_OutputTime);

            string errorMsg = "";
            // This resolves the expected layers and fields against the configuration and the
            // supplied tables. Any text returned in errorMsg ends the run before any table is
            // read.
            ApConfigGP.GetApLayersByGPValueCollection(ref m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, htAL, ref errorMsg);
            if (errorMsg.Length > 0)
            {
                message.AddError(2, errorMsg);
                return;
            }

            // Every index is an out value, and -1 marks a field that was not found; only the four
            // indices checked below are used later.
            int iRefTimeCol, iStTimeCol, iEndTimeCol, iAbsTimeCol, iTimeUnitsCol, iYearTimeUnitsCol, siSpNumCol, iTsNumCol, iIgnoreLastOutputCol;
            bool foundErrors = false;

            // get the column indeces for DISVARS
            SharedFeatures.GetDISVarsFieldIdx3(pApLayers, pTable_DisVars, out iTimeUnitsCol, out iYearTimeUnitsCol, out iRefTimeCol);
            // get the column indeces for OUTPUTTIME
            SharedFeatures.GetOutputTimeFieldIdx(pApLayers, pTable_OutputTime, out siSpNumCol, out iTsNumCol, out iIgnoreLastOutputCol, out iStTimeCol, out iEndTimeCol, out iAbsTimeCol);

            // All four missing-field checks run before returning, so one run reports every missing
            // column at once.
            if (iRefTimeCol == -1)
            {
                message.AddError(2, "missing REFTIME in DisVars table");
                foundErrors = true;
            }
            if (iTimeUnitsCol == -1)
            {
                message.AddError(2, "missing ITMUNI in DisVars table");
                foundErrors = true;
            }
            // iStTimeCol holds the TOTALTIME column, which is why its message names TOTALTIME.
            if (iStTimeCol == -1)
            {
                message.AddError(2, "missing TOTALTIME in OutputTime table");
                foundErrors = true;
            }
            if (iAbsTimeCol == -1)
            {
                message.AddError(2, "missing ABSOLUTETIME in OutputTime table");
                foundErrors = true;
            }
            if (foundErrors)
                return;

            // get a cursor for DISVARS
            IRow pRow_Disvars;            
            ICursor disvarsCursor;
            IQueryFilter pQF_disvars = new QueryFilter();
            // Only the first DISVARS row is read; further rows have no effect.
            disvarsCursor = pTable_DisVars.Search(pQF_disvars, false);
            pRow_Disvars = disvarsCursor.NextRow();
            if (pRow_Disvars != null)
            {
                // Both values must be non-null before any output row is touched, otherwise the run
                // stops with nothing written.
                if (pRow_Disvars.get_Value(iTimeUnitsCol) is System.DBNull)
                {
                    message.AddError(2, "ITMUNI value in DISVars is Null");
                    return;
                }
                if (pRow_Disvars.get_Value(iRefTimeCol) is System.DBNull) 
                {
                    message.AddError(2, "RefTime value in DISVars is Null");
                    return;
                }
            }
            else
            {
                message.AddError(2, "DISVars Table is empty");
                return;
            }

            // ITMUNI is converted from whichever integer field holds it; REFTIME must be a date
            // field, any other field type throws InvalidCastException.
            Int16 sITime = Convert.ToInt16(pRow_Disvars.get_Value(iTimeUnitsCol));
            DateTime dtMfRefTime = (DateTime)pRow_Disvars.get_Value(iRefTimeCol);
            ICursor searchCursor;
            IQueryFilter pQueryFilter = new QueryFilter();
            IRow pRow_Output;
            double dOutputTotTime;
            DateTime dtTheoAbsTime = new DateTime();
            // The cursor is non-recycling, so each row it returns is its own object that can be
            // edited and stored.
            searchCursor = pTable_OutputTime.Search(pQueryFilter, false);
            pRow_Output = searchCursor.NextRow();
            
            while (pRow_Output != null)
            {
                // A row with a null TOTALTIME is skipped and keeps its current ABSOLUTETIME.
                if (pRow_Output.get_Value(iStTimeCol) is System.DBNull)
                {
                    pRow_Output = searchCursor.NextRow();
                    continue;
                }

                // The unboxing cast needs TOTALTIME to come back as a boxed double.
                dOutputTotTime = (double)pRow_Output.get_Value(iStTimeCol);
                // The code's own labels map ITMUNI 1 to 5 onto seconds, minutes, hours, days and
                // years. Example: with ITMUNI 4 and TOTALTIME 1.5, the result is REFTIME plus 36
                // hours.
                switch (sITime)
                {
                    case 1: //seconds
                        dtTheoAbsTime = dtMfRefTime.AddSeconds(dOutputTotTime);
                        break;
                    case 2: //minutes
                        dtTheoAbsTime = dtMfRefTime.AddMinutes(dOutputTotTime);
                        break;
                    case 3: //hours
                        dtTheoAbsTime = dtMfRefTime.AddHours(dOutputTotTime);
                        break;
                    case 4: //days
                        dtTheoAbsTime = dtMfRefTime.AddDays(dOutputTotTime);
                        break;
                    case 5: //year
                        {
                            // Fractional years are rejected because AddYears takes only an
                            // integer. For example, 2.0 passes and adds two years, while 2.5
                            // rounds to 2, fails the comparison and stops the run.
                            if (dOutputTotTime != Convert.ToInt32(dOutputTotTime))
                            {
                                message.AddError(2, "Year time units must be integers");
                                return;
                            }
                            Int32 iOutputYear = Convert.ToInt32(dOutputTotTime);
                            dtTheoAbsTime = dtMfRefTime.AddYears(Convert.ToInt32(iOutputYear));
                        }
                        break;
                }
                // Each row is written back at once, so rows handled before an error or exception
                // keep their new values.
                pRow_Output.set_Value(iAbsTimeCol, dtTheoAbsTime);
                pRow_Output.Store();
                pRow_Output = searchCursor.NextRow();

            }
        }


        public IName FullName
        {
            get
            {
                // The name is resolved through the toolbox factory, so "AddAbsoluteTime" must
                // match what that factory registers and the Name property.
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory() as IGPFunctionFactory;
                return (IName)functionFactory.GetFunctionName("AddAbsoluteTime");
            }
        }

        public object GetRenderer(IGPParameter pParam)
        {
            // not implemented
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
            return true;
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get { return "AddAbsoluteTime"; }
        }

        /// <summary>
        /// The parameter order is fixed as index 0 in_disvars, index 1 in_outputtime and index 2
        /// out_outputtime; Execute and Validate address the parameters by these indices.
        /// </summary>
        public IArray ParameterInfo
        {
            get
            {
                try
                {
                    // An empty or missing document name falls back to the default GWConfig file,
                    // and an empty project name becomes "".
                    m_ahdName = (string)m_gp.GetEnvironmentValue("ahgwdocument");
                    m_ahProjName = (string)m_gp.GetEnvironmentValue("ahgwprojectname");
                    if (m_ahdName == null || m_ahdName.Length == 0)
                        m_ahdName = GWConfig.GWConfig.GWXMlFile();
                    if (m_ahProjName == null || m_ahProjName.Length == 0)
                        m_ahProjName = "";

                    m_apProgMgr = new ApFramework9.ApProgWorkMgrClass();
                    // LoadXml loads the document, and its result is the config node name passed to
                    // every ApConfigGP lookup.
                    m_configNodeName = ((_ApProgWorkMgr)m_apProgMgr).LoadXml(ref m_ahdName);
                    IArray pParams = new ArrayClass();
                    IGPParameterEdit pParam;
                    string configError = "";

                    // If either configured layer is missing, the property returns null and no
                    // parameters are built.
                    ApLayer pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref configError);
                    if (pLayer == null) return null;
                    pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_disvars", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    pParams.Add(pParam);

                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OUTPUTTIME", ref configError);
                    if (pLayer == null) return null;
                    pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_outputtime", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired);
                    pParams.Add(pParam);

                    // The OUTPUTTIME layer is looked up a second time to build the derived output,
                    // so the output carries the same configured layout as the input table.
                    pLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OUTPUTTIME", ref configError);
                    if (pLayer == null) return null;
                    pParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "out_outputtime", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived);
                    pParams.Add(pParam);

                    return pParams;
                }
                catch (Exception)
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Builds m_Parameters on first use and repacks either failing input with its configured
        /// default. After validating again, it copies the input table's properties onto the derived
        /// output when nothing is in error.
        /// </summary>
        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            // we need to first initialize the internal parameters and validate
            if (m_Parameters == null)
                m_Parameters = ParameterInfo;

            // check the messages, if we have an error in the configuration files then we need to assign default parameter values from those files
            IGPMessages apMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            IGPMessage pggMessages;
            IGPParameter pParam;
            ApLayer pApLayer;
            IGPValue pGPValue;

            bool hasError = false;

            string sGPValue="";
            if (apMessages.GetMessage(0).IsError())
            {
                pParam = (IGPParameter)paramvalues.get_Element(0);
                m_GPUtilities.UnpackGPValue(pParam);
                pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "DISVARS", ref sGPValue);
                pGPValue = ApConfigGP.GPValueFromApLayer(sGPValue, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                m_GPUtilities.PackGPValue(pGPValue, pParam);
                hasError = true;
            }
            // Each input is checked by its own message index, so both can be refilled in one pass
            // before a single revalidation.
            if (apMessages.GetMessage(1).IsError())
            {
                pParam = (IGPParameter)paramvalues.get_Element(1);
                m_GPUtilities.UnpackGPValue(pParam);
                pApLayer = ApConfigGP.GetApLayer(ref m_apProgMgr, m_configNodeName, m_ahProjName, "OUTPUTTIME", ref sGPValue);
                pGPValue = ApConfigGP.GPValueFromApLayer(sGPValue, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput);
                m_GPUtilities.PackGPValue(pGPValue, pParam);
                hasError = true;
            }

            // revalidate
            if (hasError)
                apMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

            // if we have no errors, update the output table properties from the input table
            if (apMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError)
            {
                IGPValue pWorkSpaceGPValue;
                IGPValue pOutFeatureClassGPValue;
                IGPParameter pWS;
                IGPParameter pOFC;

                // Element 1 is the in_outputtime table; when it has a value, its properties are
                // copied into element 2, the derived out_outputtime.
                pWS = (IGPParameter)paramvalues.get_Element(1);
                pWorkSpaceGPValue = m_GPUtilities.UnpackGPValue(pWS);
                if (!pWorkSpaceGPValue.IsEmpty())
                {
                    pOFC = (IGPParameter)paramvalues.get_Element(2);
                    pOutFeatureClassGPValue = m_GPUtilities.UnpackGPValue(pOFC);
                    ApConfigGP.UpdateOutputProperties(envMgr, pWorkSpaceGPValue, ref pOutFeatureClassGPValue);
                    m_GPUtilities.PackGPValue(pOutFeatureClassGPValue, pOFC);
                }
            }

            pggMessages = (IGPMessage)apMessages;
            if (pggMessages.IsError())
            {
                return apMessages;
            }
            
            return apMessages;
        }

        #endregion
    }
}
