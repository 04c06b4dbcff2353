' Holds the ArcHydroNet configuration: an ApConfig subclass that names its XML settings file and
' defines string constants for the layer (LN_) and field (FN_) names that the tools look up in the
' geodatabase, plus shared form handles and two small enums. Its geoprocessing helpers (dissolve,
' zonal statistics, zonal fill, BuildVat, append, select by location) all follow one pattern. Each
' finds the ArcToolbox extension through the application, fetches a tool by name, fills its
' parameters by position, validates, executes, and then reopens any output by name from a
' workspace. The other methods are geometry and raster utilities: cell indexing, snapping a pour
' point to a neighbouring data cell, finding an interior point of a polygon, in-memory joins and
' pixel-type checks. Most errors are caught inside each method and reported through a ByRef
' message, a False result or a Nothing result rather than being rethrown.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.APWR.ApHydro


''' <summary>
''' Every instance passes the same configuration file name to ApConfig, so all instances share one
''' settings source. The helper methods are instance members, so callers need an ApConfigHydro
''' object to use them.
''' </summary>
Public Class ApConfigHydro : Inherits ApConfig
#Region "Constants"
    ''' <summary>
    ''' The constructor passes this name to the ApConfig base constructor, and no other member of
    ''' this class sets the configuration file name.
    ''' </summary>
    Public Const XML_CONFIG As String = "ArcHydroTools.xml"

    Public Const K_ApCatName As String = "ArcHydroNet"

    ''' <summary>
    ''' These form references are Shared, so each one holds at most one form of its type for all
    ''' ApConfigHydro instances together. Code can find an open form through the class rather than
    ''' through an instance. Nothing in this class assigns or clears them.
    ''' </summary>
    Public Shared FRM_SINKLSELECTION As frmSinkSelection
    Public Shared FRM_SINKBURN As frmSinkBurn
    Public Shared FRM_PRESCREEN As frmSinkPreScreen
    Public Shared FRM_MAINFLOWPATH As frmMainFlowPath
    Public Shared FRM_DSSEXPORT As frmDSSExport
    Public Shared FRM_DSSIMPORT As frmDSSImport

    ''' <summary>
    ''' Its value is the same as LN_BASINLENGTH, so one string serves as a key name here and as a
    ''' dataset name there. Changing one constant does not change the other.
    ''' </summary>
    Public Const K_FNode_BasinLength As String = "BasinLength"
    Public Const K_CostGridPower As String = "CostGridPower"

    '-------- Layer Names from ArcHydro record --------------- 
    '-------- This list needs to be updated whenever the core geodatabase it changed ----------------- 

    Public Const LN_PROJECTAREA As String = "ProjectArea"
    ''' <summary>
    ''' Each LN_ value is a dataset name. A lookup by name succeeds only if the value matches the
    ''' stored table, feature class or raster name exactly.
    ''' </summary>
    Public Const LN_PROJECTPOINT As String = "ProjectPoint"
    Public Const LN_BATCHPOLYGON As String = "BatchPolygon"
    Public Const LN_DEM As String = "DEM"
    Public Const LN_FILLDEM As String = "FillDEM"
    Public Const LN_PREFILLDEM As String = "PreFillDEM"
    Public Const LN_SINK As String = "Sink"
    Public Const LN_SINKLINK As String = "SinkLink"
    Public Const LN_SINKWATERSHED As String = "SinkWatershed"
    Public Const LN_RAWDEM As String = "RawDEM"
    Public Const LN_BASINLENGTHGRID As String = "BasinLengthGrid"
    ''' <summary>
    ''' The constant's name and its value differ: LN_SINKBURNDEM resolves to the dataset name
    ''' LevelDEM. Search for the value as well as the constant when tracing where this dataset is
    ''' read or written.
    ''' </summary>
    Public Const LN_SINKBURNDEM As String = "LevelDEM"
    Public Const LN_HYDRODEM As String = "HydroDEM"
    Public Const LN_FLOWDIRGRID As String = "FlowDirGrid"
    Public Const LN_FLOWDIRRAWGRID As String = "RawFlowDir"
    Public Const LN_FLOWDIRFILLGRID As String = "FillFlowDir"
    Public Const LN_FLOWDIRBOWLGRID As String = "BowlFlowDir"
    Public Const LN_FLOWACCGRID As String = "FlowAccGrid"
    Public Const LN_STREAMGRID As String = "StreamGrid"
    Public Const LN_LINKGRID As String = "LinkGrid"
    Public Const LN_STREAMLINKGRID As String = "StreamLink"
    Public Const LN_CATCHMENTGRID As String = "CatchmentGrid"
    Public Const LN_RIVER As String = "River"
    Public Const LN_HYDRORIVER As String = "HydroRiver"
    Public Const LN_HYDROLINKGRID As String = "HydroLinkGrid"
    Public Const LN_Profile As String = "Line2Profile"
    Public Const LN_ROUTE_MUSK_CUNGE As String = "Route_MuskingumCunge"

    Public Const LN_BASINHEADER As String = "BasinHeader"
    Public Const LN_CATCHMENT As String = "Catchment"
    Public Const LN_ADJOINTCATCHMENT As String = "AdjointCatchment" 'feature class to represent traced up area for the outlet of subbasin. It is used for deranged subbasin but may have other applications. 
    Public Const LN_SUBBASINPOINT As String = "SubbasinPoint" 'this is the centroid gerated inside each subbasin for subbasin processing, not the draining junction/pour points
    Public Const LN_SUBBASIN As String = "Subbasin"
    Public Const LN_DRAINAGEAREA As String = "DrainageArea"
    Public Const LN_DRAINAGELINE As String = "DrainageLine"
    Public Const LN_WATERSHED As String = "Watershed"
    Public Const LN_WATERSHEDPOINT As String = "WatershedPoint"
    Public Const LN_DRAINAGELINE3D As String = "DrainageLine3D"
    Public Const LN_STREAM As String = "Stream"
    Public Const LN_LAKE As String = "Lake"
    Public Const LN_EDITPOINTS As String = "EditPoints"
    Public Const LN_STRSLPDEM As String = "StrSlpDEM"

    Public Const LN_HYDRORIVERPOINTS As String = "HydroRiverPoints"
    Public Const LN_MAINFLOWPATH As String = "MainFlowPath"
    Public Const LN_NHDFLOWLINE As String = "NHDFlowline"
    Public Const LN_NHDFLOW As String = "NHDFlow"


    Public Const LN_CENTROID As String = "Centroid"
    Public Const LN_LOGESTFLOWPATH As String = "LongestFlowpath"
    Public Const LN_CENTROIDALLOGESTFLOWPATH As String = "CentroidalLongestFlowpath"

    Public Const LN_TEMPPOLYGRID As String = "TempPolyGrid"
    Public Const LN_TEMPPOINT As String = "TempPoint"

    Public Const LN_HISTORYTABLE As String = "HMSHISTORY"

    Public Const LN_CNGRID As String = "CNGrid"
    Public Const LN_RAINFALL2YR As String = "Rainfall2Yr"
    Public Const LN_RAINFALLDESIGN As String = "RainfallDesign"
    Public Const LN_SLOPE As String = "Slope"

    Public Const LN_HMSJUNCTION As String = "HMSJunction"
    Public Const LN_HMSNODE As String = "HMSNode"
    Public Const LN_HMSLINK As String = "HMSLink"


    Public Const LN_CNLOOKUP As String = "CNLookup"
    Public Const LN_SOILLUPOLY As String = "SoilLUPoly"
    Public Const LN_STYPE_LUSE_CN As String = "SoilLUCNGrid" 'not in data model
    Public Const LN_CNSTAT As String = "CNStat"

    Public Const LN_FLOW_BREAKPOINTS As String = "FlowBreakPoints"

    Public Const LN_BATCHPOINT As String = "BatchPoint"

    Public Const LN_POINTSOURCE As String = "PointSource"

    Public Const LN_OUTLETPOINT As String = "OutletPoint"
    ''' <summary>
    ''' LN_FLOWLENGTH and FN_FLOWLENGTH share the value FlowLength; one names a dataset and the
    ''' other a field.
    ''' </summary>
    Public Const LN_FLOWLENGTH As String = "FlowLength"
    Public Const LN_FLOWPATH As String = "FlowPath"
    Public Const LN_FLOWLSPLIT As String = "FlowSplit"

    Public Const LN_HRAP As String = "HRAP_Alb"
    Public Const LN_SHG As String = "SHG_Layer"
    Public Const LN_MODCLARKINTERSECT As String = "ModClarkIntersect"
    Public Const LN_SUBBASINPROJ As String = "SubbasinProj"
    Public Const LN_NEXRAD As String = "NexradPoly"

    Public Const LN_BASINLENGTHPOINT As String = "BasinLengthPoint"
    ''' <summary>
    ''' This has the same string as K_FNode_BasinLength above, so the two constants are
    ''' interchangeable in value but not in meaning.
    ''' </summary>
    Public Const LN_BASINLENGTH As String = "BasinLength"

    Public Const LN_SINKPOLY As String = "SinkPoly"
    Public Const LN_SINKPOINT As String = "SinkPoint"

    Public Const LN_DEPRDRAINAGEPOLY As String = "DepressionDArea"
    Public Const LN_SINKDRAINAGEPOLY As String = "SinkDArea"
    Public Const LN_DEPRPOLY As String = "Depression"
    Public Const LN_DERANGEDPOLYGON As String = "DerangedPoly"
    Public Const LN_EXTERNALWALLPOLY As String = "ExtWallPoly"

    '-------- Field Names from ArcHydro record --------------- 
    '-------- This list needs to be updated whenever the geodatabase fild is changed ----------------- 
    Public Const FN_ISHEAD As String = "ISHEAD"
    ''' <summary>
    ''' The IsDone enum below names these codes (0 not done, 1 done, -1 failed). Comparing against
    ''' the enum values keeps callers in step with this field.
    ''' </summary>
    Public Const FN_ISDONE As String = "IsDone" '-1=failed, otherwise successful
    Public Const FN_NAME As String = "Name"
    Public Const FN_TYPE As String = "Type"
    Public Const FN_ELEMTYPE As String = "HyElemType"
    Public Const FN_DESC As String = "Description"
    Public Const FN_HYDROID As String = "HydroID"
    Public Const FN_JUNCTIONID As String = "JunctionID"  'previous name ORIG_ID
    Public Const FN_LINKTYPE As String = "LinkType"
    Public Const FN_SCHEMAROLE As String = "SchemaRole" 'user configurable field
    Public Const FN_FROMNODEID As String = "FromNodeID"  'previous name FROM_N
    Public Const FN_TONODEID As String = "ToNodeID" ' previous name TO_N
    Public Const FN_FROMELEV As String = "FromElev"
    Public Const FN_TOELEV As String = "ToElev"
    Public Const FN_ELEVOLD As String = "ElevOld"
    Public Const FN_ELEVNEW As String = "ElevNew"
    Public Const FN_SRCTYPE As String = "SrcType"
    Public Const FN_FEATUREID As String = "FeatureID"  ' previous name ORIG_ID
    Public Const FN_CANVASX As String = "CanvasX"
    Public Const FN_CANVASY As String = "CanvasY"
    Public Const FN_FROMCANVASX As String = "FromCanvasX"
    Public Const FN_FROMCANVASY As String = "FromCanvasY"
    Public Const FN_PROJECTID As String = "ProjectID"
    Public Const FN_ISREMOVED As String = "IsRemoved"
    Public Const FN_ISINTERACTIVE As String = "IsInteractive"

    Public Const FN_RIVERLENGTH As String = "RivLen"  'river length
    Public Const FN_LENGTHINMILE As String = "LengthMi"
    Public Const FN_ENDPOINTS_SLOPE As String = "Slp"

    Public Const FN_USELEVATION As String = "ElevUP" 'elevation at upstream end
    Public Const FN_DSELEVATION As String = "ElevDS" 'elevation at downstream end
    Public Const FN_ELEVATION As String = "Elevation"
    Public Const FN_GRIDID As String = "GridID"
    Public Const FN_DRAINID As String = "DrainID" 'there is a reference from raster grid to catchment
    Public Const FN_NEXTDOWNID As String = "NextDownID"  'previous name DS_NODEID
    Public Const FN_FROMNODE As String = "FROM_NODE" 'required for stream and hydro river network
    Public Const FN_TONODE As String = "TO_NODE" 'required for stream and hydro river network
    ''' <summary>
    ''' FN_DRAINAREA and FN_DRAINAGEAREA, in the depression group, both resolve to DrainArea, so
    ''' either constant addresses the same field.
    ''' </summary>
    Public Const FN_DRAINAREA As String = "DrainArea"
    Public Const FN_LENGTHDOWN As String = "LengthDown"
    Public Const FN_RANK As String = "RANK"  'required for stream and hydro river network
    Public Const FN_LONGESTFLOWLENGTH As String = "LongestFL"
    Public Const FN_CENTROIDALFLOWLENGTH As String = "CentroidalFL"
    Public Const FN_HYDROIDORG As String = "HIDORG"
    Public Const FN_HYDROIDNEW As String = "HIDNEW"
    Public Const FN_STATUS As String = "STATUS"
    Public Const FN_DATETIME As String = "DATETIME"

    Public Const FN_CN As String = "BasinCN"
    Public Const FN_SOILCODE As String = "SoilCode"
    Public Const FN_LANDUSE_SOIL As String = "LUSoil"
    Public Const FN_DOWNELEMID As String = "DownElemID"  'previous name DS_NODEID
    Public Const FN_RAINFALL2YR As String = "Rain2Yr"
    Public Const FN_RAINFALLDESIGN As String = "RainDesign"
    Public Const FN_BASINSLOPE As String = "BasinSlope"
    Public Const FN_CHANNELSHAPE As String = "ChnShape"
    Public Const FN_CHANNELSHAPEMUSK As String = "ChnShapeMusk"
    Public Const FN_CHANNELSHAPEKINE As String = "ChnShapeKine"
    Public Const FN_CHANNELWIDTH As String = "ChnWidth"
    Public Const FN_CHANNELSLOPE As String = "ChnSdSlp"
    Public Const FN_CHANNELN As String = "ChnManN"
    Public Const FN_BASINLAG As String = "BasinLag"
    Public Const FN_LAGMETHOD As String = "LagMethod"
    Public Const FN_TC As String = "Tc"
    Public Const FN_PCTIMP As String = "PctImp"
    Public Const FN_INITABST As String = "InitAbst"
    Public Const FN_LOSSMET As String = "LossMet"
    Public Const FN_TRANSMET As String = "TransMet"
    Public Const FN_BASEFLOWTYPE As String = "BaseMet"

    Public Const FN_LASTDATE As String = "LastDate"
    Public Const FN_LASTTIME As String = "LastTime"
    Public Const FN_VERSION As String = "Version"

    Public Const FN_ROUTEMET As String = "RouteMet"

    Public Const FN_LANDUSE As String = "LandUse"
    Public Const FN_PCTA As String = "PctA"
    Public Const FN_PCTB As String = "PctB"
    Public Const FN_PCTC As String = "PctC"
    Public Const FN_PCTD As String = "PctD"
    Public Const FN_A As String = "A"
    Public Const FN_B As String = "B"
    Public Const FN_C As String = "C"
    Public Const FN_D As String = "D"

    Public Const FN_VALUE As String = "LUValue"
    Public Const FN_CUM_AREA As String = "CumArea"
    Public Const FN_PCT_AREA As String = "PctArea"

    'flowpath 
    Public Const FN_SHEET_SLOPE As String = "ShSlp"
    Public Const FN_CONSHEET_SLOPE As String = "ConShSlp"
    Public Const FN_CHANNEL_SLOPE As String = "ChSlp"
    Public Const FN_SHEET_LENGTH As String = "ShLength"
    Public Const FN_CONSHEET_LENGTH As String = "ConShLength"
    Public Const FN_CHANNEL_LENGTH As String = "ChLength"

    'raster delineation
    Public Const FN_BATCHDONE As String = "BatchDone"
    Public Const FN_SNAPON As String = "SnapOn"
    Public Const FN_DEF_TRANS As String = "DefTransMet"
    Public Const FN_DEF_LOSS As String = "DefLossMet"
    Public Const FN_DEF_BASEFLOW As String = "DefBFlowType"
    Public Const FN_DEF_ROUTE As String = "DefRouteMet"
    Public Const FN_PROJ_UNIT As String = "ProjUnit"

    'schematics
    'point source
    Public Const FN_CELLX As String = "Cell_X"
    Public Const FN_CELLY As String = "Cell_Y"
    Public Const FN_HRAPX As String = "HRAP_X"
    Public Const FN_HRAPY As String = "HRAP_Y"
    Public Const FN_CELLID As String = "Cell_ID"
    Public Const FN_CELLAREA As String = "Cell_Area"
    Public Const FN_WSHSHGID As String = "WshShgId"
    Public Const FN_MODAREA As String = "Mod_Area"
    Public Const FN_FLOWLENGTH As String = "FlowLength"
    Public Const FN_GRIDVALUE As String = "Value"
    Public Const FN_GRIDMEAN As String = "Mean"
    Public Const FN_ONRIVER As String = "OnRiver"
    Public Const FN_DESCRIPT As String = "DESCRIPTION"

    'depression
    Public Const FN_FILLDEPTH As String = "FillDepth"
    Public Const FN_FILLAREA As String = "FillArea"
    Public Const FN_FILLVOLUME As String = "FillVolume"
    Public Const FN_DRAINAGEAREA As String = "DrainArea"
    Public Const FN_ISSINK As String = "IsSink"
    Public Const FN_BOTTOMELEV As String = "BottomElev"
    Public Const FN_FILLELEV As String = "FillElev"
    Public Const FN_LEVELELEV As String = "LevelElev"
    Public Const FN_SINKID As String = "SinkID"
    Public Const FN_DEPRID As String = "DeprID"

    Public Const FN_LINKID As String = "LinkID" 'NHD
    Public Const FN_COMID As String = "ComID" 'NHD
    Public Const FN_GRIDCODE As String = "GRID_CODE" 'NHD
    Public Const FN_FROMCOMID As String = "FROMCOMID" 'NHD
    Public Const FN_TOCOMID As String = "TOCOMID" 'NHD

#End Region

    ''' <summary>
    ''' The value is declared as an Integer, so it holds a whole number of meters. For example, a
    ''' length of 3218 meters divided by it gives exactly 2.0 miles.
    ''' </summary>
    Public Const K_METERSINMILE As Integer = 1609
    Public Const K_SNAPTOLERANCENUMCELLS As String = "SnapToleranceNumCells"
    Public Const K_DELINEATEFROMMULTIPLEINLETSOUTLETS As String = "DelineatefromMultipleInletsOutlets"

#Region "Object List"


    Public Const FN_OBJECTID As String = "ObjectID"

    'time series
    Public Const FN_TSTYPEID As String = "TSTypeID"
    Public Const FN_TSDATETIME As String = "TSDateTime"
    Public Const FN_TSVALUE As String = "TSValue"
    Public Const FN_HYDROCODE As String = "HydroCode"
    Public Const FN_PIXELID As String = "PixelID"
    Public Const FN_TSDATETIMEDBL As String = "TSDATETIME_DBL"
    Public Const FN_DSSTSID As String = "DSSTSID"
    Public Const FN_PATHNAME As String = "PathName"
    Public Const FN_DSSFILE As String = "DSSFile"
    Public Const FN_A_PART As String = "A_Part"
    Public Const FN_B_PART As String = "B_Part"
    Public Const FN_C_PART As String = "C_Part"
    Public Const FN_D_PART As String = "D_Part"
    Public Const FN_E_PART As String = "E_Part"
    Public Const FN_F_PART As String = "F_Part"
    Public Const FN_SUNITS As String = "sUnits"
    Public Const FN_STYPE As String = "sType"
    Public Const FN_SDTYPE As String = "sDType"
    Public Const FN_SBTIME As String = "sBTime"
    Public Const FN_FEATURECOD As String = "FeatureCod"
    Public Const FN_VARIABLE As String = "Variable"
    Public Const FN_UNITS As String = "Units"
    Public Const FN_ISREGULAR As String = "IsRegular"
    Public Const FN_TSINTERVAL As String = "TSInterval"
    Public Const FN_DATATYPE As String = "DataType"
    Public Const FN_ORIGIN As String = "Origin"
    ''' <summary>
    ''' These time-series dataset names use the LN_ prefix even though they sit among field names.
    ''' LN_TIMESERIES resolves to TSTABLE, so the constant name and the stored name do not match.
    ''' </summary>
    Public Const LN_DSSTSCATALOG As String = "DSSTSCATALOG"
    Public Const LN_TSTYPEINFO As String = "TSTYPEINFO"
    Public Const LN_TIMESERIES As String = "TSTABLE"
    Public Const LN_TSLAYER As String = "TSLAYER"

    ''' <summary>
    ''' All arguments are optional, so New() builds an instance with no application, no log and the
    ''' log handle ApN. XML_CONFIG and the trailing empty string are fixed; only the application,
    ''' the log flag and the log handle come from the caller.
    ''' </summary>
    Public Sub New(Optional ByVal m_app As ESRI.ArcGIS.Framework.IApplication = Nothing, Optional ByVal bCreateLog As Boolean = False, Optional ByVal LogFileHd As String = "ApN")
        MyBase.New(m_app, XML_CONFIG, bCreateLog, LogFileHd, "")
        'm_app is already set in the base class
        If Not m_app Is Nothing Then
            m_app = m_app
        End If
    End Sub

