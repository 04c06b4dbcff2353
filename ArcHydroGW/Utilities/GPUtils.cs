using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Geometry;

namespace ArcHydroGW.Utilities
{
    /// <summary>
    /// COM-visible helper class: every member is static, so the GUID, ProgId and ClassInterface
    /// settings only register the type and expose no instance interface.
    /// </summary>
    [Guid("5ba7a2a9-19fe-4d60-ac31-8cec0a27c3f0")]
    [ProgId("ArcHydroGW.Utilities.GPUtils")]
    [ClassInterface(ClassInterfaceType.None)]
    public class GPUtils
    {
        #region GP Utility Functions

        /// <summary>
        /// One shared geoprocessing utilities object is reused by every static helper below, so all
        /// calls go through the same instance.
        /// </summary>
        static IGPUtilities m_GPUtilities = new ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass();

        /// <summary>
        /// Runs a geoprocessing function in process. a_params are matched to the tool's parameters
        /// by position, so element i must be the text form of parameter i. Any exception is passed
        /// on to the caller and a validation error throws, so the caller can tell whether the tool
        /// ran.
        /// </summary>
        public static void RunGpTool(Type a_gpFuncType, string[] a_params)
        {
            IGPDataType gpDataType;
            IGPParameterEdit gpParameterEdit;
            IGPParameter gpParameter;
            IGPFunction gpFunction;
            IArray paramvalues;
            IGPEnvironmentManager envMgr;
            IGPComHelper gpComHelper;
            IGPMessages gpMessages;
            IGPMessage gpMessage;

            try
            {
                //Create the function
                //
                gpFunction = (IGPFunction)Activator.CreateInstance(a_gpFuncType);

                //Set the function's parameters to the given values
                //
                paramvalues = gpFunction.ParameterInfo;
                // Only the first a_params.Length parameters are set; the rest keep their defaults.
                // Passing more values than the tool defines fails in get_Element and the error is
                // passed on to the caller.
                for (int i = 0; i < a_params.Length; i++)
                {
                    gpParameter = (IGPParameter)paramvalues.get_Element(i);
                    gpParameterEdit = (IGPParameterEdit)gpParameter;
                    gpDataType = gpParameter.DataType;
                    // CreateValue parses the text with the parameter's own data type, so each
                    // string must be in the format that type accepts.
                    gpParameterEdit.Value = gpDataType.CreateValue(a_params[i]);
                    // Altered marks the value as set by the user, so validation treats it as
                    // supplied rather than as a default.
                    gpParameterEdit.Altered = true;
                }

                //Create the environment
                //
                gpComHelper = (IGPComHelper)new GpDispatchClass();
                // The environment manager comes from a fresh dispatch object, so the run uses
                // default environment settings, not those of any calling geoprocessor.
                envMgr = gpComHelper.EnvironmentManager;

                //Validate the parameters
                //
                gpMessages = gpFunction.Validate(paramvalues, false, envMgr);
                // The message collection is cast to a single message so that IsError reports on
                // the overall validation result.
                gpMessage = (IGPMessage)gpMessages;
                if (gpMessage.IsError())
                {
                    // On a validation error the tool is not executed, and the caller is told by
                    // an exception.
                    throw new Exception("Tool parameters failed validation.");
                }

                //Execute the Tool
                //
                gpFunction.Execute(paramvalues, null, envMgr, gpMessages);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                //GC
                //
                gpDataType = null;
                // References are cleared and a full collection with pending finalizers is forced,
                // so COM objects created by the run are released before the method returns.
                gpParameterEdit = null;
                gpParameter = null;
                gpFunction = null;
                paramvalues = null;
                envMgr = null;
                gpComHelper = null;
                gpMessages = null;
                gpMessage = null;
                System.GC.Collect();
                System.GC.WaitForPendingFinalizers();
            }
        }

        /// <summary>
        /// Builds "workspace path\dataset name" for a table. A null table returns "". The table
        /// must also be an IDataset, or ds is null and the Workspace read throws.
        /// </summary>
        public static string GetPathOfTable(ITable a_Table)
        {
            string szPath = "";

            if (null == a_Table)
            {
                return szPath;
            }

            IDataset ds = a_Table as IDataset;

            IWorkspace ws = ds.Workspace;

            // Example: workspace "C:\data\gw.gdb" and table "Wells" give "C:\data\gw.gdb\Wells".
            szPath = ws.PathName + "\\" + ds.Name;

            return szPath;
        }

        /// <summary>
        /// The a_param argument is overwritten with a new object. The caller's variable is not
        /// updated; callers must keep the returned index to find the parameter in a_parameters.
        /// </summary>
        public static int AddParameterTable(IGPParameterEdit a_param, IArray a_parameters,
            string a_displayName, string a_name, string a_dependency, string a_category,
            esriGPParameterDirection a_direction, esriGPParameterType a_type)
        {
            a_param = new GPParameterClass();
            a_param.DataType = new GPTableViewTypeClass();
            a_param.Value = new GPTableViewClass();
            a_param.Direction = a_direction;
            a_param.DisplayName = a_displayName;
            a_param.Name = a_name;
            // An empty category or dependency means "none". A null string passes this check and
            // gets set.
            if ("" != a_category)
            {
                a_param.Category = a_category;
            }
            a_param.ParameterType = a_type;
            if ("" != a_dependency)
            {
                a_param.AddDependency(a_dependency);
            }
            a_parameters.Add(a_param);

            // return index to recently added parameter
            //
            return a_parameters.Count - 1;
        }

