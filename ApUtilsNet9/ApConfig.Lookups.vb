' Lookup and geometry helpers for ArcGIS objects: they map subtype names to codes and back,
' resolve a table through the ApLayers registry, build closed rectangular polygons, find a feature
' layer in a map by its dataset name, open an object class from a workspace, and run a spatial
' query inside a selection set. The helpers share no state and can be called in any order. Each
' reports failure through a sentinel instead of throwing: Nothing, -1 or an empty string. Option
' Compare Text makes plain string comparisons in this file case-insensitive, and the lookups also
' pass vbTextCompare explicitly.
Option Compare Text

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ApFramework9

Partial Public Class ApConfig
    Inherits ApConfigG

#Region "Public Enumeration of Length different units"
    ''' <summary>
    ''' The members take the default values 0 to 7 in declaration order, from Inch = 0 to AcreD = 7,
    ''' so reordering them changes any stored or compared value; the abbreviation list in the
    ''' comment follows the same order.
    ''' </summary>
    Public Enum OtherUnit
        'IN, FT, MI, MM, CM, KM, M, AC
        Inch
        Foot
        Mile
        Millimeter
        Centimeter
        Kilometer
        Meter
        AcreD
    End Enum
#End Region

#Region "Return SubTypeCode for given SubTypeName. Return -1 if not found. (Not tested)"
    ''' <summary>
    ''' Walks the subtype enumerator, whose Next call returns a subtype name and fills lCode with
    ''' that subtype's code through its ByRef argument. The first name that matches
    ''' case-insensitively decides the result.
    ''' </summary>
    Public Function ReturnSubTypeCode(ByVal subTypes As ISubtypes, ByVal subTypeName As String) As Long
        'Return SubTypeCode for given SubTypeName. Return -1 if not found. (Not tested)
        Dim pEnumSubtype As IEnumSubtype
        Dim lCode As Long

        Dim sTypeName As String
        Dim bFound As Boolean = False
        Try
            pEnumSubtype = subTypes.Subtypes
            sTypeName = pEnumSubtype.Next(lCode)
            ' An empty or Nothing name from Next gives Len 0, which marks the end of the
            ' enumeration.
            Do While Len(sTypeName) > 0
                If StrComp(subTypeName, sTypeName, vbTextCompare) = 0 Then
                    bFound = True
                    ReturnSubTypeCode = lCode
                    Exit Do
                End If
                sTypeName = pEnumSubtype.Next(lCode)
            Loop
            ' Gives -1 when no name matched; an exception anywhere in the walk also gives -1.
            If Not bFound Then ReturnSubTypeCode = -1
        Catch ex As Exception
            ReturnSubTypeCode = -1
            Exit Function
        End Try
    End Function
#End Region

#Region "Return SubTypeName for given subTypeCode. Return '' if not found."
    ''' <summary>
    ''' Same enumeration as ReturnSubTypeCode, but matches on the code and returns the paired name,
    ''' for example code 2 gives whatever name Next returned together with 2.
    ''' </summary>
    Public Function ReturnSubTypeName(ByVal subTypes As ISubtypes, ByVal subTypeCode As Long) As String
        'Return SubTypeName for given subTypeCode. Return '' if not found. (Not tested)
        Dim pEnumSubtype As IEnumSubtype
        Dim lCode As Long

        Dim sTypeName As String
        Dim bFound As Boolean = False
        Try
            pEnumSubtype = subTypes.Subtypes
            sTypeName = pEnumSubtype.Next(lCode)
            Do While Len(sTypeName) > 0
                If lCode = subTypeCode Then
                    bFound = True
                    ReturnSubTypeName = sTypeName
                    Exit Do
                End If
                sTypeName = pEnumSubtype.Next(lCode)
            Loop
            ' Gives "" when no code matched; an exception also gives "", so callers cannot tell a
            ' missing code from a failed enumeration.
            If Not bFound Then ReturnSubTypeName = ""
        Catch ex As Exception
            ReturnSubTypeName = ""
            Exit Function
        End Try
    End Function
#End Region

#Region "Return ITable of a layer name (ApLayers system)"
    ''' <summary>
    ''' Shared, so it can be called without an ApConfig instance. The lookup order is name, then
    ''' TagName, then alias, so a name match wins over a tag or alias that equals the same string.
    ''' </summary>
    Public Shared Function GetTableFromApLayers(ByVal cApLayers As ApLayers, ByVal sTblName As String) As ITable
        'Open a table by its tableName, which has been added to the ArcMap through Ap-layer system.
        'scheme. It can be a name, alias, or TagName.
        'Return Nothing if fail to fine
        GetTableFromApLayers = Nothing
        Dim pApLayer As ApLayer
        Dim pFtrLayer As IFeatureLayer
        Try
            pApLayer = cApLayers.GetApLayerByName(sTblName)
            If pApLayer Is Nothing Then pApLayer = cApLayers.GetApLayerByTagName(sTblName)
            If pApLayer Is Nothing Then pApLayer = cApLayers.GetApLayerByAlias(sTblName)
            ' If none of the three lookups found a layer, the result stays Nothing.
            If Not pApLayer Is Nothing Then
                ' An ApLayer without pLayer is treated as a stand-alone table, and its pTable is
                ' returned as it is.
                If pApLayer.pLayer Is Nothing Then
                    GetTableFromApLayers = pApLayer.pTable
                    Exit Function
                Else
                    ' The implicit cast throws if pLayer is not a feature layer; the empty Catch
                    ' then leaves the result as Nothing.
                    pFtrLayer = pApLayer.pLayer
                    ' The feature class is returned through the ITable interface.
                    GetTableFromApLayers = pFtrLayer.FeatureClass
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
#End Region

