' Burns stream profiles into a DEM as an ArcMap command. Elevations interpolated along each stream
' line are written as points, rasterized, and sunk below the rest of the surface to form a new
' stream-slope grid. OnCreate binds the command to the application and reads its help topic.
' OnClick checks the saved document and the Spatial Analyst license, then runs AgreeWithSlopeWp,
' which describes the input and output layers, resolves them through the framework and hands them
' to AgreeWithSlopeWk. AgreeWithSlopeWk uses m_app, m_mousecursor, m_apConfigHydro and
' m_activeview, which OnCreate and OnClick set, so it must run after both.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.APWR.ApHydro


''' <summary>
''' The Guid attribute must stay equal to ClassId. ClassInterfaceType.None means COM clients reach
''' the command only through the interfaces the base class implements.
''' </summary>
<Guid("4DA23502-DA35-4B0B-B601-D6BD1D0340D9"), ClassInterface(ClassInterfaceType.None)> _
Public Class AgreeSlopeBurn
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    'A creatable COM class must have a Guid attribute to assign a class id,
    'and have a ProgId that can be used to create an instance of the COM component.
    Public Const ClassId As String = "4DA23502-DA35-4B0B-B601-D6BD1D0340D9"

    'Preserve the constructor so it can be used to initialization 
    'the command's resources.
    Public Sub New()
        MyBase.New()

        Try

        Catch ex As System.Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")

        End Try

    End Sub

    Public Const InterfaceId As String = "897E7D38-0B10-4E06-8ED0-A7EDCA9F4F29"
    Public Const EventsId As String = "BE9260E5-E30A-4C98-92B4-99669D74FC20"

    ''' <summary>
    ''' Set in OnCreate only when the hook is an ArcMap application. OnClick and AgreeWithSlopeWk
    ''' dereference it, so both depend on OnCreate having succeeded.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' Refreshed in the Finally block of AgreeWithSlopeWk, so the map redraws whether the run
    ''' succeeds or not.
    ''' </summary>
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created anew on each click. AgreeWithSlopeWk calls SetCursor on it, so OnClick must run
    ''' before that method.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Supplies the same-cell test and the cell row/column lookup that drive the sampling along
    ''' streams.
    ''' </summary>
    Private m_apConfigHydro As ApConfigHydro
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    Private m_helpTopic As String

    ''' <summary>
    ''' Runs during COM registration and adds the class to the ArcMap commands category, so ArcMap
    ''' can list it as a command.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Reverses Reg when the assembly is unregistered.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' Does nothing unless the hook is an ArcMap application, so every member stays Nothing for any
    ''' other host.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try

            If TypeOf hook Is IMxApplication Then
                'initialize members.

                m_app = hook
                m_doc = m_app.Document
                '...provide a caption for the callable/creatable object
                m_caption = "Burn Stream Slope"

                'provide the category and message for this callable/creatable object
                m_category = "ArcHydroNet"
                m_message = "Burn Stream Slope"

                m_toolTip = "Burn Stream Slope"
                m_name = "Burn Stream Slope" 'localizable text 
                m_helpFile = ApConfig.helpFileName
                ' Built once per command instance and reused on every click.
                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
                ' Looks up the help topic under the BurnStreamSlope function parameters of the
                ' configuration.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "BurnStreamSlope", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPTOPIC), "")
                ' An empty configured topic falls back to the caption.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)


            End If

        Catch ex As System.Exception
            Call ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    Public Overrides Sub OnClick()

        Try

            ' The document, focus map and active view are read again on every click, so the run
            ' works on the map that is current when the user clicks.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' The run stops unless the document passes the saved-document check. The message and
            ' caption are passed to that check.
            If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False) Then Exit Sub

            'check for a valid license
            ApConfig.apProgMgr.pUtils.CheckSpatialAnalystLicense()


            'initialize mouse cursor
            m_mousecursor = New MouseCursor()
            m_mousecursor.SetCursor(2)

            ' A silent value of 0 lets AgreeWithSlopeWp show the result text in a message box.
            Call AgreeWithSlopeWp(0)


        Catch ex As System.Exception
            Call ApConfigBasic.ShowMsg("ApCommand activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    ''' <summary>
    ''' Describes the layers the tool needs, resolves them through the framework, and runs the burn
    ''' with the resolved set. A nonzero silent value suppresses the result box but not error boxes.
    ''' </summary>
    Private Sub AgreeWithSlopeWp(ByVal silent As Integer)


        Try
            ' Without the framework's program manager, none of the configuration or layer lookups
            ' below can run.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim apLayers As New ApFramework9.ApLayers
            Dim apLayer As ApFramework9.ApLayer
            Dim apField As ApFramework9.ApField
            Dim apFields As ApFramework9.ApFields
            Dim apLayerCollection As ApFramework9.dCollection
            '////
            apLayer = apLayers.Create("DEM", True, ApFramework9.ApLayerType.RasterLayer, ApFramework9.ApLayerCreation.ApLayerCreationFromExisting, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            apLayers.Add(apLayer, apLayer.TagName)

            ' Streams must be an existing polyline layer. The field specifications created next
            ' are attached to this layer.
            apLayer = apLayers.Create("Stream", True, ApFramework9.ApLayerType.apVector, ApFramework9.ApLayerCreation.ApLayerCreationFromExisting, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields

            ' FromElev and ToElev are required fields. They hold each line's node elevations,
            ' which set the burned profile.
            apField = apFields.Create("FromElev", ApFramework9.ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, CShort(2), Nothing, CShort(1))
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("ToElev", ApFramework9.ApFieldMustExist.apFMERequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, CShort(2), Nothing, CShort(1))
            apFields.Add(apField, apField.TagName)


            ' The output raster is described but not required to exist. Its TargetLocation,
            ' TargetDatasets and Name later set where the grid is saved and what it is called.
            apLayer = apLayers.Create("StrSlpDEM", False, ApFramework9.ApLayerType.RasterLayer, ApFramework9.ApLayerCreation.ApLayerCreationGridChange, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            apLayers.Add(apLayer, apLayer.TagName)

            ' A new point layer is created to hold one point per burned cell.
            apLayer = apLayers.Create("EditPoints", False, ApFramework9.ApLayerType.apVector, ApFramework9.ApLayerCreation.ApLayerCreationCreateNewLayer, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "")
            apLayers.Add(apLayer, apLayer.TagName)
            apFields = apLayer.Fields
            ' ElevOld and ElevNew are doubles that need not exist beforehand. ElevOld gets the DEM
            ' value under the point and ElevNew gets the burned elevation.
            apField = apFields.Create("ElevOld", ApFramework9.ApFieldMustExist.apNo, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 0, CShort(2), Nothing, CShort(1))
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("ElevNew", ApFramework9.ApFieldMustExist.apNo, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 0, CShort(2), Nothing, CShort(1))
            apFields.Add(apField, apField.TagName)

            ' The collection passes settings to the layer resolver, each keyed by a resource
            ' string: title, help file and topic, a verify flag of 1, map name and configuration
            ' node.
            apLayerCollection = New ApFramework9.dCollection
            apLayerCollection.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.TITLE))
            apLayerCollection.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPFILENAME))
            apLayerCollection.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPTOPIC))
            apLayerCollection.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.VERIFY))
            apLayerCollection.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.MAPNAME))
            apLayerCollection.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.CONFIGNODENAME))
            ' The result reuses the collection. Element 0 holds the resolved layers and element 1
            ' holds an error when the resolution failed.
            apLayerCollection = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, apLayerCollection)
            If apLayerCollection Is Nothing Then
                Dim msg As String = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(msg)
            Else
                Dim oError As ApFramework9.ApError
                apLayers = apLayerCollection.GetValue(0)
                If apLayers Is Nothing Then
                    oError = apLayerCollection.GetValue(1)
                    If Not oError Is Nothing Then
                        Dim msg As String = "Problem with input themes.  Operation cancelled!"
                        ' An error numbered W_NOTCREATEDSUCESS ends the run quietly. Any other
                        ' error becomes the exception message, prefixed by the error text.
                        If oError.Number <> ApFramework9.ApConstants.W_NOTCREATEDSUCESS Then
                            msg = oError.toString & " " & msg
                            Throw New System.ApplicationException(msg)
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    ' An empty layer set would make every GetApLayerByTagName lookup in
                    ' AgreeWithSlopeWk fail, so it is rejected here.
                    If apLayers.Count = 0 Then
                        Dim msg As String = "Problem with input layers,Operation cancelled!"
                        Throw New System.ApplicationException(msg)

                    End If

                    Dim result As String = AgreeWithSlopeWk(apLayers, m_caption)
                    ' An empty result string shows nothing.
                    If Not result = "" Then
                        If silent = 0 Then
                            MsgBox(result, MsgBoxStyle.Information, m_caption)
                        End If
                    End If
                End If

            End If


        Catch ex As Exception
            ' Every failure above ends here as an information box captioned with this method's
            ' name.
            MsgBox(ex.Message, MsgBoxStyle.Information, "AgreeWithSlopeWp")
        End Try

    End Sub

    ''' <summary>
    ''' Reports its outcome as returned text rather than by throwing. The text is a success message,
    ''' a null-field message or the text of the caught exception.
    ''' </summary>
    Public Function AgreeWithSlopeWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String

        Dim sMsg As String
        Dim pCurve As ICurve
        Dim pDataset As IDataset
        Dim pStreamLayer As ApFramework9.ApLayer
        Dim pStreamFeatureClass As IFeatureClass
        Dim pStreamFeaturelayer As IFeatureLayer
        Dim pElevPointLayer As ApFramework9.ApLayer
        Dim pElevPointFeatureClass As IFeatureClass
        Dim pElevPointFeaturelayer As IFeatureLayer
        Dim pFeatureCursor As IFeatureCursor
        Dim pStepProgressor As IStepProgressor
        Dim counter As Long
        Dim lNoOfFcalc As Long
        Dim lI, lJ As Long
        Dim GdbH As New ESRI.APWR.ApHydro.GDBHelper
        ' Lets the Finally block close only an edit session that this run opened.
        Dim startedEdit As Boolean = False
        Try
            Dim pDemLayer As ApFramework9.ApLayer
            Dim pRasterLayer As IRasterLayer
            Dim pGeoDataset As IGeoDataset
            Dim streamElevRaster As IRasterDataset
            Dim pStatusBar As IStatusBar
            Dim pTrackCancel As ITrackCancel
            Dim pGeoConstant As IGeoDataset
            Dim dFromStatistics, dPointStatistics As Double
            Dim value, stepSize As String
            Dim fromElevFieldIndex As Long
            Dim inPutString As String
            Dim path As String
            Dim pWorkspace As IWorkspace

            Dim pDesiredExtent As IEnvelope
            Dim ExtentXMin, ExtentYMin, ExtentXMax, ExtentYMax As Double
            Dim gCurStream As Double
            Dim inFromElev, inToElev As Object
            Dim pIdentify As IIdentify
            Dim pSubCurve As ICurve
            Dim pRasterIdObj As IRasterIdentifyObj


            '> get DEM layer

            pDemLayer = apLayers.GetApLayerByTagName("DEM")
            pRasterLayer = pDemLayer.pLayer
            ' The DEM is used as a geo dataset for extent, cell size, statistics and map algebra.
            pGeoDataset = pRasterLayer.Raster


            '> get stream slope layer

            Dim pStrSlpDEMLayer As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("StrSlpDEM")

            '> get streams
            '> get stream field (From/To Elev)
            pStreamLayer = apLayers.GetApLayerByTagName("Stream")
            pStreamFeaturelayer = CType(pStreamLayer.pLayer, IFeatureLayer)
            pStreamFeatureClass = pStreamFeaturelayer.FeatureClass
            ' Field indexes are refreshed against the actual feature class before they are read,
            ' because the stored indexes may not match it.
            pStreamLayer.Fields.UpdateFieldsIndex(pStreamFeatureClass)
            fromElevFieldIndex = pStreamLayer.Fields.GetApFieldByTagName("FromElev").index
            Dim ToElevFieldIndex As Long = pStreamLayer.Fields.GetApFieldByTagName("ToElev").index

            '> get the editing points layers
            '> get elev.old and elev.new fields
            pElevPointLayer = apLayers.GetApLayerByTagName("EditPoints")
            pElevPointFeaturelayer = CType(pElevPointLayer.pLayer, IFeatureLayer)
            pElevPointFeatureClass = pElevPointFeaturelayer.FeatureClass
            ' The point layer's field indexes are refreshed the same way before ElevOld and
            ' ElevNew are written.
            pElevPointLayer.Fields.UpdateFieldsIndex(pElevPointFeatureClass)
            Dim elevOldFieldIndex As Long = pElevPointLayer.Fields.GetApFieldByTagName("ElevOld").index
            Dim elevNewFieldIndex As Long = pElevPointLayer.Fields.GetApFieldByTagName("ElevNew").index

            '> input parameters (curve sub-segment length, sub-segment start elevation)
            pTrackCancel = New CancelTracker
            m_mousecursor.SetCursor(2)
            pStatusBar = m_app.StatusBar
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Burn stream slopes.."
            ' Cell tests and cell indices are all measured from the upper-left corner (XMin, YMax)
            ' of the DEM extent.
            pDesiredExtent = pGeoDataset.Extent
            pDesiredExtent.QueryCoords(ExtentXMin, ExtentYMin, ExtentXMax, ExtentYMax)
            ' The X cell size is the single cell size used for the cell tests, the cell indices
            ' and the step length.
            gCurStream = CType(pGeoDataset, ESRI.ArcGIS.DataSourcesRaster.IRasterProps).MeanCellSize.X
            ' Identify on the raster layer returns the DEM value under a point through its MapTip.
            ' That value is stored in ElevOld only when it is numeric.
            pIdentify = pRasterLayer
            stepSize = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "BurnStreamSlope", "StepSize", "")
            ' The configured step is a fraction of a cell, 0.75 by default. With 30-unit cells the
            ' step becomes 0.75 × 30 = 22.5 map units.
            stepSize = IIf(stepSize = "", 0.75, stepSize)
            stepSize = IIf(IsNumeric(stepSize), stepSize, 0.75)
            stepSize = stepSize * gCurStream

            ' StartElevation comes from the AssignStreamSlope parameters, with a default of 10000.
            ' It is used only later, as the offset that sinks burned cells.
            value = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "AssignStreamSlope", "StartElevation", "")
            value = IIf(value = "", 10000, value)
            value = IIf(IsNumeric(value), value, 10000)

            pDataset = pElevPointFeatureClass
            pWorkspace = pDataset.Workspace
            ' The point class is registered as versioned, and an edit session and operation are
            ' opened, so that every feature created below is written through the editor.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)
            ApConfig.Editor.StartEditing(pWorkspace)
            startedEdit = True
            ApConfig.Editor.StartOperation()
            m_mousecursor.SetCursor(2)

            ' Keys are rounded coordinate strings. They stop a second point at the same place,
            ' such as a node shared by two streams.
            Dim pointhash As New Hashtable
            ' Maps a cell key "i_j" to the lowest burned elevation assigned to that cell so far.
            Dim pointidhash As New Hashtable
            ' Maps a cell key to the ObjectID of the point created for that cell, so a later lower
            ' value can update it.
            Dim pointfidhash As New Hashtable

            pFeatureCursor = pStreamFeaturelayer.FeatureClass.Search(Nothing, False)
            Dim pFeature As IFeature = pFeatureCursor.NextFeature
            While Not pFeature Is Nothing
                counter = counter + 1
                ' The geometry is copied, so the sub-curve calls below work on a copy.
                pCurve = pFeature.ShapeCopy
                Dim dFromToLength As Double = pCurve.Length
                Dim pcurrentPoint As IPoint
                '//GET FROMNODE ELEV VALUE
                pcurrentPoint = pCurve.FromPoint
                inFromElev = pFeature.Value(fromElevFieldIndex)
                Dim pLastPoint As IPoint = pCurve.ToPoint
                '//GET TOPNODE ELEV VALUE
                inToElev = pFeature.Value(ToElevFieldIndex)
                ' A null node elevation stops the whole run with a message. Exit Try skips
                ' everything else, and the Finally block discards unsaved edits.
                If IsDBNull(inFromElev) Then
                    sMsg = "Null value found for From Elevation field. Run Assign Stream Slope first and try again! "
                    AgreeWithSlopeWk = sMsg
                    Exit Try
                End If
                If IsDBNull(inToElev) Then
                    sMsg = "Null value found for To Elevation field. Run Assign Stream Slope first and try again! "
                    AgreeWithSlopeWk = sMsg
                    Exit Try
                End If
                ' X and Y are rounded to two decimals and joined. For example, X 1234.5 and Y
                ' 678.912 give "1234.50678.91".
                Dim ptid As String = Format(pcurrentPoint.X, "0.00") & Format(pcurrentPoint.Y, "0.00")
                If Not pointhash.ContainsKey(ptid) Then
                    Dim feat As IFeature = pElevPointFeatureClass.CreateFeature
                    Dim pEditPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
                    pEditPoint.PutCoords(pcurrentPoint.X, pcurrentPoint.Y)
                    feat.Shape = pEditPoint
                    Dim propertyset As IArray = pIdentify.Identify(pcurrentPoint)
                    If Not propertyset Is Nothing Then
                        pRasterIdObj = propertyset.Element(0)
                        Dim streamvalue As String = pRasterIdObj.MapTip
                        If IsNumeric(streamvalue) Then
                            feat.Value(elevOldFieldIndex) = CDbl(streamvalue)
                        End If
                    End If
                    ' The point at the start node gets the line's FromElev as its new elevation.
                    feat.Value(elevNewFieldIndex) = inFromElev
                    feat.Store()
                    pointhash.Add(ptid, ptid)
                End If

                ' Elevation changes linearly along the line. From 100 to 90 over a length of 1000,
                ' the slope is -0.01 per unit.
                Dim csegSlope As Object = (inToElev - inFromElev) / dFromToLength
                ' The first sample lies half a step in from the start, for example 11.25 for a
                ' step of 22.5.
                Dim length As Double = stepSize / 2
                pCurve.GetSubcurve(0, length, False, pSubCurve)
                Dim ave As Double = 0
                Dim divider As Double = 0
                While length < dFromToLength
                    Dim bsame As Boolean
                    ave = 0
                    divider = 0
                    ' Samples in the same cell as the line's start or end point are skipped, so
                    ' those cells get no point from this sampling.
                    bsame = m_apConfigHydro.CheckSameCell(ExtentXMin, ExtentYMax, pcurrentPoint, pSubCurve.ToPoint, gCurStream)
                    If Not bsame Then bsame = m_apConfigHydro.CheckSameCell(ExtentXMin, ExtentYMax, pLastPoint, pSubCurve.ToPoint, gCurStream)
                    If Not bsame Then
                        Dim templength As Double = length
                        Dim flag As Boolean = True
                        Dim tempCurve2 As ICurve
                        ' Probes forward one step at a time while the probe stays in the sample's
                        ' cell. length moves with each probe, so the next outer pass starts in the
                        ' next cell.
                        While flag
                            templength = templength + stepSize
                            pCurve.GetSubcurve(0, templength, False, tempCurve2)
                            If m_apConfigHydro.CheckSameCell(ExtentXMin, ExtentYMax, CType(tempCurve2.ToPoint, IPoint), CType(pSubCurve.ToPoint, IPoint), gCurStream) Then
                                flag = True
                                length = length + stepSize
                            Else
                                flag = False
                            End If
                            ' The term added is the elevation at the previous probe position,
                            ' which lay in the cell. For example, with start 100, slope -0.01,
                            ' sample 11.25 and step 22.5: the probe at 33.75 is in the cell and
                            ' adds 99.8875; the probe at 56.25 is not and adds 99.6625; the
                            ' average is 99.775.
                            ave = ave + ((csegSlope * (templength - stepSize)) + inFromElev)
                            divider = divider + 1
                        End While
                        Dim etmp As Double = ave / divider
                        ' Fills lI and lJ with the row and column of the cell holding the sample.
                        ' These are joined into the cell key.
                        sMsg = m_apConfigHydro.ReturnIJofPixelBlock(ExtentXMin, ExtentYMax, pSubCurve.ToPoint, gCurStream, lI, lJ)
                        Dim etmpId As String = lI & "_" & lJ
                        ' When several streams cross one cell, the cell keeps the lowest average.
                        ' A lower new value also overwrites ElevNew on the point already stored
                        ' for the cell.
                        If pointidhash.ContainsKey(etmpId) Then
                            Dim oldstream_e As Double = pointidhash.Item(etmpId)
                            pointidhash.Remove(etmpId)
                            If oldstream_e < etmp Then
                                etmp = oldstream_e
                            ElseIf pointfidhash.ContainsKey(etmpId) Then
                                Dim oldFeat As IFeature = pElevPointFeatureClass.GetFeature(CInt(pointfidhash.Item(etmpId)))
                                oldFeat.Value(elevNewFieldIndex) = etmp
                                oldFeat.Store()
                            End If
                        End If
                        ' Done after the removal above, so the key is never added twice.
                        pointidhash.Add(etmpId, etmp)

                        Dim pNewPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
                        pNewPoint.PutCoords(CType(pSubCurve.ToPoint, IPoint).X, CType(pSubCurve.ToPoint, IPoint).Y)
                        ptid = Format(pNewPoint.X, "0.00") & Format(pNewPoint.Y, "0.00")
                        ' No new edit point is made at rounded coordinates, or in a cell, that
                        ' already has one.
                        If Not pointhash.ContainsKey(ptid) AndAlso Not pointfidhash.ContainsKey(etmpId) Then
                            Dim feat As IFeature = pElevPointFeatureClass.CreateFeature
                            feat.Shape = pNewPoint
                            ' The DEM value is read at the sample itself, not at the cell centre.
                            Dim propertyset As IArray = pIdentify.Identify(CType(pSubCurve.ToPoint, IPoint))
                            If Not propertyset Is Nothing Then
                                pRasterIdObj = propertyset.Element(0)
                                Dim streamvalue As String = pRasterIdObj.MapTip
                                If IsNumeric(streamvalue) Then
                                    feat.Value(elevOldFieldIndex) = CDbl(streamvalue)
                                End If
                            End If
                            feat.Value(elevNewFieldIndex) = etmp
                            feat.Store()
                            pointhash.Add(ptid, ptid)
                            ' Records which point holds this cell's elevation, so later updates
                            ' and duplicate checks can find it.
                            pointfidhash.Add(etmpId, feat.OID)
                        End If

                        ave = 0
                        divider = 0
                    End If
                    ' After the inner walk, this step moves the sample into the cell after the one
                    ' just handled. For example, 33.75 becomes 56.25.
                    length = length + stepSize
                    pCurve.GetSubcurve(0, length, False, pSubCurve)
                End While

                lNoOfFcalc = lNoOfFcalc + 1
                ' Every 5000 streams the edits are saved and a new session is opened. Batches
                ' saved this way stay saved even if a later stream fails.
                If lNoOfFcalc = 5000 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(pWorkspace)
                    ApConfig.Editor.StartOperation()
                    lNoOfFcalc = 0
                End If
                pFeature = pFeatureCursor.NextFeature
            End While

            ' Saves the last batch. This closes the session, so the Finally block finds nothing
            ' open.
            If ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If

            Dim pRasterHelper As New RasterHelper

            Dim streamVectorFeatureClass As IFeatureClass = pElevPointFeatureClass
            ' The analysis environment for the conversion and map algebra comes from the DEM.
            Dim pSpatialEnvironment As IRasterAnalysisEnvironment = ESRI.APWR.ApHydro.RasterHelper.SetNewDefaultEnvironment(pGeoDataset, inPutString)
            '/// Create coarse DEM feature class
            Dim streamDEMCoarseFeatureClassDescriptor As IFeatureClassDescriptor = New FeatureClassDescriptor
            ' The descriptor makes ElevNew the value burned into the grid.
            streamDEMCoarseFeatureClassDescriptor.Create(streamVectorFeatureClass, Nothing, "ElevNew")
            '/// Convert to raster
            m_app.StatusBar.Message(0) = "Creating grids from polygons"
            Dim streamRasterConverter As IRasterConvertHelper = New RasterConvertHelper
            Dim customStreamElevConstantRaster As IRaster

            ' Cells that hold a point get its ElevNew value, and all other cells are NoData.
            customStreamElevConstantRaster = streamRasterConverter.ToRaster1(streamDEMCoarseFeatureClassDescriptor, "GRID", pSpatialEnvironment)

            Dim streamElevlocalDatasetCoarseConst As IGeoDataset = customStreamElevConstantRaster
            Dim pSlopeConstValueGrid As IGeoDataset
            Dim streamConstantRaster, stringMapMathGeneric As IGeoDataset
            Dim rasterMathOperator As IMathOp
            Dim rasterLogicalOperator As ILogicalOp
            Dim pConditionOperator As IConditionalOp
            Dim rasterMakerOperator As IRasterMakerOp = New RasterMakerOp
            Dim pRasterStatistics As ESRI.ArcGIS.DataSourcesRaster.IRasterStatistics = RasterHelper.GetRasterStatistics(pGeoDataset, inPutString)
            ' The DEM minimum is the base that burned cells are sunk toward.
            dFromStatistics = pRasterStatistics.Minimum
            pGeoConstant = rasterMakerOperator.MakeConstant(CDbl(value), True)
            pSlopeConstValueGrid = rasterMakerOperator.MakeConstant(dFromStatistics, True)
            '/// Math
            rasterMathOperator = New RasterMathOps
            ' StartElevation minus ElevNew. With the default 10000 and ElevNew 95, this gives
            ' 9905.
            streamConstantRaster = rasterMathOperator.Minus(pGeoConstant, customStreamElevConstantRaster)
            ' DEM minimum minus that difference. With a minimum of 50, the cell becomes 50 − 9905
            ' = −9855, far below every DEM cell, while cells keep their relative order along the
            ' profile.
            Dim streamConstantDEMRaster As IGeoDataset = rasterMathOperator.Minus(pSlopeConstValueGrid, streamConstantRaster)
            '/// Conditional
            rasterLogicalOperator = New RasterMathOps
            pConditionOperator = New RasterConditionalOp
            Dim stringNotNull As IGeoDataset = rasterLogicalOperator.IsNull(customStreamElevConstantRaster)
            ' Where no point was rasterized the DEM value is kept, and point cells take the sunk
            ' value.
            Dim pAgreeDEMRaster As IGeoDataset = pConditionOperator.Con(stringNotNull, pGeoDataset, streamConstantDEMRaster)
            pRasterStatistics = RasterHelper.GetRasterStatistics(pAgreeDEMRaster, inPutString)
            dPointStatistics = pRasterStatistics.Minimum
            ' A negative minimum lifts the whole grid. For example, −9855.3 gives Int of −9856,
            ' and |−9856 − 10| = 9866, so the new minimum is 10.7.
            If dPointStatistics < 0 Then
                dPointStatistics = Math.Abs(Int(dPointStatistics) - 10)
                stringMapMathGeneric = rasterMathOperator.Plus(pAgreeDEMRaster, rasterMakerOperator.MakeConstant(dPointStatistics, False))
            Else
                stringMapMathGeneric = pAgreeDEMRaster
            End If

            Dim stringMapGeneric As IGeoDataset = rasterLogicalOperator.IsNull(pGeoDataset)
            ' Cells that are NoData in the DEM take the DEM value, so they stay NoData in the
            ' result.
            Dim pOstreamConstantDEMRaster As IGeoDataset = pConditionOperator.Con(stringMapGeneric, pGeoDataset, stringMapMathGeneric)
            ' The output path joins the layer's target location and target datasets.
            path = pStrSlpDEMLayer.TargetLocation & pStrSlpDEMLayer.TargetDatasets
            Dim pStreamElevRaster As IRaster = pOstreamConstantDEMRaster
            ' Saves the computed raster as a permanent grid under the output layer's name.
            streamElevRaster = m_utilsGen.MakePermanentGrid(pStreamElevRaster, path, pStrSlpDEMLayer.Name, Nothing, "", Nothing, Nothing)

            ' The new grid is added to the map as a hidden layer, only when the save returned a
            ' dataset.
            If Not streamElevRaster Is Nothing Then
                Dim pStrElevLayer As IRasterLayer = New RasterLayer
                pStrElevLayer.CreateFromDataset(streamElevRaster)
                pStrElevLayer.Visible = False
                pStrElevLayer.Name = pStrSlpDEMLayer.Name
                m_utilsGen.AddLayer(m_app, CType(pStrElevLayer, ESRI.ArcGIS.Carto.ILayer))
            End If

            ' In debug mode each intermediate raster is added to the map as a layer for
            ' inspection.
            If ApConfig.apProgMgr.iProgDebug > 0 Then
                m_utilsGen.AddRasterLayer(m_app, CType(streamConstantRaster, ESRI.ArcGIS.Geodatabase.IRaster), "dropGeo", True, True)
                m_utilsGen.AddRasterLayer(m_app, CType(streamConstantDEMRaster, ESRI.ArcGIS.Geodatabase.IRaster), "dropGeoFinal", True, True)
                m_utilsGen.AddRasterLayer(m_app, CType(pAgreeDEMRaster, ESRI.ArcGIS.Geodatabase.IRaster), "agreeGeo", True, True)
                m_utilsGen.AddRasterLayer(m_app, CType(stringMapMathGeneric, ESRI.ArcGIS.Geodatabase.IRaster), "geoRaise", True, True)
                m_utilsGen.AddRasterLayer(m_app, CType(pOstreamConstantDEMRaster, ESRI.ArcGIS.Geodatabase.IRaster), "geoRaiseFinal", True, True)
            End If

            sMsg = "Burn stream slope operation successfully completed."
            AgreeWithSlopeWk = sMsg

        Catch ex As Exception
            ' The full exception text is returned, and AgreeWithSlopeWp shows it.
            AgreeWithSlopeWk = ex.ToString
        Finally
            ' On failure or an early exit, unsaved edits of the session this run started are
            ' dropped. Batches already saved every 5000 streams are kept.
            If startedEdit AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()
            m_activeview.Refresh()
            If Not pFeatureCursor Is Nothing Then
                ' Releases the COM cursor at once, so the stream feature class is not held after
                ' the run.
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try


    End Function

End Class