        /// <summary>
        /// Same as AddParameterTable, with an explicit display order also set on the parameter.
        /// </summary>
        public static int AddParameterTableWithDisplayOrder(IGPParameterEdit a_param, IArray a_parameters,
            string a_displayName, string a_name, string a_dependency, string a_category, 
            esriGPParameterDirection a_direction, esriGPParameterType a_type, int a_order)
        {
            a_param = new GPParameterClass();
            a_param.DataType = new GPTableViewTypeClass();
            a_param.Value = new GPTableViewClass();
            a_param.Direction = a_direction;
            a_param.DisplayName = a_displayName;
            a_param.Name = a_name;
            if ("" != a_category)
            {
                a_param.Category = a_category;
            }
            a_param.ParameterType = a_type;
            if ("" != a_dependency)
            {
                a_param.AddDependency(a_dependency);
            }
            a_param.DisplayOrder = a_order;
            a_parameters.Add(a_param);

            // return index to recently added parameter
            //
            return a_parameters.Count - 1;
        }

        /// <summary>
        /// Boolean parameter whose two choices show a_strTrue and a_strFalse. The code that matches
        /// the default value is added first, so a_bTrueValueIsDefault decides which label is listed
        /// first.
        /// </summary>
        public static int AddParameterBoolean(IGPParameterEdit a_param, IArray a_parameters,
                                              string a_displayName, string a_name, 
											  esriGPParameterDirection a_direction, esriGPParameterType a_type, 
											  string a_strTrue, string a_strFalse, bool a_bTrueValueIsDefault)
        {
            a_param = new GPParameterClass();
            a_param.DataType = new GPBooleanTypeClass();
            IGPBoolean bDefault = new GPBooleanClass();
            bDefault.Value = a_bTrueValueIsDefault;
            a_param.Value = (IGPValue)bDefault;

            //Create two boolean GP values to use in the codedvaluedomain
            //
            IGPBoolean bTrue = new GPBooleanClass();
            IGPBoolean bFalse = new GPBooleanClass();
            bTrue.Value = true;
            bFalse.Value = false;

            //Create a new CodedValueDomain
            //
            IGPCodedValueDomain cvDomain = new GPCodedValueDomainClass();
            if (a_bTrueValueIsDefault)
            {
                cvDomain.AddCode((IGPValue)bTrue, a_strTrue);
                cvDomain.AddCode((IGPValue)bFalse, a_strFalse);
            }
            else
            {
                cvDomain.AddCode((IGPValue)bFalse, a_strFalse);
                cvDomain.AddCode((IGPValue)bTrue, a_strTrue);
            }

            a_param.Direction = a_direction;
            a_param.DisplayName = a_displayName;
            a_param.Name = a_name;
            a_param.ParameterType = a_type;
            a_param.Domain = (IGPDomain)cvDomain;

            a_parameters.Add(a_param);

            // return index to recently added parameter
            //
            return a_parameters.Count - 1;
        }

        /// <summary>
        /// Single-field parameter. When a_dependency is given it names the parameter the field list
        /// depends on, normally the table or layer that holds the fields.
        /// </summary>
        public static int AddParameterField(IGPParameterEdit a_param, IArray a_parameters,
                                             string a_displayName, string a_name, string a_dependency, 
											 esriGPParameterDirection a_direction, esriGPParameterType a_type, 
											 IGPDomain a_domain)
        {
            a_param = new GPParameterClass();
            IGPChoiceList fieldGPType = new FieldType() as IGPChoiceList;
            a_param.DataType = fieldGPType as IGPDataType;
            a_param.Value = new Field() as IGPValue;
            a_param.Direction = a_direction;
            a_param.DisplayName = a_displayName;
            a_param.Name = a_name;
            a_param.ParameterType = a_type;
            if ("" != a_dependency)
            {
                a_param.AddDependency(a_dependency);
            }
            a_param.Domain = a_domain;
            a_parameters.Add(a_param);

            // return index to recently added parameter
            //
            return a_parameters.Count - 1;
        }

        /// <summary>
        /// Same as AddParameterField, with an explicit display order.
        /// </summary>
        public static int AddParameterFieldWithDisplayOrder(IGPParameterEdit a_param, IArray a_parameters,
                                                            string a_displayName, string a_name, string a_dependency, 
                                                            esriGPParameterDirection a_direction, esriGPParameterType a_type, 
                                                            IGPDomain a_domain, int a_order)
        {
            a_param = new GPParameterClass();
            IGPChoiceList fieldGPType = new FieldType() as IGPChoiceList;
            a_param.DataType = fieldGPType as IGPDataType;
            a_param.Value = new Field() as IGPValue;
            a_param.Direction = a_direction;
            a_param.DisplayName = a_displayName;
            a_param.Name = a_name;
            a_param.ParameterType = a_type;
            if ("" != a_dependency)
            {
                a_param.AddDependency(a_dependency);
            }
            a_param.Domain = a_domain;
            a_param.DisplayOrder = a_order;
            a_parameters.Add(a_param);

            // return index to recently added parameter
            //
            return a_parameters.Count - 1;
        }

        /// <summary>
        /// Value-table parameter with one field column, so the user can pick several fields row by
        /// row. The column width is fixed at 100.
        /// </summary>
        public static int AddParameterFields(IGPParameterEdit a_param, IArray a_parameters,
                                             string a_displayName, string a_name, string a_dependency,
                                             esriGPParameterDirection a_direction, esriGPParameterType a_type,
                                             IGPDomain a_domain)
        {
            // create Value Table Type
            //
            IGPValueTableType table = new GPValueTableTypeClass();
            IGPValueTable valueTable = new GPValueTableClass();

            IGPDataType gpFields = new FieldType();
            // The value table type and its value are each given the field data type; both are
            // needed so the column definition and the value agree.
            table.AddDataType(gpFields, a_displayName, 100, null);

            valueTable.AddDataType(gpFields);

            // Parameter Info
            //
            a_param = new GPParameterClass();
            a_param.DataType = (IGPDataType)table;
            a_param.Value = (IGPValue)valueTable;
            a_param.Direction = a_direction;
            a_param.DisplayName = a_displayName;
            a_param.Name = a_name;
            a_param.ParameterType = a_type;
            if ("" != a_dependency)
            {
                a_param.AddDependency(a_dependency);
            }
            a_param.Domain = a_domain;
            a_parameters.Add(a_param);

            // return index to recently added parameter
            //
            return a_parameters.Count - 1;
        }

