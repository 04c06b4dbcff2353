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

End Namespace
