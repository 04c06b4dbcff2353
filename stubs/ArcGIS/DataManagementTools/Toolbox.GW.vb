' Stand-in for the host's data management toolbox (ESRI.ArcGIS.DataManagementTools): its tools
' run by name through the geoprocessor, as "<Tool>_management".
Namespace ESRI.ArcGIS.DataManagementTools

    Public NotInheritable Class DataManagementToolbox
        Public Const ToolboxAlias As String = "management"
        Private Sub New()
        End Sub
    End Class

End Namespace
