Imports ApFramework9
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst

Imports System.Runtime.Serialization.Formatters.Binary

Imports System.Runtime.InteropServices.Marshal
Imports ApUtilsNet9.ApConfigBasic
Imports System.Runtime.InteropServices

Partial Public Class ApConfig
    Inherits ApConfigG

    ''' <summary>
    ''' Searches the subsets of a feature dataset for a dataset whose name matches sName.
    ''' </summary>
    Public Function GetpDatasetInFDS(ByVal pFeatureDataset As IFeatureDataset, ByVal sName As String) As IDataset
        '2014.12.10 upgrade to netFW4
        Dim nt As Long = DateTime.Now.Ticks
        Try

            Dim pEnumDataset As IEnumDataset = pFeatureDataset.Subsets()
            Dim pDataset As IDataset
            pDataset = pEnumDataset.Next
            Dim sName1 As String = UCase(sName)
            Do Until pDataset Is Nothing
                ' Matches a name equal to sName once trimmed, ignoring case, or a name that ends
                ' with sName. For example, sName "Roads" matches "GIS.ROADS" because Right gives
                ' "ROADS".
                If UCase(Trim(pDataset.Name)) = sName1 Or UCase(sName) = UCase(Right(pDataset.Name, Len(sName))) Then
                    GetpDatasetInFDS = pDataset
                    Exit Do
                Else
                    If pDataset.Type = ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureDataset Then GetpDatasetInFDS = GetpDatasetInFDS(pDataset, pDataset.Name)
                End If
                pDataset = pEnumDataset.Next
            Loop
            ' If nothing matched, the function returns Nothing, the default for an unassigned
            ' return value.
            Exit Function
        Catch ex As Exception
            write2Log("GetpDatasetInFDS: " & ex.ToString, False)
            GetpDatasetInFDS = Nothing
        Finally
        End Try

    End Function

    Shared Function GetClosestFeature(ByVal pPoint As IPoint, ByVal fcLine As IFeatureClass, ByVal nSearchDist As Double, ByRef dAway As Double) As IFeature
        Dim nt As Long = DateTime.Now.Ticks
        Dim pFeatCursor As IFeatureCursor
        Try

            Dim pTopoOp As ITopologicalOperator = pPoint
            ' Only features that intersect a buffer of nSearchDist around the point are measured.
            ' With no feature in range the result is Nothing.
            Dim pPolygon As IGeometry = pTopoOp.Buffer(nSearchDist)
            Dim pclsFilter As ISpatialFilter = New SpatialFilter
            With pclsFilter
                .Geometry = pPolygon
                .GeometryField = fcLine.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            End With
            ' This starting distance is larger than any expected distance, so the first measured
            ' feature replaces it.
            Dim dAway1 As Double = 999999999
            Dim pCurve As ICurve
            Dim pPointAndDistance As IPoint
            Dim nPartIndex As Double
            Dim bAfterDist As Boolean
            Dim pClosestfeature As IFeature
            Dim pFeature As IFeature
            pFeatCursor = fcLine.Search(CType(pclsFilter, IQueryFilter), False)
            pFeature = pFeatCursor.NextFeature
            Do Until pFeature Is Nothing

                pCurve = pFeature.Shape
                pPointAndDistance = New ESRI.ArcGIS.Geometry.Point
                ' With esriNoExtension, distance is measured to the curve itself and not to its
                ' extension. With asRatio False the distance is in map units.
                pCurve.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, pPoint, _
                False, pPointAndDistance, nPartIndex, dAway, bAfterDist)
                If dAway < dAway1 Then
                    dAway1 = dAway
                    pClosestfeature = pFeature
                    ' No distance can be below zero, so the search stops at an exact hit.
                    If dAway1 = 0 Then Exit Do
                End If
                pFeature = pFeatCursor.NextFeature
            Loop
            If Not pClosestfeature Is Nothing Then dAway = dAway1
            Return pClosestfeature
        Catch ex As Exception
            write2Log("GetClosestFeature: " & ex.ToString, True)
        Finally
            ' The COM cursor is released here, on success and on error alike, without waiting for
            ' garbage collection.
            If Not pFeatCursor Is Nothing Then
                ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens an SDE workspace as specified by pPropertySet.
    ''' </summary>
    ''' <param name="pPropertySet">The datasource connection properties the workspace is to opened against</param>
    ''' <returns>A reference to IWorkspace on success, Nothing on failure</returns>
    ''' <remarks>
    ''' pPropertySet is a key value pair structure containing parameters the workspace is to be connected to.
    ''' For SDE workspaces the correct properties are SERVER, INSTANCE, DATABASE, USER, VERSION, and PASSWORD 
    ''' </remarks>
    Shared Function OpenSDEWorkspace(ByVal pPropertySet As IPropertySet) As IWorkspace
        Dim nt As Long = DateTime.Now.Ticks
        Try
            Dim pSdeWSF As IWorkspaceFactory
            pSdeWSF = New ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactory
            ' The second argument is the window handle, and 0 means no parent window. Any failure
            ' is logged and returns Nothing.
            Dim pWS As IWorkspace = pSdeWSF.Open(pPropertySet, 0)
            Return pWS
        Catch ex As Exception
            write2Log("OpenSDEWorkspace:" & ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Overloaded version to fascilitate the use of string properties as input
    ''' </summary>
    Shared Function OpenSDEWorkspace(ByVal strProperties As String, Optional ByVal Deliminator As String = ";", Optional ByVal KeyValueSep As String = "=") As IWorkspace
        Dim nt As Long = DateTime.Now.Ticks
        Dim oHash As New Hashtable
        Dim iDictEntry As DictionaryEntry
        Try

            If Deliminator = "" Then Deliminator = ";"
            If KeyValueSep = "" Then KeyValueSep = "="
            oHash = String2Hashtable(strProperties, Deliminator, KeyValueSep)
            'Create a property set to hold the SDE connection properties
            Dim pSdeProperties As IPropertySet = New PropertySet
            With pSdeProperties
                Dim iCounter As IDictionaryEnumerator = oHash.GetEnumerator()
                While iCounter.MoveNext()
                    iDictEntry = iCounter.Current
                    .SetProperty(CStr(iDictEntry.Key), iDictEntry.Value)      'Set the key value pairs
                End While
            End With
            ' The pairs become named properties. For example, "A=1;B=2" sets property A to "1" and
            ' property B to "2".
            Return OpenSDEWorkspace(pSdeProperties)

        Catch ex As Exception
            ' A failure in this overload returns Nothing without being logged here.
            Return Nothing
        End Try
    End Function

    Shared Function String2Hashtable(ByVal inString As String, _
                                     Optional ByVal Deliminator As String = ";", _
                                     Optional ByVal KeyValueSep As String = "=") _
                                    As Hashtable
        Dim nt As Long = DateTime.Now.Ticks
        Dim oHashTable As New Hashtable
        Dim aParams() As String
        Dim nParams As Integer
        Dim aKeyValue() As String
        Dim ii As Integer
        Dim sParam As String
        Dim sKey As String, sValue As String
        Dim n As Integer
        Try
            ' An empty separator cannot split the string, so the defaults are put back.
            If Deliminator = "" Then Deliminator = ";"
            If KeyValueSep = "" Then KeyValueSep = "="
            'first break by ;
            nParams = apProgMgr.pUtilsSup.StringParser(inString, Deliminator, aParams)
            'for each parameter, break by =
            For ii = 0 To nParams - 1
                sParam = aParams(ii)
                n = apProgMgr.pUtilsSup.StringParser(sParam, KeyValueSep, aKeyValue)
                'should result in a key value pair array aKeyValue(2)
                sKey = aKeyValue(0)
                sValue = aKeyValue(1)
                ' Hashtable.Add throws on a repeated key, so a duplicate key ends parsing at that
                ' point.
                oHashTable.Add(sKey, sValue)
            Next ii
        Catch ex As Exception
            write2Log("String2Hashtable:" & ex.ToString & vbNewLine & "inString=" & inString)
        End Try
        'return generated hashtable
        Return oHashTable
    End Function

    ''' <summary>
    ''' Loops until the edit session stops. After each failed stop it reconciles the version with
    ''' itself and retries. One counter covers both failed stops and failed reconciles, so the 52nd
    ''' failure in total makes it give up quietly with the session still open.
    ''' </summary>
    Shared Sub StopEditing(ByVal pWSE As IWorkspaceEdit, ByVal bSaveEdits As Boolean)
        Dim nt As Long = DateTime.Now.Ticks
        Dim n As Integer = 0
        Try
            While Not TryToStopEditing(pWSE, bSaveEdits)
                n += 1 : If n > 51 Then Exit Sub
                ' If the workspace is not an IVersion, this cast throws. The exception is logged
                ' in the Catch below and no retry happens.
                Dim pVersion As IVersion = pWSE
                While Not ReconcileWithSelf(pVersion)
                    n += 1 : If n > 51 Then Exit Sub
                End While
            End While

        Catch ex As Exception
            write2Log("StopEditing: n" & n & " " & ex.ToString)
        Finally
            ' Bit 2 of ProgDebugLevel enables the attempt count log, timed from nt.
            If (ProgDebugLevel And 2) = 2 Then
                write2Log("nStopEditing=" & n, , nt)
            End If
        End Try
    End Sub


    Shared Function ReconcileWithSelf(ByVal pVersion As IVersion) As Boolean
        ReconcileWithSelf = False
        Try

            Dim pVersionEdit As IVersionEdit3 = pVersion
            ' Reconciles against the version's own name. Conflicts do not abort, and childWins is
            ' False. Any exception returns False, which StopEditing counts as one more failed
            ' attempt.
            ReconcileWithSelf = Not pVersionEdit.Reconcile3(pVersion.VersionName, False, False)
            ' The refresh runs only when Reconcile3 reports no conflicts.
            If ReconcileWithSelf Then pVersion.RefreshVersion()
        Catch ex As Exception
            write2Log("ReconcileWithSelf: " & ex.ToString)
            ReconcileWithSelf = False
        End Try
    End Function

    Shared Function TryToStopEditing(ByVal pWSE As IWorkspaceEdit, ByVal bSaveEdit As Boolean) As Boolean
        TryToStopEditing = False
        Try

            pWSE.StopEditing(bSaveEdit)
            ' Only versioned workspaces are refreshed. The function returns True only if both
            ' StopEditing and the refresh finish without an exception.
            If TypeOf pWSE Is IVersion Then
                Dim pVersion As IVersion = pWSE
                pVersion.RefreshVersion()
            End If
            TryToStopEditing = True
        Catch ex As Exception
            write2Log("try2stopediting: " & ex.ToString)
            TryToStopEditing = False
        End Try
    End Function


    ''' <summary>
    ''' The return value counts only the layers found in pMap, not those opened from the workspaces
    ''' below, and is -1 on error. Lookup tries the dataset name, then the layer name, then the
    ''' alias, and the first hit wins.
    ''' </summary>
    Shared Function GetPLayers(ByVal pMap As IMap, ByRef cApLayers As ApLayers, _
                                        ByVal pApProgMgr As ApProgWorkMgr, _
                                Optional ByVal pFWorkspace As IFeatureWorkspace = Nothing, _
                                Optional ByVal pRWorkspace As IRasterWorkspace2 = Nothing) As Integer

        ' enumerate all layers under pMap and find the 1st map which datasetname is matching oApLayer.Name or oAlias and set oFCName to the LayerName
        ' if found, then pLayer will be set
        Dim nt As Long = DateTime.Now.Ticks
        Try

            For Each pApLayer As ApLayer In cApLayers

                Dim pLayer As ILayer
                'normal search by models logic
                pLayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pApLayer.Name, "")
                'classic search by name (filename)
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.Name, False)
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.Alias, False)

                If Not pLayer Is Nothing Then
                    pApLayer.pLayer = pLayer
                    GetPLayers += 1
                End If

            Next pApLayer

            'Try to open any table or FC that search map failed to do so in case used in sql statement
            If Not pFWorkspace Is Nothing Then
                Dim pFClass As IFeatureClass
                Dim pLayer As ILayer
                Dim pFLayer As IFeatureLayer
                Dim pRDataset As IRasterDataset
                Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster
                Dim pRLayer As RasterLayer

                For Each pApLayer As ApLayer In cApLayers
                    ' Entries that already have a layer or a table are skipped, so map matches are
                    ' never replaced.
                    If pApLayer.pLayer Is Nothing And pApLayer.pTable Is Nothing Then
                        If pApLayer.LayerType = ApLayerType.apVector Then
                            pFClass = pApProgMgr.pUtils.OpenFeatureClass(pFWorkspace, pApLayer.Name)
                            If Not pFClass Is Nothing Then
                                pFLayer = New FeatureLayer
                                pFLayer.FeatureClass = pFClass
                                ' A feature layer takes the class alias, but a raster layer takes
                                ' the configured name.
                                pFLayer.Name = pFClass.AliasName
                                pApLayer.pLayer = pFLayer
                            End If
                        ElseIf pApLayer.LayerType = ApLayerType.RasterLayer Then
                            pRDataset = pApProgMgr.pUtils.OpenRasterDataset(pApLayer.Name, "", pRWorkspace)
                            If Not pRDataset Is Nothing Then
                                pRLayer = New RasterLayer
                                pRaster = pRDataset.CreateDefaultRaster
                                pRLayer.CreateFromRaster(pRaster)
                                pLayer = pRLayer
                                pLayer.Name = pApLayer.Name
                                pApLayer.pLayer = pLayer
                            End If
                        End If
                    End If
                Next pApLayer
            End If

        Catch ex As Exception
            write2Log("GetPLayers: " & ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Does the same map lookup as the first pass of GetPLayers, with no workspace fallback.
    ''' </summary>
    Function GetpLayersViaFramework(ByVal pMap As IMap, ByRef cApLayers As ApLayers, ByVal pApProgMgr As ApProgWorkMgr) As Integer
        ' enumerate all layers under pMap and find the 1st map which datasetname is matching oApLayer.Name or oAlias and set oFCName to the LayerName
        ' if found, then pLayer will be set
        Dim nt As Long = DateTime.Now.Ticks
        Try
            For Each pApLayer As ApLayer In cApLayers
                Dim pLayer As ILayer = pApProgMgr.pUtils.GetpLayerByDatasetName(pMap, pApLayer.Name, "")
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.Name, False)
                If pLayer Is Nothing Then pLayer = pApProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.Alias, False)
                If Not pLayer Is Nothing Then
                    pApLayer.pLayer = pLayer
                    GetpLayersViaFramework += 1
                End If

            Next pApLayer
        Catch ex As Exception
            write2Log("GetPLayersViaFramework: " & ex.ToString)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Duplicates a feature class schema description to a new workspace
    ''' </summary>
    ''' <param name="pWorkspace">Workspace workspace to where fields intersected schema is to be copied</param>
    ''' <param name="cExcludedFields">collection of fields to be exclude from the intersected schema</param>
    ''' <param name="bExist">set to TRUE if the class already exists or FALSE if it does not in the target workspace</param>
    ''' <returns>A reference to IFeatureClass</returns>
    Shared Function CopyFeatureClass(ByVal pFeatureClass As IFeatureClass, _
                                    ByVal pWorkspace As IWorkspace, _
                                    ByVal bExist As Boolean, _
                                    ByVal dParams As dCollection, _
                                    ByVal cExcludedFields As ApFields, _
                                    Optional ByVal pSpRefIn As ISpatialReference = Nothing _
                                    ) As IFeatureClass

        'Copy a feature class to new workspace 
        'The method does the following:
        '1: Checks if class is present in target workspace and returns class if exist
        '2: it copies the feature class' schema into a new feature class
        '3: fields listed in cExcludedFields will not be copied over.
        'PARAMETERS:
        '   pFeatureClass: The feature class to be duplicated
        '   pWorkspace:    The workspace where feature claass is to be created
        '   bExist:         set to true if class exist, else false
        '   dParams:        (optional) contains collection of parameters:
        '            .Item("TRNFIELDS") expected to contain reference to TrnFields (fields to be renamed)
        '            .Item("SPATIALREF") expected to contain reference to ISpatialReference
        '            .Item("TONAME") name of the new class; if empty pFeatureClass.AliasName is used
        '            .Item("FDNAME") target feature dataset; created if missing
        '            .Item("CONFIGKEYWORD") config keyword for the new class
        '   cExcludedFields: collection of pFClassource fields to be exempt from the new model
        '   pSpRefIn: Optional parameters; expects ISpatialReference to be set Nothing or as spatial reference thata
        '      the target workspace obejct class is to be set to.
        Dim pNewFC As IFeatureClass

        Dim cTrnFields As TrnFields
        Dim sFDSName As String, sToName As String 'target fds name and new class name
        Dim sConfigKeyword As String 'config keyword for domiains etc of new class

        Try

            Dim pApUtilsGen As ApUtilsGen = apProgMgr.pUtils

            ' Without dParams there are no renames, and the name comes from the alias. A feature
            ' dataset is used only if the source is in one.
            If Not dParams Is Nothing Then
                'check for arguments related to this process
                cTrnFields = CType(dParams.GetValue("TRNFIELDS"), TrnFields)
                If pSpRefIn Is Nothing Then pSpRefIn = CType(dParams.GetValue("SPATIALREF"), ISpatialReference)
                sToName = CStr(dParams.GetValueString("TONAME")) 'name of new class
                sFDSName = CStr(dParams.GetValueString("FDNAME")) 'target feature dataset
                sConfigKeyword = CStr(dParams.GetValueString("CONFIGKEYWORD"))
            End If
            ' An empty TONAME falls back to the alias name, which can differ from the table name.
            If sToName = "" Then sToName = pFeatureClass.AliasName
            Dim pFWorkspace As IFeatureWorkspace = pWorkspace

            'search for it and use it if we found it.
            pNewFC = pApUtilsGen.OpenFeatureClass(pWorkspace, sToName)
            ' A class already in the target is returned unchanged. Its schema is not compared, and
            ' renames and exclusions are not applied to it.
            If pNewFC Is Nothing Then

                'The lookup failed, assume we need to create a new one.

                'flags that a new feature class was created
                bExist = False

                'Start by copying the SCHEMA of the input pFClass object.
                'This intermediate object still includes the old columns!
                ' to be used for feature creation in the nww class
                Dim pNewFields As IFields =
                    CType(CType(pFeatureClass.Fields, IClone).Clone, IFields)
                'create a list of fields necessary for the new class
                Dim pFClassField As IField
                Dim pFCFEdit As IFieldEdit
                Dim nIndex As Long
                'rename the fields based on the trnfields prameter
                If Not cTrnFields Is Nothing Then
                    For Each rfield As TrnField In cTrnFields
                        nIndex = pNewFields.FindField(rfield.FromField)
                        If nIndex >= 0 Then
                            pFClassField = pNewFields.Field(CInt(nIndex))
                            ' Both the alias and the name take the ToField value.
                            If Not rfield.FromField = rfield.ToField Then
                                pFCFEdit = pFClassField
                                pFCFEdit.AliasName = rfield.ToField
                                pFCFEdit.Name = rfield.ToField
                            End If

                        End If
                    Next
                End If

                Dim pFDSet As IFeatureDataset
                Dim pFDSource As IFeatureDataset
                '2015.08.24 in local gdb configuration, IFeatureWorkspace.CreateFeatureClass fails if  Featuredatasets do not exist.
                'the class is created in GDB root. Need to manually create fds.
                pFDSource = pFeatureClass.FeatureDataset
                If Not pFDSource Is Nothing Then
                    ' If FDNAME is not given, a source class that lives in a feature dataset goes
                    ' into a target feature dataset named by GetLayerBaseName of the source
                    ' dataset's name.
                    If sFDSName = "" Then sFDSName = GetLayerBaseName(pFDSource.Name)
                End If
                'sToName is the output name
                'cExcludedFields contains names of fields that are NOt to be copied over.

                Dim pNewFieldsEdit As IFields

                If Not cExcludedFields Is Nothing Then
                    If cExcludedFields.Count > 0 Then
                        ' Exclusions are deleted from a second clone. Names that are not found
                        ' (FindField -1) are ignored.
                        pNewFieldsEdit = CType(CType(pNewFields, IClone).Clone, IFields)
                        Dim pFieldsEdit As IFieldsEdit = CType(pNewFieldsEdit, IFieldsEdit)

                        For Each pApField As ApField In cExcludedFields
                            ' This writes the index into the caller's ApField items, measured
                            ' after any earlier deletions.
                            pApField.index = pNewFieldsEdit.FindField(pApField.Name)
                            If pApField.index >= 0 Then 'field exists
                                pFClassField = pNewFieldsEdit.Field(pApField.index)
                                pFieldsEdit.DeleteField(pFClassField)
                            End If
                        Next pApField
                    End If
                End If
                ' Makes sure a field set exists when there is nothing to exclude.
                If pNewFieldsEdit Is Nothing Then pNewFieldsEdit = CType(CType(pNewFields, IClone).Clone, IFields)

                If Not sFDSName = "" Then
                    'look up the feature dataset in the target workspace, create it if it is missing
                    pFDSet = pApUtilsGen.GetDatasetByName(0, pApUtilsGen.getWorkspacePath(pWorkspace, Nothing, Nothing), "", sFDSName, esriDatasetType.esriDTFeatureDataset, pWorkspace)
                    If pFDSet Is Nothing Then
                        bExist = False
                        ' The spatial reference comes from pSpRefIn first, then SPATIALREF, then
                        ' the source feature dataset. It is used only when the target feature
                        ' dataset is created. An existing one keeps its own reference.
                        If pSpRefIn Is Nothing Then 'use sp ref from input fds if present
                            If Not pFDSource Is Nothing Then
                                pSpRefIn = CType(pFDSource, IGeoDataset).SpatialReference
                            End If
                        End If
                        pFDSet = pFWorkspace.CreateFeatureDataset(sFDSName, pSpRefIn)
                    End If
                    If Not pFDSet Is Nothing Then
                        bExist = False
                        pNewFC = pFDSet.CreateFeatureClass(sToName, pNewFieldsEdit, _
                        pFeatureClass.CLSID, pFeatureClass.EXTCLSID, _
                                 pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, _
                                 sConfigKeyword)

                    End If
                Else
                    bExist = False
                    ' With no feature dataset name, the class is created at the workspace root.
                    pNewFC = pFWorkspace.CreateFeatureClass(sToName, _
                                                pNewFieldsEdit, _
                                                pFeatureClass.CLSID, _
                                                pFeatureClass.EXTCLSID, _
                                                pFeatureClass.FeatureType, _
                                                pFeatureClass.ShapeFieldName, _
                                                sConfigKeyword)
                End If

            Else
                bExist = True

            End If
        Catch ex As Exception
            write2Log("CopyFeatureClass: " & ex.ToString)
        End Try
        ' Any exception above is logged, and then pNewFC is whatever was set
        ' before the failure, often Nothing.
        Return pNewFC
    End Function
End Class
