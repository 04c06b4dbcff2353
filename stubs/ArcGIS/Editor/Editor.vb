' Stand-in for the host's editor (ESRI.ArcGIS.Editor): edit sessions, operations and the
' editor's events.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Editor

    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
        esriStateEditingUnfocused = 2
    End Enum

    Partial Public Interface IEditor
        ReadOnly Property EditState As esriEditState
        ReadOnly Property EditWorkspace As IWorkspace
        Sub StartEditing(ByVal workspace As IWorkspace)
        Sub StopEditing(ByVal saveChanges As Boolean)
        Sub StartOperation()
        Sub StopOperation(ByVal menuText As String)
        Sub AbortOperation()
    End Interface

    Public Delegate Sub IEditEvents_OnCreateFeatureEventHandler(ByVal obj As IObject)
    Public Delegate Sub IEditEvents_OnChangeFeatureEventHandler(ByVal obj As IObject)
    Public Delegate Sub IEditEvents_OnDeleteFeatureEventHandler(ByVal obj As IObject)
    Public Delegate Sub IEditEvents_OnStartEditingEventHandler()
    Public Delegate Sub IEditEvents_OnStopEditingEventHandler(ByVal save As Boolean)

    ''' <summary>The editor's events as .NET events.</summary>
    Partial Public Interface IEditEvents_Event
        Event OnCreateFeature As IEditEvents_OnCreateFeatureEventHandler
        Event OnChangeFeature As IEditEvents_OnChangeFeatureEventHandler
        Event OnDeleteFeature As IEditEvents_OnDeleteFeatureEventHandler
        Event OnStartEditing As IEditEvents_OnStartEditingEventHandler
        Event OnStopEditing As IEditEvents_OnStopEditingEventHandler
    End Interface

End Namespace
