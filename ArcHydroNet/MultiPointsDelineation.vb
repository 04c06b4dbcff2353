' Adds an ArcMap command that builds one watershed polygon from a set of user points marked as
' inlets and outlets. OnClick checks that the document is saved and Spatial Analyst is licensed,
' reads the snap tolerance, and calls MultiPointsDelineationWp. That method lists the input grids,
' the point layer and the two output layers, and resolves them through the framework.
' MultiPointsDelineationWk then works inside one edit session: it copies each input point to the
' watershed point layer, snapped to a stream cell centre and tagged with DrainID -99, delineates
' one polygon from all tagged points, and writes the polygon's HydroID into their DrainID. OnClick
' sets the fields the later methods read, so it must run first.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Xml
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math

Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog

Imports ESRI.APWR.ApHydro
Imports ApFramework9

''' <summary>
''' Exposes the command to COM under the three GUIDs below, so ArcMap can create it from its class
''' id. BaseCommand supplies the caption, category, tooltip and help members that OnCreate fills in.
''' </summary>
<ComClass(MultiPointsDelineation.ClassId, MultiPointsDelineation.InterfaceId, MultiPointsDelineation.EventsId)> _
Public Class MultiPointsDelineation

    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' The registry entries written by Reg point at these ids. Changing one makes the command a
    ''' different COM class.
    ''' </summary>
    Public Const ClassId As String = "A7F14AC4-3A22-42F0-9392-B96BA1693892"
    Public Const InterfaceId As String = "B984ACB4-F63A-40A7-AD56-68EEF7E42254"
    Public Const EventsId As String = "23BFE492-6304-4126-9451-46A51BDD627C"
#End Region

