' Holds the shared configuration state for the ArcMap tools: unit and path constants, the program
' manager, the application and editor handles, and a table that maps each configuration file to
' its node name. initConfig must run first. It loads a configuration file once through the program
' manager, records its node name, opens the log and fills the shared keys. The other members then
' read that shared state. findLayers and allLayersOk resolve and check the layers the tools work
' on, and copyFiles and setApLayerRenders copy layer template files and apply them as renderers.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary


Partial Public Class ApConfig
    Inherits ApConfigG


    Public Const K_ApFramework9PROGID As String = "ApFramework9.ApProgWorkMgr"

    Public Const lyrFilePathWBS As String = "lyrfiles\"
    Public Const xlsFilePathWBS As String = "xlsFiles\"
    Public Const lyrFileExt As String = ".lyr"

    Public Const MetersPerAcreD As Double = 63.6155999489085
    Public Const K_BS As String = "\"
    Public Const K_FS As String = "/"
    Public Const K_NOLOG As String = "NOLOG"

    Public Const C_HandledErr As String = "HANDLEDERR"
    Public Const C_RETURNMSG As String = "RETURNMSG"

    Public Const SDE_SERVER As String = "SERVER"
    Public Const SDE_INSTANCE As String = "INSTANCE"
    Public Const SDE_DATABASE As String = "DATABASE"
    Public Const SDE_USER As String = "USER"
    Public Const SDE_PASSWORD As String = "PASSWORD"
    Public Const SDE_VERSION As String = "VERSION"

    Public Const K_MAX As String = "MAX"
    Public Const K_MIN As String = "MIN"

    Private Const FeetPerMeter As Single = 3.281F

    ''' <summary>
    ''' Returns the factor that turns a value in meters into the requested unit, so multiply meters
    ''' by the result; for example, 2 meters with OtherUnit.Foot gives 2 × 3.281, about 6.562 feet.
    ''' There is no Case Else, so an enum value not listed returns 0.
    ''' </summary>
    Public Function Meter2OtherUnit(ByVal nOtherUnit As OtherUnit) As Double
        Select Case nOtherUnit
            Case OtherUnit.Inch
                Meter2OtherUnit = 39.37199783325195
            Case OtherUnit.Foot
                Meter2OtherUnit = 3.2809998989105225
            Case OtherUnit.Mile
                Meter2OtherUnit = 0.000621401472017169
            Case OtherUnit.Kilometer
                Meter2OtherUnit = 0.001
            Case OtherUnit.Millimeter
                Meter2OtherUnit = 1000
            Case OtherUnit.Centimeter
                Meter2OtherUnit = 100
            Case OtherUnit.Meter
                Meter2OtherUnit = 1
            Case OtherUnit.AcreD
                Meter2OtherUnit = 0.015719414747375305
        End Select
    End Function

    ' IMAGEHLP.DLL's function, which only Windows has, in managed code: creates every folder of
    ' the path up to its last backslash; nonzero when they exist afterwards.
    Public Shared Function MakeSureDirectoryPathExists(ByRef Dirpath As String) As Long
        Return If(ApConfigBasic.makeSureDirExist(Left(Dirpath, InStrRev(Dirpath, ""))), 1, 0)
    End Function

    ' ----------------------------------------------------------------
    '     all classes derived from ApConfig have to define following functions and methods
    ' ----------------------------------------------------------------

    '----- DEBUG ON OR OFF TO SHOW WARNING (on only when debuging)

    Public Shared s As String
    ''' <summary>
    ''' Shared scratch variables: initConfig reuses s for each program parameter it reads. Because
    ''' they are shared, every caller sees the last value written.
    ''' </summary>
    Public Shared i As Integer
    Public Shared j As Integer

    ' The shared K_* keys are declared in ApConfig.ConfigKeys.vb and filled by iniConstants.

    '----- DefaultConfigPath gives complete path for DefaultConfig.xml file location
    Public Shared DefaultConfigPath As String

    Public Const K_S As String = "/"

    Public Const C_DATAPATH As String = "DATAPATH"

    ''' <summary>
    ''' Names and default values for the unique-id table: its last-id and id-name fields, and the id
    ''' type and name used for HYDROID and for the OTHERS group.
    ''' </summary>
    Public Shared TB_UNIQUEID As String = "APUNIQUEID"
    Public Shared FD_LASTID As String = "LASTID"
    Public Shared FD_IDNAME As String = "IDNAME"
    Public Shared FDV_LASTID As Integer = 0
    Public Shared FDV_IDTYPE As Integer = 1
    Public Shared FDV_IDNAME As String = "HYDROID"
    Public Shared FDV_IDTYPE_OTHERs As Integer = 100
    Public Shared FDV_IDNAME_OTHERs As String = "OTHERS"
    Public Shared FDV_LASTID_OTHERs As Integer = 0
    Private Shared m_UserForm As String = "USERFORM"
    Protected Shared lastPath As String = ""
    ''' <summary>
    ''' Maps each configuration file name to the config node name loaded from it. initConfig uses an
    ''' empty entry to mean the file still has to be loaded.
    ''' </summary>
    Protected Shared m_htConfigs As New System.Collections.Hashtable

    Public Shared ReadOnly Property htConfigs As System.Collections.Hashtable
        Get
            Return m_htConfigs
        End Get
    End Property

    '-----------------------dim as shared  [ApConfig] --------------------------
    Protected Shared m_utilsGen As ApFramework9.ApUtilsGen

    '================ end of dim ApConfig's Properties ======================

    '================ following are for iniConfig method, just to automatically initialize Config
    Protected Shared m_xmlLoaded As Boolean
    Protected Shared m_logFileOpened As Boolean

    Protected Shared m_ConfigNodeName As String

    Protected Shared m_HelpFileName As String

    Protected Shared m_editor As IEditor
    Protected Shared m_ApProgMgr As ApFramework9.ApProgWorkMgr
    Protected Shared m_App As IApplication

    ''' <summary>
    ''' With no file name, the getter returns the current node. With a file name, it looks up that
    ''' file's node, falls back to the current node when the entry is empty or missing, and also
    ''' makes the result the current node. A read therefore changes later calls that pass no file
    ''' name.
    ''' </summary>
    Public Shared Property configNodeName(Optional ByVal configurationFileName As String = "") As String
        Get
            Dim sNodeName As String
            If Trim(configurationFileName) = "" Then
                sNodeName = m_ConfigNodeName
            Else
                sNodeName = ApConfigBasic.HashtableGetString(htConfigs, configurationFileName, "")
                If sNodeName = "" Then sNodeName = m_ConfigNodeName
                m_ConfigNodeName = sNodeName
            End If
            Return sNodeName
        End Get
        Set(ByVal Value As String)
            m_ConfigNodeName = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter refreshes ApConfigBasic.ProgDebugLevel from the program manager when one exists.
    ''' It reads the node's ProgDebug parameter, or 0 if that read or its integer conversion fails,
    ''' or else the manager's own level. Without a manager it returns the stored level unchanged.
    ''' </summary>
    Public Shared Property ProgDebug(Optional ByVal NodeName As String = "") As Integer
        Get
            If apProgMgr IsNot Nothing Then
                If NodeName <> "" Then
                    Try
                        ApConfigBasic.ProgDebugLevel = CInt(apProgMgr.GetProgramParam(NodeName, "ProgDebug"))
                    Catch ex As Exception
                        ApConfigBasic.ProgDebugLevel = 0
                    End Try
                Else
                    ApConfigBasic.ProgDebugLevel = apProgMgr.iProgDebug
                End If
            End If
            Return ApConfigBasic.ProgDebugLevel
        End Get
        Set(ByVal Value As Integer)
            ApConfigBasic.ProgDebugLevel = Value
            ' CShort throws OverflowException for levels outside the Short range. This happens
            ' after the shared level has already been set.
            If apProgMgr IsNot Nothing Then apProgMgr.iProgDebug = CShort(ApConfigBasic.ProgDebugLevel)
        End Set
    End Property


