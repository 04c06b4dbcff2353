' Helpers on the partial ApConfig class for an ArcMap session: copying symbology from a layer
' file, opening ArcInfo coverage feature classes, starting and stopping edit sessions, navigating
' the map through application commands, deriving coordinate unit factors, and cleaning polygon
' geometry. Several members depend on state that is not declared here (m_App, Editor, pMap, pDoc,
' apProgMgr), so an ApConfig constructor should run first to store the application. startEditor
' and stopEditor are meant to bracket one edit operation on the same workspace. Most failures are
' caught and turned into a False or Nothing result, sometimes after a write2Log entry.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor

Imports VB = Microsoft.VisualBasic
Imports ApFramework9
Imports Microsoft.VisualBasic.FileIO
Imports ApUtilsNet9.ApConfigBasic
Imports System.Runtime.InteropServices
Partial Public Class ApConfig
    Inherits ApConfigG


    Public bCreateLogFile As Boolean = True

    ''' <summary>
    ''' Copies the renderer and first label class of layerFile onto pLayerIn. It returns True when
    ''' there was nothing to copy, and False only when an exception was caught. The fullFileName and
    ''' alternatePath arguments take part only in the path fallback below.
    ''' </summary>
    Public Shared Function setLayerRenderer(ByVal pLayerIn As ESRI.ArcGIS.Carto.ILayer, _
                                            ByVal fullFileName As String, _
                                            Optional ByVal layerFile As IGxLayer = Nothing, _
                                            Optional ByVal alternatePath As String = "") As Boolean
        'PURPOSE: To set the layer symbology from a saved layer file

        Try
            Dim pGeoLayer, pGeoLF As ESRI.ArcGIS.Carto.IGeoFeatureLayer
            Dim nField As Integer
            If layerFile Is Nothing Then

                ' Fallback path. When fullFileName does not exist but alternatePath is an existing
                ' directory, the file name is moved into that directory. This happens even when
                ' the relocated file does not exist either, because the result of the exist check
                ' is never tested.
                If fileExist(fullFileName) = False Then
                    If dirExist(alternatePath) = True Then
                        ' Appends a trailing backslash only when it is missing, so that plain
                        ' concatenation with the file name gives a valid path.
                        alternatePath = VB.IIf(VB.Right(alternatePath, 1) = "\", alternatePath, alternatePath & "\")
                        Dim sName As String
                        ' The value returned by getFileName is joined to alternatePath to form the
                        ' replacement fullFileName.
                        Dim sFile As String = getFileName(fullFileName, sName, "", "")
                        Dim exist As Boolean = fileExist(alternatePath & sFile)
                        fullFileName = alternatePath & sFile
                    Else
                    End If
                End If


            End If

            If Not layerFile Is Nothing Then
                Try
                    ' Anything that is not a FeatureLayer is treated as a raster layer. Any other
                    ' layer type makes the IRasterLayer cast fail, which the inner Catch turns
                    ' into False.
                    If TypeOf pLayerIn Is ESRI.ArcGIS.Carto.FeatureLayer Then
                        pGeoLayer = pLayerIn
                        pGeoLF = CType(layerFile.Layer, IGeoFeatureLayer)
                        ' An invalid destination layer, for example one with a broken data source,
                        ' is left untouched, and the method still returns True.
                        If pGeoLayer.Valid Then
                            Dim pRend As IFeatureRenderer
                            pRend = pGeoLF.Renderer
                            ' A unique value renderer refers to field names, so it is copied only
                            ' when the destination can resolve them.
                            If TypeOf pRend Is UniqueValueRenderer Then
                                Dim pUVR As IUniqueValueRenderer = CType(pRend, IUniqueValueRenderer)
                                nField = pUVR.FieldCount

                                ' Only the last renderer field is looked up. For example, with
                                ' FieldCount 2, only Field(1) must exist in the destination
                                ' feature class. With zero fields, the destination keeps its
                                ' current renderer.
                                If nField > 0 Then
                                    'check if dest layer has these fields
                                    'If the last field is not in the layer,then this renderer cannot be applied ...
                                    If pGeoLayer.FeatureClass.FindField(pUVR.Field(nField - 1)) >= 0 Then
                                        pGeoLayer.Renderer = pGeoLF.Renderer
                                    End If
                                End If


                            Else
                                ' Renderers of other kinds are assigned without any field check.
                                pGeoLayer.Renderer = pGeoLF.Renderer

                            End If

                            'get annotation Properties
                            Dim pAnnoLayerColl, pAnnoLayerCollL As IAnnotateLayerPropertiesCollection
                            Dim pAnnoLayerL, pAnnoLayer As IAnnotateLayerProperties


                            ' Labeling is copied from label class index 0 of the source to index 0
                            ' of the destination. The destination class is renamed "Default", and
                            ' its where clause, expression and text symbol are taken from the
                            ' source. Both collections are assumed to have at least one item, or
                            ' the next lines throw.
                            pAnnoLayerColl = pGeoLF.AnnotationProperties
                            pAnnoLayerCollL = pGeoLayer.AnnotationProperties

                            pAnnoLayerColl.QueryItem(0, pAnnoLayerL, Nothing, Nothing)
                            pAnnoLayerCollL.QueryItem(0, pAnnoLayer, Nothing, Nothing)
                            pAnnoLayer.Class = "Default"
                            pAnnoLayer.WhereClause = pAnnoLayerL.WhereClause
                            Dim pLEPL As ILabelEngineLayerProperties = pAnnoLayerL
                            Dim pLEPAnno As ILabelEngineLayerProperties = pAnnoLayer
                            pLEPAnno.Expression = pLEPL.Expression
                            pLEPAnno.Symbol = pLEPL.Symbol
                            pGeoLayer.DisplayField = pGeoLF.DisplayField
                            pGeoLayer.DisplayAnnotation = pGeoLF.DisplayAnnotation


                        End If

                    Else ' rasterlayer
                        ' Raster symbology is copied by sharing the layer file's renderer object
                        ' directly.
                        CType(pLayerIn, IRasterLayer).Renderer = CType(layerFile.Layer, IRasterLayer).Renderer

                    End If
                Catch ex As Exception
                    ' Logs the failure with its full stack text, so a failure in the copy is not
                    ' also reported by the outer handler.
                    write2Log("ApConfig.setLayerRenderer: " & ex.ToString, False, -1, True)
                    Return False
                End Try

            End If
            ' Reached when no layerFile was given, or after the copy finished without an
            ' exception.
            Return True
        Catch ex As Exception
            write2Log("ApConfig.setLayerRenderer: " & ex.ToString, False, -1, True)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Opens an ArcInfo coverage workspace from a folder path. Any exception is swallowed, and
    ''' Nothing is returned instead.
    ''' </summary>
    Public Function openAIWorkspace(ByVal sPath As String) As IWorkspace
        Dim ws As IFeatureWorkspace

        Try

            Dim factory As IWorkspaceFactory
            factory = New ArcInfoWorkspaceFactory
            ' Window handle 0 means no parent window is passed to the factory.
            ws = factory.OpenFromFile(sPath, 0)


        Catch ex As Exception
        End Try

        Return ws

    End Function
    ''' <summary>
    ''' Finds one feature class inside a coverage. The workspace is opened from sPath unless
    ''' pWorkspace is supplied. The lookup first matches sCovFCName against each subset's alias,
    ''' ignoring case, then falls back to matching sType. It returns Nothing when neither matches,
    ''' when no workspace is available, or when an exception occurs.
    ''' </summary>
    Public Function openAICoverage(ByVal sCoverName As String, _
                                   ByVal sPath As String, _
                                   ByVal sType As String, _
                                   ByVal sCovFCName As String, _
                                   Optional ByVal pWorkspace As IFeatureWorkspace = Nothing) As IFeatureClass
        Try
            Dim pEnum As IEnumDataset
            Dim pFC As IFeatureClass
            Dim pFeatDs As IFeatureDataset


            If pWorkspace Is Nothing Then
                If sPath <> "" Then

                    pWorkspace = openAIWorkspace(sPath)

                End If
            End If

            If Not pWorkspace Is Nothing Then

                'step through each Featureclass in the dataset -- note only works for INFO coverage

                pFeatDs = pWorkspace.OpenFeatureDataset(sCoverName)
                ' An empty sCovFCName skips the name search entirely and goes straight to the type
                ' search.
                If sCovFCName <> "" Then

                    sCovFCName = UCase(sCovFCName)

                    pEnum = pFeatDs.Subsets

                    pFC = pEnum.Next

                    Do While Not pFC Is Nothing

                        ' Comparison is on AliasName rather than Name, upper-cased on both sides.
                        If sCovFCName = UCase(pFC.AliasName) Then

                            openAICoverage = pFC
                            Exit Do

                        End If

                        pFC = pEnum.Next

                    Loop

                End If

                ' The function's own return value is still Nothing here only when the name search
                ' found no match or was skipped.
                If openAICoverage Is Nothing Then


                    If sType = "" Then sType = "point"
                    sType = LCase(Trim(sType))

                    'This is better than looking at whether the pFC is area or point

                    If pEnum Is Nothing Then pEnum = pFeatDs.Subsets
                    ' Reset is needed because the name search may have consumed the enumeration to
                    ' its end.
                    pEnum.Reset()
                    pFC = pEnum.Next

                    Do While Not pFC Is Nothing

                        If sType = LCase(pFC.AliasName) Then
                            openAICoverage = pFC
                            Exit Do
                        End If

                        pFC = pEnum.Next

                    Loop

                End If
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Maps a geometry type to one of the words "arc", "polygon" or "point". Any other type, such
    ''' as esriGeometryNull, matches no Case, so the function returns Nothing.
    ''' </summary>
    Public Function getTypeName(ByVal geomType As ESRI.ArcGIS.Geometry.esriGeometryType) As String

        Select Case geomType

            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryRay, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPath, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryCircularArc, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryBezier3Curve, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryEllipticArc, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryCircularArc:
                Return "arc"

            ' Geometry bags and envelopes are classed with polygons here.
            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryBag, _
                ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryEnvelope:
                Return "polygon"

            Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                 ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint:
                Return "point"

        End Select
    End Function



    ''' <summary>
    ''' Begins an edit session and one edit operation, but only when the shared Editor is not
    ''' already editing. If it is already editing, nothing is started and the result is still True.
    ''' Exceptions are logged and give False.
    ''' </summary>
    Public Shared Function startEditor(ByRef pWorkspace As IWorkspace, _
                                       Optional ByVal pFC As IFeatureClass = Nothing) As Boolean

        Dim pDataset As IDataset
        Dim pFDS As IFeatureDataset
        startEditor = True
        Try
            ' Workspaces that are neither file system nor local database take the branch that
            ' first tries to register pFC, or its feature dataset, as versioned.
            If Not (pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace) And _
                Not (pWorkspace.Type = esriWorkspaceType.esriLocalDatabaseWorkspace) Then

                If Editor.EditState = esriEditState.esriStateNotEditing Then

                    'Here we check whether the pFC is registered as Versioned
                    'if not then register it as Version ..
                    If Not pFC Is Nothing Then

                        ' Registration is done at the feature dataset level when the class belongs
                        ' to one, and on the class itself otherwise.
                        pFDS = pFC.FeatureDataset

                        If pFDS Is Nothing Then

                            'is not in a featuredataset
                            apProgMgr.pUtils.Try2RegisterAsVersioned(pFC, True)
                        Else

                            apProgMgr.pUtils.Try2RegisterAsVersioned(pFDS, True)

                        End If

                    End If

                    ' StartOperation directly follows StartEditing. The matching StopOperation is
                    ' issued by stopEditor.
                    Editor.StartEditing(pWorkspace)
                    Editor.StartOperation()

                End If
            Else


                ' File system and local database workspaces start editing without any versioning
                ' step.
                If Editor.EditState = esriEditState.esriStateNotEditing Then
                    Editor.StartEditing(pWorkspace)
                    Editor.StartOperation()

                End If
            End If

        Catch ex As Exception
            write2Log("startEditor: " & ex.ToString, True, -1, True)
            startEditor = False
        End Try

    End Function

    ''' <summary>
    ''' Ends the current edit operation, using sMsg as its label, and then ends the session, saving
    ''' edits when bSave is True and discarding them otherwise. File system workspaces are skipped,
    ''' and so is the case where the Editor is not editing. Exceptions are swallowed and give False.
    ''' </summary>
    Public Shared Function stopEditor(ByRef pWorkspace As IWorkspace, ByVal bSave As Boolean, ByVal sMsg As String) As Boolean
        stopEditor = True
        Try


            If Not pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then

                If Editor.EditState = esriEditState.esriStateEditing Then

                    ' The operation is closed before the session stops, mirroring the order in
                    ' startEditor.
                    Editor.StopOperation(sMsg)
                    Editor.StopEditing(bSave)

                End If
            End If
        Catch ex As Exception

            stopEditor = False
        End Try

    End Function



    ''' <summary>
    ''' Runs an ArcMap command by locating its command bar item through a class ID. This sub has no
    ''' Try block, so a missing item or a failing command raises to the caller.
    ''' </summary>
    Public Sub zoom2Selected()

        Dim pDocument As IDocument
        Dim pUID As New UID
        Dim pCmdItem As ICommandItem

        pDocument = CType(apProgMgr.pApp, IApplication).Document
        ' The class ID is passed to Find without searching nested bars or creating the item, so it
        ' must already be present on the document's command bars.
        pUID.Value = "{AB073B49-DE5E-11D1-AA80-00C04FA37860}"
        pCmdItem = pDocument.CommandBars.Find(pUID, False, False)
        pCmdItem.Execute()
    End Sub

    ''' <summary>
    ''' Computes a factor from the dataset's XY coordinate unit to eOutUnit, returned in
    ''' dMapUnit2OutUnit. It also computes a Z factor relative to the XY unit, and fills sMsg or
    ''' sZUnitMsg when a unit is not set. The function returns False when the XY unit is unknown or
    ''' any error is raised. When the XY unit is unknown, dMapUnit2OutUnit comes back as 1.
    ''' </summary>
    Public Function getDatasetLinearUnitConv(ByRef pDataset As IGeoDataset, _
                                   ByRef eOutUnit As OtherUnit, _
                                   ByRef dMapUnit2OutUnit As Double, _
                                   Optional ByRef zFactor As Double = 1, _
                                   Optional ByRef sMsg As String = "", _
                                   Optional ByRef sZUnitMsg As String = "") As Boolean
        'check whether the GCS, PCS has defined unit .. linear unit and angular unit
        'calculate the factor to convert from Meter to Feet, dms to dd or mils, decimal degree or whatever

        On Error GoTo L1
        Dim pColl As dCollection
        Dim pPCS As IProjectedCoordinateSystem
        Dim pGeogCS As IGeographicCoordinateSystem
        Dim pSpatialRef As ISpatialReference
        Dim pAngularUnit As IAngularUnit
        Dim pLinearUnit As ILinearUnit
        Dim bOK As Boolean, nS As Integer = 0

        zFactor = 1

        dMapUnit2OutUnit = 1 'the default value

        bOK = True
        sMsg = ""
        sZUnitMsg = ""

        ' -1 acts as the sentinel for an unknown XY unit, and stays in place when the dataset or
        ' its spatial reference is Nothing.
        dMapUnit2OutUnit = -1 ' indicating that the XY coord has unknown unit
        If Not pDataset Is Nothing Then

            pSpatialRef = pDataset.SpatialReference

            dMapUnit2OutUnit = -1

            If Not pSpatialRef Is Nothing Then
                ' Select Case True runs the first Case whose condition holds. A projected system
                ' yields meters per unit, and a geographic system yields the angular unit's
                ' conversion factor.
                Select Case True
                    Case TypeOf pSpatialRef Is IProjectedCoordinateSystem Or _
                    TypeOf pSpatialRef Is IProjectedCoordinateSystem2 Or _
                    TypeOf pSpatialRef Is IProjectedCoordinateSystem3

                        pPCS = pSpatialRef
                        pLinearUnit = pPCS.CoordinateUnit
                        If Not pLinearUnit Is Nothing Then

                            'get how many meters in a linear unit . . independent of the Map unit
                            dMapUnit2OutUnit = pLinearUnit.MetersPerUnit
                        End If

                    Case TypeOf pSpatialRef Is IGeographicCoordinateSystem Or _
                    TypeOf pSpatialRef Is IGeographicCoordinateSystem2

                        pGeogCS = pSpatialRef
                        pAngularUnit = pGeogCS.CoordinateUnit

                        If Not pAngularUnit Is Nothing Then

                            dMapUnit2OutUnit = pAngularUnit.ConversionFactor

                        End If

                    Case TypeOf pSpatialRef Is IUnknownCoordinateSystem


                        dMapUnit2OutUnit = -1

                End Select

                ' The Z factor is taken before the XY factor is scaled by Meter2OtherUnit.
                ' Math.Abs keeps the sentinel from flipping its sign: with an unknown XY unit, the
                ' Z factor is divided by 1.
                pLinearUnit = pSpatialRef.ZCoordinateUnit

                If pLinearUnit Is Nothing Then

                    zFactor = 1
                    sZUnitMsg = "Z-unit is not set: " & _
                            "XY coordinate is used as Z-unit "

                Else
                    ' Example: with a Z unit factor of 1 and an XY factor of 0.3048, zFactor = 1 /
                    ' 0.3048, about 3.28.
                    zFactor = pLinearUnit.ConversionFactor / Math.Abs(dMapUnit2OutUnit)
                End If
            End If
        End If


        ' An unknown XY unit replaces the sentinel with a neutral factor of 1 and jumps to L1, so
        ' the output-unit scaling below is skipped.
        If dMapUnit2OutUnit = -1 Then
            If sMsg = "" Then
                sMsg = "XY coordinate unit is not set "
            Else
                sMsg &= vbCrLf & "XY coordinate unit is not set "
            End If
            dMapUnit2OutUnit = 1


            bOK = False
            GoTo L1

        End If
        ' Only datasets with a known XY unit reach this line. The meters-based factor is converted
        ' to eOutUnit through Meter2OtherUnit.
        dMapUnit2OutUnit = dMapUnit2OutUnit * Meter2OtherUnit(eOutUnit)

        getDatasetLinearUnitConv = bOK
        GoTo CleanUp

' This label is both the error target set by On Error and the unknown-unit exit. In both cases the
' function returns False, and any out values already assigned are kept.
L1:
        bOK = False
        getDatasetLinearUnitConv = bOK

CleanUp:
        pColl = Nothing
        pSpatialRef = Nothing
        pPCS = Nothing
        pGeogCS = Nothing
        pLinearUnit = Nothing
        pAngularUnit = Nothing

    End Function
    ''' <summary>
    ''' Clears the selection of the focus map. It does nothing when no application has been stored
    ''' in m_App.
    ''' </summary>
    Public Shared Sub clearSelection()
        If m_App IsNot Nothing Then
            Dim pMap As IMap
            Dim pDoc As IMxDocument = m_App.Document
            pMap = pDoc.FocusMap
            pMap.ClearSelection()

        End If
    End Sub
    ''' <summary>
    ''' Redraws the active view of pMap and updates the table of contents of pDoc. Each part can be
    ''' turned off independently.
    ''' </summary>
    Public Shared Sub refreshMap(Optional ByVal bMapRefresh As Boolean = True, Optional ByVal bTOCRefresh As Boolean = True)
        Dim pAV As IActiveView
        If bMapRefresh = True Then
            pAV = pMap
            pAV.Refresh()
        End If

        If bTOCRefresh = True Then
            pDoc.UpdateContents()
        End If
    End Sub
    ''' <summary>
    ''' Sets the active view extent to the layer's extent, which requires the layer to implement
    ''' IGeoDataset. Exceptions, including a failed cast, are logged and not raised.
    ''' </summary>
    Public Sub zoom2Layer(ByVal flTarget As ILayer)

        Try

            If Not flTarget Is Nothing Then

                Dim pGeoDS As IGeoDataset
                Dim pEnvelope As IEnvelope
                Dim pAV As IActiveView

                pGeoDS = CType(flTarget, IGeoDataset)
                pEnvelope = pGeoDS.Extent ' Get its extent
                ' Zoom to layer's extent
                pAV = pMap
                pAV.Extent = pEnvelope


            End If

        Catch ex As Exception
            write2Log(Me.GetType().ToString() & ": " & ex.ToString, False, -1, True)
        End Try


    End Sub
    ''' <summary>
    ''' Same command-execution pattern as zoom2Selected, with a different class ID, but any failure
    ''' is logged instead of raised.
    ''' </summary>
    Public Sub zoom2FullExtent()

        Dim pDocument As IDocument
        Dim pUID As New UID
        Dim pCmdItem As ICommandItem
        Try
            pDocument = CType(apProgMgr.pApp, IApplication).Document
            pUID.Value = "{0830FB35-7EE6-11D0-87EC-080009EC732A}"
            pCmdItem = pDocument.CommandBars.Find(pUID, False, False)
            pCmdItem.Execute()
        Catch ex As Exception
            write2Log(Me.GetType().ToString() & ", " & ex.ToString, False, -1, True)
        End Try
    End Sub


    ''' <summary>
    ''' Stores the application only when it is not Nothing, so a previously stored m_App is kept
    ''' otherwise.
    ''' </summary>
    Public Sub New(ByVal pApp As ESRI.ArcGIS.Framework.IApplication)
        If pApp Is Nothing = False Then m_App = pApp

    End Sub

    ''' <summary>
    ''' Also loads the configuration file. initConfig runs only while m_xmlLoaded is False, and its
    ''' result becomes the flag, so a failed load is tried again by the next constructor call.
    ''' </summary>
    Public Sub New(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, _
                         ByVal configFileName As String, _
                         Optional ByVal bCreateLog As Boolean = True, _
                         Optional ByVal LogFileHd As String = "Ap", _
                         Optional ByVal LogFilePath As String = "")

        If pApp Is Nothing = False Then m_App = pApp

        'Assume single instance of xml loading
        If Not m_xmlLoaded Then m_xmlLoaded = initConfig(configFileName, bCreateLog, LogFileHd, 0, LogFilePath)

    End Sub

    ''' <summary>
    ''' Uses the default coarsening factor of 250.
    ''' </summary>
    Public Function SimplifyGeometry(ByVal inGeom As IGeometry) As IGeometry

        Return SimplifyGeometry(inGeom, 250)
    End Function

    ''' <summary>
    ''' Simplifies inGeom in place and returns it, or returns Nothing on error. When nFactor is not
    ''' 0, the first pass runs with the spatial reference's XY units divided by nFactor, which gives
    ''' a coarser coordinate grid; the original units are then restored for the later passes. A
    ''' negative nFactor is treated as 250.
    ''' </summary>
    Public Function SimplifyGeometry(ByVal inGeom As IGeometry, _
                        ByVal nFactor As Double _
                        ) As IGeometry
        '(22)SimplifyGeometry

        Dim pTopoOp2 As ITopologicalOperator2
        Dim pArea As IArea

        Dim dX, dY, dMapUnit As Double
        Dim pOldSpRef As ISpatialReference
        Dim bCoarse As Boolean = False

        Try

            'for performance consideration by fixing the false X and Y and switching to the following method
            ' New adjustment is the level of simplicity base on the map extent scale




            If nFactor < 0 Then nFactor = 250

            'new FX, FY is used to avoid raise of the exception
            ' 9300 m . . only 3 digit, 1 m map unit  . . FY=3
            If nFactor <> 0 Then
                ' The false origin and units are saved here so that they can be restored exactly,
                ' both after the coarse pass and in the Catch block.
                pOldSpRef = inGeom.SpatialReference
                pOldSpRef.GetFalseOriginAndUnits(dX, dY, dMapUnit)

                'assume the dMapUnit is in Meter . . now setFalse new dMapUnit
                'ie. 250 map unit in 1 meter
                pOldSpRef.SetFalseOriginAndUnits(dX, dY, dMapUnit / nFactor)
                ' bCoarse records that the spatial reference currently holds the reduced units.
                ' The Catch block restores them only when this flag is True.
                bCoarse = True
            End If

            pTopoOp2 = inGeom
            pArea = pTopoOp2

            ' Setting IsKnownSimple to False prevents Simplify from skipping work on a geometry
            ' that is flagged as already simple.
            pTopoOp2.IsKnownSimple = False
            pTopoOp2.Simplify()

            'Reset back the Spatial Reference ...
            If nFactor <> 0 Then
                ' Example: units of 1000 were reduced to 1000 / 250 = 4 for the coarse pass, and
                ' are set back to 1000 here.
                pOldSpRef.SetFalseOriginAndUnits(dX, dY, dMapUnit)
                bCoarse = False
            End If

            pTopoOp2.IsKnownSimple = False
            pTopoOp2.Simplify()


            'Experiment indicates that 2 time executing IsSImple and simplify will make the Simplify
            ' 20 time more effective .. note that running the IsSimple the first time
            ' usually lead to abnormally very long time to return value ( 0.(N) second)

            pTopoOp2.IsKnownSimple = False
            pTopoOp2.Simplify()            'two times run simplify


            SimplifyGeometry = pTopoOp2

        Catch ex As Exception
            ' Puts the original units back if an exception was raised while they were reduced.
            If bCoarse Then pOldSpRef.SetFalseOriginAndUnits(dX, dY, dMapUnit)
            SimplifyGeometry = Nothing
        End Try


    End Function
    ''' <summary>
    ''' Keeps only the ring or rings with the greatest perimeter. It edits the input geometry in
    ''' place, since pPolygon and pGeomColl both refer to pGeom, and returns it. A polygon with one
    ''' ring, or with none, is returned unchanged.
    ''' </summary>
    Public Function polygonCleanUp(ByVal pGeom As IGeometry) As IGeometry

        '(20)polygonCleanUp

        Dim dLongestLength As Double
        Dim pGeomColl As IGeometryCollection
        Dim pRing As IRing, i As Integer, pLongestRing As IRing
        Dim dLength As Double
        Dim pPolygon As IPolygon
        Dim pCleanOp As ITopologicalOperator

        Try
            pPolygon = pGeom
            pGeomColl = pGeom

            ' The first loop finds the greatest ring length. The second loop removes every ring
            ' whose length differs from it. Example: with lengths 10, 40 and 40, only the 10 ring
            ' is removed.
            If pGeomColl.GeometryCount > 1 Then

                'find the longest ring

                For i = 0 To pGeomColl.GeometryCount - 1

                    pRing = pGeomColl.Geometry(i)
                    If i = 0 Then
                        pLongestRing = pRing
                        dLongestLength = pRing.Length
                    ElseIf pRing.Length > dLongestLength Then

                        pLongestRing = pRing
                        dLongestLength = pRing.Length

                    End If

                Next

                ' Removal walks backwards, so deleting index i does not shift the indexes still to
                ' be visited.
                For i = pGeomColl.GeometryCount - 1 To 0 Step -1

                    pRing = pGeomColl.Geometry(i)
                    dLength = pRing.Length

                    ' Every ring whose perimeter ties the longest is kept.
                    If dLength <> dLongestLength Then 'this ring is shorter than the longest ring
                        pGeomColl.RemoveGeometries(i, 1)
                    End If

                Next


            End If
        Catch ex As Exception
            ' On error, the input is returned, possibly with some rings already removed.
            pPolygon = pGeom
        End Try

        Return pPolygon

    End Function
    ''' <summary>
    ''' Sets the selection color of a feature layer. When no color is given, red and green are set
    ''' to 255 and blue keeps its default. Errors, such as a layer that does not support
    ''' IFeatureSelection, are silently ignored.
    ''' </summary>
    Public Sub setSelectionColor(ByVal pFeatureLayer As IFeatureLayer _
                     , Optional ByVal pColor As IRgbColor = Nothing)
        Try
            If pColor Is Nothing Then
                pColor = New RgbColor
                pColor.Red = 255
                pColor.Green = 255
            End If
            Dim FeatSel As IFeatureSelection = pFeatureLayer
            FeatSel.SelectionColor = pColor


        Catch ex As Exception


        End Try

    End Sub

    ''' <summary>
    ''' Delete a field from a table
    ''' </summary>
    ''' <param name="pFC">A feature class</param>
    ''' <param name="sFieldName">field name</param>
    ''' <param name="pField">specify a pField instead of the fieldname</param>
    ''' <remarks>if specifying pField, then  sFieldName can be empty string</remarks>
    Public Function deleteField( _
                     ByVal pFC As IFeatureClass, _
                     ByVal sFieldName As String, _
                        Optional ByVal pField As IField = Nothing _
                        ) As Boolean
        Try
            Dim pFields As IFields, nFld As Integer = -1


            pFields = pFC.Fields

            ' A supplied pField takes precedence, and sFieldName is looked up only when pField is
            ' Nothing.
            If pField Is Nothing Then
                nFld = pFields.FindField(sFieldName)
                If nFld >= 0 Then pField = pFields.Field(nFld)
            End If

            If Not pField Is Nothing Then
                pFC.DeleteField(pField)
                Return True
            Else
                ' An unknown field name gives False without any log entry. Only exceptions, such
                ' as a rejected DeleteField call, are logged.
                Return False
            End If
        Catch ex As Exception
            deleteField = False
            write2Log(Me.GetType().Name & ", " & ex.ToString, False, -1, True)
        End Try
    End Function



End Class