        /// <summary>
        /// Same as AddParameterFields, with an explicit display order.
        /// </summary>
        public static int AddParameterFieldsWithDisplayOrder(IGPParameterEdit a_param, IArray a_parameters,
                                                             string a_displayName, string a_name, string a_dependency,
                                                             esriGPParameterDirection a_direction, esriGPParameterType a_type,
                                                             IGPDomain a_domain, int a_order)
        {
            // create Value Table Type
            //
            IGPValueTableType table = new GPValueTableTypeClass();
            IGPValueTable valueTable = new GPValueTableClass();

            IGPDataType gpFields = new FieldType();
            table.AddDataType(gpFields, a_displayName, 100, null);

            valueTable.AddDataType(gpFields);

            // Parameter Info
            //
            a_param = new GPParameterClass();
            a_param.DataType = (IGPDataType)table;
            a_param.Value = (IGPValue)valueTable;
            a_param.Direction = a_direction;
            a_param.DisplayName = a_displayName;
            a_param.Name = a_name;
            a_param.ParameterType = a_type;
            if ("" != a_dependency)
            {
                a_param.AddDependency(a_dependency);
            }
            a_param.Domain = a_domain;
            a_param.DisplayOrder = a_order;
            a_parameters.Add(a_param);

            // return index to recently added parameter
            //
            return a_parameters.Count - 1;
        }

        /// <summary>
        /// Multi-value string parameter shown in a list control. Its choices are a_values, and each
        /// string is used as both the code and its label. An a_order of -1 leaves the display order
        /// unset.
        /// </summary>
        public static int AddParameterStringListControl(IGPParameterEdit a_param, IArray a_parameters,
                                                        string a_displayName, string a_name, string a_dependency, 
                                                        esriGPParameterDirection a_direction, esriGPParameterType a_type, 
                                                        int a_order, string[] a_values)
        {
            // create a generic string GP Multivalue and Multivalue Type
            //
            IGPDataType gpStringType = new ESRI.ArcGIS.Geoprocessing.GPStringTypeClass();
            // The multi-value and its type both get the string member type, so the stored values
            // match the declared data type.
            IGPMultiValue gpMultiValue = new ESRI.ArcGIS.Geoprocessing.GPMultiValueClass();
            gpMultiValue.MemberDataType = gpStringType;
            IGPMultiValueType gpMultiValueType = new ESRI.ArcGIS.Geoprocessing.GPMultiValueTypeClass();
            gpMultiValueType.MemberDataType = gpStringType;

            // get string control
            //
            UID mdListControlCLSID = GetMdListControlUID();

            // add list options
            //
            IGPCodedValueDomain listDomain = new ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass();
            // Duplicate entries in a_values add duplicate codes; an empty array gives a list with
            // no choices.
            foreach (string x in a_values)
            {
                listDomain.AddStringCode(x, x);
            }


            // Parameter Info
            //
            a_param = new GPParameterClass();
            a_param.DataType = (IGPDataType)gpMultiValueType;
            a_param.Value = (IGPValue)gpMultiValue;
            a_param.Direction = a_direction;
            a_param.DisplayName = a_displayName;
            a_param.Name = a_name;
            a_param.ParameterType = a_type;

            // add list box domain
            //
            a_param.Domain = (IGPDomain)listDomain;

            // add dependency if provided
            //
            if ("" != a_dependency)
            {
                a_param.AddDependency(a_dependency);
            }
                        
            // tie parameter order number if specified
            //
            if (a_order != -1)
            {
                a_param.DisplayOrder = a_order;
            }

            // apply string control
            //
            a_param.ControlCLSID = mdListControlCLSID;


            // add parameter
            //
            a_parameters.Add(a_param);
            
            // return index to recently added parameter
            //
            return a_parameters.Count - 1;
        }

        /// <summary>
        /// Multi-value field parameter shown in a field-list control. An a_order of -1 leaves the
        /// display order unset.
        /// </summary>
        public static int AddParameterFieldsListControl(IGPParameterEdit a_param, IArray a_parameters,
                                                        string a_displayName, string a_name, string a_dependency, 
                                                        esriGPParameterDirection a_direction, esriGPParameterType a_type,
                                                        IGPDomain a_domain, int a_order)
        {
            // create a generic field GP Multivalue and Multivalue Type
            //
            IGPDataType gpFieldType = new ESRI.ArcGIS.Geodatabase.FieldTypeClass();
            IGPMultiValue gpMultiValue = new ESRI.ArcGIS.Geoprocessing.GPMultiValueClass();
            gpMultiValue.MemberDataType = gpFieldType;
            IGPMultiValueType gpMultiValueType = new ESRI.ArcGIS.Geoprocessing.GPMultiValueTypeClass();
            gpMultiValueType.MemberDataType = gpFieldType;

            // get field list control
            //
            UID mdListControlCLSID = GetMdFieldListControlUID();

            // Parameter Info
            //
            a_param = new GPParameterClass();
            a_param.DataType = (IGPDataType)gpMultiValueType;
            a_param.Value = (IGPValue)gpMultiValue;
            a_param.Direction = a_direction;
            a_param.DisplayName = a_displayName;
            a_param.Name = a_name;
            a_param.ParameterType = a_type;

            // add dependency if provided
            //
            if ("" != a_dependency)
            {
                a_param.AddDependency(a_dependency);
            }

            // tie parameter order number if specified
            //
            if (a_order != -1)
            {
                a_param.DisplayOrder = a_order;
            }

            // apply field list control
            //
            a_param.ControlCLSID = mdListControlCLSID;


            a_parameters.Add(a_param);

            // return index to recently added parameter
            //
            return a_parameters.Count - 1;
        }

