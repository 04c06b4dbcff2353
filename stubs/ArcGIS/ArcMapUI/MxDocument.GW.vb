' Stand-in for the desktop host's document contracts (ESRI.ArcGIS.ArcMapUI) as the groundwater
' part calls them: the selected layer or item, the active view, the selection environment, and
' the status bar's progress; the host's document, map and status bar hold them as plain state.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.ArcMapUI

    Partial Public Interface IMxApplication
        ReadOnly Property SelectionEnvironment As ISelectionEnvironment
    End Interface

    Partial Public Interface IMxDocument
        ReadOnly Property PageLayout As IPageLayout
        Property SearchTolerancePixels As Integer
        ReadOnly Property SelectedItem As Object
        ReadOnly Property SelectedLayer As ILayer
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Framework

    Partial Public Interface IStatusBar
        Sub ShowProgressBar(ByVal message As String, ByVal min As Integer, ByVal max As Integer, ByVal stepValue As Integer, ByVal onePanel As Boolean)
        Sub StepProgressBar()
        Sub HideProgressBar()
    End Interface

    Partial Public Interface ICommandItem
        ReadOnly Property Command As ICommand
    End Interface

End Namespace

Namespace ESRI.ArcGIS.ArcScene

    Partial Public Interface ISxApplication
    End Interface

    Partial Public Interface ISxDocument
        ReadOnly Property Scene As ESRI.ArcGIS.Analyst3D.IScene
        ReadOnly Property SelectedItem As Object
        ReadOnly Property SelectedLayer As ILayer
        Sub UpdateContents()
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Analyst3D

    Partial Public Interface IScene
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        ReadOnly Property SceneGraph As ISceneGraph
        Sub ClearSelection()
    End Interface

    Partial Public Interface ISceneGraph
        Sub Invalidate(ByVal pObject As Object, ByVal bInvalidateCache As Boolean, ByVal bRecomputeExtent As Boolean)
        Sub RefreshViewers()
    End Interface

    Partial Public Interface IGeneralMultiPatchCreator
        Sub Init(ByVal numPoints As Integer, ByVal numParts As Integer, ByVal hasZs As Boolean, ByVal hasMs As Boolean, ByVal hasIDs As Boolean, ByVal numTextureCoordinates As Integer, ByVal textureMappingStrategy As Object)
        Sub SetPatchType(ByVal patchIndex As Integer, ByVal patchType As esriPatchType)
        Sub SetWKSPointZ(ByVal pointIndex As Integer, ByRef point As WKSPointZ)
        Sub SetID(ByVal pointIndex As Integer, ByVal id As Integer)
        Function CreateMultiPatch() As IGeometry
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Controls

    Partial Public Interface IHookHelper
        Property Hook As Object
        ReadOnly Property ActiveView As IActiveView
        ReadOnly Property FocusMap As IMap
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    Partial Public Interface IGPComHelper
        ReadOnly Property EnvironmentManager As IGPEnvironmentManager
    End Interface

    Partial Public Interface IGPCoordinateSystem
        Property SpatialReference As ISpatialReference
    End Interface

    Public Enum esriGPExtentEnum
        esriGPExtentValue = 0
        esriGPExtentDefault = 1
        esriGPExtentMaximum = 2
        esriGPExtentMinimum = 3
    End Enum

    Partial Public Interface IGPExtent
        Function GetExtent(<Runtime.InteropServices.Out> ByRef extentType As esriGPExtentEnum) As IEnvelope
    End Interface

    Partial Public Interface IGPToolCommandHelper
        Sub SetTool(ByVal tool As IGPTool)
        Sub Invoke(ByVal parameters As IArray)
    End Interface

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    ''' <summary>The document's data graphs.</summary>
    Partial Public Class MxDocumentClass
        Implements IDataGraphCollection

        Private ReadOnly m_graphs As New List(Of IDataGraphBase)

        Public ReadOnly Property DataGraphCount As Integer Implements IDataGraphCollection.DataGraphCount
            Get
                Return m_graphs.Count
            End Get
        End Property

        Public ReadOnly Property DataGraph(ByVal index As Integer) As IDataGraphBase Implements IDataGraphCollection.DataGraph
            Get
                Return m_graphs(index)
            End Get
        End Property

        Public Sub AddDataGraph(ByVal dataGraph As IDataGraphBase) Implements IDataGraphCollection.AddDataGraph
            m_graphs.Add(dataGraph)
        End Sub
    End Class

    ''' <summary>The application's open data windows.</summary>
    Partial Public Class MxApplicationClass
        Implements IApplicationWindows

        Private ReadOnly m_dataWindows As New SetClass()

        Public ReadOnly Property DataWindows As ISet Implements IApplicationWindows.DataWindows
            Get
                Return m_dataWindows
            End Get
        End Property
    End Class

End Namespace
