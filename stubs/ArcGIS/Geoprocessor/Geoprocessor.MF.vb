' Stand-in for the host's geoprocessor (ESRI.ArcGIS.Geoprocessor) as the MODFLOW tools call it
' besides the common members: a system tool given as an object with its parameters, and whether
' its outputs go to the map only for the session.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geoprocessor

    ''' <summary>A system tool with its parameter values, in the tool's order.</summary>
    Partial Public Interface IGPProcess
        ReadOnly Property ToolName As String
        ReadOnly Property [Alias] As String
        ReadOnly Property ParameterInfo As Object()
    End Interface

    Partial Public Class Geoprocessor
        ''' <summary>Whether the outputs of the tools are added to the map as temporary layers (plain state).</summary>
        Public Property TemporaryMapLayers As Boolean

        ''' <summary>Runs the tool of the process by its name and toolbox alias with its values.</summary>
        Public Function Execute(ByVal process As IGPProcess, ByVal trackCancel As ITrackCancel) As Object
            Dim values As New VarArrayClass()
            For Each v As Object In process.ParameterInfo
                values.Add(v)
            Next
            Return Execute(process.ToolName & "_" & process.Alias, values, trackCancel)
        End Function
    End Class

End Namespace
