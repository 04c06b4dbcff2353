' Stand-in for the host's data elements (ESRI.ArcGIS.Geodatabase): the description of a dataset
' that a geoprocessing parameter names by its catalog path; workspaces and feature datasets.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Interface IDataElement
        Property CatalogPath As String
        Property Name As String
    End Interface

    ''' <summary>A data element value: its text is the catalog path, its name the last part.</summary>
    Partial Public MustInherit Class DataElementBase
        Inherits GPValueBase
        Implements IDataElement

        Public Property CatalogPath As String Implements IDataElement.CatalogPath
            Get
                Return m_text
            End Get
            Set(ByVal value As String)
                m_text = If(value, "")
            End Set
        End Property

        ''' <summary>
        ''' The setter discards its value, and the getter derives the name from the last segment of
        ''' CatalogPath. In ArcObjects, Name is a stored property that is set separately from the
        ''' path.
        ''' </summary>
        Public Property Name As String Implements IDataElement.Name
            Get
                Return IO.Path.GetFileName(m_text.Replace("\"c, "/"c).TrimEnd("/"c))
            End Get
            Set(ByVal value As String)
            End Set
        End Property
    End Class

    Partial Public Class DEWorkspace
        Inherits DataElementBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New DEWorkspaceTypeClass()
        End Function
    End Class

    Partial Public Class DEWorkspaceType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("DEWorkspace", "Workspace")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New DEWorkspaceClass()
        End Function
    End Class

    Partial Public Class DEWorkspaceTypeClass
        Inherits DEWorkspaceType
    End Class

    Partial Public Class DEFeatureDataset
        Inherits DataElementBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New DEFeatureDatasetTypeClass()
        End Function
    End Class

    Partial Public Class DEFeatureDatasetType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("DEFeatureDataset", "Feature Dataset")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New DEFeatureDatasetClass()
        End Function
    End Class

    Partial Public Class DEFeatureDatasetTypeClass
        Inherits DEFeatureDatasetType
    End Class

    ''' <summary>The field data type of a parameter: its values are fields named by text.</summary>
    Partial Public Class FieldType
        Inherits GPDataTypeBase
        Implements IGPChoiceList

        Public Sub New()
            MyBase.New("Field", "Field")
        End Sub

        Protected Overrides Function NewValue() As IGPValue
            Return New FieldClass()
        End Function

        Public ReadOnly Property Count As Integer Implements IGPChoiceList.Count
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property Choice(ByVal index As Integer) As String Implements IGPChoiceList.Choice
            Get
                Throw New ArgumentOutOfRangeException(NameOf(index))
            End Get
        End Property
    End Class

    Partial Public Class FieldTypeClass
        Inherits FieldType
    End Class

    Partial Public Interface IDETable
        Property Fields As IFields
    End Interface

    Partial Public Interface IDEGeoDataset
        Property Extent As ESRI.ArcGIS.Geometry.IEnvelope
        Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Partial Public Class DEWorkspaceClass
        Inherits DEWorkspace
    End Class

    Partial Public Class DEFeatureDatasetClass
        Inherits DEFeatureDataset
    End Class
End Namespace
