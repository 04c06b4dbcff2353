' Creates and fills geodatabase classes and converts supporting structures. It builds an output
' feature class modeled on an input one, renaming and dropping fields as directed by a parameter
' collection, and it loads a point feature class from a table's rows using two coordinate columns.
' It also builds WinForms tree views from MSXML nodes by recursion, and copies nodes between MSXML
' and System.Xml by reserializing their XML. Further helpers retry stopping an edit session, add
' object IDs to selection sets, and turn coded-value and range domains into hashtables. The shared
' apProgMgr object supplies the utilities, the XML attribute lookup and the progress messages, so
' CopyFeatureClassRoot and any tree build that uses a display field depend on it being set.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display

Imports ApFramework9

Partial Public Class ApConfig
    Inherits ApConfigG

#Region " Class Property"

#End Region

#Region " Class Functions"

    ''' <summary>
    ''' Returns the feature class named by TONAME in pWorkspace if it already exists, and leaves its
    ''' structure untouched in that case. Otherwise it creates the class from the input's fields
    ''' after applying the TRNFIELDS renames and the cExcludedFields deletions. If anything throws
    ''' before the class is opened or created, the error is shown in a message box and Nothing is
    ''' returned.
    ''' </summary>
    Public Shared Function CopyFeatureClassRoot(ByVal pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                   ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, _
                                   ByVal bExist As Boolean, _
                                   ByVal dParams As dCollection, _
                                   ByVal cExcludedFields As ApFields, _
                                   Optional ByVal pSpRefIn As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing) As ESRI.ArcGIS.Geodatabase.IFeatureClass

        Dim pLayerFields As TrnFields
        Dim pLayerField As TrnField
        Dim cApField As ApField
        Dim sCfgKey As String
        Dim pOutFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim findex As Long
        Dim pOrigFld As ESRI.ArcGIS.Geodatabase.IField
        Dim pNewFld As ESRI.ArcGIS.Geodatabase.IFieldEdit
        Dim iPrec As Integer
        Dim pOutFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim pfldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
        Dim sFdsName As String
        Dim pOutFDS As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pCreateFDS As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim pOutClone As IClone
        Dim pInFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim pSpatialReference As ISpatialReference = Nothing
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pUtils As ApFramework9.ApUtilsGen
        Dim sClsName As String

        Try

            pUtils = apProgMgr.pUtils '9.9.2.87 make sure pUtil is instanaciated in the main apProgMgr, 
            'since pUtils is subsequently passed around
            If Not dParams Is Nothing Then
                ' TRNFIELDS holds FromField/ToField pairs, and CONFIGKEYWORD is later handed to
                ' CreateFeatureClass as its configuration keyword.
                pLayerFields = dParams.GetValue("TRNFIELDS")
                If pSpRefIn Is Nothing Then
                    pSpRefIn = dParams.GetValue("SPATIALREF") 'normally NOT provided in the first place
                End If

                sClsName = dParams.GetValueString("TONAME")
                sFdsName = dParams.GetValueString("FDNAME")
                sCfgKey = dParams.GetValueString("CONFIGKEYWORD")
            End If

            ' With no TONAME, or with no dParams at all, the input's alias becomes the output
            ' name. For example, alias "Parcels" makes the code open or create "Parcels".
            If sClsName = "" Then sClsName = pFeatureClass.AliasName
            pFeatureWorkspace = pWorkspace

            ' Renames and exclusions apply only on the create path below. An existing class is
            ' returned as found.
            pOutFClass = pUtils.OpenFeatureClass(pWorkspace, sClsName)
            If pOutFClass Is Nothing Then
                bExist = False
                pOutClone = pFeatureClass.Fields
                ' Renames are applied to this clone, not to the input class's own fields
                ' collection.
                pOutFields = pOutClone.Clone

                'MAKE any field name changes
                If Not pLayerFields Is Nothing Then

                    For Each pLayerField In pLayerFields
                        'for each of the fields in the metadata table entries for the designated layer find 
                        'out what field was mapped to it

                        findex = pOutFields.FindField(pLayerField.FromField)
                        ' A mapping whose FromField is not in the input fields is skipped without
                        ' notice. So is a mapping whose two names are equal.
                        If findex >= 0 Then
                            pOrigFld = pOutFields.Field(findex)
                            If pLayerField.FromField <> pLayerField.ToField Then
                                ' Viewing the field through IFieldEdit allows it to be renamed in
                                ' place inside the cloned collection. Both its name and its alias
                                ' become ToField.
                                pNewFld = pOrigFld
                                'Rename the field name to the name IN THE METADATA
                                'do this only if the name is different and 'frmfld' is different than 'fld'
                                pNewFld.AliasName = pLayerField.ToField
                                pNewFld.Name = pLayerField.ToField
                            End If
                        End If
                    Next

                End If

                'Users configuration may want to exclude some fields from the final structure
                'a list of fields to be excluded from the final structure is passed in cExcludedFields
                pOutClone = pOutFields
                If Not cExcludedFields Is Nothing Then
                    'There are fields to be excluded from the final field collection
                    If cExcludedFields.Count > 0 Then

                        ' Exclusions run on a second clone and look fields up after renaming, so
                        ' an excluded name must be the new name, not the original. Each ApField's
                        ' index is overwritten with the lookup result, which is -1 when the field
                        ' is absent.
                        pFields = pOutClone.Clone
                        pfldsEdit = pFields
                        For Each cApField In cExcludedFields
                            cApField.index = pFields.FindField(cApField.Name)
                            If cApField.index >= 0 Then
                                pOrigFld = pFields.Field(cApField.index)
                                ' The delete is by field object, and each later exclusion finds
                                ' its field by name again. Index shifts caused by earlier
                                ' deletions therefore do not matter.
                                pfldsEdit.DeleteField(pOrigFld)
                            End If
                        Next
                    End If

                End If
                'Finally prepare an output field collection in which fields have been renamed and select
                'fields excluded as per the configuration file
                If pFields Is Nothing Then pFields = pOutClone.Clone

                'create the featureclass
                bExist = False
                ' The new class takes its CLSID, extension CLSID, feature type and shape field
                ' name from the input class.
                pOutFClass = pFeatureWorkspace.CreateFeatureClass( _
                sClsName, pFields, pFeatureClass.CLSID, pFeatureClass.EXTCLSID _
                , pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, sCfgKey)

            Else
                bExist = True
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        Return pOutFClass
    End Function


    ''' <summary>
    ''' Adds one new feature to pFC for each row of pTable, copying attributes whose names match and
    ''' building a point shape from the X/Y columns. It returns the table's row count, not the
    ''' number stored, or -1 if an exception escapes the loop.
    ''' </summary>
    Public Shared Function CopyTable2FC(ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal bDeleteExistingRecords As Boolean, ByVal ShapeXFld As String, ByVal ShapeYFld As String, ByVal htParams As Hashtable) As Integer
        Dim wsTableCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        Dim nTimeStart As Long = System.DateTime.Now.Ticks
        Dim htFldMap As New Hashtable
        Try
            If htParams Is Nothing Then htParams = New Hashtable

            If bDeleteExistingRecords Then
                ' Viewed as an ITable, DeleteSearchedRows with no filter removes every existing
                ' feature before the copy begins.
                Dim oFTable As ESRI.ArcGIS.Geodatabase.ITable = pFC
                oFTable.DeleteSearchedRows(Nothing)
            End If

            Dim i, preDestFdIndex As Integer
            Dim xFldIdx, yFldIdx As Integer
            Dim pSourceFld, pDestFld As ESRI.ArcGIS.Geodatabase.IField
            Dim nRec As Integer, nRecCtr As Integer
            Dim pNewRow As ESRI.ArcGIS.Geodatabase.IFeature
            Dim pRowSourcefld As ESRI.ArcGIS.Geodatabase.IField

            Dim pRow As ESRI.ArcGIS.Geodatabase.IRow
            Dim pSourceFields, pDestFields As ESRI.ArcGIS.Geodatabase.IFields

            Dim nMaxColCount As Integer

            xFldIdx = pTable.Fields.FindField(ShapeXFld)
            yFldIdx = pTable.Fields.FindField(ShapeYFld)
            pSourceFields = pTable.Fields
            pDestFields = pFC.Fields
            nMaxColCount = pTable.Fields.FieldCount()

            ' Maps each destination field name to its index when a source field has the same name.
            ' OID and geometry fields are left out, because the OID is managed by the geodatabase
            ' and the shape comes from X/Y. For example, source "NAME" with destination "NAME" at
            ' index 5 gives the entry "NAME"→5.
            For i = 0 To nMaxColCount - 1
                pSourceFld = pSourceFields.Field(i)
                preDestFdIndex = pDestFields.FindField(pSourceFld.Name)
                If preDestFdIndex >= 0 Then
                    pDestFld = pDestFields.Field(preDestFdIndex)
                    If pDestFld.Type <> esriFieldType.esriFieldTypeOID And pDestFld.Type <> esriFieldType.esriFieldTypeGeometry Then
                        htFldMap.Add(pDestFld.Name, preDestFdIndex)
                    End If
                End If
            Next

            ' The total count feeds the progress text and the return value.
            nRec = pTable.RowCount(Nothing)
            nRecCtr = 0

            'CHANGE to streamline 'Processing
            wsTableCursor = pTable.Search(Nothing, False)
            Dim xCoord, yCoord As Double
            ' The cursor is opened non-recycling, so each NextRow yields a separate row object.
            pRow = wsTableCursor.NextRow()
            Dim nShapeCopiedCtr As Integer = 0

            Dim ptOfInterest As IPoint
            Dim ipnt As Integer

            While Not (pRow Is Nothing)
                ' DoEvents lets the UI repaint progress messages during a long copy.
                System.Windows.Forms.Application.DoEvents()
                nRecCtr += 1
                ' A feature is created for every source row, before its values are known.
                pNewRow = pFC.CreateFeature

                'create new feature and copy attributes
                For ipnt = 0 To nMaxColCount - 1
                    pRowSourcefld = pTable.Fields.Field(ipnt)
                    If htFldMap.ContainsKey(pRowSourcefld.Name) Then
                        ' A value that cannot be assigned, for example because of a type or length
                        ' mismatch, is dropped, and the rest of the row still copies.
                        Try
                            pNewRow.Value(htFldMap.Item(pRowSourcefld.Name)) = pRow.Value(ipnt)
                        Catch ex As Exception

                        End Try

                    End If
                Next


                ' Shapes are built only when both coordinate columns exist. If either value fails
                ' to convert to Double (for instance a null), the feature keeps no shape and the
                ' shape counter does not advance.
                If xFldIdx >= 0 And yFldIdx >= 0 Then
                    Try
                        xCoord = pRow.Value(xFldIdx)
                        yCoord = pRow.Value(yFldIdx)

                        ptOfInterest = New ESRI.ArcGIS.Geometry.Point
                        ptOfInterest.X = xCoord
                        ptOfInterest.Y = yCoord

                        pNewRow.Shape = ptOfInterest
                        nShapeCopiedCtr += 1
                    Catch ex As Exception
                        ptOfInterest = Nothing
                    End Try

                End If
                ' For example, "Processing 3 of 10 recs, 2 shapes added."
                s = "Processing " & CStr(nRecCtr) & " of " & CStr(nRec) & " recs, " & CStr(nShapeCopiedCtr) & " shapes added."

                If Not apProgMgr Is Nothing Then
                    apProgMgr.SetMsg(s)
                End If

                Try
                    ' A failed Store is reported through the progress message, and the loop moves
                    ' on to the next row.
                    pNewRow.Store()
                Catch ex As Exception

                    If Not apProgMgr Is Nothing Then
                        s = "Processing " & CStr(nRecCtr) & " of " & CStr(nRec) & " recs. err:" & ex.ToString
                        apProgMgr.SetMsg(s)
                    End If
                End Try

                pRow = wsTableCursor.NextRow()

            End While
            ' The final progress text is placed in htParams under C_RETURNMSG for the caller to
            ' read.
            ApConfigBasic.HashtableAddValue(htParams, C_RETURNMSG, s, False)
            CopyTable2FC = nRec

        Catch ex As Exception
            MsgBox(ex.ToString)
            CopyTable2FC = -1
        Finally
            If Not wsTableCursor Is Nothing Then
                ' Releasing the cursor's COM reference in Finally happens on success and failure
                ' alike, rather than waiting for garbage collection.
                Marshal.ReleaseComObject(wsTableCursor)
                wsTableCursor = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Returns the text after the last period, or the whole name when there is none. For example,
    ''' "db.owner.Roads": InStrRev gives 9, the length is 14, and Right(…, 5) gives "Roads".
    ''' </summary>
    Public Shared Function GetLayerBaseName(ByVal sName As String) As String
        Dim lastPeriod As String

        lastPeriod = InStrRev(sName, ".")
        If lastPeriod > 0 Then
            sName = Right(sName, Len(sName) - lastPeriod)
        End If
        Return sName
    End Function


    ''' <summary>
    ''' Splits the comma-separated exclude and skip lists and delegates to the array overload. An
    ''' empty string leaves the matching array as Nothing. Skip names are not trimmed, so a space
    ''' after a comma becomes part of the name.
    ''' </summary>
    Public Shared Sub addNode2TreeView(ByRef oTreeView As System.Windows.Forms.TreeView, _
                    ByRef oElem As MSXML2.IXMLDOMNode, ByRef oTreeNode As System.Windows.Forms.TreeNode, _
                    ByVal sExclude As String, _
                    Optional ByVal DisplayField As String = "TagName", _
                    Optional ByVal sSkipNodeNames As String = "")
        Dim arSkipNodeNames() As String
        Dim arExclude() As String
        If sExclude <> "" Then
            arExclude = sExclude.Split(",")
        End If
        If sSkipNodeNames <> "" Then
            arSkipNodeNames = sSkipNodeNames.Split(",")
        End If
        addNode2TreeView(oTreeView, oElem, oTreeNode, arExclude, DisplayField, arSkipNodeNames)
    End Sub

    ''' <summary>
    ''' Recursively mirrors an XML element and its children as tree nodes. A call with no parent
    ''' node adds a top-level node, and each later call adds a child under its parent. An element
    ''' named in arSkipNodeNames gets no node of its own, so its children attach directly to the
    ''' parent. A child matching arExclude is dropped together with its whole subtree.
    ''' </summary>
    Public Shared Sub addNode2TreeView(ByRef oTreeView As System.Windows.Forms.TreeView, _
                    ByRef oElem As MSXML2.IXMLDOMNode, Optional ByRef oTreeNode As System.Windows.Forms.TreeNode = Nothing, _
                    Optional ByVal arExclude() As String = Nothing, _
                    Optional ByVal DisplayField As String = "TagName", _
                    Optional ByVal arSkipNodeNames() As String = Nothing)

        Dim bOkToAdd As Boolean = False
        Dim bSkipElement As Boolean = False
        Dim i As Long
        Dim j As Integer
        Dim oNode As System.Windows.Forms.TreeNode
        Dim oNodeList As MSXML2.IXMLDOMNodeList
        Dim oAttr As MSXML2.IXMLDOMAttribute
        Dim sTag As String
        Dim sVal As String
        Dim sCaption As String
        Dim oAttrs As MSXML2.IXMLDOMNamedNodeMap

        Dim sSkipElement As String
        ' The skip list is not checked for the root element.
        If oTreeNode Is Nothing Then
            If DisplayField = "" Then
                sCaption = oElem.nodeName
            Else
                sCaption = apProgMgr.pXMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                If sCaption = "" Then sCaption = oElem.nodeName
            End If

            oNode = oTreeView.Nodes.Add(sCaption)
        Else

            'We need to evaluate the items in the array to skip adding that is it is not to be included in the tree
            If Not arSkipNodeNames Is Nothing Then
                If arSkipNodeNames.Length > 0 Then
                    For Each sSkipElement In arSkipNodeNames
                        If oElem.nodeName = sSkipElement Then
                            bSkipElement = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not bSkipElement Then
                ' The parent's text is only a placeholder, replaced by the computed caption
                ' further down.
                oNode = oTreeNode.Nodes.Add(oTreeNode.Text)
            Else
                oNode = oTreeNode
            End If
        End If

        If Not oElem Is Nothing Then


            If Not bSkipElement Then

                oAttrs = oElem.attributes
                If Not oAttrs Is Nothing Then
                    If oAttrs.length > 0 Then
                        sTag = ""
                        sVal = ""
                        ' Looks for the "TagName" attribute (kept in sVal) and the "Name"
                        ' attribute (kept in sTag), stopping once both are found.
                        For Each oAttr In oAttrs
                            If oAttr.name = "TagName" Then
                                sVal = oAttr.value
                            ElseIf oAttr.name = "Name" Then
                                sTag = oAttr.value
                            End If
                            If sVal <> "" And sTag <> "" Then Exit For
                        Next
                    End If
                End If
                ' Without a display field the caption is the node name plus the attributes. For
                ' example, Layer with TagName="roads" and Name="Roads" gives "Layer
                ' (roads,Roads)". With only Name it gives "Layer(Roads)", and Name is omitted when
                ' it equals TagName.
                If DisplayField = "" Then
                    If sVal = "" Then
                        sTag = oElem.nodeName & IIf(sTag = "" Or sTag = sVal, "", "(" & sTag & ")")
                    Else
                        sTag = oElem.nodeName & " (" & sVal & IIf(sTag = "" Or sTag = sVal, ")", "," & sTag & ")")
                    End If
                Else
                    ' With a display field, that attribute's value (or the node name when it is
                    ' empty) leads the caption, and parentheses always follow, even when they are
                    ' empty as in "X ()".
                    sCaption = apProgMgr.pXMLMgr.GetAttributeValue(oElem, DisplayField, Nothing)
                    If sCaption = "" Then sCaption = oElem.nodeName
                    sTag = sCaption & " (" & sVal & IIf(sTag = "" Or sTag = sVal, ")", "," & sTag & ")")

                End If

            End If
            If Not oNode Is Nothing Then
                If Not bSkipElement Then
                    oNode.Text = sTag
                    ' The Tag keeps the source MSXML node on the tree node.
                    oNode.Tag = oElem
                End If
                oNodeList = oElem.childNodes
                ' Child nodes of every type are visited, text and comment nodes included, unless
                ' their names are excluded, e.g. "#text".
                For i = 0 To oNodeList.length - 1

                    bOkToAdd = True
                    If Not arExclude Is Nothing Then
                        For j = 0 To arExclude.Length - 1
                            ' sTag is reused here as the exclude entry, but only after the caption
                            ' has already been stored.
                            sTag = Trim(arExclude(j))
                            ' An entry ending in "*" excludes by prefix, so "Feat*" drops
                            ' "Feature" and "FeatureClass". Any other entry needs an exact name
                            ' match.
                            If sTag.EndsWith("*") Then
                                'wild card checking
                                If oNodeList.item(i).nodeName.StartsWith(sTag.Substring(0, sTag.Length - 1)) Then
                                    bOkToAdd = False
                                    Exit For
                                End If
                            ElseIf oNodeList.item(i).nodeName = sTag Then
                                bOkToAdd = False
                                Exit For
                            End If
                        Next
                    End If
                    If bOkToAdd Then
                        addNode2TreeView(oTreeView, oNodeList.item(i), oNode, arExclude, DisplayField, arSkipNodeNames)
                    End If
                Next
            End If
        End If
    End Sub

    '7.3.7 http://forums.esri.com/Thread.asp?c=93&f=1705&t=136560
    Public Shared Function XMLNodeFromIXMLNode(ByVal pXMLNode As MSXML2.IXMLDOMNode) As System.Xml.XmlNode
        ' Serializes the MSXML node and parses that text into a new XmlDocument, so the result is
        ' a copy and edits to it do not reach the source. Setting XmlResolver to Nothing stops
        ' external resources from being resolved. The node is then selected by its own name as the
        ' document element, and any parse or selection error returns Nothing.
        Try
            Dim pXMLDoc As New System.Xml.XmlDocument 'This is .NET
            pXMLDoc.XmlResolver = Nothing
            pXMLDoc.LoadXml(pXMLNode.xml)
            Dim pTemp As System.Xml.XmlNode = pXMLDoc.SelectSingleNode(pXMLNode.nodeName)
            XMLNodeFromIXMLNode = pTemp
        Catch ex As Exception
            XMLNodeFromIXMLNode = Nothing
        End Try
    End Function

    'Provides a DOMDocument for XML subnode so that all related tools can be used
    Public Shared Function XMLNodeToIXMLNode(ByVal pXMLNode As System.Xml.XmlNode) As MSXML2.IXMLDOMNode
        ' Does the reverse conversion into a fresh MSXML DOMDocument. Loading is synchronous so
        ' the document is complete before selectSingleNode runs, and external resources are not
        ' resolved. The returned node belongs to the new document, and any failure returns
        ' Nothing.
        Try
            Dim pXMLDoc As New MSXML2.DOMDocument
            pXMLDoc.async = False
            pXMLDoc.resolveExternals = False

            Dim sXML As String = pXMLNode.OuterXml
            pXMLDoc.loadXML(sXML)
            Return pXMLDoc.selectSingleNode(pXMLNode.Name)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Calls stopEditor up to nTry times, sleeping between attempts. nTry is forced into 1–10, with
    ''' 0 or less becoming 2, and the sleep into 1–5000 ms, with 0 or less becoming 500. For
    ''' example, nTry=0 with a sleep of 20000 gives 2 attempts and 5000 ms waits. The result is
    ''' False only when an exception occurs, not when every attempt returns False.
    ''' </summary>
    Public Shared Function tryToStopEditor(ByRef pWorkspace As IWorkspace, ByVal bSave As Boolean, ByVal sMsg As String, Optional ByVal nTry As Integer = 2, Optional ByVal nSleepIntervel As Integer = 500) As Boolean
        tryToStopEditor = True
        Try
            Dim ixTry As Integer
            If nTry <= 0 Then nTry = 2
            If nTry > 10 Then nTry = 10
            If nSleepIntervel <= 0 Then nSleepIntervel = 500
            If nSleepIntervel > 5000 Then nSleepIntervel = 5000

            For ixTry = 1 To nTry
                ' With an empty sMsg the message depends on bSave: "Editing Saved." or "Editing
                ' Aborted.".
                If stopEditor(pWorkspace, bSave, IIf(sMsg <> "", sMsg, IIf(bSave, "Editing Saved.", "Editing Aborted."))) Then Exit For
                System.Threading.Thread.Sleep(nSleepIntervel)
            Next
        Catch ex As Exception
            tryToStopEditor = False
        End Try
    End Function

    ''' <summary>
    ''' Without a selection set, one is created from pFC with pQF, and it starts empty by default.
    ''' Each ID is then added after CInt. A non-numeric ID, or a Nothing array, throws inside the
    ''' Try, so adding stops there and the partly filled set is returned.
    ''' </summary>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, ByVal aOIDs() As String, ByVal pSelectionSet As ISelectionSet, Optional ByVal pQF As IQueryFilter = Nothing, Optional ByVal SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid, Optional ByVal SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ISelectionSet
        'first make sure that selectionset is in place
        Try
            Dim sAoid As String
            If pSelectionSet Is Nothing Then
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, CType(pFC, ESRI.ArcGIS.Geodatabase.IDataset).Workspace)
            End If
            For Each sAoid In aOIDs
                pSelectionSet.Add(CInt(sAoid))
            Next
        Catch ex As Exception

        End Try
        Return pSelectionSet
    End Function
    ''' <summary>
    ''' Same as the string overload, but the IDs are added without conversion.
    ''' </summary>
    Public Shared Function UpdateSelectionSet(ByVal pFC As IFeatureClass, ByVal aOIDs() As Integer, ByVal pSelectionSet As ISelectionSet, Optional ByVal pQF As IQueryFilter = Nothing, Optional ByVal SelType As esriSelectionType = esriSelectionType.esriSelectionTypeHybrid, Optional ByVal SelOption As esriSelectionOption = esriSelectionOption.esriSelectionOptionEmpty) As ISelectionSet
        'first make sure that selectionset is in place
        Try
            Dim nOid As Integer
            If pSelectionSet Is Nothing Then
                pSelectionSet = pFC.Select(pQF, SelType, SelOption, CType(pFC, ESRI.ArcGIS.Geodatabase.IDataset).Workspace)
            End If

            For Each nOid In aOIDs
                pSelectionSet.Add(nOid)
            Next
        Catch ex As Exception

        End Try
        Return pSelectionSet
    End Function

    ''' <summary>
    ''' Maps each code, converted to a string, to its description, reading indexes 0 to CodeCount-1.
    ''' If an Add throws, for example on a duplicate key, the loop stops and the pairs read so far
    ''' are returned.
    ''' </summary>
    Public Shared Function CodedDomain2Hashtable(ByVal pCVDomain As ICodedValueDomain) As Hashtable
        Dim nTimeStart As Long = System.DateTime.Now.Ticks
        Dim htCodeList As New Hashtable
        Dim idx As Long
        Dim sCode As String
        Dim sDescription As String
        Dim nMinVal, nMaxVal As Long
        Try
            nMinVal = 0
            nMaxVal = pCVDomain.CodeCount - 1

            For idx = nMinVal To nMaxVal
                sCode = pCVDomain.Value(idx)
                sDescription = pCVDomain.Name(idx)
                htCodeList.Add(sCode, sDescription)
            Next
        Catch ex As Exception

        End Try
        Return htCodeList
    End Function
    ''' <summary>
    ''' Hands back the range bounds through MinVal and MaxVal and also stores them under K_MIN and
    ''' K_MAX. The bounds are coerced to Long with banker's rounding, so 2.5 becomes 2 and 3.5
    ''' becomes 4.
    ''' </summary>
    Public Shared Function RangeDomain2Hashtable(ByVal pCVDomain As IRangeDomain, ByRef MinVal As Long, ByRef MaxVal As Long) As Hashtable
        Dim htCodeList As New Hashtable

        Try
            MinVal = pCVDomain.MinValue
            MaxVal = pCVDomain.MaxValue
            htCodeList.Add(K_MIN, MinVal)
            htCodeList.Add(K_MAX, MaxVal)

        Catch ex As Exception

        End Try
        Return htCodeList
    End Function

#End Region

End Class