#Region "Make a polygon from coordinate"
    ''' <summary>
    ''' Builds a rectangle ring from the extents. For xMin=0, yMin=0, xMax=10, yMax=5 the vertices
    ''' are (0,0), (0,5), (10,5), (10,0) and back to (0,0), which is clockwise, the orientation
    ''' ArcGIS uses for an outer ring.
    ''' </summary>
    Public Function MakePolygon(ByVal xMin As Double, ByVal yMin As Double, _
        ByVal xMax As Double, ByVal yMax As Double) As IGeometry
        Dim pPColl As IPointCollection
        Dim p1 As IPoint
        Dim p2 As IPoint
        Dim p3 As IPoint
        Dim p4 As IPoint

        pPColl = New Polygon
        p1 = New ESRI.ArcGIS.Geometry.Point
        p2 = New ESRI.ArcGIS.Geometry.Point
        p3 = New ESRI.ArcGIS.Geometry.Point
        p4 = New ESRI.ArcGIS.Geometry.Point

        p1.PutCoords(xMin, yMin)
        p2.PutCoords(xMin, yMax)
        p3.PutCoords(xMax, yMax)
        p4.PutCoords(xMax, yMin)

        pPColl.AddPoint(p1)
        pPColl.AddPoint(p2)
        pPColl.AddPoint(p3)
        pPColl.AddPoint(p4)
        ' Repeats the first vertex so that the ring closes on its starting point.
        pPColl.AddPoint(p1)

        MakePolygon = pPColl
    End Function

    ''' <summary>
    ''' Adds the four points in the given order and closes the ring on p1, so the caller must supply
    ''' them in ring order, not diagonally.
    ''' </summary>
    Public Function MakePolygon(ByVal p1 As IPoint, ByVal p2 As IPoint, _
    ByVal p3 As IPoint, ByVal p4 As IPoint) As IGeometry
        Dim pPColl As IPointCollection
        pPColl = New Polygon
        pPColl.AddPoint(p1)
        pPColl.AddPoint(p2)
        pPColl.AddPoint(p3)
        pPColl.AddPoint(p4)
        pPColl.AddPoint(p1)
        MakePolygon = pPColl
    End Function
#End Region

#Region "Return Feature layer by layer's file name"
    Public Function ReturnFeatureLayerByDatabaseName(ByVal map As IMap, ByVal sLayerDatabaseName As String) As IFeatureLayer
        'Search through layers in the Map, and top layer of group layer, if found, then return.
        'If found more than once, pop up a message to ask to remove the duplicate layer and return Nothing.
        Try
            Dim nLayers As Integer
            Dim i As Integer, j As Integer, nFouned As Integer
            Dim pCtlLayer As ICompositeLayer
            Dim pFtrClass As IFeatureClass
            Dim pFtrLayer As IFeatureLayer, pGroupLayer As IGroupLayer, pLayer As ILayer
            Dim sNames() As String
            ' Scans top-level layers and the direct children of top-level group layers only;
            ' layers inside nested groups are not visited.
            For i = 0 To map.LayerCount - 1
                pLayer = map.Layer(i)
                If TypeOf pLayer Is IGroupLayer Then
                    pGroupLayer = pLayer
                    pCtlLayer = pGroupLayer
                    For j = 0 To pCtlLayer.Count - 1
                        If TypeOf pCtlLayer.Layer(j) Is IFeatureLayer Then
                            pFtrLayer = pCtlLayer.Layer(j)
                            pFtrClass = pFtrLayer.FeatureClass
                            If Not pFtrClass Is Nothing Then
                                ' Only the text after the last dot is compared, so "owner.Parcels"
                                ' and "db.owner.PARCELS" both match "parcels".
                                sNames = CType(pFtrClass, IDataset).Name.Split(".")
                                nLayers = sNames.GetLength(0) - 1
                                If StrComp(sNames(nLayers), sLayerDatabaseName, vbTextCompare) = 0 Then
                                    ' Each match overwrites the result, so with a single match
                                    ' that layer is returned; with no match the result stays
                                    ' Nothing.
                                    ReturnFeatureLayerByDatabaseName = pFtrLayer
                                    nFouned = nFouned + 1
                                End If
                            End If
                        End If
                    Next
                End If
                If TypeOf pLayer Is IFeatureLayer Then
                    pFtrLayer = pLayer
                    pFtrClass = pFtrLayer.FeatureClass
                    If Not pFtrClass Is Nothing Then
                        sNames = CType(pFtrClass, IDataset).Name.Split(".")
                        nLayers = sNames.GetLength(0) - 1
                        If StrComp(sNames(nLayers), sLayerDatabaseName, vbTextCompare) = 0 Then
                            ReturnFeatureLayerByDatabaseName = pFtrLayer
                            nFouned = nFouned + 1
                        End If
                    End If
                End If
            Next

            ' Two or more matches make the name ambiguous, so the user is told and Nothing is
            ' returned.
            If nFouned > 1 Then
                ShowMsg("More than one layer with same feature class name found in the map. " _
                + "Please remove the layer(s) and try again!", MsgBoxStyle.Information, "ReturnFeatureLayerByDatabaseName", False, -1L)
                ReturnFeatureLayerByDatabaseName = Nothing
            End If

        Catch ex As Exception
            ' Failures are logged and turned into Nothing.
            write2Log(ex.ToString, True, -1L, True)
            ReturnFeatureLayerByDatabaseName = Nothing
        End Try
    End Function
#End Region

#Region "Open ObjectClass in a workspace"
    ''' <summary>
    ''' Searches in two passes: first the classes inside each feature dataset, then every top-level
    ''' dataset. The first dataset whose last dot-separated name segment matches and which is an
    ''' IObjectClass is returned; otherwise the result stays Nothing.
    ''' </summary>
    Public Function OpenObjectClass(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, _
                ByVal featureClassName As String) As ESRI.ArcGIS.Geodatabase.IObjectClass
        Dim Datasets As ESRI.ArcGIS.Geodatabase.IEnumDataset
        Dim subsets As ESRI.ArcGIS.Geodatabase.IEnumDataset
        Dim mydataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim featureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim aName() As String
        Dim aSize As Integer
        Try
            featureWorkspace = workspace

            Datasets = workspace.Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureDataset)
            mydataset = Datasets.Next

            Do While Not mydataset Is Nothing
                subsets = mydataset.Subsets
                ' mydataset is reused for the inner walk, so the outer enumerator is advanced
                ' again only after the inner loop has finished, at the end of this loop.
                mydataset = subsets.Next

                Do While Not mydataset Is Nothing
                    aName = Split(mydataset.Name, ".")
                    aSize = aName.Length
                    If StrComp(featureClassName, aName(aSize - 1), vbTextCompare) = 0 Then
                        ' A dataset whose name matches but which is not an object class is
                        ' skipped, and the search continues.
                        If TypeOf mydataset Is IObjectClass Then
                            OpenObjectClass = mydataset
                            Exit Function
                        End If
                    End If
                    mydataset = subsets.Next
                Loop
                mydataset = Datasets.Next
            Loop

            'Try whether it is a stand-alone table.
            Datasets = workspace.Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTAny)
            ' This pass covers stand-alone tables and feature classes that sit outside any feature
            ' dataset.
            mydataset = Datasets.Next

            Do While Not mydataset Is Nothing
                aName = Split(mydataset.Name, ".")
                aSize = aName.Length
                If StrComp(featureClassName, aName(aSize - 1), vbTextCompare) = 0 Then
                    If TypeOf mydataset Is IObjectClass Then
                        OpenObjectClass = mydataset
                        Exit Function
                    End If
                End If
                mydataset = Datasets.Next
            Loop
        Catch ex As Exception
            write2Log(ex.ToString, True, -1L, True)
            OpenObjectClass = Nothing
        End Try
    End Function
