' Stand-in for the host's data management toolbox (ESRI.ArcGIS.DataManagementTools) as the MODFLOW
' tools call it: the Delete and Dissolve tools as objects holding their parameter values.
Imports ESRI.ArcGIS.Geoprocessor

Namespace ESRI.ArcGIS.DataManagementTools

    Partial Public Class Delete
        Implements IGPProcess

        Public Property in_data As Object
        Public Property data_type As Object

        Public ReadOnly Property ToolName As String Implements IGPProcess.ToolName
            Get
                Return "Delete"
            End Get
        End Property

        Public ReadOnly Property [Alias] As String Implements IGPProcess.Alias
            Get
                Return DataManagementToolbox.ToolboxAlias
            End Get
        End Property

        Public ReadOnly Property ParameterInfo As Object() Implements IGPProcess.ParameterInfo
            Get
                Return New Object() {in_data, data_type}
            End Get
        End Property
    End Class

    Partial Public Class Dissolve
        Implements IGPProcess

        Public Property in_features As Object
        Public Property out_feature_class As Object
        Public Property dissolve_field As Object

        Public ReadOnly Property ToolName As String Implements IGPProcess.ToolName
            Get
                Return "Dissolve"
            End Get
        End Property

        Public ReadOnly Property [Alias] As String Implements IGPProcess.Alias
            Get
                Return DataManagementToolbox.ToolboxAlias
            End Get
        End Property

        ''' <summary>
        ''' Only these three values are passed to the tool here; the public Dissolve tool's
        ''' parameter list also carries statistics fields, multipart and unsplit-lines values.
        ''' </summary>
        Public ReadOnly Property ParameterInfo As Object() Implements IGPProcess.ParameterInfo
            Get
                Return New Object() {in_features, out_feature_class, dissolve_field}
            End Get
        End Property
    End Class

End Namespace
