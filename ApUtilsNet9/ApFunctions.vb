Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Imports System.Windows.Forms

''' <summary>
''' Every member is Shared, so the helpers are called on the class without creating an instance.
''' </summary>
Public Class ApFunctions
    Public Shared s As String


    '========================================================================================
    ' Procedure : populateCombo
    ' Purpose   : Reset and fill a combo box up with values from a given field in a given table
    '             .Add(<value>) is NOT case-sensitive
    '             .Items.Add(<value>) is CASE-sensitive, duplicates get ignored
    ' Requires  : pTable,                 Table to use for combo
    '             pQF,                    Query to populate combo
    '             valueField,             value field
    '             cbobox,                 Combo box object
    '             dispText,               Text for first (default blank) line of the combo box
    '             bReset,                 true: delete all values from before
    '             htName2OID:             Hashtable: keys = values in combobox, item0 = OID
    '
    ' Over-Load Missing Arguments
    '========================================================================================
    Public Shared Function populateCombo(ByRef cbobox As System.Windows.Forms.ComboBox, _
                    ByVal pTable As ITable, _
                    ByVal valueField As String, _
                    Optional ByVal pQF As IQueryFilter = Nothing, _
                    Optional ByVal dispText As String = "", _
                    Optional ByVal bAdd As Boolean = False, _
                    Optional ByVal bReset As Boolean = True, _
                    Optional ByRef htName2OID As Hashtable = Nothing) _
                    As Integer

        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim sText As String
        Dim i As Integer
        Dim n As Integer

        Try

            pCursor = pTable.Search(pQF, False)
            pRow = pCursor.NextRow

            ' If valueField is not found, FindField returns -1 and reading the first row throws.
            ' The exception is logged, and the list has already been cleared when bReset is True.
            n = pCursor.Fields.FindField(valueField)

            If bReset Then
                cbobox.Items.Clear()
            End If

            Do While Not pRow Is Nothing
                sText = "" & pRow.Value(n)

                If Not htName2OID Is Nothing Then
                    Try
                        ' Hashtable.Add throws on a key it already holds. The exception is logged,
                        ' and the OID of the first row with that text is kept.
                        htName2OID.Add(sText, pRow.OID)
                    Catch ex As Exception
                        ApConfigBasic.write2Log("apFunctions.populateCombo," & ex.ToString & ", oid=" & pRow.OID & ", " & _
                                                    valueField & "=" & sText, False, -1, True)
                    End Try
                End If
                ' Every row adds an item, so the list can show the same text more than once while
                ' htName2OID keeps only one OID for it.
                i = cbobox.Items.Add(sText)
                pRow = pCursor.NextRow
            Loop

            If dispText <> "" Then
                ' The default line is matched without regard to case or surrounding spaces. If no
                ' item matches, it is added when bAdd is True, otherwise the first item is
                ' selected.
                cboSetText(cbobox, dispText, False, bAdd, False)
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log("ApConfig.populateCombo, " & ex.ToString, True, -1, True)
        Finally
            If Not pCursor Is Nothing Then
                ' The cursor is released here so its COM object is freed now rather than whenever
                ' the garbage collector runs.
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function


    '========================================================================================
    ' Procedure : cboSetText
    ' Purpose   : Set text in a combobox
    '             if a value not in combo box, and bAdd=true: add and select it
    '             if a value not in combo box, and bAdd=false: select first line
    ' Requires  : cbobox,      combobox
    '             aText:        Text that has to be set
    '             bCaseSensitive,
    '             bAdd
    '             bTrimSpaces: bool, allowing white space at begin/end within the value
    ' Notes     :
    '========================================================================================
    Public Shared Function cboSetText(ByRef cbobox As System.Windows.Forms.ComboBox, _
                                      ByVal aText As String, Optional ByVal bCaseSensitive As Boolean = False, _
                                      Optional ByVal bAdd As Boolean = False, _
                                      Optional ByVal bTrimSpaces As Boolean = False) _
                                      As Integer
        Dim i As Integer
        Dim sText As String
        Dim bDone As Boolean

        Dim newItem As Integer

        Try

            bDone = False

            If Not bCaseSensitive Then
                ' Because the search text is upper-cased, an item added under bAdd appears in
                ' upper case. For example, "Meters" is added as "METERS".
                aText = UCase(aText)
            End If
            If bTrimSpaces Then
                aText = Trim(aText)
            End If

            ' Empty or all-space text never matches an item. It is added when bAdd is True,
            ' otherwise the first item is selected.
            If Len(Trim(aText)) > 0 Then
                For i = 0 To cbobox.Items.Count - 1
                    sText = CStr(cbobox.Items(i))
                    If bTrimSpaces Then sText = Trim(sText)
                    If Not bCaseSensitive Then sText = UCase(sText)
                    If sText = aText Then
                        cbobox.SelectedIndex = i
                        bDone = True
                        Exit For
                    End If
                Next i
            End If

            If Not bDone Then
                If bAdd Then
                    newItem = cbobox.Items.Add(aText)
                    cbobox.SelectedIndex = newItem
                Else
                    ' With an empty list and bAdd False, the selection is left unchanged.
                    If cbobox.Items.Count > 0 Then
                        cbobox.SelectedIndex = 0
                    End If
                End If
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log("cboSetText: " & ex.ToString, True, -1, True)
        End Try
    End Function


    '========================================================================================
    ' Procedure : CopyAllDomains
    ' Purpose   : copy all domains from one workspace to another workspace
    ' Requires  : fromWorkspace      source workspace
    '             toWorkspace        target workspace
    '========================================================================================
    Public Shared Function CopyAllDomains(ByVal fromWorkspace As IWorkspace, ByVal toWorkSpace As IWorkspace) As Boolean

        Dim pDomain As IDomain
        Dim pClone As IClone
        Dim fromDomains As IEnumDomain
        Dim pFromWSDomains As IWorkspaceDomains
        Dim pToWSDomains As IWorkspaceDomains

        CopyAllDomains = True

        Try

            pFromWSDomains = fromWorkspace
            pToWSDomains = toWorkSpace
            fromDomains = pFromWSDomains.Domains

            If Not fromDomains Is Nothing Then
                pDomain = fromDomains.Next
                Do Until pDomain Is Nothing
                    'Make a copy for the target workspace
                    pClone = pDomain
                    ' The clone is added to the target rather than the source domain object
                    ' itself.
                    pDomain = pClone.Clone
                    ' A domain whose name already exists in the target is skipped, not replaced,
                    ' even if its values differ. The result is still True.
                    If pToWSDomains.DomainByName(pDomain.Name) Is Nothing Then
                        pToWSDomains.AddDomain(pDomain)
                    End If
                    pDomain = fromDomains.Next()
                Loop
            End If
            CopyAllDomains = True

        Catch ex As Exception
            ApConfigBasic.write2Log("ApFunctions.CopyAllDomains, " & ex.ToString, False, -1, True)
            ' Domains added before the failure stay in the target workspace.
            CopyAllDomains = False
        End Try
    End Function

    '========================================================================================
    ' Procedure : DeleteFolder
    ' Purpose   : delete a folder (including all subfolders and files)
    ' Requires  : foldername
    ' Return    : True/false
    '========================================================================================
    Public Shared Function DeleteFolder(ByVal pathName As String) As Boolean
        Try
            Dim theDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(pathName)
            ' Delete(True) removes all contents recursively. A missing folder throws and gives
            ' False.
            theDir.Delete(True)
            DeleteFolder = True
        Catch ex As Exception
            DeleteFolder = False
        End Try
    End Function

    '========================================================================================
    ' Procedure : DeleteFile
    ' Purpose   : delete a file
    ' Requires  : fileName
    ' Return    : True if deleted, false if not deleted
    '========================================================================================

    Public Shared Function DeleteFile(ByVal fileNameFull As String) As Boolean
        ' The path is checked here, outside the Try, so a malformed path throws to the caller
        ' instead of returning False.
        Dim fInfo As New System.IO.FileInfo(fileNameFull)
        Try
            ' FileInfo.Delete does not throw for a file that does not exist, so a missing file
            ' also returns True.
            fInfo.Delete()
            DeleteFile = True
        Catch ex As Exception
            DeleteFile = False
        End Try
    End Function

    '========================================================================================
    ' Procedure : DeleteDataset
    ' Purpose   : delete a dataset (feature class, table, raster)
    ' Requires  : dataset
    ' Return    : True if deleted, false if not deleted
    '========================================================================================
    Public Shared Function DeleteDataset(ByVal dataset As IDataset) As Boolean
        Try
            ' A Nothing dataset raises an exception that is caught, giving False.
            dataset.Delete()
            DeleteDataset = True
        Catch ex As Exception
            DeleteDataset = False
        End Try
    End Function

    '========================================================================================
    ' Procedure : removePoints
    ' Purpose   : Remove all points of a polygon, that are duplicate
    '             to the first
    ' Requires  : pPoly:      Polygon
    '             nMaxPoints: maximum number of points
    '             dSearchTol: >0: search within rounding boundary of dSearchTol
    '             =0: search for exact values
    '
    ' Returns   : Polygon with points removed
    '========================================================================================
    Public Shared Function removePoints(ByVal pPoly As IPolygon, _
                            Optional ByVal nMaxPoints As Integer = 400, Optional ByVal dSearchTol As Double = 0) _
                                        As IPolygon

        Dim pArea As IArea
        Dim pClone As IClone
        Dim pGeom As IGeometry
        Dim pPoint As IPoint
        Dim pPointColl As IPointCollection
        Dim pPointF, pPointT As IPoint
        Dim pgeomColl As IGeometryCollection
        Dim pPolyClone As IPolygon
        Dim pTopoOp As ITopologicalOperator
        Dim i As Integer

        Dim aTimer As Long = DateTime.Now.Ticks

        Try

            'the polygon has to have at least 3 points. First delete all duplicate points that match the first point
            'the area must be >0 after this

            pArea = pPoly
            ' The search works on a clone, so the caller's polygon is never changed. After an
            ' exception the unmodified input is returned instead.
            pClone = pPoly
            pPolyClone = pClone.Clone

            pPointColl = pPolyClone
            pPointF = pPointColl.Point(0)
            pPointT = pPointColl.Point(pPointColl.PointCount - 1)

            pTopoOp = pPointF

            If (dSearchTol > 0) Then
                'No point within the radius "dSearchDist"
                pTopoOp = pPointF
                ' With a tolerance the first point becomes a disc of radius dSearchTol, so a last
                ' point within that distance counts as a match.
                pGeom = pTopoOp.Buffer(dSearchTol)
                pTopoOp = pGeom
            End If

            'Search for identical points, starting at the last point going down towards the first.
            pPoint = pTopoOp.Intersect(pPointT, esriGeometryDimension.esriGeometry0Dimension)

            If (pPoint.IsEmpty) Then
                'Start removing points from the end
                i = 0
                ' Points are dropped from the end one at a time until the last point meets the
                ' first point or its disc.
                Do While pPoint.IsEmpty
                    i = i + 1
                    pPointColl.RemovePoints(pPointColl.PointCount - 1, 1) 'remove last point
                    pPointT = pPointColl.Point(pPointColl.PointCount - 1) 'set new last point again

                    pPoint = pTopoOp.Intersect(pPointT, esriGeometryDimension.esriGeometry0Dimension)

                    If (i > nMaxPoints) Then
                        ApConfigBasic.write2Log("removePoints: limitation of " & nMaxPoints & " point reached.", True, aTimer, True)
                        Exit Do
                    End If
                Loop
            End If

        Catch ex As Exception
            pPolyClone = pPoly
            ApConfigBasic.write2Log("removePoints: " & ex.ToString, False, -1, True)
        Finally
            Try
                If (ApConfig.apProgMgr.iProgDebug <> 0) Then
                    ApConfigBasic.write2Log("removePoints finished.", False, aTimer, True)
                End If
            Catch ex As Exception
            End Try
        End Try

        Return pPolyClone

    End Function

    '========================================================================================
    ' Procedure : polygonCleanUp
    ' Purpose   : Delete internal rings (doughnuts) from polygon geometry
    ' Requires  : pGeom: Geometry of polygon
    '
    ' Returns   : Geometry of polygon with all rings removed that are shorter than the longest ring
    '========================================================================================
    Public Shared Function polygonCleanUp(ByVal pGeom As IGeometry) As IGeometry
        Dim pGeomColl As IGeometryCollection
        Dim pPolygon As IPolygon
        Dim pRing As IRing
        Dim L As Double
        Dim index As Integer
        Dim pRingMaxl As IRing
        Dim pLength As Double

        Try
            ' If pGeom is not a polygon the cast throws, the exception is swallowed and Nothing is
            ' returned.
            pPolygon = pGeom
            pGeomColl = pPolygon
            If pGeomColl.GeometryCount > 1 Then

                'find ring with maximum length
                For index = 0 To pGeomColl.GeometryCount - 1
                    pRing = pGeomColl.Geometry(index)
                    If (index = 0) Then
                        pRingMaxl = pRing
                        pLength = pRing.Length
                    ElseIf (pRing.Length > pLength) Then
                        pRingMaxl = pRing
                        pLength = pRing.Length
                    End If
                Next

                'remove all rings that are not equal to the maximum ring
                For index = pGeomColl.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomColl.Geometry(index)
                    L = pRing.Length
                    If (L <> pLength) Then
                        pGeomColl.RemoveGeometries(index, 1)
                    End If
                Next
            End If

        Catch
        End Try

        Return pPolygon
    End Function

    '========================================================================================
    ' Procedure : getPolygons
    ' Purpose   : create a collection of polygons; each polygon being one ring
    ' Requires  : ppolygon
    ' Return    : Collection of polygons
    '========================================================================================
    Public Shared Function getPolygons(ByVal pPolygon As IPolygon, ByRef indexOfMaxPoly As String) As Collection
        Dim pPointColl0 As IPointCollection
        Dim pPointColl1 As IPointCollection
        Dim pGeomColl0 As IGeometryCollection
        Dim pPolygonFromRing As IPolygon
        Dim pRing As IRing
        Dim pRingMaxl As IRing
        Dim L As Double
        Dim index As Integer
        Dim n As Integer
        Dim i As Integer
        Dim polys As Collection
        Dim pLength As Double
        Dim indexOfMax As Integer
        Dim pPoint As IPoint

        Dim aTimer As Long = DateTime.Now.Ticks

        polys = New Collection
        Try
            pGeomColl0 = pPolygon
            ' For a polygon with one ring the input object itself goes into the collection. With
            ' several rings every ring is copied point by point into a new polygon, so the input
            ' is never changed.
            If pGeomColl0.GeometryCount > 1 Then

                'find ring with maximum length
                For index = 0 To pGeomColl0.GeometryCount - 1
                    pRing = pGeomColl0.Geometry(index)
                    If (index = 0) Then
                        pRingMaxl = pRing
                        pLength = pRing.Length
                    ElseIf (pRing.Length > pLength) Then
                        pRingMaxl = pRing
                        pLength = pRing.Length
                    End If
                Next

                'from the end, add the first ring with the maximum length to the collection
                For index = pGeomColl0.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomColl0.Geometry(index)
                    L = pRing.Length
                    If (L = pLength) Then
                        indexOfMax = index
                        pPolygonFromRing = New Polygon
                        pPointColl1 = pPolygonFromRing
                        pPointColl0 = pRing
                        n = pPointColl0.PointCount
                        For i = 0 To n - 1
                            pPoint = pPointColl0.Point(i)
                            pPointColl1.AddPoint(pPoint)
                        Next
                        ' The collection keys are ring indexes as text, such as "0" or "3".
                        ' indexOfMaxPoly returns the key of the longest ring.
                        polys.Add(pPolygonFromRing, CStr(indexOfMax))
                        indexOfMaxPoly = CStr(indexOfMax)
                        Exit For
                    End If
                Next

                'add all other rings
                For index = pGeomColl0.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomColl0.Geometry(index)
                    If (index <> indexOfMax) Then
                        pPolygonFromRing = New Polygon
                        pPointColl1 = pPolygonFromRing
                        pPointColl0 = pRing
                        n = pPointColl0.PointCount
                        For i = 0 To n - 1
                            pPoint = pPointColl0.Point(i)
                            pPointColl1.AddPoint(pPoint)
                        Next
                        polys.Add(pPolygonFromRing, CStr(index))
                    End If
                Next
            Else
                'Only one ring, return current polygon
                polys = New Collection
                polys.Add(pPolygon, "0")
                indexOfMaxPoly = "0"
            End If
        Catch ex As Exception
            ' On any error the caller gets a one-item collection holding the input polygon under
            ' key "0", the same shape as the single-ring case.
            polys = New Collection
            polys.Add(pPolygon, "0")
            indexOfMaxPoly = "0"
            ApConfigBasic.write2Log("ApFunctions.getPolygons: " & ex.ToString, True, aTimer, True)
        End Try
        Return polys
    End Function

    '========================================================================================
    ' Procedure : extractByPolygon
    ' Purpose   : extract a raster by any polygon (also with internal holes)
    '             Cells that do not have value in the raster are added during the process
    '             Requires Spatial Analyst
    ' Requires  : pRaster         raster to be extracted
    '             pPolygon        polygon to extract raster
    '             nBufferDist:    Buffer distance in number of pixels
    ' Return    : pRaster         extracted raster
    ' Calls     : getPolygons
    '             A polygon might have a hole. This function splits the geometry of the polygon
    '             into its rings. A polygon is assigned to every ring. Then the raster is extracted
    '             by every polygon. The extracted rasters are merged in that way that nonvalue cells
    '             get a value from another ring of the polygon.
    '========================================================================================
    Public Shared Function extractByPolygon(ByVal pRaster As IGeoDataset, ByVal pPolygon As IPolygon, _
                                    Optional ByVal nBufferDist As Integer = 6) _
                                                           As IGeoDataset

        Dim bTooSmallPolyOuter As Boolean
        Dim pArea As IArea
        Dim pBuffer As IPolygon
        Dim pConditionalOp As IConditionalOp
        Dim pExtractOp As IExtractionOp
        Dim pLogicalOp As ILogicalOp
        Dim pPolygons As Collection
        Dim pPolygon1 As IPolygon
        Dim pRasterExtracted As IRaster
        Dim pRasterExtractedBuff As IRaster
        Dim pRasterAll As IRaster
        Dim pRasterProp As IRasterProps
        Dim pTopoOp As ITopologicalOperator

        Dim aTimer As Long = DateTime.Now.Ticks

        Dim dMaxLength As Double = 0
        Dim dPixelSize As Double
        Dim index0 As String
        Dim n As Integer
        Dim obj As Object

        Try
            bTooSmallPolyOuter = False
            pPolygons = getPolygons(pPolygon, index0)

            pExtractOp = New RasterExtractionOp

            ' A single ring needs no merging and is extracted directly with the original polygon.
            If pPolygons.Count = 1 Then
                'only one polygon ring, extract it
                pRasterAll = pExtractOp.Polygon(pRaster, pPolygon, True)
            Else
                pLogicalOp = New RasterMathOps
                pConditionalOp = New RasterConditionalOp

                ' A negative buffer distance is replaced by 5 pixels. A value of 0 is kept, which
                ' makes the floor 0.
                If nBufferDist < 0 Then
                    nBufferDist = 5
                End If

                pRasterProp = pRaster
                ' Only the X cell size is used, so the pixel-based floor assumes square cells.
                dPixelSize = pRasterProp.MeanCellSize.X

                'expand bufferdistance if boundaries in one polygon ring in multiple points of a cell
                'calculate maximum side length of all polygons
                n = 0
                ' The first item is the longest ring, because getPolygons adds it first and a
                ' Collection enumerates in insertion order. It is skipped, and the square roots of
                ' the other rings' areas are summed.
                For Each obj In pPolygons
                    If n <> 0 Then
                        pPolygon1 = obj
                        pArea = pPolygon1
                        If pArea.Area > 0 Then
                            dMaxLength = dMaxLength + pArea.Area ^ 0.5
                        End If
                    End If
                    n = n + 1
                Next obj

                ' Worked example: other rings of area 16 and 9 give 4 + 3 = 7, doubled to 14. With
                ' a cell size of 5 and nBufferDist 6 the floor is 30, so the buffer distance used
                ' is 30 map units.
                dMaxLength = dMaxLength * 2
                If dMaxLength < nBufferDist * dPixelSize Then
                    dMaxLength = nBufferDist * dPixelSize
                End If

                'Process the rings of the polygon that are found outside (not in a ring)
                n = 0
                For Each obj In pPolygons
                    pPolygon1 = obj
                    n = n + 1

                    'process the ring of a polygon (not doughnuts)
                    pArea = pPolygon1
                    ' The code treats a ring with positive area as an outer ring and one with
                    ' negative area as a hole. Only positive rings are extracted in this pass.
                    If pArea.Area > 0 Then
                        'Extract the polygon and buffered polygon
                        pRasterExtracted = pExtractOp.Polygon(pRaster, pPolygon1, True)

                        If pRasterAll Is Nothing Then
                            pTopoOp = pPolygon1
                            pBuffer = pTopoOp.Buffer(dMaxLength)
                            pRasterExtractedBuff = pExtractOp.Polygon(pRaster, pBuffer, True)
                            pRasterExtracted = pConditionalOp.Con(pLogicalOp.IsNull(pRasterExtracted), pRasterExtractedBuff, pRasterExtracted)
                            pRasterAll = pConditionalOp.Con(pLogicalOp.IsNull(pRasterExtracted), pRasterExtractedBuff, pRasterExtracted)
                        Else
                            ' Later outer rings fill only the cells that are still NoData in
                            ' pRasterAll, so where rings overlap the ring extracted first wins.
                            pRasterAll = pConditionalOp.Con(pLogicalOp.IsNull(pRasterAll), pRasterExtracted, pRasterAll)
                        End If
                    Else
                        ' A ring whose area is not positive is not extracted here. It switches on
                        ' the hole pass below.
                        bTooSmallPolyOuter = True
                    End If
                Next obj

                'Process the rings of the polygon that are found inside (doughnuts). That own extract polygon will be substracted
                'from the (outside) polygon
                If bTooSmallPolyOuter Then
                    For Each obj In pPolygons
                        pPolygon1 = obj
                        pArea = pPolygon1
                        If pArea.Area < 0 Then
                            pRasterExtracted = pExtractOp.Polygon(pRaster, pPolygon1, True)
                            ' Inside the hole the extraction has values, so IsNull is false and
                            ' Con without a false branch gives NoData. Outside the hole pRasterAll
                            ' is kept.
                            pRasterAll = pConditionalOp.Con(pLogicalOp.IsNull(pRasterExtracted), pRasterAll)
                        End If
                    Next obj
                End If
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log("ApFunction.extractByPolygon, i=" & n & ", " & ex.ToString, True, aTimer, True)
        Finally

            ' The raster operators are COM objects and are released here whether or not the
            ' extraction failed. After an exception the function returns whatever pRasterAll held
            ' at that point, which may be Nothing.
            Marshal.ReleaseComObject(pExtractOp)
            pExtractOp = Nothing

            If (pLogicalOp IsNot Nothing) Then
                Marshal.ReleaseComObject(pLogicalOp)
            End If

            If (pConditionalOp IsNot Nothing) Then
                Marshal.ReleaseComObject(pConditionalOp)
            End If

        End Try
        Try
            If (ApConfig.apProgMgr.iProgDebug <> 0) Then
                ApConfigBasic.write2Log("ApFunctions.extractByPolygon. finished: ", True, aTimer, True)
            End If
        Catch ex As Exception
        End Try
        ' Returns Nothing when the input has several rings and none of them has positive area.
        Return pRasterAll

    End Function

    '========================================================================================
    ' Procedure : PolygonCleanUpInternal
    ' Purpose   : Remove ring polygons from polygon that are inside other ring polygons
    '             (duplicate polygons on top of for that other)
    ' Requires  : pPolygon:       Geometry of (multipart) polygon
    ' Returns   : Number of polygons removed
    '========================================================================================
    Public Shared Function PolygonCleanUpInternal(ByRef pPolygon As IGeometry) As Integer

        'This function removes internal polygons

        Dim pGeomColl0 As IGeometryCollection
        Dim pPointColl0, pPointColl1 As IPointCollection
        Dim pRing, pRing1 As IRing
        Dim index As Integer
        Dim n As Integer
        Dim i As Integer
        Dim nPolyCleaned As Integer
        Dim pArea As IArea
        Dim pPoint As IPoint
        Dim pPolygon1 As IPolygon
        Dim aTimer As Long = DateTime.Now.Ticks


        nPolyCleaned = 0

        Try
            pGeomColl0 = pPolygon

            If pGeomColl0.GeometryCount > 1 Then

                'Remove all "inner rings". In principle it would be ok to process the biggest only, but it usually only
                'contains "interesting" and correct shapes. Duplicate ones are smaller.


                'remove all but the outer ring
                For index = pGeomColl0.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomColl0.Geometry(index)
                    'Copy the Ring into a Polygon and test if it is the outer ring
                    pPolygon1 = New Polygon
                    ' Each ring is copied into a standalone polygon so that its signed area can be
                    ' read. A negative area marks it as a hole, and the hole is removed.
                    pPointColl1 = pPolygon1
                    pPointColl0 = pRing

                    n = pPointColl0.PointCount
                    For i = 0 To n - 1
                        pPoint = pPointColl0.Point(i)
                        pPointColl1.AddPoint(pPoint)
                    Next i

                    'Remove ring that is not the outer ring
                    pArea = pPolygon1
                    If pArea.Area < 0 Then
                        pGeomColl0.RemoveGeometries(index, 1)
                        nPolyCleaned = nPolyCleaned + 1
                    End If
                Next index
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log("PolygonCleaned: " & ex.ToString & ",  nPolyCleaned=" & nPolyCleaned, True, aTimer, True)
        End Try

        Try
            ' This finish entry is written on every call, not only when iProgDebug is set.
            ApConfigBasic.write2Log("ApFunctions.PolygonCleanUpInternal. finished: nPolyCleaned=" & nPolyCleaned, True, aTimer, True)
        Catch ex As Exception
        End Try

        Return nPolyCleaned

    End Function


    '========================================================================================
    ' Procedure : GetDatasetZFactor
    ' Purpose   : Return the Z-factor from a spatial dataset
    ' Requires  : dZfactor: Z-factor from raster dataset. dZFactor=1 if unknown
    ' Returns   : true if successful
    '========================================================================================
    Public Shared Function GetDatasetZFactor(ByVal pDataset As IGeoDataset, ByRef zFactor As Double, _
                                             Optional ByRef sZUnitMsg As String = "") As Boolean

        Dim pSpRef As ISpatialReference
        Dim pZunit As ILinearUnit
        Dim aTimer As Long = DateTime.Now.Ticks

        GetDatasetZFactor = True

        Try
            ' zFactor starts at 1, so callers get 1 when the dataset, its spatial reference or its
            ' Z unit is missing, and also when False is returned.
            zFactor = 1
            sZUnitMsg = ""

            If pDataset Is Nothing = False Then
                pSpRef = pDataset.SpatialReference                      ' Coordinate system associated with dataset
                If Not pSpRef Is Nothing Then
                    pZunit = pSpRef.ZCoordinateUnit
                    If (pZunit Is Nothing) Then
                        sZUnitMsg = "Z-unit is not set: XY coordinate is used as Z-unit "
                    Else
                        ' The conversion factor converts one Z unit to meters. For example, a Z
                        ' unit of feet gives 0.3048.
                        zFactor = pZunit.ConversionFactor
                    End If
                End If
            End If
            GetDatasetZFactor = True

        Catch
            GetDatasetZFactor = False
        Finally

            Try
                ' ANDing with -1 keeps every bit, so this is true exactly when iProgDebug is
                ' nonzero.
                If (ApConfig.apProgMgr.iProgDebug And -1) <> 0 Then
                    ApConfigBasic.write2Log("ApFunctions.GetDatasetZFactor: ", True, aTimer, True)
                End If
            Catch ex As Exception
            End Try
            pSpRef = Nothing
        End Try
    End Function

    ' return one of 52 colors
    Public Shared Function getAColor(ByVal pUtils As ApFramework9.ApUtilsGen, ByVal iBase As Integer) As ESRI.ArcGIS.Display.RgbColor
        Dim color As ESRI.ArcGIS.Display.IRgbColor
        Dim lBase As Integer

        If iBase > 51 Then
            iBase = 51
        End If
        If iBase < 0 Then
            iBase = 0
        End If

        ' iBase is clamped to 0..51, so lBase runs from 255 down to 0 in steps of 5. The channel
        ' cycles red, green, blue with iBase Mod 3. For example, iBase 4 gives (0,235,0) and iBase
        ' 51 gives black.
        lBase = 255 - 5 * iBase

        Select Case iBase Mod 3

            Case 0
                color = pUtils.GetRGBColor(lBase, 0, 0)
            Case 1
                color = pUtils.GetRGBColor(0, lBase, 0)
            Case 2
                color = pUtils.GetRGBColor(0, 0, lBase)

        End Select

        Return color
    End Function

    '========================================================================================
    '
    '    Sub        : removeElementsByName
    '    Purpose    : delete all elements with a given name in a map
    '    Returns    : number of elements deleted
    '===================== IMPLEMENTATION ===================================================
    Public Shared Function removeElementsByName( _
                         ByVal pMap As IMap, _
                         ByVal sName As String, _
                         ByVal bExact As Boolean) As Integer

        Dim pActiveView As IActiveView
        Dim pElement As IElement
        Dim pElementProps As IElementProperties
        Dim pGC As IGraphicsContainer
        Dim i As Integer
        Dim n As Integer
        Dim bFound As Boolean

        Try
            ' sName is upper-cased once and every element name is upper-cased before comparing, so
            ' both the exact and the substring match ignore case.
            sName = UCase(sName)
            If Not pMap Is Nothing Then
                pActiveView = pMap
                pGC = pActiveView.GraphicsContainer
                pGC.Reset()
                pElement = pGC.Next()
                n = 0
                Do Until (pElement Is Nothing)
                    pElementProps = pElement
                    bFound = False
                    If bExact = True Then
                        If UCase(pElementProps.Name) = sName Then
                            bFound = True
                        End If
                    Else
                        ' A substring match removes every element whose name contains sName. For
                        ' example, "GRID" removes "MyGrid_1". InStr returns 1 for an empty search
                        ' string, so an empty sName with bExact False deletes every element.
                        If InStr(UCase(pElementProps.Name), sName) > 0 Then
                            bFound = True
                        End If
                    End If
                    If bFound Then
                        n = n + 1
                        pGC.DeleteElement(pElement)
                        ' Deleting while enumerating would leave the container's enumeration
                        ' pointing at a removed element. Reset restarts the scan from the first
                        ' element after every deletion. Elements already tested are tested again,
                        ' which costs time but deletes nothing extra because they did not match.
                        pGC.Reset()
                    End If
                    pElement = pGC.Next()
                Loop
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("ApFunctions.removeElementsByName: " & ex.ToString, True, -1, True)
        End Try
        ' Returns 0 when pMap is Nothing. After an exception it returns the number of elements
        ' deleted before the failure, and those deletions stay.
        Return n
    End Function

    Public Shared Function GetMapUnitsName(ByVal intMapUnits As esriUnits, _
                                Optional ByVal bAbbreviated As Boolean = False) As String

        Dim u As String

        Dim aTimer As Long = DateTime.Now.Ticks

        u = ""

        Try
            If bAbbreviated = False Then
                Select Case intMapUnits

                    Case Is = esriUnits.esriUnknownUnits : u = "UnknownUnits"
                    Case Is = esriUnits.esriInches : u = "Inches"
                    Case Is = esriUnits.esriPoints : u = "Points"
                    Case Is = esriUnits.esriFeet : u = "Feet"
                    Case Is = esriUnits.esriYards : u = "Yards"
                    Case Is = esriUnits.esriMiles : u = "Miles"
                    Case Is = esriUnits.esriNauticalMiles : u = "NauticalMiles"
                    Case Is = esriUnits.esriMillimeters : u = "Millimeters"
                    Case Is = esriUnits.esriCentimeters : u = "Centimeters"
                    Case Is = esriUnits.esriMeters : u = "Meters"
                    Case Is = esriUnits.esriKilometers : u = "Kilometers"
                    Case Is = esriUnits.esriDecimalDegrees : u = "DecimalDegrees"
                    Case Is = esriUnits.esriDecimeters : u = "Decimeters"

                End Select
            Else
                ' Abbreviated names keep "UnknownUnits" and "NauticalMiles" in full. Any unit not
                ' listed gives an empty string in both modes.
                Select Case intMapUnits

                    Case Is = esriUnits.esriUnknownUnits : u = "UnknownUnits"
                    Case Is = esriUnits.esriInches : u = "in"
                    Case Is = esriUnits.esriPoints : u = "points"
                    Case Is = esriUnits.esriFeet : u = "ft"
                    Case Is = esriUnits.esriYards : u = "yd"
                    Case Is = esriUnits.esriMiles : u = "mi"
                    Case Is = esriUnits.esriNauticalMiles : u = "NauticalMiles"
                    Case Is = esriUnits.esriMillimeters : u = "mm"
                    Case Is = esriUnits.esriCentimeters : u = "cm"
                    Case Is = esriUnits.esriMeters : u = "m"
                    Case Is = esriUnits.esriKilometers : u = "km"
                    Case Is = esriUnits.esriDecimalDegrees : u = "dd"
                    Case Is = esriUnits.esriDecimeters : u = "dm"

                End Select
            End If

        Catch ex As Exception
            u = ""
            ApConfigBasic.write2Log("GetMapUnitsName: " & ex.ToString, True, -1, True)
        End Try
        Return u
    End Function
    '========================================================================================
    ' Procedure : SnapToGrid
    ' Purpose   : Snap a point to the centre of the nearest grid cell holding data (a stream
    '             cell of a stream grid) within the given distance.
    ' Requires  : pInPoint:        point to snap
    '             pRasterDs:       the grid (cells without data are NoData)
    '             snapTolInUnits:  search distance in map units
    '             nOnGrid:         set to 1 when the point was snapped onto a cell with data
    ' Returns   : the centre of the nearest cell with data, or pInPoint when none lies within
    '             the distance
    '========================================================================================
    Public Shared Function SnapToGrid(ByVal pInPoint As IPoint, ByVal pRasterDs As IGeoDataset, _
                                      ByVal snapTolInUnits As Double, ByRef nOnGrid As Integer) As IPoint
        Dim pProps As IRasterProps = pRasterDs
        Dim dCellX As Double = pProps.MeanCellSize.X
        Dim dCellY As Double = pProps.MeanCellSize.Y
        Dim xMin As Double = pProps.Extent.XMin
        Dim yMax As Double = pProps.Extent.YMax
        Dim nCol As Integer = Int((pInPoint.X - xMin) / dCellX)
        Dim nRow As Integer = Int((yMax - pInPoint.Y) / dCellY)
        Dim nDX As Integer = Math.Ceiling(snapTolInUnits / dCellX)
        Dim nDY As Integer = Math.Ceiling(snapTolInUnits / dCellY)
        Dim dBest As Double = Double.MaxValue
        Dim xBest As Double, yBest As Double

        Dim pCursor As IRasterCursor = CType(pRasterDs, IRaster).CreateCursor()
        Do
            Dim pBlock As IPixelBlock = pCursor.PixelBlock
            Dim pTopLeft As IPnt = pCursor.TopLeft
            For r As Integer = Math.Max(nRow - nDY, CInt(pTopLeft.Y)) To Math.Min(nRow + nDY, CInt(pTopLeft.Y) + pBlock.Height - 1)
                For c As Integer = Math.Max(nCol - nDX, CInt(pTopLeft.X)) To Math.Min(nCol + nDX, CInt(pTopLeft.X) + pBlock.Width - 1)
                    Dim v As Object = pBlock.GetVal(0, c - CInt(pTopLeft.X), r - CInt(pTopLeft.Y))
                    If v Is Nothing OrElse IsDBNull(v) Then Continue For
                    If pProps.NoDataValue IsNot Nothing AndAlso v = pProps.NoDataValue Then Continue For
                    Dim x As Double = xMin + (c + 0.5) * dCellX
                    Dim y As Double = yMax - (r + 0.5) * dCellY
                    Dim d As Double = Math.Sqrt((x - pInPoint.X) ^ 2 + (y - pInPoint.Y) ^ 2)
                    If d <= snapTolInUnits And d < dBest Then
                        dBest = d
                        xBest = x
                        yBest = y
                    End If
                Next
            Next
        Loop While pCursor.Next()

        If dBest = Double.MaxValue Then Return pInPoint
        Dim pSnapped As IPoint = New ESRI.ArcGIS.Geometry.Point
        pSnapped.PutCoords(xBest, yBest)
        pSnapped.SpatialReference = pInPoint.SpatialReference
        nOnGrid = 1
        Return pSnapped
    End Function

End Class
