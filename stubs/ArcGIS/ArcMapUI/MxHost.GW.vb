' Stand-in for the desktop host's application, document, map, status bar and command bars: the
' members the groundwater part calls, held as plain state (the host draws nothing).
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.ArcMapUI

    Partial Public Class MxApplicationClass
        Private ReadOnly m_selectionEnvironment As New SelectionEnvironmentClass()

        Public ReadOnly Property Display As IScreenDisplay Implements IMxApplication.Display
            Get
                Return CType(CType(Document, IMxDocument).ActiveView, IActiveView).ScreenDisplay
            End Get
        End Property

        Public ReadOnly Property SelectionEnvironment As ISelectionEnvironment Implements IMxApplication.SelectionEnvironment
            Get
                Return m_selectionEnvironment
            End Get
        End Property
    End Class

    Partial Public Class SelectionEnvironmentClass
        Implements ISelectionEnvironment
        Public Property SearchTolerance As Integer = 3 Implements ISelectionEnvironment.SearchTolerance
    End Class

    Partial Public Class MxDocumentClass
        ''' <summary>The item chosen in the table of contents: a layer, a set of layers or Nothing.</summary>
        Public Property SelectedItem As Object Implements IMxDocument.SelectedItem
        Public Property SearchTolerancePixels As Integer = 3 Implements IMxDocument.SearchTolerancePixels
        Public Property PageLayout As IPageLayout Implements IMxDocument.PageLayout

        Public ReadOnly Property SelectedLayer As ILayer Implements IMxDocument.SelectedLayer
            Get
                Return TryCast(SelectedItem, ILayer)
            End Get
        End Property
    End Class

    Partial Public Class StatusBarClass
        Private ReadOnly m_progress As New StepProgressorClass()

        Public ReadOnly Property ProgressBar As IStepProgressor Implements IStatusBar.ProgressBar
            Get
                Return m_progress
            End Get
        End Property

        Public Sub ShowProgressBar(ByVal message As String, ByVal min As Integer, ByVal max As Integer, ByVal stepValue As Integer, ByVal onePanel As Boolean) Implements IStatusBar.ShowProgressBar
            m_progress.Message = message
            m_progress.MinRange = min
            m_progress.MaxRange = max
            m_progress.StepValue = stepValue
            m_progress.Position = min
            m_progress.Show()
        End Sub

        Public Sub StepProgressBar() Implements IStatusBar.StepProgressBar
            m_progress.Step()
        End Sub

        Public Sub HideProgressBar() Implements IStatusBar.HideProgressBar
            m_progress.Hide()
        End Sub
    End Class

    ''' <summary>A progressor: its range, position and message as plain state.</summary>
    Partial Public Class StepProgressorClass
        Implements IStepProgressor
        Public Property MinRange As Integer Implements IProgressBar.MinRange
        Public Property MaxRange As Integer Implements IProgressBar.MaxRange
        Public Property StepValue As Integer = 1 Implements IProgressBar.StepValue
        Public Property Position As Integer Implements IProgressBar.Position
        Public Property Message As String = "" Implements IStepProgressor.Message
        Public Property Visible As Boolean
        Public Sub [Step]() Implements IProgressBar.Step
            Position = Math.Min(MaxRange, Position + StepValue)
        End Sub
        Public Sub Show() Implements IStepProgressor.Show
            Visible = True
        End Sub
        Public Sub Hide() Implements IStepProgressor.Hide
            Visible = False
        End Sub
    End Class

    Partial Public Class CommandBarsClass
        Private ReadOnly m_bars As New Dictionary(Of String, CommandBarClass)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Creates (or finds) a named bar of the given type.</summary>
        Public Function Create(ByVal Name As String, ByVal barType As esriCmdBarType) As ICommandBar Implements ICommandBars.Create
            Dim bar As CommandBarClass = Nothing
            If Not m_bars.TryGetValue(Name, bar) Then
                bar = New CommandBarClass(Me, barType)
                m_bars(Name) = bar
            End If
            Return bar
        End Function
    End Class

    ''' <summary>A bar created at run time: its items found through the command bars. A shortcut
    ''' menu pops up with nothing chosen (the host has no one to choose).</summary>
    Partial Public Class CommandBarClass
        Implements ICommandBar

        Private ReadOnly m_bars As ICommandBars
        Public ReadOnly BarType As esriCmdBarType
        Public ReadOnly Items As New List(Of ICommandItem)

        Public Sub New(ByVal bars As ICommandBars, ByVal barType As esriCmdBarType)
            m_bars = bars
            Me.BarType = barType
        End Sub

        Public Function Add(ByVal identifier As UID, Optional ByRef index As Object = Nothing) As ICommandItem Implements ICommandBar.Add
            Dim item As ICommandItem = m_bars.Find(identifier)
            If item IsNot Nothing Then Items.Add(item)
            Return item
        End Function

        Public Function Popup(ByVal x As Integer, ByVal y As Integer) As ICommandItem Implements ICommandBar.Popup
            Return Nothing
        End Function
    End Class

    Partial Public Class CommandItemClass
        Private ReadOnly Property CommandObject As ICommand Implements ICommandItem.Command
            Get
                Return Command
            End Get
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    Partial Public Class MapClass
        Public Property MapScale As Double Implements IMap.MapScale
        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference

        Public ReadOnly Property BasicGraphicsLayer As IGraphicsLayer Implements IMap.BasicGraphicsLayer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Sub SelectByShape(ByVal shape As IGeometry, ByVal env As ISelectionEnvironment, ByVal justOne As Boolean) Implements IMap.SelectByShape
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
