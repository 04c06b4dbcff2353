/*
 * Supplies shared constants and static helpers for the groundwater geoprocessing tools, on top of
 * the ApConfigGP base it extends through four constructors that only forward to that base. The
 * constants are fixed strings for tool names with their display names, table field names, layer
 * names and XML property placeholders. The static helpers read install locations and the desktop
 * version from the local-machine registry, set an output geodataset's spatial reference and
 * extent, build a derived table parameter, and rewrite two named environment values in a saved
 * geoprocessor settings XML file. GPEnvironmentSettingsChanged links the last of these: it saves
 * the geoprocessor's settings to a temporary file, has UpdateGPEnvironmentSettings edit that file
 * in place, and then loads it back.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.Geoprocessor;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geometry;
using ESRI.APWR.ArcHydroGPTools;
using Microsoft.Win32;
using System.Windows.Forms;
using System.Xml;
using System.IO;

namespace GWConfig
{
    /// <summary>
    /// The fixed Guid and ProgId give this class a stable COM identity across registrations, and
    /// ClassInterfaceType.None stops a class interface from being generated, so COM clients reach
    /// it only through the interfaces it implements.
    /// </summary>
    [Guid("8976cd32-6b16-4f7a-b2e9-ea26cce1cfae")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("GWConfig.GWConfig")]
    public class GWConfig : ApConfigGP
    {
        #region Class member variables

        // Config Constants
        public const string K_ENVNAME_AHGWDOCUMENT = "ahgwdocument";
        /// <summary>
        /// UpdateGPEnvironmentSettings compares these two values with the text of an environment's
        /// Name child. The document value selects the entry whose CatalogPath and Name are
        /// rewritten, and the project value selects the entry whose inner Value is rewritten.
        /// </summary>
        public const string K_ENVNAME_AHGWPROJECTNAME = "ahgwprojectname";

        /// <summary>
        /// GWXMlFile appends this directly to the registry install path and puts no separator
        /// between them.
        /// </summary>
        public const string K_AHGWCONFIGFILENAME = "GroundwaterTools.xml";

        #region "GP Constants"
        /// <summary>
        /// Constants below come in _NAME and _DISPLAYNAME pairs, one pair per tool. Because they
        /// are public const, any other assembly that references them compiles the values into
        /// itself and must be rebuilt after a change.
        /// </summary>
        public const string K_CAT_SUBSURFACE = "Subsurface Analyst";

        public const string K_GPCREATEMODFLOWNODE2D_NAME = "CreateModflowNode2D";
        public const string K_GPCREATEMODFLOWNODE2D_DISPLAYNAME = "Create MODFLOW Node2D";

        public const string K_GPCREATEMODFLOWCELL2D_NAME = "CreateMODFLOWCell2D";
        public const string K_GPCREATEMODFLOWCELL2D_DISPLAYNAME = "Create MODFLOW Cell2D";

        public const string K_GPCREATEMODFLOWNODE3D_NAME = "CreateMODFLOWNode3D";
        public const string K_GPCREATEMODFLOWNODE3D_DISPLAYNAME = "Create MODFLOW Node3D";

        public const string K_GPCREATEMODFLOWCELL3D_NAME = "CreateMODFLOWCell3D";
        public const string K_GPCREATEMODFLOWCELL3D_DISPLAYNAME = "Create MODFLOW Cell3D";

        public const string K_GPIMPORTGEOSECTIONFROMXML_NAME = "ImportGeoSectionFromXML";
        public const string K_GPIMPORTGEOSECTIONFROMXML_DISPLAYNAME = "Import GeoSection From XML";

        public const string K_GPMAKETIMESERIESSTATISTICS_NAME = "MakeTimeSeriesStatistics";
        public const string K_GPMAKETIMESERIESSTATISTICS_DISPLAYNAME = "Make Time Series Statistics";

        //BoundaryToDIS
        public const string K_GPBOUNDARYTODIS_NAME = "BoundaryToDIS";
        public const string K_GPBOUNDARYTODIS_DISPLAYNAME = "Boundary to DIS";


        //BoundaryToDISRefinePoints
        public const string K_GPBOUNDARYTODISREFINEPOINTS_NAME = "BoundaryToDISRefinePoints";
        public const string K_GPBOUNDARYTODISREFINEPOINTS_DISPLAYNAME = "Boundary to DIS Refine Points";

        // BuildBoundaryRectangle
        public const string K_GPBUILDBOUNDARYRECTANGLE_NAME = "BuildBoundaryRectangle";
        public const string K_GPBUILDBOUNDARYRECTANGLE_DISPLAYNAME = "Build Boundary Rectangle";

        // DISToBoundary
        public const string K_GPDISTOBOUNDARY_NAME = "DISToBoundary";
        public const string K_GPDISTOBOUNDARY_DISPLAYNAME = "DIS to Boundary";


        //AddOutputFile
        public const string K_GPADDOUTPUTFILE_NAME = "AddOutputFile";
        public const string K_GPADDOUTPUTFILE_DISPLAYNAME = "Add Output File";

        //CreateCellIndexTable
        public const string K_GPCREATECELLINDEX_NAME = "CreateCellIndexTable";
        public const string K_GPCREATECELLINDEX_DISPLAYNAME = "Create CellIndex Table";

        // Delete MODFLOW Tables
        public const string K_GPDELETEMODFLOWTABLES_NAME = "DeleteMODFLOWTables";
        public const string K_GPDELETEMODFLOWTABLES_DISPLAYNAME = "Delete MODFLOW Tables";

        // Import MODFLOW Model
        public const string K_GPIMPORTMODFLOWMODEL_NAME = "ImportMODFLOWModel";
        public const string K_GPIMPORTMODFLOWMODEL_DISPLAYNAME = "Import MODFLOW Model";

        // Make MODFLOW Feature Layer
        public const string K_GPMAKEMODFLOWFEATURELAYER_NAME = "MakeModflowFeatureLayer";
        public const string K_GPMAKEMODFLOWFEATURELAYER_DISPLAYNAME = "Make MODFLOW Feature Layer";

        // Import MODFLOW Output
        public const string K_GPIMPORTMODFLOWOUTPUT_NAME = "ImportMODFLOWOutput";
        public const string K_GPIMPORTMODFLOWOUTPUT_DISPLAYNAME = "Import MODFLOW Output";

        #endregion

        #region "Field Names"
        /// <summary>
        /// Column names: FN_HYDROIDGW and FN_BOTMELEVGW carry a suffix in the constant name, but
        /// their values are the plain HYDROID and BOTMELEV, the same strings any other code would
        /// use for those columns.
        /// </summary>
        public const string FN_FTYPE = "FTYPE";

        public const string FN_HYDROIDGW = "HYDROID";

        public const string FN_HYDROCODE = "HYDROCODE";
        public const string FN_STARTDATE = "StartDate";
        public const string FN_ENDDATE = "EndDate";

        public const string FN_LANDELEV = "LANDELEV";
        public const string FN_WELLDEPTH = "WELLDEPTH";
        public const string FN_AQUIFERID = "AQUIFERID";
        public const string FN_AQCODE = "AQCODE";
        public const string FN_HGUID = "HGUID";
        public const string FN_HGUCODE = "HGUCODE";
        public const string FN_WELLID = "WELLID";
        public const string FN_REFELEV = "REFELEV";
        public const string FN_FROMDEPTH = "FROMDEPTH";
        public const string FN_TODEPTH = "TODEPTH";
        public const string FN_TOPELEV = "TOPELEV";
        public const string FN_BOTMELEVGW = "BOTMELEV";
        public const string FN_BOTMELEVGWCBD = "BOTMELEVCBD";

        public const string FN_ELEVUNITS = "ELEVUNITS";
        public const string FN_ZDATATYPE = "ZDATATYPE";
        public const string FN_POINTELEV = "POINTELEV";
        public const string FN_DESCRIPTION = "DESCRIPTION";

        public const string FN_SECTIONID = "SECTIONID";
        public const string FN_SNAME = "SNAME";
        public const string FN_FROMWELL = "FROMWELL";
        public const string FN_TOWELL = "TOWELL";
        public const string FN_UNITS = "UNITS";

        public const string FN_MODELID = "MODELID";
        public const string FN_ORIGINX = "ORIGINX";
        public const string FN_ORIGINY = "ORIGINY";
        public const string FN_ANGLE = "ANGLE";

        public const string FN_CELL2DID = "CELL2DID";
        public const string FN_I = "I";
        public const string FN_J = "J";
        public const string FN_K = "K";

        public const string FN_CELLID = "CELLID";
        public const string FN_IJ = "IJ";
        public const string FN_IJK = "IJK";
        public const string FN_IJK1 = "IJK1";
        public const string FN_IJK2 = "IJK2";

        public const string FN_NLAY = "NLAY";
        public const string FN_NROW = "NROW";
        public const string FN_NCOL = "NCOL";
        public const string FN_ITMUNI = "ITMUNI";
        public const string FN_LENUNI = "LENUNI";
        public const string FN_REFTIME = "REFTIME";
        public const string FN_DIRECTION = "DIRECTION";
        public const string FN_NUM = "NUM";
        public const string FN_WIDTH = "WIDTH";
        public const string FN_HEIGHT = "HEIGHT";

        public const string FN_OUTPUTTIME = "OUTPUTTIME";
        public const string FN_FILETYPE = "FILETYPE";
        public const string FN_FORMAT = "FORMAT";
        public const string FN_COMPRESS = "COMPRESS";
        public const string FN_FILE = "FILE";
        public const string FN_PATH = "PATH";

        public const string FN_LAYER = "LAYER";
        public const string FN_LAYCBD = "LAYCBD";

        public const string FN_AMTOPELEV = "AM_TOPELEV";
        public const string FN_AMBOTMELEV = "AM_BOTMELEV";
        public const string FN_AMBOTMELEVCBD = "AM_BOTMELEVCBD";
        public const string FN_IBOUND = "IBOUND";
        public const string FN_AMIBOUND = "AM_IBOUND";
        public const string FN_AMSTRT = "AM_STRT";
        public const string FN_STRT = "STRT";

        public const string FN_MODFLOW_VERSION = "MODFLOW_Version";
        public const string FN_DATA_MODEL_VERSION = "DataModelVersion";


        public const string FN_NAME_FILE_PATH = "NAMEFILEPATH";
        public const string FN_NUNIT = "NUNIT";
        public const string FN_FNAME = "FNAME";
        public const string FN_USE = "USE";
        public const string FN_IHEDFM = "IHEFM";
        public const string FN_IDDNFM = "IDDNFM";
        public const string FN_IHEDUN = "IHEDUN";
        public const string FN_IDDNUN = "IDDNUN";
        public const string FN_IBDOPT = "IBDOPT";
        public const string FN_IAUXSV = "IAUXSV";
        public const string FN_IBCFCB = "IBCFCB";
        public const string FN_ILPFCB = "ILPFCB";
        public const string FN_IRIVCB = "IRIVCB";
        public const string FN_IWELCB = "IWELCB";
        public const string FN_IDRNCB = "IDRNCB";
        public const string FN_IGHBCB = "IGHBCB";
        public const string FN_IRCHCB = "IRCHCB";
        public const string FN_IEVTCB = "IEVTCB";

        public const string FN_TIMEID = "TIMEID";
        public const string FN_SPNUM = "SPNUM";
        public const string FN_TSNUM = "TSNUM";
        public const string FN_TOTALTIME = "TOTALTIME";
        public const string FN_PERIODTIME = "PERIODTIME";
        public const string FN_ABSOLUTETIME = "ABSOLUTETIME";
        public const string FN_HEAD = "HEAD";
        public const string FN_DRAWDOWN = "DRAWDOWN";
        public const string FN_FLOW = "FLOW";
        public const string FN_FLOWTYPE = "FLOWTYPE";
        #endregion

        #region "Layer Names"
        /// <summary>
        /// Most table and layer names are upper case, but CBFlags, MDFGlobals, Params and ParInstSP
        /// keep mixed case, so any exact-match lookup must use these values as written.
        /// </summary>
        public const string LN_RASTERSERIES = "RasterSeries";
        public const string LN_TSTABLE = "TSTABLE";

        public const string LN_WELL = "WELL";
        public const string LN_AQUIFER = "AQUIFER";
        public const string LN_BOREHOLELOG = "BOREHOLELOG";
        public const string LN_MATERIAL = "MATERIAL";
        public const string LN_BORELINE = "BORELINE";
        public const string LN_BOREPOINT = "BOREPOINT";
        public const string LN_HYDROGEOLOGICUNIT = "HYDROGEOLOGICUNIT";
        public const string LN_GEOVOLUME = "GEOVOLUME";

        public const string LN_GEOSECTION = "GEOSECTION";
        public const string LN_SECTIONLINE = "SECTIONLINE";
        public const string LN_GEORASTERS = "GEORASTERS";

        public const string LN_BOUNDARY = "BOUNDARY";
        public const string LN_CELL2D = "CELL2D";
        public const string LN_NODE2D = "NODE2D";
        public const string LN_CELL3D = "CELL3D";
        public const string LN_NODE3D = "NODE3D";
        public const string LN_CELLINDEX = "CELLINDEX";

        public const string LN_DISVARS = "DISVARS";
        public const string LN_DELRC = "DELRC";
        public const string LN_TOPELEV = "TOPELEV";
        public const string LN_BOTMELEV = "BOTMELEV";
        public const string LN_DISLAYERS = "DISLAYERS";
        public const string LN_STRESSPERIODS = "STRESSPERIODS";

        public const string LN_OCVARS = "OCVARS";
        public const string LN_OCTS = "OCTS";
        public const string LN_CBFLAGS = "CBFlags";

        public const string LN_MDFGLOBALS = "MDFGlobals";
        public const string LN_NAMEFILE = "NAMEFILE";

        public const string LN_BASVARS = "BASVARS";
        public const string LN_BASIC = "BASIC";
        public const string LN_BASICARRAYMULT = "BASICARRAYMULT";

        public const string LN_BCFVARS = "BCFVARS";
        public const string LN_BCFLAYERS = "BCFLAYERS";
        public const string LN_BCFPROPERTIES = "BCFPROPERTIES";

        public const string LN_LPFVARS = "LPFVARS";
        public const string LN_LPFLAYERS = "LPFLAYERS";
        public const string LN_LPFPROPERTIES = "LPFPROPERTIES";

        public const string LN_RCHVARS = "RCHVARS";
        public const string LN_RCHARRAYS = "RCHARRAYS";
        public const string LN_RCHARRAYMULT = "RCHARRAYMULT";

        public const string LN_EVTVARS = "EVTVARS";
        public const string LN_EVTARRAYS = "EVTARRAYS";
        public const string LN_EVTARRAYMULT = "EVTARRAYMULT";
        
        public const string LN_RIV = "RIV";
        public const string LN_CHD = "CHD";
        public const string LN_WEL = "WEL";
        public const string LN_DRN = "DRN";
        public const string LN_GHB = "GHB";
        public const string LN_HFB6 = "HFB6";

        public const string LN_PARAMS = "Params";
        public const string LN_HOBTIMES = "HOBTIMES";
        public const string LN_PARINSTSP = "ParInstSP";
        public const string LN_ZONENAMES = "ZONENAMES";
        public const string LN_PARINSTANCES = "PARINSTANCES";
        public const string LN_CLUSTERS = "CLUSTERS";
        public const string LN_MULTIPLIERS = "MULTIPLIERS";
        public const string LN_MULTNAMES = "MULTNAMES";

        public const string LN_OBSVARS = "OBSVARS";
        public const string LN_HOB = "HOB";
        public const string LN_HOBLAYERS = "HOBLAYERS";
        public const string LN_FLOB = "FLOB";

        public const string LN_SEN = "SEN";
        public const string LN_PES = "PES";

        public const string LN_SIP = "SIP";
        public const string LN_PCG = "PCG";
        public const string LN_GMG = "GMG";
        public const string LN_DE4 = "DE4";
        public const string LN_LMG = "LMG";
        public const string LN_SOR = "SOR";

        public const string LN_OUTPUTFILES = "OUTPUTFILES";
        public const string LN_OUTPUTTIME = "OUTPUTTIME";
        public const string LN_OUTPUTFLOW = "OUTPUTFLOW";
        public const string LN_OUTPUTHEAD = "OUTPUTHEAD";
        public const string LN_OUTPUTDRAWDOWN = "OUTPUTDRAWDOWN";

        #endregion

        #region "Property Names"
        // Property value placeholders
        public const string P_SL_XML_HYDROID = "SL_HYDROID";
        /// <summary>
        /// Each value repeats a field name behind an SL_ or GS_ prefix; for example, SL_HYDROID
        /// repeats HYDROID, the value of FN_HYDROIDGW.
        /// </summary>
        public const string P_SL_XML_HYDROCODE = "SL_HYDROCODE";
        public const string P_SL_XML_SNAME = "SL_SNAME";

        public const string P_GS_XML_HYDROID = "GS_HYDROID";
        public const string P_GS_XML_HYDROCODE = "GS_HYDROCODE";
        public const string P_GS_XML_SECTIONID = "GS_SECTIONID";
        public const string P_GS_XML_SNAME = "GS_SNAME";
        public const string P_GS_XML_HGUID = "GS_HGUID";
        public const string P_GS_XML_HGUCODE = "GS_HGUCODE";
        #endregion

        #endregion

        #region Constructors
        /// <summary>
        /// Every constructor only forwards to the ApConfigGP base and adds no state of its own.
        /// </summary>
        public GWConfig(IApplication pApp)
            : base(pApp)
        {
        }

        /// <summary>
        /// Passes true and "Ap" as the base's third and fourth arguments, which is the same as
        /// calling the four-argument form with bCreateLog true and LogFileHd "Ap".
        /// </summary>
        public GWConfig(IApplication pApp, string K_CONFIGFILENAME)
            : base(pApp, K_CONFIGFILENAME, true, "Ap")
        {
        }

        /// <summary>
        /// Same as the two-argument form except that the caller chooses bCreateLog; the fourth base
        /// argument stays "Ap".
        /// </summary>
        public GWConfig(IApplication pApp, string K_CONFIGFILENAME, bool bCreateLog)
            : base(pApp, K_CONFIGFILENAME, bCreateLog, "Ap")
        {
        }

        /// <summary>
        /// Passes every argument to the base unchanged.
        /// </summary>
        public GWConfig(IApplication pApp, string K_CONFIGFILENAME, bool bCreateLog, string LogFileHd)
            : base(pApp, K_CONFIGFILENAME, bCreateLog, LogFileHd)
        {
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Sets the output geodataset's spatial reference and extent. Each one comes from the
        /// geoprocessing environment when that setting has a value, and otherwise is copied from
        /// the input geodataset. Returns true on success or when the output value is empty, and
        /// false if anything throws.
        /// </summary>
        public static bool ValidateOutputProps(ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager pEnvMgr,
               ESRI.ArcGIS.Geodatabase.IGPValue in_GPValue,
               ESRI.ArcGIS.Geodatabase.IGPValue out_GPValue)
        {
            bool bRetVal = true;

            try
            {
                // An empty output has nothing to describe, so it is accepted at once and the
                // environment is never read.
                if (out_GPValue.IsEmpty() == true)
                    return bRetVal;

                // Both values must support IDEGeoDataset; a value of any other kind makes the cast
                // throw, and the catch turns that into a false result.
                ESRI.ArcGIS.Geodatabase.IDEGeoDataset pInDEDataset = (ESRI.ArcGIS.Geodatabase.IDEGeoDataset)in_GPValue;
                ESRI.ArcGIS.Geodatabase.IDEGeoDataset pOutDEDataset = (ESRI.ArcGIS.Geodatabase.IDEGeoDataset)out_GPValue;

                // Coordinate System
                ESRI.ArcGIS.Geoprocessing.IGPEnvironment pEnv = pEnvMgr.FindEnvironment("outputCoordinateSystem");
                ESRI.ArcGIS.Geometry.ISpatialReference pSpatialRef;
                // An unset outputCoordinateSystem environment leaves the output in the input's
                // spatial reference; a set one takes precedence over it.
                if (pEnv.Value.IsEmpty())
                {
                    pSpatialRef = pInDEDataset.SpatialReference;
                }
                else
                {
                    ESRI.ArcGIS.Geoprocessing.IGPCoordinateSystem pGPCoordSys = (ESRI.ArcGIS.Geoprocessing.IGPCoordinateSystem)pEnv.Value;
                    pSpatialRef = pGPCoordSys.SpatialReference;
                }
                // The extent below follows the same pattern, and the two choices are independent,
                // so a set extent environment does not imply a changed spatial reference or the
                // reverse.
                pOutDEDataset.SpatialReference = pSpatialRef;

                // Extent
                pEnv = pEnvMgr.FindEnvironment("extent");
                ESRI.ArcGIS.Geometry.IEnvelope pEnvelope;
                if (pEnv.Value.IsEmpty())
                {
                    pEnvelope = pInDEDataset.Extent;
                }
                else
                {
                    ESRI.ArcGIS.Geoprocessing.IGPExtent pExtent = (ESRI.ArcGIS.Geoprocessing.IGPExtent)pEnv.Value;
                    ESRI.ArcGIS.Geoprocessing.esriGPExtentEnum region;
                    // GetExtent also reports through region which kind of extent setting was used,
                    // but only the envelope is kept.
                    pEnvelope = pExtent.GetExtent(out region);
                }
                pOutDEDataset.Extent = pEnvelope;

                // Reached only after both assignments succeed; bRetVal is already true at this
                // point, so this line only restates the success result.
                bRetVal = true;
            }
            catch (Exception e)
            {
                // Any exception ends here as false and is neither rethrown nor logged, so callers
                // see only the boolean.
                bRetVal = false;
            }

            return bRetVal;
        }

        #region "Utility Commands"
        /// <summary>
        /// Builds a new output parameter whose data type is table view, with an empty table-view
        /// value, named and labelled from the arguments. Returns null if any ArcObjects call
        /// throws, so callers must check the result before adding it to a parameter list.
        /// </summary>
        public static ESRI.ArcGIS.Geoprocessing.IGPParameterEdit GetGPParameterDerivedTableClass(string paramName, string displayName)
        {
            try
            {
                ESRI.ArcGIS.Geoprocessing.IGPParameterEdit xTableDerived = new ESRI.ArcGIS.Geoprocessing.GPParameterClass();
                xTableDerived.DataType = new ESRI.ArcGIS.Geoprocessing.GPTableViewTypeClass();
                xTableDerived.Value = new ESRI.ArcGIS.Geoprocessing.GPTableViewClass();
                xTableDerived.Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput;
                xTableDerived.DisplayName = displayName;
                xTableDerived.Name = paramName;
                // Marking the parameter derived means the tool itself supplies its value at run
                // time instead of the user entering it.
                xTableDerived.ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeDerived;
                return xTableDerived;
            }
            catch (Exception e)
            {
                return null;
            }
        }
        #endregion

        // Get Groundwater Install Path
        public static string GWInstallPath()
        {
            // Opens the key read-only, since it only reads; a missing key or value throws rather
            // than returning null.
            string path = (string)Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Quavatro\ArcHydroGW", false).GetValue("Install_Path");
            return path;
        }

        // Get SurfaceWater Install Path
        public static string SurfaceWaterInstallPath()
        {
            // Reads the same Install_Path value name as GWInstallPath, but under a different key.
            // A missing key makes OpenSubKey return null and the chained GetValue throw; a key
            // that exists without the value yields null.
            string path = (string)Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ESRI\Applications\WaterUtilities\ArcHydro", false).GetValue("Install_Path");
            return path;
        }
        // Gets the Window Registry RealVersion key and compares it to 9.2

        public static bool IsVersion92()
        {
            // Check if Installed version is 9.2
            // Get system value for Real Version
            string curversion = (string)Registry.LocalMachine.OpenSubKey("SOFTWARE\\ESRI\\ArcInfo\\Desktop\\8.0", false).GetValue("RealVersion");
            // This is an exact string match, so a RealVersion such as "9.2.1" or "9.20" gives
            // false; IsVersionPast92 instead parses the value as a number.
            if (curversion == "9.2")
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns false only when RealVersion parses as a number within 0.01 of 9.2. Every other
        /// case returns true, including values below 9.2 and a missing or non-numeric value.
        /// </summary>
        public static bool IsVersionPast92()
        {
            // Check if Installed version is past 9.2
            // Get system value for Real Version
            string curversion = (string)Registry.LocalMachine.OpenSubKey("SOFTWARE\\ESRI\\ArcInfo\\Desktop\\8.0", false).GetValue("RealVersion");
            double dblVersion;
            // For example, "9.3" parses to 9.3, which is 0.1 away from 9.2, so the inner test
            // fails and the method returns true; "9.2" differs by less than 0.01 and returns
            // false.
            if (double.TryParse(curversion, out dblVersion))
            {
                // Because of the 0.01 window, nearby values count as 9.2 too: "9.205" is 0.005
                // away and also returns false.
                if (Math.Abs(dblVersion - 9.2) < .01)
                {
                    return false;
                }
            }
            return true;
        }

        public static string GetESRIInstallDir()
        {
            // Reads InstallDir from the same desktop key the version checks use; it returns null
            // if the value is absent and throws if the key itself is missing.
            string path = (string)Registry.LocalMachine.OpenSubKey("SOFTWARE\\ESRI\\ArcInfo\\Desktop\\8.0", false).GetValue("InstallDir");
            return path;
        }

        // Gets the Window Registry RealVersion key and compares it to 9.3
        public static bool IsVersion93()
        {
            // Check if Installed version is 9.3
            // Get system value for Real Version
            string curversion = (string)Registry.LocalMachine.OpenSubKey("SOFTWARE\\ESRI\\ArcInfo\\Desktop\\8.0", false).GetValue("RealVersion");
            // Like IsVersion92, this needs the exact text "9.3"; any longer version string gives
            // false.
            if (curversion == "9.3")
            {
                return true;
            }
            return false;
        }

        // Update the input XML file with the name of the current GDB filename
        public static bool UpdateGPEnvironmentSettings(string a_xmlfile, string a_ahdfile, string a_ahdfilenopath, string a_projectname)
        {
            // Returns true whether or not a matching environment was found, and false only when
            // loading, editing or writing throws. The file is rewritten only when at least one of
            // the two environments is found.
            try
            {
                bool bFound = false;
                XmlDocument xmlDoc = new XmlDocument();
                // With no resolver set, external DTDs and entities that the file references are
                // not fetched while it loads.
                xmlDoc.XmlResolver = null;

                // The @ here is an identifier escape with no effect, so the path is used exactly
                // as passed.
                xmlDoc.Load(@a_xmlfile);

                // Selects every GPEnvironment element anywhere in the document, so several entries
                // with the same name would all be updated.
                XmlNodeList xmlList = xmlDoc.SelectNodes("//GPEnvironment");
                foreach (XmlNode xmlChild in xmlList)
                {
                    for (int i = 0; i < xmlChild.ChildNodes.Count; i++)
                    {
                        XmlNode xChild = xmlChild.ChildNodes[i];

                        // FirstChild is the text node inside Name. If a Name element has no
                        // content, FirstChild is null, the comparison throws, and the method
                        // returns false from the catch before anything is written.
                        if (xChild.Name == "Name" && xChild.FirstChild.InnerText == K_ENVNAME_AHGWDOCUMENT)
                        {
                            // found it
                            XmlNode SolToUpdateXmlValues = null;
                            int j = 0;
                            // The loop keeps overwriting SolToUpdateXmlValues, so when an
                            // environment has more than one Value child, the last one is the one
                            // edited.
                            for (j = 0; j < xmlChild.ChildNodes.Count; j++)
                            {
                                XmlNode Solprop = xmlChild.ChildNodes[j];
                                if (Solprop.Name == "Value")
                                {
                                    SolToUpdateXmlValues = Solprop;
                                }
                            }
                            if (SolToUpdateXmlValues != null)
                            {
                                j = 0;
                                for (j = 0; j < SolToUpdateXmlValues.ChildNodes.Count; j++)
                                {
                                    XmlNode SolNode = SolToUpdateXmlValues.ChildNodes[j];
                                    // Inside that Value, the CatalogPath child receives the full
                                    // file path and the Name child receives the file name without
                                    // its path; other children are left alone.
                                    if (SolNode.Name == "CatalogPath")
                                    {
                                        SolNode.FirstChild.InnerText = a_ahdfile;
                                    }
                                    if (SolNode.Name == "Name")
                                    {
                                        SolNode.FirstChild.InnerText = a_ahdfilenopath;
                                    }
                                }
                            }

                            // This flag is set even when no Value child exists, so an environment
                            // that has only a Name still causes the file to be written back.
                            bFound = true;
                        }
                        // The project-name environment is nested one level deeper: its outer Value
                        // holds an inner Value element, and that element's text becomes
                        // a_projectname.
                        if (xChild.Name == "Name" && xChild.FirstChild.InnerText == K_ENVNAME_AHGWPROJECTNAME)
                        {
                            // found it
                            XmlNode SolToUpdateXmlValues = null;
                            int j = 0;
                            for (j = 0; j < xmlChild.ChildNodes.Count; j++)
                            {
                                XmlNode Solprop = xmlChild.ChildNodes[j];
                                if (Solprop.Name == "Value")
                                {
                                    SolToUpdateXmlValues = Solprop;
                                }
                            }
                            if (SolToUpdateXmlValues != null)
                            {
                                j = 0;
                                for (j = 0; j < SolToUpdateXmlValues.ChildNodes.Count; j++)
                                {
                                    XmlNode SolNode = SolToUpdateXmlValues.ChildNodes[j];
                                    if (SolNode.Name == "Value")
                                    {
                                        SolNode.FirstChild.InnerText = a_projectname;
                                    }
                                }
                            }

                            bFound = true;
                        }


                    }
                }

                // Writing is skipped when neither environment appears, so the file on disk is left
                // exactly as it was.
                if (bFound == true)
                {
                    xmlDoc.PreserveWhitespace = true;
                    // XmlTextWriter overwrites the file at a_xmlfile using the system default
                    // encoding rather than a fixed UTF-8.
                    XmlTextWriter xmlWriter = new XmlTextWriter(a_xmlfile, System.Text.Encoding.Default);
                    xmlDoc.WriteTo(xmlWriter);
                    xmlWriter.Close();
                }

                return true;
            }
            catch (System.Xml.XmlException etemp)
            {
                // Malformed XML lands here. Both catch blocks return false, so the caller cannot
                // tell the two kinds of failure apart.
                return false;
            }
            catch (Exception eFailure)
            {
                return false;
            }
        }

        /// <summary>
        /// Passes the geoprocessor's environment settings through a temporary XML file so that the
        /// two named environments take on the given database path, file name and project name.
        /// </summary>
        public static bool GPEnvironmentSettingsChanged(ESRI.ArcGIS.Geoprocessor.Geoprocessor gp, string a_ahdfile, string a_ahdfile_nopath, string a_projname)
        {
            try
            {
                // save to temp file
                string tmpSaveXML = System.IO.Path.GetTempFileName();
                // GetTempFileName creates an empty file and returns its name; appending .xml gives
                // a different path, so SaveSettings writes to a new file beside the empty one.
                tmpSaveXML += ".xml";
                gp.SaveSettings(tmpSaveXML);
                // The steps must run in this order: save, then edit, then load. The edit works
                // only on the saved copy, and only LoadSettings pushes it back into gp; the
                // boolean that UpdateGPEnvironmentSettings returns is not checked here.
                GWConfig.UpdateGPEnvironmentSettings(tmpSaveXML, a_ahdfile, a_ahdfile_nopath, a_projname);
                gp.LoadSettings(tmpSaveXML);
                return true;
            }
            catch (Exception e)
            {
                // When an exception occurs, the severity of the geoprocessor's first message
                // decides the result: severity 0 still counts as success, and any other severity
                // counts as failure.
                int iSev = gp.GetSeverity(0);
                if (iSev == 0)
                {
                    return true;
                }
                return false;
            }
        }


        public static string GWXMlFile()
        {
            // The install path and the file name are joined by plain concatenation, so the result
            // is a usable file path only when the registry value ends with a directory separator.
            string sRet = GWConfig.GWInstallPath() + GWConfig.K_AHGWCONFIGFILENAME;
            return sRet;
        }

        #endregion
    }
}
