' Stand-in for the ApFramework9 program manager (outside library of the same family; a host
' extension with the ProgID ApFramework9.ApProgWorkMgr). It loads the parts' XML configuration
' files into one document and answers their settings:
'   ROOT/<config>/ApSettings/<param>                              program parameters
'   ROOT/<config>/ApSettings/ApFunctions/ApFunction[@Name=f]/<p>  function parameters
'   ROOT/<config>/MapViews/<map element>/...                      the same per map
'   ROOT/Default/ApSettings/<param>                               defaults for every config
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports MSXML2

Namespace ApFramework9

    Partial Public Class ApProgWorkMgr
        Implements IExtension

        ''' <summary>The library's resource strings, by ApKeyConstants value.</summary>
        Private Shared ReadOnly ResStrings As New Dictionary(Of Integer, String) From {
            {101, "Title"}, {102, "HelpTopic"}, {103, "MapName"}, {104, "DefaultLocation"}, {105, "Verfy"},
            {106, "VectorLocation"}, {107, "RasterLocation"}, {108, "TimeSeriesLocation"}, {109, "ROOT"},
            {110, "Generic"}, {111, "ApSettings"}, {112, "MapViews"}, {113, "Layers"}, {114, "layer"},
            {115, "ApFields"}, {116, "ApField"}, {117, "TargetLocation"}, {118, "TargetDatasets"},
            {119, "TagName"}, {120, "Name"}, {121, "Alias"}, {122, "Desc"}, {123, "LayerType"},
            {124, "FeatureType"}, {125, "ShapeType"}, {126, "CanCreate"}, {127, "Type"}, {128, "FieldWidth"},
            {129, "Decimals"}, {130, "AllowNull"}, {131, "Null"}, {132, "ApConfig"}, {133, "Default"},
            {134, "ApFunctions"}, {135, "ApFunction"}, {136, "HelpFileName"}, {137, "SchemaDatabaseLocation"},
            {138, "DllPath"}, {139, "DomainName"}, {140, "SubtypeName"}, {141, "HasZ"}, {142, "HasM"},
            {145, "Value"}, {146, "UserForm"}, {147, "UserFormParams"}, {150, "AdditionalParams"},
            {151, "Required"}, {152, "ForInput"}, {153, "ConfigurationIncomplete"}}

        Private m_app As IApplication
        Private ReadOnly m_xmlMgr As New ApXmlMgr
        Private ReadOnly m_utils As New ApUtilsGen
        Private ReadOnly m_utilsSup As New ApUtilsSup

        Public Sub New()
            m_utils.ProgMgr = Me
        End Sub

        Public Property iProgDebug As Short

        Public Property pApp As IApplication
            Get
                Return m_app
            End Get
            Set(ByVal value As IApplication)
                m_app = value
            End Set
        End Property

        Public ReadOnly Property pMxDoc As IMxDocument
            Get
                If m_app Is Nothing Then Return Nothing
                Return CType(m_app.Document, IMxDocument)
            End Get
        End Property

        Public ReadOnly Property pMap As IMap
            Get
                If pMxDoc Is Nothing Then Return Nothing
                Return pMxDoc.FocusMap
            End Get
        End Property

        Public ReadOnly Property pUtils As ApUtilsGen
            Get
                Return m_utils
            End Get
        End Property

        Public ReadOnly Property pUtilsSup As ApUtilsSup
            Get
                Return m_utilsSup
            End Get
        End Property

        Public ReadOnly Property pXMLMgr As ApXmlMgr
            Get
                Return m_xmlMgr
            End Get
        End Property

#Region "IExtension"
        Public ReadOnly Property Name As String Implements IExtension.Name
            Get
                Return "ApProgWorkMgr"
            End Get
        End Property

        ''' <summary>The host starts the extension with its application.</summary>
        Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
            m_app = TryCast(initializationData, IApplication)
        End Sub

        Public Sub Shutdown() Implements IExtension.Shutdown
            m_app = Nothing
        End Sub
#End Region

