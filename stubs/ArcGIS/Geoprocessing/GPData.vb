' Stand-in plumbing, not part of the host's libraries: how the geoprocessing stand-in finds the
' data a parameter names: a layer or standalone table of the focus map by its name, an
' in-memory view made by an earlier tool of the session, or a dataset by its catalog path.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.StandIn

Namespace ESRI.ArcGIS.Geoprocessing

    Public Module GPData

        ''' <summary>In-memory views of the session by name (the output of a query table tool),
        ''' usable as a table or feature class by the next tool.</summary>
        Public ReadOnly Views As New Dictionary(Of String, ITable)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Outputs of the session's tools by their bare name (as the host adds them to
        ''' the map), to their catalog path.</summary>
        Public ReadOnly Outputs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Private Function Map() As IMap
            Return TryCast(StandInData.FocusMap, IMap)
        End Function

        Private Iterator Function AllLayers(ByVal layers As IEnumerable(Of ILayer)) As IEnumerable(Of ILayer)
            For Each l As ILayer In layers
                If l Is Nothing Then Continue For
                Yield l
                If TypeOf l Is ICompositeLayer Then
                    Dim c As ICompositeLayer = CType(l, ICompositeLayer)
                    For Each inner As ILayer In AllLayers(Enumerable.Range(0, c.Count).Select(Function(i) c.Layer(i)))
                        Yield inner
                    Next
                End If
            Next
        End Function

        ''' <summary>The layers of the focus map, group layers opened, top first.</summary>
        Public Function MapLayers() As IList(Of ILayer)
            Dim m As IMap = Map()
            If m Is Nothing Then Return New List(Of ILayer)
            Return AllLayers(Enumerable.Range(0, m.LayerCount).Select(Function(i) m.Layer(i))).ToList()
        End Function

        ''' <summary>The layer of the focus map with that name (without regard to case), or Nothing.</summary>
        Public Function FindMapLayer(ByVal name As String) As ILayer
            If String.IsNullOrEmpty(name) Then Return Nothing
            Return MapLayers().FirstOrDefault(Function(l) String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The standalone table of the focus map with that name, or Nothing.</summary>
        Public Function FindMapTable(ByVal name As String) As IStandaloneTable
            Dim tables As IStandaloneTableCollection = TryCast(Map(), IStandaloneTableCollection)
            If tables Is Nothing OrElse String.IsNullOrEmpty(name) Then Return Nothing
            For i As Integer = 0 To tables.StandaloneTableCount - 1
                Dim t As IStandaloneTable = tables.StandaloneTable(i)
                If t IsNot Nothing AndAlso String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase) Then Return t
            Next
            Return Nothing
        End Function

        ''' <summary>The dataset at a catalog path, or Nothing where there is none.</summary>
        Public Function OpenPath(ByVal path As String) As IDataset
            If String.IsNullOrEmpty(path) Then Return Nothing
            Try
                Return StandInData.OpenDataset(path)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>What a parameter's text names: a session view (ITable), a map layer
        ''' (ILayer), a standalone table (IStandaloneTable) or a dataset by path (IDataset);
        ''' Nothing when it names none.</summary>
        Public Function Resolve(ByVal text As String) As Object
            If String.IsNullOrEmpty(text) Then Return Nothing
            text = text.Trim().Trim("'"c, """"c)
            SyncLock Views
                Dim v As ITable = Nothing
                If Views.TryGetValue(text, v) Then Return v
            End SyncLock
            Dim layer As ILayer = FindMapLayer(text)
            If layer IsNot Nothing Then Return layer
            Dim table As IStandaloneTable = FindMapTable(text)
            If table IsNot Nothing Then Return table
            Dim path As String = Nothing
            SyncLock Outputs
                If Outputs.TryGetValue(text, path) Then text = path
            End SyncLock
            Return OpenPath(text)
        End Function

        ''' <summary>The dataset behind what a text names (a layer's feature class, a table's
        ''' table, a view, or the dataset at the path), or Nothing.</summary>
        Public Function OpenByText(ByVal text As String) As IDataset
            Dim o As Object = Resolve(text)
            If TypeOf o Is IFeatureLayer Then Return TryCast(CType(o, IFeatureLayer).FeatureClass, IDataset)
            If TypeOf o Is IStandaloneTable Then Return TryCast(CType(o, IStandaloneTable).Table, IDataset)
            If TypeOf o Is IRasterLayer Then Return TryCast(RasterDatasetOf(CType(o, IRasterLayer)), IDataset)
            Return TryCast(o, IDataset)
        End Function

        ''' <summary>The raster dataset a raster layer shows.</summary>
        Friend Function RasterDatasetOf(ByVal layer As IRasterLayer) As IRasterDataset
            If layer.Raster Is Nothing Then Return Nothing
            Dim r2 As ESRI.ArcGIS.DataSourcesRaster.IRaster2 = TryCast(layer.Raster, ESRI.ArcGIS.DataSourcesRaster.IRaster2)
            If r2 IsNot Nothing Then Return r2.RasterDataset
            Return TryCast(layer.Raster, IRasterDataset)
        End Function

        ''' <summary>The where clause of a feature layer: its definition query and, where it has
        ''' selected features, their object IDs; empty when it has neither.</summary>
        Public Function LayerWhereClause(ByVal layer As ILayer) As String
            Dim parts As New List(Of String)
            Dim def As IFeatureLayerDefinition = TryCast(layer, IFeatureLayerDefinition)
            If def IsNot Nothing AndAlso Not String.IsNullOrEmpty(def.DefinitionExpression) Then parts.Add("(" & def.DefinitionExpression & ")")
            Dim sel As IFeatureSelection = TryCast(layer, IFeatureSelection)
            Dim fl As IFeatureLayer = TryCast(layer, IFeatureLayer)
            If sel IsNot Nothing AndAlso fl IsNot Nothing AndAlso fl.FeatureClass IsNot Nothing Then
                Dim set1 As ISelectionSet = sel.SelectionSet
                If set1 IsNot Nothing AndAlso set1.Count > 0 Then
                    Dim ids As New List(Of String)
                    Dim cursor As ICursor = Nothing
                    set1.Search(Nothing, False, cursor)
                    Dim row As IRow = cursor.NextRow()
                    While row IsNot Nothing
                        ids.Add(row.OID.ToString(Globalization.CultureInfo.InvariantCulture))
                        row = cursor.NextRow()
                    End While
                    parts.Add(fl.FeatureClass.OIDFieldName & " IN (" & String.Join(",", ids) & ")")
                End If
            End If
            Return String.Join(" AND ", parts)
        End Function

    End Module

End Namespace
