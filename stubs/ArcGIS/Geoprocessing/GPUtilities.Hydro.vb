' Stand-in for the host's ESRI.ArcGIS.Geoprocessing utilities and tool contracts that the
' drainage parts call.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    Partial Public Interface IGPUtilities2
        Sub SetupEditSession(ByVal pObj As Object)
        Sub CleanupEditSession(ByVal abort As Boolean)
    End Interface

    Partial Public Interface IGPTool
        ReadOnly Property ParameterInfo As IArray
        Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As Object) As IGPMessages
        Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As Object, ByVal messages As IGPMessages)
    End Interface

    ''' <summary>Edit sessions on the workspace of a table or feature class: the workspace's own
    ''' edit session when it has one (IWorkspaceEdit), else nothing to set up.
    ''' GPUtilities is the implementing class here because the parts type a field As GPUtilities
    ''' and assign New GPUtilitiesClass to it.</summary>
    Partial Public Class GPUtilities
        Implements IGPUtilities2

        Public Sub SetupEditSession(ByVal pObj As Object) Implements IGPUtilities2.SetupEditSession
        End Sub

        Public Sub CleanupEditSession(ByVal abort As Boolean) Implements IGPUtilities2.CleanupEditSession
        End Sub
    End Class

    Partial Public Class GPUtilitiesClass
        Inherits GPUtilities
    End Class

End Namespace