#Region "Configuration document"
        Public Function GetResString(ByVal key As ApKeyConstants) As String
            Dim s As String = Nothing
            If ResStrings.TryGetValue(CInt(key), s) Then Return s
            Return ""
        End Function

        ''' <summary>
        ''' Loads a configuration file: each child of its ROOT element is put into the manager's
        ''' document (replacing a loaded one of the same name). Returns the name of the file's first
        ''' configuration node other than the default node, the default node's name when the file
        ''' holds only that, and "" when the file cannot be read.
        ''' </summary>
        Public Function LoadXml(ByRef sFileName As String) As String
            Dim fileDoc As New DOMDocument
            If Not fileDoc.load(NativePath(sFileName)) Then Return ""
            Dim fileRoot As IXMLDOMElement = fileDoc.documentElement
            Dim sRoot As String = GetResString(ApKeyConstants.ROOTNODE)
            If fileRoot Is Nothing OrElse fileRoot.nodeName <> sRoot Then Return ""
            Dim doc As DOMDocument = m_xmlMgr.XmlDoc
            If doc.documentElement Is Nothing Then doc.appendChild(doc.createElement(sRoot))
            Dim root As IXMLDOMNode = doc.documentElement
            Dim sDefault As String = GetResString(ApKeyConstants.DEFAULTNODE)
            Dim sFirst As String = ""
            For Each child As IXMLDOMNode In fileRoot.childNodes
                If child.nodeType <> tagDOMNodeType.NODE_ELEMENT Then Continue For
                Dim old As IXMLDOMNode = root.selectSingleNode(child.nodeName)
                If old IsNot Nothing Then root.removeChild(old)
                root.appendChild(child.cloneNode(True))
                If sFirst = "" AndAlso child.nodeName <> sDefault Then sFirst = child.nodeName
            Next
            If sFirst = "" Then sFirst = sDefault
            Return sFirst
        End Function

        Private Shared Function NativePath(ByVal sPath As String) As String
            If IO.Path.DirectorySeparatorChar = "/"c Then Return sPath.Replace("\"c, "/"c)
            Return sPath
        End Function

        ''' <summary>ROOT/config, or ROOT/config/MapViews/element when an element is given.</summary>
        Private Function OwnerNode(ByVal sConfig As String, ByVal sElement As String, ByVal bCreate As Boolean) As IXMLDOMNode
            Dim app As IXMLDOMNode = m_xmlMgr.GetNodeByName(GetResString(ApKeyConstants.ROOTNODE) & "/" & sConfig)
            If app Is Nothing OrElse String.IsNullOrEmpty(sElement) Then Return app
            Dim views As IXMLDOMNode = Child(app, GetResString(ApKeyConstants.MAPVIEWS), bCreate)
            Return Child(views, sElement, bCreate)
        End Function

        Private Function Child(ByVal parent As IXMLDOMNode, ByVal sName As String, ByVal bCreate As Boolean) As IXMLDOMNode
            If parent Is Nothing Then Return Nothing
            Dim n As IXMLDOMNode = m_xmlMgr.GetChildNodeByName(parent, sName, False)
            If n Is Nothing AndAlso bCreate Then n = parent.appendChild(m_xmlMgr.CreateNode(sName))
            Return n
        End Function

        Private Function SettingsNode(ByVal sConfig As String, ByVal sElement As String, ByVal bCreate As Boolean) As IXMLDOMNode
            Return Child(OwnerNode(sConfig, sElement, bCreate), GetResString(ApKeyConstants.PROGPARAMS), bCreate)
        End Function

        ''' <summary>The node of a program parameter of a configuration (or of one of its maps), created when missing.</summary>
        Public Function GetProgramParamNode(ByVal sConfig As String, ByVal sParam As String, Optional ByVal sElement As String = "") As IXMLDOMNode
            Return Child(SettingsNode(sConfig, sElement, True), sParam, True)
        End Function

        ''' <summary>The text of a program parameter; the default node's value when the configuration has none; "" when neither has it.</summary>
        Public Function GetProgramParam(ByVal sConfig As String, ByVal sParam As String) As String
            Dim n As IXMLDOMNode = Child(SettingsNode(sConfig, "", False), sParam, False)
            If n Is Nothing Then n = Child(SettingsNode(GetResString(ApKeyConstants.DEFAULTNODE), "", False), sParam, False)
            If n Is Nothing Then Return ""
            Return n.text
        End Function

        Public Function GetHelpFileName(ByVal sConfig As String) As String
            Return GetProgramParam(sConfig, GetResString(ApKeyConstants.HELPFILENAME))
        End Function

        Public Function GetMapViewsNode(ByVal sConfig As String) As IXMLDOMNode
            Return Child(OwnerNode(sConfig, "", False), GetResString(ApKeyConstants.MAPVIEWS), False)
        End Function

        ''' <summary>The function's node: the map's own when the map has one, else the configuration's.</summary>
        Public Function GetFunctionNode(ByVal sConfig As String, ByVal sFunction As String, Optional ByVal sElement As String = "") As IXMLDOMNode
            Dim sPath As String = GetResString(ApKeyConstants.APFUNCTIONS) & "/" & GetResString(ApKeyConstants.APFUNCTION) & _
                "[@" & GetResString(ApKeyConstants.NAME) & "='" & sFunction & "']"
            Dim n As IXMLDOMNode = Nothing
            If Not String.IsNullOrEmpty(sElement) Then n = m_xmlMgr.GetNodeByName(sPath, SettingsNode(sConfig, sElement, False))
            If n Is Nothing Then
                Dim settings As IXMLDOMNode = SettingsNode(sConfig, "", False)
                If settings IsNot Nothing Then n = m_xmlMgr.GetNodeByName(sPath, settings)
            End If
            Return n
        End Function

        ''' <summary>The function's parameter node; sParam may be a path below the function node
        ''' (for example "HEPTypes/HEPType[@Name='WEIR']").</summary>
        Public Function GetFunctionParamNode(ByVal sConfig As String, ByVal sFunction As String, ByVal sParam As String, Optional ByVal sElement As String = "") As IXMLDOMNode
            Dim f As IXMLDOMNode = GetFunctionNode(sConfig, sFunction, sElement)
            If f Is Nothing Then Return Nothing
            Return m_xmlMgr.GetNodeByName(sParam, f)
        End Function

        Public Function GetFunctionParam(ByRef sConfig As String, ByRef sFunction As String, ByRef sParam As String, Optional ByVal sElement As String = "") As String
            Dim n As IXMLDOMNode = GetFunctionParamNode(sConfig, sFunction, sParam, sElement)
            If n Is Nothing Then Return ""
            Return n.text
        End Function

        ''' <summary>Sets the text of an existing function parameter; False when the function or parameter is missing.</summary>
        Public Function SetFunctionParam(ByVal sConfig As String, ByVal sFunction As String, ByVal sParam As String, ByVal sValue As String, Optional ByVal sElement As String = "") As Boolean
            Dim n As IXMLDOMNode = GetFunctionParamNode(sConfig, sFunction, sParam, sElement)
            If n Is Nothing Then Return False
            n.text = sValue
            Return True
        End Function

        ''' <summary>The XML element name of a map: its name with characters an element name cannot hold replaced.</summary>
        Public Function GetElementName(ByVal map As IMap) As String
            Return ElementName(map.Name)
        End Function

        Friend Shared Function ElementName(ByVal sMapName As String) As String
            Dim sb As New Text.StringBuilder
            For Each c As Char In sMapName.Trim()
                sb.Append(If(Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c OrElse c = "."c, c, "_"c))
            Next
            If sb.Length = 0 OrElse Not (Char.IsLetter(sb(0)) OrElse sb(0) = "_"c) Then sb.Insert(0, "Z")
            Return sb.ToString()
        End Function
#End Region

#Region "Locations"
        Private Function GetLocation(ByVal key As ApKeyConstants, ByVal sConfig As String, ByVal sMapName As String) As String
            Dim sParam As String = GetResString(key)
            Dim s As String = ""
            If Not String.IsNullOrEmpty(sMapName) Then
                Dim n As IXMLDOMNode = Child(SettingsNode(sConfig, ElementName(sMapName), False), sParam, False)
                If n IsNot Nothing Then s = n.text
            End If
            If s = "" Then s = GetProgramParam(sConfig, sParam)
            If s = "" Then s = GetResString(ApKeyConstants.apConfigInComplete)
            Return s
        End Function

        Private Sub SetLocation(ByVal key As ApKeyConstants, ByVal sConfig As String, ByVal sLocation As String, ByVal sElement As String)
            Dim n As IXMLDOMNode = GetProgramParamNode(sConfig, GetResString(key), sElement)
            If n IsNot Nothing Then n.text = sLocation
        End Sub

        ''' <summary>The vector data location of a configuration (the map's own first); the incomplete-configuration string when none is set.</summary>
        Public Function GetVectorLocation(ByVal sConfig As String, Optional ByVal sMapName As String = "") As String
            Return GetLocation(ApKeyConstants.VECTORLOCATION, sConfig, sMapName)
        End Function

        Public Sub SetVectorLocation(ByVal sConfig As String, ByVal sLocation As String, Optional ByVal sElement As String = "")
            SetLocation(ApKeyConstants.VECTORLOCATION, sConfig, sLocation, sElement)
        End Sub

        Public Sub SetRasterLocation(ByVal sConfig As String, ByVal sLocation As String, Optional ByVal sElement As String = "")
            SetLocation(ApKeyConstants.RASTERLOCATION, sConfig, sLocation, sElement)
        End Sub

        Public Sub SetTimeSeriesLocation(ByVal sConfig As String, ByVal sLocation As String, Optional ByVal sElement As String = "")
            SetLocation(ApKeyConstants.TIMESERIESLOCATION, sConfig, sLocation, sElement)
        End Sub
#End Region

#Region "Messages"
        ''' <summary>Shows a progress message in the host's status bar.</summary>
        Public Sub SetMsg(ByVal sMsg As String)
            If m_app IsNot Nothing AndAlso m_app.StatusBar IsNot Nothing Then m_app.StatusBar.Message(0) = sMsg
        End Sub

        Public Function ShowMsgBox(ByVal sMsg As String, Optional ByVal sTitle As String = "") As MsgBoxResult
            Return MsgBox(sMsg, MsgBoxStyle.OkOnly, sTitle)
        End Function
#End Region

#Region "Layers"
        ''' <summary>
        ''' The layer descriptions under a node: each child element is a layer (its attributes Name,
        ''' Alias, Desc, LayerType, ShapeType, AdditionalParams, and its ApFields/ApField children),
        ''' keyed by the attribute named sKeyAttribute.
        ''' </summary>
        Public Function GetApLayers(ByVal node As IXMLDOMNode, Optional ByVal sKeyAttribute As String = "TagName") As ApLayers
            Dim layers As New ApLayers
            If node Is Nothing Then Return layers
            Dim x As ApXmlMgr = m_xmlMgr
            For Each child As IXMLDOMNode In node.childNodes
                If child.nodeType <> tagDOMNodeType.NODE_ELEMENT Then Continue For
                Dim sTag As String = x.GetAttributeValue(child, sKeyAttribute, child.nodeName)
                Dim l As ApLayer = layers.Create(sTag, True, CType(Val(x.GetAttributeValue(child, GetResString(ApKeyConstants.LAYERTYPE), "1")), ApLayerType))
                l.Name = x.GetAttributeValue(child, GetResString(ApKeyConstants.NAME), sTag)
                l.Alias = x.GetAttributeValue(child, GetResString(ApKeyConstants.ALIAS), "")
                l.Desc = x.GetAttributeValue(child, GetResString(ApKeyConstants.DESC), "")
                l.ShapeType = CType(Val(x.GetAttributeValue(child, GetResString(ApKeyConstants.SHAPETYPE), "7")), ESRI.ArcGIS.Geometry.esriGeometryType)
                l.AdditionalParams = x.GetAttributeValue(child, GetResString(ApKeyConstants.ADDITONALPARAMS), "")
                Dim fieldsNode As IXMLDOMNode = x.GetChildNodeByName(child, GetResString(ApKeyConstants.FIELDS), True)
                If fieldsNode IsNot Nothing Then
                    For Each fNode As IXMLDOMNode In fieldsNode.childNodes
                        If fNode.nodeType <> tagDOMNodeType.NODE_ELEMENT Then Continue For
                        Dim sFTag As String = x.GetAttributeValue(fNode, sKeyAttribute, fNode.nodeName)
                        Dim f As ApField = l.Fields.Create(sFTag, 0, CType(Val(x.GetAttributeValue(fNode, GetResString(ApKeyConstants.TYPE), "4")), esriFieldType), _
                            x.GetAttributeValue(fNode, GetResString(ApKeyConstants.ALIAS), ""), x.GetAttributeValue(fNode, GetResString(ApKeyConstants.NAME), sFTag))
                        f.AdditionalParams = x.GetAttributeValue(fNode, GetResString(ApKeyConstants.ADDITONALPARAMS), "")
                        l.Fields.Add(f, f.TagName)
                    Next
                End If
                layers.Add(l, sTag)
            Next
            Return layers
        End Function

        ''' <summary>
        ''' Resolves each layer description against the map named in the parameters (the focus map
        ''' by default): by dataset name, then layer name, then alias; a description with no layer
        ''' is looked for among the map's standalone tables. Field indexes are resolved too. Returns
        ''' a dCollection whose item 0 is the resolved ApLayers, or Nothing with an ApError in item 1
        ''' naming the input layers that are missing.
        ''' </summary>
        Public Function GetApLayersByCollection(ByRef apLayers As ApLayers, ByVal params As dCollection) As dCollection
            Dim result As New dCollection
            Dim missing As New List(Of String)
            Dim map As IMap = pMap
            Dim sMapName As String = If(params Is Nothing, "", params.GetValueString(GetResString(ApKeyConstants.MAPNAME)))
            If sMapName <> "" AndAlso pMxDoc IsNot Nothing AndAlso pMxDoc.Maps IsNot Nothing Then
                For i As Integer = 0 To pMxDoc.Maps.Count - 1
                    If pMxDoc.Maps.Item(i).Name = sMapName Then map = pMxDoc.Maps.Item(i)
                Next
            End If
            ' The configuration's ApLayers (of the configuration node given) name each layer and field by its tag.
            Dim sNode As String = If(params Is Nothing, "", params.GetValueString(GetResString(ApKeyConstants.CONFIGNODENAME)))
            Dim configured As ApLayers = If(sNode = "", Nothing, GetApLayers(Child(SettingsNode(sNode, "", False), "ApLayers", False)))
            If apLayers Is Nothing Then
                missing.Add("(no layers)")
            Else
                For Each l As ApLayer In apLayers
                    Dim c As ApLayer = If(configured Is Nothing, Nothing, configured.GetApLayerByTagName(l.TagName))
                    If c IsNot Nothing Then
                        l.Name = c.Name
                        For Each f As ApField In l.Fields
                            Dim cf As ApField = c.Fields.GetApFieldByTagName(f.TagName)
                            If cf IsNot Nothing Then f.Name = cf.Name
                        Next
                    End If
                    If l.pLayer Is Nothing AndAlso l.pTable Is Nothing AndAlso map IsNot Nothing Then
                        l.pLayer = m_utils.GetpLayerByDatasetName(map, l.Name, "")
                        If l.pLayer Is Nothing Then l.pLayer = m_utils.GetpLayerByName(map, l.Name, False)
                        If l.pLayer Is Nothing AndAlso l.Alias <> "" Then l.pLayer = m_utils.GetpLayerByName(map, l.Alias, False)
                        If l.pLayer Is Nothing Then l.pTable = m_utils.GetStandaloneTable(map, l.Name)
                    End If
                    Dim fields As IFields = Nothing
                    If TypeOf l.pLayer Is IFeatureLayer AndAlso CType(l.pLayer, IFeatureLayer).FeatureClass IsNot Nothing Then
                        fields = CType(l.pLayer, IFeatureLayer).FeatureClass.Fields
                    ElseIf l.pTable IsNot Nothing Then
                        fields = l.pTable.Fields
                    End If
                    If fields IsNot Nothing Then
                        For Each f As ApField In l.Fields
                            f.index = fields.FindField(f.Name)
                        Next
                    End If
                    If l.pLayer Is Nothing AndAlso l.pTable Is Nothing AndAlso l.ForInput Then missing.Add(l.TagName & " (" & l.Name & ")")
                Next
            End If
            If missing.Count = 0 Then
                result.Add(apLayers, "ApLayers")
                result.Add(Nothing, "ApError")
            Else
                Dim err As New ApError
                err.Description = "Layers not found in the map: " & String.Join(", ", missing)
                result.Add(Nothing, "ApLayers")
                result.Add(err, "ApError")
            End If
            Return result
        End Function
#End Region

        ''' <summary>
        ''' Creates the unique-ID tables in a workspace: the counter table (one row per ID name with
        ''' its last ID) and the layer-key table that names the ID of each layer.
        ''' </summary>
        Public Sub CreateUniqueIdTables(ByVal pWorkspace As IWorkspace, Optional ByVal sTemplate As Object = Nothing, _
                                        Optional ByVal pUnused As Object = Nothing, _
                                        Optional ByVal sLayerKeyTable As String = "LAYERKEY", _
                                        Optional ByVal sDefaultIDName As String = "HYDROID", _
                                        Optional ByVal sLayerNameField As String = "LAYERNAME", _
                                        Optional ByVal sIDFieldNameField As String = "", _
                                        Optional ByVal sIDNameField As String = "IDNAME")
            ApUniqueIDMgr.UniqueIDTables.Create(pWorkspace, sLayerKeyTable, sDefaultIDName, sLayerNameField, sIDFieldNameField, sIDNameField)
        End Sub

    End Class

    ''' <summary>The program manager as the host finds it (ProgID ApFramework9.ApProgWorkMgr).</summary>
    <ProgId("ApFramework9.ApProgWorkMgr")>
    Partial Public Class ApProgWorkMgrClass
        Inherits ApProgWorkMgr
    End Class

End Namespace