#End Region

#Region "Spatial Query From Selection Set"
    ''' <summary>
    ''' Restricts the search to the features already in selectionSet that meet SpatialRelation
    ''' against geometry.
    ''' </summary>
    Public Function SpatialQueryFromSelectionSet(ByVal selectionSet As ISelectionSet, _
        ByVal geometry As IGeometry, _
        ByVal SpatialRelation As esriSpatialRelEnum) As IFeatureCursor
        '    selectionSet- e.g.FeatureLayer.Selectionset
        '    geometry- the geometry to spatial qeury
        '    SpatialRelation-the spatial relation. eg  esriSpatialRelIntersects

        Dim featurecursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim spatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Try
            spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            With spatialFilter
                .Geometry = geometry
                ' The geometry field name is fixed as "SHAPE", so sets whose shape field has
                ' another name are not matched by this filter.
                .GeometryField = "SHAPE"
                .SpatialRel = SpatialRelation
            End With
            ' Passing False for recycling gives a separate feature object per row, so rows taken
            ' from the cursor can be kept. The cursor comes back through the out argument.
            selectionSet.Search(spatialFilter, False, featurecursor)
            SpatialQueryFromSelectionSet = featurecursor
        Catch ex As Exception
            ' An exception gives Nothing instead of a cursor.
            SpatialQueryFromSelectionSet = Nothing
        End Try
    End Function
#End Region

End Class
