' Stand-in for the host's file data elements (ESRI.ArcGIS.DataSourcesFile): a file or text file
' parameter value is its path.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.DataSourcesFile

    Public Class DEFileClass
        Inherits DataElementBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New DEFileTypeClass()
        End Function
    End Class

    Public Class DEFile
        Inherits DEFileClass
    End Class

    Public Class DEFileTypeClass
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("DEFile", "File")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New DEFileClass()
        End Function
    End Class

    Public Class DEFileType
        Inherits DEFileTypeClass
    End Class

    Public Class DETextFileClass
        Inherits DataElementBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New DETextFileTypeClass()
        End Function
    End Class

    Public Class DETextFileTypeClass
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("DETextFile", "Text File")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New DETextFileClass()
        End Function
    End Class

    Public Class DETextFileType
        Inherits DETextFileTypeClass
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile
    Public Class DETextFile
        Inherits DETextFileClass
    End Class
End Namespace