#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Runs at COM registration and files the class under the ArcMap commands category, which
        ' is how it appears among the commands ArcMap lists.
        MxCommands.Register(regKey)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Reverses Reg by removing the class from the ArcMap commands category.
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ' ''''''''''''''''''''''''''''''''''''''''''
    ' Local Variable Declarations   Start '''''
    ' ''''''''''''''''''''''''''''''''''''''''''
    Private m_app As IApplication
    ''' <summary>
    ''' Re-read from m_app on every click, so the map and view below always belong to the document
    ''' open at that moment.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Hydro helper built in OnCreate. Wk uses it to read the point layer's selection and to
    ''' restore that selection afterwards.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro
    ''' <summary>
    ''' General utilities, used only to register the point layer's dataset as versioned before
    ''' editing starts.
    ''' </summary>
    Dim m_utilsGen As New ApFramework9.ApUtilsGen

    Private m_helpTopic As String
    ''' <summary>
    ''' Snap distance counted in grid cells. It is set on each click and defaults to 6. Wk
    ''' multiplies it by the larger cell size of the flow direction grid to get a distance in map
    ''' units.
    ''' </summary>
    Private m_snapToleranceNumCells As Integer
    ' ''''''''''''''''''''''''''''''''''''''''''
    ' Local Variable Declarations   End ''''''
    ' ''''''''''''''''''''''''''''''''''''''''''

    Sub New()
        ' Nothing is built here; state is set up in OnCreate, once the hook is known, and in
        ' OnClick.
        Try
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        Finally
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Setup only happens when the hook is the ArcMap application. Under any other hook the
            ' captions and helpers stay unset.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                m_caption = "Delineate from Multiple Inlets and Outlets"
                m_category = "ArcHydroNet"
                m_message = "Delineation from multiple inlets and outlets"
                m_toolTip = "Delineation from multiple inlets and outlets"
                m_name = "Delineation from multiple inlets and outlets"

                m_helpFile = ApConfig.helpFileName
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
                ' Looks up a help topic for this function in the configuration. An empty result
                ' falls back to the caption on the next line.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MultiPointsDelineation", ApConfig.apProgMgr.GetResString(ApKeyConstants.HELPTOPIC), "")
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The focus map can change between clicks, so the map and active view are taken fresh
            ' each time.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' Stops quietly if the user does not save the document when asked.
            Dim ret As Boolean = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False)
            If ret = False Then Exit Sub
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()
            Dim pSnapTolerance As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "DelineatefromMultipleInletsOutlets", "SnapToleranceNumCells", "")
            ' An empty or non-numeric setting becomes 6. For example, "4" gives 4 cells and "abc"
            ' gives 6.
            pSnapTolerance = IIf(pSnapTolerance = "", 6, pSnapTolerance)
            pSnapTolerance = IIf(IsNumeric(pSnapTolerance), pSnapTolerance, 6)
            m_snapToleranceNumCells = CType(pSnapTolerance, Integer)

            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)

            ' Runs without the silent flag, so result and error boxes are shown.
            MultiPointsDelineationWp()
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Describes the layers the command needs, lets the framework resolve them to real map layers,
    ''' then runs Wk and reports its outcome. A non-zero silent value suppresses the result boxes
    ''' but not the box shown for thrown errors.
    ''' </summary>
    Private Sub MultiPointsDelineationWp(Optional ByVal silent As Integer = 0)
        Dim pApField As ApField = Nothing
        Dim pApFields As ApFields
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim returnLayers As dCollection
        Dim msg As String = ""
        Dim pApError As ApFramework9.ApError
        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim pDebug As Integer = IIf(ApConfig.apProgMgr.iProgDebug = 0, 0, 1)
            Dim idxField As Integer = 0
            pApLayers = New ApLayers
            ' The Boolean after each tag is True for the three inputs and False for the two
            ' outputs, which are also marked to be created as new layers.
            pApLayer = pApLayers.Create("FlowDirGrid", True, ApLayerType.RasterLayer)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = pApLayers.Create("StreamGrid", True, ApLayerType.RasterLayer)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = pApLayers.Create("PointSource", True, ApLayerType.apVector, , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' The point layer must carry these fields. SnapOn decides which points off the stream
            ' may be moved onto it, and SrcType tells inlets from outlets.
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("Name", ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, , , 25, , , 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DESCRIPTION", ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, , , 25, 0, , 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("SrcType", ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, , , 0, 0, , 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("SnapOn", ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, , , 0, 0, , 1)
            pApFields.Add(pApField, pApField.TagName)

            ' Output polygon layer. Wk reads its HydroID after storing the single delineated
            ' polygon.
            pApLayer = pApLayers.Create("Watershed", False, ApLayerType.apVector, ApLayerCreation.ApLayerCreationCreateNewLayer, , esriGeometryType.esriGeometryPolygon)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HydroID", ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, , , 0, 0, , 1)
            pApFields.Add(pApField, pApField.TagName)

            ' Output point layer. DrainID receives the polygon's HydroID, and OnRiver records
            ' whether a point lay on, or was snapped to, a stream cell.
            pApLayer = pApLayers.Create("WatershedPoint", False, ApLayerType.apVector, ApLayerCreation.ApLayerCreationCreateNewLayer, , esriGeometryType.esriGeometryPoint)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HydroID", ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, , , 0, 0, , 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DrainID", ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, , , 0, 0, , 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("Name", ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, , , 25, 0, , 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DESCRIPTION", ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, , , 25, 0, , 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("SrcType", ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, , , 0, 0, , 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("OnRiver", ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, , , 0, 0, , 1)
            pApFields.Add(pApField, pApField.TagName)

            ' Dialog settings for the framework, each keyed by a resource string: title, help file
            ' and topic, a verify flag of 1, the map name and the configuration node.
            returnLayers = New dCollection
            returnLayers.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.TITLE))
            returnLayers.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApKeyConstants.HELPFILENAME))
            returnLayers.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.HELPTOPIC))
            returnLayers.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.VERIFY))
            returnLayers.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.MAPNAME))
            returnLayers.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.CONFIGNODENAME))
            ' The returned collection holds the resolved layers at index 0 and, when they are
            ' missing, an error object at index 1.
            returnLayers = ApConfig.apProgMgr.GetApLayersByCollection(pApLayers, returnLayers)
            If returnLayers Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(msg)
            End If
            pApLayers = returnLayers.GetValue(0)
            If pApLayers Is Nothing Then
                pApError = returnLayers.GetValue(1)
                If Not pApError Is Nothing Then
                    msg = "Problem with input themes.  Operation cancelled!"
                    ' W_NOTCREATEDSUCESS is treated as the user backing out, so the method exits
                    ' without a message. Any other error is shown together with the cancel text.
                    If Not (pApError.Number = ApConstants.W_NOTCREATEDSUCESS) Then
                        msg = pApError.toString & " " & msg
                        Throw New System.ApplicationException(msg)
                    Else
                        Exit Sub
                    End If
                End If
            Else
                If pApLayers.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    Throw New System.ApplicationException(msg)
                End If
                Dim totalFeatures As Long = 0
                Dim processedFeatures As Long = 0
                ' Wk returns 0 on success with msg filled in, and W_NOTCREATEDSUCESS when the user
                ' declines to process all points. Its failures are thrown and end up in the Catch
                ' below, so the error box here only shows for some other return code.
                Dim result As Long = MultiPointsDelineationWk(pApLayers, m_caption, totalFeatures, processedFeatures, msg)
                If Not result = ApConstants.W_NOTCREATEDSUCESS Then
                    If silent = 0 Then
                        If result = 0 Then
                            MsgBox(msg, MsgBoxStyle.Information, m_caption)
                        Else
                            MsgBox("Error occurred while delineating at multiple inlet/outlet point(s)!", MsgBoxStyle.Information, m_caption)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Every failure, including errors rethrown by Wk, is reported in one information box
            ' titled with the caption.
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Does the delineation for resolved layers and returns a status code. Partial output is never
    ''' saved: the edit session is stopped with saving only after every step succeeds, and is
    ''' discarded on any exception before the exception is rethrown.
    ''' </summary>
    Public Function MultiPointsDelineationWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef totalFeatures As Long, ByRef processedFeatures As Long, ByRef msgReturn As String) As Long
        Dim msg As String
        Dim pInPoint As IPoint

        Dim pApLayer As ApLayer
        Dim pRasterDs As IGeoDataset
        Dim pStreamRasterLayer As IRasterLayer
        Dim pIArrayFb As IArray
        Dim pIIdentify As IIdentify
        Dim pRpoIdentifyObj As IRasterIdentifyObj

        Dim hydroOp As ArcHydroOp

        Dim pOutletApLayer As ApLayer
        Dim pFlowlineFClass As IFeatureClass
        Dim pFlowlineFLayer As IFeatureLayer
        Dim pWorkspaceDs As IDataset

        Dim pInlApField As ApField
        Dim nInlNameField As Long
        Dim pInDescrptionField As ApField
        Dim nInlDescrptionField As Long
        Dim pInSnapOnField As ApField
        Dim nInlSnapOnField As Long
        Dim nInlSrcTypeField As Long
        Dim pRasterLayer As IRasterLayer

        Dim pApWatershedLayer As ApLayer
        Dim pWatershedPolyFClass As IFeatureClass
        Dim pWatershedPolyFLayer As IFeatureLayer

        Dim pApWatershedPointLayer As ApLayer
        Dim pWatershedPointFClass As IFeatureClass
        Dim pWatershedPointFLayer As IFeatureLayer
        Dim pWorkspace As IWorkspace
        Dim outLppt As IFeature
        Dim pOutDrainIDField As ApField
        Dim pOutNameField As ApField
        Dim pOutDescrptionField As ApField
        Dim pOutOnRiverField As ApField
        Dim pOutSrcTypeField As ApField
        Dim nOutNameField As Long
        Dim nOutDescrptionField As Long
        Dim pEnv As IEnvelope

        Dim pMapAlgOp As IExtractionOp
        Dim pWatershedRasterDs As IGeoDataset

        Dim outlets As Integer
        Dim pFeatureBuffer As IFeature
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pFeature As IFeature

        Dim sSrcType As String
        Dim pStreamApLayer As ApLayer
        Dim tmpPtGeo As IPoint
        Dim status As String = ""

        Dim InPointsSelection As ISelectionSet = Nothing
        Dim InCount As Long = Nothing
        Dim noSelection As Boolean = Nothing
        Dim answer As Long
        Dim selStr As String
        Dim tmpCellSize As IRasterProps
        Dim cellSize2Use As Double
        Dim snapTolInUnits As Double
        Dim pQfilter As IQueryFilter
        Dim pOutputFcd As IFeatureClassDescriptor
        Dim pOutletGeoDs As IGeoDataset
        Dim outlineGeo As IGeometry
        Dim outLcPoly As IGeometry
        Dim startedEdit As Boolean = False
        Try
            ' Layers are fetched by the tags given in Wp. The stream grid serves both for the
            ' on-stream test and as the grid for snapping, while the flow direction grid drives
            ' the delineation.
            pApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            pStreamApLayer = apLayers.GetApLayerByTagName("StreamGrid")
            pStreamRasterLayer = CType(pStreamApLayer.pLayer, IRasterLayer)
            pIIdentify = CType(pStreamRasterLayer, IIdentify)
            pWatershedRasterDs = CType(pStreamRasterLayer.Raster, IGeoDataset)

            pRasterLayer = pApLayer.pLayer
            pRasterDs = CType(pRasterLayer.Raster, IGeoDataset)

            pOutletApLayer = apLayers.GetApLayerByTagName("PointSource")
            pFlowlineFLayer = pOutletApLayer.pLayer
            pFlowlineFClass = pFlowlineFLayer.FeatureClass

            pApWatershedLayer = apLayers.GetApLayerByTagName("Watershed")
            pWatershedPolyFLayer = pApWatershedLayer.pLayer
            pWatershedPolyFClass = pWatershedPolyFLayer.FeatureClass

            pApWatershedPointLayer = apLayers.GetApLayerByTagName("WatershedPoint")
            pWatershedPointFLayer = pApWatershedPointLayer.pLayer
            pWatershedPointFClass = pWatershedPointFLayer.FeatureClass

            pOutDrainIDField = pApWatershedPointLayer.Fields.GetApFieldByTagName("DrainID")
            pOutNameField = pApWatershedPointLayer.Fields.GetApFieldByTagName("Name")
            pOutDescrptionField = pApWatershedPointLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            pOutOnRiverField = pApWatershedPointLayer.Fields.GetApFieldByTagName("OnRiver")
            pOutSrcTypeField = pApWatershedPointLayer.Fields.GetApFieldByTagName("SrcType")
            nOutNameField = pWatershedPointFClass.FindField(pOutNameField.Name)
            nOutDescrptionField = pWatershedPointFClass.FindField(pOutDescrptionField.Name)

            pInlApField = pOutletApLayer.Fields.GetApFieldByTagName("Name")
            pInDescrptionField = pOutletApLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            pInSnapOnField = pOutletApLayer.Fields.GetApFieldByTagName("SnapOn")
            ' SrcType is found by its literal name, unlike the other fields, which go through
            ' their ApField names. A missing field aborts before any edit begins.
            nInlSrcTypeField = pFlowlineFClass.FindField("SrcType")
            If nInlSrcTypeField = -1 Then
                msg = "Could not find an integer field 'Type' to identify inlets and outlets in the layer " & pOutletApLayer.Name & ",Operation cancelled!"
                Throw New System.ApplicationException(msg)
            End If
            ' Name and description may be missing (-1). The copies further down only happen when
            ' both the input and output field exist.
            nInlNameField = pFlowlineFClass.FindField(pInlApField.Name)
            nInlDescrptionField = pFlowlineFClass.FindField(pInDescrptionField.Name)
            nInlSnapOnField = pFlowlineFClass.FindField(pInSnapOnField.Name)

            m_mousecursor.SetCursor(2)

            ' An empty return string means success. The call also fills the feature cursor, the
            ' count, the current selection set and the noSelection flag.
            selStr = m_apConfigHydro.GetSelectionFeatureLayer(pFlowlineFLayer, pFeatureCursor, InCount, InPointsSelection, noSelection)
            If Not selStr = "" Then
                msg = "Could not get the selection set for " & pOutletApLayer.Name & ",Operation cancelled!"
                Throw New System.ApplicationException(msg)
            End If
            ' With nothing selected, the cursor covers all features, so the user is asked to
            ' confirm. Cancel returns W_NOTCREATEDSUCESS and Wp then stays silent.
            If noSelection Then
                answer = MsgBox("There are no selected features in the layer " & pOutletApLayer.Name & "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption)
                If answer = MsgBoxResult.Cancel Then
                    MultiPointsDelineationWk = ApConstants.W_NOTCREATEDSUCESS
                    Exit Function
                End If
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Delineating from multiple inlets and outlets..."

            ' The edit session and operation are opened on the point layer's workspace. Everything
            ' written below is kept or discarded as one unit.
            pWorkspaceDs = CType(pFlowlineFClass, IDataset)
            pWorkspace = pWorkspaceDs.Workspace

            m_utilsGen.Try2RegisterAsVersioned(pWorkspaceDs, True)
            ApConfig.Editor.StartEditing(pWorkspace)
            startedEdit = True
            ApConfig.Editor.StartOperation()
            tmpCellSize = CType(pRasterDs, IRasterProps)
            ' Uses the larger of the two mean cell sizes. For example, 30 by 25 with the default 6
            ' cells gives 30 * 6 = 180 map units.
            cellSize2Use = IIf(tmpCellSize.MeanCellSize.X > tmpCellSize.MeanCellSize.Y, tmpCellSize.MeanCellSize.X, tmpCellSize.MeanCellSize.Y)
            snapTolInUnits = cellSize2Use * m_snapToleranceNumCells

            pFeature = pFeatureCursor.NextFeature
            While Not pFeature Is Nothing
                outlets = 0
                pInPoint = pFeature.Shape
                tmpPtGeo = pInPoint
                ' Identify is run on the stream layer at the point. A first result whose MapTip is
                ' "NoData" means the cell holds no stream, so outlets stays 0.
                pIArrayFb = pIIdentify.Identify(pFeature.ShapeCopy)
                If Not pIArrayFb Is Nothing Then
                    pRpoIdentifyObj = pIArrayFb.Element(0)
                    If Not pRpoIdentifyObj.MapTip = "NoData" Then
                        outlets = 1
                    End If
                End If

                ' Only points off the stream whose SnapOn is 1 are moved toward the stream grid
                ' within the tolerance. A null SnapOn counts as no snapping, and outlets is passed
                ' along with the point.
                If outlets = 0 AndAlso Not IsDBNull(pFeature.Value(nInlSnapOnField)) AndAlso pFeature.Value(nInlSnapOnField) = 1 Then
                    tmpPtGeo = ApFunctions.SnapToGrid(pInPoint, pWatershedRasterDs, snapTolInUnits, outlets)
                End If
                ' Every point, snapped or not, is then placed on the centre of its cell in the
                ' stream grid.
                tmpPtGeo = ApConfig.apProgMgr.pUtils.SnapToCellCenter(tmpPtGeo, pWatershedRasterDs)

                outLppt = pWatershedPointFClass.CreateFeature
                outLppt.Shape = tmpPtGeo
                If nOutNameField > -1 And nInlNameField > -1 Then
                    outLppt.Value(nOutNameField) = "" & pFeature.Value(nInlNameField)
                End If
                If nOutDescrptionField > -1 And nInlDescrptionField > -1 Then
                    outLppt.Value(nOutDescrptionField) = "" & pFeature.Value(nInlDescrptionField)
                End If

                ' OnRiver receives outlets: 1 when identify found a stream value, otherwise
                ' whatever is left after snapping.
                outLppt.Value(outLppt.Fields.FindField(pOutOnRiverField.Name)) = outlets
                sSrcType = "" & pFeature.Value(nInlSrcTypeField)

                ' SrcType is copied when it reads as a number. A null value becomes "" through the
                ' concatenation, is not numeric, and so the point is stored as an Outlet.
                If IsNumeric(sSrcType) Then
                    outLppt.Value(outLppt.Fields.FindField(pOutSrcTypeField.Name)) = pFeature.Value(nInlSrcTypeField)
                Else
                    outLppt.Value(outLppt.Fields.FindField(pOutSrcTypeField.Name)) = CInt(ApConfigHydro.SrcType.Outlet)
                End If
                ' -99 marks points written in this run. Later filters pick out only these, and the
                ' value is replaced with the polygon's HydroID once the polygon exists.
                outLppt.Value(outLppt.Fields.FindField(pOutDrainIDField.Name)) = -99
                outLppt.Store()
                pFeature = pFeatureCursor.NextFeature
            End While
            ' The selection cursor is released here because the variable is reused for the search
            ' further down.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            hydroOp = New ArcHydroOp
            pMapAlgOp = New RasterExtractionOpClass
            pQfilter = New QueryFilterClass
            ' This first filter only checks that this run produced at least one outlet. Without
            ' one, the run stops and the edits are discarded in the Catch.
            pQfilter.WhereClause = "SrcType = " & CInt(ApConfigHydro.SrcType.Outlet) & " and DrainID = -99 "
            pOutputFcd = New FeatureClassDescriptorClass
            pOutputFcd.Create(pWatershedPointFClass, pQfilter, "SrcType")
            If pOutputFcd.FeatureClass.FeatureCount(pQfilter) < 1 Then
                msg = "No outlet points found (SrcType=0)!"
                Throw New System.ApplicationException(msg)
            End If
            ' The descriptor handed to the delineation covers all of this run's points, inlets as
            ' well as outlets, with SrcType as the value field, so each point's type reaches the
            ' tool.
            pQfilter.WhereClause = "DrainID = -99 "
            pOutputFcd = New FeatureClassDescriptorClass
            pOutputFcd.Create(pWatershedPointFClass, pQfilter, "SrcType")
            pOutletGeoDs = CType(pOutputFcd, IGeoDataset)

            ' Returns one geometry for the whole point set, or Nothing if the delineation failed.
            outlineGeo = ArcHydroOp.WatershedDelineateForPoints(pWorkspace, pOutletGeoDs, pRasterDs, status)
            Marshal.ReleaseComObject(pOutputFcd)
            pOutputFcd = Nothing
            If outlineGeo Is Nothing Then
                msg = "Watershed could not be delineated from the outlet points!"
                Throw New System.ApplicationException(msg)
            End If
            outLcPoly = outlineGeo
            ' All points share this one polygon feature; there is no polygon per outlet.
            pFeatureBuffer = pWatershedPolyFClass.CreateFeature
            pFeatureBuffer.Shape = outLcPoly
            pFeatureBuffer.Store()
            pQfilter = New QueryFilterClass
            pQfilter.WhereClause = "DrainID = -99 "

            ' Every point still marked -99 gets the stored polygon's HydroID as its DrainID.
            ' Points from earlier runs already carry real ids, so they are left alone.
            pFeatureCursor = pWatershedPointFClass.Search(pQfilter, False)
            outLppt = pFeatureCursor.NextFeature
            While Not outLppt Is Nothing
                outLppt.Value(outLppt.Fields.FindField(pOutDrainIDField.Name)) = pFeatureBuffer.Value(pFeatureBuffer.Fields.FindField("HydroID"))
                outLppt.Store()
                outLppt = pFeatureCursor.NextFeature
            End While
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' Ends the operation and saves the edits. Clearing startedEdit keeps the Catch from
            ' stopping the session a second time.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            startedEdit = False
            ' Reselects the user's original points, if there were any, once editing is over.
            If noSelection = False Then Call m_apConfigHydro.ReAssignSelectionSet(m_map, pFlowlineFLayer, InPointsSelection)
            msgReturn = "Watershed delineated from inlet and outlet point(s)"
            ' Zooms to the polygon with some margin. For example, a 1000 by 500 envelope grows to
            ' 1200 by 600 around the same centre.
            pEnv = outLcPoly.Envelope
            pEnv.Expand(1.2, 1.2, True)
            m_activeview.Extent = pEnv
            m_activeview.Refresh()
            Exit Function
        Catch ex As Exception
            ' On any error, if this command started the edit session, the open edit operation is
            ' stopped and the session is ended without saving. The points and polygon written in
            ' this run are discarded, and the exception goes to the caller, which shows its message.
            If startedEdit AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            MultiPointsDelineationWk = 20003
            Throw ex
        Finally
            ' Runs on both success and failure: the view is refreshed and any open cursor is
            ' released.
            m_activeview.Refresh()
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try
    End Function

End Class
