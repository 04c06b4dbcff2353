' Stand-in for the host's geodatabase library (ESRI.ArcGIS.Geodatabase) as the MODFLOW tools call
' it besides the common members: whether a workspace holds a dataset name, the feature class
' data element, and the replacing of a tool message by a warning.
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Interface IWorkspace2
        Inherits IWorkspace
        ReadOnly Property NameExists(ByVal datasetType As esriDatasetType, ByVal name As String) As Boolean
    End Interface

    ''' <summary>A feature class data element: its text is the catalog path.</summary>
    Partial Public Class DEFeatureClass
        Inherits DataElementBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New DEFeatureClassTypeClass()
        End Function
    End Class

    Partial Public Class DEFeatureClassClass
        Inherits DEFeatureClass
    End Class

    Partial Public Class DEFeatureClassType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("DEFeatureClass", "Feature Class")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New DEFeatureClassClass()
        End Function
    End Class

    Partial Public Class DEFeatureClassTypeClass
        Inherits DEFeatureClassType
    End Class

    Partial Public Interface IGPMessages
        Sub ReplaceWarning(ByVal index As Integer, ByVal message As String)
    End Interface

    Partial Public Class GPMessages
        ''' <summary>Puts a warning with the text in place of the message at the index.</summary>
        Public Sub ReplaceWarning(ByVal index As Integer, ByVal message As String) Implements IGPMessages.ReplaceWarning
            Replace(index, New GPMessageClass() With {.Type = esriGPMessageType.esriGPMessageTypeWarning, .Description = message})
        End Sub
    End Class

End Namespace
