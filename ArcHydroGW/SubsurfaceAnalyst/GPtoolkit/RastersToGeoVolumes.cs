/*
 * Defines an ArcGIS geoprocessing tool exposed to COM through IGPFunction. ParameterInfo declares
 * six parameters: a TIN layer, a raster catalog layer, a multipatch feature layer, a polygon
 * feature layer, a non-negative face size and a multipatch output layer. Validate builds that list
 * once, caches it in m_Parameters and hands checking to the geoprocessing utilities. Execute
 * validates again against the cached list, so it relies on Validate having run first, then turns
 * per-parameter validation errors into tool errors and reads the five inputs by position through
 * GPUtils helpers. Whether the tool is licensed depends on a 3D Analyst checkout.
 */
using System;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesRaster;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;
using ArcHydroGW.Utilities;
using ESRI.ArcGIS.CartoUI;

namespace ArcHydroGW.SubsurfaceAnalyst.GPtoolkit
{
    /// <summary>
    /// The Guid and ProgId let COM create this class by name, and ClassInterfaceType.None exposes
    /// only the interfaces it implements, here IGPFunction.
    /// </summary>
    [Guid("3bae9dea-3f3b-4e21-86ce-78508a044c15")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("ArcHydroGW.SubsurfaceAnalyst.GPtoolkit.RastersToGeoVolumes")]
    public class RastersToGeoVolumes : ESRI.ArcGIS.Geoprocessing.IGPFunction
    {
        /// <summary>
        /// Null until the first Validate call fills it from ParameterInfo; both Validate and
        /// Execute pass it to InternalValidate as the parameter definitions.
        /// </summary>
        private ESRI.ArcGIS.esriSystem.IArray m_Parameters;
        private ESRI.ArcGIS.Geoprocessing.IGPUtilities m_GPUtilities;
        private ESRI.ArcGIS.Geoprocessor.Geoprocessor m_gp;

        /// <summary>
        /// Returned unchanged by MetadataFile.
        /// </summary>
        private string m_metadatafile = "RastersToGeoVolumes.xml";
        /// <summary>
        /// Returned by HelpContext together with the empty help file path below.
        /// </summary>
        private int m_HelpContextID = 0;
        private string m_szHelpFile = "";

        public RastersToGeoVolumes()
        {
            // Created once per tool instance and reused by every Validate and Execute call.
            m_GPUtilities = new ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass();
            m_gp = new ESRI.ArcGIS.Geoprocessor.Geoprocessor();
        }

        public ESRI.ArcGIS.esriSystem.UID DialogCLSID
        {
            // No custom dialog class is supplied, so the host builds its dialog from
            // ParameterInfo.
            get { return null; }
        }

        public string DisplayName
        {
            get { return "Rasters to GeoVolumes"; }
        }

