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

        ''' <summary>The fields of the view's data, found by name.</summary>
        Public ReadOnly Property FieldInfo As IGPFieldInfo Implements IGPTableView.FieldInfo
            Get
                Return New GPFieldInfo(Fields)
            End Get
        End Property
    End Class

    Friend Class GPFieldInfo
        Implements IGPFieldInfo

        Private ReadOnly m_fields As IFields

        Public Sub New(ByVal fields As IFields)
            m_fields = fields
        End Sub

        Public Function FindFieldByName(ByVal name As String) As Integer Implements IGPFieldInfo.FindFieldByName
            Return m_fields.FindField(name)
        End Function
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

        ''' <summary>The table at a catalog path (or of a layer, table or view of that name).</summary>
        Public Function OpenTableFromString(ByVal catalogPath As String) As ITable Implements IGPUtilities.OpenTableFromString
            Dim t As ITable = TryCast(GPData.OpenByText(catalogPath), ITable)
            If t Is Nothing Then Throw New Runtime.InteropServices.COMException("Cannot open table " & catalogPath)
            Return t
        End Function

        ''' <summary>The feature class at a catalog path (or of a layer of that name).</summary>
        Public Function OpenFeatureClassFromString(ByVal catalogPath As String) As IFeatureClass Implements IGPUtilities.OpenFeatureClassFromString
            Dim fc As IFeatureClass = TryCast(GPData.OpenByText(catalogPath), IFeatureClass)
            If fc Is Nothing Then Throw New Runtime.InteropServices.COMException("Cannot open feature class " & catalogPath)
            Return fc
        End Function

        ''' <summary>The raster dataset a raster layer or raster path value names.</summary>
        Public Sub DecodeRasterLayer(ByVal value As IGPValue, <Runtime.InteropServices.Out> ByRef rasterDataset As IRasterDataset) Implements IGPUtilities.DecodeRasterLayer
            rasterDataset = Nothing
            If value Is Nothing OrElse value.IsEmpty() Then Return
            rasterDataset = TryCast(GPData.OpenByText(value.GetAsText()), IRasterDataset)
            If rasterDataset Is Nothing Then
                Try
                    rasterDataset = ESRI.ArcGIS.StandIn.RasterFiles.Open(value.GetAsText())
                Catch ex As Exception
                    rasterDataset = Nothing
                End Try
            End If
        End Sub

        ''' <summary>The raster of a raster layer or raster path value.</summary>
        Public Function DecodeRaster(ByVal value As IGPValue) As IRaster Implements IGPUtilities.DecodeRaster
            If value IsNot Nothing Then
                Dim layer As ESRI.ArcGIS.Carto.IRasterLayer = TryCast(GPData.Resolve(value.GetAsText()), ESRI.ArcGIS.Carto.IRasterLayer)
                If layer IsNot Nothing Then Return layer.Raster
            End If
            Dim ds As IRasterDataset = Nothing
            DecodeRasterLayer(value, ds)
            Return If(ds Is Nothing, Nothing, ds.CreateDefaultRaster())
        End Function

        ''' <summary>Outputs can be added when the host has a focus map.</summary>
        Public Function CanAddToMap() As Boolean Implements IGPUtilities.CanAddToMap
            Return TypeOf ESRI.ArcGIS.StandIn.StandInData.FocusMap Is ESRI.ArcGIS.Carto.IMap
        End Function

        ''' <summary>Adds the data a value names to the focus map under the name: a feature class
        ''' as a feature layer, a raster as a raster layer, a table as a standalone table; a layer
        ''' or table of that name already there is given the new data.</summary>
        Public Sub AddToMap(ByVal value As IGPValue, ByVal name As String, ByVal addToTop As Boolean, ByVal layerFile As Object) Implements IGPUtilities.AddToMap
            Dim map As ESRI.ArcGIS.Carto.IMap = TryCast(ESRI.ArcGIS.StandIn.StandInData.FocusMap, ESRI.ArcGIS.Carto.IMap)
            If map Is Nothing OrElse value Is Nothing Then Return
            Dim ds As IDataset = GPData.OpenByText(value.GetAsText())
            If ds Is Nothing Then Return
            If String.IsNullOrEmpty(name) Then name = ds.Name
            If TypeOf ds Is IFeatureClass Then
                Dim existing As ESRI.ArcGIS.Carto.IFeatureLayer = TryCast(GPData.FindMapLayer(name), ESRI.ArcGIS.Carto.IFeatureLayer)
                If existing IsNot Nothing Then
                    existing.FeatureClass = CType(ds, IFeatureClass)
                Else
                    map.AddLayer(New ESRI.ArcGIS.Carto.FeatureLayerClass() With {.FeatureClass = CType(ds, IFeatureClass), .Name = name})
                End If
            ElseIf TypeOf ds Is IRasterDataset Then
                If GPData.FindMapLayer(name) Is Nothing Then
                    Dim rl As New ESRI.ArcGIS.Carto.RasterLayerClass() With {.Name = name}
                    rl.CreateFromDataset(CType(ds, IRasterDataset))
                    map.AddLayer(rl)
                End If
            ElseIf TypeOf ds Is ITable Then
                Dim existing As ESRI.ArcGIS.Carto.IStandaloneTable = GPData.FindMapTable(name)
                If existing IsNot Nothing Then
                    existing.Table = CType(ds, ITable)
                ElseIf TypeOf map Is ESRI.ArcGIS.Carto.IStandaloneTableCollection Then
                    CType(map, ESRI.ArcGIS.Carto.IStandaloneTableCollection).AddStandaloneTable(New ESRI.ArcGIS.Carto.StandaloneTable() With {.Table = CType(ds, ITable), .Name = name})
                End If
            End If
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