        /// <summary>
        /// Feature-layer parameter, which takes an optional domain such as a geometry filter.
        /// </summary>
        public static int AddParameterFeatureLayer(IGPParameterEdit a_param, IArray a_parameters,
                                                   string a_displayName, string a_name, esriGPParameterDirection a_direction, 
                                                   esriGPParameterType a_type, IGPDomain a_domain)
        {
            a_param = new GPParameterClass();
            a_param.DataType = new GPFeatureLayerTypeClass();
            a_param.Value = new GPFeatureLayerClass();
            a_param.Direction = a_direction;
            a_param.DisplayName = a_displayName;
            a_param.Name = a_name;
            a_param.ParameterType = a_type;
            a_param.Domain = a_domain;
            a_parameters.Add(a_param);

            // return index to recently added parameter
            //
            return a_parameters.Count - 1;
        }

        /// <summary>
        /// Same as AddParameterFeatureLayer, with an explicit display order.
        /// </summary>
        public static int AddParameterFeatureLayerWithDisplayOrder(IGPParameterEdit a_param, IArray a_parameters,
                                                                   string a_displayName, string a_name, esriGPParameterDirection a_direction,
                                                                   esriGPParameterType a_type, IGPDomain a_domain, int a_order)
        {
            a_param = new GPParameterClass();
            a_param.DataType = new GPFeatureLayerTypeClass();
            a_param.Value = new GPFeatureLayerClass();
            a_param.Direction = a_direction;
            a_param.DisplayName = a_displayName;
            a_param.Name = a_name;
            a_param.ParameterType = a_type;
            a_param.Domain = a_domain;
            a_param.DisplayOrder = a_order;
            a_parameters.Add(a_param);

            // return index to recently added parameter
            //
            return a_parameters.Count - 1;
        }

        /// <summary>
        /// Returns the output field if it already exists. Otherwise it adds a field of that name
        /// and type to a_inputTable's field schema and returns null, so a null result means the
        /// field was just added, not that something failed.
        /// </summary>
        public static IField ValidateField(IDETable a_inputTable, IGPValue a_outputValue, string a_name, esriFieldType a_fieldType)
        {
            IField outputField = m_GPUtilities.FindField(a_outputValue, a_name);
            if (null == outputField)
            {
                IFieldsEdit fieldsEdit = (IFieldsEdit)a_inputTable.Fields;
                IFieldEdit fieldEdit = new FieldClass();
                fieldEdit.Name_2 = a_name;
                fieldEdit.Type_2 = a_fieldType;
                fieldsEdit.AddField(fieldEdit);
                a_inputTable.Fields = fieldsEdit;
            }

            return outputField;
        }

        /// <summary>
        /// Gets the input parameter, clones its value and decodes the clone as a table.
        /// </summary>
        public static void CloneInputParam(int a_paramIdx, IArray a_paramvalues, out IGPParameter a_parameter,
                                            out IGPValue a_outputValue, out IDETable a_inputTable)
        {
            a_parameter = (IGPParameter)a_paramvalues.get_Element(a_paramIdx);
            IGPValue inputValue = m_GPUtilities.UnpackGPValue(a_parameter);
            IClone theClone = (IClone)inputValue;
            a_outputValue = (IGPValue)theClone.Clone();
            a_inputTable = m_GPUtilities.DecodeDETable(a_outputValue);
        }

        /// <summary>
        /// Convert.ToBoolean accepts only "True" or "False", in any case. Any other text, such as a
        /// coded-domain label, throws FormatException.
        /// </summary>
        public static bool GetParamBool(IArray a_paramvalues, int a_idx)
        {
            IGPParameter gpParam = (IGPParameter)a_paramvalues.get_Element(a_idx);
            IGPValue vrfValue = m_GPUtilities.UnpackGPValue(gpParam);
            string szValue = vrfValue.GetAsText();

            bool bVal = Convert.ToBoolean(szValue);
            return bVal;
        }

        public static string GetParamString(IArray a_paramvalues, int a_idx)
        {
            IGPParameter gpParam = (IGPParameter)a_paramvalues.get_Element(a_idx);
            IGPValue vrfValue = m_GPUtilities.UnpackGPValue(gpParam);
            return vrfValue.GetAsText();
        }

        /// <summary>
        /// Decodes a feature layer or feature class parameter. The query filter from the layer is
        /// thrown away, so any selection or definition query is not applied. Throws if no feature
        /// class could be opened.
        /// </summary>
        public static IFeatureClass GetParamFeatureClass(IArray a_paramvalues, int a_idx)
        {
            IGPParameter gpParam = (IGPParameter)a_paramvalues.get_Element(a_idx);
            IGPValue vrfValue = m_GPUtilities.UnpackGPValue(gpParam);

            // open dataset.
            //
            IFeatureClass pFC;
            IQueryFilter pFilter;
            m_GPUtilities.DecodeFeatureLayer(vrfValue, out pFC, out pFilter);
            if (pFC == null)
            {
                throw new Exception("Could not open dataset.");
            }

            return pFC;
        }