        public void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackcancel, 
            ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message)
        {
            try
            {
                // Validation runs without updating values; the returned messages hold one entry
                // per parameter in ParameterInfo order, which is what the GetMessage indexes below
                // rely on.
                IGPMessages m_pMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);

                bool error = false;

                // Only error severity sets the flag; warnings let execution continue.
                if (m_pMessages.MaxSeverity == esriGPMessageSeverity.esriGPMessageSeverityError)
                    error = true;

                if (error)
                {
                    m_pMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
                }

                // Reset so that only the per-parameter checks below decide whether Execute stops.
                error = false;

                // check if in_tin is defined
                IGPMessage pGPMessage = m_pMessages.GetMessage(0);
                // Message 0 belongs to in_tin. Every tool error here is added with code 2.
                if (pGPMessage.IsError())
                {
                    message.AddError(2, "in_tin not defined properly");
                    error = true;
                }

                // check if in_tin is defined
                pGPMessage = m_pMessages.GetMessage(0);
                if (pGPMessage.IsError())
                {
                    message.AddError(2, "in_tin not defined properly");
                    error = true;
                }
                // check if in_catalog is defined
                pGPMessage = m_pMessages.GetMessage(1);
                // Message 1 belongs to in_catalog, the second entry in ParameterInfo.
                if (pGPMessage.IsError())
                {
                    message.AddError(2, "in_catalog not defined properly");
                    error = true;
                }
                // check if in_geovolume is defined
                pGPMessage = m_pMessages.GetMessage(2);
                if (pGPMessage.IsError())
                {
                    message.AddError(2, "in_geovolume not defined properly");
                    error = true;
                }
                // check if in_boundary is defined
                pGPMessage = m_pMessages.GetMessage(3);
                if (pGPMessage.IsError())
                {
                    message.AddError(2, "in_boundary not defined properly");
                    error = true;
                }
                // check if facesize is defined
                pGPMessage = m_pMessages.GetMessage(4);
                // Message 4 is the face size; the output parameter at index 5 is not checked here.
                if (pGPMessage.IsError())
                {
                    message.AddError(2, "facesize not defined properly");
                    error = true;
                }


                // Every check runs before this return, so all badly defined inputs are reported
                // together instead of only the first.
                if (error) return;

                // cast all the parameters
                IGPValue pIGPValue;

                // input TIN with projection nodes
                GPUtils.GetParamTinAndGPValue(paramvalues, 0, out pIGPValue);

                // input raster catalog with raster layers of geology
                GPUtils.GetParamTableAndGPValue(paramvalues, 1, out pIGPValue);

                // input layer of volume to be added to
                GPUtils.GetParamFeatureClassAndGPValue(paramvalues, 2, out pIGPValue);

                // input boundary polygon
                GPUtils.GetParamFeatureClassAndGPValue(paramvalues, 3, out pIGPValue);

                // the facesize
                double dfacesize = GPUtils.GetParamDouble(paramvalues, 4);

            }
            catch (Exception ex)
            {
                // Any exception from validation or parameter reading is reported as a code 2 error
                // instead of reaching the host.
                message.AddError(2, ex.Message);
            }
        }

        public ESRI.ArcGIS.esriSystem.IName FullName
        {
            get
            {
                // The name is resolved through the tool's function factory; the string must match
                // Name, or the factory lookup refers to a different tool.
                ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory functionFactory = new GPFactory.AHFunctionFactory();
                return (ESRI.ArcGIS.esriSystem.IName)functionFactory.GetFunctionName("RastersToGeoVolumes");
            }
        }

        /// <summary>
        /// No custom renderer is supplied for any parameter.
        /// </summary>
        public object GetRenderer(ESRI.ArcGIS.Geoprocessing.IGPParameter pParam)
        {
            return null;
        }

        /// <summary>
        /// Always 0, from the field set at construction.
        /// </summary>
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
            // The tool counts as licensed only when GPUtils reports the 3D Analyst extension as
            // checked out.
            return GPUtils.Is3DAnalystCheckedOut();
        }

        public string MetadataFile
        {
            get { return m_metadatafile; }
        }

        public string Name
        {
            get
            {
                // Must stay equal to the string used in FullName.
                return "RastersToGeoVolumes";
            }
        }

        public ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            get
            {
                try
                {
                    // The order of the Add calls fixes the parameter indexes: position 0 is in_tin
                    // through position 5 out_geovolume. Execute reads both values and validation
                    // messages by these positions, so reordering breaks it.
                    ESRI.ArcGIS.esriSystem.IArray parameters = new ESRI.ArcGIS.esriSystem.ArrayClass();
                    // Each block below starts from a fresh parameter object, so no settings carry
                    // over from the previous parameter.
                    ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 pParam = new GPParameterClass();
                    
                    // input TIN with projection nodes
                    pParam.DataType = new ESRI.ArcGIS.Geoprocessing.GPTinLayerTypeClass();
                    // The initial value is an empty TIN layer of the declared data type.
                    pParam.Value = new ESRI.ArcGIS.Geoprocessing.GPTinLayerClass();
                    pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput;
                    pParam.DisplayName = "Input Projection TIN";
                    pParam.Name = "in_tin";
                    pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(pParam);

                    // input raster catalog with raster layers of geology
                    pParam = new GPParameterClass();
                    // The second parameter accepts only raster catalog layers.
                    pParam.DataType = new ESRI.ArcGIS.Geoprocessing.GPRasterCatalogLayerTypeClass();
                    pParam.Value = new ESRI.ArcGIS.Geoprocessing.GPRasterCatalogLayerClass();
                    pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput;
                    pParam.DisplayName = "Input Raster Catalog";
                    pParam.Name = "in_catalog"; 
                    pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired;
                    parameters.Add(pParam);

                    // input layer of volumes to be used
                    pParam = new GPParameterClass();
                    pParam.DataType = new ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass();
                    pParam.Value = new ESRI.ArcGIS.Geoprocessing.GPFeatureLayerClass();
                    // The domain limits in_geovolume to simple features with multipatch geometry.
                    IGPFeatureClassDomain pFCDomain = new GPFeatureClassDomainClass();
                    pFCDomain.AddFeatureType(ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple);
                    pFCDomain.AddType(esriGeometryType.esriGeometryMultiPatch);
                    pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput;
                    pParam.DisplayName = "Input GeoVolume Features";
                    pParam.Name = "in_geovolume";
                    pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired;
                    pParam.Domain = (IGPDomain)pFCDomain;
                    parameters.Add(pParam);

                    // input boundary polygon
                    pParam = new GPParameterClass();
                    pParam.DataType = new ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass();
                    pParam.Value = new ESRI.ArcGIS.Geoprocessing.GPFeatureLayerClass();
                    // A new domain object is needed because the previous one is already attached
                    // to in_geovolume.
                    pFCDomain = new GPFeatureClassDomainClass();
                    pFCDomain.AddFeatureType(ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple);
                    // The boundary accepts only simple polygon features.
                    pFCDomain.AddType(esriGeometryType.esriGeometryPolygon);
                    pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput;
                    pParam.DisplayName = "Input Boundary Polygon";
                    pParam.Name = "in_boundary";
                    pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired;
                    pParam.Domain = (IGPDomain)pFCDomain;
                    parameters.Add(pParam);

                    // facesize
                    pParam = new GPParameterClass();
                    pParam.DataType = new ESRI.ArcGIS.Geoprocessing.GPDoubleTypeClass();
                    pParam.Value = new ESRI.ArcGIS.Geoprocessing.GPDoubleClass();
                    // The lower limit 0.0 is inclusive, so a face size of 0 passes and -1 fails;
                    // no upper limit is set, and an empty value is rejected.
                    IGPNumericDomain pNumericDomain = new GPNumericDomainClass();
                    pNumericDomain.LowLimit = 0.0;
                    pNumericDomain.LowLimitInclusive = true;
                    pNumericDomain.AllowEmpty = false;
                    pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput;
                    pParam.DisplayName = "Face Size of Output GeoVolume";
                    pParam.Name = "facesize";
                    pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired;
                    pParam.Domain = (IGPDomain)pNumericDomain;
                    parameters.Add(pParam);

                    pParam = new GPParameterClass();
                    pParam.DataType = new ESRI.ArcGIS.Geoprocessing.GPFeatureLayerTypeClass();
                    pParam.Value = new ESRI.ArcGIS.Geoprocessing.GPFeatureLayerClass();
                    pFCDomain = new GPFeatureClassDomainClass();
                    pFCDomain.AddFeatureType(ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple);
                    pFCDomain.AddType(esriGeometryType.esriGeometryMultiPatch);
                    // Only this parameter is an output; it uses the same simple multipatch domain
                    // as in_geovolume.
                    pParam.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput;
                    pParam.DisplayName = "Output GeoVolume Features";
                    pParam.Name = "out_geovolume";
                    pParam.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired;
                    pParam.Domain = (IGPDomain)pFCDomain;
                    parameters.Add(pParam);

                    return parameters;
                }
                catch (Exception ex)
                {
                    // Any failure while building the list yields null; Validate would then cache
                    // null in m_Parameters.
                    return null;
                }
            }
        }

        public ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
        {
            try
            {
                // ParameterInfo builds new objects on every get, so caching keeps one parameter
                // list across calls and makes it available to Execute.
                if (m_Parameters == null) m_Parameters = ParameterInfo;

                //call the validate method
                IGPMessages gpMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);

                // These messages, one per parameter, are what the host shows next to each
                // parameter.
                return gpMessages;

            }
            catch (Exception ex)
            {
                // An exception during validation returns null instead of a message list.
                return null;
            }
        }
    }
}
