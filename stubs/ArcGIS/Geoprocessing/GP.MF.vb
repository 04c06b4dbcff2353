' Stand-in for the host's geoprocessing library (ESRI.ArcGIS.Geoprocessing) as the MODFLOW tools
' call it besides the common members: the value and domain coclasses they create by their base
' names, SQL expression and spatial reference values, the later parameter interfaces, table views
' with their field lists, the table-list domain, and the utilities that open data and add it to
' the map.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    Partial Public Class GPLongClass
        Inherits GPLong
    End Class

    Partial Public Class GPLongTypeClass
        Inherits GPLongType
    End Class

    Partial Public Class GPBooleanClass
        Inherits GPBoolean
    End Class

    Partial Public Class GPBooleanTypeClass
        Inherits GPBooleanType
    End Class

    Partial Public Class GPFeatureLayerClass
        Inherits GPFeatureLayer
    End Class

    Partial Public Class GPFeatureLayerTypeClass
        Inherits GPFeatureLayerType
    End Class

    Partial Public Class GPTableViewClass
        Inherits GPTableView
    End Class

    Partial Public Class GPTableViewTypeClass
        Inherits GPTableViewType
    End Class

    Partial Public Class GPFeatureClassDomainClass
        Inherits GPFeatureClassDomain
    End Class

    Partial Public Class GPFieldDomainClass
        Inherits GPFieldDomain
    End Class

    Partial Public Interface IGPBoolean
        Inherits IGPValue
    End Interface

    Partial Public Interface IGPMultiValue
        Inherits IGPValue
    End Interface

    Partial Public Interface IGPMultiValueType
        Inherits IGPDataType
    End Interface

    Partial Public Interface IGPFeatureClassDomain
        Inherits IGPDomain
    End Interface

    Partial Public Interface IGPCodedValueDomain
        Inherits IGPDomain
    End Interface

    Partial Public Interface IGPNumericDomain
        Sub SetHighLimit(ByVal inclusive As Boolean, ByVal value As Object)
    End Interface

    Partial Public Class GPNumericDomainClass
        Public Sub SetHighLimit(ByVal inclusive As Boolean, ByVal value As Object) Implements IGPNumericDomain.SetHighLimit
            HighLimitInclusive = inclusive
            HighLimit = value
        End Sub
    End Class

    ' ---- the later parameter interfaces: one chain each, as the host has them ----

    Partial Public Interface IGPParameter2
        Inherits IGPParameter
    End Interface

    Partial Public Interface IGPParameter3
        Inherits IGPParameter2
    End Interface

    Partial Public Interface IGPParameterEdit2
        Inherits IGPParameterEdit
    End Interface

    Partial Public Interface IGPParameterEdit3
        Inherits IGPParameterEdit2
    End Interface

    Partial Public Class GPParameter
        Implements IGPParameter3
    End Class

    ' ---- SQL expressions and spatial references: the value is its text ----

    Partial Public Class GPSQLExpression
        Inherits GPValueBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPSQLExpressionTypeClass()
        End Function
    End Class

    Partial Public Class GPSQLExpressionClass
        Inherits GPSQLExpression
    End Class

    Partial Public Class GPSQLExpressionType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPSQLExpression", "SQL Expression")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPSQLExpressionClass()
        End Function
    End Class

    Partial Public Class GPSQLExpressionTypeClass
        Inherits GPSQLExpressionType
    End Class

    Partial Public Class GPSpatialReference
        Inherits GPValueBase
        Protected Overrides Function NewDataType() As IGPDataType
            Return New GPSpatialReferenceTypeClass()
        End Function
    End Class

    Partial Public Class GPSpatialReferenceClass
        Inherits GPSpatialReference
    End Class

    Partial Public Class GPSpatialReferenceType
        Inherits GPDataTypeBase
        Public Sub New()
            MyBase.New("GPSpatialReference", "Spatial Reference")
        End Sub
        Protected Overrides Function NewValue() As IGPValue
            Return New GPSpatialReferenceClass()
        End Function
    End Class

    Partial Public Class GPSpatialReferenceTypeClass
        Inherits GPSpatialReferenceType
    End Class

    ' ---- table views and their fields ----

    Partial Public Interface IGPFieldInfo
        Function FindFieldByName(ByVal name As String) As Integer
    End Interface

    Partial Public Interface IGPTableView
        ReadOnly Property FieldInfo As IGPFieldInfo
    End Interface

    Partial Public Class GPTableView
        Implements IGPTableView

        Public ReadOnly Property FieldInfo As IGPFieldInfo Implements IGPTableView.FieldInfo
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>The tables and layers a table parameter may take; hiding joined layers is plain state.</summary>
    Partial Public Interface IGPTablesDomain
        Property HideJoinedLayers As Boolean
    End Interface

    Partial Public Class GPTablesDomain
        Inherits GPDomainBase
        Implements IGPTablesDomain

        Public Property HideJoinedLayers As Boolean Implements IGPTablesDomain.HideJoinedLayers
    End Class

    Partial Public Class GPTablesDomainClass
        Inherits GPTablesDomain
    End Class

    ''' <summary>The data type of a field parameter.</summary>
    Partial Public Interface IGPFieldType
        Inherits IGPDataType
    End Interface

    ' ---- utilities ----

    Partial Public Interface IGPUtilities
        Sub PackGPValue(ByVal value As IGPValue, ByVal param As Object)
        Sub DecodeFeatureLayer(ByVal value As Object, <Runtime.InteropServices.Out> ByRef featureClass As IFeatureClass, <Runtime.InteropServices.Out> ByRef queryFilter As IQueryFilter)
        Function OpenTableFromString(ByVal catalogPath As String) As ITable
        Function OpenFeatureClassFromString(ByVal catalogPath As String) As IFeatureClass
        Sub DecodeRasterLayer(ByVal value As IGPValue, <Runtime.InteropServices.Out> ByRef rasterDataset As IRasterDataset)
        Function DecodeRaster(ByVal value As IGPValue) As IRaster
        Function CanAddToMap() As Boolean
        Sub AddToMap(ByVal value As IGPValue, ByVal name As String, ByVal addToTop As Boolean, ByVal layerFile As Object)
        Sub RefreshView()
    End Interface

    Partial Public Class GPUtilities
        ''' <summary>Packs a value into a parameter given as an object (as the host's own signature has it).</summary>
        Public Sub PackGPValue(ByVal value As IGPValue, ByVal param As Object) Implements IGPUtilities.PackGPValue
            CType(param, IGPParameter).Value = value
        End Sub

        ''' <summary>Decodes a feature layer value given as an object.</summary>
        Public Sub DecodeFeatureLayer(ByVal value As Object, <Runtime.InteropServices.Out> ByRef featureClass As IFeatureClass, <Runtime.InteropServices.Out> ByRef queryFilter As IQueryFilter) Implements IGPUtilities.DecodeFeatureLayer
            DecodeFeatureLayer(CType(value, IGPValue), featureClass, queryFilter)
        End Sub

        Public Function OpenTableFromString(ByVal catalogPath As String) As ITable Implements IGPUtilities.OpenTableFromString
            Throw New NotImplementedException()
        End Function

        Public Function OpenFeatureClassFromString(ByVal catalogPath As String) As IFeatureClass Implements IGPUtilities.OpenFeatureClassFromString
            Throw New NotImplementedException()
        End Function

        Public Sub DecodeRasterLayer(ByVal value As IGPValue, <Runtime.InteropServices.Out> ByRef rasterDataset As IRasterDataset) Implements IGPUtilities.DecodeRasterLayer
            Throw New NotImplementedException()
        End Sub

        Public Function DecodeRaster(ByVal value As IGPValue) As IRaster Implements IGPUtilities.DecodeRaster
            Throw New NotImplementedException()
        End Function

        Public Function CanAddToMap() As Boolean Implements IGPUtilities.CanAddToMap
            Throw New NotImplementedException()
        End Function

        Public Sub AddToMap(ByVal value As IGPValue, ByVal name As String, ByVal addToTop As Boolean, ByVal layerFile As Object) Implements IGPUtilities.AddToMap
            Throw New NotImplementedException()
        End Sub

        ''' <summary>The host draws nothing, so a refresh of the view has nothing to do.</summary>
        Public Sub RefreshView() Implements IGPUtilities.RefreshView
        End Sub
    End Class

    ' ---- the geoprocessor's settings and later interface ----

    Partial Public Interface IGeoProcessorSettings
        Property OverwriteOutput As Boolean
    End Interface

    ''' <summary>The environment manager of a run also holds the run's settings.</summary>
    Partial Public Class GPEnvironmentManagerClass
        Implements IGeoProcessorSettings

        Public Property OverwriteOutput As Boolean Implements IGeoProcessorSettings.OverwriteOutput
    End Class

    Partial Public Interface IGeoProcessor2
        Inherits IGeoProcessor
    End Interface

    Partial Public Class GeoProcessorClass
        Implements IGeoProcessor2
    End Class

    Partial Public Interface IGeoProcessorResult
        Function GetOutput(ByVal index As Integer) As IGPValue
    End Interface

    Partial Public Class GeoProcessorResultClass
        ''' <summary>The tool's output value: the value the tool returned, or its text as a string value.</summary>
        Public Function GetOutput(ByVal index As Integer) As IGPValue Implements IGeoProcessorResult.GetOutput
            If index <> 0 OrElse ReturnValue Is Nothing Then Return Nothing
            If TypeOf ReturnValue Is IGPValue Then Return CType(ReturnValue, IGPValue)
            Return New GPStringClass() With {.Value = Convert.ToString(ReturnValue)}
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Class FieldType
        Implements ESRI.ArcGIS.Geoprocessing.IGPFieldType
    End Class

End Namespace
