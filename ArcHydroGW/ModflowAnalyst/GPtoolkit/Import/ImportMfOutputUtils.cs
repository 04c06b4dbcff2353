using System;
using System.Linq;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.ADF;
using ArcHydroGW.Utilities;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Import
{
    /// <summary>
    /// Field checks for the tables that receive imported model output (files, time steps, heads,
    /// drawdowns, flows). Each method clones the input parameter's value, validates the expected
    /// fields on it, and packs the result into the output parameter.
    /// </summary>
    public class ImportMfOutputUtils
    {
        /// <summary>
        /// GP utilities
        /// </summary>
        IGPUtilities m_GPUtilities;
        /// <summary>
        /// Class constructor
        /// </summary>
        public ImportMfOutputUtils()
        {
            // init GP utilities 
            m_GPUtilities = new GPUtilitiesClass();
        }
        /// <summary>
        /// This method validates the output files table 
        /// </summary>
        public void ValidateOutputFilesTable(IArray paramvalues, int paramIdxIn, int paramIdxOut)
        {
            // get the input parameter from the array and clone its value
            IGPParameter pGPParameter = null;
            IGPValue pGPValNew = null;
            IDETable table = null;

            // The clone is what gets validated and packed, so the input parameter's own value is
            // not changed by the field checks.
            GPUtils.CloneInputParam(paramIdxIn, paramvalues, out pGPParameter, out pGPValNew, out table);

            // With no table, nothing is validated and the output parameter is left as it was.
            if (null != table)
            {
                //File Type
                GPUtils.ValidateField(table, pGPValNew, "FileType", esriFieldType.esriFieldTypeString);
                // validate field type - String
                GPUtils.ValidateField(table, pGPValNew, "Description", esriFieldType.esriFieldTypeString);
                // validate field type - String
                GPUtils.ValidateField(table, pGPValNew, "Format", esriFieldType.esriFieldTypeString);
                // validate field type - String
                GPUtils.ValidateField(table, pGPValNew, "Compress", esriFieldType.esriFieldTypeString);
                // validate file field - Blob
                GPUtils.ValidateField(table, pGPValNew, "File", esriFieldType.esriFieldTypeBlob);
                //Path
                GPUtils.ValidateField(table, pGPValNew, "Path", esriFieldType.esriFieldTypeString);

                // get the output param from the array and pack it with the updated value
                pGPParameter = (IGPParameter)paramvalues.get_Element(paramIdxOut);
                // Packing happens only after every field check, so the output carries the value
                // with all validation results applied.
                m_GPUtilities.PackGPValue(pGPValNew, (object)pGPParameter);
            }
        }

        /// <summary>
        /// Validates the time step table. TimeID is the key that the head, drawdown and flow tables
        /// also require, and SPNum and TSNum are integer step counters.
        /// </summary>
        public void ValidateOutputTimeTable(IArray paramvalues, int paramIdxIn, int paramIdxOut)
        {
            // get the input parameter from the array and clone its value
            IGPParameter pGPParameter = null;
            IGPValue pGPValNew = null;
            IDETable table = null;

            GPUtils.CloneInputParam(paramIdxIn, paramvalues, out pGPParameter, out pGPValNew, out table);
            if (null != table)
            {
                //TimeID
                GPUtils.ValidateField(table, pGPValNew, "TimeID", esriFieldType.esriFieldTypeInteger);
                GPUtils.ValidateField(table, pGPValNew, "SPNum", esriFieldType.esriFieldTypeInteger);
                GPUtils.ValidateField(table, pGPValNew, "TSNum", esriFieldType.esriFieldTypeInteger);
                GPUtils.ValidateField(table, pGPValNew, "TotalTime", esriFieldType.esriFieldTypeDouble);
                GPUtils.ValidateField(table, pGPValNew, "PeriodTime", esriFieldType.esriFieldTypeDouble); 
                // AbsoluteTime must be a Date field. TotalTime and PeriodTime above are Double,
                // not Date.
                GPUtils.ValidateField(table, pGPValNew, "AbsoluteTime", esriFieldType.esriFieldTypeDate );

                // get the output param from the array and pack it with the updated value
                pGPParameter = (IGPParameter)paramvalues.get_Element(paramIdxOut);
                m_GPUtilities.PackGPValue(pGPValNew, (object)pGPParameter);
            }
        }
        /// <summary>
        /// Validates the head table: one Double head per TimeID and CellID pair.
        /// </summary>
        public void ValidateOutputHeadTable(IArray paramvalues, int paramIdxIn, int paramIdxOut)
        {
            // get the input parameter from the array and clone its value
            IGPParameter pGPParameter = null;
            IGPValue pGPValNew = null;
            IDETable table = null;

            GPUtils.CloneInputParam(paramIdxIn, paramvalues, out pGPParameter, out pGPValNew, out table);
            if (null != table)
            {
                //TimeID
                GPUtils.ValidateField(table, pGPValNew, "TimeID", esriFieldType.esriFieldTypeInteger);
                GPUtils.ValidateField(table, pGPValNew, "CellID", esriFieldType.esriFieldTypeInteger);
                GPUtils.ValidateField(table, pGPValNew, "Head", esriFieldType.esriFieldTypeDouble);
                // get the output param from the array and pack it with the updated value
                pGPParameter = (IGPParameter)paramvalues.get_Element(paramIdxOut);
                m_GPUtilities.PackGPValue(pGPValNew, (object)pGPParameter);
            }
        }

        /// <summary>
        /// Validates the drawdown table. It has the same TimeID and CellID layout as the head
        /// table, with a Drawdown value instead of Head.
        /// </summary>
        public void ValidateOutputDrawdownTable(IArray paramvalues, int paramIdxIn, int paramIdxOut)
        {
            // get the input parameter from the array and clone its value
            IGPParameter pGPParameter = null;
            IGPValue pGPValNew = null;
            IDETable table = null;

            GPUtils.CloneInputParam(paramIdxIn, paramvalues, out pGPParameter, out pGPValNew, out table);
            if (null != table)
            {
                //TimeID
                GPUtils.ValidateField(table, pGPValNew, "TimeID", esriFieldType.esriFieldTypeInteger);
                GPUtils.ValidateField(table, pGPValNew, "CellID", esriFieldType.esriFieldTypeInteger);
                GPUtils.ValidateField(table, pGPValNew, "Drawdown", esriFieldType.esriFieldTypeDouble);
                // get the output param from the array and pack it with the updated value
                pGPParameter = (IGPParameter)paramvalues.get_Element(paramIdxOut);
                m_GPUtilities.PackGPValue(pGPValNew, (object)pGPParameter);
            }
        }

        /// <summary>
        /// Validates the flow table. Rows are keyed by TimeID, CellID and FlowType, so one cell can
        /// hold several flows per time step.
        /// </summary>
        public void ValidateOutputFlowTable(IArray paramvalues, int paramIdxIn, int paramIdxOut)
        {
            // get the input parameter from the array and clone its value
            IGPParameter pGPParameter = null;
            IGPValue pGPValNew = null;
            IDETable table = null;

            GPUtils.CloneInputParam(paramIdxIn, paramvalues, out pGPParameter, out pGPValNew, out table);
            if (null != table)
            {
               
                GPUtils.ValidateField(table, pGPValNew, "TimeID", esriFieldType.esriFieldTypeInteger);
                GPUtils.ValidateField(table, pGPValNew, "CellID", esriFieldType.esriFieldTypeInteger);
                // FlowType is stored as an integer code, not a string.
                GPUtils.ValidateField(table, pGPValNew, "FlowType", esriFieldType.esriFieldTypeInteger);
                GPUtils.ValidateField(table, pGPValNew, "Flow", esriFieldType.esriFieldTypeDouble);
                
                // get the output param from the array and pack it with the updated value
                pGPParameter = (IGPParameter)paramvalues.get_Element(paramIdxOut);
                m_GPUtilities.PackGPValue(pGPValNew, (object)pGPParameter);
            }
        }
    }
}