        /// <summary>
        /// The cast from IDataset to ITable is a hard cast, so a dataset that is not a table throws
        /// InvalidCastException before the null check.
        /// </summary>
        public static ITable GetParamTable(IArray a_paramvalues, int a_idx)
        {
            IGPParameter gpParam = (IGPParameter)a_paramvalues.get_Element(a_idx);
            IGPValue vrfValue = m_GPUtilities.UnpackGPValue(gpParam);

            // open dataset.
            //
            IDataset pDataset = m_GPUtilities.OpenDataset(vrfValue);
            ITable pTable = (ITable)pDataset;
            if (pTable == null)
            {
                throw new Exception("Could not open the table.");
            }

            return pTable;
        }

        /// <summary>
        /// As GetParamTable, also handing back the unpacked value of the parameter.
        /// </summary>
        public static ITable GetParamTableAndGPValue(IArray a_paramvalues, int a_idx, out IGPValue a_value)
        {
            IGPParameter gpParam = (IGPParameter)a_paramvalues.get_Element(a_idx);
            a_value = m_GPUtilities.UnpackGPValue(gpParam);

            IDataset pDataset = m_GPUtilities.OpenDataset(a_value);
            ITable pTable = (ITable)pDataset;
            if (pTable == null)
            {
                throw new Exception("Could not open the table.");
            }

            return pTable;
        }

        /// <summary>
        /// As GetParamFeatureClass, also handing back the unpacked value of the parameter.
        /// </summary>
        public static IFeatureClass GetParamFeatureClassAndGPValue(IArray a_paramvalues, int a_idx, out IGPValue a_value)
        {
            IGPParameter gpParam = (IGPParameter)a_paramvalues.get_Element(a_idx);
            a_value = m_GPUtilities.UnpackGPValue(gpParam);

            IFeatureClass pFC;
            IQueryFilter pFilter;
            m_GPUtilities.DecodeFeatureLayer(a_value, out pFC, out pFilter);
            if (pFC == null)
            {
                throw new Exception("Could not open dataset.");
            }

            return pFC;
        }

        /// <summary>
        /// Opens the TIN of a TIN layer parameter and hands back the unpacked value.
        /// </summary>
        public static ITin GetParamTinAndGPValue(IArray a_paramvalues, int a_idx, out IGPValue a_value)
        {
            IGPParameter gpParam = (IGPParameter)a_paramvalues.get_Element(a_idx);
            a_value = m_GPUtilities.UnpackGPValue(gpParam);

            ITin pTin = m_GPUtilities.OpenDataset(a_value) as ITin;
            if (pTin == null)
            {
                throw new Exception("Could not open the TIN.");
            }

            return pTin;
        }

        /// <summary>
        /// Convert.ToInt32 of the parameter's text; text that is no integer throws FormatException.
        /// </summary>
        public static int GetParamInt(IArray a_paramvalues, int a_idx)
        {
            return Convert.ToInt32(GetParamString(a_paramvalues, a_idx));
        }

        /// <summary>
        /// Convert.ToDouble of the parameter's text; text that is no number throws FormatException.
        /// </summary>
        public static double GetParamDouble(IArray a_paramvalues, int a_idx)
        {
            return Convert.ToDouble(GetParamString(a_paramvalues, a_idx));
        }

        /// <summary>
        /// True when both spatial references are missing, or both are given and equal.
        /// </summary>
        public static bool CompareSpatialRefs(ISpatialReference a_first, ISpatialReference a_second)
        {
            if (a_first == null || a_second == null)
            {
                return a_first == a_second;
            }
            return a_first == a_second || a_first.Name == a_second.Name;
        }

        /// <summary>
        /// Whether the 3D Analyst extension is checked out for this session.
        /// </summary>
        public static bool Is3DAnalystCheckedOut()
        {
            IAoInitialize pAoInit = new AoInitializeClass();
            return pAoInit.IsExtensionCheckedOut(esriLicenseExtensionCode.esriLicenseExtensionCode3DAnalyst);
        }

        /// <summary>
        /// The field name is read straight from the parameter's value, while the table value is
        /// unpacked. a_tableIdx must point to the parameter that holds the fields. Throws if the
        /// field is not found.
        /// </summary>
        public static IField GetParamField(IArray a_paramvalues, int a_idx, int a_tableIdx)
        {
            IGPParameter theParam = (IGPParameter)a_paramvalues.get_Element(a_idx);
            string strField = theParam.Value.GetAsText();

            IGPParameter gpOutputParam = (IGPParameter)a_paramvalues.get_Element(a_tableIdx);
            IGPValue theVal = m_GPUtilities.UnpackGPValue(gpOutputParam);
            IField field = m_GPUtilities.FindField(theVal, strField);
            if (field == null)
            {
                throw new Exception("Could not open input field.");
            }

            return field;
        }

        /// <summary>
        /// Feature classes inside a feature dataset get the path "workspace\feature dataset\name";
        /// standalone ones get "workspace\name". For example "C:\gw.gdb\Hydro\Wells" against
        /// "C:\gw.gdb\Wells".
        /// </summary>
        public static string GetPathFromFeatures(IFeatureClass pFC)
        {
            string strPath = "";
            IDataset pInDS = pFC as IDataset;
            IFeatureClassName pInFCName = pInDS.FullName as IFeatureClassName;
            IFeatureDatasetName pInFDName = pInFCName.FeatureDatasetName as IFeatureDatasetName;
            if (pInFDName != null)
            {
                strPath = pInFCName.FeatureDatasetName.WorkspaceName.PathName + "\\" + pInFCName.FeatureDatasetName.Name;
            }
            else
            {
                strPath = pInDS.Workspace.PathName;
            }
            // An empty workspace path, as with some in-memory workspaces, returns "" rather than a
            // bare name.
            if (strPath.Length > 0)
            {
                strPath = strPath + "\\" + pInDS.Name;
            }

            return strPath;
        }

