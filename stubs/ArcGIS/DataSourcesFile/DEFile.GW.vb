' Stand-in for the host's file data elements (ESRI.ArcGIS.DataSourcesFile): a file or text file
' parameter value is its path.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.DataSourcesFile

    Partial Public Class DEFile
        Inherits DataElementBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New DEFileTypeClass()
        End Function
    End Class

    Partial Public Class DEFileClass
        Inherits DEFile
    End Class

    Partial Public Class DEFileType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("DEFile", "File")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New DEFileClass()
        End Function
    End Class

    Partial Public Class DEFileTypeClass
        Inherits DEFileType
    End Class

    Partial Public Class DETextFile
        Inherits DataElementBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New DETextFileTypeClass()
        End Function
    End Class

    Partial Public Class DETextFileType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("DETextFile", "Text File")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New DETextFileClass()
        End Function
    End Class

    Partial Public Class DETextFileTypeClass
        Inherits DETextFileType
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile
    Partial Public Class DETextFileClass
        Inherits DETextFile
    End Class
End Namespace
