/*
 * Runs the MakeModflowFeatureLayer geoprocessing tool from code. The six string arguments become
 * the tool's parameter values, the tool validates them against the default environment, and it
 * executes only if validation reports no error.
 */
using System;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geoprocessing;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Views
{
    class RunMODFLOWQuery
    {
        /// <summary>
        /// Arguments map by position to elements 0 to 5 of the tool's ParameterInfo array, so
        /// reordering the tool's parameters changes which string lands where. Each string is
        /// converted by CreateValue on that parameter's own data type.
        /// </summary>
        public static void Run(string in_features,
                        string in_table,
                        string in_fields,
                        string out_features,
                        string in_filter,
                        string in_basic)
        {
            // define params
            IGPDataType pType;
            IGPParameterEdit gpParam;
            IGPParameter pgpParam;
            string DataTypeStr;

            try
            {
                MakeModflowFeatureLayer MFLCom = new MakeModflowFeatureLayer();
                ESRI.ArcGIS.esriSystem.IArray m_paramvalues = MFLCom.ParameterInfo;
                pgpParam = (IGPParameter)m_paramvalues.get_Element(0);
                gpParam = (IGPParameterEdit)pgpParam;
                pType = pgpParam.DataType;
                DataTypeStr = in_features;
                gpParam.Value = pType.CreateValue(DataTypeStr);
                pgpParam = (IGPParameter)m_paramvalues.get_Element(1);
                gpParam = (IGPParameterEdit)pgpParam;
                pType = pgpParam.DataType;
                DataTypeStr = in_table;
                gpParam.Value = pType.CreateValue(DataTypeStr);
                pgpParam = (IGPParameter)m_paramvalues.get_Element(2);
                gpParam = (IGPParameterEdit)pgpParam;
                pType = pgpParam.DataType;
                DataTypeStr = in_fields;
                gpParam.Value = pType.CreateValue(DataTypeStr);
                pgpParam = (IGPParameter)m_paramvalues.get_Element(3);
                gpParam = (IGPParameterEdit)pgpParam;
                pType = pgpParam.DataType;
                DataTypeStr = out_features;
                gpParam.Value = pType.CreateValue(DataTypeStr);
                pgpParam = (IGPParameter)m_paramvalues.get_Element(4);
                gpParam = (IGPParameterEdit)pgpParam;
                pType = pgpParam.DataType;
                DataTypeStr = in_filter;
                gpParam.Value = pType.CreateValue(DataTypeStr);
                pgpParam = (IGPParameter)m_paramvalues.get_Element(5);
                gpParam = (IGPParameterEdit)pgpParam;
                pType = pgpParam.DataType;
                DataTypeStr = in_basic;
                gpParam.Value = pType.CreateValue(DataTypeStr);

                // validate
                ESRI.ArcGIS.Geoprocessing.IGPComHelper cHelper = new GpDispatchClass();
                IGPEnvironmentManager envMgr = cHelper.EnvironmentManager;
                // Validate is given false as its second argument, so it checks the values set
                // above and does not update them.
                IGPMessages GPMsgs = MFLCom.Validate(m_paramvalues, false, envMgr);
                IGPMessage GPMsg = (IGPMessage)GPMsgs;
                // On a validation error the method returns without throwing or reporting anything,
                // so a caller cannot tell a rejected run from a completed one.
                if (GPMsg.IsError())
                {
                    return;
                }

                // execute
                MFLCom.Execute(m_paramvalues, null, envMgr, GPMsgs);
            }
            catch (Exception e)
            {
                // Exceptions reach the caller unchanged, and the finally block runs before they
                // do.
                throw;
            }
            finally
            {
                pType = null;
                gpParam = null;
                pgpParam = null;

                // Clearing the references and then forcing a collection and waiting for finalizers
                // lets the runtime wrappers around the ArcObjects created here be released before
                // the method returns.
                GC.Collect();
                GC.WaitForPendingFinalizers();
            }
        }
    }
}
