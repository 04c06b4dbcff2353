' Loads the map layers listed in an application's XML configuration and resolves XML key names and
' paths. loadLayers first matches each configured layer against the open map. Only if some are
' missing does it ask for a HUC data folder. It then loads the missing layers from that folder and
' stores the HUC number back in the configuration. iniConstants must run before code that builds
' XML paths, because it fills the shared K_ key names and DefaultConfigPath. The other shared
' helpers read the configuration root, set attributes, normalise paths and search workspaces for
' datasets.
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.IO
Imports ApConstants
Imports ApFramework9
Imports ApUtilsNet9.ApConfigBasic

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports System.Windows.Forms
#Region "ApConfig name spaces "
Partial Public Class ApConfig
    Inherits ApConfigG

    ' Relative path for layer files

    ' General static variables

    ' Validation constants
    Public Shared K_Title, _
    K_HelpTopic, _
    K_MapName, _
    K_DefaultLocation, _
    K_Verify, _
    K_VectorLocation, _
    K_RasterLocation, _
    K_TimeSeriesLocation, _
    K_SchemaDatabaseLocation, _
    K_DllPath, _
    K_RootNodeName, _
    K_TemplateView, _
    K_ProgParams, _
    K_MapViews, _
    K_LayersNode, _
    K_LayerNode, _
    K_Fields, _
    K_Field, _
    K_ConfigNodeName, _
    K_DefaultNodeName, _
    K_ApFunctions, _
    K_ApFunction, _
    K_HelpFileName, _
    K_TargetLocation, _
    K_TargetDatasets, _
    K_TagName, _
    K_Name, _
    K_Alias, _
    K_Desc, _
    K_LayerType, _
    K_FeatureType, _
    K_ShapeType, _
    K_CanCreate, _
    K_Type, _
    K_FieldWidth, _
    K_Decimals, _
    K_AllowNull, _
    K_Null, _
    K_DomainName, _
    K_SubtypeName, _
    K_HasZ, _
    K_HasM, _
    K_Value, _
    K_UserForm, _
    K_UserFormdParams, _
    K_AdditionalParams, _
    K_Required, _
    K_ForInput As String

    ''' <summary>
    ''' Returns True when every configured layer is already in the map, or when loading finishes;
    ''' sMsg is only set in the second case. Returns False if the folder dialog is cancelled, the
    ''' HUC prompt is left blank, or an exception occurs.
    ''' </summary>
    Public Function loadLayers(ByVal pMap As IMap, ByVal pNode As MSXML2.IXMLDOMNode, _
        ByVal sConfigNodeNameIn As String, ByVal apFunctionName As String, _
        ByVal sLocationNodeName As String, ByRef sMsg As String, _
        Optional ByVal bRefreshMap As Boolean = True) As Boolean
        Dim pApLayers As ApLayers
        Dim bAllFound As Boolean
        Dim pApLayer As ApLayer
        Dim bResult As Boolean
        Dim pFolderDlg As FolderBrowserDialog
        Dim iResult As Integer
        ' Counts only layers added to the map during this call, raster and vector alike; the count
        ' is reported through sMsg.
        Dim nLoaded As Integer = 0
        bResult = False
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer
        Dim pLayer As ILayer
        Dim pMouseCursor As IMouseCursor
        Dim pLocationNode As MSXML2.IXMLDOMNode
        Dim pRasterDataset As IRasterDataset
        Dim pRasterLayer As IRasterLayer
        Dim pRasterWorkspace As IRasterWorkspace
        Dim pVectorWorkspace, pAIWorkspace, pAccessWorkspace As IWorkspace
        Dim sName, sHucNumber, sFolder, sTypeName As String

        ' An empty config node name falls back to configNodeName(""), so the HUC location is saved
        ' under that default node.
        If sConfigNodeNameIn = "" Then sConfigNodeNameIn = configNodeName("")
        Try
            copyLayerFiles("", "", "", False)
            ' When pNode is Nothing, pApLayers stays Nothing and bAllFound keeps its default
            ' False. The folder dialog still appears, but no layers are loaded; only the HUC
            ' location is saved.
            If Not pNode Is Nothing Then
                ' Layers are read keyed by "TagName". This first pass matches by dataset name, and
                ' any pLayer it sets makes the later alias, raster and vector passes skip that
                ' layer.
                pApLayers = apProgMgr.GetApLayers(pNode, "TagName")
                bAllFound = True
                For Each pApLayer In pApLayers
                    pLayer = apProgMgr.pUtils.GetpLayerByDatasetName(pMap, pApLayer.Name, "")
                    If Not pLayer Is Nothing Then
                        pApLayer.pLayer = pLayer
                    Else
                        bAllFound = False
                    End If
                Next
            End If
            ' The dialog and all loading run only when at least one layer is missing. If all were
            ' found, control goes straight to returning True, with no renderers, map refresh or
            ' location save.
            If Not bAllFound Then
                sName = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                ' lastPath is kept between calls. It starts at the map document's path and is
                ' replaced by each confirmed folder, so the next dialog opens where the user last
                ' chose.
                If lastPath = "" Then lastPath = sName
                pFolderDlg = New FolderBrowserDialog
                pFolderDlg.Description = "Select the 8-digit HUC directory"
                pFolderDlg.SelectedPath = lastPath
                pFolderDlg.ShowNewFolderButton = False
                iResult = pFolderDlg.ShowDialog()
                ' Cancelling returns False before any workspace is opened or the map is changed.
                If iResult = DialogResult.Cancel Then
                    pFolderDlg = Nothing
                    Return bResult
                End If
                sFolder = pFolderDlg.SelectedPath
                lastPath = sFolder
                pRasterWorkspace = apProgMgr.pUtils.OpenRasterWorkspace(sFolder)
                pVectorWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(sFolder, m_App.hWnd)
                ' Drops one trailing backslash and keeps the last path segment. For example,
                ' "D:\huc\12345678\" becomes "D:\huc\12345678", InStrRev finds the last "\", and
                ' sName becomes "12345678".
                sName = IIf(Right(sFolder, 1) = "\", Left(sFolder, Len(sFolder) - 1), sFolder)
                i = InStrRev(sName, "\")
                sName = Right(sName, Len(sName) - i)
                sHucNumber = sName
                ' A numeric folder name is used directly as the HUC number. Otherwise the prompt
                ' repeats until a numeric value is typed. An empty reply, which is also what
                ' InputBox gives on Cancel, returns False.
                If Not IsNumeric(sHucNumber) Then
                    Do While True
                        sHucNumber = InputBox("Please enter a base HUC number:", "Draft Lines Definition", sHucNumber)
                        If sHucNumber = "" Then
                            Return bResult
                        End If
                        If Not IsNumeric(sHucNumber) Then
                            ShowMsg("Invalid base HUC number is entered.", MsgBoxStyle.OkOnly, "", False, -1)
                        Else
                            Exit Do
                        End If
                    Loop
                End If
                pMouseCursor = New MouseCursorClass
                pMouseCursor.SetCursor(2)
                ' The Access database is named after the folder, not the typed HUC number. For
                ' folder "D:\huc\12345678" the path is "D:\huc\12345678\12345678.mdb".
                pAccessWorkspace = apProgMgr.pUtils.OpenAccessWorkSpace(GetPathNameWithBackSlash(sFolder) & sName & ".mdb", m_App.hWnd)
                pAIWorkspace = openAIWorkspace(sFolder)
                ' Each layer not found earlier by dataset name is looked up again by alias. A layer
                ' found by neither is loaded from the folder below.
                If Not pApLayers Is Nothing Then
                    For Each pApLayer In pApLayers
                        If pApLayer.pLayer Is Nothing Then pApLayer.pLayer = apProgMgr.pUtils.GetpLayerByName(pMap, pApLayer.Alias, False)
                    Next
                    ' Every layer still unresolved is tried as a raster first, whatever its
                    ' LayerType, so a name that matches a raster dataset in the folder loads as a
                    ' raster.
                    For Each pApLayer In pApLayers
                        If pApLayer.pLayer Is Nothing Then
                            pRasterDataset = apProgMgr.pUtils.OpenRasterDataset(pApLayer.Name, "", pRasterWorkspace)
                            If Not pRasterDataset Is Nothing Then
                                pRasterLayer = New RasterLayerClass
                                pRasterLayer.CreateFromDataset(pRasterDataset)
                                ' Raster layers keep the dataset Name as their display name, while
                                ' feature layers further down are named by Alias or TagName.
                                pRasterLayer.Name = pApLayer.Name
                                pApLayer.pLayer = pRasterLayer
                                pMap.AddLayer(pRasterLayer)
                                nLoaded = nLoaded + 1
                            End If
                        End If
                    Next
                    ' Only apVector layers are loaded here; a missing layer of any other type that
                    ' was not found as a raster stays unresolved without a message. Layers
                    ' resolved by the earlier passes, including rasters just added, get the
                    ' "already exists" message.
                    For Each pApLayer In pApLayers
                        If pApLayer.pLayer Is Nothing Then
                            apProgMgr.SetMsg("Loading " & pApLayer.Name)
                            If pApLayer.LayerType = ApLayerType.apVector Then
                                ' Vector sources are tried in a fixed order: the folder's vector
                                ' workspace, then the Access database, then a coverage opened with
                                ' the shape type's name. The first one that yields a feature class
                                ' wins.
                                pFeatureClass = apProgMgr.pUtils.OpenFeatureClass(pVectorWorkspace, pApLayer.Name)
                                If pFeatureClass Is Nothing Then
                                    pFeatureClass = apProgMgr.pUtils.OpenFeatureClass(pAccessWorkspace, pApLayer.Name)
                                    If pFeatureClass Is Nothing Then
                                        sTypeName = getTypeName(pApLayer.ShapeType)
                                        pFeatureClass = openAICoverage(pApLayer.Name, sFolder, sTypeName, pApLayer.Desc, pAIWorkspace)
                                    End If
                                End If
                                If Not pFeatureClass Is Nothing Then
                                    pFeatureLayer = New FeatureLayerClass
                                    pFeatureLayer.FeatureClass = pFeatureClass
                                    pMap.AddLayer(pFeatureLayer)
                                    pApLayer.pLayer = pFeatureLayer
                                    sName = pApLayer.Alias
                                    ' An empty Alias falls back to TagName. For example, Alias ""
                                    ' with TagName "Streams" names the layer "Streams".
                                    sName = IIf(sName = "", pApLayer.TagName, sName)
                                    pFeatureLayer.Name = sName
                                    nLoaded = nLoaded + 1
                                End If
                            End If
                        Else
                            apProgMgr.SetMsg("Layer " & pApLayer.Name & " already exists.")
                        End If
                    Next
                End If
                ' Stores the HUC number as the value of sLocationNodeName in the function's
                ' parameters. If that fails, a new element with the number as text is created and
                ' inserted under the function node. bResult from this step is later overwritten
                ' with True.
                bResult = apProgMgr.SetFunctionParam(sConfigNodeNameIn, apFunctionName, sLocationNodeName, sHucNumber, "")
                If Not bResult Then
                    pNode = apProgMgr.GetFunctionNode(sConfigNodeNameIn, apFunctionName, "")
                    pLocationNode = apProgMgr.pXMLMgr.CreateNode(sLocationNodeName, Nothing, MSXML2.tagDOMNodeType.NODE_ELEMENT, Nothing)
                    pLocationNode.text = sHucNumber
                    apProgMgr.pXMLMgr.InsertNodeUnder(pNode, pLocationNode, True)
                    apProgMgr.SetMsg("Save the data location ...")
                End If
                ' Renderers are applied using the layer-file path lyrFilePathWBS under two roots:
                ' the map document's folder and the application folder.
                If Not pApLayers Is Nothing Then setApLayerRenders(pApLayers, apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp) & lyrFilePathWBS, getAppPath() & lyrFilePathWBS)
                If bRefreshMap Then refreshMap(True, True)
                ' sFolder is always set by this point, so the message reads, for example, "3
                ' layer(s) loaded from D:\huc\12345678".
                sMsg = nLoaded & " layer(s) loaded" & IIf(sFolder = "", ".", " from " & sFolder)
            End If
            bResult = True
        Catch ex As Exception
            ' The exception is logged with the class name and the function returns False. Layers
            ' already added before the failure stay in the map.
            write2Log(Me.GetType().Name & ". " & ex.ToString(), False, -1, True)
            bResult = False
        End Try
        Return bResult
    End Function
    '' End function loadLayers

    Public Shared Function GetApplicationNames() As ArrayList
        'Return a list of application names from the config file
        Dim t0 As Long = DateTime.Now.Ticks
        ' Lists the names of the root node's children. The list is empty when apProgMgr or the
        ' root node is missing. Any exception is swallowed, so the caller gets whatever names were
        ' added before it.
        Dim alAppNames As New ArrayList
        Try
            If apProgMgr IsNot Nothing Then
                Dim NodeRsl As String = apProgMgr.GetResString(ApKeyConstants.ROOTNODE)      '109
                Dim pNode As MSXML2.IXMLDOMNode = apProgMgr.pXMLMgr.GetNodeByName(NodeRsl, Nothing)
                If pNode IsNot Nothing Then
                    Dim nodes As MSXML2.IXMLDOMNodeList = pNode.childNodes
                    If nodes Is Nothing = False Then
                        Dim child As MSXML2.IXMLDOMNode = nodes.nextNode()
                        ' nextNode walks the child list until it returns Nothing, adding each
                        ' child's element name in document order.
                        While child Is Nothing = False
                            alAppNames.Add(child.nodeName)
                            child = nodes.nextNode()
                        End While
                    End If '' nodes Is Nothing = False
                End If '' pNode Is Nothing = False
            End If '' apProgMgr Is Nothing = False
        Catch ex As Exception
        End Try
        Return alAppNames

    End Function
    '' End function GetApplicationNames


    '' Set the value of the given attribute name of pNode with the given sValue
    Public Shared Sub setAttribute(ByVal pNode As MSXML2.IXMLDOMNode, _
        ByVal sName As String, ByVal sValue As String)
        Try
            ' Setting attributes needs the element interface. If pNode is not an element, the
            ' conversion or call throws, the error is swallowed, and nothing is set.
            Dim oElement As MSXML2.IXMLDOMElement = pNode
            oElement.setAttribute(sName, sValue)
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    '' Subroutine to set static variables name constants from the resource file
    Private Sub iniConstants()
        Dim t0 As Long = DateTime.Now.Ticks
        ' With On Error Resume Next, a failed resource lookup leaves that key at its previous
        ' value and the remaining assignments still run.
        On Error Resume Next
        K_Title = apProgMgr.GetResString(ApKeyConstants.TITLE)                  '101 = "Title"
        K_HelpTopic = apProgMgr.GetResString(ApKeyConstants.HELPTOPIC)          '102 = "HelpTopic"
        K_MapName = apProgMgr.GetResString(ApKeyConstants.MAPNAME)              '103 = "MapName"
        K_DefaultLocation = apProgMgr.GetResString(ApKeyConstants.DEFAULTLOCATION)  '104 = "DefaultLocation"
        K_Verify = apProgMgr.GetResString(ApKeyConstants.VERIFY)                '105 = "Verfy"
        K_VectorLocation = apProgMgr.GetResString(ApKeyConstants.VECTORLOCATION)    '106 = "VectorLocation"
        K_RasterLocation = apProgMgr.GetResString(ApKeyConstants.RASTERLOCATION)    '107 = "RasterLocation"
        K_TimeSeriesLocation = apProgMgr.GetResString(ApKeyConstants.TIMESERIESLOCATION)    '108 = "TimeSeriesLocation"
        K_SchemaDatabaseLocation = apProgMgr.GetResString(ApKeyConstants.SCHEMADATABASELOCATION)    '137 = "SchemaDatabaseLocation"
        K_DllPath = apProgMgr.GetResString(ApKeyConstants.DllPath)              '138 = "DllPath"
        K_RootNodeName = apProgMgr.GetResString(ApKeyConstants.ROOTNODE)        '109 = "ROOT"
        K_TemplateView = apProgMgr.GetResString(ApKeyConstants.TEMPLATEVIEW)    '110 = "Generic"
        K_ProgParams = apProgMgr.GetResString(ApKeyConstants.PROGPARAMS)        '111 = "ApSettings"  (See also ApConstants)
        K_MapViews = apProgMgr.GetResString(ApKeyConstants.MAPVIEWS)            '112 = "MapViews"
        K_LayersNode = apProgMgr.GetResString(ApKeyConstants.LAYERSNODE)        '113 = "Layers"
        K_LayerNode = apProgMgr.GetResString(ApKeyConstants.LAYERNODE)          '114 = "layer"
        K_Fields = apProgMgr.GetResString(ApKeyConstants.FIELDS)                '115 = "ApFields"
        K_Field = apProgMgr.GetResString(ApKeyConstants.FIELDNODE)              '116 = "ApField"
        ' Resource file fix, insure node name is migrating along rather than lost in constants file
        K_TargetLocation = apProgMgr.GetResString(ApKeyConstants.TARGETLOCATION)    '117 = "TargetLocation"
        K_TargetDatasets = apProgMgr.GetResString(ApKeyConstants.TARGETDATASETS)    '118 = "TargetDatasets"
        K_TagName = apProgMgr.GetResString(ApKeyConstants.TagName)              '119 = "TagName"
        K_Name = apProgMgr.GetResString(ApKeyConstants.NAME)                    '120 = "Name"
        K_Alias = apProgMgr.GetResString(ApKeyConstants.ALIAS)                  '121 = "Alias"
        K_Desc = apProgMgr.GetResString(ApKeyConstants.DESC)                    '122 = "Desc"
        K_LayerType = apProgMgr.GetResString(ApKeyConstants.LAYERTYPE)          '123 = "LayerType"
        K_FeatureType = apProgMgr.GetResString(ApKeyConstants.FEATURETYPE)      '124 = "FeatureType"
        K_ShapeType = apProgMgr.GetResString(ApKeyConstants.SHAPETYPE)          '125 = "ShapeType"
        K_CanCreate = apProgMgr.GetResString(ApKeyConstants.CanCreate)          '126 = "CanCreate"
        K_Type = apProgMgr.GetResString(ApKeyConstants.TYPE)                    '127 = "Type"
        K_FieldWidth = apProgMgr.GetResString(ApKeyConstants.FIELDWIDTH)        '128 = "FieldWidth"
        K_Decimals = apProgMgr.GetResString(ApKeyConstants.DECIMALS)            '129 = "Decimals"
        K_AllowNull = apProgMgr.GetResString(ApKeyConstants.ALLOWNULL)          '130 = "AllowNull"
        K_Null = apProgMgr.GetResString(ApKeyConstants.NULL)                    '131 = "Null"
        K_DomainName = apProgMgr.GetResString(ApKeyConstants.DOMAINNAME)        '139
        K_SubtypeName = apProgMgr.GetResString(ApKeyConstants.SUBTYPENAME)      '140
        K_ConfigNodeName = apProgMgr.GetResString(ApKeyConstants.CONFIGNODENAME)    '132 = "ApConfig"
        K_DefaultNodeName = apProgMgr.GetResString(ApKeyConstants.DEFAULTNODE)      '133 = "Default"
        K_ApFunctions = apProgMgr.GetResString(ApKeyConstants.APFUNCTIONS)      '134 = "ApFunctions"
        K_ApFunction = apProgMgr.GetResString(ApKeyConstants.APFUNCTION)        '135 = "ApFunction"
        K_HelpFileName = apProgMgr.GetResString(ApKeyConstants.HELPFILENAME)    '136 = "HelpFileName"
        K_HasZ = apProgMgr.GetResString(ApKeyConstants.HASZ)                    '141 = "HasZ"
        K_HasM = apProgMgr.GetResString(ApKeyConstants.HASM)                    '142 = "HasM"
        K_Value = apProgMgr.GetResString(ApKeyConstants.VALUE)                  '145 = "Value"
        K_UserForm = apProgMgr.GetResString(ApKeyConstants.USERFORM)
        K_UserFormdParams = apProgMgr.GetResString(ApKeyConstants.USERFORMPARAMS)   '147 = "UserFormParams"
        K_AdditionalParams = apProgMgr.GetResString(ApKeyConstants.ADDITONALPARAMS)     '150 = "AdditionalParams"
        K_Required = apProgMgr.GetResString(ApKeyConstants.REQUIRED)            '151 = "Required"
        ' DefaultConfigPath is built below from the root, default and settings names, so those
        ' must be loaded first. With the values noted beside their lookups it reads
        ' "ROOT/Default/ApSettings/", and the trailing slash lets callers append a node name
        ' directly.
        K_ForInput = apProgMgr.GetResString(ApKeyConstants.FORINPUT)            '152 = "ForInput"
        ' Resource file fix, insure node name is migrating along rather than lost in constants file
        DefaultConfigPath = K_RootNodeName & "/" & K_DefaultNodeName & "/" & K_ProgParams & "/"
        ' Passes the start ticks t0 along with the message to the log.
        write2Log("iniConstangs: ", False, t0, True)
    End Sub

    ''' <summary>
    ''' XML element names cannot begin with a digit, so numeric map names get a "Z" prefix; for
    ''' example, "123" becomes "Z123". Non-numeric names are returned untrimmed.
    ''' </summary>
    Public Shared Function GetXMLMapName(ByVal strMapName As String) As String
        If IsNumeric(strMapName) Then
            GetXMLMapName = "Z" & Trim(strMapName)
        Else
            GetXMLMapName = strMapName
        End If
    End Function
    ''' <summary>
    ''' Adds a backslash only if one is not already last. "C:\data" becomes "C:\data\" and
    ''' "C:\data\" is unchanged.
    ''' </summary>
    Public Shared Function GetPathNameWithBackSlash(ByVal strPath As String) As String
        GetPathNameWithBackSlash = IIf(Right(strPath, 1) = "\", strPath, strPath & "\")
    End Function
    ''' <summary>
    ''' Removes at most one trailing backslash. An empty string is returned unchanged, because Right
    ''' gives "" and the Else branch applies.
    ''' </summary>
    Public Shared Function GetPathNameWithoutBackSlash(ByVal strPath As String) As String
        GetPathNameWithoutBackSlash = If(Right(strPath, 1) = "\", Left(strPath, Len(strPath) - 1), strPath)
    End Function
    ''' <summary>
    ''' Copies each key and value of dcol into htParams. With bAppend False the table is cleared
    ''' first; otherwise new entries are added to existing ones. Returns False only if an error
    ''' escapes the per-key handling.
    ''' </summary>
    Public Shared Function dCollectionToHashTable(ByVal dcol As dCollection, _
    ByVal htParams As Hashtable, Optional ByRef bAppend As Boolean = True) As Boolean
        Try
            If htParams Is Nothing Then htParams = New Hashtable()
            If Not bAppend Then htParams.Clear()
            If Not dcol Is Nothing Then
                Dim key As Object
                Dim sKey As String
                Dim aValue As Object
                For Each key In dcol.ReturnKeys
                    sKey = key
                    aValue = dcol.GetValue(sKey)
                    ' Hashtable.Add throws on a duplicate key. The exception is caught per key, so
                    ' the existing value is kept and copying goes on with the next key.
                    Try
                        htParams.Add(sKey, aValue)
                    Catch ex As Exception
                    End Try
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    '' End function dCollectionToHashTable

    Public Function GetpDataset(ByVal pWorkspace As IWorkspace, ByVal strDatasetName As String, _
        Optional ByVal intDataType As esriDatasetType = esriDatasetType.esriDTAny) As IDataset
        ' Finds a dataset of the given type by name, ignoring case, at the workspace's top level
        ' first and then inside feature datasets. Returns Nothing if nothing matches or any error
        ' occurs.
        Dim pFoundDataset As IDataset = Nothing
        Dim pDataset, pSubDataset As IDataset
        Dim pEnumDataset As IEnumDataset
        Dim sDatasetName As String
        Try
            pEnumDataset = pWorkspace.Datasets(intDataType)
            sDatasetName = UCase(strDatasetName)
            pDataset = pEnumDataset.Next()
            Do While Not pDataset Is Nothing
                ' A dataset matches if its trimmed name equals the request, or if its name ends
                ' with the requested text. For example, asking for "roads" matches
                ' "DB.OWNER.ROADS". The first match in enumeration order wins.
                If UCase(Trim(pDataset.Name)) = sDatasetName Or _
                    UCase(strDatasetName) = UCase(Right(pDataset.Name, Len(strDatasetName))) Then
                    pFoundDataset = pDataset
                    Exit Do
                End If
                pDataset = pEnumDataset.Next()
            Loop
            ' Only when no top-level dataset matched is the enumeration reset and each feature
            ' dataset searched through GetpDatasetInFDS with the upper-cased name.
            If pFoundDataset Is Nothing Then
                pEnumDataset.Reset()
                pDataset = pEnumDataset.Next()
                Do While Not pDataset Is Nothing
                    If pDataset.Type = esriDatasetType.esriDTFeatureDataset Then
                        pSubDataset = GetpDatasetInFDS(pDataset, sDatasetName)
                        If Not pSubDataset Is Nothing Then
                            pFoundDataset = pSubDataset
                            Exit Do
                        End If
                    End If
                    pDataset = pEnumDataset.Next()
                Loop
            End If
        Catch ex As Exception
        End Try
        Return pFoundDataset
    End Function
    '' End function GetpDataset
End Class
#End Region 'ApConfig name spaces
