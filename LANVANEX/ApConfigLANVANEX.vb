' Gathers the names this tool set uses in one place: the configuration XML file, a category key,
' layer names and attribute field names, all as constants. It also holds shared references to
' several forms and two shared flags, which every instance sees as one copy. The constructor
' passes the XML file name to the ApConfig base constructor together with the caller's logging
' options.
Imports System
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.APWR.ArcHydroTools
Imports ESRI.APWR.ArcHydroTools.QAQC

Imports LANVANEX.FeatureClassTemplate
Imports ESRI.APWR.ArcHydroTools.DataMgt


Public Class ApConfigLANVANEX
    Inherits ApConfig

    ''' <summary>
    ''' Not an option of the constructor: every instance hands this same file name to the base
    ''' constructor.
    ''' </summary>
    Public Const XML_CONFIG As String = "ArcHydroTools.xml"

    Public Const K_ApCatName As String = "LANVANEX"

    'layer names
    Public Const LN_HEP As String = "HYDRAULIC_ELEMENT_POINT"
    ''' <summary>
    ''' Layer names are plain strings, so a rename here must match the layer names in the data
    ''' exactly, including case where the lookup is case sensitive.
    ''' </summary>
    Public Const LN_GENERAL_POINTS As String = "GENERAL_POINTS"
    Public Const LN_HEPLINE As String = "HEP_LINE"
    Public Const LN_PIPEBARREL As String = "PIPE_BARREL"
    Public Const LN_HYDROJUNCTION As String = "HydroJunction"
    Public Const LN_HYDROEDGE As String = "HydroEdge"
    Public Const LN_DRAINAGEAREA As String = "DrainageArea"
    Public Const LN_DRAINAGEBOUNDARY As String = "DrainageBoundary"
    Public Const LN_DRAINCONN As String = "DrainConn"
    Public Const LN_EDGEJUNCTIONCONN As String = "EdgeJnConn"
    Public Const LN_CATJUNCTIONCONN As String = "DAJnConn"
    Public Const LN_BOUNDARYDRAINAGELINE As String = "BoundaryDrainageLine"
    Public Const LN_RAWDEM As String = "RawDEM"
    Public Const LN_CATCHMENT As String = "Catchment"
    Public Const LN_FLOWDIR As String = "FlowDirGrid"

    'field names
    Public Const FN_HYDROID As String = "HYDROID"
    ''' <summary>
    ''' Field names likewise go by exact string; changing one changes which attribute the code reads
    ''' or writes.
    ''' </summary>
    Public Const FN_GRIDID As String = "GRIDID"
    Public Const FN_DRAINID As String = "DRAINID"
    Public Const FN_LINKID As String = "LINKID"
    Public Const FN_HYDROCODE As String = "HYDROCODE"
    Public Const FN_SUBELEMENT_TYPE As String = "SUBELEMENT_TYPE"
    Public Const FN_POINT_TYPE_DESC As String = "POINT_TYPE_DESC"
    Public Const FN_ELEMENTZ As String = "ELEMENTZ"
    Public Const FN_SUBELEMENTINDEXCNT As String = "SUBELEMENT_INDEX_CNT"
    Public Const FN_SUBELEMENTID As String = "SUBELEMENTID"
    Public Const FN_JUNCTIONID As String = "JUNCTIONID"
    Public Const FN_HYDROEDGEID As String = "HYDROEDGEID"
    Public Const FN_HYDRAULIC_TYPE_DESC As String = "HYDRAULIC_TYPE_DESC"
    Public Const FN_INCLUDECONNECT_DESC As String = "INCLUDECONNECT_DESC"
    Public Const FN_JUNCTION_PLACEMENT_DESC As String = "JUNCTION_PLACEMENT_DESC"
    Public Const FN_CONNECT_DONE As String = "CONNECTDONE"
    Public Const FN_FEATUREID As String = "FEATUREID"
    Public Const FN_FEATUREID1 As String = "FEATUREID1"
    Public Const FN_FEATUREID2 As String = "FEATUREID2"
    Public Const FN_FROMJNID As String = "FROMJNID"
    Public Const FN_TOJNID As String = "TOJNID"
    Public Const FN_CONNECTTYPE As String = "CONNECTTYPE"
    Public Const FN_FLOWDIR As String = "FLOWDIR"
    Public Const FN_FTYPE As String = "FTYPE"
    Public Const FN_EDGETYPE As String = "EDGETYPE"
    Public Const FN_ENABLED As String = "ENABLED"
    Public Const FN_ISINCLUDED As String = "ISINCLUDED"
    Public Const FN_ISDONE As String = "ISDONE"

    Public Const K_DATAMGTCONNECTIVITY As String = "DataMgtConnectivity"

    ''' <summary>
    ''' Shared fields start as Nothing, and one assignment replaces the form for every instance, so
    ''' code reading them must check for Nothing.
    ''' </summary>
    Public Shared FRM_HELPLIST As frmHEPList
    Public Shared FRM_HEP_EDITATTRIBUTES As frmEditAttributes
    Public Shared FRM_SUBELEM_EDITATTRIBUTES As frmEditAttributes
    Public Shared FRM_HEID As frmHydraulicElementID
    Public Shared FRM_SNAP As frmSnap
    ''' <summary>
    ''' Both flags start False and, being Shared, keep their value across instances until something
    ''' resets them.
    ''' </summary>
    Public Shared BOOL_BRIDGE_FINISH As Boolean
    Public Shared BOOL_BRIDGE_CANCEL As Boolean
    Public Const K_ATTRIBUTE_NAME As String = "ATTRIBUTE NAME"
    Public Const K_ATTRIBUTE_VALUE As String = "ATTRIBUTE VALUE"

    ''' <summary>
    ''' With no arguments, App is Nothing, logging is off and the log header is "ApN".
    ''' </summary>
    Sub New(Optional ByVal App As ESRI.ArcGIS.Framework.IApplication = Nothing, Optional ByVal bCreateLog As Boolean = False, Optional ByVal LogFileHd As String = "ApN")
        MyBase.New(App, XML_CONFIG, bCreateLog, LogFileHd)
        ' m_App is set only when an application was passed, so a call without one leaves it as it
        ' was after the base constructor ran.
        If Not App Is Nothing Then m_App = App
    End Sub

End Class
