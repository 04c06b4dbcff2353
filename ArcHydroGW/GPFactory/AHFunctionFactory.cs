/*
 * Makes the groundwater tools available to the ArcGIS geoprocessing framework through one COM
 * factory class. The COM registration hooks pass this class's CLSID registry key to
 * GPFunctionFactories, and the framework then asks the factory for name objects, tool instances
 * and shared settings. Three tables must agree tool by tool. CreateGPFunctionNames turns an index
 * into a name object that carries the Name key and a category. GetFunctionName turns that Name
 * back into the same index, and GetFunction turns the Name into a new tool object.
 * GetFunctionNames walks the index list to build the full listing, and GetFunctionEnvironments
 * supplies two settings, seeding a default document from a configuration template copied into the
 * temp folder.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.ADF.CATIDs;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessing;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;
using ArcHydroGW.GPFactory;
using ArcHydroGW.ArcHydro.GPtoolkit;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Features;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Views;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Import;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.StressPeriods;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Tables;
using ArcHydroGW.SubsurfaceAnalyst.GPtoolkit.Import3D;
using ArcHydroGW.SubsurfaceAnalyst.GPtoolkit;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Export;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Parameters;
using ArcHydroGW.ModflowAnalyst.GPtoolkit.Export.Solvers;


namespace ArcHydroGW.GPFactory
{
    /// <summary>
    /// COM factory that the geoprocessing framework queries for the tools it offers. A tool is
    /// looked up by its Name string, so each name must be spelled identically in
    /// CreateGPFunctionNames, GetFunction and GetFunctionName. The switches compare
    /// case-sensitively, so "ImportMODFLOWTables" and "ImportModflowTables" would be different
    /// tools.
    /// </summary>
    [ProgId("ArcHydroGW.GPFactory.AHFunctionFactory")]
    [Guid("72e0ea85-c601-4a7f-91ea-508e093d63b8")]
    [ClassInterface(ClassInterfaceType.None)]
    public class AHFunctionFactory : ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
	{

        #region Category Labels
        /// <summary>
        /// Category strings set where each tool appears in the tool listing. Tools that share a
        /// string are grouped together.
        /// </summary>
        private const string m_GaCategory = "Groundwater Analyst";
        /// <summary>
        /// The Groundwater Analyst category above covers indices 0, 1 and 35. This one is used
        /// directly by indices 4 and 34. It is also the prefix of the nested import category below,
        /// so renaming it moves both levels together.
        /// </summary>
        private const string m_SubsurfaceCategory = "Subsurface Analyst";
        /// <summary>
        /// The backslash separates nested category levels. This yields "Subsurface Analyst\3D
        /// Import", a sub-level beneath the plain Subsurface Analyst category.
        /// </summary>
        private const string m_SubsurfaceImportCategory = m_SubsurfaceCategory + @"\3D Import";
        /// <summary>
        /// Only the two configuration tools at indices 2 and 3 use this category. It has no
        /// backslash, so it forms its own top-level group beside the analyst categories.
        /// </summary>
        private const string m_SetupCategory = "Setup";
        /// <summary>
        /// The MODFLOW Analyst categories share the same first level, so their tools appear under
        /// one parent with five sub-levels.
        /// </summary>
        private const string m_MaFeaturesCategory = @"MODFLOW Analyst\Features";
        /// <summary>
        /// The Features level above holds indices 8, 9, 15, 17, 18, 20, 22 and 33. This Import
        /// level holds indices 10, 11, 13, 14 and 25.
        /// </summary>
        private const string m_MaImportCategory = @"MODFLOW Analyst\Import";
        /// <summary>
        /// Holds indices 7 and 36, the two tools that add time information to stress periods.
        /// </summary>
        private const string m_MaStressPeriodsCategory = @"MODFLOW Analyst\Stress Periods";
        /// <summary>
        /// Holds indices 31, 32 and 37 to 41, so seven tools share this level.
        /// </summary>
        private const string m_MaTablesCategory = @"MODFLOW Analyst\Tables";
        /// <summary>
        /// Holds indices 12, 16 and 42.
        /// </summary>
        private const string m_MaViewsCategory = @"MODFLOW Analyst\Views";
        /// <summary>
        /// This is the largest group. Every index from 43 to 71 uses it, which puts 29 package,
        /// parameter and solver exports under one level.
        /// </summary>
        private const string m_MaExportCategory = @"MODFLOW Analyst\Export";
        #endregion

        #region ArcGIS Component Category Registrar generated code
        /// <summary>
        /// Required method for ArcGIS Component Category registration - 
        /// Do not modify the contents of this method with the code editor.
        /// </summary>
        [ComVisible(false), ComRegisterFunction]
        private static void RegisterFunction(Type registerType)
        {
            // Required for ArcGIS Component Category Registrar support
            ArcGISCategoryRegistration(registerType);
        }

        /// <summary>
        /// Required method for ArcGIS Component Category unregistration -
        /// Do not modify the contents of this method with the code editor.
        /// </summary>
        [ComUnregisterFunction, ComVisible(false)]
        private static void UnregisterFunction(Type registerType)
        {
            // Required for ArcGIS Component Category Registrar support
            ArcGISCategoryUnregistration(registerType);
        }
        /// <summary>
        /// Registers the factory under its CLSID key so the geoprocessing framework can discover
        /// it. This runs from the COM registration hook when the assembly is registered.
        /// </summary>
        private static void ArcGISCategoryRegistration(Type registerType)
        {
            // The doubled braces in the format string emit literal braces around the GUID, as the
            // registry CLSID key requires. For example, a GUID of 72e0ea85-... gives
            // "HKEY_CLASSES_ROOT\CLSID\{72e0ea85-...}".
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
            // registerType.GUID returns the value of the Guid attribute on the class, so the key
            // names the same CLSID under which COM registers the class.
            // GPFunctionFactories.Register is given that key string.
            GPFunctionFactories.Register(regKey);
        }
        /// <summary>
        /// Called from UnregisterFunction when the assembly is removed from COM registration. It
        /// reverses ArcGISCategoryRegistration.
        /// </summary>
        private static void ArcGISCategoryUnregistration(Type registerType)
        {
            // This must build exactly the same key string as registration, or the unregister call
            // would target a different key.
            string regKey = string.Format("HKEY_CLASSES_ROOT\\CLSID\\{{{0}}}", registerType.GUID);
            // The counterpart of the Register call above, given the identical key.
            GPFunctionFactories.Unregister(regKey);
        }
        #endregion

        /// <summary>
        /// Builds the name object for one tool from its numeric index. The indices are not
        /// contiguous (0–18, 20, 22, 25, 31–71), and only these values set any properties. Any
        /// other index returns a GPFunctionNameClass with no name, category or factory set.
        /// </summary>
        private IGPFunctionName CreateGPFunctionNames(long index)
        {
            // The object is created before the switch, so every path returns a non-null object,
            // including the default path.
            IGPFunctionName gpFunctionName = new GPFunctionNameClass();
            // gpName is declared without a value and assigned only inside the cases. The default
            // branch never reads it, so the compiler's definite-assignment rule is met without an
            // initial value.
            IGPName gpName;
            // The long index is compared with int case labels, which widen implicitly. Every case
            // sets the same five properties, and only the strings and the category constant differ
            // between them.
            switch (index)
            {
                // Each case follows one pattern: cast to IGPName, then set Category, Description,
                // DisplayName, Name and Factory. Adding a tool needs four matching edits. Add a
                // case here with an unused index, a GetFunction case for the same Name, a
                // GetFunctionName case returning that index, and an Add call in GetFunctionNames.
                case 0: // MakeTimeSeriesStatistics
                    // The IGPName view of the same object is what carries the category, labels and
                    // owning factory.
                    gpName = (IGPName)gpFunctionName;
                    // Using a shared constant keeps this tool in the same group as every other
                    // tool that uses it. A literal with slightly different spelling would form a
                    // separate group.
                    gpName.Category = m_GaCategory;
                    // Description and DisplayName carry the same text in every case of this
                    // switch, so changing one label usually means changing both.
                    gpName.Description = "Make Time Series Statistics";
                    gpName.DisplayName = "Make Time Series Statistics";
                    // Name is the key that GetFunction and GetFunctionName switch on. Description
                    // and DisplayName are only labels and may differ from it.
                    gpName.Name = "MakeTimeSeriesStatistics";
                    // Setting Factory to this instance lets the framework route a later
                    // GetFunction call for this name back to this factory.
                    gpName.Factory = this;
                    break;
                // GetFunction creates an AddToRasterSeriesFunction for this Name. Like index 0,
                // the tool sits in the Groundwater Analyst group.
                case 1: // AddToRasterSeries
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_GaCategory;
                    gpName.Description = "Add to Raster Series";
                    gpName.DisplayName = "Add to Raster Series";
                    gpName.Name = "AddToRasterSeries";
                    gpName.Factory = this;
                    break;
                // Indices 2 and 3 are the only users of the Setup category. GetFunction creates
                // their classes through the full Setup namespace.
                case 2: // CreateGroundwaterConfig
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_SetupCategory;
                    gpName.Description = "Create Arc Hydro GW Configuration";
                    gpName.DisplayName = "Create Arc Hydro GW Configuration";
                    gpName.Name = "CreateGroundwaterConfig";
                    gpName.Factory = this;
                    break;
                case 3: // OpenGroundwaterConfig
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_SetupCategory;
                    gpName.Description = "Open Arc Hydro GW Configuration";
                    gpName.DisplayName = "Open Arc Hydro GW Configuration";
                    gpName.Name = "OpenGroundwaterConfig";
                    gpName.Factory = this;
                    break;
                // This case uses the plain Subsurface Analyst category, not its 3D Import
                // sub-level. The label "Create Borelines" differs in case from the Name
                // "CreateBoreLines". That has no effect on lookup, since only Name is matched.
                case 4: // CreateBoreLines
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_SubsurfaceCategory;
                    gpName.Description = "Create Borelines";
                    gpName.DisplayName = "Create Borelines";
                    gpName.Name = "CreateBoreLines";
                    gpName.Factory = this;
                    break;
                // Indices 5 and 6 are the only tools in the nested 3D Import category, which is
                // built by appending to the Subsurface Analyst constant.
                case 5: // ImportGeoVolumeFromXML
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_SubsurfaceImportCategory;
                    gpName.Description = "Import GeoVolume From XML";
                    gpName.DisplayName = "Import GeoVolume From XML";
                    gpName.Name = "ImportGeoVolumeFromXML";
                    gpName.Factory = this;
                    break;
                case 6: // ImportGeoSectionFromXML
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_SubsurfaceImportCategory;
                    gpName.Description = "Import GeoSection From XML";
                    gpName.DisplayName = "Import GeoSection From XML";
                    gpName.Name = "ImportGeoSectionFromXML";
                    gpName.Factory = this;
                    break;
                case 7: // AddSPStartEnd
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaStressPeriodsCategory;
                    gpName.Description = "Add SP Start and End";
                    gpName.DisplayName = "Add SP Start and End";
                    // The Name here is "AddSPStartAndEnd", not the case label "AddSPStartEnd". The
                    // other two switches match on this longer string.
                    gpName.Name = "AddSPStartAndEnd";
                    gpName.Factory = this;
                    break;
                // The Name uses mixed-case "Modflow", while the Cell2D, Cell3D and Node3D cases
                // use capitals. GetFunction and GetFunctionName follow each spelling exactly, so
                // normalising the casing in only one of the three places would break the lookup
                // for that tool.
                case 8: // CreateModflowNode2D
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaFeaturesCategory;
                    gpName.Description = "Create MODFLOW Node2D";
                    gpName.DisplayName = "Create MODFLOW Node2D";
                    gpName.Name = "CreateModflowNode2D";
                    gpName.Factory = this;
                    break;
                // A Features tool whose Name, case label and GetFunction class all share the same
                // base spelling.
                case 9: // BuildBoundaryRectangle
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaFeaturesCategory;
                    gpName.Description = "Build Boundary Rectangle";
                    gpName.DisplayName = "Build Boundary Rectangle";
                    gpName.Name = "BuildBoundaryRectangle";
                    gpName.Factory = this;
                    break;
                case 10: // AddOutputFile
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaImportCategory;
                    gpName.Description = "Add Output File";
                    gpName.DisplayName = "Add Output File";
                    gpName.Name = "AddOutputFile";
                    gpName.Factory = this;
                    break;
                case 11: // FillOutputArrays
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaImportCategory;
                    gpName.Description = "Fill Output Arrays";
                    gpName.DisplayName = "Fill Output Arrays";
                    gpName.Name = "FillOutputArrays";
                    gpName.Factory = this;
                    break;
                // "IBOUND" stays in capitals in Name, in the labels and in the GetFunction case.
                // The tool is listed under Views rather than Features.
                case 12: // IBOUNDToPolygon
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaViewsCategory;
                    gpName.Description = "IBOUND to Polygon";
                    gpName.DisplayName = "IBOUND to Polygon";
                    gpName.Name = "IBOUNDToPolygon";
                    gpName.Factory = this; 
                    break;
                case 13: // ImportModflowTables
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaImportCategory;
                    gpName.Description = "Import MODFLOW Tables";
                    gpName.DisplayName = "Import MODFLOW Tables";
                    // The Name uses "MODFLOW" in capitals, unlike the case label. GetFunction and
                    // GetFunctionName match on this capitalised form.
                    gpName.Name = "ImportMODFLOWTables";
                    gpName.Factory = this; 
                    break;
                // Unlike index 13, the Name and the case label here agree on capital "MODFLOW",
                // and the GetFunction class uses the same capitals.
                case 14: // ImportMODFLOWModel
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaImportCategory;
                    gpName.Description = "Import MODFLOW Model";
                    gpName.DisplayName = "Import MODFLOW Model";
                    gpName.Name = "ImportMODFLOWModel";
                    gpName.Factory = this; 
                    break;
                // DISToBoundary and BoundaryToDIS at index 17 are separate tools in the same
                // Features level, each with its own Name and class.
                case 15: // DISToBoundary
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaFeaturesCategory;
                    gpName.Description = "DIS to Boundary";
                    gpName.DisplayName = "DIS to Boundary";
                    gpName.Name = "DISToBoundary";
                    gpName.Factory = this; 
                    break;
                case 16: // MakeMODFLOWFeatureLayer
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaViewsCategory;
                    gpName.Description = "Make MODFLOW Feature Layer";
                    gpName.DisplayName = "Make MODFLOW Feature Layer";
                    gpName.Name = "MakeMODFLOWFeatureLayer";
                    gpName.Factory = this; 
                    break;
                case 17: // BoundaryToDIS
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaFeaturesCategory;
                    gpName.Description = "Boundary to DIS";
                    gpName.DisplayName = "Boundary to DIS";
                    gpName.Name = "BoundaryToDIS";
                    gpName.Factory = this; 
                    break;
                // The Name ends in "RefinePoints", and GetFunction creates
                // BoundaryToDISRefineFunction for it. The class name does not need to match the
                // Name string.
                case 18: // BoundaryToDISRefinePoints
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaFeaturesCategory;
                    gpName.Description = "Boundary to DIS Refine Points";
                    gpName.DisplayName = "Boundary to DIS Refine Points";
                    gpName.Name = "BoundaryToDISRefinePoints";
                    gpName.Factory = this; 
                    break;
                // Index 19 has no case, so the index after 18 is 20, and index 21 is skipped
                // before 22. Unused numbers like these are free for a new tool, as long as
                // GetFunctionNames and GetFunctionName also gain that number.
                case 20: // CreateMODFLOWCell2D
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaFeaturesCategory;
                    gpName.Description = "Create MODFLOW Cell2D";
                    gpName.DisplayName = "Create MODFLOW Cell2D";
                    gpName.Name = "CreateMODFLOWCell2D";
                    gpName.Factory = this;
                    break;
                case 22: // CreateMODFLOWCell3D
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaFeaturesCategory;
                    gpName.Description = "Create MODFLOW Cell3D";
                    gpName.DisplayName = "Create MODFLOW Cell3D";
                    gpName.Name = "CreateMODFLOWCell3D";
                    gpName.Factory = this;
                    break;
                case 25: // ImportMODFLOWOutput
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaImportCategory;
                    gpName.Description = "Import MODFLOW Output";
                    gpName.DisplayName = "Import MODFLOW Output";
                    // The Name uses mixed-case "Modflow", and the other two switches use the same
                    // spelling.
                    gpName.Name = "ImportModflowOutput";
                    gpName.Factory = this; 
                    break;
                // The Tables level begins here. Index 32 and indices 37 to 41 join it.
                case 31: // CreateCellIndexTable
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaTablesCategory;
                    gpName.Description = "Create Cell Index Table";
                    gpName.DisplayName = "Create Cell Index Table";
                    gpName.Name = "CreateCellIndexTable";
                    gpName.Factory = this;
                    break;
                case 32: // DeleteMODFLOWTables
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaTablesCategory;
                    gpName.Description = "Delete MODFLOW Tables";
                    gpName.DisplayName = "Delete MODFLOW Tables";
                    gpName.Name = "DeleteMODFLOWTables";
                    gpName.Factory = this;
                    break;
                // GetFunction creates CreateModflowNode3DFunction for this capitalised Name. The
                // class spelling and the Name spelling are independent, and only the Name must
                // agree across the three switches.
                case 33: // CreateMODFLOWNode3D
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaFeaturesCategory;
                    gpName.Description = "Create MODFLOW Node3D";
                    gpName.DisplayName = "Create MODFLOW Node3D";
                    gpName.Name = "CreateMODFLOWNode3D";
                    gpName.Factory = this;
                    break;
                // This tool stays in the top Subsurface Analyst level beside index 4, not in the
                // 3D Import sub-level used by indices 5 and 6.
                case 34: // RastersToGeoVolumes
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_SubsurfaceCategory;
                    gpName.Description = "Rasters to GeoVolumes";
                    gpName.DisplayName = "Rasters to GeoVolumes";
                    gpName.Name = "RastersToGeoVolumes";
                    gpName.Factory = this;
                    break;
                // Listed under Groundwater Analyst with indices 0 and 1. GetFunction creates a
                // DummyCommand object for this Name, and it is added to the listing like every
                // other tool.
                case 35: // DummyCommand
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_GaCategory;
                    gpName.Description = "Dummy Command";
                    gpName.DisplayName = "Dummy Command";
                    gpName.Name = "DummyCommand";
                    gpName.Factory = this;
                    break;
                case 36: // AddAbsoluteTime
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaStressPeriodsCategory;
                    gpName.Description = "Add Absolute Time";
                    gpName.DisplayName = "Add Absolute Time";
                    gpName.Name = "AddAbsoluteTime";
                    gpName.Factory = this;
                    break;
                // Indices 37 to 39 take lines, points and polygons in turn, and indices 40 and 41
                // build arrays from polygons and rasters. All five share the Tables level.
                case 37: // LinesToMODFLOW
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaTablesCategory;
                    gpName.Description = "Lines To MODFLOW";
                    gpName.DisplayName = "Lines To MODFLOW";
                    gpName.Name = "LinesToMODFLOW";
                    gpName.Factory = this;
                    break;
                case 38: // PointsToMODFLOW
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaTablesCategory;
                    gpName.Description = "Points To MODFLOW";
                    gpName.DisplayName = "Points To MODFLOW";
                    gpName.Name = "PointsToMODFLOW";
                    gpName.Factory = this;
                    break;
                case 39: // PolygonsToMODFLOW
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaTablesCategory;
                    gpName.Description = "Polygons To MODFLOW";
                    gpName.DisplayName = "Polygons To MODFLOW";
                    gpName.Name = "PolygonsToMODFLOW";
                    gpName.Factory = this;
                    break;
                case 40: // MODFLOWArrayFromPolygons
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaTablesCategory;
                    gpName.Description = "MODFLOW Array From Polygons";
                    gpName.DisplayName = "MODFLOW Array From Polygons";
                    gpName.Name = "MODFLOWArrayFromPolygons";
                    gpName.Factory = this;
                    break;
                case 41: // MODFLOWArrayFromRaster
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaTablesCategory;
                    gpName.Description = "MODFLOW Array From Raster";
                    gpName.DisplayName = "MODFLOW Array From Raster";
                    gpName.Name = "MODFLOWArrayFromRaster";
                    gpName.Factory = this;
                    break;
                // This tool sits in the Views level with indices 12 and 16, not in Features, even
                // though its Name mentions features.
                case 42: // CreateMODFLOWFeatures
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaViewsCategory;
                    gpName.Description = "Create MODFLOW Features";
                    gpName.DisplayName = "Create MODFLOW Features";
                    gpName.Name = "CreateMODFLOWFeatures";
                    gpName.Factory = this;
                    break;
                // From here to index 71 every case uses the export category. The Name spells "DIS"
                // in capitals, while GetFunction creates ExportDisFileFunction, whose different
                // casing does not matter because only the Name is matched.
                case 43: // ExportDISFile
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export DIS File";
                    gpName.DisplayName = "Export DIS File";
                    gpName.Name = "ExportDISFile";
                    gpName.Factory = this;
                    break;
                case 44: // ExportPackageBasic
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package Basic";
                    gpName.DisplayName = "Export Package Basic";
                    gpName.Name = "ExportPackageBasic";
                    gpName.Factory = this;
                    break;
                case 45: // ExportPackageBCF
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package BCF";
                    gpName.DisplayName = "Export Package BCF";
                    gpName.Name = "ExportPackageBCF";
                    gpName.Factory = this;
                    break;
                case 46: // ExportPackageLPF
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package LPF";
                    gpName.DisplayName = "Export Package LPF";
                    gpName.Name = "ExportPackageLPF";
                    gpName.Factory = this;
                    break;
                case 47: // ExportPackageEVT
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package EVT";
                    gpName.DisplayName = "Export Package EVT";
                    gpName.Name = "ExportPackageEVT";
                    gpName.Factory = this;
                    break;
                // The Name spells out "Recharge", while the parameter variant at index 56 uses
                // "RCH". Each spelling is matched exactly as written in the other two switches.
                case 48: // ExportPackageRecharge
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package Recharge";
                    gpName.DisplayName = "Export Package Recharge";
                    gpName.Name = "ExportPackageRecharge";
                    gpName.Factory = this;
                    break;
                case 49: // ExportNameFile
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Name File";
                    gpName.DisplayName = "Export Name File";
                    gpName.Name = "ExportNameFile";
                    gpName.Factory = this;
                    break;
                case 50: // ExportOutputControl
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Output Control";
                    gpName.DisplayName = "Export Output Control";
                    gpName.Name = "ExportOutputControl";
                    gpName.Factory = this;
                    break;
                case 51: // ExportMLTFile
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export MLT File";
                    gpName.DisplayName = "Export MLT File";
                    gpName.Name = "ExportMLTFile";
                    gpName.Factory = this;
                    break;
                case 52: // ExportZONFile
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export ZON File";
                    gpName.DisplayName = "Export ZON File";
                    gpName.Name = "ExportZONFile";
                    gpName.Factory = this;
                    break;
                case 53: // ExportPackagePES
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package PES";
                    gpName.DisplayName = "Export Package PES";
                    gpName.Name = "ExportPackagePES";
                    gpName.Factory = this;
                    break;
                // Indices 54 to 56 are the parameter variants of LPF, EVT and recharge. Their
                // labels read "with Parameters", while the Name only ends in "Parameters".
                case 54: // ExportPackageLPFParameters
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package LPF with Parameters";
                    gpName.DisplayName = "Export Package LPF with Parameters";
                    gpName.Name = "ExportPackageLPFParameters";
                    gpName.Factory = this;
                    break;
                case 55: // ExportPackageEVTParameters
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package EVT with Parameters";
                    gpName.DisplayName = "Export Package EVT with Parameters";
                    gpName.Name = "ExportPackageEVTParameters";
                    gpName.Factory = this;
                    break;
                case 56: // ExportPackageRCHParameters
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package RCH with Parameters";
                    gpName.DisplayName = "Export Package RCH with Parameters";
                    gpName.Name = "ExportPackageRCHParameters";
                    gpName.Factory = this;
                    break;
                case 57: // ExportPackageHFB
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package HFB";
                    gpName.DisplayName = "Export Package HFB";
                    gpName.Name = "ExportPackageHFB";
                    gpName.Factory = this;
                    break;
                // Indices 58 to 60 are three more package exports in the same level. Each one's
                // Name, case label and GetFunction class share one spelling.
                case 58: // ExportPackageCHOB
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package CHOB";
                    gpName.DisplayName = "Export Package CHOB";
                    gpName.Name = "ExportPackageCHOB";
                    gpName.Factory = this;
                    break;
                case 59: // ExportPackageDROB
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package DROB";
                    gpName.DisplayName = "Export Package DROB";
                    gpName.Name = "ExportPackageDROB";
                    gpName.Factory = this;
                    break;
                case 60: // ExportPackageRVOB
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package RVOB";
                    gpName.DisplayName = "Export Package RVOB";
                    gpName.Name = "ExportPackageRVOB";
                    gpName.Factory = this;
                    break;
                case 61: // ExportPackageRiver
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package River";
                    gpName.DisplayName = "Export Package River";
                    gpName.Name = "ExportPackageRiver";
                    gpName.Factory = this;
                    break;
                case 62: // ExportPackageDrain
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package Drain";
                    gpName.DisplayName = "Export Package Drain";
                    gpName.Name = "ExportPackageDrain";
                    gpName.Factory = this;
                    break;
                case 63: // ExportPackageGHB
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package GHB";
                    gpName.DisplayName = "Export Package GHB";
                    gpName.Name = "ExportPackageGHB";
                    gpName.Factory = this;
                    break;
                case 64: // ExportPackageWell
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package Well";
                    gpName.DisplayName = "Export Package Well";
                    gpName.Name = "ExportPackageWell";
                    gpName.Factory = this;
                    break;
                case 65: // ExportPackageCHD
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Package CHD";
                    gpName.DisplayName = "Export Package CHD";
                    gpName.Name = "ExportPackageCHD";
                    gpName.Factory = this;
                    break;
                // Indices 66 to 71 are the six solver exports. They stay in the Export level
                // rather than a solver level of their own.
                case 66: // ExportSolverDE4
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Solver DE4";
                    gpName.DisplayName = "Export Solver DE4";
                    gpName.Name = "ExportSolverDE4";
                    gpName.Factory = this;
                    break;
                case 67: // ExportSolverGMG
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Solver GMG";
                    gpName.DisplayName = "Export Solver GMG";
                    gpName.Name = "ExportSolverGMG";
                    gpName.Factory = this;
                    break;
                case 68: // ExportSolverLMG
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Solver LMG";
                    gpName.DisplayName = "Export Solver LMG";
                    gpName.Name = "ExportSolverLMG";
                    gpName.Factory = this;
                    break;
                case 69: // ExportSolverPCG
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Solver PCG";
                    gpName.DisplayName = "Export Solver PCG";
                    gpName.Name = "ExportSolverPCG";
                    gpName.Factory = this;
                    break;
                case 70: // ExportSolverSIP
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Solver SIP";
                    gpName.DisplayName = "Export Solver SIP";
                    gpName.Name = "ExportSolverSIP";
                    gpName.Factory = this;
                    break;
                case 71: // ExportSolverSOR
                    gpName = (IGPName)gpFunctionName;
                    gpName.Category = m_MaExportCategory;
                    gpName.Description = "Export Solver SOR";
                    gpName.DisplayName = "Export Solver SOR";
                    gpName.Name = "ExportSolverSOR";
                    gpName.Factory = this;
                    break;
                // The private method is called only from GetFunctionName and GetFunctionNames in
                // this class, and both pass indices that have a case. This branch is therefore
                // reached only if a new call passes some other number.
                default:
                    break;
            }
            // The same object is returned whichever branch ran. Callers cast it to IGPName, which
            // the casts inside the cases show GPFunctionNameClass supports.
            return gpFunctionName;
        }

        #region IGPFunctionFactory Members

        /// <summary>
        /// Toolbox alias under which these tools are grouped for the framework.
        /// </summary>
        public string Alias
        {
            // Returns a fixed literal on every call. It is separate from the Name property at the
            // end of the class and from the category strings.
            get
            {
                return "Groundwater";
            }
        }

        /// <summary>
        /// Identifies the factory by the string given in the ProgId attribute. The two strings must
        /// stay identical for the framework to resolve this class.
        /// </summary>
        public ESRI.ArcGIS.esriSystem.UID CLSID
        {
            get
            {
                // A new UIDClass is built on each call, so no two callers share one UID object.
                // Its Value is set from a string, not from the Guid attribute.
                UID uid = new UIDClass();
                // Must equal the ProgId attribute on this class.
                uid.Value = "ArcHydroGW.GPFactory.AHFunctionFactory";
                // The caller receives a UID whose Value is the ProgId string rather than a GUID in
                // braces.
                return uid;
            }
        }

        /// <summary>
        /// Creates a new tool instance for the given name, with a fresh object on every call. An
        /// unrecognised name returns null.
        /// </summary>
        public ESRI.ArcGIS.Geoprocessing.IGPFunction GetFunction(string Name)
        {
            // Matching is exact and case-sensitive. A null Name matches no case label and falls
            // through to default, so the method returns null instead of throwing.
            switch (Name)
            {
                // The case labels must equal the Name strings set in CreateGPFunctionNames. For
                // example, index 0 sets "MakeTimeSeriesStatistics" and this case creates
                // TimeSeriesStatsFunction for it, so the class name need not match the Name.
                case "MakeTimeSeriesStatistics":
                    return new TimeSeriesStatsFunction();
                case "AddToRasterSeries":
                    return new AddToRasterSeriesFunction();
                case "CreateGroundwaterConfig":
                    // The Setup namespace is written out in full here because it is not among the
                    // using directives at the top.
                    return new ArcHydroGW.ArcHydro.GPtoolkit.Setup.CreateGWConfigFunction();
                case "OpenGroundwaterConfig":
                    return new ArcHydroGW.ArcHydro.GPtoolkit.Setup.OpenGWConfigFunction();
                case "CreateBoreLines":
                    return new CreateBoreLinesFunction();
                case "ImportGeoVolumeFromXML":
                    return new ImportGeoVolumeFromXMLFunction();
                case "ImportGeoSectionFromXML":
                    return new ImportGeoSectionFromXMLFunction();
                case "AddSPStartAndEnd":
                    // Reached by the longer Name "AddSPStartAndEnd" that index 7 sets. The class
                    // keeps the shorter spelling.
                    return new AddSPStartEndFunction();
                case "CreateModflowNode2D":
                    return new CreateModflowNode2DFunction();
                case "BuildBoundaryRectangle":
                    return new BuildBoundaryRectangleFunction();
                case "AddOutputFile":
                    return new AddOutputFileFunction();
                case "FillOutputArrays":
                    return new FillOutputArraysFunction();
                case "IBOUNDToPolygon":
                    return new IBOUNDToPolygonFunction();
                case "ImportMODFLOWTables":
                    // The capitalised Name "ImportMODFLOWTables" maps to a class spelled with
                    // mixed-case "Modflow".
                    return new ImportModflowTablesFunction();
                case "ImportMODFLOWModel":
                    return new ImportMODFLOWModelFunction();
                case "DISToBoundary":
                    return new DISToBoundaryFunction();
                case "MakeMODFLOWFeatureLayer":
                    // This class name lacks the "Function" suffix the others use, but it is still
                    // the implementation for "MakeMODFLOWFeatureLayer".
                    return new MakeMODFLOWFeatureLayer();
                case "BoundaryToDIS":
                    return new BoundaryToDISFunction();
                case "BoundaryToDISRefinePoints":
                    // A Name of "BoundaryToDIS" reaches the case above, not this one. String cases
                    // compare whole strings, so the shared prefix causes no overlap.
                    return new BoundaryToDISRefineFunction();
                case "CreateMODFLOWCell2D":
                    return new CreateModflowCell2DFunction();
                case "CreateMODFLOWCell3D":
                    // The Cell2D and Cell3D Names use capitals, while both classes use mixed-case
                    // "Modflow".
                    return new CreateModflowCell3DFunction();
                case "ImportModflowOutput":
                    return new ImportModflowOutputFunction();
                case "CreateCellIndexTable":
                    return new CreateCellIndexFunction();
                case "DeleteMODFLOWTables":
                    return new DeleteModflowTablesFunction();
                case "CreateMODFLOWNode3D":
                    return new CreateModflowNode3DFunction();
                case "RastersToGeoVolumes":
                    // Several classes from here on carry no "Function" suffix. The Name string is
                    // all that links a case to its class.
                    return new RastersToGeoVolumes();
                case "DummyCommand":
                    return new DummyCommand();
                case "AddAbsoluteTime":
                    return new AddAbsoluteTimeFunction();
                case "LinesToMODFLOW":
                    return new LinesToMODFLOW();
                case "PointsToMODFLOW":
                    return new PointsToMODFLOW();
                case "PolygonsToMODFLOW":
                    return new PolygonsToMODFLOW();
                case "MODFLOWArrayFromPolygons":
                    return new MODFLOWArrayFromPolygons();
                case "MODFLOWArrayFromRaster":
                    return new MODFLOWArrayFromRaster();
                case "CreateMODFLOWFeatures":
                    return new CreateMODFLOWFeatures();
                case "ExportDISFile":
                    return new ExportDisFileFunction();
                case "ExportPackageBasic":
                    return new ExportPackageBasicFunction();
                case "ExportPackageBCF":
                    // Among the exports, Basic, LPF and Recharge keep the "Function" suffix, and
                    // the other export classes reuse the Name itself as the class name.
                    return new ExportPackageBCF();
                case "ExportPackageLPF":
                    return new ExportPackageLpfFunction();
                case "ExportPackageEVT":
                    return new ExportPackageEVT();
                case "ExportPackageRecharge":
                    return new ExportPackageRechargeFunction();
                case "ExportNameFile":
                    return new ExportNameFile();
                case "ExportOutputControl":
                    return new ExportOutputControl();
                case "ExportMLTFile":
                    return new ExportMLTFile();
                case "ExportZONFile":
                    return new ExportZONFile();
                case "ExportPackagePES":
                    return new ExportPackagePES();
                case "ExportPackageLPFParameters":
                    return new ExportPackageLPFParameters();
                case "ExportPackageEVTParameters":
                    return new ExportPackageEVTParameters();
                case "ExportPackageRCHParameters":
                    // The "RCH" Name from index 56 leads to the class of the same spelling.
                    return new ExportPackageRCHParameters();
                case "ExportPackageHFB":
                    return new ExportPackageHFB();
                case "ExportPackageCHOB":
                    return new ExportPackageCHOB();
                case "ExportPackageDROB":
                    return new ExportPackageDROB();
                case "ExportPackageRVOB":
                    return new ExportPackageRVOB();
                case "ExportPackageRiver":
                    return new ExportPackageRiver();
                case "ExportPackageDrain":
                    return new ExportPackageDrain();
                case "ExportPackageGHB":
                    return new ExportPackageGHB();
                case "ExportPackageWell":
                    return new ExportPackageWell();
                case "ExportPackageCHD":
                    return new ExportPackageCHD();
                case "ExportSolverDE4":
                    return new ExportSolverDE4();
                case "ExportSolverGMG":
                    return new ExportSolverGMG();
                case "ExportSolverLMG":
                    return new ExportSolverLMG();
                case "ExportSolverPCG":
                    return new ExportSolverPCG();
                case "ExportSolverSIP":
                    return new ExportSolverSIP();
                case "ExportSolverSOR":
                    return new ExportSolverSOR();
                // Null here tells the caller that this factory does not provide the requested
                // tool. No exception is raised.
                default:
                    return null;
            }
        }

        /// <summary>
        /// Supplies two environment settings: a default document path and a project name. Any
        /// exception during setup makes the method return null instead of a list.
        /// </summary>
        public ESRI.ArcGIS.Geoprocessing.IEnumGPEnvironment GetFunctionEnvironments()
        {
            // Every file-system step and every environment object is created inside this block. A
            // failure at any step, such as a failed copy, therefore ends in the catch below.
            try
            {
                //create a new array for the enumerated list of geoprocessing environment
                ESRI.ArcGIS.esriSystem.IArray array = new ESRI.ArcGIS.Geoprocessing.EnumGPEnvironmentClass();

                //create the constraining object of workspace domain with file system workspaces for the input environment
                ESRI.ArcGIS.Geoprocessing.IGPWorkspaceDomain WS_domain = new ESRI.ArcGIS.Geoprocessing.GPWorkspaceDomainClass();
                // The workspace domain is restricted to file system workspaces.
                WS_domain.AddType(ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace);

                // Copy the GW Configuration to the new GW configuration
                ESRI.ArcGIS.Geoprocessing.IGPFileDomain FileDomain;            
                //Create a concrete implementation of the GP environment interface to create a GP environment 
                ESRI.ArcGIS.Geoprocessing.IGPEnvironment ah_environment;

                // GetTempPath returns a path ending in a directory separator, so plain
                // concatenation with "UntitledGW.ahd" forms a valid file path.
                string sTemp = System.IO.Path.GetTempPath();

                // Path of the configuration template that seeds the default document.
                string sGW = GWConfig.GWConfig.GWXMlFile();
                // FileInfo only holds the path until Exists is read. Checking Exists first means a
                // missing template raises no exception here.
                System.IO.FileInfo pFI = new System.IO.FileInfo(sGW);
                // When the template is missing, no copy is made, yet the environment below still
                // points at the temp path. That path exists only if an earlier call copied it.
                if (pFI.Exists)
                {
                    // For example, with a temp folder path ending in a separator, the target is
                    // that folder followed by "UntitledGW.ahd". The same string is built again
                    // below for the environment value.
                    System.IO.FileInfo pFI2 = new System.IO.FileInfo(sTemp + "UntitledGW.ahd");
                    // The copy is made only when the temp file is absent. An existing
                    // UntitledGW.ahd, including any edits to it, is left as is rather than
                    // overwritten on every call. CopyTo without overwrite would throw if the file
                    // already existed.
                    if (!pFI2.Exists)
                    {
                        // CopyTo without the overwrite flag can still throw if the file appears
                        // between the check and the copy. That exception reaches the catch below,
                        // and the method then returns null.
                        pFI.CopyTo(sTemp + "UntitledGW.ahd");
                    }
                }
                //Create a file domain and add possibleTypes    
                FileDomain = new ESRI.ArcGIS.Geoprocessing.GPFileDomainClass();
                // The document setting accepts only files with the "ahd" or "xml" extension.
                FileDomain.AddType("ahd");
                FileDomain.AddType("xml");
                 // create a default ArcHydro GW Document
                ah_environment = new ESRI.ArcGIS.Geoprocessing.GPEnvironmentClass();
                // Both environments share this category, so they are listed together.
                ah_environment.Category = "Arc Hydro GW Settings";
                // The internal environment name, by which the setting is looked up. Renaming it
                // detaches any code that reads "ahgwdocument".
                ah_environment.Name = "ahgwdocument";
                // DisplayName is the text shown for the setting, while Name above is its lookup
                // key, so the two can change independently.
                ah_environment.DisplayName = "Arc Hydro GW Document";
                // DataType must be set before Value, because the next line calls CreateValue on
                // it. DEFileTypeClass makes the value a file path.
                ah_environment.DataType = (IGPDataType)new ESRI.ArcGIS.DataSourcesFile.DEFileTypeClass();
                // The default value is the temp copy made above. It is the same path on every
                // call, so all sessions share one untitled document.
                ah_environment.Value = ah_environment.DataType.CreateValue(sTemp + "UntitledGW.ahd" );
                // DisplayOrder places the document setting before the project name (1, then 2).
                ah_environment.DisplayOrder = 1;
                // Attaching the file domain is what applies the extension list to this setting.
                ah_environment.Domain = (IGPDomain)FileDomain;
                // The order of the Add calls matches DisplayOrder, so the document setting also
                // comes first in the returned enumeration.
                array.Add(ah_environment);
                // A fresh environment object is needed here. Reusing the first one would change
                // the entry already added to the array.
                ah_environment = new ESRI.ArcGIS.Geoprocessing.GPEnvironmentClass();
                // This repeats the category literal from the first environment rather than sharing
                // a constant, so both copies must be edited together to keep the settings grouped.
                ah_environment.Category = "Arc Hydro GW Settings";
                // The lookup key for the project name. It must stay distinct from "ahgwdocument",
                // or the two settings could not be told apart by name.
                ah_environment.Name = "ahgwprojectname";
                ah_environment.DisplayName = "GW Project Name";
                // A plain string type, so CreateValue below wraps the literal as a string value
                // rather than a file path.
                ah_environment.DataType = (IGPDataType)new ESRI.ArcGIS.Geoprocessing.GPStringTypeClass();
                // The project name defaults to "Layers". No domain is set, so any string is
                // accepted.
                ah_environment.Value = ah_environment.DataType.CreateValue("Layers");
                ah_environment.DisplayOrder = 2;
                // After this Add the array holds exactly two environments, the document first and
                // the project name second.
                array.Add(ah_environment);

                // EnumGPEnvironmentClass serves as both the array being filled and the enumeration
                // that is returned.
                return (ESRI.ArcGIS.Geoprocessing.IEnumGPEnvironment)array;
            }
            catch (Exception ex)
            {
                // The caught exception is not rethrown here, so a caller sees only the null result
                // and no cause.
                return null;
            }
        }

        /// <summary>
        /// Maps a tool name to its numeric index and returns a newly built name object. An unknown
        /// name returns null. The index given for each name must match the one
        /// CreateGPFunctionNames uses for it.
        /// </summary>
        public ESRI.ArcGIS.Geodatabase.IGPName GetFunctionName(string Name)
        {
            // Each case rebuilds the name object by index, so repeated calls for one Name return
            // separate objects with equal property values.
            switch (Name)
            {
                case "MakeTimeSeriesStatistics":
                    // This is the same cast that the cases in CreateGPFunctionNames perform on the
                    // object, so it succeeds for every index used here.
                    return (IGPName)this.CreateGPFunctionNames(0);
                case "AddToRasterSeries":
                    return (IGPName)this.CreateGPFunctionNames(1);
                case "CreateGroundwaterConfig":
                    return (IGPName)this.CreateGPFunctionNames(2);
                case "OpenGroundwaterConfig":
                    return (IGPName)this.CreateGPFunctionNames(3);
                case "CreateBoreLines":
                    return (IGPName)this.CreateGPFunctionNames(4);
                case "ImportGeoVolumeFromXML":
                    return (IGPName)this.CreateGPFunctionNames(5);
                case "ImportGeoSectionFromXML":
                    return (IGPName)this.CreateGPFunctionNames(6);
                // Matches the longer Name that index 7 sets, not the shorter case comment in
                // CreateGPFunctionNames.
                case "AddSPStartAndEnd":
                    return (IGPName)this.CreateGPFunctionNames(7);
                case "CreateModflowNode2D":
                    return (IGPName)this.CreateGPFunctionNames(8);
                case "BuildBoundaryRectangle":
                    return (IGPName)this.CreateGPFunctionNames(9);
                case "AddOutputFile":
                    return (IGPName)this.CreateGPFunctionNames(10);
                case "FillOutputArrays":
                    return (IGPName)this.CreateGPFunctionNames(11);
                case "IBOUNDToPolygon":
                    return (IGPName)this.CreateGPFunctionNames(12);
                case "ImportMODFLOWTables":
                    return (IGPName)this.CreateGPFunctionNames(13);
                case "ImportMODFLOWModel":
                    return (IGPName)this.CreateGPFunctionNames(14);
                case "DISToBoundary":
                    return (IGPName)this.CreateGPFunctionNames(15);
                case "MakeMODFLOWFeatureLayer":
                    return (IGPName)this.CreateGPFunctionNames(16);
                case "BoundaryToDIS":
                    return (IGPName)this.CreateGPFunctionNames(17);
                case "BoundaryToDISRefinePoints":
                    return (IGPName)this.CreateGPFunctionNames(18);
                case "CreateMODFLOWCell2D":
                    // For example, "CreateMODFLOWCell2D" gives index 20, which
                    // CreateGPFunctionNames turns into a Features-level name object carrying this
                    // same Name.
                    return (IGPName)this.CreateGPFunctionNames(20);
                case "CreateMODFLOWCell3D":
                    return (IGPName)this.CreateGPFunctionNames(22);
                case "ImportModflowOutput":
                    return (IGPName)this.CreateGPFunctionNames(25);
                case "CreateCellIndexTable":
                    return (IGPName)this.CreateGPFunctionNames(31);
                case "DeleteMODFLOWTables":
                    return (IGPName)this.CreateGPFunctionNames(32);
                case "CreateMODFLOWNode3D":
                    return (IGPName)this.CreateGPFunctionNames(33);
                case "RastersToGeoVolumes":
                    return (IGPName)this.CreateGPFunctionNames(34);
                case "DummyCommand":
                    return (IGPName)this.CreateGPFunctionNames(35);
                case "AddAbsoluteTime":
                    return (IGPName)this.CreateGPFunctionNames(36);
                case "LinesToMODFLOW":
                    return (IGPName)this.CreateGPFunctionNames(37);
                case "PointsToMODFLOW":
                    return (IGPName)this.CreateGPFunctionNames(38);
                case "PolygonsToMODFLOW":
                    return (IGPName)this.CreateGPFunctionNames(39);
                case "MODFLOWArrayFromPolygons":
                    return (IGPName)this.CreateGPFunctionNames(40);
                case "MODFLOWArrayFromRaster":
                    return (IGPName)this.CreateGPFunctionNames(41);
                case "CreateMODFLOWFeatures":
                    return (IGPName)this.CreateGPFunctionNames(42);
                case "ExportDISFile":
                    return (IGPName)this.CreateGPFunctionNames(43);
                case "ExportPackageBasic":
                    return (IGPName)this.CreateGPFunctionNames(44);
                case "ExportPackageBCF":
                    return (IGPName)this.CreateGPFunctionNames(45);
                case "ExportPackageLPF":
                    return (IGPName)this.CreateGPFunctionNames(46);
                case "ExportPackageEVT":
                    return (IGPName)this.CreateGPFunctionNames(47);
                case "ExportPackageRecharge":
                    return (IGPName)this.CreateGPFunctionNames(48);
                case "ExportNameFile":
                    return (IGPName)this.CreateGPFunctionNames(49);
                case "ExportOutputControl":
                    return (IGPName)this.CreateGPFunctionNames(50);
                case "ExportMLTFile":
                    return (IGPName)this.CreateGPFunctionNames(51);
                case "ExportZONFile":
                    return (IGPName)this.CreateGPFunctionNames(52);
                case "ExportPackagePES":
                    return (IGPName)this.CreateGPFunctionNames(53);
                case "ExportPackageLPFParameters":
                    return (IGPName)this.CreateGPFunctionNames(54);
                case "ExportPackageEVTParameters":
                    return (IGPName)this.CreateGPFunctionNames(55);
                case "ExportPackageRCHParameters":
                    return (IGPName)this.CreateGPFunctionNames(56);
                case "ExportPackageHFB":
                    return (IGPName)this.CreateGPFunctionNames(57);
                case "ExportPackageCHOB":
                    return (IGPName)this.CreateGPFunctionNames(58);
                case "ExportPackageDROB":
                    return (IGPName)this.CreateGPFunctionNames(59);
                case "ExportPackageRVOB":
                    return (IGPName)this.CreateGPFunctionNames(60);
                case "ExportPackageRiver":
                    return (IGPName)this.CreateGPFunctionNames(61);
                case "ExportPackageDrain":
                    return (IGPName)this.CreateGPFunctionNames(62);
                case "ExportPackageGHB":
                    return (IGPName)this.CreateGPFunctionNames(63);
                case "ExportPackageWell":
                    return (IGPName)this.CreateGPFunctionNames(64);
                case "ExportPackageCHD":
                    return (IGPName)this.CreateGPFunctionNames(65);
                case "ExportSolverDE4":
                    return (IGPName)this.CreateGPFunctionNames(66);
                case "ExportSolverGMG":
                    return (IGPName)this.CreateGPFunctionNames(67);
                case "ExportSolverLMG":
                    return (IGPName)this.CreateGPFunctionNames(68);
                case "ExportSolverPCG":
                    return (IGPName)this.CreateGPFunctionNames(69);
                case "ExportSolverSIP":
                    return (IGPName)this.CreateGPFunctionNames(70);
                case "ExportSolverSOR":
                    return (IGPName)this.CreateGPFunctionNames(71);
                default:
                    // Any Name without a case, including null, ends here with a null result.
                    return null;
            }
        }

        /// <summary>
        /// Lists every tool the factory exposes. An index left out here hides that tool from the
        /// listing, even though GetFunction can still create it.
        /// </summary>
        public ESRI.ArcGIS.Geodatabase.IEnumGPName GetFunctionNames()
        {
            // EnumGPNameClass is filled through its IArray interface and later returned through
            // IEnumGPName, so one object is used through two interfaces.
            IArray array = new EnumGPNameClass();
            // Names are added in index order, and the enumeration yields them in that order. Each
            // call builds a fresh name object.
            array.Add(this.CreateGPFunctionNames(0));
            array.Add(this.CreateGPFunctionNames(1));
            array.Add(this.CreateGPFunctionNames(2));
            array.Add(this.CreateGPFunctionNames(3));
            array.Add(this.CreateGPFunctionNames(4));
            array.Add(this.CreateGPFunctionNames(5));
            array.Add(this.CreateGPFunctionNames(6));
            array.Add(this.CreateGPFunctionNames(7));
            array.Add(this.CreateGPFunctionNames(8));
            array.Add(this.CreateGPFunctionNames(9));
            array.Add(this.CreateGPFunctionNames(10));
            array.Add(this.CreateGPFunctionNames(11));
            array.Add(this.CreateGPFunctionNames(12));
            array.Add(this.CreateGPFunctionNames(13));
            array.Add(this.CreateGPFunctionNames(14));
            array.Add(this.CreateGPFunctionNames(15));
            array.Add(this.CreateGPFunctionNames(16));
            array.Add(this.CreateGPFunctionNames(17));
            array.Add(this.CreateGPFunctionNames(18));
            // The index list skips the numbers that CreateGPFunctionNames has no case for. Adding
            // an index without a case would add an empty name object to the list.
            array.Add(this.CreateGPFunctionNames(20));
            array.Add(this.CreateGPFunctionNames(22));
            array.Add(this.CreateGPFunctionNames(25));
            array.Add(this.CreateGPFunctionNames(31));
            array.Add(this.CreateGPFunctionNames(32));
            array.Add(this.CreateGPFunctionNames(33));
            array.Add(this.CreateGPFunctionNames(34));
            array.Add(this.CreateGPFunctionNames(35));
            array.Add(this.CreateGPFunctionNames(36));
            array.Add(this.CreateGPFunctionNames(37));
            array.Add(this.CreateGPFunctionNames(38));
            array.Add(this.CreateGPFunctionNames(39));
            array.Add(this.CreateGPFunctionNames(40));
            array.Add(this.CreateGPFunctionNames(41));
            array.Add(this.CreateGPFunctionNames(42));
            array.Add(this.CreateGPFunctionNames(43));
            array.Add(this.CreateGPFunctionNames(44));
            array.Add(this.CreateGPFunctionNames(45));
            array.Add(this.CreateGPFunctionNames(46));
            array.Add(this.CreateGPFunctionNames(47));
            array.Add(this.CreateGPFunctionNames(48));
            array.Add(this.CreateGPFunctionNames(49));
            array.Add(this.CreateGPFunctionNames(50));
            array.Add(this.CreateGPFunctionNames(51));
            array.Add(this.CreateGPFunctionNames(52));
            array.Add(this.CreateGPFunctionNames(53));
            array.Add(this.CreateGPFunctionNames(54));
            array.Add(this.CreateGPFunctionNames(55));
            array.Add(this.CreateGPFunctionNames(56));
            array.Add(this.CreateGPFunctionNames(57));
            array.Add(this.CreateGPFunctionNames(58));
            array.Add(this.CreateGPFunctionNames(59));
            array.Add(this.CreateGPFunctionNames(60));
            array.Add(this.CreateGPFunctionNames(61));
            array.Add(this.CreateGPFunctionNames(62));
            array.Add(this.CreateGPFunctionNames(63));
            array.Add(this.CreateGPFunctionNames(64));
            array.Add(this.CreateGPFunctionNames(65));
            array.Add(this.CreateGPFunctionNames(66));
            array.Add(this.CreateGPFunctionNames(67));
            array.Add(this.CreateGPFunctionNames(68));
            array.Add(this.CreateGPFunctionNames(69));
            array.Add(this.CreateGPFunctionNames(70));
            // The last index. In total 63 names are added: 19 from 0 to 18, then 20, 22 and 25,
            // then 41 from 31 to 71.
            array.Add(this.CreateGPFunctionNames(71));
            // The cast succeeds because the array was created as an EnumGPNameClass, which
            // implements IEnumGPName.
            return (IEnumGPName)array;
        }

        /// <summary>
        /// Display name of the factory as a whole.
        /// </summary>
        public string Name
        {
            get
            {
                // This longer label names the factory as a whole. Alias returns the separate,
                // shorter "Groundwater".
                return "Arc Hydro Groundwater Tools";
            }
        }
        #endregion
    }
}
