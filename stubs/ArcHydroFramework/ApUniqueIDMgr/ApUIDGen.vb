' Stand-in for the ApUniqueIDMgr COM library (outside library of the same family): the unique-ID
' generator ApUIDGen (ProgID ApUniqueIDMgr.ApUIDGen), its list of supported IDs and the tables it
' keeps in a geodatabase: the counter table APUNIQUEID (IDNAME, LASTID) and the layer-key table
' (LAYERNAME, IDNAME) that names the ID each layer draws from.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS.Geodatabase

Namespace ApUniqueIDMgr

    ''' <summary>One supported unique ID: the counter it draws from and the field it fills.</summary>
    Partial Public Class UniqueID
        Private m_name As String = ""
        Public Property IDName As String = ""
        Public Property FieldName As String = ""
        Public Property IDMgr As String = ""
        Public Property DBConn As String = ""
        Public Property DBFactory As String = ""

        ''' <summary>The entry's key; the field name unless set.</summary>
        Public Property Name As String
            Get
                Return If(m_name <> "", m_name, FieldName)
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property
    End Class

    Partial Public Class UniqueIDs
        Private ReadOnly m_items As New Dictionary(Of String, UniqueID)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Public ReadOnly Property Values As ICollection(Of UniqueID)
            Get
                Return m_items.Values
            End Get
        End Property

        Public Sub Add(ByVal key As String, ByVal id As UniqueID)
            m_items(key) = id
        End Sub

        ''' <summary>The list as the configuration file holds it: UniqueIDs/UniqueID elements with one attribute per property.</summary>
        Public Function ToXMLDoc(Optional ByVal doc As XmlDocument = Nothing) As XmlDocument
            If doc Is Nothing Then doc = New XmlDocument
            Dim root As XmlElement = doc.CreateElement("UniqueIDs")
            doc.AppendChild(root)
            For Each id As UniqueID In m_items.Values
                Dim el As XmlElement = doc.CreateElement("UniqueID")
                el.SetAttribute("Name", id.Name)
                el.SetAttribute("IDName", id.IDName)
                el.SetAttribute("FieldName", id.FieldName)
                el.SetAttribute("IDMgr", id.IDMgr)
                el.SetAttribute("DBConn", id.DBConn)
                el.SetAttribute("DBFactory", id.DBFactory)
                root.AppendChild(el)
            Next
            Return doc
        End Function

        Public Shared Function FromXMLDoc(ByVal doc As XmlDocument) As UniqueIDs
            Dim ids As New UniqueIDs
            For Each el As XmlElement In doc.SelectNodes("UniqueIDs/UniqueID")
                Dim id As New UniqueID
                id.IDName = el.GetAttribute("IDName")
                id.FieldName = el.GetAttribute("FieldName")
                id.IDMgr = el.GetAttribute("IDMgr")
                id.DBConn = el.GetAttribute("DBConn")
                id.DBFactory = el.GetAttribute("DBFactory")
                id.Name = el.GetAttribute("Name")
                ids.Add(id.Name, id)
            Next
            Return ids
        End Function
    End Class

    Partial Public Class UniqueIDsClass
        Inherits UniqueIDs
    End Class

    Partial Public Interface IApUIDGen
        Property DBConnString As String
        Property DBFactory As String
        Property TB_LayerKey As String
        Property FD_IDFLDName As String
        Function GetSupportedUIDs(Optional ByVal sConfigFile As String = "") As UniqueIDs
        Function GetIDName(ByVal pLayerKeyTable As ITable, ByVal sLayerName As String, ByVal sFieldName As String) As String
        Function GetIDName(ByVal sDBConn As String, ByVal sDBFactory As String, ByVal sLayerName As String, ByVal sFieldName As String) As String
        Function GetNextID(ByVal pWorkspace As IWorkspace, ByVal sIDName As String, ByVal nIncrement As Integer) As Integer
        Function GetNextID(ByVal sIDName As String, ByVal nIncrement As Integer, ByVal sDBConn As String, ByVal sDBFactory As String) As Integer
        Function CheckLayerKeyTable(ByVal sDBConn As String, ByVal sDBFactory As String, ByRef bHasExt As Boolean, ByRef bLayerKeyExist As Boolean) As Boolean
    End Interface

    ''' <summary>
    ''' The generator. Its supported IDs come from ApUniqueIDConfig.xml beside the library (a
    ''' UniqueIDs document; its root's DBConn / DBFactory name an external database); without that
    ''' file it supports none.
    ''' </summary>
    <ProgId("ApUniqueIDMgr.ApUIDGen")>
    Partial Public Class ApUIDGen
        Implements IApUIDGen

        Public Const DefaultConfigFile As String = "ApUniqueIDConfig.xml"

        Public Property DBConnString As String = "" Implements IApUIDGen.DBConnString
        Public Property DBFactory As String = "" Implements IApUIDGen.DBFactory
        Public Property TB_LayerKey As String = UniqueIDTables.LayerKeyTable Implements IApUIDGen.TB_LayerKey
        Public Property FD_IDFLDName As String = UniqueIDTables.IDFieldNameField Implements IApUIDGen.FD_IDFLDName

        Public Function GetSupportedUIDs(Optional ByVal sConfigFile As String = "") As UniqueIDs Implements IApUIDGen.GetSupportedUIDs
            If sConfigFile = "" Then sConfigFile = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ApUIDGenClass).Assembly.Location), DefaultConfigFile)
            If IO.File.Exists(sConfigFile) Then
                Dim doc As New XmlDocument
                doc.Load(sConfigFile)
                DBConnString = If(doc.DocumentElement.GetAttribute("DBConn"), "")
                DBFactory = If(doc.DocumentElement.GetAttribute("DBFactory"), "")
                Return UniqueIDsClass.FromXMLDoc(doc)
            End If
            Return New UniqueIDs
        End Function

        ''' <summary>The ID name the layer-key table gives a layer (and field, when sFieldName is given); "" when it has none.</summary>
        Public Function GetIDName(ByVal pLayerKeyTable As ITable, ByVal sLayerName As String, ByVal sFieldName As String) As String Implements IApUIDGen.GetIDName
            Dim iLayer As Integer = pLayerKeyTable.Fields.FindField(UniqueIDTables.LayerNameField)
            Dim iID As Integer = pLayerKeyTable.Fields.FindField(UniqueIDTables.IDNameField)
            Dim iFld As Integer = If(sFieldName = "", -1, pLayerKeyTable.Fields.FindField(FD_IDFLDName))
            If iLayer < 0 OrElse iID < 0 Then Return ""
            Dim cursor As ICursor = pLayerKeyTable.Search(Nothing, False)
            Dim row As IRow = cursor.NextRow()
            Do While row IsNot Nothing
                If String.Equals(CStr(If(row.Value(iLayer), "")), sLayerName, StringComparison.OrdinalIgnoreCase) AndAlso _
                   (iFld < 0 OrElse String.Equals(CStr(If(row.Value(iFld), "")), sFieldName, StringComparison.OrdinalIgnoreCase)) Then
                    Return CStr(If(row.Value(iID), ""))
                End If
                row = cursor.NextRow()
            Loop
            Return ""
        End Function

        ''' <summary>Adds nIncrement to the counter of sIDName in the workspace's counter table (a new counter starts at 0) and returns it.</summary>
        Public Function GetNextID(ByVal pWorkspace As IWorkspace, ByVal sIDName As String, ByVal nIncrement As Integer) As Integer Implements IApUIDGen.GetNextID
            Dim table As ITable = CType(pWorkspace, IFeatureWorkspace).OpenTable(UniqueIDTables.CounterTable)
            Dim iName As Integer = table.Fields.FindField(UniqueIDTables.IDNameField)
            Dim iLast As Integer = table.Fields.FindField(UniqueIDTables.LastIDField)
            Dim cursor As ICursor = table.Search(Nothing, False)
            Dim row As IRow = cursor.NextRow()
            Do While row IsNot Nothing
                If String.Equals(CStr(If(row.Value(iName), "")), sIDName, StringComparison.OrdinalIgnoreCase) Then Exit Do
                row = cursor.NextRow()
            Loop
            If row Is Nothing Then
                row = table.CreateRow()
                row.Value(iName) = sIDName
                row.Value(iLast) = 0
            End If
            Dim nNext As Integer = CInt(row.Value(iLast)) + nIncrement
            row.Value(iLast) = nNext
            row.Store()
            Return nNext
        End Function

        ''' <summary>GetIDName on the layer-key table of the database the connection and factory name.</summary>
        Public Function GetIDName(ByVal sDBConn As String, ByVal sDBFactory As String, ByVal sLayerName As String, ByVal sFieldName As String) As String Implements IApUIDGen.GetIDName
            Return GetIDName(CType(OpenWorkspace(sDBConn, sDBFactory), IFeatureWorkspace).OpenTable(TB_LayerKey), sLayerName, sFieldName)
        End Function

        ''' <summary>GetNextID on the counter table of the database the connection and factory name.</summary>
        Public Function GetNextID(ByVal sIDName As String, ByVal nIncrement As Integer, ByVal sDBConn As String, ByVal sDBFactory As String) As Integer Implements IApUIDGen.GetNextID
            Return GetNextID(OpenWorkspace(sDBConn, sDBFactory), sIDName, nIncrement)
        End Function

        ''' <summary>
        ''' True when the database holds a layer-key table with rows. bLayerKeyExist tells whether
        ''' the table is there, bHasExt whether it has the ID field-name column.
        ''' </summary>
        Public Function CheckLayerKeyTable(ByVal sDBConn As String, ByVal sDBFactory As String, ByRef bHasExt As Boolean, ByRef bLayerKeyExist As Boolean) As Boolean Implements IApUIDGen.CheckLayerKeyTable
            Dim fws As IFeatureWorkspace = CType(OpenWorkspace(sDBConn, sDBFactory), IFeatureWorkspace)
            bLayerKeyExist = UniqueIDTables.Exists(fws, TB_LayerKey)
            Dim table As ITable = If(bLayerKeyExist, fws.OpenTable(TB_LayerKey), Nothing)
            bHasExt = bLayerKeyExist AndAlso table.Fields.FindField(FD_IDFLDName) >= 0
            Return bLayerKeyExist AndAlso table.RowCount(Nothing) > 0
        End Function

        ''' <summary>
        ''' The workspace a connection string (DATABASE=&lt;folder&gt;, or the folder alone) and a
        ''' workspace factory ProgID name, opened as a workspace name of that factory opens.
        ''' </summary>
        Private Shared Function OpenWorkspace(ByVal sDBConn As String, ByVal sDBFactory As String) As IWorkspace
            Dim sPath As String = sDBConn
            For Each part As String In sDBConn.Split(";"c)
                Dim kv As String() = part.Split(New Char() {"="c}, 2)
                If kv.Length = 2 AndAlso kv(0).Trim().Equals("DATABASE", StringComparison.OrdinalIgnoreCase) Then sPath = kv(1).Trim()
            Next
            Dim name As IWorkspaceName = New WorkspaceNameClass() With {.PathName = sPath, .WorkspaceFactoryProgID = sDBFactory}
            Return CType(name.Open(), IWorkspace)
        End Function
    End Class

    Partial Public Class ApUIDGenClass
        Inherits ApUIDGen
    End Class

    ''' <summary>The names of the unique-ID tables and their creation in a workspace.</summary>
    Public NotInheritable Class UniqueIDTables
        Public Const CounterTable As String = "APUNIQUEID"
        Public Const IDNameField As String = "IDNAME"
        Public Const LastIDField As String = "LASTID"
        Public Const LayerKeyTable As String = "LAYERKEY"
        Public Const LayerNameField As String = "LAYERNAME"
        Public Const IDFieldNameField As String = "IDFIELDNAME"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates the counter table (with a row for the default ID name) and the layer-key table
        ''' in the workspace; tables already there are kept.
        ''' </summary>
        Public Shared Sub Create(ByVal pWorkspace As IWorkspace, ByVal sLayerKeyTable As String, ByVal sDefaultIDName As String, _
                                 ByVal sLayerNameField As String, ByVal sIDFieldNameField As String, ByVal sIDNameField As String)
            Dim fws As IFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)
            If Not Exists(fws, CounterTable) Then
                Dim counter As ITable = fws.CreateTable(CounterTable, MakeFields(New String() {IDNameField}, LastIDField), Nothing, Nothing, "")
                If sDefaultIDName <> "" Then
                    Dim row As IRow = counter.CreateRow()
                    row.Value(counter.Fields.FindField(IDNameField)) = sDefaultIDName
                    row.Value(counter.Fields.FindField(LastIDField)) = 0
                    row.Store()
                End If
            End If
            If sLayerKeyTable <> "" AndAlso Not Exists(fws, sLayerKeyTable) Then
                Dim names As New List(Of String) From {sLayerNameField, sIDNameField}
                If sIDFieldNameField <> "" Then names.Add(sIDFieldNameField)
                fws.CreateTable(sLayerKeyTable, MakeFields(names.ToArray(), ""), Nothing, Nothing, "")
            End If
        End Sub

        Friend Shared Function Exists(ByVal fws As IFeatureWorkspace, ByVal sName As String) As Boolean
            Try
                Return fws.OpenTable(sName) IsNot Nothing
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Shared Function MakeFields(ByVal textFields As String(), ByVal sIntegerField As String) As IFields
            Dim fields As IFieldsEdit = New FieldsClass
            Dim oid As IFieldEdit = New FieldClass
            oid.Name_2 = "OBJECTID"
            oid.Type_2 = esriFieldType.esriFieldTypeOID
            fields.AddField(oid)
            For Each s As String In textFields
                Dim f As IFieldEdit = New FieldClass
                f.Name_2 = s
                f.Type_2 = esriFieldType.esriFieldTypeString
                f.Length_2 = 50
                fields.AddField(f)
            Next
            If sIntegerField <> "" Then
                Dim f As IFieldEdit = New FieldClass
                f.Name_2 = sIntegerField
                f.Type_2 = esriFieldType.esriFieldTypeInteger
                fields.AddField(f)
            End If
            Return fields
        End Function
    End Class

End Namespace