        public static string GetUniqueFeaturesName(ESRI.ArcGIS.Geoprocessor.Geoprocessor  a_gp, string a_szFeatures)
        {
            return GetUniqueFeaturesName(a_gp, a_szFeatures, "");
        }

        /// <summary>
        /// Appends "_" plus the table name when one is given, then counts upward until the name
        /// does not exist. Example: when "Wells_Heads" exists, this tries "Wells_Heads1", then
        /// "Wells_Heads2", and so on.
        /// </summary>
        public static string GetUniqueFeaturesName(ESRI.ArcGIS.Geoprocessor.Geoprocessor a_gp, string a_szFeatures, string a_szTable)
        {
            object obj = null;

            // generate the name
            //
            string szOutFeatures = a_szFeatures;
            if ("" != a_szTable)
            {
                szOutFeatures = szOutFeatures + "_" + a_szTable;
            }

            // test the name, if exist, add number
            //
            string szFinalOut = szOutFeatures;
            int i = 1;
            while (a_gp.Exists(szFinalOut, ref obj))
            {
                // The number goes straight onto the base name with no separator.
                szFinalOut = szOutFeatures + Convert.ToString(i);
                i = i + 1;
            }
            return szFinalOut;
        }

        /// <summary>
        /// Assumes AddField appends the new field at the end, so the last index is taken as the new
        /// field's index.
        /// </summary>
        public static int AddField(ITable a_table, string a_Name_2, esriFieldType a_type)
        {
            IFieldEdit pOutFieldEdit = new FieldClass();

            pOutFieldEdit.Name_2 = a_Name_2;
            pOutFieldEdit.Type_2 = a_type;

            // add the field
            //
            a_table.AddField(pOutFieldEdit);

            // return index of recently added field
            //
            return a_table.Fields.FieldCount - 1;
        }

        /// <summary>
        /// Returns 0 for an index out of range as well as for a missing field, so 0 does not always
        /// mean a real length.
        /// </summary>
        public static int GetFieldLength(ITable a_table, int a_index)
        {
            
            // ensure index is valid
            //
            if (a_index >= a_table.Fields.FieldCount || a_index < 0)
            {
                return 0;
            }

            IField theField = a_table.Fields.get_Field(a_index);
            if (null != theField)
            {
                return theField.Length;
            }

            return 0;
        }

        /// <summary>
        /// An empty where clause matches every row, so this deletes all records in the table.
        /// </summary>
        public static void ClearTable(ITable a_tbl)
        {
            IQueryFilter theQF = new QueryFilterClass();
            theQF.WhereClause = ""; // all records!
            a_tbl.DeleteSearchedRows(theQF);
        }

        public static void LoopThroughFieldNames(ITable a_table)
        {
            // loop through input table
            //
            for (int i = 0; i < a_table.Fields.FieldCount; ++i)
            {
                // get field by index
                //
                IField pFld = a_table.Fields.get_Field(i);

                // read the field name
                //
                string strFldName = pFld.Name;
            }
        }

        /// <summary>
        /// Reads the given field from the first row the cursor returns. Search has no sort order,
        /// so on a table with many rows which row comes first is not guaranteed. The value stays
        /// NODATA when the table is null, empty or lacks the field, or when the value is DBNull.
        /// </summary>
        public static void QuerySingleField(ITable a_table, string a_field, ref int a_value)
        {
            // initialize
            //
            a_value = ArcHydroGW.DataClasses.Constants.NODATA;

            if (null == a_table)
            {
                return;
            }

            // look for first suitable record
            //
            ICursor pCursor = a_table.Search(null, true);
            // A recycling cursor is used because only one row is read.
            IRow theRow = pCursor.NextRow();

            // data there?
            //
            if (null != theRow)
            {
                // try to find the field, break if error / not found
                //
                int idx = a_table.Fields.FindField(a_field);
                if (idx == -1) // could not find field
                {
                    return;
                }

                // query value
                //
                object valObject = theRow.get_Value(idx);

                // could there be a null value type?
                //
                if (!(valObject is System.DBNull)) // arccatalog appear to be an object
                {
                    a_value = Convert.ToInt32(valObject);
                }
            }
        }

        /// <summary>
        /// String version of the single-value read. The value stays "" when the table is null,
        /// empty or lacks the field, or when the value is DBNull.
        /// </summary>
        public static void QuerySingleField(ITable a_table, string a_field, ref string a_value)
        {
            // initialize
            //
            a_value = "";

            if (null == a_table)
            {
                return;
            }

            // look for first suitable record
            //
            ICursor pCursor = a_table.Search(null, true);
            IRow theRow = pCursor.NextRow();

            // data there?
            //
            if (null != theRow)
            {
                int idx = a_table.Fields.FindField(a_field);
                if (idx == -1) // could not find field
                {
                    return;
                }

                // query value
                //
                object valObject = theRow.get_Value(idx);

                // could there be a null value type?
                //
                if (!(valObject is System.DBNull)) // arccatalog appear to be an object
                {
                    a_value = Convert.ToString(valObject);
                }
            }
        }

        /// <summary>
        /// Double version of the single-value read. The value stays NODATA when the table is null,
        /// empty or lacks the field, or when the value is DBNull.
        /// </summary>
        public static void QuerySingleField(ITable a_table, string a_field, ref double a_value)
        {
            // initialize
            //
            a_value = ArcHydroGW.DataClasses.Constants.NODATA;

            if (null == a_table)
            {
                return;
            }

            // look for first suitable record
            //
            ICursor pCursor = a_table.Search(null, true);
            IRow theRow = pCursor.NextRow();

            // data there?
            //
            if (null != theRow)
            {
                int idx = a_table.Fields.FindField(a_field);
                if (idx == -1) // could not find field
                {
                    return;
                }

                // query value
                //
                object valObject = theRow.get_Value(idx);

                // could there be a null value type?
                //
                if (!(valObject is System.DBNull)) // arccatalog appear to be an object
                {
                    a_value = Convert.ToDouble(valObject);
                }
            }
        }

