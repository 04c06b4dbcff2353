' Stand-in for the host's ESRI.ArcGIS.Editor contracts: edit sessions and operations, and the
' snap environment.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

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

    Partial Public Interface ISnapEnvironment
        Function SnapPoint(ByVal point As IPoint) As Boolean
    End Interface

End Namespace
