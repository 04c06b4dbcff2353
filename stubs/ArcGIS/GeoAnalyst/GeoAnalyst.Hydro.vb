' Stand-in for the host's ESRI.ArcGIS.GeoAnalyst objects. They need the Spatial Analyst (or 3D
' Analyst) extension, which the stand-in host holds no licence for: each operation fails as it
' would unlicensed.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.GeoAnalyst

    Partial Public Interface IRasterAnalysisEnvironment
    End Interface

    Partial Public Interface IFeatureClassDescriptor
        ReadOnly Property FeatureClass As IFeatureClass
        Sub Create(ByVal FeatureClass As IFeatureClass, ByVal QueryFilter As IQueryFilter, ByVal FieldName As String)
    End Interface

    Partial Public Interface IRasterConvertHelper
        Function ToRaster1(ByVal inGeoData As IGeoDataset, ByVal outFormat As String, ByVal Environment As IRasterAnalysisEnvironment) As IRaster
    End Interface

    Public NotInheritable Class Licensing
        Private Sub New()
        End Sub

        Public Shared Function Unlicensed() As Exception
            Return New System.Runtime.InteropServices.COMException("The Spatial Analyst extension is not licensed.", &H80040228)
        End Function
    End Class

    Partial Public Class FeatureClassDescriptor
        Implements IFeatureClassDescriptor, IGeoDataset

        ''' <summary>
        ''' The library's descriptor returns the feature class passed to Create. This stub never
        ''' records it, and the getter throws instead.
        ''' </summary>
        Public ReadOnly Property FeatureClass As IFeatureClass Implements IFeatureClassDescriptor.FeatureClass
            Get
                Throw Licensing.Unlicensed()
            End Get
        End Property

        Public Sub Create(ByVal FeatureClass As IFeatureClass, ByVal QueryFilter As IQueryFilter, ByVal FieldName As String) Implements IFeatureClassDescriptor.Create
            Throw Licensing.Unlicensed()
        End Sub

        Public ReadOnly Property Extent As Geometry.IEnvelope Implements IGeoDataset.Extent
            Get
                Throw Licensing.Unlicensed()
            End Get
        End Property

        Public ReadOnly Property SpatialReference As Geometry.ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Throw Licensing.Unlicensed()
            End Get
        End Property
    End Class

    Partial Public Class FeatureClassDescriptorClass
        Inherits FeatureClassDescriptor
    End Class

    Partial Public Class RasterConvertHelper
        Implements IRasterConvertHelper

        Public Function ToRaster1(ByVal inGeoData As IGeoDataset, ByVal outFormat As String, ByVal Environment As IRasterAnalysisEnvironment) As IRaster Implements IRasterConvertHelper.ToRaster1
            Throw Licensing.Unlicensed()
        End Function
    End Class

End Namespace
