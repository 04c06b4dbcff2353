/*
 * Turns the nonzero cells of a MODFLOW IBOUND array into polygon features. Execute reads six
 * parameters in the order ParameterInfo defines them, then builds a query table that joins the
 * Cell2D features, the Basic table and the Index table and keeps only rows whose IBOUND value is
 * not zero. It copies that joined result into a temporary polygon feature class and dissolves it
 * by K into the requested output. Execute validates against m_Parameters, which Validate fills
 * from ParameterInfo on its first call. The temporary query table and feature class are deleted
 * only when the dissolve succeeds.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using ESRI.ArcGIS;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.DataManagementTools;

using Microsoft.Win32;

using ArcHydroGW.Utilities;


namespace ArcHydroGW.ModflowAnalyst.GPtoolkit.Views
{
    /// <summary>
    /// The Guid and ProgId identify this geoprocessing function to COM, and ClassInterfaceType.None
    /// exposes only the interfaces the class implements, here IGPFunction.
    /// </summary>
    [Guid("2B3DADB1-D23A-41cf-8C3A-B46FA84D22E6"),
     ProgId("ArcHydroGW.ModflowAnalyst.GPtoolkit.Views.IBOUNDToPolygonFunction"),
     ClassInterface(ClassInterfaceType.None)]
    public class IBOUNDToPolygonFunction : IGPFunction
    {
        // Private members.
        private IArray m_Parameters;
        /// <summary>
        /// Name returns this tool name, and FullName passes it to the function factory to look the
        /// function up.
        /// </summary>
        private string m_ToolName = "IBOUNDToPolygon";
        private string m_metadatafile = "IBOUNDToPolygon.xml";
        private int m_HelpContextID = 7330014;
        private string m_szHelpFile = "ArcHydroGW.chm";
        /// <summary>
        /// This one instance serves every parameter step: validation, unpacking values, opening
        /// datasets, finding fields and deleting the temporary outputs.
        /// </summary>
        private IGPUtilities m_GPUtilities;

        /// <summary>
        /// Both helpers pass their work to the shared worker and return its result; Execute turns a
        /// false result into an error message and stops before the dissolve.
        /// </summary>
        static bool fnAddFldsToFC(
            IFeatureClass ipInputFC,
            ITable ipTable) => AHGW_Worker.Worker.fnAddFldsToFC(ipInputFC, ipTable);
        static bool fnAddDataToFC(
            IFeatureClass ipInputFC,
            ITable ipTable) => AHGW_Worker.Worker.fnAddDataToFC(ipInputFC, ipTable);

        public IBOUNDToPolygonFunction()
        {
            // Creating the utilities here lets Validate and Execute share them across calls.
            m_GPUtilities = new GPUtilitiesClass();
        }
        #region IGPFunction Members
        public UID DialogCLSID
        {
            get
            {
                return null;//just a dummy value because we aren't a standard dialog = dialogless tool
            }
        }

        public string DisplayName
        {
            get
            {
                return "IBOUND to Polygon";
            }
        }

        /// <summary>
        /// Failures are reported through message.AddError and an early return, and the outer catch
        /// turns any exception into an error message, so no exception leaves this method.
        /// </summary>
        public void Execute(IArray paramvalues, ITrackCancel trackcancel, IGPEnvironmentManager envMgr, IGPMessages message)
        {
            try
            {
                string strOutputFC;
                string strLayer;
                int iLayerID = 0;

                int i = 0;
                string strPath;
                Geoprocessor gp = new Geoprocessor();

                // Execute validates against m_Parameters, so it relies on Validate having already
                // cached the parameter definitions.
                IGPMessages pMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                IGPMessage msg = (IGPMessage)pMessages;

                if (!msg.IsError())
                {
                    // The index i advances once per parameter, so the reads must follow
                    // ParameterInfo's order: 0 Cell2D, 1 Basic, 2 IBOUND field, 3 Index, 4 output,
                    // 5 layer.
                    IGPParameter inGPParameter = (IGPParameter)paramvalues.get_Element(i++);
                    strPath = inGPParameter.Value.GetAsText();
                    IGPValue inGPValue = m_GPUtilities.UnpackGPValue(inGPParameter);

                    IFeatureClass ipInputFC;
                    IQueryFilter pInputQFilter;
                    // Only the feature class is used later; the query filter the layer carries is
                    // not applied to the join.
                    m_GPUtilities.DecodeFeatureLayer((object)inGPValue, out ipInputFC, out pInputQFilter);
                    if (ipInputFC == null)
                    {
                        message.AddError(2, "Could not open input Cell2D dataset.");
                        return;
                    }

                    inGPParameter = (IGPParameter)paramvalues.get_Element(i++);
                    strPath = inGPParameter.Value.GetAsText();
                    IGPValue pBasicInValue = m_GPUtilities.UnpackGPValue(inGPParameter);
                    IDataset pBasicDS = m_GPUtilities.OpenDataset(pBasicInValue);
                    ITable ipBasic = (ITable)pBasicDS;
                    if (ipBasic == null)
                    {
                        message.AddError(2, "Could not open input Basic table.");
                        return;
                    }

                    inGPParameter = (IGPParameter)paramvalues.get_Element(i++);
                    strPath = inGPParameter.Value.GetAsText();
                    // The field name is looked up in the Basic table's value, which matches the
                    // field parameter's dependency on in_basic.
                    IField pIBOUNDField = m_GPUtilities.FindField(pBasicInValue, strPath);
                    if (pIBOUNDField == null)
                    {
                        message.AddError(2, "Could not open input IBOUND field.");
                        return;
                    }

                    inGPParameter = (IGPParameter)paramvalues.get_Element(i++);
                    strPath = inGPParameter.Value.GetAsText();
                    IGPValue pIndexInValue = m_GPUtilities.UnpackGPValue(inGPParameter);
                    IDataset pIndexDS = m_GPUtilities.OpenDataset(pIndexInValue);
                    ITable ipIndex = (ITable)pIndexDS;
                    if (ipIndex == null)
                    {
                        message.AddError(2, "Could not open input Index table.");
                        return;
                    }

                    inGPParameter = (IGPParameter)paramvalues.get_Element(i++);
                    // The output parameter is read only as a path string and goes straight to the
                    // dissolve as its output.
                    strOutputFC = inGPParameter.Value.GetAsText();

                    inGPParameter = (IGPParameter)paramvalues.get_Element(i++);
                    strLayer = inGPParameter.Value.GetAsText();
                    // An empty layer and a parsed "0" both leave iLayerID at 0, which means no
                    // layer filter; for example "3" gives 3 and "abc" fails with an error.
                    if (strLayer == "")
                        iLayerID = 0;
                    else
                    {
                        if (!int.TryParse(strLayer, out iLayerID))
                        {
                            message.AddError(2, "Could not read layer number.");
                            return;
                        }
                    }
                    IDataset pInputDS = (IDataset)ipInputFC;
                    // The semicolon-separated dataset names form the list of tables that the query
                    // table joins, for example "Cell2D;Basic;Index".
                    strPath = pInputDS.Name + ";" + pBasicDS.Name + ";" + pIndexDS.Name;


                    //1. Join index with basic file
                    //2. Select by attribute,  

                    try
                    {
                        string strInTable = "tempIBOUND";
                        string strSelectMethod = "USE_KEY_FIELDS";
                        string strInKeyField = "";
                        string strInSelectionField = "";
                        string strOutTable = pBasicDS.Name;
                        string strIndexTableName = pIndexDS.Name;
                        string strInputFCName = pInputDS.Name;
                        // With datasets named Basic, Index and Cell2D and field IBOUND, this gives
                        // "Basic.IBOUND <> 0 AND Index.IJK = Basic.IJK AND Cell2D.IJ = Index.IJ",
                        // which links each cell's IJ to its layered IJK rows.
                        string strWhereClause = strOutTable + "." + pIBOUNDField.Name + " <> 0 AND " +
                                                strIndexTableName + ".IJK = " + strOutTable + ".IJK AND " +
                                                strInputFCName + ".IJ = " + strIndexTableName + ".IJ";

                        // A layer of 3 appends " AND Index.K = 3", so only that layer's cells
                        // survive; without it, rows from all layers remain, one per IJK.
                        if (iLayerID != 0)
                            strWhereClause += " AND " + strIndexTableName + ".K = " + iLayerID;

                        //first do a join, then query table on nonzero ibound field


                        IVariantArray parameters = new VarArrayClass();
                        // The values follow MakeQueryTable's argument order: input tables, output
                        // name, key field option, key fields, fields to keep, and the where
                        // clause.
                        parameters.Add(strPath);
                        parameters.Add(strInTable);
                        parameters.Add(strSelectMethod);
                        parameters.Add(strInKeyField);
                        parameters.Add(strInSelectionField);
                        parameters.Add(strWhereClause);
                        IGeoProcessorResult gpResult = (IGeoProcessorResult)gp.Execute("MakeQueryTable_management", parameters, null);
                        if (gpResult == null)
                        {
                            message.AddError(2, "Error creating query table");
                            return;
                        }

                        // This output value is kept so the query table can be opened for copying
                        // and deleted after the dissolve.
                        IGPValue pOutputQueryTable = gpResult.GetOutput(0);

                        IName pInputFCName = pInputDS.FullName as IName;
                        IDatasetName pIdsName = pInputFCName as IDatasetName;
                        // The temporary feature class is written into the same workspace that
                        // holds the Cell2D class.
                        string strGDB = pIdsName.WorkspaceName.PathName;

                        // This fixed name is created in the workspace of the input Cell2D
                        // features, and Dissolve reads it by its full path. A second run that
                        // leaves it behind, for example after a failure before the deletes below,
                        // finds the name already taken.
                        string strOutputFCName = "IBOUND_temp";
                        string strGeomType = "POLYGON";

                        // The outputCoordinateSystem environment overrides the spatial reference;
                        // when it is empty, the spatial reference comes from the input Cell2D
                        // class itself.
                        IGPEnvironment pEnv = envMgr.FindEnvironment("outputCoordinateSystem");

                        ISpatialReference pSR;
                        IGPValue pCoordSysGPValue = pEnv.Value;
                        // An empty environment value means no output coordinate system was set for
                        // this run.
                        if (pCoordSysGPValue.IsEmpty())
                        {
                            // This reads the input class's own spatial reference, so the fallback
                            // works whether or not the class sits inside a feature dataset.
                            IGeoDataset pInputGeoDS = (IGeoDataset)ipInputFC;
                            pSR = pInputGeoDS.SpatialReference;
                        }
                        else
                        {
                            IGPCoordinateSystem pCoordSys = (IGPCoordinateSystem)pCoordSysGPValue;
                            pSR = pCoordSys.SpatialReference;
                        }

                        // The values follow CreateFeatureclass's argument order: workspace, name,
                        // geometry type, an empty template, M disabled, Z disabled, then the
                        // spatial reference.
                        parameters = new VarArrayClass();
                        parameters.Add(strGDB);
                        parameters.Add(strOutputFCName);
                        parameters.Add(strGeomType);
                        parameters.Add("");
                        parameters.Add("DISABLED");
                        parameters.Add("DISABLED");
                        parameters.Add(pSR);

                        gpResult = null;
                        gpResult = (IGeoProcessorResult)gp.Execute("CreateFeatureclass_management", parameters, null);
                        if (gpResult == null)
                        {
                            message.AddError(2, "Error creating new feature class");
                            return;
                        }

                        //Add attributes to new feature class
                        IGPValue pOutputFC = gpResult.GetOutput(0);
                        // The new class is reopened from the tool's output value so the worker
                        // helpers can write to it.
                        IDataset pDS2 = m_GPUtilities.OpenDataset(pOutputFC);
                        IFeatureClass pOutFC = (IFeatureClass)pDS2;

                        IDataset pTableDS = m_GPUtilities.OpenDataset(pOutputQueryTable);
                        ITable pTable = (ITable)pTableDS;
                        // Fields are copied from the query table before its rows, so the data copy
                        // has matching columns to fill.
                        bool bret = fnAddFldsToFC(pOutFC, pTable);
                        if (!bret)
                        {
                            message.AddError(2, "Error adding fields to feature class");
                            return;
                        }
                        bret = fnAddDataToFC(pOutFC, pTable);
                        if (!bret)
                        {
                            message.AddError(2, "Error adding data to feature class");
                            return;
                        }

                        //Dissolve temp IBOUND features by K
                        Dissolve gpDissolve = new Dissolve();
                        // The temporary class is passed by its text path, which is why its full
                        // location matters here.
                        gpDissolve.in_features = pOutputFC.GetAsText();
                        gpDissolve.out_feature_class = strOutputFC;
                        var strFldName = StringHelper.StripPathFromFilename(strOutputFCName);
                        // Dissolving on K merges all cell polygons that share a layer number, so
                        // the output holds one feature per distinct K in the joined rows; this
                        // needs the copied data to include a K field.
                        gpDissolve.dissolve_field = "K";

                        // A null result is treated as failure, and the temporary datasets are left
                        // in place because the deletes come after this check.
                        IGeoProcessorResult gpResultDissolve = (IGeoProcessorResult)gp.Execute(gpDissolve, null);
                        if (gpResultDissolve == null)
                        {
                            message.AddError(2, "Could not dissolve IBOUND cells.");
                            return;
                        }

                        // These deletes run only after every earlier step succeeded; any early
                        // return or exception skips them.
                        m_GPUtilities.Delete(pOutputQueryTable);
                        m_GPUtilities.Delete(pOutputFC);
                    }
                    catch (System.Exception ex)
                    {
                        // The stack trace, rather than the exception message, is what this inner
                        // handler reports.
                        message.AddError(2, ex.StackTrace);
                        return;
                    }
                }
                else
                {
                    message.AddError(2, "Invalid parameters!");
                    return;
                }
            }
            catch (System.Exception e)
            {
                // This catches failures outside the inner block, such as parameter reads or
                // validation, and reports only the message.
                message.AddError(2, e.Message);
            }
        }

        public IName FullName
        {
            get
            {
                // The name comes from the tool's own function factory, keyed by m_ToolName.
                IGPFunctionFactory functionFactory = new ArcHydroGW.GPFactory.AHFunctionFactory();

                return (IName)functionFactory.GetFunctionName(m_ToolName);
            }
        }

        public object GetRenderer(IGPParameter pParam)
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
            // No license check is made, so the tool reports itself as available in every case.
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

        public IArray ParameterInfo
        {
            get
            {
                // Parameters are added in the same order Execute reads them by index, so
                // reordering here would shift every value Execute unpacks.
                IArray _parameterInfo = new ESRI.ArcGIS.esriSystem.ArrayClass();

                // Define input Cell2D features parameter
                IGPParameterEdit pParamCell2D = new GPParameterClass() as IGPParameterEdit;
                pParamCell2D.DataType = new GPFeatureLayerType() as IGPDataType;
                pParamCell2D.Value = new GPFeatureLayer() as IGPValue;
                IGPFeatureClassDomain pFCDomain1 = new GPFeatureClassDomain() as IGPFeatureClassDomain;
                pFCDomain1.AddFeatureType(esriFeatureType.esriFTSimple);
                pFCDomain1.AddType(esriGeometryType.esriGeometryPolygon);
                pParamCell2D.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParamCell2D.DisplayName = "Input Cell2D Features";
                pParamCell2D.Name = "in_cell2d";
                pParamCell2D.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pParamCell2D.Domain = pFCDomain1 as IGPDomain;
                _parameterInfo.Add(pParamCell2D);

                // Define input Basic table parameter
                IGPParameterEdit pParamBasicTable = new GPParameterClass() as IGPParameterEdit;
                pParamBasicTable.DataType = new GPTableViewType() as IGPDataType;
                pParamBasicTable.Value = new GPTableView() as IGPValue;
                pParamBasicTable.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParamBasicTable.DisplayName = "Input Basic Table";
                pParamBasicTable.Name = "in_basic";
                pParamBasicTable.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                _parameterInfo.Add(pParamBasicTable);

                // Define input Array parameter
                IGPParameterEdit pParamIBOUNDField = new GPParameterClass() as IGPParameterEdit;
                // The field parameter is a choice list; its domain limits the choices to integer
                // and small integer fields of the Basic table named by the in_basic dependency.
                IGPChoiceList oFieldTypes = new FieldType() as IGPChoiceList;
                pParamIBOUNDField.DataType = oFieldTypes as IGPDataType;
                pParamIBOUNDField.Value = new ESRI.ArcGIS.Geodatabase.Field() as IGPValue;
                IGPFieldDomain pFieldDomain = new GPFieldDomain() as IGPFieldDomain;
                pFieldDomain = new GPFieldDomain();
                pFieldDomain.AddType(esriFieldType.esriFieldTypeInteger);
                pFieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger);
                pParamIBOUNDField.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParamIBOUNDField.DisplayName = "IBOUND Array Field";
                pParamIBOUNDField.Name = "ibound_field";
                pParamIBOUNDField.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pParamIBOUNDField.AddDependency("in_basic");
                pParamIBOUNDField.Domain = pFieldDomain as IGPDomain;
                _parameterInfo.Add(pParamIBOUNDField);

                // Define input Index table parameter
                pParamBasicTable = new GPParameterClass() as IGPParameterEdit;
                pParamBasicTable.DataType = new GPTableViewType() as IGPDataType;
                pParamBasicTable.Value = new GPTableView() as IGPValue;
                pParamBasicTable.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParamBasicTable.DisplayName = "Input Index Table";
                pParamBasicTable.Name = "in_index";
                pParamBasicTable.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                _parameterInfo.Add(pParamBasicTable);

                // Define output IBOUND polygon featureclass parameter
                IGPParameterEdit pParamOutFC = new GPParameterClass() as IGPParameterEdit;
                pParamOutFC.DataType = new GPFeatureLayerType() as IGPDataType;
                // The output value is a feature class element, so the user supplies a new dataset
                // path instead of picking an existing layer.
                pParamOutFC.Value = new DEFeatureClass() as IGPValue;
                pFCDomain1 = new GPFeatureClassDomain() as IGPFeatureClassDomain;
                pFCDomain1.AddFeatureType(esriFeatureType.esriFTSimple);
                pFCDomain1.AddType(esriGeometryType.esriGeometryPolygon);
                pParamOutFC.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput;
                pParamOutFC.DisplayName = "Output IBOUND Polygon Feature Class";
                pParamOutFC.Name = "out_ibound";
                pParamOutFC.ParameterType = esriGPParameterType.esriGPParameterTypeRequired;
                pParamCell2D.Domain = pFCDomain1 as IGPDomain;
                _parameterInfo.Add(pParamOutFC);

                // Define MODFLOW layer number parameter
                IGPParameterEdit pParamLayerNum = new GPParameterClass() as IGPParameterEdit;
                pParamLayerNum.DataType = new GPLongType() as IGPDataType;
                pParamLayerNum.Value = new GPLong() as IGPValue;
                pParamLayerNum.Direction = esriGPParameterDirection.esriGPParameterDirectionInput;
                pParamLayerNum.DisplayName = "Layer ID";
                pParamLayerNum.Name = "layerid";
                // When left empty, Execute reads it as layer 0 and applies no K filter to the
                // join.
                pParamLayerNum.ParameterType = esriGPParameterType.esriGPParameterTypeOptional; //made this optional, since it should be left out when cell2d has a K field
                _parameterInfo.Add(pParamLayerNum);

                return _parameterInfo;
            }
        }

        public IGPMessages Validate(IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr)
        {
            if (m_Parameters == null)
            {
                // The definitions are built once and cached, and Execute later validates against
                // this same array.
                m_Parameters = this.ParameterInfo;
            }

            IGPMessages pMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
            IGPMessage msg = (IGPMessage)pMessages;
            if (msg.IsError())
            {
                return pMessages;
            }

            return pMessages;
        }
        #endregion
    }
}