        /// <summary>
        /// As QuerySingleField with a field name, for a field given by its index. The value stays
        /// NODATA when the table is null or empty, when the index is -1, or when the value is DBNull.
        /// </summary>
        public static void QuerySingleField(ITable a_table, int a_fieldIdx, ref int a_value)
        {
            a_value = ArcHydroGW.DataClasses.Constants.NODATA;
            object valObject = QuerySingleValue(a_table, a_fieldIdx);
            if (valObject != null)
            {
                a_value = Convert.ToInt32(valObject);
            }
        }

        /// <summary>
        /// String version of the single-value read by field index. The value stays "" when the table
        /// is null or empty, when the index is -1, or when the value is DBNull.
        /// </summary>
        public static void QuerySingleField(ITable a_table, int a_fieldIdx, ref string a_value)
        {
            a_value = "";
            object valObject = QuerySingleValue(a_table, a_fieldIdx);
            if (valObject != null)
            {
                a_value = Convert.ToString(valObject);
            }
        }

        /// <summary>
        /// Double version of the single-value read by field index. The value stays NODATA when the
        /// table is null or empty, when the index is -1, or when the value is DBNull.
        /// </summary>
        public static void QuerySingleField(ITable a_table, int a_fieldIdx, ref double a_value)
        {
            a_value = ArcHydroGW.DataClasses.Constants.NODATA;
            object valObject = QuerySingleValue(a_table, a_fieldIdx);
            if (valObject != null)
            {
                a_value = Convert.ToDouble(valObject);
            }
        }

        /// <summary>
        /// The value at the field index in the first row the cursor returns; null when there is no
        /// table, no row or no such field, or when the value is DBNull.
        /// </summary>
        private static object QuerySingleValue(ITable a_table, int a_fieldIdx)
        {
            if (null == a_table || a_fieldIdx < 0)
            {
                return null;
            }
            ICursor pCursor = a_table.Search(null, true);
            IRow theRow = pCursor.NextRow();
            if (null == theRow)
            {
                return null;
            }
            object valObject = theRow.get_Value(a_fieldIdx);
            return (valObject is System.DBNull) ? null : valObject;
        }

        /// <summary>
        /// Fills a_array with a_arrayField from the rows that match the where clause, ordered by
        /// a_sortField. An empty where clause means all rows. A DBNull value leaves 0 at its
        /// position, so the index still lines up with the sorted row order.
        /// </summary>
        public static void QueryArray1D(ITable a_table, string a_sortField, string a_whereClause, string a_arrayField, ref int[] a_array)
        {
            // construct sorting parameters
            //
            ITableSort pTabSort = new TableSortClass();
            pTabSort.Fields = a_sortField;

            // construct filter if necessary
            //
            IQueryFilter qf = null;
            if (a_whereClause != "")
            {
                qf = new QueryFilterClass();
                qf.WhereClause = a_whereClause;
                pTabSort.QueryFilter = qf;
            }
            pTabSort.Table = a_table;

            // perform sorting
            //
            pTabSort.Sort(null);

            // retrieve sorted cursor
            //
            int idx = a_table.FindField(a_arrayField);
            ICursor pCursor = pTabSort.Rows;

            // assign values to array
            //
            IRow theRow = pCursor.NextRow();
            int i = 0;
            // The array is sized from RowCount with the same filter as the sort, so there is
            // exactly one slot for each sorted row.
            a_array = new int[a_table.RowCount(qf)];
            while (null != theRow)
            {
                // pick up value
                object tmpValObject = theRow.get_Value(idx);

                // could value be NULL
                //
                if (!(tmpValObject is System.DBNull))
                {
                    a_array[i] = Convert.ToInt32(tmpValObject);
                }

                ++i;

                // recuperate next row
                //
                theRow = pCursor.NextRow();
            }
        }

        /// <summary>
        /// Double version of QueryArray1D. A DBNull value leaves 0.0 at its position.
        /// </summary>
        public static void QueryArray1D(ITable a_table, string a_sortField, string a_whereClause, string a_arrayField, ref double[] a_array)
        {
            // construct sorting parameters
            //
            ITableSort pTabSort = new TableSortClass();
            pTabSort.Fields = a_sortField;

            // construct filter if necessary
            //
            IQueryFilter qf = null;
            if (a_whereClause != "")
            {
                qf = new QueryFilterClass();
                qf.WhereClause = a_whereClause;
                pTabSort.QueryFilter = qf;
            }
            pTabSort.Table = a_table;

            // perform sorting
            //
            pTabSort.Sort(null);

            // retrieve sorted cursor
            //
            int idx = a_table.FindField(a_arrayField);
            ICursor pCursor = pTabSort.Rows;

            // assign values to array
            //
            IRow theRow = pCursor.NextRow();
            int i = 0;
            // Sized with the same filter the sort uses, so each sorted row maps to one slot.
            a_array = new double[a_table.RowCount(qf)];
            while (null != theRow)
            {
                // pick up value
                object tmpValObject = theRow.get_Value(idx);

                // could value be NULL
                //
                if (!(tmpValObject is System.DBNull))
                {
                    a_array[i] = Convert.ToDouble(tmpValObject);
                }

                ++i;

                // recuperate next row
                //
                theRow = pCursor.NextRow();
            }
        }

