' Shared helpers for an ArcMap extension that copy function-configuration XML between application
' nodes, export geodatabase rows to Excel, show a pick-list dialog and reset default data
' locations. The export path runs from ExportApLayers2Excel through GetHtParamsLocal, which merges
' per-layer and global parameters, into ExportFeatureLayer2Excel or ExportTable2Excel. Those open
' a cursor, count its rows and pass both to ExportCursor2Excel, which uses GetExcelParams to
' decide where each field lands and GetFormat to format numbers. Several methods reuse the string
' s as scratch text, so its value does not carry over from one step to the next.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB

''' <summary>
''' Holds only Shared helpers, apart from GetRowIndex and GetColIndex, which need an instance.
''' </summary>
Public Class ApNFunctions
    Inherits ApFunctions

    ''' <summary>
    ''' Appends slash only when strOrg does not already end with it, so calling it twice never
    ''' doubles the separator. For example, "C:\data" becomes "C:\data\". CopyConfigNodes passes "/"
    ''' to join XML path segments.
    ''' </summary>
    Public Shared Function AddSlash(ByVal strOrg As String, Optional ByVal slash As String = "\") As String
        'this function is to add backslash to the end of a passed string
        Try
            If strOrg.EndsWith(slash) Then
                AddSlash = strOrg
            Else
                AddSlash = strOrg & slash
            End If
        Catch ex As Exception
            ' A Nothing strOrg makes EndsWith throw, so the input comes back unchanged (Nothing)
            ' rather than raising.
            AddSlash = strOrg
        End Try

    End Function

    ''' <summary>
    ''' Copies every child of one ApFunctionDataset node, taken from application AppNodeS, into
    ''' application AppNodeT after the user confirms. ConfigLevel is a bit mask that chooses the
    ''' targets: bit 1 is the program-level function node and bit 2 is the node for the current map
    ''' element. A copied entry replaces an existing one that has the same layer type or, failing
    ''' that, the same name. Layers named inside the copied configs are removed from every map view
    ''' of the target. On success, sMsg receives the numbered list and the target paths.
    ''' </summary>
    Public Shared Function CopyConfigNodes(ByVal pProgMgr As ApFramework9.ApProgWorkMgr, ByVal AppNodeS As String, ByVal FunctionName As String, ByVal FunctionConfigName As String, ByVal AppNodeT As String, Optional ByVal ConfigLevel As Integer = 0, Optional ByRef sMsg As String = "") As Integer
        Dim dtStart As Long = Date.Now.Ticks

        Try
            pProgMgr = ApConfig.apProgMgr
            Dim sName As String
            Dim K_FunctionConfig As String
            ' Builds a "/"-separated path: the root resource node, then AppNodeS, then
            ' K_ProgParams and ApFunctionConfigs. AddSlash keeps a root that already ends in "/"
            ' from gaining a second one.
            K_FunctionConfig = pProgMgr.GetResString(ApFramework9.ApKeyConstants.ROOTNODE)
            K_FunctionConfig = ApNFunctions.AddSlash(K_FunctionConfig, "/") & AppNodeS
            K_FunctionConfig = ApNFunctions.AddSlash(K_FunctionConfig, "/") & ApConfig.K_ProgParams & "/" & "ApFunctionConfigs"

            ' pNodeF is the ApFunctionConfigs container. It is kept so its ActiveNode attribute
            ' can be set after the copy is confirmed.
            Dim pNodeF As MSXML2.IXMLDOMNode = pProgMgr.pXMLMgr.GetNodeByName(K_FunctionConfig, Nothing)
            ' The path is narrowed with two attribute filters, each built from K_AttrStart, the
            ' NAME resource string, the quoted value and K_AttrEnd. The first filter matches
            ' FunctionName and the second, on the next line, matches FunctionConfigName.
            K_FunctionConfig = K_FunctionConfig & "/ApFunctionConfig" & ApNConfig.K_AttrStart & pProgMgr.GetResString(ApFramework9.ApKeyConstants.NAME) & "='" & FunctionName & ApNConfig.K_AttrEnd
            K_FunctionConfig = K_FunctionConfig & "/ApFunctionDatasets/ApFunctionDataset" & ApNConfig.K_AttrStart & pProgMgr.GetResString(ApFramework9.ApKeyConstants.NAME) & "='" & FunctionConfigName & ApNConfig.K_AttrEnd

            Dim pNodeC As MSXML2.IXMLDOMNode = pProgMgr.pXMLMgr.GetNodeByName(K_FunctionConfig, Nothing)
            ' pNodeP is the dataset's parent. It is Nothing whenever the dataset itself was not
            ' found.
            Dim pNodeP As MSXML2.IXMLDOMNode = If(pNodeC Is Nothing, Nothing, pNodeC.parentNode)
            Dim pNodeT As MSXML2.IXMLDOMNode
            Dim pApplicationNodeS As MSXML2.IXMLDOMNodeList

            ' The child list of the target's map-views node is read once here and reused for every
            ' layer name removed later.
            pNodeT = pProgMgr.GetMapViewsNode(AppNodeT)
            Dim pMapviewsNodeList As MSXML2.IXMLDOMNodeList = Nothing
            If Not pNodeT Is Nothing Then
                pMapviewsNodeList = pNodeT.childNodes
            End If

            Dim pProgCNodeT As MSXML2.IXMLDOMNode
            Dim pProgPNodeT As MSXML2.IXMLDOMNode = Nothing
            Dim pProgNodeT As MSXML2.IXMLDOMNode = Nothing
            Dim sTargetPath As String = ""
            Dim pChildNodeList As MSXML2.IXMLDOMNodeList
            Dim pChildNode As MSXML2.IXMLDOMNode
            Dim pChildNodeT As MSXML2.IXMLDOMNode
            Dim pChildNodeS As MSXML2.IXMLDOMNode
            Dim pLayerGNodeList As MSXML2.IXMLDOMNodeList
            Dim pLayersNodeT As MSXML2.IXMLDOMNode
            Dim pLayerChildNodeList As MSXML2.IXMLDOMNodeList
            Dim i As Integer, iCnt1 As Integer, iCnt2 As Integer
            Dim pLayerGNodeS As MSXML2.IXMLDOMNode
            ' If the source dataset is missing or has no children, the method returns without
            ' showing a prompt or changing anything.
            If Not pNodeC Is Nothing Then
                pChildNodeList = pNodeC.childNodes
                If Not pChildNodeList Is Nothing Then
                    If pChildNodeList.length > 0 Then
                        ' Bit 1 targets the program-level APFUNCTIONS node of AppNodeT. For
                        ' example, ConfigLevel 1 and 3 both set it, while 2 does not.
                        If (ConfigLevel And 1) = 1 Then
                            pProgNodeT = pProgMgr.GetProgramParamNode(AppNodeT, pProgMgr.GetResString(ApFramework9.ApKeyConstants.APFUNCTIONS), "")
                            sTargetPath = pProgMgr.pXMLMgr.GetFullPath(pProgNodeT)
                        End If
                        ' Bit 2 targets the APFUNCTIONS node for the current map's element name.
                        ' With ConfigLevel 3, sTargetPath ends up holding both full paths on
                        ' separate lines.
                        If (ConfigLevel And 2) = 2 Then
                            Dim pFunctionConfigs As String
                            pFunctionConfigs = pProgMgr.GetResString(ApFramework9.ApKeyConstants.APFUNCTIONS)
                            Dim pMap As ESRI.ArcGIS.Carto.IMap, pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
                            pMxDoc = pProgMgr.pMxDoc
                            pMap = pProgMgr.pMap
                            Dim sMapName As String = pMap.Name
                            Dim sElementNameT As String = pProgMgr.pUtils.GetMapElementName(pMxDoc, sMapName, Nothing)
                            ' Reassigns the name read before GetMapElementName, so the map keeps
                            ' that name whatever the call does to it.
                            pMap.Name = sMapName
                            pProgPNodeT = pProgMgr.GetProgramParamNode(AppNodeT, pFunctionConfigs, sElementNameT)
                            If sTargetPath = "" Then
                                sTargetPath = pProgMgr.pXMLMgr.GetFullPath(pProgPNodeT)
                            Else
                                sTargetPath = sTargetPath & vbCrLf & pProgMgr.pXMLMgr.GetFullPath(pProgPNodeT)
                            End If
                        End If
                        sName = pProgMgr.GetResString(ApFramework9.ApKeyConstants.NAME)
                        ' Builds the confirmation text as a numbered list of the children's names,
                        ' such as "1. A" and "2. B", one per line.
                        For i = 0 To pChildNodeList.length - 1
                            pChildNode = pChildNodeList.item(i)
                            If i = 0 Then
                                s = CStr(i + 1) & ". " & pProgMgr.pXMLMgr.GetAttributeValue(pChildNode, sName, Nothing)
                            Else
                                s = s & vbCrLf & CStr(i + 1) & ". " & pProgMgr.pXMLMgr.GetAttributeValue(pChildNode, sName, Nothing)
                            End If
                        Next
                        ' DefaultButton2 makes No the default button, so pressing Enter cancels.
                        ' The dialog result is stored in i, which the loop below reuses.
                        i = MsgBox("Confirm to copy (update) the following function configurations: " & vbCrLf & s & vbCrLf & "to " & sTargetPath, MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Function Configurations")
                        If i = vbYes Then
                            Try
                                ' Marks the copied dataset and function as active in the source.
                                ' Either node may be Nothing, so failures here are ignored and the
                                ' copy still goes ahead.
                                ApConfig.setAttribute(pNodeP, "ActiveNode", FunctionConfigName)
                                ApConfig.setAttribute(pNodeF, "ActiveNode", FunctionName)
                            Catch ex As Exception
                            End Try
                            ' With ConfigLevel 0 no target node exists, so sTargetPath stays
                            ' empty. In that case only the layer removal below runs.
                            sMsg = s & vbCrLf & "Under " & sTargetPath
                            Dim sConfigName As String, sLayerType As String
                            For i = 0 To pChildNodeList.length - 1
                                pChildNode = pChildNodeList.item(i)
                                sConfigName = pProgMgr.pXMLMgr.GetAttributeValue(pChildNode, pProgMgr.GetResString(ApFramework9.ApKeyConstants.NAME), Nothing)
                                sLayerType = pProgMgr.pXMLMgr.GetAttributeValue(pChildNode, pProgMgr.GetResString(ApFramework9.ApKeyConstants.LAYERTYPE), Nothing)
                                ' An existing entry is looked up first by LAYERTYPE, then by NAME,
                                ' so at most one old entry is removed per copied child before the
                                ' new one is appended.
                                If Not pProgPNodeT Is Nothing Then
                                    pProgCNodeT = pProgMgr.pXMLMgr.GetChildNodeByName(pProgPNodeT, pProgMgr.GetResString(ApFramework9.ApKeyConstants.APFUNCTION) & ApNConfig.K_AttrStart & pProgMgr.GetResString(ApFramework9.ApKeyConstants.LAYERTYPE) & "='" & sLayerType & ApNConfig.K_AttrEnd, True)
                                    If pProgCNodeT Is Nothing Then
                                        pProgCNodeT = pProgMgr.pXMLMgr.GetChildNodeByName(pProgPNodeT, pProgMgr.GetResString(ApFramework9.ApKeyConstants.APFUNCTION) & ApNConfig.K_AttrStart & pProgMgr.GetResString(ApFramework9.ApKeyConstants.NAME) & "='" & sConfigName & ApNConfig.K_AttrEnd, True)
                                    End If
                                    If Not pProgCNodeT Is Nothing Then
                                        pProgMgr.SetMsg("Replacing Node: " & pProgCNodeT.nodeName & " Name=" & sConfigName)
                                        pProgPNodeT.removeChild(pProgCNodeT)
                                    End If
                                    ' A deep clone is appended rather than the source node itself.
                                    ' A DOM appendChild would move the node out of pNodeC, which
                                    ' would shrink the list being looped over and leave nothing to
                                    ' copy to the second target.
                                    pProgPNodeT.appendChild(pChildNode.cloneNode(True)) 'existing node will be replaced
                                End If
                                ' This is the same replace-then-append step for the bit-1 target,
                                ' using its own clone.
                                If Not pProgNodeT Is Nothing Then
                                    pProgCNodeT = pProgMgr.pXMLMgr.GetChildNodeByName(pProgNodeT, pProgMgr.GetResString(ApFramework9.ApKeyConstants.APFUNCTION) & ApNConfig.K_AttrStart & pProgMgr.GetResString(ApFramework9.ApKeyConstants.LAYERTYPE) & "='" & sLayerType & ApNConfig.K_AttrEnd, True)
                                    If pProgCNodeT Is Nothing Then
                                        pProgCNodeT = pProgMgr.pXMLMgr.GetChildNodeByName(pProgNodeT, pProgMgr.GetResString(ApFramework9.ApKeyConstants.APFUNCTION) & ApNConfig.K_AttrStart & pProgMgr.GetResString(ApFramework9.ApKeyConstants.NAME) & "='" & sConfigName & ApNConfig.K_AttrEnd, True)
                                    End If
                                    If Not pProgCNodeT Is Nothing Then
                                        pProgMgr.SetMsg("Replacing Node: " & pProgCNodeT.nodeName & " Name=" & sConfigName)
                                        pProgNodeT.removeChild(pProgCNodeT)
                                    End If
                                    pProgNodeT.appendChild(pChildNode.cloneNode(True)) 'existing node will be replaced
                                End If
                                Try
                                    ' For each LAYERSNODE group in the copied config, every named
                                    ' layer entry is looked up in each target map view's layer
                                    ' node, and any entry with the same name is removed there.
                                    pLayerGNodeList = pProgMgr.pXMLMgr.GetChildNodesByName(pChildNode, pProgMgr.GetResString(ApFramework9.ApKeyConstants.LAYERSNODE))
                                    If Not pLayerGNodeList Is Nothing Then
                                        pLayerGNodeS = pLayerGNodeList.nextNode
                                        Do While Not pLayerGNodeS Is Nothing
                                            pApplicationNodeS = pLayerGNodeS.childNodes
                                            pChildNodeS = pApplicationNodeS.nextNode
                                            Do While Not pChildNodeS Is Nothing
                                                s = pProgMgr.pXMLMgr.GetAttributeValue(pChildNodeS, pProgMgr.GetResString(ApFramework9.ApKeyConstants.NAME), Nothing)
                                                'Try to remove existing
                                                If Not s = "" Then
                                                    If Not pMapviewsNodeList Is Nothing Then
                                                        ' nextNode walks the list from an internal position,
                                                        ' so the list is reset before each layer name;
                                                        ' otherwise only the first name would see any map
                                                        ' views.
                                                        pMapviewsNodeList.reset()
                                                        pNodeT = pMapviewsNodeList.nextNode
                                                        Do While Not pNodeT Is Nothing
                                                            pLayersNodeT = pProgMgr.pXMLMgr.GetChildNodeByName(pNodeT, pProgMgr.GetResString(ApFramework9.ApKeyConstants.LAYERSNODE), True)
                                                            If Not pLayersNodeT Is Nothing Then
                                                                pLayerChildNodeList = pLayersNodeT.childNodes
                                                                iCnt2 = pLayerChildNodeList.length
                                                                iCnt1 = iCnt2 - 1
                                                                ' Walks the layer children from last to first
                                                                ' because removeChild shortens the live childNodes
                                                                ' list. Going forward would skip the entry that
                                                                ' follows each removed one.
                                                                Do While iCnt1 >= 0
                                                                    pChildNodeT = pLayerChildNodeList.item(iCnt1)
                                                                    If Not pChildNodeT Is Nothing Then
                                                                        If s = (pProgMgr.pXMLMgr.GetAttributeValue(pChildNodeT, pProgMgr.GetResString(ApFramework9.ApKeyConstants.NAME), Nothing)) Then
                                                                            pLayersNodeT.removeChild(pChildNodeT)
                                                                        End If
                                                                    End If
                                                                    iCnt1 = iCnt1 + -1
                                                                Loop
                                                            End If
                                                            pNodeT = pMapviewsNodeList.nextNode
                                                        Loop
                                                    End If
                                                End If
                                                pChildNodeS = pApplicationNodeS.nextNode
                                            Loop
                                            pLayerGNodeS = pLayerGNodeList.nextNode
                                        Loop
                                    End If
                                Catch ex As Exception
                                    ' A failure while removing layers is logged and the loop goes
                                    ' on with the next copied config, so the XML already appended
                                    ' stays in place.
                                    ApConfigBasic.write2Log("ApNFunction.copyConfigNodes, {TryToRemoveApLayers]" & ex.ToString, True, -1, True)
                                End Try
                            Next
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any other error is shown to the user. Changes made to the XML before the error are
            ' not rolled back.
            ApConfigBasic.ShowMsg("ApNFunctions.CopyConfigNodes, " & ex.ToString, MsgBoxStyle.OkOnly, Reflection.Assembly.GetExecutingAssembly.FullName, False, -1)
        End Try
    End Function

    ''' <summary>
    ''' Exports each ApLayer in turn. The MDBPATH and LAYERNAME fields, when defined, are filled
    ''' with the workspace path and dataset name so they can be written as constant cells.
    ''' Parameters are merged per layer, so each layer can name its own workbook or sheet. Any
    ''' exception ends the loop silently, and later layers are not exported.
    ''' </summary>
    Public Shared Function ExportApLayers2Excel(ByVal cApLayers As ApFramework9.ApLayers, Optional ByVal htParams As Hashtable = Nothing)
        Dim dtStart As Long = Date.Now.Ticks
        Try
            Dim Fld As ApFramework9.ApField
            For Each pLyr As ApFramework9.ApLayer In cApLayers
                Dim htParamsLocal As New Hashtable
                Dim pFLayer As IFeatureLayer, pDS As IDataset
                Dim pTable As ITable
                Dim pWkspc As IWorkspace
                With pLyr
                    If Not (.pLayer Is Nothing) Then
                        ' A layer whose pLayer is set but is not a feature layer is skipped
                        ' without a message.
                        If TypeOf .pLayer Is IFeatureLayer Then
                            pFLayer = .pLayer
                            pDS = pFLayer.FeatureClass
                            pWkspc = pDS.Workspace
                            Fld = pLyr.Fields.GetApFieldByTagName("MDBPATH")
                            If Not Fld Is Nothing Then Fld.Value = pWkspc.PathName
                            Fld = pLyr.Fields.GetApFieldByTagName("LAYERNAME")
                            If Not Fld Is Nothing Then Fld.Value = pDS.Name
                            ' The per-layer merge runs after the fields are filled. Layer-level
                            ' parameters override the shared htParams.
                            htParamsLocal = GetHtParamsLocal(pLyr, htParams)
                            ExportFeatureLayer2Excel(pFLayer, htParamsLocal, pLyr.Fields)
                        End If
                    Else
                        ' When pLayer is Nothing, the entry is treated as a standalone table, and
                        ' pTable must then hold a dataset.
                        pTable = .pTable
                        htParamsLocal = GetHtParamsLocal(pLyr, htParams)
                        pDS = pTable
                        pWkspc = pDS.Workspace
                        Fld = pLyr.Fields.GetApFieldByTagName("MDBPATH")
                        If Not Fld Is Nothing Then Fld.Value = pWkspc.PathName
                        Fld = pLyr.Fields.GetApFieldByTagName("LAYERNAME")
                        If Not Fld Is Nothing Then Fld.Value = pDS.Name
                        ExportTable2Excel(pTable, htParamsLocal, pLyr.Fields)
                    End If
                End With
            Next
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Exports only the selected features when a selection exists, otherwise every feature. The
    ''' count passed on matches the rows the cursor returns, for example 12 selected out of 500
    ''' gives nCnt 12.
    ''' </summary>
    Public Shared Function ExportFeatureLayer2Excel(ByVal pFLayer As IFeatureLayer, ByVal htParams As Hashtable, Optional ByVal pApFields As ApFramework9.ApFields = Nothing) As Integer
        Dim dtStart As Long = Date.Now.Ticks
        Try
            Dim pFC As IFeatureClass
            Dim pFSel As IFeatureSelection
            Dim pSSet As ISelectionSet
            Dim pCur As ICursor
            pFC = pFLayer.FeatureClass
            pFSel = pFLayer
            pSSet = pFSel.SelectionSet
            Dim nCnt As Integer = pSSet.Count
            If nCnt > 0 Then
                ' The selection cursor is returned through the third argument. The whole class is
                ' searched only when nothing is selected.
                pSSet.Search(Nothing, False, pCur)
            Else
                pCur = pFC.Search(Nothing, False)
                nCnt = pFC.FeatureCount(Nothing)
            End If
            If Not pCur Is Nothing Then
                ExportFeatureLayer2Excel = ExportCursor2Excel(pCur, htParams, nCnt, pApFields:=pApFields)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ExportFeatureLayer2Excel" & ex.ToString & vbCrLf & "166,459.50", MsgBoxStyle.OkOnly, "", False, -1)
        End Try
    End Function

    ''' <summary>
    ''' Exports every row of the table. It uses no selection and no filter.
    ''' </summary>
    Public Shared Function ExportTable2Excel(ByVal pTable As ITable, ByVal htParams As Hashtable, Optional ByVal pApFields As ApFramework9.ApFields = Nothing) As Integer
        Dim dtStart As Long = Date.Now.Ticks
        Try
            Dim pCur As ICursor
            Dim nCnt As Integer
            pCur = pTable.Search(Nothing, False)
            nCnt = pTable.RowCount(Nothing)
            ExportTable2Excel = ExportCursor2Excel(pCur, htParams, nCnt, pApFields:=pApFields)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ExportTable2Excel: " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        End Try
    End Function

    ''' <summary>
    ''' Writes each cursor row into an Excel workbook opened through late-bound automation. Field
    ''' placement comes from each ApField's AdditionalParams. FLDINDEX gives a running position, so
    ''' with bFldAsRow each record fills one column and each field one row, and otherwise the
    ''' reverse. ROW and COL give a fixed cell, which each record overwrites, so the last one stays.
    ''' Fields with no index in the cursor write their own Value, such as RECCNT or SAVEDFILE.
    ''' Nothing is opened when nCnt is 0.
    ''' </summary>
    Public Shared Function ExportCursor2Excel(ByVal pCursor As ICursor, ByVal htParams As Hashtable, ByVal nCnt As Integer, Optional ByVal bFldAsRow As Boolean = True, Optional ByVal pApFields As ApFramework9.ApFields = Nothing) As Integer
        'export cursor to a given excel file with a give worksheet
        Dim dtStart As Long = Date.Now.Ticks
        Dim i As Integer, FldType As ESRI.ArcGIS.Geodatabase.esriFieldType
        Dim htFldTitles As Hashtable, htRows As Hashtable, htColumns As Hashtable
        Dim htFormats As Hashtable
        Dim nRow As Integer = 1
        Dim nRowX As Integer = 1
        Dim nCol As Integer = -1
        Dim nColX As Integer = -1
        Dim sFormat As String = ""
        Dim bVisible As Boolean = True
        Dim nFldCnt As Integer = 0
        Dim bDefined As Boolean = False, pApField As ApFramework9.ApField, pFld As IField, pRow As IRow
        Dim bGetExcelParamSuccess As Boolean
        Dim exFileName As String, SheetName As String
        Dim FN As String = ""
        bDefined = True
        Dim sFirstMapName As String
        Dim bSaveAs As Boolean = False
        Dim bDoSaveAs As Boolean
        Dim bExportFieldName As Boolean
        Dim xlApp As Object, Wbk As Object, Wks As Object

        Try
            htRows = New Hashtable
            htColumns = New Hashtable
            htFormats = New Hashtable
            htFldTitles = New Hashtable

            ' Only "1" or "0" override the bFldAsRow argument. If htParams is Nothing, the lookup
            ' throws, which also sets bSaveAs and so later keeps CODE2RUN from running.
            Try
                s = htParams("FLDASROW")
                If s = "1" Then
                    bFldAsRow = True
                ElseIf s = "0" Then
                    bFldAsRow = False
                End If
            Catch ex As Exception
                bSaveAs = True
            End Try
            Try
                ' RECINDEX is the first record row (or column). A missing key converts to 0, which
                ' blocks the header, and the first record then falls on index 0 and is not
                ' written.
                nRowX = htParams("RECINDEX")
            Catch ex As Exception
                nRowX = -1
                bSaveAs = True
            End Try
            bDefined = False
            If Not pApFields Is Nothing Then
                If pApFields.Count > 0 Then
                    ' RECCNT, when defined, gets the row count, so it can be written as a constant
                    ' cell.
                    pApField = pApFields.GetApFieldByTagName("RECCNT")
                    If Not pApField Is Nothing Then pApField.Value = nCnt.ToString
                    For Each pApField In pApFields
                        With pApField
                            ' The cursor field is looked up by name, then by alias, then through
                            ' alias-name lookups. An index of -1 means the field's own Value is
                            ' written instead.
                            .index = pCursor.Fields.FindField(.Name)
                            If .index < 0 Then .index = pCursor.Fields.FindField(.Alias)
                            If .index < 0 Then .index = pCursor.Fields.FindFieldByAliasName(.Alias)
                            If .index < 0 Then .index = pCursor.Fields.FindFieldByAliasName(.Name)
                            ' The arguments are in a different order from GetExcelParams'
                            ' parameters. nRow receives FLDINDEX, nCol receives ROW and nColX
                            ' receives COL, so htFldTitles holds the running position while htRows
                            ' and htColumns hold the fixed cell.
                            bGetExcelParamSuccess = GetExcelParams(pApField, nRow, nCol, nColX, sFormat)
                            If bGetExcelParamSuccess Then
                                ' Hashtable.Add throws on a repeated TagName, and the outer
                                ' handler then ends the whole export.
                                htFormats.Add(.TagName, sFormat)
                                htRows.Add(.TagName, nCol)
                                htColumns.Add(.TagName, nColX)
                                htFldTitles.Add(.TagName, nRow)
                                bDefined = True
                            End If
                        End With
                    Next pApField
                End If
            End If
            ' When no supplied field yields a placement, a field list is built from the cursor
            ' itself, numbered 1, 2, 3 and so on.
            If Not bDefined Then
                pApFields = New ApFramework9.ApFieldsClass
                nFldCnt = pCursor.Fields.FieldCount
                nRow = 1
                For i = 0 To nFldCnt - 1
                    pFld = pCursor.Fields.Field(i)
                    FldType = pFld.Type
                    Dim apf As ApFramework9.ApField
                    ' Blob and geometry fields are skipped and do not use up a number. For
                    ' example, OBJECTID, Shape and NAME become FLDINDEX 1 and 2.
                    If Not FldType = esriFieldType.esriFieldTypeBlob And Not pFld.Type = esriFieldType.esriFieldTypeGeometry Then
                        apf = pApFields.Create(pFld.Name, ApFramework9.ApFieldMustExist.apNo,
                                               FldType, pFld.Name, ,
                                               0, 0, , 1)
                        apf.index = i
                        apf.AdditionalParams = "FLDINDEX=" & nRow.ToString
                        pApFields.Add(apf, apf.TagName)
                        htFldTitles.Add(apf.TagName, nRow)
                        htFormats.Add(apf.TagName, "")
                        nRow = nRow + 1
                    End If
                Next
            End If

            s = ""
            If nCnt > 0 Then
                i = 0
                ' Excel is started through COM automation, so it must be installed, and no type
                ' library reference is needed.
                xlApp = CreateObject("Excel.Application")
                Try
                    s = htParams("EXCELVISIBLE")
                    If s = "0" Then
                        bVisible = False
                    Else
                        bVisible = True
                    End If
                Catch ex As Exception
                    bVisible = True
                End Try
                xlApp.Visible = bVisible
                ' Without htParams, a new workbook is used and field names are written as headers.
                If Not htParams Is Nothing Then
                    exFileName = htParams("EXCELFILELOCATION")
                    SheetName = htParams("EXCELWORKSHEET")
                    s = htParams("EXPORTFIELDNAME")
                    bExportFieldName = Not (s = "0")
                Else
                    bExportFieldName = True
                End If
                ' An empty or missing EXCELFILELOCATION opens a new workbook and writes to its
                ' Sheet1.
                If exFileName = "" Then
                    Wbk = xlApp.Workbooks.Add
                    Wks = Wbk.Sheets("Sheet1")
                Else
                    Try
                        ' A path that does not exist is replaced by the same file name in the
                        ' application folder. If opening still fails, that same fallback is tried
                        ' once more.
                        If Not ApConfigBasic.fileExist(exFileName) Then
                            exFileName = ApConfigBasic.getAppPath() & ApConfigBasic.getFileName(exFileName, "", "", "")
                        End If
                        Try
                            Wbk = xlApp.Workbooks.Open(exFileName)
                            Wks = Wbk.Sheets(SheetName)
                        Catch ex As Exception
                            exFileName = ApConfigBasic.getAppPath() & ApConfigBasic.getFileName(exFileName, "", "", "")
                            Wbk = xlApp.Workbooks.Open(exFileName)
                            Wks = Wbk.Sheets(SheetName)
                        End Try
                        ' MXDPATH and SAVEDFILE are filled even when DOSAVEAS is not "1", so they
                        ' can be written as cells. The copy is saved as FileName_timestamp.FileExt
                        ' in an xlsFiles folder under the MXD path.
                        Try
                            bDoSaveAs = IIf(htParams("DOSAVEAS") = "1", True, False)
                            sFirstMapName = ApConfig.apProgMgr.pUtils.GetMxdPath(ApConfig.apProgMgr.pApp)
                            s = sFirstMapName
                            pApField = pApFields.GetApFieldByTagName("MXDPATH")
                            If Not pApField Is Nothing Then pApField.Value = s
                            FN = sFirstMapName & "xlsFiles\"
                            ApConfig.MakeSureDirectoryPathExists(FN)
                            Dim FileName As String, FileExt As String
                            ApConfigBasic.getFileName(exFileName, s, FileName, FileExt)
                            FN = FN & FileName & "_" & ApConfigBasic.getDateTimeAsString(Date.Now, True, 0, 0, 0, 0, 0, 0, 0) & "." & FileExt
                            pApField = pApFields.GetApFieldByTagName("SAVEDFILE")
                            If Not pApField Is Nothing Then pApField.Value = FN
                            If bDoSaveAs Then Wbk.SaveAs(FN)
                        Catch ex As Exception
                            ApConfigBasic.ShowMsg("Exportcursor2Excel - Try2GetDoSaveAs " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
                        End Try
                    Catch ex As Exception
                        ' If the workbook or sheet cannot be opened, the user is told, a new
                        ' workbook is used, and bSaveAs blocks the CODE2RUN macro.
                        ApConfigBasic.ShowMsg("Excel File: " & exFileName & " is not found or " & vbCrLf & "Worksheet: " & SheetName & " does not exist.", MsgBoxStyle.OkOnly, "", False, -1)
                        Wbk = xlApp.Workbooks.Add
                        Wks = Wbk.Sheets("Sheet1")
                        bSaveAs = True
                    End Try
                End If

                ' Writes each field's alias as a header at its running position, in the RECINDEX
                ' row or column. The records then start one step further on. Fixed-cell fields
                ' have position -1 and get no header.
                If bExportFieldName Then
                    For Each apField1 As ApFramework9.ApField In pApFields
                        nRow = htFldTitles(apField1.TagName)
                        If (nRow > 0) And (nRowX > 0) Then
                            If bFldAsRow Then
                                Wks.Cells(nRow, nRowX).Value = apField1.Alias
                            Else
                                Wks.Cells(nRowX, nRow).Value = apField1.Alias
                            End If
                        End If
                    Next
                    nRowX = nRowX + 1
                End If
                pRow = pCursor.NextRow
                Do While Not pRow Is Nothing
                    For Each pApField In pApFields

                        ' A cursor index of 0 or more reads the row's value, and -1 uses the
                        ' ApField's own Value. Prefixing "" turns a DBNull into an empty string.
                        If pApField.index >= 0 Then
                            s = "" & pRow.Value(pApField.index)
                        Else
                            s = "" & pApField.Value
                        End If
                        ' Empty values are never written, so cells already in a template stay
                        ' untouched.
                        If Not s = "" Then
                            nRow = htFldTitles(pApField.TagName)
                            ' A field with no entry in htFldTitles converts to 0. It then gets
                            ' index 0 and is dropped by the check that both indexes are greater
                            ' than 0.
                            If nRow >= 0 Then
                                If bFldAsRow Then
                                    nCol = nRow
                                    nColX = nRowX
                                Else
                                    nCol = nRowX
                                    nColX = nRow
                                End If
                            Else
                                ' A negative running position means a fixed cell, which each
                                ' record overwrites with its own value.
                                Try
                                    nCol = htRows(pApField.TagName)
                                    nColX = htColumns(pApField.TagName)
                                Catch ex As Exception
                                    nCol = 2
                                    nColX = 2
                                End Try
                            End If
                            If (nCol > 0) And (nColX > 0) Then
                                ' A numeric text with a FORMAT entry is written as formatted text.
                                ' For example, "3.14159" with "0.00" is written as "3.14".
                                If IsNumeric(s) Then
                                    sFormat = GetFormat(htFormats, pApField.TagName)
                                    If Not sFormat = "" Then
                                        Wks.Cells(nCol, nColX).Value = Format(CDbl(s), sFormat)
                                    Else
                                        Wks.Cells(nCol, nColX).Value = s
                                    End If
                                Else
                                    Wks.Cells(nCol, nColX).Value = s
                                End If
                            End If
                        End If
                    Next

                    ' Advances to the next record's row or column. For example, with bFldAsRow,
                    ' RECINDEX 2 and FLDINDEX 3, the header goes to cell (3,2) and the first
                    ' record to (3,3).
                    nRowX = nRowX + 1
                    pRow = pCursor.NextRow
                    i = i + 1
                    ApConfig.apProgMgr.SetMsg("Exporting " & i & " of " & nCnt & " records -> " & Wks.Name)
                Loop
                ' The CODE2RUN macro runs only when the requested workbook and sheet opened and
                ' both FLDASROW and RECINDEX were read. The workbook is left open in Excel.
                s = htParams("CODE2RUN")
                If Not s = "" And Not bSaveAs Then
                    Try
                        xlApp.Run(s)
                    Catch ex As Exception
                        ApConfigBasic.ShowMsg("ExportCursor2Excel: " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
                    End Try
                End If
            End If

        Catch ex As Exception
            ApConfigBasic.ShowMsg("From ExportCursor2Excel:" & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored format for the key. A missing key gives Nothing, which callers compare as
    ''' equal to "".
    ''' </summary>
    Public Shared Function GetFormat(ByVal htFormats As Hashtable, ByVal sKey As String) As String
        Try
            GetFormat = htFormats(sKey)
        Catch ex As Exception
            GetFormat = ""
        End Try
    End Function

    ''' <summary>
    ''' A missing key converts to 0, not -1. The -1 is returned only when the stored value cannot be
    ''' converted.
    ''' </summary>
    Public Function GetRowIndex(ByVal htRows As Hashtable, ByVal sKey As String) As Integer
        Try
            GetRowIndex = htRows(sKey)
        Catch ex As Exception
            GetRowIndex = -1
        End Try
    End Function

    ''' <summary>
    ''' Like GetRowIndex, a missing key gives 0 and a value that cannot be converted gives -1.
    ''' </summary>
    Public Function GetColIndex(ByVal htCols As Hashtable, ByVal sKey As String) As Integer
        Try
            GetColIndex = htCols(sKey)
        Catch ex As Exception
            GetColIndex = -1
        End Try
    End Function

    ''' <summary>
    ''' Reads placement from the field's AdditionalParams, parsed as ";"-separated KEY=VALUE pairs.
    ''' FLDINDEX takes priority, and ROW and COL are read only when FLDINDEX cannot be converted.
    ''' For example, "ROW=5;COL=2;FORMAT=0.00" gives nFldIndex -1, nRow 5, nCol 2 and returns True.
    ''' </summary>
    Public Shared Function GetExcelParams(ByVal pApField As ApFramework9.ApField, ByRef nFldIndex As Integer, ByRef nRow As Integer, ByRef nCol As Integer, ByRef sFormat As String) As Boolean
        Dim dtStart As Long = Date.Now.Ticks
        GetExcelParams = False
        Try
            Dim sAttr As String
            nFldIndex = -1
            nCol = -1 ' try to see if xl field should be same as apfield
            nRow = -1
            sFormat = ""
            With pApField
                Dim pDCol As ApFramework9.dCollection
                pDCol = .GetAdditionalParams("", ";", "=", False)
                sFormat = pDCol.GetValueString("FORMAT")
                sAttr = pDCol.GetValueString("FLDINDEX")
                Try
                    nFldIndex = CInt(sAttr)
                Catch ex As Exception
                    nFldIndex = -1
                End Try
                Try
                    ' If ROW converts but COL does not, both are reset to -1, so a half-defined
                    ' fixed cell is never used.
                    If nFldIndex < 0 Then
                        sAttr = pDCol.GetValueString("ROW")
                        nRow = CInt(sAttr)
                        sAttr = pDCol.GetValueString("COL")
                        nCol = CInt(sAttr)
                    End If
                Catch ex As Exception
                    nCol = -1
                    nRow = -1
                End Try
                ' Returns True when any of the three positions was set, and False when the field
                ' has no placement.
                GetExcelParams = Not ((nFldIndex = -1) And (nCol = -1) And (nRow = -1))
            End With
        Catch ex As Exception
            GetExcelParams = False
        End Try
    End Function

    ''' <summary>
    ''' Merges parameters into a new table. The layer's own AdditionalParams are added first, and
    ''' keys from htParams are added only when missing, so layer values win. For example, layer
    ''' "EXCELWORKSHEET=Roads" with global EXCELWORKSHEET and EXCELVISIBLE=0 gives Roads and 0.
    ''' </summary>
    Public Shared Function GetHtParamsLocal(ByVal pApLayer As ApFramework9.ApLayer, ByVal htParams As Hashtable) As Hashtable
        Dim dtStart As Long = Date.Now.Ticks
        Dim htParamsLocal As New Hashtable
        Try
            Dim dCol As ApFramework9.dCollection
            Dim pDE As DictionaryEntry
            dCol = pApLayer.GetAdditionalParams("", ";", "=", False)
            If Not dCol Is Nothing Then
                Dim ky As Object
                For Each ky In dCol.ReturnKeys
                    Dim sKey As String = CStr(ky)
                    ' A key repeated in the layer's parameters makes Add throw. The error is
                    ' logged, and the partial table comes back without the global parameters.
                    htParamsLocal.Add(sKey, dCol.GetValueString(sKey))
                Next
            End If
            If Not htParams Is Nothing Then
                Dim Enumerator2 As System.Collections.IDictionaryEnumerator = htParams.GetEnumerator()
                Do While Enumerator2.MoveNext()
                    pDE = CType(Enumerator2.Current, DictionaryEntry)
                    Dim sKey As String = pDE.Key
                    If Not htParamsLocal.ContainsKey(sKey) Then
                        htParamsLocal.Add(pDE.Key, pDE.Value)
                    End If
                Loop
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("getHTParamsLocal, " & ex.ToString, False, -1, True)
        End Try
        Return htParamsLocal
    End Function

    ''' <summary>
    ''' Shows the strings in a modal list dialog owned by the application window, or by no window
    ''' when pApp is Nothing. It preselects the last entry equal to selectedItem, otherwise the
    ''' first. It returns the chosen string, or "" on cancel or on any error, such as a Nothing
    ''' list.
    ''' </summary>
    Public Shared Function GetInputFromList(ByVal strArray As ArrayList, Optional ByVal sMsg As String = "This list", Optional ByVal pApp As IApplication = Nothing, Optional ByVal selectedItem As String = "") As String
        Dim Flag As Boolean
        Dim hWnd As Long
        Dim nItem, listCount As Integer
        GetInputFromList = ""
        Dim listDialog As IListDialog
        nItem = 0
        Try
            If Not pApp Is Nothing Then
                hWnd = pApp.hWnd
            Else
                hWnd = 0
            End If
            listCount = strArray.Count
            If listCount >= 0 Then
                listDialog = New ListDialog
                Dim j As Integer
                For j = 0 To listCount - 1
                    s = strArray(j)
                    If s = selectedItem Then
                        nItem = j
                    End If
                    listDialog.AddString(s)
                Next j

                ' Choice is an index into the dialog's list, which was filled in the same order as
                ' strArray, so it indexes strArray directly.
                Flag = listDialog.DoModal(sMsg, nItem, hWnd)
                If Flag Then
                    GetInputFromList = strArray(listDialog.Choice)
                End If
            End If
        Catch ex As Exception
            GetInputFromList = ""
        End Try
    End Function

    ''' <summary>
    ''' Resets the vector, raster and time-series locations to the DEFAULTLOCATION resource for one
    ''' application node, or for each node in arAppNodes. The reset is done once at application
    ''' level (empty element name) and once per map element in the document.
    ''' </summary>
    Public Shared Sub ResetDefaultLocation(ByVal pApp As IApplication, ByVal pApProgMgr As ApFramework9.ApProgWorkMgr, Optional ByVal sConfigName As String = "All Applications", Optional ByVal arAppNodes As ArrayList = Nothing)
        'We don't want to reset the default locations of vector, raster, time-series datainto hydroconfig
        'it should be from appconfig; in other words, a node in funtionconfig won't change the appconfig
        'only appconfig will change that; and appconfig's node will be include all stream-routing apps
        Dim dtStart As Long = Date.Now.Ticks
        ' The document is read before the Try, so a Nothing pApp raises an error to the caller
        ' instead of being logged.
        Dim pDoc As IMxDocument = pApp.Document
        Dim k As Integer, j As Integer
        Dim pMap As IMap
        Dim val As String, sDefaultLocation As String
        ' An empty name falls back to "HydroConfig". "All Applications" loops over arAppNodes
        ' instead; with arAppNodes Nothing nothing is reset and the error is logged.
        If sConfigName = "" Then sConfigName = "HydroConfig"
        Try
            If Not pApProgMgr Is Nothing Then
                sDefaultLocation = pApProgMgr.GetResString(ApFramework9.ApKeyConstants.DEFAULTLOCATION)
                If sConfigName.Equals("All Applications") Then
                    For j = 0 To arAppNodes.Count - 1
                        sConfigName = arAppNodes(j)
                        pApProgMgr.SetVectorLocation(sConfigName, sDefaultLocation, "")
                        pApProgMgr.SetRasterLocation(sConfigName, sDefaultLocation, "")
                        pApProgMgr.SetTimeSeriesLocation(sConfigName, sDefaultLocation, "")
                        ' Every map in the document gets its own element-level entry under the
                        ' same node, using the element name returned for that map.
                        For k = 0 To pDoc.Maps.Count - 1
                            pMap = pDoc.Maps.Item(k)
                            val = pApProgMgr.pUtils.GetMapElementName(pDoc, pMap.Name, Nothing)
                            pApProgMgr.SetVectorLocation(sConfigName, sDefaultLocation, val)
                            pApProgMgr.SetRasterLocation(sConfigName, sDefaultLocation, val)
                            pApProgMgr.SetTimeSeriesLocation(sConfigName, sDefaultLocation, val)
                        Next
                    Next
                Else
                    pApProgMgr.SetVectorLocation(sConfigName, sDefaultLocation, "")
                    pApProgMgr.SetRasterLocation(sConfigName, sDefaultLocation, "")
                    pApProgMgr.SetTimeSeriesLocation(sConfigName, sDefaultLocation, "")
                    For k = 0 To pDoc.Maps.Count - 1
                        pMap = pDoc.Maps.Item(k)
                        val = pApProgMgr.pUtils.GetMapElementName(pDoc, pMap.Name, Nothing)
                        pApProgMgr.SetVectorLocation(sConfigName, sDefaultLocation, val)
                        pApProgMgr.SetRasterLocation(sConfigName, sDefaultLocation, val)
                        pApProgMgr.SetTimeSeriesLocation(sConfigName, sDefaultLocation, val)
                    Next
                End If
            Else
                ApConfigBasic.ShowMsg("apframework9 is not loaded.", MsgBoxStyle.OkOnly, "Reset Target Locations", False, -1)
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("ApNFunctions.ResetDefaultLocation, " & ex.ToString, False, -1, True)
        End Try
    End Sub
End Class