#Region "ArcGIS Object Model Properties"

#Region "Application Properties"
    Public Shared Property apProgMgr() As ApFramework9.ApProgWorkMgr
        Get
            Return m_ApProgMgr
        End Get
        Set(ByVal Value As ApFramework9.ApProgWorkMgr)
            m_ApProgMgr = Value
        End Set
    End Property
    Public ReadOnly Property apUtilsGen() As ApFramework9.ApUtilsGen
        Get
            Return m_utilsGen
        End Get
    End Property
    Public Shared Property appPath() As String
        Get
            Return ApConfigBasic.m_AppPath
        End Get
        Set(ByVal Value As String)
            ApConfigBasic.m_AppPath = Value
        End Set
    End Property

#End Region

#Region "Map Document"
    Public Shared ReadOnly Property pApp() As IApplication
        Get
            ' Lazily takes the application from the program manager and caches it. It stays
            ' Nothing until a manager is set or found.
            If (m_App Is Nothing) Then
                If (m_ApProgMgr IsNot Nothing) Then
                    m_App = m_ApProgMgr.pApp
                End If
            End If
            Return m_App
        End Get
    End Property
    Public Shared ReadOnly Property pMap() As IMap
        Get
            ' pMap goes through pDoc, so the same precondition applies: m_App must already be
            ' filled.
            Return pDoc.FocusMap
        End Get
    End Property

    Public Shared ReadOnly Property pDoc() As IMxDocument
        Get
            ' Reads m_App directly instead of going through pApp. The application must already be
            ' cached, by pApp or otherwise, or this throws NullReferenceException.
            Return m_App.Document
        End Get
    End Property