        /// <summary>
        /// Class ID of the control used to show multi-value field lists.
        /// </summary>
        public static UID GetMdFieldListControlUID()
        {
            UID theUID = new UIDClass();
            theUID.Value = "{C15EC6FA-35EF-4204-90FB-01E7B4DD6862}";

            return theUID;
        }

        /// <summary>
        /// Class ID of the control used to show multi-value string lists.
        /// </summary>
        public static UID GetMdListControlUID()
        {
            UID theUID = new UIDClass();
            theUID.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}";

            return theUID;
        }

        /// <summary>
        /// Sets the output dataset's spatial reference and extent. The output coordinate system and
        /// extent environments take priority; if either is empty, the input dataset's value is
        /// used. An empty output returns true without changes. Returns false if any cast or lookup
        /// throws.
        /// </summary>
        public static bool ValidateOutputProps(IGPEnvironmentManager pEnvMgr, IGPValue in_GPValue, IGPValue out_GPValue)
        {
            bool bRet = true;

            try
            {
                if (out_GPValue.IsEmpty())
                {
                    return bRet;
                }

                IDEGeoDataset pInDataset = (IDEGeoDataset)in_GPValue;
                IDEGeoDataset pOutDataset = (IDEGeoDataset)out_GPValue;

                ISpatialReference outSR;
                IEnvelope outEnv;
                IGPEnvironment pGPEnvironment;

                pGPEnvironment = pEnvMgr.FindEnvironment("outputCoordinateSystem");
                if (pGPEnvironment.Value.IsEmpty())
                {
                    outSR = pInDataset.SpatialReference;
                }
                else
                {
                    IGPCoordinateSystem pGPCS = (IGPCoordinateSystem)pGPEnvironment.Value;
                    outSR = pGPCS.SpatialReference;
                }
                // The spatial reference is set before the extent, so the extent goes onto a
                // dataset that already has its coordinate system.
                pOutDataset.SpatialReference = outSR;

                pGPEnvironment = pEnvMgr.FindEnvironment("extent");
                if (pGPEnvironment.Value.IsEmpty())
                {
                    outEnv = pInDataset.Extent;
                }
                else
                {
                    IGPExtent pGPExt = (IGPExtent)pGPEnvironment.Value;
                    esriGPExtentEnum ext;
                    outEnv = pGPExt.GetExtent(out ext);
                }
                pOutDataset.Extent = outEnv;

                bRet = true;
            }
            catch (Exception)
            {
                bRet = false;
            }

            return bRet;
        }

        // This function returns TRUE if the workspace is a file geodatabase, and FALSE otherwise
        // or if the workspace factory class ID could not be compared.
        //
        public static bool ComesFromFileGDB(IWorkspace a_WS)
        {
            bool FileGDB = false;

            try
            {
                // identify Esri file geodatabase workspace factory class
                //
                ESRI.ArcGIS.esriSystem.UID pGPFACLSID = new ESRI.ArcGIS.esriSystem.UIDClass();
                // Class ID of the file geodatabase workspace factory. The check compares class IDs
                // as strings, so the text format must match what GetClassID returns.
                pGPFACLSID.Value = "{71FE75F0-EA0C-4406-873E-B7D53748AE7E}";

                // get class ID of specified workspace
                //
                ESRI.ArcGIS.esriSystem.UID pWSCLSID = a_WS.WorkspaceFactory.GetClassID();

                // compare against known file geodatabase class ID
                //
                string szGPFACLSID = pGPFACLSID.Value.ToString();
                string szWSCLSID = pWSCLSID.Value.ToString();
                if (szGPFACLSID == szWSCLSID)
                {
                    FileGDB = true;
                }
            }
            catch (Exception)
            {
                // A null workspace or a failed lookup counts as "not a file geodatabase".
                FileGDB = false;
            }

            return FileGDB;
        }

        // Add the standard Esri surface hydrology toolbox to the Geoprocessor.
        //
        public static bool AddSurfaceWaterToolbox(ESRI.ArcGIS.Geoprocessor.Geoprocessor gp)
        {
            // Sanity check
            //
            try
            {
                if (null == gp)
                {
                    return false;
                }

                // Attempt to add toolbox directly out of the ESRI installation directory since that 
                // will be the main install location if Surface Water was installed via the Esri Data and
                // Maps CD and kit subsequently added Arc Hydro.
                //
                string szESRIInstallPath = GWConfig.GWConfig.GetESRIInstallDir();
                // The install directory is expected to end with a backslash, because nothing is
                // inserted before "ArcToolbox".
                string szToolboxDir = szESRIInstallPath + @"ArcToolbox\Toolboxes\";
                string szTBName = szToolboxDir + "Arc Hydro Tools.tbx";
                if (true == System.IO.File.Exists(szTBName))
                {
                    gp.AddToolbox(szTBName);
                    return true;
                }

                // If we did not find the toolbox above, check to see if it was a stand-alone Surface
                // Water toolbox installation, e.g. the Surface Water tools were installed independently
                // of Esri complete.  If the toolbox is not found with this path (logically it should)
                // then we should return false.
                //
                szESRIInstallPath = GWConfig.GWConfig.SurfaceWaterInstallPath();
                // Unlike the first path, this one adds its own leading backslash, so
                // SurfaceWaterInstallPath is expected to have no trailing separator.
                szToolboxDir = szESRIInstallPath + @"\Bin\";
                szTBName = szToolboxDir + "Arc Hydro Tools.tbx";
                if (true == System.IO.File.Exists(szTBName))
                {
                    gp.AddToolbox(szTBName);
                    return true;
                }

                // Surface Water toolbox loading failed - return false
                //
                return false;
            }
            catch (Exception)
            {
                // Any failure, including a config lookup or AddToolbox error, is reported as
                // false.
                return false;
            }
        }
        #endregion
    }
}