#End Region

    'enum below can be changed based on programming convention. Check with database designer about the type, length and intial value
    Public Enum IsDone
        ''' <summary>
        ''' These integers are what get compared with stored field values. They must stay 0, 1 and
        ''' -1 to agree with the codes noted on FN_ISDONE.
        ''' </summary>
        NotDone = 0
        Done = 1
        Failed = -1
    End Enum

    'list of source type values/options, should be check with the database designer
    Public Enum SrcType
        ''' <summary>
        ''' Outlet is 0 and Inlet is 1. New members must not reuse either value, or existing records
        ''' would be read as the new member.
        ''' </summary>
        Outlet = 0
        Inlet = 1
    End Enum

#Region "Private Functions"

    ''' <summary>
    ''' Reads every feature through a cursor with no filter and lets DataStatistics compute
    ''' statistics on the named field, then copies out only Minimum and Maximum. If the field is
    ''' missing or not numeric, or any call throws, the exception is swallowed. In that case
    ''' fieldMin and fieldMax keep whatever the caller passed in, so callers should seed them with
    ''' values they can recognise. The cursor is released in Finally whether or not the statistics
    ''' succeed.
    ''' </summary>
    Public Sub GetNumericFieldMinMax(ByVal featureClass As IFeatureClass, ByVal fieldName As String, ByRef fieldMin As Double, ByRef fieldMax As Double)
        Dim pCursor As IFeatureCursor = Nothing
        Try
            Dim pDatasta As IDataStatistics

            pDatasta = New DataStatistics
            ' Nothing as the query filter selects all rows. True asks for a recycling cursor,
            ' which suffices because rows are only read for statistics and not kept.
            pCursor = featureClass.Search(Nothing, True)
            pDatasta.Cursor = pCursor
            pDatasta.Field = fieldName
            ' The statistics are computed only when Statistics is read on the next lines, so
            ' Cursor and Field must be set first. SimpleStats limits the work to basic statistics,
            ' which is enough for the minimum and maximum.
            pDatasta.SimpleStats = True

            Dim pStatres As IStatisticsResults
            pStatres = pDatasta.Statistics

            fieldMin = pStatres.Minimum
            fieldMax = pStatres.Maximum
        Catch ex As Exception
        Finally
            ' Releasing the COM cursor here frees the underlying database cursor right away
            ' instead of waiting for .NET garbage collection.
            If Not pCursor Is Nothing Then Marshal.ReleaseComObject(pCursor)
        End Try

    End Sub

    ''' <summary>
    ''' Shrinks the polygon inward by buffDist and tries candidates in order: the centroid of the
    ''' shrunk shape if that shape contains it; otherwise the nearest point on its boundary to that
    ''' centroid, if contained; otherwise its label point, which is used without a further test. A
    ''' positive buffDist keeps the result at least that far inside the original outline. If any
    ''' call throws, for example because the buffer leaves nothing, the exception is swallowed and
    ''' Nothing is returned.
    ''' </summary>
    Public Function GetCentroidWithinPoly(ByVal polyFeature As IFeature, ByVal buffDist As Double) As IPoint
        Try
            Dim pPonit As IPoint
            Dim polyArea As IArea
            Dim bExtend As Boolean
            Dim geometry As IGeometry
            Dim pOutPoint As IPoint
            Dim pCurve As ICurve
            Dim rightPart As Double
            Dim bIsRightSide As Boolean
            Dim distanceFrom As Double

            Dim pOp As ITopologicalOperator
            ' ShapeCopy returns a separate geometry, so buffering it does not change the feature's
            ' stored shape.
            pOp = polyFeature.ShapeCopy
            ' Negating buffDist makes the buffer shrink inward; for example, a buffDist of 10
            ' pulls every edge 10 units toward the interior.
            geometry = pOp.Buffer(-buffDist)

            polyArea = geometry
            pOutPoint = polyArea.Centroid

            Dim rel As IRelationalOperator
            rel = geometry
            ' A concave shape such as a U or a crescent can have its centroid outside itself; that
            ' is when this fallback runs.
            If Not rel.Contains(pOutPoint) Then
                pCurve = geometry
                pPonit = New Point
                ' Projects the centroid onto the boundary of the shrunk polygon without extending
                ' segments, and pPonit receives the closest boundary point. A point lying exactly
                ' on a boundary is not in the interior, so Contains is tested again afterwards.
                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pOutPoint, bExtend, pPonit, _
                                rightPart, distanceFrom, bIsRightSide)
                pOutPoint = pPonit
                rel = geometry
                If Not rel.Contains(pOutPoint) Then
                    ' The label point is the last resort and is returned without a containment
                    ' check.
                    pOutPoint = polyArea.LabelPoint
                End If
            End If

            GetCentroidWithinPoly = pOutPoint
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Runs Dissolve_management on sInputName, grouping by dissolveField, into sdissolveName, then
    ''' wraps the new feature class in a fresh feature layer. The layer is not added to any map
    ''' here. Both dataset names are joined to pWSTemp.PathName with a backslash, so pass bare
    ''' names, not paths. Any failure returns Nothing; sMsg holds a description only when the tool
    ''' itself reported an error message.
    ''' </summary>
    Public Function DissolveFeaturesGP(ByVal pApp As IApplication, ByVal sInputName As String, ByVal sdissolveName As String, ByVal pWSTemp As IWorkspace, ByVal dissolveField As String, ByRef sMsg As String) As IFeatureLayer
        ' From here on, any runtime error jumps to ErrHandler, which falls straight through to End
        ' Function, so the result stays Nothing.
        On Error GoTo ErrHandler
        ' lEvent records how far the method got, from 1 after finding the extension to 8 before
        ' reopening the output; nothing in this method reads it.
        Dim lEvent As Long
        Dim pArcToolbox As IArcToolbox
        Dim pArcToolboxExtension As IArcToolboxExtension
        Dim pGpDataType As IGPDataType
        Dim pDEGeoDataset As IGeoDataset
        Dim pGpMessage As IGPMessage
        Dim pGPMessages As IGPMessages

        lEvent = 0
        Dim pUID As New UID
        sMsg = ""

        Dim pFeatureLayer As IFeatureLayer
        ' The toolbox, and through it every named tool, is reached via this extension object of
        ' the running application.
        pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

        lEvent = 1
        pArcToolboxExtension = pApp.FindExtensionByCLSID(pUID)
        lEvent = 2
        pArcToolbox = pArcToolboxExtension.ArcToolbox
        Dim pGpTool As IGPTool
        lEvent = 3
        pGpTool = pArcToolbox.GetToolbyNameString("Dissolve_management")

        Dim pParameters As IArray
        Dim pParam As IGPParameter
        Dim pParamEdit As IGPParameterEdit
        lEvent = 4
        ' ParameterInfo is the tool's ordered parameter list. Dissolve takes the input features at
        ' index 0, the output at 1 and the dissolve field at 2, so the indexes must follow the
        ' tool's own order.
        pParameters = pGpTool.ParameterInfo
        pParam = pParameters.Element(0)
        pParamEdit = pParam
        pGpDataType = pParam.DataType
        ' CreateValue converts text into the parameter's own data type, which is why every
        ' argument is supplied as a string.
        pParamEdit.Value = pGpDataType.CreateValue(pWSTemp.PathName & "\" & sInputName)
        pParam = pParameters.Element(1)
        pParamEdit = pParam
        pGpDataType = pParam.DataType
        pParamEdit.Value = pGpDataType.CreateValue(pWSTemp.PathName & "\" & sdissolveName)

        pParam = pParameters.Element(2)
        pParamEdit = pParam
        pGpDataType = pParam.DataType
        pParamEdit.Value = pGpDataType.CreateValue(dissolveField)

        lEvent = 5
        ' Validate with True updates the parameter values. Only the message at index 0 is
        ' inspected, and a nonzero ErrorCode there stops the method before execution.
        pGPMessages = pGpTool.Validate(pParameters, True, Nothing)                'validate parameters

        pGpMessage = pGPMessages.GetMessage(0)
        If Not pGpMessage Is Nothing Then
            If Not (pGpMessage.ErrorCode = 0) Then
                sMsg = "Could not dissolve the Polygon: " & pGpMessage.Description & "."
                GoTo ErrHandler
            End If
        End If

        lEvent = 6
        ' Execute writes its messages into the same messages object, so index 0 is read again
        ' afterwards to detect a failed run.
        pGpTool.Execute(pParameters, Nothing, Nothing, pGPMessages)

        lEvent = 7
        pGpMessage = pGPMessages.GetMessage(0)
        If Not pGpMessage Is Nothing Then
            If Not (pGpMessage.ErrorCode = 0) Then
                sMsg = "Could not dissolve the Polygon: " & pGpMessage.Description & "."
                GoTo ErrHandler
            End If
        End If

        Dim pUtil As New ApFramework9.ApUtilsGen
        lEvent = 8
        ' The output is reopened by name through ApUtilsGen from pWSTemp, the same workspace the
        ' output path was built from, rather than taken from the tool. The first three arguments
        ' are passed as blanks.
        pDEGeoDataset = pUtil.GetDatasetByName(0, "", "", sdissolveName, esriDatasetType.esriDTFeatureClass, pWSTemp)
        pFeatureLayer = New FeatureLayer
        ' The geodataset is assigned as the layer's feature class; the dissolve output must
        ' therefore be a feature class.
        pFeatureLayer.FeatureClass = pDEGeoDataset


        DissolveFeaturesGP = pFeatureLayer
        Exit Function

' Reached both by runtime errors and by the GoTo after a tool error. No cleanup runs, and the
' function result is left at Nothing.
ErrHandler:


    End Function

    ''' <summary>
    ''' Runs ZonalStatistics_sa with the zone raster, zone field, value raster, output, statistic
    ''' type and NoData option at indexes 0 to 5, then opens the output raster by name from pWSTemp.
    ''' Unlike DissolveFeaturesGP, only the output name gets the workspace path prefix; the zone and
    ''' value inputs are passed as given. Failures return Nothing: a tool error leaves the tool's
    ''' description in sMsg, while an exception replaces sMsg with generic text.
    ''' </summary>
    Public Function ZonalStatisticsGP(ByVal papp As IApplication, ByVal sZoneRasterName As String, _
                ByVal sValueName As String, ByVal sValueRasterName As String, _
                ByVal sOutputRasterName As String, _
                ByVal sStatsType As String, ByVal sNoDataValue As String, _
                ByVal pWSTemp As IWorkspace, ByRef sMsg As String) As IGeoDataset

        Try
            Dim lEvent As Long
            Dim pArcToolbox As IArcToolbox
            Dim pArcToolboxExtension As IArcToolboxExtension
            Dim pGpDataType As IGPDataType
            Dim pDEGeoDataset As IGeoDataset
            Dim pGpMessage As IGPMessage
            Dim pGPMessages As IGPMessages

            lEvent = 0
            Dim pUID As New UID
            sMsg = ""

            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            lEvent = 1
            pArcToolboxExtension = papp.FindExtensionByCLSID(pUID)
            lEvent = 2
            pArcToolbox = pArcToolboxExtension.ArcToolbox
            Dim pGpTool As IGPTool
            lEvent = 3
            pGpTool = pArcToolbox.GetToolbyNameString("ZonalStatistics_sa")

            Dim pParameters As IArray
            Dim pParam As IGPParameter
            Dim pParamEdit As IGPParameterEdit
            lEvent = 4
            pParameters = pGpTool.ParameterInfo
            pParam = pParameters.Element(0)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(sZoneRasterName)
            pParam = pParameters.Element(1)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(sValueName)
            pParam = pParameters.Element(2)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(sValueRasterName)
            pParam = pParameters.Element(3)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(pWSTemp.PathName & "\" & sOutputRasterName)
            pParam = pParameters.Element(4)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(sStatsType)
            pParam = pParameters.Element(5)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            ' sNoDataValue is converted by CreateValue like the other arguments, so it must be
            ' text the tool accepts for this parameter.
            pParamEdit.Value = pGpDataType.CreateValue(sNoDataValue)

            lEvent = 5
            pGPMessages = pGpTool.Validate(pParameters, True, Nothing)                'validate parameters

            pGpMessage = pGPMessages.GetMessage(0)
            If Not pGpMessage Is Nothing Then
                If Not (pGpMessage.ErrorCode = 0) Then
                    sMsg = "Could not perform Zonal Statistics: " & pGpMessage.Description & "."
                    ' Exit Function returns the default result, Nothing, with sMsg already set.
                    ' The empty Finally block still runs.
                    Exit Function
                End If
            End If

            lEvent = 6
            pGpTool.Execute(pParameters, Nothing, Nothing, pGPMessages)

            lEvent = 7
            pGpMessage = pGPMessages.GetMessage(0)
            If Not pGpMessage Is Nothing Then
                If Not (pGpMessage.ErrorCode = 0) Then
                    sMsg = "Could not perform Zonal Statistics: " & pGpMessage.Description & "."
                    Exit Function
                End If
            End If
            Dim pUtil As New ApFramework9.ApUtilsGen
            lEvent = 8
            ' The output is opened as a raster dataset type, so it must exist in pWSTemp under
            ' exactly sOutputRasterName.
            pDEGeoDataset = pUtil.GetDatasetByName(0, "", "", sOutputRasterName, esriDatasetType.esriDTRasterDataset, pWSTemp)

            ZonalStatisticsGP = pDEGeoDataset
        Catch ex As Exception
            sMsg = "Could not perform Zonal Statistics."
            Return Nothing
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Uses the same validation, return and error rules as ZonalStatisticsGP, but runs ZonalFill_sa
    ''' with the zone raster at index 0, the value raster at 1 and the output path at 2. The result
    ''' is the output reopened as a raster dataset from pWSTemp.
    ''' </summary>
    Public Function ZonalFillGP(ByVal papp As IApplication, _
                                ByVal sZoneRasterName As String, _
                                ByVal sValueRasterName As String, _
                                ByVal sOutputRasterName As String, _
                                ByVal pWSTemp As IWorkspace, _
                                ByRef sMsg As String) As IGeoDataset

        Try
            Dim lEvent As Long
            Dim pArcToolbox As IArcToolbox
            Dim pArcToolboxExtension As IArcToolboxExtension
            Dim pGpDataType As IGPDataType
            Dim pDEGeoDataset As IGeoDataset
            Dim pGpMessage As IGPMessage
            Dim pGPMessages As IGPMessages

            lEvent = 0
            Dim pUID As New UID
            sMsg = ""

            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            lEvent = 1
            pArcToolboxExtension = papp.FindExtensionByCLSID(pUID)
            lEvent = 2
            pArcToolbox = pArcToolboxExtension.ArcToolbox
            Dim pGpTool As IGPTool
            lEvent = 3
            pGpTool = pArcToolbox.GetToolbyNameString("ZonalFill_sa")

            Dim pParameters As IArray
            Dim pParam As IGPParameter
            Dim pParamEdit As IGPParameterEdit
            lEvent = 4
            pParameters = pGpTool.ParameterInfo
            pParam = pParameters.Element(0)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(sZoneRasterName)
            pParam = pParameters.Element(1)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(sValueRasterName)
            pParam = pParameters.Element(2)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(pWSTemp.PathName & "\" & sOutputRasterName)


            lEvent = 5
            pGPMessages = pGpTool.Validate(pParameters, True, Nothing)                'validate parameters

            pGpMessage = pGPMessages.GetMessage(0)
            If Not pGpMessage Is Nothing Then
                If Not (pGpMessage.ErrorCode = 0) Then
                    sMsg = "Could not perform Zonal Fill: " & pGpMessage.Description & "."
                    Exit Function
                End If
            End If

            lEvent = 6
            pGpTool.Execute(pParameters, Nothing, Nothing, pGPMessages)

            lEvent = 7
            pGpMessage = pGPMessages.GetMessage(0)
            If Not pGpMessage Is Nothing Then
                If Not (pGpMessage.ErrorCode = 0) Then
                    sMsg = "Could not perform Zonal Fill: " & pGpMessage.Description & "."
                    Exit Function
                End If
            End If

            Dim pUtil As New ApFramework9.ApUtilsGen

            lEvent = 8
            pDEGeoDataset = pUtil.GetDatasetByName(0, "", "", sOutputRasterName, esriDatasetType.esriDTRasterDataset, pWSTemp)

            ZonalFillGP = pDEGeoDataset
        Catch ex As Exception
            sMsg = "Could not perform Zonal Fill."
            Return Nothing
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Runs a BuildVat statement for sRasterName through MultiOutputMapAlgebra_sa. There is no
    ''' output dataset to reopen, so True is the only success signal. Validation or execution errors
    ''' return False with the tool's description in sMsg; exceptions return False with generic text.
    ''' </summary>
    Public Function BuildVATGP(ByVal papp As IApplication, _
                                ByVal sRasterName As String, _
                                ByRef sMsg As String) As Boolean

        Try
            Dim lEvent As Long
            Dim pArcToolbox As IArcToolbox
            Dim pArcToolboxExtension As IArcToolboxExtension
            Dim pGpDataType As IGPDataType
            Dim pGpMessage As IGPMessage
            Dim pGPMessages As IGPMessages

            lEvent = 0
            Dim pUID As New UID
            sMsg = ""

            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            lEvent = 1
            pArcToolboxExtension = papp.FindExtensionByCLSID(pUID)
            lEvent = 2
            pArcToolbox = pArcToolboxExtension.ArcToolbox
            Dim pGpTool As IGPTool
            lEvent = 3
            ' This tool evaluates a single map algebra statement string, which is its only
            ' parameter, at index 0.
            pGpTool = pArcToolbox.GetToolbyNameString("MultiOutputMapAlgebra_sa")

            Dim pParameters As IArray
            Dim pParam As IGPParameter
            Dim pParamEdit As IGPParameterEdit
            lEvent = 4
            pParameters = pGpTool.ParameterInfo
            pParam = pParameters.Element(0)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            ' The raster name is inserted into the statement unquoted, so it must be a single
            ' token. For example, a raster named fac produces the statement BuildVat fac
            ' REBUILD_STA.
            pParamEdit.Value = pGpDataType.CreateValue("BuildVat " + sRasterName + " REBUILD_STA")

            lEvent = 5
            pGPMessages = pGpTool.Validate(pParameters, True, Nothing)                'validate parameters

            pGpMessage = pGPMessages.GetMessage(0)
            If Not pGpMessage Is Nothing Then
                If Not (pGpMessage.ErrorCode = 0) Then
                    sMsg = "Could not BuildVAT: " & pGpMessage.Description & "."
                    Return False
                End If
            End If

            lEvent = 6
            pGpTool.Execute(pParameters, Nothing, Nothing, pGPMessages)

            lEvent = 7
            pGpMessage = pGPMessages.GetMessage(0)
            If Not pGpMessage Is Nothing Then
                If Not (pGpMessage.ErrorCode = 0) Then
                    sMsg = "Could not perform BuildVAT: " & pGpMessage.Description & "."
                    Return False
                End If
            End If

            lEvent = 8

            BuildVATGP = True
        Catch ex As Exception
            sMsg = "Could not perform BuildVAT."
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Appends sSourceFCName into sTargetFCName with Append_management, then returns a new feature
    ''' layer on the target, reopened from pWS by sTargetBaseName. The tool receives sTargetFCName
    ''' as given, while the lookup needs the bare sTargetBaseName, so both must refer to the same
    ''' feature class. Error handling matches ZonalStatisticsGP: failures return Nothing, with the
    ''' tool's text or a generic message in sMsg.
    ''' </summary>
    Public Function AppendFeaturesGP(ByVal papp As IApplication, _
                                ByVal sSourceFCName As String, _
                                ByVal sTargetFCName As String, _
                                ByVal sTargetBaseName As String, _
                                ByVal pWS As IWorkspace, _
                                ByRef sMsg As String) As IFeatureLayer

        Try
            Dim lEvent As Long
            Dim pArcToolbox As IArcToolbox
            Dim pArcToolboxExtension As IArcToolboxExtension
            Dim pGpDataType As IGPDataType
            Dim pDEGeoDataset As IGeoDataset
            Dim pGpMessage As IGPMessage
            Dim pGPMessages As IGPMessages

            lEvent = 0
            Dim pUID As New UID
            sMsg = ""

            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            lEvent = 1
            pArcToolboxExtension = papp.FindExtensionByCLSID(pUID)
            lEvent = 2
            pArcToolbox = pArcToolboxExtension.ArcToolbox
            Dim pGpTool As IGPTool
            lEvent = 3
            pGpTool = pArcToolbox.GetToolbyNameString("Append_management")

            Dim pParameters As IArray
            Dim pParam As IGPParameter
            Dim pParamEdit As IGPParameterEdit
            lEvent = 4
            pParameters = pGpTool.ParameterInfo
            pParam = pParameters.Element(0)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(sSourceFCName)
            pParam = pParameters.Element(1)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(sTargetFCName)
            pParam = pParameters.Element(2)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            ' NO_TEST goes to the schema-type parameter, so the source does not need a schema
            ' identical to the target's.
            pParamEdit.Value = pGpDataType.CreateValue("NO_TEST")

            lEvent = 5
            pGPMessages = pGpTool.Validate(pParameters, True, Nothing)                'validate parameters

            pGpMessage = pGPMessages.GetMessage(0)
            If Not pGpMessage Is Nothing Then
                If Not (pGpMessage.ErrorCode = 0) Then
                    sMsg = "Could not append features: " & pGpMessage.Description & "."
                    Exit Function
                End If
            End If

            lEvent = 6
            pGpTool.Execute(pParameters, Nothing, Nothing, pGPMessages)

            lEvent = 7
            pGpMessage = pGPMessages.GetMessage(0)
            If Not pGpMessage Is Nothing Then
                If Not (pGpMessage.ErrorCode = 0) Then
                    sMsg = "Could not append features: " & pGpMessage.Description & "."
                    Exit Function
                End If
            End If
            Dim pUtil As New ApFramework9.ApUtilsGen
            lEvent = 8
            pDEGeoDataset = pUtil.GetDatasetByName(0, "", "", sTargetBaseName, esriDatasetType.esriDTFeatureClass, pWS)
            Dim pFeatureLayer As IFeatureLayer
            pFeatureLayer = New FeatureLayer
            pFeatureLayer.FeatureClass = pDEGeoDataset


            AppendFeaturesGP = pFeatureLayer
        Catch ex As Exception
            sMsg = "Could not append features."
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Selects features in the layer named sInputName that meet overlapType against
    ''' sSelectLayerName, using SelectLayerByLocation_management. The parameter order is input
    ''' layer, relationship, selecting layer. The outcome lives in the layer's selection, not in the
    ''' return value; True means the tool ran without an error at message index 0. An exception
    ''' returns False with msg left empty.
    ''' </summary>
    Public Function SelectFeaturesByLocationGP(ByVal pApp As IApplication, ByVal sInputName As String, ByVal sSelectLayerName As String, _
                                ByVal overlapType As String, ByRef msg As String) As Boolean

        Try
            msg = ""

            Dim pArcToolbox As IArcToolbox
            Dim pArcToolboxExtension As IArcToolboxExtension
            Dim pGpDataType As IGPDataType
            Dim pGpMessage As IGPMessage
            Dim pGPMessages As IGPMessages

            Dim pUID As New UID

            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            pArcToolboxExtension = pApp.FindExtensionByCLSID(pUID)
            pArcToolbox = pArcToolboxExtension.ArcToolbox
            Dim pGPTool As IGPTool
            pGPTool = pArcToolbox.GetToolbyNameString("SelectLayerByLocation_management")

            Dim pParameters As IArray
            Dim pParam As IGPParameter
            Dim pParamEdit As IGPParameterEdit
            pParameters = pGPTool.ParameterInfo
            pParam = pParameters.Element(0)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(sInputName)
            pParam = pParameters.Element(1)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            ' overlapType is the relationship keyword as text. It sits at index 1, between the two
            ' layers, because that is the tool's parameter order.
            pParamEdit.Value = pGpDataType.CreateValue(overlapType)

            pParam = pParameters.Element(2)
            pParamEdit = pParam
            pGpDataType = pParam.DataType
            pParamEdit.Value = pGpDataType.CreateValue(sSelectLayerName)

            pGPMessages = pGPTool.Validate(pParameters, True, Nothing)                'validate parameters

            pGpMessage = pGPMessages.GetMessage(0)
            If Not pGpMessage Is Nothing Then
                If Not (pGpMessage.ErrorCode = 0) Then
                    msg = "Could not validate inputs: " & pGpMessage.Description & "."
                    Return False
                End If
            End If

            pGPTool.Execute(pParameters, Nothing, Nothing, pGPMessages)
            pGpMessage = pGPMessages.GetMessage(0)
            If Not pGpMessage Is Nothing Then
                If Not (pGpMessage.ErrorCode = 0) Then
                    msg = "Could not execute the selection: " & pGpMessage.Description & "."
                    Return False
                End If
            End If

            SelectFeaturesByLocationGP = True
        Catch ex As Exception
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Binds the two rasters to the names R1 and R2 and evaluates the map algebra merge of them,
    ''' returning the resulting raster. The argument order decides which raster is listed first in
    ''' the expression. Exceptions are not caught here and reach the caller.
    ''' </summary>
    Public Function Merge2Rasters(ByVal pRaster1 As IRaster, ByVal pRaster2 As IRaster) As IRaster

        Dim pMapAlgOp As IMapAlgebraOp = New RasterMapAlgebraOp

        'bind rasters with variables
        pMapAlgOp.BindRaster(pRaster1, "R1")


        pMapAlgOp.BindRaster(pRaster2, "R2")

        'build expression
        Merge2Rasters = pMapAlgOp.Execute("merge([R1], [R2])")

    End Function

    ''' <summary>
    ''' Creates an in-memory relationship class named Join between the layer's display table and
    ''' foreignClass. It is keyed on originPK in the layer table and originFK in foreignClass, and
    ''' is then attached to the layer as a left outer join. The relationship class is returned, or
    ''' Nothing if any step throws. primaryLayer is passed ByRef, but only its joins change; the
    ''' reference itself is never reassigned.
    ''' </summary>
    Public Function JoinLayerAndTable(ByRef primaryLayer As IFeatureLayer, ByVal foreignClass As IObjectClass, ByVal cardinality As esriRelCardinality, _
                            ByVal originPK As String, ByVal originFK As String) As IRelationshipClass

        Try

            Dim pGeoFeatureLayer As IGeoFeatureLayer
            Dim pDisplayTable As IDisplayTable
            Dim pRelClass As IMemoryRelationshipClassFactory
            Dim pTable As ITable
            Dim pDisplayRelClass As IDisplayRelationshipClass

            pGeoFeatureLayer = primaryLayer
            pDisplayTable = primaryLayer
            pTable = pDisplayTable.DisplayTable

            pRelClass = New MemoryRelationshipClassFactory 'create a relationship class in memory

            Dim aRelationshipClass As IRelationshipClass
            ' forward and backward are the relationship's path labels, and cardinality is passed
            ' through unchanged.
            aRelationshipClass = pRelClass.Open("Join", pTable, originPK, foreignClass, originFK, "forward", "backward", cardinality)
            'display the related schema information in ArcMap
            pDisplayRelClass = primaryLayer
            ' A left outer join keeps every feature of the layer, including those with no matching
            ' row in foreignClass.
            pDisplayRelClass.DisplayRelationshipClass(aRelationshipClass, esriJoinType.esriLeftOuterJoin)
            '--------------------------------------------------------------
            JoinLayerAndTable = aRelationshipClass
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passing Nothing as the relationship class clears the joins displayed on the layer. The
    ''' method returns False if the layer does not implement IDisplayRelationshipClass or the call
    ''' throws, and True otherwise.
    ''' </summary>
    Public Function RemoveAllJoinsLayer(ByVal featureLayer As IFeatureLayer) As Boolean
        Try
            Dim pDisplayRelClass As IDisplayRelationshipClass
            pDisplayRelClass = featureLayer
            pDisplayRelClass.DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Accepts double, float, signed 16-bit and 32-bit, and unsigned 32-bit pixels, and rejects the
    ''' other listed types. A pixel type not named in any Case leaves the function at its default,
    ''' False, so an unlisted type is rejected until a Case is added. Unsigned 16-bit is rejected
    ''' while unsigned 32-bit is accepted, so a type's answer cannot be inferred from its
    ''' neighbours.
    ''' </summary>
    Public Function RasterPixelTypeSupported(ByVal pRasProps As IRasterProps) As Boolean

        Select Case pRasProps.PixelType
            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_CHAR 'signed 8 bit integer
                RasterPixelTypeSupported = False
            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_COMPLEX
                RasterPixelTypeSupported = False
            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_DCOMPLEX
                RasterPixelTypeSupported = False

            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_DOUBLE 'double precision
                RasterPixelTypeSupported = True
            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_FLOAT ' single precision float
                RasterPixelTypeSupported = True
            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_LONG 'signed 32 bit integer
                RasterPixelTypeSupported = True
            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_SHORT 'signed 16 bit (most DEM uses signed 16 bit)
                RasterPixelTypeSupported = True

            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_U1 'single bit raster
                RasterPixelTypeSupported = False
            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_U2 'unsigned 2 bit integer
                RasterPixelTypeSupported = False
            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_U4 'unsigned 4bit integer
                RasterPixelTypeSupported = False
            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_UCHAR 'unsigned 8 bit integer
                RasterPixelTypeSupported = False
            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_ULONG ' unsigned 32 bit integer
                RasterPixelTypeSupported = True
            Case ESRI.ArcGIS.Geodatabase.rstPixelType.PT_USHORT 'un-signed 16 bit
                RasterPixelTypeSupported = False
        End Select
    End Function

    ''' <summary>
    ''' Converts each point to column and row indexes measured from the grid's top-left corner
    ''' (dXMin, dYMax) and reports True when both pairs match. For example, with origin (1000, 5000)
    ''' and cell size 30, the points (1045, 4970) and (1059, 4941) give columns Fix(45/30) = 1 and
    ''' Fix(59/30) = 1, and rows Fix(30/30) = 1 and Fix(59/30) = 1, so the result is True.
    ''' </summary>
    Public Function CheckSameCell(ByVal dXMin As Double, ByVal dYMax As Double, ByVal pPoint1 As IPoint, ByVal pPoint2 As IPoint, ByVal dCellSize As Double) As Boolean

        Dim dI1, dJ1 As Long
        Dim dI2, dJ2 As Long
        ' Fix truncates toward zero, and Abs turns offsets left of dXMin or above dYMax positive.
        ' So a point 15 units outside the edge gets the same index, 0, as one 15 units inside it.
        ' A zero dCellSize makes the quotient infinite or undefined, and assigning that to a Long
        ' throws.
        dI1 = Fix(Math.Abs((pPoint1.X - dXMin) / dCellSize))
        dJ1 = Fix(Math.Abs((pPoint1.Y - dYMax) / dCellSize))
        dI2 = Fix(Math.Abs((pPoint2.X - dXMin) / dCellSize))
        dJ2 = Fix(Math.Abs((pPoint2.Y - dYMax) / dCellSize))

        If dI1 = dI2 And dJ1 = dJ2 Then
            CheckSameCell = True
        Else
            CheckSameCell = False
        End If

    End Function

    ''' <summary>
    ''' Uses the same index arithmetic as CheckSameCell for a single point and returns the result
    ''' through the ByRef i and j. The String result is assigned only in the Catch, where it carries
    ''' the exception text. A successful call leaves the result as Nothing, so a Nothing result
    ''' signals success.
    ''' </summary>
    Public Function ReturnIJofPixelBlock(ByVal dXMin As Double, ByVal dYMax As Double, ByVal pPoint As IPoint, ByVal dCellSize As Double, ByRef i As Long, ByRef j As Long) As String
        Try
            i = Fix(Math.Abs((pPoint.X - dXMin) / dCellSize))
            j = Fix(Math.Abs((pPoint.Y - dYMax) / dCellSize))
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Probes the eight cells around snapPoint, each one cell size away, by identifying the raster
    ''' layer at each probe and keeping the probes whose map tip is numeric. It then moves snapPoint
    ''' to the kept probe nearest curvePoint. The centre cell itself is never tested. If no
    ''' neighbour is numeric, snapPoint stays unchanged and the method still returns True; False
    ''' comes only from an exception.
    ''' </summary>
    Public Function SnapToClosestCellWithinPoly(ByRef snapPoint As IPoint, ByVal curvePoint As IPoint, ByVal geoDEMCutLayer As IRasterLayer, ByVal cellSize As Double) As Boolean
        Try
            Dim demValue As String, pX As Double, pY As Double, pOutPoint As IPoint
            Dim i As Integer, j As Long, pId As IArray, pIdent As IIdentify
            Dim surroundMP As IPointCollection

            Dim snapPointMP As IPointCollection
            snapPointMP = New Multipoint 'place holder for snap points with data in them
            surroundMP = New Multipoint 'place holder for cell points around the locatoin
            i = 0

            pX = snapPoint.X
            pY = snapPoint.Y

            'creating a multipoint for the 8 cells around the pour point to test if there is valid data 
            pOutPoint = New Point 'addCell
            ' The probe order is N, S, W, SW, NW, E, SE, NE. The order matters because, when two
            ' probes tie on distance, the earlier one is kept.
            pOutPoint.X = pX : pOutPoint.Y = pY + cellSize
            surroundMP.AddPoint(pOutPoint, Type.Missing, Type.Missing)

            pOutPoint = New Point 'addCell
            pOutPoint.X = pX : pOutPoint.Y = pY - cellSize
            surroundMP.AddPoint(pOutPoint, Type.Missing, Type.Missing)

            pOutPoint = New Point 'addCell
            pOutPoint.X = pX - cellSize : pOutPoint.Y = pY
            surroundMP.AddPoint(pOutPoint, Type.Missing, Type.Missing)

            pOutPoint = New Point 'addCell
            pOutPoint.X = pX - cellSize : pOutPoint.Y = pY - cellSize
            surroundMP.AddPoint(pOutPoint, Type.Missing, Type.Missing)

            pOutPoint = New Point 'addCell
            pOutPoint.X = pX - cellSize : pOutPoint.Y = pY + cellSize
            surroundMP.AddPoint(pOutPoint, Type.Missing, Type.Missing)

            pOutPoint = New Point 'addCell
            pOutPoint.X = pX + cellSize : pOutPoint.Y = pY
            surroundMP.AddPoint(pOutPoint, Type.Missing, Type.Missing)

            pOutPoint = New Point 'addCell
            pOutPoint.X = pX + cellSize : pOutPoint.Y = pY - cellSize
            surroundMP.AddPoint(pOutPoint, Type.Missing, Type.Missing)

            pOutPoint = New Point 'addCell
            pOutPoint.X = pX + cellSize : pOutPoint.Y = pY + cellSize
            surroundMP.AddPoint(pOutPoint, Type.Missing, Type.Missing)

            'once we have a multipoint with the block of surrounding cells, we loop through
            'the multipoint and identify raster features at that location. If a cell has a valid
            'value, we snap the pour point to that location. This allows the user to snap a pour point to 
            'the last cell with data.
            While i <> surroundMP.PointCount
                Dim curPoint As IPoint
                curPoint = surroundMP.Point(i)
                ' The layer is cast to IIdentify on each pass, and a probe whose Identify result
                ' is Nothing is skipped.
                pIdent = geoDEMCutLayer
                j = 0
                pId = pIdent.Identify(curPoint)

                If Not pId Is Nothing Then
                    Dim pRasterObj As IRasterIdentifyObj

                    ' Only the first identify object is read. Its MapTip is the cell's text, and
                    ' any text that IsNumeric rejects excludes the probe.
                    pRasterObj = pId.Element(0)
                    demValue = pRasterObj.MapTip

                    If IsNumeric(demValue) Then
                        snapPointMP.AddPoint(curPoint, Type.Missing, Type.Missing)
                        ' Setting snapPoint here means a single valid probe is already the answer,
                        ' which is why the distance loop below is skipped when only one point was
                        ' kept.
                        snapPoint = curPoint
                    End If
                End If

                i = i + 1
            End While

            'after we get the multipoint, we calculate which point is closest
            'to the pour point mouse click and return that to the argument for 
            'the rest of the following code to work.
            Dim j2 As Integer
            ' j2 starts at its Integer default of 0, so the first kept point seeds the best
            ' distance.
            Dim value As Double = 0, curValue As Double = 0
            'bypass if there is only one value
            If snapPointMP.PointCount > 1 Then
                While j2 <> snapPointMP.PointCount
                    Dim curPoint As IPoint
                    curPoint = snapPointMP.Point(j2)
                    ' The squared distance is enough for comparison, so no square root is taken.
                    ' For example, with cell size 10, snapPoint (100, 200), curvePoint (95, 212)
                    ' and data at N (100, 210) and NW (90, 210), both give 25 + 4 = 29. Only a
                    ' strictly smaller value replaces the best, so N, probed first, wins.
                    curValue = (curvePoint.X - curPoint.X) * (curvePoint.X - curPoint.X) + (curvePoint.Y - curPoint.Y) * (curvePoint.Y - curPoint.Y)
                    If j2 = 0 Then
                        value = curValue
                        snapPoint = curPoint
                    ElseIf curValue < value Then
                        value = curValue
                        snapPoint = curPoint
                    End If
                    j2 = j2 + 1
                End While
            End If

            ' Reached whether zero, one or several probes held numeric values.
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

#End Region

End Class