#End Region

#End Region

    Public Shared ReadOnly Property xmlFileRead() As Boolean
        Get
            Return m_xmlLoaded
        End Get
    End Property

    Public Shared ReadOnly Property helpFileName() As String
        Get
            Return m_HelpFileName
        End Get
    End Property

    Public Shared Property Editor() As ESRI.ArcGIS.Editor.IEditor
        Get
            ' Finds the editor extension once by its UID through pApp and caches it. The setter
            ' can replace or clear the cached value, and clearing it forces a new lookup.
            If (m_editor Is Nothing) Then
                Dim pUID As New UID
                pUID.Value = "esriCore.editor"
                m_editor = CType(pApp.FindExtensionByCLSID(pUID), IEditor)
                pUID = Nothing
            End If
            Return m_editor
        End Get

        Set(ByVal value As ESRI.ArcGIS.Editor.IEditor)
            m_editor = value
        End Set
    End Property


    '================== following are methods to check configuration and Reload configurations =====================
    Public Shared Function findLayers(ByRef apLayers As ApFramework9.ApLayers, _
                             ByVal sTitle As String, _
                             ByVal sHelpTopic As String, _
                             ByVal iVerify As Integer, _
                             ByVal sHelpFileName As String, _
                             Optional ByVal iDebug As Integer = 0, _
                             Optional ByVal sMapName As String = "", _
                             Optional ByVal sConfigNodeName As String = "") As ApplicationException
        ' Returns Nothing on success and an ApplicationException on failure; the found layers come
        ' back through the ByRef apLayers. Parameters go to the program manager as a collection
        ' keyed by its resource strings.
        Dim aColl As ApFramework9.dCollection
        aColl = New ApFramework9.dCollection
        Dim bColl As ApFramework9.dCollection
        Try
            If sMapName = "" Then
                ' With no map name given, the focus map's name is used. This requires pApp or the
                ' document to be reachable.
                sMapName = apProgMgr.GetElementName(pMap)
            End If

            aColl.Add(sTitle, apProgMgr.GetResString(ApFramework9.ApKeyConstants.TITLE))
            aColl.Add(sHelpFileName, apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPFILENAME))
            aColl.Add(sHelpTopic, apProgMgr.GetResString(ApFramework9.ApKeyConstants.HELPTOPIC))
            aColl.Add(iVerify, apProgMgr.GetResString(ApFramework9.ApKeyConstants.VERIFY))
            aColl.Add(sMapName, apProgMgr.GetResString(ApFramework9.ApKeyConstants.MAPNAME))
            aColl.Add(sConfigNodeName, apProgMgr.GetResString(ApFramework9.ApKeyConstants.CONFIGNODENAME))

            bColl = apProgMgr.GetApLayersByCollection(apLayers, aColl)
            ' The reply collection carries the layers at index 0 and, when they are Nothing, an
            ' ApError at index 1. Its description becomes the exception message, or an empty
            ' message if no error was returned.
            apLayers = bColl.GetValue(0)
            If apLayers Is Nothing Then
                Dim apErr As ApFramework9.ApError
                apErr = bColl.GetValue(1)
                If apErr IsNot Nothing Then
                    findLayers = New ApplicationException(apErr.Description)
                Else
                    findLayers = New ApplicationException("")
                End If
                Exit Function
            End If

            ' Shows the resolved layers when the manager's debug level is exactly 1 or the caller
            ' passed a nonzero iDebug.
            If (apProgMgr.iProgDebug = 1) Or (iDebug <> 0) Then _
            apProgMgr.ShowMsgBox(apLayers.toString(""), apLayers.Count & " returned.")

        Catch ex As Exception
            ' An ApplicationException is returned as it is; any other exception is wrapped so the
            ' caller always receives an ApplicationException.
            findLayers = If(TryCast(ex, ApplicationException), New ApplicationException(ex.Message, ex))
            If iDebug <> 0 Then ApConfigBasic.ShowMsg(ex.ToString & ", " & ex.Source, MsgBoxStyle.OkOnly, "WBDConfig.findLayers", False, -1)
        End Try
    End Function

    ''' <summary>
    ''' Appends its reasons to the caller's sMsg rather than replacing it. It fails on Nothing, on
    ''' an empty collection, or at the first layer that has neither a layer nor a table, or whose
    ''' layer is not valid. Only that first failure is reported.
    ''' </summary>
    Public Shared Function allLayersOk(ByVal apLayers As ApFramework9.ApLayers, Optional ByRef sMsg As String = "") As Boolean
        allLayersOk = True
        If apLayers Is Nothing Then
            sMsg = sMsg & "apLayers is nothing."
            allLayersOk = False
            Exit Function
        End If
        If apLayers.Count = 0 Then
            sMsg = sMsg & "apLayers.count=0."
            allLayersOk = False
            Exit Function
        End If
        Dim apLayer As ApFramework9.ApLayer
        Dim pLayer As ILayer
        Dim pTable As ITable
        For Each apLayer In apLayers
            pLayer = apLayer.pLayer
            ' An entry with no layer is accepted when it has a table, as a standalone table does.
            If pLayer Is Nothing Then
                pTable = apLayer.pTable
                If pTable Is Nothing Then
                    sMsg = sMsg & " " & apLayer.Name & "'s pLayer/pTable is nothing."
                    allLayersOk = False
                    Exit For
                End If
            Else
                If Not pLayer.Valid Then
                    sMsg = sMsg & " " & apLayer.Name & "'s pLayer is not valid."
                    allLayersOk = False
                    Exit For
                End If
            End If
        Next
    End Function

    ' ----------------------------------------------------------------
    '     following Shared Variables are used by any classes derived from ApConfig
    ' ----------------------------------------------------------------

    Public Shared bIniConst As Boolean = False

    '================== following are method to initializa configuration automatically when the focus get in =====================
    Public Function initConfig(ByVal configFileName As String, _
                               Optional ByVal bCreateLog As Boolean = False, _
                               Optional ByVal LogFileHd As String = "Ap", _
                                Optional ByVal iDebug As Integer = 0, _
                                Optional ByVal LogFilePath As String = "") As Boolean

        Dim bRtn As Boolean
        Dim Ticks As Long
        Ticks = Now.Ticks
        bRtn = True

        Try
            Dim xmlPath As String
            ' An empty result means this file has not been loaded yet. A file already in
            ' m_htConfigs skips the whole block, and the method returns True.
            xmlPath = ApConfigBasic.HashtableGetValue(m_htConfigs, configFileName, "", True)  'bAddKey=True
            If xmlPath = "" Then  'not loaded get yet, because bAddKey=True every time we checke it, we add filename in to m_httConfigs
                m_xmlLoaded = (Not xmlPath = "")
                If Not m_xmlLoaded Then
                    ApConfigBasic.ProgDebugLevel = iDebug
                    bCreateLogFile = bCreateLog
                    Dim tpath As String
                    tpath = ApConfigBasic.m_AppPath
                    If ApConfigBasic.m_AppPath = "" Then tpath = ApConfigBasic.getAppPath()
                    ' Guarantees a trailing backslash on the application path so the file name can
                    ' be appended directly; for example, C:\App becomes C:\App\.
                    ApConfigBasic.m_AppPath = IIf(Right(ApConfigBasic.m_AppPath, 1) = "\", ApConfigBasic.m_AppPath, ApConfigBasic.m_AppPath & "\")
                    tpath = ApConfigBasic.m_AppPath 'all xml files are in m_AppPath
                    Dim aUID As UID
                    aUID = New UID
                    aUID.Value = K_ApFramework9PROGID
                    ' Uses the manager registered as an extension of the cached application when
                    ' there is one. Otherwise it reuses an existing manager or creates a
                    ' standalone one.
                    If m_App IsNot Nothing Then
                        m_ApProgMgr = CType(m_App.FindExtensionByCLSID(aUID), ApFramework9.ApProgWorkMgr)
                    Else
                        If m_ApProgMgr Is Nothing Then m_ApProgMgr = New ApFramework9.ApProgWorkMgr
                    End If
                    m_utilsGen = m_ApProgMgr.pUtils
                    ApConfigBasic.m_AppPath = tpath
                    If Not (m_ApProgMgr Is Nothing) Then
                        configNodeName = m_ApProgMgr.LoadXml(ApConfigBasic.m_AppPath & configFileName) 'Unique PARAM
                        ' If the load yields the manager's default node or nothing, the file is
                        ' loaded again from the path that getAppPath resolves.
                        If configNodeName = m_ApProgMgr.GetResString(ApFramework9.ApKeyConstants.DEFAULTNODE) Or _
                                configNodeName = "" Then  'not found in xml file, load it again from the application path
                            ApConfigBasic.m_AppPath = ""
                            ApConfigBasic.m_AppPath = ApConfigBasic.getAppPath()
                            configNodeName = m_ApProgMgr.LoadXml(ApConfigBasic.m_AppPath & configFileName)
                        End If
                        ' Records the node for this file, so later calls with the same name find a
                        ' non-empty entry and return without reloading.
                        ApConfigBasic.HashtableAddValue(m_htConfigs, configFileName, configNodeName, False)
                        m_HelpFileName = m_ApProgMgr.GetHelpFileName(m_ConfigNodeName)
                        Try
                            s = m_ApProgMgr.GetProgramParam(configNodeName, K_LOGFILE)
                            ' Logging is on unless the LOGFILE parameter is exactly NOLOG. If
                            ' reading the parameters throws, logging is turned on.
                            If s = K_NOLOG Then
                                bCreateLog = False
                            Else
                                bCreateLog = True
                            End If
                            s = Trim(m_ApProgMgr.GetProgramParam(configNodeName, K_WEBDEBUG))
                            ' The WEBDEBUG parameter replaces the debug level only when it is
                            ' numeric, so a blank or text value keeps the level from iDebug.
                            If IsNumeric(s) Then
                                ApConfigBasic.ProgDebugLevel = s
                            End If
                        Catch ex As Exception
                            bCreateLog = True
                        End Try
                        ' Success here means a node name was found for the file.
                        bRtn = (Not m_ConfigNodeName = "")
                    End If
                    ' The log file is opened at most once, however many configuration files are
                    ' loaded.
                    If Not (m_logFileOpened) And bCreateLog Then
                        m_logFileOpened = openLogFile(LogFileHd, LogFilePath)
                    End If

                    If Not bIniConst Then
                        iniConstants()
                        bIniConst = True
                    End If

                    If bCreateLog Then
                        write2Log("In ApConfig.init ConfigNodeName=" & configNodeName, False, -1, True)
                        write2Log("In ApConfig.init DebugLevel=" & ApConfigBasic.ProgDebugLevel, False, -1, True)
                    End If
                    ' Bit 1 of iDebug logs a timing entry measured from the Ticks taken at entry,
                    ' but only if the log is open.
                    If ((iDebug And 1) = (1)) Then
                        If m_logFileOpened Then write2Log("ApConfig.iniConifg", True, Ticks, True)
                    End If
                End If
            End If
        Catch ex As Exception
            bRtn = False
        Finally

        End Try
        Return bRtn
    End Function

    ''' <summary>
    ''' Defaults to copying from the application's lyrFiles folder into a lyrFiles folder beside the
    ''' current map document. It always passes *.* and no overwrite to copyFiles, which may still
    ''' turn overwrite on.
    ''' </summary>
    Public Shared Sub copyLayerFiles(Optional ByVal srcLocation As String = "", _
                                   Optional ByVal targetLocation As String = "", _
                                   Optional ByVal pattern As String = "", _
                                   Optional ByVal bOverwrite As Boolean = False)

        If srcLocation = "" Then
            srcLocation = getAppPath() & "lyrFiles\"
        End If
        If targetLocation = "" Then
            targetLocation = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp) & "lyrFiles\"
        End If

        copyFiles(srcLocation, targetLocation, "*.*", False)

    End Sub

    Public Function getMXDPath() As String
        ' Returns the folder of the open map document, found through the program manager's
        ' utilities.
        getMXDPath = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
    End Function

    Public Shared Sub copyFiles(ByVal srcLocation As String, _
                             ByVal targetLocation As String, _
                             Optional ByVal pattern As String = "*.*", _
                             Optional ByVal bOverwrite As Boolean = False)
        Try
            Dim bCreateLog As Boolean
            ' Creates the target folder when needed. If the flag comes back False, overwrite is
            ' forced on for every file.
            makeSureDirExist(targetLocation, bCreateLog)
            targetLocation = IIf(Right(targetLocation, 1) = "\", targetLocation, targetLocation & "\")
            If Not bCreateLog Then bOverwrite = True 'it means target directory is already existed so copy all will overwrite

            Dim dirInfo As New DirectoryInfo(srcLocation)
            ' A missing source folder copies nothing, and an empty pattern falls back to *.*.
            If dirInfo.Exists Then
                Dim fi As FileInfo
                If pattern = "" Then pattern = "*.*"
                Dim fileInfoArr As FileInfo() = dirInfo.GetFiles(pattern)

                Dim iLength As Integer = fileInfoArr.Length
                If iLength > 0 Then
                    Dim bCp As Boolean
                    For Each fi In fileInfoArr
                        If bOverwrite Then
                            bCp = True
                        Else
                            ' Without overwrite, a file already in the target is skipped. Any file
                            ' that is copied replaces its target.
                            bCp = IIf(fileExist(targetLocation & fi.Name), False, True)
                        End If
                        If bCp Then
                            fi.CopyTo(targetLocation & fi.Name, True)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Errors are only logged. A failure partway through leaves the remaining files
            ' uncopied, and the caller is not told.
            write2Log("Apconfig.copyFiles. " & ex.ToString, False, -1, True)
        End Try

    End Sub

    ''' <summary>
    ''' Applies a .lyr template as the renderer of each layer that has a map layer; entries that
    ''' only have a table are skipped. Templates come from layerFilesPath, or from the application's
    ''' lyrfiles folder when none is given.
    ''' </summary>
    Public Shared Sub setApLayerRenders(ByVal apLayers As ApFramework9.ApLayers, _
                             Optional ByVal layerFilesPath As String = "", _
                             Optional ByVal alternatePath As String = "")
        Try
            Dim layerFileName As String
            Dim defaultPath As String = getAppPath() & lyrFilePathWBS 'path to apLayers template files
            Dim createDir As Boolean
            If layerFilesPath = "" Then
                layerFilesPath = defaultPath
            Else
                ' A given folder that does not exist is replaced by the default folder, which is
                ' created if needed.
                If Not dirExist(layerFilesPath) Then
                    layerFilesPath = getAppPath() & lyrFilePathWBS
                    makeSureDirExist(layerFilesPath, createDir)
                End If
            End If

            Dim apLayer As ApFramework9.ApLayer
            For Each apLayer In apLayers
                If apLayer.pLayer IsNot Nothing Then
                    ' Search order: Alias, then Name, then TagName in the chosen folder, then the
                    ' same three in the default folder. If none exists, the last candidate,
                    ' defaultPath & TagName & .lyr, is still passed on.
                    layerFileName = layerFilesPath & apLayer.Alias & lyrFileExt
                    If Not fileExist(layerFileName) Then
                        layerFileName = layerFilesPath & apLayer.Name & lyrFileExt
                        If Not fileExist(layerFileName) Then
                            layerFileName = layerFilesPath & apLayer.TagName & lyrFileExt
                            If Not fileExist(layerFileName) Then
                                layerFileName = defaultPath & apLayer.Alias & lyrFileExt
                                If Not fileExist(layerFileName) Then
                                    layerFileName = defaultPath & apLayer.Name & lyrFileExt
                                    If Not fileExist(layerFileName) Then
                                        layerFileName = defaultPath & apLayer.TagName & lyrFileExt
                                    End If
                                End If
                            End If
                        End If
                    End If
                    setLayerRenderer(apLayer.pLayer, layerFileName, Nothing, alternatePath)
                End If

            Next
        Catch ex As Exception

        End Try
    End Sub
End Class
