/*
 * Fills the begin and end date fields of every stress period row in a geodatabase from a reference
 * time and the period lengths. Validate caches the parameter definitions from ParameterInfo in
 * m_Parameters on its first call and copies the input workspace value into the derived output
 * parameter. Execute re-validates against that cache, opens the workspace and checks that the
 * StressPeriods and DISVars tables and their fields exist. It then reads the time unit and
 * reference time from the first DISVars row. Finally it walks stress periods by SPID from 1 up to
 * the row count, adding each length to a running offset to produce the dates.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ArcHydroGW.GPFactory;

namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.StressPeriods
{
    [Guid("589CAAC8-C38F-487B-84D3-52DD84792E6B")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.ArcHydro.GPtoolkit.StressPeriods.AddSPStartEndFunction")]
    public class AddSPStartEndFunction : IGPFunction
	{
        /// <summary>
        /// Parameter definitions cached by Validate from ParameterInfo; Execute passes this cache
        /// to InternalValidate, and nothing else in this class fills it.
        /// </summary>
        private IArray m_Parameters;
        /// <summary>
        /// Created once in the constructor and shared by Execute and Validate for validating,
        /// unpacking, packing and opening parameter values.
        /// </summary>
        IGPUtilities m_GPUtilities;

        /// <summary>
        /// Returned by Name and used by FullName to look up this tool's function name in the
        /// factory.
        /// </summary>
        string m_ToolName = "AddSPStartAndEnd";
        string m_metadatafile = "AddSPStartAndEnd.xml";
        int m_HelpContextID = 7330012;
        string m_szHelpFile = "ArcHydroGW.chm";

		public AddSPStartEndFunction()
		{
            m_GPUtilities = new GPUtilitiesClass();
        }

        #region IGPFunction Members

        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            get
            {
                return null;
            }
        }

        public string DisplayName
        {
            get
            {
                return "Add SP Start and End";
            }
        }

        /// <summary>
        ///This call is used to run the valid tool
        /// </summary>
        /// <param name="paramvalues">the array of parameter values</param>
        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, 
            ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            IGPMessages Messages;
            IGPMessage GPMessage; 
            IGPParameter parameter;
            IGPValue InGeodataset;
            IDataset GeoDataset;
            IWorkspace2 Workspace2;
            IWorkspace Workspace;
            string Geopath;
            // Table and field names the tool requires; Execute adds an error message and stops
            // when any of them is missing.
            string SPName="StressPeriods";
            string DISVarsName="DISVars";
            string SPIDField="SPID";
            string SPLengthField="PERLEN";
            string TimeUnitField="ITMUNI";
            string RefTimeField="RefTime";
            string BegDate="BegDate";
            string EndDate="EndDate";
            ICursor pCursor;
            IQueryFilter pQueryFilter;
            // The filter has no where clause, so the DISVars search below returns all rows, and
            // only the first one returned is read.
            pQueryFilter=new QueryFilterClass();
            DateTime RefTime;
            RefTime=new DateTime();
            int TimeUnit=0;
            IRow Row;
            

            //Verify Parameters
            Messages = m_GPUtilities.InternalValidate(this.m_Parameters, paramvalues, false, false, envMgr);
            GPMessage = (IGPMessage)Messages;
            if(GPMessage.IsError())
            {
                return;
            }

            //Cast input parameters
            parameter = (IGPParameter) paramvalues.get_Element(0);
		    InGeodataset = m_GPUtilities.UnpackGPValue(parameter);
            GeoDataset = m_GPUtilities.OpenDataset(InGeodataset);
            // The same opened object serves as IWorkspace2 for the name checks and as
            // IFeatureWorkspace for opening the tables.
            Workspace2 = (IWorkspace2)GeoDataset;
            Workspace = (IWorkspace)GeoDataset;
            IFeatureWorkspace FWorkspace = (IFeatureWorkspace) Workspace;

            if (Workspace == null)
            {
                message.AddError(2, "Could not open geodatabase");
                return;
            }

            Geopath = Workspace.PathName;

            //Check to see if all the required tables are there
                if (!Workspace2.get_NameExists(esriDatasetType.esriDTTable, SPName))
                {
                    message.AddError(2, "missing table " + SPName);
                    return;
                }

                if (!Workspace2.get_NameExists(esriDatasetType.esriDTTable, DISVarsName))
                {
                    message.AddError(2, "missing table " + DISVarsName);
                    return;
                }

            //Open tables
            ITable pDISVarTable=FWorkspace.OpenTable(DISVarsName);
            ITable pSPTable=FWorkspace.OpenTable(SPName);

            //Get Fields
            int SPIDFieldIndex=pSPTable.FindField(SPIDField);
            int SPLengthFieldIndex=pSPTable.FindField(SPLengthField);
            int RefTimeFieldIndex=pDISVarTable.FindField(RefTimeField);
            int TimeUnitFieldIndex=pDISVarTable.FindField(TimeUnitField);
            int BegDateIndex=pSPTable.FindField(BegDate);
            int EndDateIndex=pSPTable.FindField(EndDate);
            if (pSPTable == null)
            {
                message.AddError(2, "Missing " + SPName + " table");
                return;
            }
            
            if (pDISVarTable == null)
            {
                message.AddError(2, "Missing " + DISVarsName + " table");
                return;
            }
            if (SPIDFieldIndex == -1)
            {
                message.AddError(2, "Missing " + SPIDField + " field");
                return;
            }
            if (SPLengthFieldIndex == -1)
            {
                message.AddError(2, "Missing " + SPLengthField + " field");
                return;
            }
            if (RefTimeFieldIndex == -1)
            {
                message.AddError(2, "Missing " + RefTimeField + " field");
                return;
            }
            if (TimeUnitFieldIndex == -1)
            {
                message.AddError(2, "Missing " + TimeUnitField + " field");
                return;
            }
            if (BegDateIndex == -1)
            {
                message.AddError(2, "Missing " + BegDate + " field");
                return;
            }
            if (EndDateIndex == -1)
            {
                message.AddError(2, "Missing " + EndDate + " field");
                return;
            }

            //Search the table for reference time
            pCursor=pDISVarTable.Search(pQueryFilter, false);
            Row=pCursor.NextRow();
            if (Row == null)
            {
                message.AddError(2, DISVarsName + "is empty");
                return;
            }
            if (Row.get_Value(TimeUnitFieldIndex) is System.DBNull)
            {
                message.AddError(2, "Time units are not valid");
                return;
            }
            if (Row.get_Value(RefTimeFieldIndex) is System.DBNull)
            {
                message.AddError(2, "Reference time is not valid");
                return;
            }
            // Unboxing casts: RefTime must hold a DateTime and ITMUNI an int, or the cast throws.
            RefTime=(DateTime) Row.get_Value(RefTimeFieldIndex);
            TimeUnit=(int) Row.get_Value(TimeUnitFieldIndex);
            if (TimeUnit == 0)
            {
                message.AddError(2, "ITMUNI can not be 0");
                return;
            }
            pCursor = null;
            // RowCount(null) counts every row, and the loop below expects SPIDs numbered 1 to that
            // count without gaps; a missing SPID stops with an error, and rows with a higher SPID
            // are never visited.
            int SPCount = pSPTable.RowCount(null);

            // Running offset from RefTime, in model time units, at which the current period
            // begins; it is the sum of all earlier PERLEN values.
            double StartTime = 0;
            double ElapsedTime;
            DateTime StartDate=new DateTime() ;
            DateTime EndDateTime=new DateTime();
            if (SPCount == 0)
            {
                message.AddError(2, "Stress period table is empty");
                return;
            }

            for (int SP = 1; SP <= SPCount; SP++)
            {
                pQueryFilter = new QueryFilterClass();
                // Selects the row with this SPID; if several rows share it, only the first
                // returned is updated.
                string Where = SPIDField + " = " + SP;
                pQueryFilter.WhereClause = Where;
                pCursor = pSPTable.Search(pQueryFilter, false);
                Row = pCursor.NextRow();

                if (Row == null)
                {
                    message.AddError(2, "Stress period ID is not valid");
                    return;
                }
                if (Row.get_Value(SPIDFieldIndex) is System.DBNull)
                {
                    message.AddError(2, "Stress period ID is not valid");
                    return;
                }
                if (Row.get_Value(SPLengthFieldIndex) is System.DBNull)
                {
                    message.AddError(2, "Period length is not valid");
                    return;
                }
                // PERLEN is unboxed as double and SPID as int, so the field values must have
                // exactly those types.
                ElapsedTime=(double) Row.get_Value(SPLengthFieldIndex);
                int SPID=(int) Row.get_Value(SPIDFieldIndex);
                // ITMUNI picks the unit used to add both offsets. Example in days, with PERLEN 10
                // then 5: period 1 runs from RefTime to RefTime plus 10 days, and period 2 from
                // plus 10 to plus 15 days. A value outside 1 to 5 matches no case, so the dates
                // from the previous iteration are written again, or default DateTime values on the
                // first.
                switch (TimeUnit)
                {
                    case 1://seconds
                        StartDate=RefTime.AddSeconds(StartTime);
                        EndDateTime=StartDate.AddSeconds(ElapsedTime);
                        break;
                    case 2://minutes
                        StartDate=RefTime.AddMinutes(StartTime);
                        EndDateTime=StartDate.AddMinutes(ElapsedTime);
                        break;
                    case 3://Hours
                        StartDate=RefTime.AddHours(StartTime);
                        EndDateTime=StartDate.AddHours(ElapsedTime);
                        break;
                    case 4://Days
                        StartDate=RefTime.AddDays(StartTime);
                        EndDateTime=StartDate.AddDays(ElapsedTime);
                        break;
                    case 5://Years
                        // AddYears takes an int, so each length must be whole. Because of that,
                        // StartTime is a sum of whole numbers and converts exactly. Example:
                        // lengths 2 then 3 give period 2 the span from RefTime plus 2 years to
                        // plus 5 years.
                        if (ElapsedTime != System.Convert.ToInt32(ElapsedTime))
                        {
                            message.AddError(2, "Year time units must be integers");
                            return;
                        }
                        int TimeIncrement=System.Convert.ToInt32(StartTime);
                        StartDate=RefTime.AddYears(System.Convert.ToInt32(TimeIncrement));
                        EndDateTime=StartDate.AddYears(System.Convert.ToInt32(ElapsedTime));
                        break;
                }
                // Each row is stored as it is computed, so rows written before an error return
                // keep their new dates.
                Row.set_Value(BegDateIndex,StartDate);
                Row.set_Value(EndDateIndex,EndDateTime);
                Row.Store();
                // The next period starts where this one ends.
                StartTime=StartTime + ElapsedTime;
            }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // Asks the tool's function factory for the name registered under m_ToolName.
                IGPFunctionFactory pGPFuncFac = new AHFunctionFactory();
                return (IName)pGPFuncFac.GetFunctionName(m_ToolName);
            }
        }

        public object GetRenderer(ESRI.ArcGIS.Geoprocessing.IGPParameter pParam)
        {
            return null;
        }

        public int HelpContext
        {
            get
            {
                return m_HelpContextID;
            }
        }

        public string HelpFile
        {
            get
            {
                return m_szHelpFile;
            }
        }

        public bool IsLicensed()
        {
            // No license check is made; the tool always reports itself as licensed.
            return true;
        }

        public string MetadataFile
        {
            get
            {
                return m_metadatafile;
            }
        }

        public string Name
        {
            get
            {
                return m_ToolName;
            }
        }

        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get
            {
                // Builds a new array on every call: a required input workspace and a derived
                // output workspace.
                IArray parameters = new ArrayClass();

                IGPParameterEdit parameter;

                parameter = new GPParameterClass();
                parameter.DataType = new DEWorkspaceTypeClass();
                parameter.Value = new DEWorkspaceClass();
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                parameter.DisplayName = "Input Geodatabase";
                parameter.Name = "in_geodatabase";
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                parameters.Add(parameter);
                
                //Output workspace
                parameter = new GPParameterClass();
                parameter.DataType = new DEWorkspaceTypeClass();
                parameter.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                parameter.DisplayName = "Output Geodatabase";
                parameter.Name = "out_geodatabase";
                parameter.ParameterType = esriGPParameterType.esriGPParameterTypeDerived;
                parameters.Add(parameter);

                return parameters;
            }
        }

        public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            // The definitions are cached on the first call so that later validations and Execute
            // reuse the same array.
            if (this.m_Parameters == null)
                this.m_Parameters = this.ParameterInfo;

            IGPMessages Messages;
            IGPMessage GPMessage;
            IGPParameter parameter;
            IGPValue InGeodataset;
            IGPValue OutGeodataset;
            IClone InClone;
            //Validate the parameter values
            Messages = m_GPUtilities.InternalValidate(this.m_Parameters, paramvalues, updateValues, true, envMgr);

            //Make the output the same as the input
            parameter = (IGPParameter) paramvalues.get_Element(0);
            InGeodataset = m_GPUtilities.UnpackGPValue(parameter);
            // Cloning gives the output parameter its own value object instead of sharing the
            // input's.
            InClone=(IClone) InGeodataset;
            OutGeodataset=(IGPValue) InClone.Clone();

            parameter = (IGPParameter) paramvalues.get_Element(1);
            m_GPUtilities.PackGPValue(OutGeodataset,parameter);
            
            // Both branches return the same messages object, so the error check does not change
            // the result.
            GPMessage = (IGPMessage)Messages;
            if (GPMessage.IsError())
                return Messages;
            else
            return Messages;
        }

        #endregion
    }
}
