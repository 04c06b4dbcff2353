' A map tool for placing bridge-type hydraulic element points (HEPs) by clicking on the map and
' then tying them to one row of a sub-element table. A left click converts the screen position to
' a snapped map point and reads the DEM elevation there. It shows an attribute form, stores the
' point in the HYDRAULIC_ELEMENT_POINT class and adds its OID to a pending list. Finishing a
' bridge, from the right-click menu or right away for a single-point type, creates the sub-element
' row, gives it a HydroID and writes that HydroID into the SUBELEMENTID of matching points;
' cancelling or leaving the tool deletes the pending points instead. OnClick must run before any
' click, because it caches the map and the active view; the layer set is built on the first left
' click. State passes between the methods through m_deleteStringHEPPoint, m_bridgeComplete and
' m_hepFeature, and through the shared forms and flags held on ApConfigLANVANEX.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System
Imports System.IO
Imports System.Xml
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.APWR.ApHydro
Imports ApFramework9
Imports MSXML2
Imports Microsoft.Win32
Imports System.Windows.Forms.Form

<ComClass(CreateHEPBridge.ClassId, CreateHEPBridge.InterfaceId, CreateHEPBridge.EventsId)> _
Public Class CreateHEPBridge
    Inherits BaseTool
    ''' <summary>
    ''' These three identifiers are the COM registration identity given in the ComClass attribute;
    ''' changing any of them makes the host see a different COM class.
    ''' </summary>
    Public Const ClassId As String = "088a92a0-7026-4c39-a7eb-31fc05e1d524"
    Public Const InterfaceId As String = "6f330079-6e92-4c2d-aeab-046d46afbf48"
    Public Const EventsId As String = "f765382c-1ff3-484e-8730-92abc02fcf69"
    ' Application references
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_mousecursor As IMouseCursor
    Private m_ApConfigLANVANEX As ApConfigLANVANEX
    ''' <summary>
    ''' Used only to open the sub-element table by name in CreateSubElementWk.
    ''' </summary>
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Map point of the most recent left click; CreateHEPBridgeWk snaps it in place before using it
    ''' as the new feature's shape and as the DEM sampling location.
    ''' </summary>
    Private m_point As IPoint
    ''' <summary>
    ''' Stays Nothing until the first left click, when CreateHEPBridgeWp builds it; every later
    ''' method reads the HEP point, DEM and junction layers from here.
    ''' </summary>
    Private m_apLayers As ApLayers
    ''' <summary>
    ''' Defaults to the caption in OnClick and is passed to the layer dialog as its help topic.
    ''' </summary>
    Private m_helpTopic As String
    Private m_subElemEditAttributesForm As frmEditAttributes
    ''' <summary>
    ''' Created by late binding on the first point stored; CreateSubElementWk gives the sub-element
    ''' row a HydroID only when this exists.
    ''' </summary>
    Private m_uidMgr As ApUniqueIDMgr.IApUIDGen
    ''' <summary>
    ''' Holds "(" followed by the comma-separated OIDs of the points stored since the last finish or
    ''' cancel, with no closing parenthesis. Every delete path appends ")" and uses it in an IN
    ''' clause, then resets it to "". For example, after OIDs 12 and 15 it is "(12,15", and deleting
    ''' uses "&lt;OID field&gt; IN (12,15)". An empty string means no bridge points are pending.
    ''' </summary>
    Private m_deleteStringHEPPoint As String
    Private m_snapEnv As ISnapEnvironment
    ''' <summary>
    ''' True when no bridge is in progress. OnClick, finish and cancel set it to True; storing a
    ''' point sets it to False. Its value is passed to the point form as m_upstream, so only the
    ''' first point of a bridge sees True.
    ''' </summary>
    Private m_bridgeComplete As Boolean
    ''' <summary>
    ''' The last HEP point stored; the sub-element form receives it as m_usFeature.
    ''' </summary>
    Private m_hepFeature As IFeature

    ' Class construction
    Public Sub New()
        Try
            ' Base tool inherited properties
            m_caption = "Create HEP Bridge Type"
            m_category = "LANVANEX"
            m_message = "Create HEP Bridge Type"
            m_toolTip = "Create HEP Bridge Type"
            m_name = "CreateHEPBridgeType"
            ' The icon comes from an embedded resource; if the stream is missing, the exception
            ' ends here in the message box and the tool is still constructed, without a bitmap.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("LANVANEX.bridge.bmp"))
            m_cursor = System.Windows.Forms.Cursors.Cross

        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the tool to the ArcMap command
    ''' category through the ADF helper; Unreg reverses this on unregistration.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As [String])

        'Register
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
   Public Shared Sub Unreg(ByVal regKey As [String])

        'Unregister
        MxCommands.Unregister(regKey)

    End Sub

    ''' <summary>
    ''' The HEP types this tool creates: the bridge types. The other types belong to the tool of
    ''' OtherHEPToolProgID, which OnClick makes the current tool instead.
    ''' </summary>
    Protected Overridable Function IsToolHEPType(ByVal hepType As String) As Boolean
        ' String.StartsWith(String) is case-sensitive, so only names that begin exactly with
        ' "BRIDGE" in upper case count as this tool's types, while the StrComp checks elsewhere
        ' ignore case.
        Return hepType.StartsWith("BRIDGE")
    End Function

    ''' <summary>
    ''' Overridable, so a subclass can hand the other types to a different tool; OnClick uses the
    ''' value as the UID of the command it activates.
    ''' </summary>
    Protected Overridable ReadOnly Property OtherHEPToolProgID() As String
        Get
            Return "LANVANEX.CreateHEP"
        End Get
    End Property

    ''' <summary>
    ''' HEP types whose sub-element is one point, finished on its own left click (BRIDGE PIER);
    ''' the points of the other types are finished or cancelled from the right-click menu.
    ''' </summary>
    Protected Overridable Function IsSinglePointHEPType(ByVal hepType As String) As Boolean
        ' CompareMethod.Text makes the match case-insensitive, so "Bridge Pier" also counts as the
        ' single-point type.
        Return StrComp(hepType, "BRIDGE PIER", CompareMethod.Text) = 0
    End Function

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap hook sets m_app and the document; with any other hook both stay
            ' Nothing.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = m_app.Document
                ' The HEP list form is held in a shared field, so one instance serves this tool
                ' and the other HEP tool; it is created only if no tool has created it yet.
                m_ApConfigLANVANEX = New ApConfigLANVANEX(m_app, False, "ApN")
                ' The HEP list holds the HEP type that the tooltip, message and clicks follow.
                If ApConfigLANVANEX.FRM_HELPLIST Is Nothing Then ApConfigLANVANEX.FRM_HELPLIST = New frmHEPList
            End If
        Catch ex As Exception
            MsgBox("ApTool creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
    Public Overrides ReadOnly Property Tooltip() As String
        Get
            ' The text follows the current selection in the HEP list, so it changes as the user
            ' picks a type. Any other selection, including types that belong to the other tool,
            ' gets the pier text.
            If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BRIDGE DECK", CompareMethod.Text) = 0 Then
                Return "For BRIDGE DECK, right click to finish adding points for BRIDGE DECK SubElement"
            ElseIf StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BRIDGE OPENING", CompareMethod.Text) = 0 Then
                Return "For BRIDGE OPENING, right click to finish adding points for BRIDGE OPENING SubElement"
            Else
                Return "Click on a point to create BRIDGE PIER"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Message() As String
        Get
            ' Uses the same selection logic as Tooltip, so the status bar message and the tooltip
            ' always agree.
            If StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BRIDGE DECK", CompareMethod.Text) = 0 Then
                Return "For BRIDGE DECK, right click to finish adding points for BRIDGE DECK SubElement"
            ElseIf StrComp(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text, "BRIDGE OPENING", CompareMethod.Text) = 0 Then
                Return "For BRIDGE OPENING, right click to finish adding points for BRIDGE OPENING SubElement"
            Else
                Return "Click on a point to create BRIDGE PIER"
            End If
        End Get
    End Property

    Public Overrides Sub OnClick()
        Dim bcb As ICommandBar
        Try
            ' The HEP type is chosen in the HEP list when the tool is activated.
            ApConfigLANVANEX.FRM_HELPLIST.ChooseType()
            ' For a non-bridge type this tool hands over and exits before m_map and m_activeview
            ' are set, so this instance keeps no view; Deactivate's Finally relies on that being
            ' Nothing.
            If Not IsToolHEPType(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text) Then
                Dim bcbs As ICommandBars = m_app.Document.CommandBars
                ' Only index 0 is filled: the command item created for the other tool's ProgID on
                ' a temporary shortcut bar named "HEP".
                Dim bcbItems(1) As ICommandItem
                Dim uid As UIDClass
                bcb = bcbs.Create("HEP", esriCmdBarType.esriCmdBarTypeShortcutMenu)

                uid = New UIDClass
                uid.Value = OtherHEPToolProgID
                bcbItems(0) = bcb.Add(uid)
                ApConfigLANVANEX.FRM_HELPLIST.HandedOver = True
                ' Setting CurrentTool to the added command item activates the other tool, and the
                ' host then deactivates this one.
                m_app.CurrentTool = bcbItems(0)
                Exit Sub
            End If

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
            ' The focus map also implements IActiveView, which the Wk methods refresh in their
            ' Finally blocks.
            m_activeview = m_map
            ' Each activation starts with no bridge in progress, so the first point placed is
            ' treated as the start of a new bridge.
            m_bridgeComplete = True

            '---set the help context id for the active window---
            m_helpFile = ApConfig.helpFileName
            ' IIf evaluates both arguments, and the result keeps a topic that was already set or
            ' falls back to the caption.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

        Catch ex As Exception
            ApConfigG.ShowMsg(m_caption & " activation failure:" & vbCrLf & Me.GetType.ToString & vbCrLf & ex.ToString)
        Finally

        End Try
    End Sub

    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Dim msgReturn As String
        Try
            ' For the single-point type the function returns with its result left False, so the
            ' host handles the right click itself and no Finish/Cancel menu appears.
            If IsSinglePointHEPType(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text) Then

                GoTo N0_Menu
            End If
            ' CreateSubElementWk runs after Popup returns. It acts only on the shared
            ' BOOL_BRIDGE_CANCEL or BOOL_BRIDGE_FINISH flags, so when neither is set it changes
            ' nothing.
            ShowContextMenu()
            OnContextMenu = True
            Dim res As Long = CreateSubElementWk(m_apLayers, m_caption, msgReturn)
            ' Results equal to W_NOTCREATEDSUCESS or S_ok pass silently; any other result shows
            ' msgReturn, which holds the full exception text when the call failed.
            If res <> ApConstants.W_NOTCREATEDSUCESS And res <> ApConstants.S_ok Then
                MsgBox(msgReturn, MsgBoxStyle.Information, m_caption)
            End If
' Label reached by the GoTo for the single-point type; the empty Catch below also swallows any
' failure of the menu or of the finish step.
N0_Menu:
        Catch exp As Exception
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Builds a shortcut bar with Finish at position 0 and Cancel at position 1, reusing one UID
    ''' object by changing its Value and SubType between the Add calls. Failures are swallowed, so
    ''' the user then simply sees no menu.
    ''' </summary>
    Private Sub ShowContextMenu()
        Try
            Dim cBar As ICommandBar = m_app.Document.CommandBars.Create("MyShortCut", esriCmdBarType.esriCmdBarTypeShortcutMenu)
            Dim uid As UID = New UID()
            uid.Value = "LANVANEX.BridgeFinish"
            uid.SubType = 1
            cBar.Add(uid, 0)
            uid.Value = "LANVANEX.BridgeCancel"
            uid.SubType = 2
            cBar.Add(uid, 1)
            cBar.Popup(0, 0)
        Catch ex As Exception
        Finally
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The tool is always enabled; the layer requirements are checked only when the user
            ' left-clicks.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returning False keeps this tool active. Deactivation is allowed without asking when the type
    ''' is single-point or nothing is pending. Otherwise the user confirms, and all pending points
    ''' are deleted in one edit session before the state is reset.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Dim res As String
        Try
            If IsSinglePointHEPType(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text) Then
                Return MyBase.Deactivate

            End If
            If m_deleteStringHEPPoint = "" Then
                Return MyBase.Deactivate
            End If

            res = "You did not finish adding HEPs. Edits since the last RightClick->Finish will be deleted." & vbCrLf & _
                  "Do you want to continue?"
            If MsgBox(res, MsgBoxStyle.YesNo, ApConfigLANVANEX.FRM_HELPLIST.Text) = MsgBoxResult.Yes Then
                'delete all hep point which have been created
                Dim thelayer As ApLayer
                thelayer = m_apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
                Dim pFeatureLayer As IFeatureLayer = thelayer.pLayer
                Dim fc As IFeatureClass = pFeatureLayer.FeatureClass
                thelayer.Fields.UpdateFieldsIndex(fc)
                Dim gpUtilities As IGPUtilities2 = New GPUtilities
                If m_deleteStringHEPPoint <> "" Then
                    gpUtilities.SetupEditSession(fc)
                    ' Closes the pending list for the IN clause, so "(12,15" becomes "(12,15)".
                    m_deleteStringHEPPoint = m_deleteStringHEPPoint + ")"
                    Dim pQueryFilter As IQueryFilter = New QueryFilter
                    pQueryFilter.WhereClause = fc.OIDFieldName + " IN " + m_deleteStringHEPPoint
                    Dim pTable As ITable
                    pTable = fc
                    ' A single DeleteSearchedRows call removes every pending point of the
                    ' unfinished bridge at once.
                    Call pTable.DeleteSearchedRows(pQueryFilter)
                    ' Normal paths pass False to CleanupEditSession, while the Catch blocks of the
                    ' Wk methods pass True.
                    gpUtilities.CleanupEditSession(False)
                    m_deleteStringHEPPoint = ""
                    m_bridgeComplete = True
                    Exit Function
                End If
                Return True
            Else
                ' Answering No leaves the points and the pending list as they are, and the tool
                ' stays active.
                Return False
            End If
        Catch

        Finally
            ' Left for the other HEP tool, this tool was never activated and has no view.
            If Not m_activeview Is Nothing Then m_activeview.Refresh()
        End Try
    End Function
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim res As Boolean = False
            Dim errMsg, msgReturn As String
            ' Only the left button (1) places points; the other buttons do nothing here.
            If Button = 1 Then 'when left-clicking the tool
                res = ApConfig.allLayersOk(m_apLayers, errMsg)
                If Not res Then
                    ' When the layer check fails, CreateHEPBridgeWp rebuilds the layer set, and
                    ' the set is checked once more. If the rebuild leaves m_apLayers as Nothing,
                    ' the click is dropped without another message, because CreateHEPBridgeWp has
                    ' already reported its own errors.
                    CreateHEPBridgeWp(1)
                    If m_apLayers Is Nothing Then
                        res = False
                        Exit Sub
                    Else
                        ' continue
                    End If
                    res = ApConfig.allLayersOk(m_apLayers, errMsg)
                End If
                If Not res Then
                    MsgBox(errMsg)
                    Exit Sub
                End If
                Dim pMxApp As ESRI.ArcGIS.ArcMapUI.IMxApplication = m_app
                Dim pScreenDisplay As IScreenDisplay

                pScreenDisplay = pMxApp.Display.FocusScreen
                Dim pDispTrans As IDisplayTransformation
                pDispTrans = pScreenDisplay.DisplayTransformation

                ' Converts the pixel position to map coordinates through the focus screen's
                ' transformation; snapping happens later in CreateHEPBridgeWk.
                m_point = pDispTrans.ToMapPoint(X, Y)

                Dim res1 As Long = CreateHEPBridgeWk(m_apLayers, m_caption, msgReturn)
                If res1 <> ApConstants.W_NOTCREATEDSUCESS And res1 <> ApConstants.S_ok Then
                    MsgBox(msgReturn, MsgBoxStyle.Information, m_caption)
                End If
                ' A single-point type finishes on its own click: the finish flag is set and the
                ' sub-element is created right after the point.
                If IsSinglePointHEPType(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text) Then
                    ' CreateHEPBridgeWk sets this shared reference before its dialog and treats it
                    ' as Nothing afterwards when the point was dropped; the pier is finished only
                    ' when the reference is still set.
                    If Not ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES Is Nothing Then
                        ApConfigLANVANEX.BOOL_BRIDGE_FINISH = True
                        res1 = CreateSubElementWk(m_apLayers, m_caption, msgReturn)
                        If res1 <> ApConstants.W_NOTCREATEDSUCESS And res1 <> ApConstants.S_ok Then
                            MsgBox(msgReturn, MsgBoxStyle.Information, m_caption)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' An exception whose message equals the W_NOTCREATEDSUCESS value is silent; every
            ' other exception is shown.
            If StrComp(ex.Message, ApConstants.W_NOTCREATEDSUCESS, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Describes the three layers the tool needs and lets the framework resolve them against the
    ''' map. GetApLayersByCollection returns a collection whose item 0 is the resolved layer set and
    ''' whose item 1 is an error. The result goes into m_apLayers: it is Nothing after a silent stop
    ''' or an error, and an empty set throws. The Long result is never assigned, and OnMouseDown
    ''' reads m_apLayers instead.
    ''' </summary>
    Private Function CreateHEPBridgeWp(ByVal silent As Integer) As Long

        'Initialize: open all the input layers
        Try

            ' Without the framework's program manager no layers can be resolved, so m_apLayers is
            ' left unchanged.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Function
            Else

                'Get important Feature Layers and all their Fields
                m_apLayers = New ApLayers

                Dim palayer As ApLayer
                Dim pField As ApField
                Dim pFields As ApFields

                'Get DEM layers
                palayer = m_apLayers.Create("RawDEM", True, , , , , , False, , , , , , , , True)
                m_apLayers.Add(palayer, palayer.TagName)

                'Add point layer for HEP

                palayer = m_apLayers.Create("HYDRAULIC_ELEMENT_POINT", True, ApLayerType.apVector, _
                                            ApLayerCreation.ApLayerCreationCreateNewLayer, _
                                            Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, _
                                              "", "", "", "", , , , True)
                pFields = palayer.Fields
                pField = pFields.Create("HYDROCODE", ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString, , , 0, 0, , 1)
                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("SUBELEMENT_TYPE", ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeInteger, , , 0, 0, , 1)
                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("POINT_TYPE_DESC", ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeString, , , 0, 0, , 1)
                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("SUBELEMENT_INDEX_CNT", ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeInteger, , , 0, 0, , 1)
                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("ELEMENTZ", ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeDouble, , , 8, 0, , 1)
                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("SUBELEMENTID", ApFieldMustExist.apFMERequired, esriFieldType.esriFieldTypeInteger, , , 0, 0, , 1)
                pFields.Add(pField, pField.TagName)
                m_apLayers.Add(palayer, palayer.TagName)

                ' The junction layer whose selection CreateHEPBridgeWk checks when the configured
                ' HEP type requires a HydroJunction.
                palayer = m_apLayers.Create("HydroJunction", True, ApLayerType.apVector, _
                                           ApLayerCreation.ApLayerCreationFromExisting, _
                                           Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, _
                                                 "", "", "", "", , , , True)
                pFields = palayer.Fields
                pField = pFields.Create("HYDROID", ApFieldMustExist.ApFMEmustBeAdded, esriFieldType.esriFieldTypeInteger, , , 0, 0, , 1)
                pFields.Add(pField, pField.TagName)
                pField = pFields.Create("HYDROCODE", ApFieldMustExist.ApFMEmustBeAdded, esriFieldType.esriFieldTypeString, , , 0, 0, , 1)
                pFields.Add(pField, pField.TagName)
                m_apLayers.Add(palayer, palayer.TagName)

                Dim theInputLayers As dCollection
                theInputLayers = New dCollection
                ' Each entry stores a value under a key taken from the framework's resource
                ' strings; the resolver reads the dialog title, help file, topic, verify flag, map
                ' name and config node by these keys.
                theInputLayers.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.TITLE))
                theInputLayers.Add(ApConfigG.getAppPath() & ApConfig.helpFileName, _
                    ApConfig.apProgMgr.GetResString(ApKeyConstants.HELPFILENAME))
                theInputLayers.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApKeyConstants.HELPTOPIC))
                theInputLayers.Add(0, ApConfig.apProgMgr.GetResString(ApKeyConstants.VERIFY))
                theInputLayers.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.MAPNAME))
                theInputLayers.Add(ApConfig.configNodeName("ArcHydroTools.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.CONFIGNODENAME))
                ' The collection is replaced by the resolver's result, which carries the layer set
                ' and the error described above.
                theInputLayers = ApConfig.apProgMgr.GetApLayersByCollection(m_apLayers, theInputLayers)

                If theInputLayers Is Nothing Then
                    Dim errMsg As String
                    errMsg = "Problem with input themes.  Operation cancelled!"
                    Throw New System.ApplicationException(errMsg)
                Else
                    m_apLayers = theInputLayers.GetValue(0)
                    ' A Nothing layer set with no error stops quietly; an error whose Number
                    ' equals W_NOTCREATEDSUCESS also stops quietly, and any other error is thrown
                    ' with its text put before the standard message.
                    If m_apLayers Is Nothing Then
                        Dim errorRtrn As ApError = theInputLayers.GetValue(1)
                        If errorRtrn Is Nothing Then
                            Exit Function
                        Else
                            m_apLayers = Nothing
                            Dim errMsg As String = "Problem with input themes.  Operation cancelled!"
                            If errorRtrn.Number <> ApConstants.W_NOTCREATEDSUCESS Then
                                errMsg = errorRtrn.toString + " " + errMsg
                                Throw New System.ApplicationException(errMsg)
                            Else
                                'do nothing
                            End If
                        End If
                    Else
                        ' A resolved but empty set is also treated as failure.
                        If m_apLayers.Count = 0 Then
                            Dim errMsg As String = "Problem with input layers,Operation cancelled!"
                            Throw New System.ApplicationException(errMsg)
                        Else
                            ' continue
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Every failure ends in this message box, titled with the method name; m_apLayers is
            ' Nothing after error paths, or empty when the set came back with no layers.
            MsgBox(ex.Message, MsgBoxStyle.Information, "CreateHEPBridgeWp")
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Places one HEP point. It validates the type and the selection the configuration requires,
    ''' samples the elevation, and shows the attribute form. Then it stores the point, appends its
    ''' OID to the pending list and copies the form's values into its fields, converting
    ''' descriptions to subtype and domain codes. Errors return 20003 with the text in msgReturn; a
    ''' cancelled form deletes the whole pending bridge instead.
    ''' </summary>
    Function CreateHEPBridgeWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim hepFeatureCur As IFeatureCursor
        Dim pFeatCur As IFeatureCursor
        Dim pGdbDs As IDataset
        Dim gp As IGPUtilities2 = New GPUtilitiesClass
        m_snapEnv = ApConfig.Editor
        ' SnapPoint moves m_point in place to the editor's snap target. It runs before the Try, so
        ' a failure here reaches OnMouseDown's Catch instead of this method's.
        m_snapEnv.SnapPoint(m_point)
        Try
            Dim pFeatureLayer As IFeatureLayer
            Dim pHepLayer As ApLayer
            Dim pConfigHepLayer, pRawDemLayer As ApLayer
            Dim pHepPointFeatureClass As IFeatureClass
            Dim pHEPPointGeoDataset As IGeoDataset
            Dim pDEMRasterLayer As IRasterLayer
            Dim pWkSpace As IWorkspace
            Dim pHEPPointFields As ApFields
            Dim jnLayer As ApLayer
            Dim pjunctionFLayer As IFeatureLayer
            Dim pjunctionFClass As IFeatureClass
            Dim pfeatureSelection As IFeatureSelection
            Dim pSSet As ISelectionSet
            Dim pselectedFeatCount As Long
            Dim pSelectedFeat, hepFeat As IFeature
            Dim errMsg As String
            ' A non-bridge type returns 20003, with the message telling the user to use the other
            ' tool.
            If Not IsToolHEPType(ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text) Then
                msgReturn = "Click CreateHEP Tool to create HEP of Non-BRIDGE type!"
                Return 20003
            End If
            'Open the raw DEM raster and get the Elevation
            pRawDemLayer = apLayers.GetApLayerByTagName("RawDEM")
            pDEMRasterLayer = pRawDemLayer.pLayer
            pHEPPointGeoDataset = pDEMRasterLayer.Raster
            Dim eleValueStr As String
            Dim elevation As Double

            'open the create HEP Point layer
            pHepLayer = m_apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            pFeatureLayer = pHepLayer.pLayer
            pHepPointFeatureClass = pFeatureLayer.FeatureClass()
            ' Refreshes the layer's field indexes against the actual class before any field is
            ' read or written.
            pHepLayer.Fields.UpdateFieldsIndex(pHepPointFeatureClass)

            'reference these fields from created HEP Field for comparison
            Dim pHydroCodeFld As ApField = pHepLayer.Fields.GetApFieldByTagName("HYDROCODE")
            Dim pSubIndexFld As ApField = pHepLayer.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")
            Dim pFIDFld As ApField = pHepLayer.Fields.GetApFieldByTagName("SUBELEMENTID")

            'open the HydroJunction layer
            jnLayer = apLayers.GetApLayerByTagName("HydroJunction")
            pjunctionFLayer = jnLayer.pLayer
            pjunctionFClass = pjunctionFLayer.FeatureClass
            jnLayer.Fields.UpdateFieldsIndex2(pjunctionFClass)
            pfeatureSelection = pjunctionFLayer
            ' The junction selection count and its first feature are read before any check; the
            ' cursor is released in Finally, and the first feature is Nothing when nothing is
            ' selected.
            pSSet = pfeatureSelection.SelectionSet
            pselectedFeatCount = pSSet.Count
            pSSet.Search(Nothing, False, pFeatCur)
            pSelectedFeat = pFeatCur.NextFeature

            pGdbDs = pHepPointFeatureClass
            pWkSpace = pGdbDs.Workspace

            'To see if any junction point must be selected
            Dim str_sel, layername As String
            str_sel = ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
            ' The XPath is built from the list text, so "BRIDGE DECK" queries
            ' HEPTypes/HEPType[@Name='BRIDGE DECK']; a type with no node returns 20003.
            Dim nodeSel As IXMLDOMNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HEPDataEntry", _
                                  "HEPTypes/HEPType[@Name='" + str_sel + "']")

            If nodeSel Is Nothing Then
                msgReturn = "HEPDataEntry Node not defined for " + str_sel + "!"
                Return 20003
            Else
                ' The Selection attribute names the layer a feature must be selected from; "None",
                ' in any case, allows the point to go anywhere.
                layername = nodeSel.attributes.getNamedItem("Selection").text
                'if Selection=None, permit any place as the point location of HEP feature
                'else a feature of that layer must be selected
                If StrComp(layername, "None", CompareMethod.Text) <> 0 Then
                    ' This checks the map-wide selection count, so for a layer name other than
                    ' HydroJunction any selection on any layer passes and hepFeat stays Nothing.
                    If m_map.SelectionCount = 0 Then
                        msgReturn = "Please select a feature from " + layername + " and try again!"
                        Return 20003
                    End If
                    ' For HydroJunction, exactly one junction must be selected, and it becomes the
                    ' form's selected feature; for example, two selected junctions return the
                    ' "only one" message.
                    If StrComp(layername, "HydroJunction", CompareMethod.Text) = 0 Then
                        If pselectedFeatCount = 0 Then
                            msgReturn = "Please select a HydroJunction feature and try again!"
                            Return 20003
                        ElseIf pselectedFeatCount > 1 Then
                            msgReturn = "Please select only one feature from " + layername + " and try again!"
                            Return 20003
                        Else
                            hepFeat = pSelectedFeat
                        End If
                    End If
                End If
            End If

            ' The fields shown in the form come from the config's ApLayers node, not from the
            ' layer set passed in; the parameter is only overwritten locally.
            Dim subElemNode As IXMLDOMNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HEPDataEntry", "ApLayers[@TagName='ApLayers']")

            If Not subElemNode Is Nothing Then
                apLayers = ApConfig.apProgMgr.GetApLayers(subElemNode, "TagName")
                pConfigHepLayer = apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
                pHEPPointFields = pConfigHepLayer.Fields()
            Else

            End If
            ' The DEM cell value arrives as a string; a non-numeric result leaves elevation at 0.
            eleValueStr = RasterHelper.GetCellValue(m_point, pDEMRasterLayer, errMsg)
            If IsNumeric(eleValueStr) Then
                elevation = eleValueStr
            Else

            End If
            Dim editAttributesForm As frmEditAttributes = New frmEditAttributes
            ' True only for the first point of a bridge, since a successful store below sets
            ' m_bridgeComplete to False.
            editAttributesForm.m_upstream = m_bridgeComplete
            editAttributesForm.m_apFields = pHEPPointFields
            editAttributesForm.Text = "Hydraulic Element Point - " & ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
            editAttributesForm.m_map = m_map
            editAttributesForm.m_hepApLayer = pHepLayer
            editAttributesForm.m_elevation = elevation
            editAttributesForm.m_selectedFeature = hepFeat
            editAttributesForm.m_objectClass = pHepPointFeatureClass
            ' The form is published in the shared field before the modal dialog, and the field
            ' being Nothing afterwards is read as a cancel.
            ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES = editAttributesForm
            ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES.ShowDialog()
            ' A cancelled form deletes every point pending for this bridge, though none was stored
            ' in this call. The method then exits with the Long default of 0.
            If ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES Is Nothing Then
                If m_deleteStringHEPPoint <> "" Then
                    gp.SetupEditSession(pHepPointFeatureClass)
                    m_deleteStringHEPPoint = m_deleteStringHEPPoint + ")"
                    Dim pQueryFilter As IQueryFilter = New QueryFilter
                    pQueryFilter.WhereClause = pHepPointFeatureClass.OIDFieldName + " IN " + m_deleteStringHEPPoint
                    Dim pTable As ITable
                    pTable = pHepPointFeatureClass
                    Call pTable.DeleteSearchedRows(pQueryFilter)
                    m_deleteStringHEPPoint = ""
                    gp.CleanupEditSession(False)
                End If
                Exit Function
            End If
            m_mousecursor.SetCursor(2)
            ' Creates the HydroID generator by ProgID only once; CreateSubElementWk uses it to
            ' number the sub-element row.
            If m_uidMgr Is Nothing Then
                m_uidMgr = CreateObject("ApUniqueIDMgr.ApUIDGen")
            End If
            ' Ensures the unique-ID tables exist in the HEP point workspace before any HydroID is
            ' requested.
            ApConfig.apProgMgr.CreateUniqueIdTables(pGdbDs.Workspace, ApConfig.apProgMgr.GetAppConst(ApProgConstants.ApPCUnqIdTblPath), _
                ApConfig.apProgMgr.GetAppConst(ApProgConstants.ApPCUnqIdWkGdbPath), _
                "LAYERKEY", "HYDROID", _
                "LAYERNAME", "", "IDNAME")
            gp.SetupEditSession(pHepPointFeatureClass)
            Dim hepFeature As IFeature 'hep temp point
            hepFeature = pHepPointFeatureClass.CreateFeature
            hepFeature.Shape = m_point
            ' The first Store gives the feature its OID, which is added to the pending list right
            ' away, so cancel can remove the point even if the attribute transfer fails later. For
            ' example, OID 12 starts "(12" and a later OID 15 makes it "(12,15".
            hepFeature.Store()
            If m_deleteStringHEPPoint = "" Then
                m_deleteStringHEPPoint = "(" & hepFeature.OID
            Else
                m_deleteStringHEPPoint = m_deleteStringHEPPoint & "," & hepFeature.OID
            End If
            Dim pSubtypes As ISubtypes = pHepPointFeatureClass
            Dim subtypeField As String = pSubtypes.SubtypeFieldName

            Dim rowInd As Long
            Dim st As Long
            ' rowInd advances for every ApField, even ones skipped because they are missing or not
            ' editable, so grid row n must belong to the nth field. For fields [A, B] where A is
            ' absent from the class, B still reads row 1.
            For Each pHEPField As ApField In pHEPPointFields
                Dim hepFieldIndex As Long = pHepPointFeatureClass.FindField(pHEPField.Name)
                If hepFieldIndex <> -1 AndAlso pHepPointFeatureClass.Fields.Field(hepFieldIndex).Editable Then
                    'transfer the values from edit attributes table to the HEP point feature
                    Dim sRow As DataGridViewRow = ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES.dgrdFeatures.Rows(rowInd)
                    Dim sValue As Object = sRow.Cells(1).Value
                    ' A DBNull value or the text "Null" leaves the field as it is.
                    If Not IsDBNull(sValue) AndAlso sValue <> "Null" Then
                        If StrComp(pHEPField.Name, subtypeField, CompareMethod.Text) = 0 Then

                            ' The subtype description is turned into its code, and -1 falls back
                            ' to the class's default subtype. st keeps that code for later fields'
                            ' domain lookups, so it applies only to fields that come after the
                            ' subtype field; before that, st is 0.
                            st = GDBHelper.ReturnSubTypeCode(pSubtypes, CStr(sValue), errMsg)

                            If st = -1 Then
                                sValue = pSubtypes.DefaultSubtypeCode
                            Else
                                sValue = st
                            End If

                        Else
                            Dim dom As ICodedValueDomain
                            'get coded
                            dom = pHepPointFeatureClass.Fields.Field(hepFieldIndex).Domain
                            If dom Is Nothing Then
                                dom = pSubtypes.Domain(CInt(st), pHEPField.Name)
                            End If
                            If Not dom Is Nothing Then
                                sValue = GDBHelper.ReturnCodedValueDomainCode(dom, sValue, errMsg)
                            End If

                        End If

                        hepFeature.Value(hepFieldIndex) = sValue

                    End If
                End If
                rowInd = rowInd + 1
            Next
            ' The second Store saves the attribute values copied from the form.
            hepFeature.Store()

            gp.CleanupEditSession(False)
            m_hepFeature = hepFeature
            ' The bridge is now in progress, so the next point's form gets m_upstream False.
            m_bridgeComplete = False
        Catch ex As Exception
            ' The failure text goes to msgReturn, and the result is 20003. A point stored before
            ' the failure stays in the pending list, so a later cancel deletes it.
            gp.CleanupEditSession(True)
            msgReturn = ex.ToString
            Return 20003
        Finally
            m_activeview.Refresh()
            If (IsNothing(pFeatCur) = False) Then
                Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
            If (IsNothing(hepFeatureCur) = False) Then
                Marshal.ReleaseComObject(hepFeatureCur)
                hepFeatureCur = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Acts on the shared flags. With the cancel flag set and points pending, it deletes them. With
    ''' the finish flag set, it creates the configured sub-element row with a HydroID, shows its
    ''' form, saves the values and stamps that HydroID onto the matching points. With neither flag
    ''' set, it does nothing. A missing HEPDataEntry node for the type returns 20003 before either
    ''' flag is looked at.
    ''' </summary>
    Function CreateSubElementWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim pFeatCur As IFeatureCursor
        Dim gp As IGPUtilities2 = New GPUtilitiesClass
        Dim hepType = ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
        ' This lookup runs outside the Try, so its exceptions go to the caller's handler instead
        ' of the Catch below.
        Dim nodeHEP As IXMLDOMNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HEPDataEntry", _
                            "HEPTypes/HEPType[@Name='" + hepType + "']")
        If nodeHEP Is Nothing Then
            msgReturn = "HEPDataEntry Node not defined for " + hepType + "!"
            Return 20003
        End If
        Try
            Dim pFeatureLayer As IFeatureLayer
            Dim pHepLayer As ApLayer
            Dim pHepPointFeatureClass As IFeatureClass
            Dim errMsg As String
            pHepLayer = m_apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            pFeatureLayer = pHepLayer.pLayer
            pHepPointFeatureClass = pFeatureLayer.FeatureClass()
            pHepLayer.Fields.UpdateFieldsIndex(pHepPointFeatureClass)
            ' The cancel flag is cleared only in this branch, so it stays set when nothing is
            ' pending.
            If ApConfigLANVANEX.BOOL_BRIDGE_CANCEL AndAlso m_deleteStringHEPPoint <> "" Then
                gp.SetupEditSession(pHepPointFeatureClass)
                m_deleteStringHEPPoint = m_deleteStringHEPPoint + ")"
                Dim pQueryFilter As IQueryFilter = New QueryFilter
                pQueryFilter.WhereClause = pHepPointFeatureClass.OIDFieldName + " IN " + m_deleteStringHEPPoint
                Dim pTable As ITable
                pTable = pHepPointFeatureClass
                Call pTable.DeleteSearchedRows(pQueryFilter)
                gp.CleanupEditSession(False)
                m_deleteStringHEPPoint = ""
                m_bridgeComplete = True
                ApConfigLANVANEX.BOOL_BRIDGE_CANCEL = False
                GoTo EXIT_TAG
            End If

            If ApConfigLANVANEX.BOOL_BRIDGE_FINISH = True Then
                Dim pHydrocodeFld As ApField = pHepLayer.Fields.GetApFieldByTagName("HYDROCODE")
                Dim pSubIndexFld As ApField = pHepLayer.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")
                Dim pFIDFld As ApField = pHepLayer.Fields.GetApFieldByTagName("SUBELEMENTID")
                Dim pGdbDs As IDataset 'GP's feature Dataset
                Dim pWkSpace As IWorkspace

                pGdbDs = pHepPointFeatureClass
                pWkSpace = pGdbDs.Workspace

                Dim subElemNode As IXMLDOMNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "HEPDataEntry", "ApLayers[@TagName='ApLayers']")
                If Not subElemNode Is Nothing Then
                    apLayers = ApConfig.apProgMgr.GetApLayers(subElemNode, "TagName")
                End If
                ' "None" skips the sub-element row, but the reset after the If still ends the
                ' bridge and clears the finish flag.
                Dim subElemTableName As String = nodeHEP.attributes.getNamedItem("SubElementTable").text

                If StrComp(subElemTableName, "None", CompareMethod.Text) <> 0 Then
                    Dim pSubTableLayer As ApLayer
                    ' The table must also be described in the config ApLayers node, or it is
                    ' skipped without a message.
                    pSubTableLayer = apLayers.GetApLayerByTagName(subElemTableName)
                    If Not pSubTableLayer Is Nothing Then
                        Dim pfeatObjTable As ITable

                        Dim newFeature As IRow
                        ' The table is opened by name in the same workspace as the HEP points.
                        pfeatObjTable = m_utilsGen.OpenTable(pWkSpace, subElemTableName, Nothing)
                        If Not pfeatObjTable Is Nothing Then
                            gp.SetupEditSession(pfeatObjTable)

                            newFeature = pfeatObjTable.CreateRow
                            Dim HydroIDOut1() As Double
                            If m_uidMgr Is Nothing Then

                            Else
                                ' Requests one HydroID for the HEP point dataset and writes it to
                                ' the new row's HYDROID field, if the table has one.
                                m_uidMgr.GetUniqueIDs(pGdbDs.Name, pHepPointFeatureClass, 1, _
                                    HydroIDOut1, "HYDROID", "", "")
                                Dim pHydroIDField As Long = pfeatObjTable.FindField("HYDROID")
                                If (pHydroIDField <> -1) Then
                                    newFeature.Value(pHydroIDField) = HydroIDOut1(0)
                                    newFeature.Store()
                                End If
                            End If
                            gp.CleanupEditSession(False)
                            Dim subElemFields As ApFields
                            subElemFields = pSubTableLayer.Fields
                            m_subElemEditAttributesForm = New frmEditAttributes

                            m_subElemEditAttributesForm.m_apFields = subElemFields
                            m_subElemEditAttributesForm.m_map = m_map
                            m_subElemEditAttributesForm.m_hepApLayer = pHepLayer
                            m_subElemEditAttributesForm.Text = ("SubElement Table" & " - " & ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text)
                            m_subElemEditAttributesForm.m_objectClass = pfeatObjTable
                            m_subElemEditAttributesForm.m_usFeature = m_hepFeature
                            Dim subHydroIDFld As ApField = subElemFields.GetApFieldByTagName("HYDROID")
                            Dim subHydroIDIndex As Long = pfeatObjTable.FindField(subHydroIDFld.Name)
                            Dim hydroIdValue As Object
                            If subHydroIDIndex <> -1 Then
                                ' The HydroID is read back from the row and passed to the form;
                                ' the same value is later written into SUBELEMENTID of the
                                ' matching points.
                                hydroIdValue = newFeature.Value(subHydroIDIndex)
                                If Not IsDBNull(hydroIdValue) Then
                                    m_subElemEditAttributesForm.m_hydroID = CLng(hydroIdValue)
                                End If
                            End If
                            ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES = m_subElemEditAttributesForm
                            ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES.ShowDialog()

                            ' A cancelled sub-element form deletes the new row and all pending
                            ' points of the bridge.
                            If ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES Is Nothing Then
                                If Not newFeature Is Nothing Then

                                    gp.SetupEditSession(pfeatObjTable)
                                    newFeature.Delete()

                                    gp.CleanupEditSession(False)
                                End If
                                'remove the HEP point from overall table
                                If m_deleteStringHEPPoint <> "" Then
                                    m_deleteStringHEPPoint = m_deleteStringHEPPoint + ")"
                                    Dim pQueryFilter As IQueryFilter = New QueryFilter
                                    pQueryFilter.WhereClause = pHepPointFeatureClass.OIDFieldName + " IN " + m_deleteStringHEPPoint
                                    Dim pTable As ITable
                                    pTable = pHepPointFeatureClass
                                    gp.SetupEditSession(pHepPointFeatureClass)
                                    Call pTable.DeleteSearchedRows(pQueryFilter)
                                    gp.CleanupEditSession(False)
                                End If
                                m_deleteStringHEPPoint = ""
                                GoTo EXIT_TAG
                            End If

                            gp.SetupEditSession(pfeatObjTable)
                            ' Grid rows map to subElemFields by position, the same rule as in
                            ' CreateHEPBridgeWk; unlike there, no subtype conversion is done.
                            Dim rowInd As Long = 0
                            Dim subEleField As ApField
                            For Each subEleField In subElemFields
                                Dim subEleFieldIndex As Long = pfeatObjTable.FindField(subEleField.Name)
                                If subEleFieldIndex <> -1 AndAlso pfeatObjTable.Fields.Field(subEleFieldIndex).Editable Then
                                    'transfer the values from edit attributes table to the sub-element row
                                    Dim sRow As DataGridViewRow = ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES.dgrdFeatures.Rows(rowInd)
                                    Dim sValue As Object = sRow.Cells(1).Value
                                    If Not IsDBNull(sValue) Then
                                        Dim dom As ICodedValueDomain
                                        'get coded
                                        dom = pfeatObjTable.Fields.Field(subEleFieldIndex).Domain
                                        If Not dom Is Nothing Then
                                            sValue = GDBHelper.ReturnCodedValueDomainCode(dom, sValue, errMsg)
                                        End If
                                        ' Here the "Null" check comes after the domain conversion,
                                        ' so a coded value whose result is "Null" is also skipped.
                                        If sValue <> "Null" Then
                                            newFeature.Value(subEleFieldIndex) = sValue
                                        End If

                                    End If
                                End If
                                rowInd = rowInd + 1
                            Next
                            newFeature.Store()
                            gp.CleanupEditSession(False)
                            ' Once the row is saved, the pending points become permanent and are
                            ' no longer deleted by cancel or Deactivate.
                            m_deleteStringHEPPoint = ""
                            Dim elemIndexCntVal As Object
                            Dim hydroCodeValue As Object

                            ' The HEP layer's HYDROCODE and SUBELEMENT_INDEX_CNT names are looked
                            ' up in the sub-element table, so the table needs fields with the same
                            ' names; otherwise reading the value throws and the Catch returns
                            ' 20003.
                            Dim hydroCodeIndex As Long = pfeatObjTable.FindField(pHydrocodeFld.Name)
                            hydroCodeValue = newFeature.Value(hydroCodeIndex)
                            Dim elemIndex As Long = pfeatObjTable.FindField(pSubIndexFld.Name)
                            elemIndexCntVal = newFeature.Value(elemIndex)

                            'search for the HEP points with the same hydroCode and index count as newFeature and assign its HydroID to them
                            gp.SetupEditSession(pHepPointFeatureClass)
                            If Not IsDBNull(hydroCodeValue) And Not IsDBNull(elemIndexCntVal) Then
                                Dim pQueryFilter As IQueryFilter = New QueryFilter
                                ' Apostrophes in the code are doubled. For example, code "BR-1"
                                ' with index 2 gives "HYDROCODE = 'BR-1' AND SUBELEMENT_INDEX_CNT
                                ' = 2", using the layer's actual field names.
                                pQueryFilter.WhereClause = pHydrocodeFld.Name + " = '" & Replace(hydroCodeValue & "", "'", "''") & "' AND " & _
                                pSubIndexFld.Name & " = " & elemIndexCntVal
                                pFeatCur = pHepPointFeatureClass.Search(pQueryFilter, False)
                                Dim HEPPoint As IFeature
                                HEPPoint = pFeatCur.NextFeature
                                While Not HEPPoint Is Nothing
                                    ' Every point in the class with that code and index pair gets
                                    ' the row's HydroID, not only the points just placed; the
                                    ' index comes from the refresh at the start of the method.
                                    HEPPoint.Value(pFIDFld.index) = hydroIdValue
                                    HEPPoint.Store()
                                    HEPPoint = pFeatCur.NextFeature
                                End While

                            End If
                            gp.CleanupEditSession(False)
                        End If
                    End If
                End If
                ' Finishing resets the bridge state and clears the shared finish flag, so the next
                ' click starts a new bridge.
                m_subElemEditAttributesForm = Nothing
                m_bridgeComplete = True
                m_deleteStringHEPPoint = ""
                ApConfigLANVANEX.BOOL_BRIDGE_FINISH = False


                GoTo EXIT_TAG
            Else
                GoTo EXIT_TAG
            End If
EXIT_TAG:
            Exit Function
        Catch ex As Exception
            ' The search cursor is released here only on failure; the failure text goes to
            ' msgReturn and the result is 20003.
            If (IsNothing(pFeatCur) = False) Then
                Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
            gp.CleanupEditSession(True)
            msgReturn = ex.ToString
            Return 20003
        Finally
            m_activeview.Refresh()


        End Try
    End Function
  End Class
