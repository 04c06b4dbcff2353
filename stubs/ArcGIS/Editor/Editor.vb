' Stand-in for the host's editor (ESRI.ArcGIS.Editor): edit sessions, operations and the
' editor's events.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Editor

    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
        esriStateEditingUnfocused = 2
    End Enum

    Partial Public Interface IEditor
        ReadOnly Property EditState As esriEditState
        Sub StartEditing(ByVal workspace As IWorkspace)
        Sub StopEditing(ByVal saveChanges As Boolean)
        Sub StartOperation()
        Sub StopOperation(ByVal menuText As String)
    End Interface

    Public Delegate Sub IEditEvents_OnCreateFeatureEventHandler(ByVal obj As IObject)

    ''' <summary>The editor's events as .NET events.</summary>
    Partial Public Interface IEditEvents_Event
        Event OnCreateFeature As IEditEvents_OnCreateFeatureEventHandler
    End Interface

    ''' <summary>The host's editor, an extension of the application (ProgID esriCore.Editor): an
    ''' edit session is the edit session of its workspace (IWorkspaceEdit); while it lasts, each
    ''' object stored new in that workspace raises the editor's OnCreateFeature, and the
    ''' editor extensions (category EditorExtensions) start with the first session. It has no
    ''' snap agents: SnapPoint leaves the point where it is.</summary>
    <Runtime.InteropServices.ProgId("esriCore.Editor")>
    Partial Public Class EditorClass
        Implements IEditor, IEditEvents_Event, ISnapEnvironment, IExtension

        Private m_workspace As IWorkspace
        Private m_operation As Boolean
        Private ReadOnly m_extensions As New List(Of IExtension)
        Private m_extensionsStarted As Boolean

        Public Event OnCreateFeature As IEditEvents_OnCreateFeatureEventHandler Implements IEditEvents_Event.OnCreateFeature

        ''' <summary>The application the editor was started with.</summary>
        Public Property Application As Object

        Public ReadOnly Property Name As String Implements IExtension.Name
            Get
                Return "ESRI Object Editor"
            End Get
        End Property

        Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
            Application = initializationData
        End Sub

        Public Sub Shutdown() Implements IExtension.Shutdown
            For Each ext As IExtension In m_extensions
                ext.Shutdown()
            Next
            m_extensions.Clear()
        End Sub

        Public ReadOnly Property EditState As esriEditState Implements IEditor.EditState
            Get
                Return If(m_workspace Is Nothing, esriEditState.esriStateNotEditing, esriEditState.esriStateEditing)
            End Get
        End Property

        ''' <summary>The workspace being edited, or Nothing.</summary>
        Public ReadOnly Property EditWorkspace As IWorkspace
            Get
                Return m_workspace
            End Get
        End Property

        ''' <summary>The editor extensions started with the first edit session.</summary>
        Public ReadOnly Property Extensions As IList(Of IExtension)
            Get
                Return m_extensions
            End Get
        End Property

        Public Sub StartEditing(ByVal workspace As IWorkspace) Implements IEditor.StartEditing
            If workspace Is Nothing Then Throw New ArgumentNullException("workspace")
            If m_workspace IsNot Nothing Then Throw New InvalidOperationException("The editor is already editing.")
            Dim wsEdit As IWorkspaceEdit = CType(workspace, IWorkspaceEdit)
            If Not wsEdit.IsBeingEdited() Then wsEdit.StartEditing(True)
            m_workspace = workspace
            m_operation = False
            StandIn.StandInData.ObjectCreated = AddressOf Raise
            If Not m_extensionsStarted Then
                m_extensionsStarted = True
                For Each id As Guid In ESRI.ArcGIS.ADF.CATIDs.ComponentCategories.Members("EditorExtensions")
                    Dim t As Type = ESRI.ArcGIS.ADF.ComClasses.Resolve(id)
                    If t Is Nothing OrElse Not GetType(IExtension).IsAssignableFrom(t) Then Continue For
                    Dim ext As IExtension = CType(Activator.CreateInstance(t), IExtension)
                    Dim data As Object = Me
                    ext.Startup(data)
                    m_extensions.Add(ext)
                Next
            End If
        End Sub

        Public Sub StopEditing(ByVal saveChanges As Boolean) Implements IEditor.StopEditing
            If m_workspace Is Nothing Then Return
            Dim wsEdit As IWorkspaceEdit = CType(m_workspace, IWorkspaceEdit)
            m_workspace = Nothing
            m_operation = False
            StandIn.StandInData.ObjectCreated = Nothing
            If wsEdit.IsBeingEdited() Then wsEdit.StopEditing(saveChanges)
        End Sub

        Public Sub StartOperation() Implements IEditor.StartOperation
            If m_workspace Is Nothing Then Throw New InvalidOperationException("The editor is not editing.")
            CType(m_workspace, IWorkspaceEdit).StartEditOperation()
            m_operation = True
        End Sub

        Public Sub StopOperation(ByVal menuText As String) Implements IEditor.StopOperation
            If m_workspace Is Nothing OrElse Not m_operation Then Return
            m_operation = False
            CType(m_workspace, IWorkspaceEdit).StopEditOperation()
        End Sub

        ''' <summary>Raises OnCreateFeature for a new object of the edited workspace (a handler
        ''' storing an object raises no event again).</summary>
        Private Sub Raise(ByVal obj As IObject)
            If m_raising OrElse m_workspace Is Nothing OrElse obj Is Nothing Then Return
            Dim ds As IDataset = TryCast(obj.Class, IDataset)
            If ds Is Nothing OrElse ds.Workspace IsNot m_workspace Then Return
            m_raising = True
            Try
                RaiseEvent OnCreateFeature(obj)
            Finally
                m_raising = False
            End Try
        End Sub

        Private m_raising As Boolean

        Public Function SnapPoint(ByVal point As ESRI.ArcGIS.Geometry.IPoint) As Boolean Implements ISnapEnvironment.SnapPoint
            Return False
        End Function
    End Class

End Namespace
