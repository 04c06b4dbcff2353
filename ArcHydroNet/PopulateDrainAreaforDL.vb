' An ArcMap command that fills the DrainArea field of drainage line features. Each line's DrainID
' is matched to the HydroID of a catchment, and that catchment's GridID is matched to an adjoint
' catchment; the two polygon areas are summed. OnCreate captures the application and the help
' topic. OnClick refreshes the map fields, requires a saved document and calls the wrapper, which
' declares the required layers and fields and resolves them through the framework. The wrapper
' then hands them to the worker. The worker edits inside an edit session that it commits every
' 2,500 features, and it relies on m_mousecursor, m_map and m_activeview, which are set by
' OnClick.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices

''' <summary>
''' The three GUID constants give the class its COM identity, so changing them makes registration
''' treat it as a different command.
''' </summary>
<ComClass(PopulateDrainAreaforDL.ClassId, PopulateDrainAreaforDL.InterfaceId, PopulateDrainAreaforDL.EventsId)> _
Public Class PopulateDrainAreaforDL
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "4ea5b290-c639-474c-a1ca-9542e1fdb9d2"
    Public Const InterfaceId As String = "15907512-7712-4538-ab66-aed27dba243f"
    Public Const EventsId As String = "8cd6c13b-089f-4e40-8e1b-9b792a9c39a5"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration and places the class in the MxCommands category, which is how
    ''' ArcMap finds it as a command.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' m_app and m_doc are set in OnCreate. m_map, m_activeview and m_mousecursor are set only in
    ''' OnClick, so the worker must not run before a click.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_apConfigHydro As ApConfigHydro
    ''' <summary>
    ''' Created with the instance and used only to prepare the drainage line dataset before editing
    ''' starts.
    ''' </summary>
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    ''' <summary>
    ''' Help topic handed to the framework's layer dialog, resolved once in OnCreate.
    ''' </summary>
    Private m_helpTopic As String

    ''' <summary>
    ''' COM creation needs a public parameterless constructor; this one does no setup.
    ''' </summary>
    Sub New() ' Required for construction
        Try
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Setup happens only inside ArcMap. Elsewhere m_app stays Nothing, and OnClick then
            ' fails inside its Try and shows the activation message.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)

                m_caption = "Populate DrainArea for Drainage Line"
                m_category = "ArcHydroNet"
                m_message = "Populate DrainArea for Drainage Line"
                m_toolTip = "Populate DrainArea for Drainage Line"
                m_name = "Populate DrainArea for Drainage Line"
                m_helpFile = ApConfig.helpFileName

                m_apConfigHydro = New ApConfigHydro(m_app, False, "ApN")
                ' Reads the HELPTOPIC parameter stored for the BasinLength function under the
                ' default config node, with an empty string as the default.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "BasinLength", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPTOPIC), "")

                ' Falls back to the caption when no help topic is configured.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Re-read on every click because the open document or its focus map can change after
            ' OnCreate.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            ' The map object also implements IActiveView, so this assignment lets the worker
            ' refresh the display at the end.
            m_activeview = m_map

            Dim saveCheck As Boolean
            ' Returns False when the document is unsaved and the user is prompted, which stops the
            ' command before any layer is touched.
            saveCheck = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_caption, False)
            If Not saveCheck Then Exit Sub

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Passing 0 lets the wrapper show the worker's final message.
            PopulateDrainAreaForDLWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Declares the input schema, resolves the layers through the framework and runs the worker. A
    ''' nonzero silent value suppresses only the final result message; exceptions are still shown by
    ''' the Catch.
    ''' </summary>
    Private Sub PopulateDrainAreaForDLWp(ByVal silent As Integer)
        Try
            'Populate Drain Area
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim tagLayer As ApFramework9.ApLayer

            'Set up input feature layers
            Dim apLayers As ApFramework9.ApLayers = New ApFramework9.ApLayers
            ' DrainageLine must be an editable polyline layer with integer HydroID and
            ' DrainID. DrainArea is declared with ApFMEmustBeAdded rather than apFMERequired.
            tagLayer = apLayers.Create("DrainageLine", True, ApFramework9.ApLayerType.apVector, ApFramework9.ApLayerCreation.apLayerMustBeEditable, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.hasNo, ApFramework9.ApHas.hasNo, "", True)
            ' Layers are keyed by tag name, and the worker looks them up by the same three tags,
            ' so the names must stay in step.
            apLayers.Add(tagLayer, tagLayer.TagName)
            Dim apFlds As ApFramework9.ApFields = tagLayer.Fields
            Dim apFld As ApFramework9.ApField
            apFld = apFlds.Create("HydroID", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("DrainID", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFlds.Add(apFld, apFld.TagName)
            'add drain area
            apFld = apFlds.Create("DrainArea", ApFramework9.ApFieldMustExist.ApFMEmustBeAdded, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 0, 0, Nothing, 1)
            apFlds.Add(apFld, apFld.TagName)

            ' Catchment only has to exist. Its HydroID is matched against DrainID, and its GridID
            ' links it to the adjoint catchment.
            tagLayer = apLayers.Create("Catchment", True, ApFramework9.ApLayerType.apVector, ApFramework9.ApLayerCreation.ApLayerCreationFromExisting, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.hasNo, ApFramework9.ApHas.hasNo, "", True)
            apLayers.Add(tagLayer, tagLayer.TagName)
            apFlds = tagLayer.Fields
            apFld = apFlds.Create("HydroID", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("GridID", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFlds.Add(apFld, apFld.TagName)

            ' AdjointCatchment needs only GridID, which is matched against the catchment's GridID.
            tagLayer = apLayers.Create("AdjointCatchment", True, ApFramework9.ApLayerType.apVector, ApFramework9.ApLayerCreation.ApLayerCreationFromExisting, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.hasNo, ApFramework9.ApHas.hasNo, "", True)
            apLayers.Add(tagLayer, tagLayer.TagName)
            apFlds = tagLayer.Fields

            apFld = apFlds.Create("GridID", ApFramework9.ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            apFlds.Add(apFld, apFld.TagName)

            ' Options for the framework's layer resolution, keyed by resource strings: title, help
            ' file path, help topic, verify flag, map name and config node.
            Dim aColl As New ApFramework9.dCollection
            aColl.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.TITLE))
            aColl.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPFILENAME))
            aColl.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPTOPIC))
            aColl.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.VERIFY))
            aColl.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.MAPNAME))
            aColl.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.CONFIGNODENAME))

            ' Returns a collection holding the resolved ApLayers at index 0 and an ApError at
            ' index 1 when resolution did not succeed.
            Dim apDcl As ApFramework9.dCollection = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, aColl)
            If apDcl Is Nothing Then
                Dim msgErr2 As String
                msgErr2 = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(msgErr2)
            End If

            apLayers = apDcl.GetValue(0)
            If apLayers Is Nothing Then
                Dim apErr2 As ApFramework9.ApError
                Dim msgErr2 As String

                apErr2 = apDcl.GetValue(1)

                If (Not apErr2 Is Nothing) Then
                    'tests if err is apError or is a notImplemeneted or is a cancel
                    msgErr2 = "Problem with input themes.  Operation cancelled!"

                    ' W_NOTCREATEDSUCESS is treated as a quiet stop: the method exits without a
                    ' message. Any other error is raised with the framework's text in front of the
                    ' generic message.
                    If apErr2.Number <> ApFramework9.ApConstants.W_NOTCREATEDSUCESS Then
                        msgErr2 = apErr2.toString & " " & msgErr2
                        Throw New System.ApplicationException(msgErr2)
                    End If

                    Exit Sub
                End If
            Else
                Dim returnedObjects As Long
                Dim returnMsg As String
                If apLayers.Count = 0 Then
                    Dim msgErr As String
                    msgErr = "Problem with input layers,Operation cancelled!"
                    Throw New System.ApplicationException(msgErr)
                End If

                ' The worker reports its outcome through returnMsg. An empty message means the
                ' user cancelled, so nothing is shown.
                returnedObjects = PopulateDrainAreaforDLWk(apLayers, m_caption, returnMsg)

                If returnMsg <> "" AndAlso silent = 0 Then
                    MsgBox(returnMsg, MsgBoxStyle.Information, m_caption)
                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "PopulateDrainAreaforDLWp")
        End Try
    End Sub

    ''' <summary>
    ''' For each drainage line, looks up the catchment whose HydroID equals DrainID and adds its
    ''' area to the area of the first adjoint catchment with the same GridID. For example, a
    ''' catchment of 1200.5 and an adjoint of 3400 give DrainArea 4600.5. A null DrainID or a
    ''' missing catchment aborts the run with a message. success decides whether the Finally block
    ''' keeps the open edits.
    ''' </summary>
    Public Function PopulateDrainAreaforDLWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim success As Boolean = False
        Dim startedEdit As Boolean = False
        Dim catchmentFeatureCursor As IFeatureCursor
        Dim pProgressBar As IStepProgressor
        Dim workFeatureSet As IFeatureCursor
        Dim selectionSet As ISelectionSet
        Dim noSelection As Boolean

        Try
            Dim numberRecords As Long = 0
            Dim numberCatchmentPolygon As Long = 0

            '1.Feature Layer: Drainage Line
            Dim pFeatClass As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("DrainageLine")
            ' Despite its name, catchmentFeatureClass here holds the drainage line class, and that
            ' is the class being edited.
            Dim pFeatureLayer As IFeatureLayer = pFeatClass.pLayer
            Dim catchmentFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
            'Populate Drain Area
            pFeatClass.Fields.UpdateFieldsIndex(catchmentFeatureClass)
            Dim DrainIDIndex As Long = pFeatClass.Fields.GetApFieldByTagName("DrainID").index
            Dim DrainAreaIndex As Long = pFeatClass.Fields.GetApFieldByTagName("DrainArea").index

            '---------------------------------------------------------------
            'step 01
            ' verify loop feature layer => catchment
            '---------------------------------------------------------------
            '2.Feature Layer from which the information has to be extracted whose fields are to be updated Catchment 
            Dim pFeatClass2 As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("Catchment")
            Dim pFeatureLayer2 As IFeatureLayer = pFeatClass2.pLayer
            Dim CatchmentFeatureClass2 As IFeatureClass = pFeatureLayer2.FeatureClass
            ' The Name is used to build where clauses, while the index is used to read values.
            Dim HydroIDName2 As String = pFeatClass2.Fields.GetApFieldByTagName("HydroID").Name
            Dim GridIDIndex2 As Long = pFeatClass2.Fields.GetApFieldByTagName("GridID").index

            '3.Feature Layer: Adjoint Catchment
            Dim pFeatClass3 As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("AdjointCatchment")
            Dim pFeatureLayer3 As IFeatureLayer = pFeatClass3.pLayer
            Dim CatchmentFeatureClass3 As IFeatureClass = pFeatureLayer3.FeatureClass
            Dim GridIDName3 As String = pFeatClass3.Fields.GetApFieldByTagName("GridID").Name

            ' Continue is polled once per feature, which lets Esc stop the loop part way through.
            Dim mTrackCancel As ITrackCancel = New CancelTracker

            m_mousecursor.SetCursor(2)
            Dim pStatusBar As IStatusBar = m_app.StatusBar
            pProgressBar = pStatusBar.ProgressBar
            pProgressBar.Show()

            Dim returnedMsg As String
            ' Fills a cursor over the selected features, or over all of them when nothing is
            ' selected, together with the record count, the selection set and the noSelection
            ' flag. A non-empty return means failure.
            returnedMsg = m_apConfigHydro.GetSelectionFeatureLayer(pFeatureLayer, _
                                    workFeatureSet, numberRecords, selectionSet, noSelection)

            If returnedMsg <> "" Then
                msgReturn = "Could not get the selection set for " & pFeatClass.Name & ",Operation cancelled!"
                Exit Function
            End If

            If noSelection Then
                Dim iproceed As Long
                ' Cancel returns an empty message, so the wrapper stays silent. No edit session
                ' has started yet, so the Finally block only hides the progress bar and releases
                ' the cursor.
                iproceed = MsgBox("There are no selected features in the layer " & pFeatClass.Name & "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.OkCancel, m_caption)
                If iproceed = MsgBoxResult.Cancel Then
                    msgReturn = ""
                    Exit Function
                End If
            End If

            ' The progressor range is configured only when there is more than one record.
            If numberRecords > 1 Then
                pProgressBar.MaxRange = numberRecords
                pProgressBar.MinRange = 0
                pProgressBar.Message = "Populate DrainArea..."
                pProgressBar.StepValue = 1
                pProgressBar.Position = 0
            End If

            m_mousecursor.SetCursor(2)

            m_app.StatusBar.Message(0) = "Populating DrainArea..."

            ' StartEditing
            Dim workSpace As IWorkspace
            Dim pDataset As IDataset
            pDataset = catchmentFeatureClass
            workSpace = pDataset.Workspace

            ' Called on the drainage line dataset before its workspace is opened for editing.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)
            ApConfig.Editor.StartEditing(workSpace)
            ' Set immediately after StartEditing so the Finally block only closes a session this
            ' run opened.
            startedEdit = True
            ApConfig.Editor.StartOperation()
            '-----
            Dim drainValue As Object
            Dim HydroIDValue2 As Object

            Dim catchmentFeature As IFeature

            Dim depth As Double

            Dim DrainRecords As Long = 0
            ' workFeatureSet iterates drainage line features, even though the loop variable is
            ' named catchmentFeature.
            catchmentFeature = workFeatureSet.NextFeature

            Dim nStartPoints As Long = 0
            Dim tArea As IArea
            Dim myArea As Double

            Do While Not (catchmentFeature Is Nothing)
                DrainRecords += 1
                nStartPoints += 1
                ' On cancel the loop exits with success still False, so the Finally block stops
                ' editing without saving the current batch.
                If Not mTrackCancel.Continue Then
                    msgReturn = ""
                    Exit Function
                End If
                'Populate DrainArea
                drainValue = catchmentFeature.Value(DrainIDIndex)
                ' A single null DrainID ends the whole run instead of skipping that feature.
                If IsDBNull(drainValue) Then
                    msgReturn = "DrainID is not assigned to the drainage feature!"
                    Exit Function
                End If
                depth = 0
                Dim catchmentQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                ' The value is concatenated unquoted, which suits the integer field; a DrainID of
                ' 57 gives the clause "HydroID = 57" when the field is named HydroID.
                catchmentQueryFilter.WhereClause = HydroIDName2 & " = " & drainValue

                catchmentFeatureCursor = CatchmentFeatureClass2.Search(catchmentQueryFilter, False)

                Dim catchmentFeature2 As IFeature
                ' Only the first matching catchment is used; any further catchments with the same
                ' HydroID are ignored.
                catchmentFeature2 = catchmentFeatureCursor.NextFeature

                If Not catchmentFeature2 Is Nothing Then

                    ' Despite its name, HydroIDValue2 holds the catchment's GridID, which is the
                    ' key into the adjoint layer.
                    HydroIDValue2 = catchmentFeature2.Value(GridIDIndex2)
                    'Populate Drain Area
                    Dim catchmentArea2 As IArea = catchmentFeature2.ShapeCopy
                    depth = catchmentArea2.Area
                Else
                    msgReturn = "There is no catchment with HydroID " & drainValue & "!"
                    Exit Function
                End If
                ' Each search cursor is released before the variable is reused, so COM cursors do
                ' not pile up across thousands of features.
                If Not catchmentFeatureCursor Is Nothing Then
                    Marshal.ReleaseComObject(catchmentFeatureCursor)
                    catchmentFeatureCursor = Nothing
                End If
                myArea = 0.0
                catchmentQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                catchmentQueryFilter.WhereClause = GridIDName3 & " = " & HydroIDValue2
                catchmentFeatureCursor = CatchmentFeatureClass3.Search(catchmentQueryFilter, False)

                Dim catchmentFeature3 As IFeature = catchmentFeatureCursor.NextFeature
                ' With no adjoint match, myArea stays 0 and DrainArea equals the catchment area
                ' alone; for example, 1200.5 + 0 gives 1200.5.
                If Not catchmentFeature3 Is Nothing Then
                    tArea = catchmentFeature3.ShapeCopy
                    myArea = tArea.Area
                End If
                If Not catchmentFeatureCursor Is Nothing Then
                    Marshal.ReleaseComObject(catchmentFeatureCursor)
                    catchmentFeatureCursor = Nothing
                End If
                Dim myTotalArea As Double
                myTotalArea = depth + myArea
                ' Store writes the value inside the open edit operation; it is kept only when that
                ' session is later stopped with save set to True.
                catchmentFeature.Value(DrainAreaIndex) = myTotalArea
                catchmentFeature.Store()

                numberCatchmentPolygon += 1
                ' After every 2,500 stored features the session is saved and restarted. DoEvents
                ' and the GC calls let released COM objects finalize, so a failure at feature
                ' 6,000 keeps the first 5,000 edits.
                If numberCatchmentPolygon = 2500 Then
                    'save edits
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    Application.DoEvents()
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()

                    ApConfig.Editor.StartEditing(workSpace)
                    ApConfig.Editor.StartOperation()
                    numberCatchmentPolygon = 0
                End If
                ' Advances one step per drainage line and shows the running count.
                pProgressBar.Step()
                pProgressBar.Message = "Populating DrainArea " & CStr(nStartPoints) & ".." & " Hit Esc to Cancel"

                'Grab the next feature
                catchmentFeature = workFeatureSet.NextFeature

            Loop

            '-----
            success = True

            ' On normal completion the remaining batch is saved here, so the Finally block finds
            ' no open session and skips its own stop.
            If ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
            End If
            '-----
            If Not noSelection Then
                ' Reapplies the selection set captured before editing, but only when the user had
                ' a selection.
                m_apConfigHydro.ReAssignSelectionSet(m_map, pFeatureLayer, selectionSet)
            End If
            msgReturn = "Populate DrainArea for Drainage Line successfully completed."
        Catch err As Exception
            success = False
            ' The full exception text, not only its message, goes back to the wrapper for display.
            msgReturn = err.ToString
        Finally
            ' This is reached after an early Exit Function or an exception while the session
            ' this run started is still open. In that case success is False, so only the edits
            ' since the last 2,500 batch are discarded.
            If startedEdit AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(success)
            End If
            If Not pProgressBar Is Nothing Then pProgressBar.Hide()
            ' Refreshes the map on every exit path so the updated attributes are visible.
            m_activeview.Refresh()
            If Not workFeatureSet Is Nothing Then
                Marshal.ReleaseComObject(workFeatureSet)
                workFeatureSet = Nothing
            End If
            ' Covers exits taken between a search and its release, for example a missing
            ' catchment, where a cursor is still held.
            If Not catchmentFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(catchmentFeatureCursor)
                catchmentFeatureCursor = Nothing
            End If
        End Try
    End Function
End Class
