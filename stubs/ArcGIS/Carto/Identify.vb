' Stand-in for the host's feature identify, display tables, table collection and default
' renderer (ESRI.ArcGIS.Carto): identify finds the layer's features under a shape; a layer
' without a renderer of its own draws every feature with one symbol for its shape type.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Partial Public Class FeatureLayer
        Implements IIdentify, IDisplayTable

        Private m_renderer As IFeatureRenderer

        ''' <summary>The layer's renderer: one symbol for every feature until another is set.</summary>
        Public Property Renderer As IFeatureRenderer Implements IGeoFeatureLayer.Renderer
            Get
                If m_renderer Is Nothing AndAlso FeatureClass IsNot Nothing Then m_renderer = New SimpleRendererClass(FeatureClass.ShapeType)
                Return m_renderer
            End Get
            Set(ByVal value As IFeatureRenderer)
                m_renderer = value
            End Set
        End Property

        ''' <summary>The features of the layer (within its definition) that the shape intersects,
        ''' one identify object each; Nothing when there is none.</summary>
        Public Function Identify(ByVal geom As IGeometry) As IArray Implements IIdentify.Identify
            Dim filter As New SpatialFilter() With {.Geometry = geom, .GeometryField = FeatureClass.ShapeFieldName, .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects}
            Dim found As New ArrayClass()
            Dim cursor As IFeatureCursor = Search(filter, False)
            Dim f As IFeature = cursor.NextFeature()
            Do While f IsNot Nothing
                found.Add(New FeatureIdentifyObjectClass() With {.Row = f, .Layer = Me})
                f = cursor.NextFeature()
            Loop
            If found.Count = 0 Then Return Nothing
            Return found
        End Function

        ''' <summary>The table the layer shows: its feature class (no joins).</summary>
        Public ReadOnly Property DisplayTable As ITable Implements IDisplayTable.DisplayTable
            Get
                Return CType(FeatureClass, ITable)
            End Get
        End Property
    End Class

    ''' <summary>A feature found by identify; flashing it draws nothing.</summary>
    Partial Public Class FeatureIdentifyObjectClass
        Implements IIdentifyObj, IRowIdentifyObject
        Public Property Row As IRow Implements IRowIdentifyObject.Row
        Public Property Layer As ILayer
        Public Sub Flash(ByVal display As IScreenDisplay) Implements IIdentifyObj.Flash
        End Sub
    End Class

    ''' <summary>A renderer with one symbol for every feature.</summary>
    Partial Public Class SimpleRendererClass
        Implements IFeatureRenderer, ILookupSymbol

        Public Property Symbol As ISymbol

        Public Sub New(ByVal shapeType As esriGeometryType)
            Dim color As New RgbColorClass() With {.Red = 0, .Green = 112, .Blue = 255}
            Select Case shapeType
                Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                    Symbol = New SimpleMarkerSymbolClass() With {.Color = color}
                Case esriGeometryType.esriGeometryPolyline
                    Symbol = New SimpleLineSymbolClass() With {.Color = color}
                Case Else
                    Symbol = New SimpleFillSymbolClass() With {.Color = color, .Outline = New SimpleLineSymbolClass()}
            End Select
        End Sub

        Public Function LookupSymbol(ByVal firstPass As Boolean, ByVal feature As IFeature) As ISymbol Implements ILookupSymbol.LookupSymbol
            Return Symbol
        End Function
    End Class

    ''' <summary>A unique-value renderer draws a feature with the symbol of its value in the
    ''' renderer's field, else the default symbol.</summary>
    Partial Public Class UniqueValueRenderer
        Implements ILookupSymbol

        Public Function LookupSymbol(ByVal firstPass As Boolean, ByVal feature As IFeature) As ISymbol Implements ILookupSymbol.LookupSymbol
            If FieldCount > 0 Then
                Dim index As Integer = feature.Fields.FindField(Field(0))
                If index >= 0 Then
                    Dim v As Object = feature.Value(index)
                    Dim key As String = If(v Is Nothing OrElse TypeOf v Is DBNull, "", Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                    Dim sym As ISymbol = Symbol(key)
                    If sym IsNot Nothing Then Return sym
                End If
            End If
            Return DefaultSymbol
        End Function
    End Class

    ''' <summary>The map's standalone tables as a table collection.</summary>
    Partial Public Class MapClass
        Implements ITableCollection

        Public ReadOnly Property TableCount As Integer Implements ITableCollection.TableCount
            Get
                Return StandaloneTableCount
            End Get
        End Property

        Public ReadOnly Property Table(ByVal index As Integer) As ITable Implements ITableCollection.Table
            Get
                Return StandaloneTable(index).Table
            End Get
        End Property
    End Class

End Namespace
