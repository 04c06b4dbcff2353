' Implements an ArcGIS editor extension that fills unique ID fields on each newly created feature.
' Startup keeps the editor, creates the ID generator and wires the create-feature handler;
' Shutdown detaches it. On each create event, OnCreateFeature matches the generator's ID
' definitions to the feature's fields and writes the next ID into each field found. IDs come from
' the feature's own geodatabase when the generator has no connection string or factory, otherwise
' from an external database chosen per definition. Setting EventDisabled suppresses all
' assignment.
Imports Application = System.Windows.Forms.Application
Imports System.IO
Imports System.Xml
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ApUniqueIDMgr

<Guid("782b3683-0025-4450-bdd8-fee9250996c8"), _
ProgId("ApUniqueIDMgrExt.UniqueIDMgr"), _
ClassInterface(ClassInterfaceType.None)> _
Partial Public Class UniqueIDMgr
    Implements ESRI.ArcGIS.esriSystem.IExtension
    Implements ESRI.ArcGIS.esriSystem.IExtensionAccelerators
    Implements ESRI.ArcGIS.esriSystem.IExtensionConfig
    Implements ESRI.ArcGIS.esriSystem.IPersistVariant

#Region "Component Category Registration"
    ''' <summary>
    ''' COM registration hooks; they add the class to, or remove it from, the editor extension
    ''' category so the editor loads it at startup.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False)> _
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, producing a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{guid} with literal braces around the GUID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        EditorExtensions.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        EditorExtensions.Unregister(regKey)
    End Sub

#End Region
    ''' <summary>
    ''' New instances start with ID assignment enabled.
    ''' </summary>
    Public Sub New()
        bEventDisabled = False
    End Sub

    ''' <summary>
    ''' EventDisabled and DisableEvent set the same flag; while it is true, OnCreateFeature returns
    ''' at once and new features keep their field values unchanged.
    ''' </summary>
    Property EventDisabled() As Boolean
        Get
            Return bEventDisabled
        End Get
        Set(ByVal value As Boolean)
            bEventDisabled = value
        End Set
    End Property
    Sub DisableEvent(ByVal bDisable As Boolean)
        bEventDisabled = bDisable
    End Sub

    Public ReadOnly Property _
    Name() As String Implements IExtension.Name
        Get
            Return Me.GetType().Name
        End Get
    End Property

    ''' <summary>
    ''' RemoveEvents needs m_editEvents, so it must run before that reference is cleared.
    ''' </summary>
    Public Sub Shutdown() Implements IExtension.Shutdown
        RemoveEvents()
        m_editEvents = Nothing
        m_editor = Nothing
    End Sub

    ''' <summary>
    ''' initializationData is the editor itself, and its event interface is taken from the same
    ''' object. If any step fails, the exception text is shown and the handler may never be wired.
    ''' </summary>
    Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
        Try
            m_editor = CType(initializationData, IEditor)
            m_editEvents = CType(m_editor, IEditEvents_Event)
            mUniqueIDGen = New ApUniqueIDMgr.ApUIDGen()

            WireEvents()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Public Sub CreateAccelerators() Implements _
    IExtensionAccelerators.CreateAccelerators

    End Sub

    Public ReadOnly Property Description() As String Implements _
    IExtensionConfig.Description
        Get
            Return Me.GetType().Name
        End Get
    End Property

    Public ReadOnly Property ProductName() As String Implements _
    IExtensionConfig.ProductName
        Get
            Return Me.GetType().Name
        End Get
    End Property

    Public Property State() As esriExtensionState Implements _
    IExtensionConfig.State
        Get
            Return Nothing
        End Get
        Set(ByVal Value As esriExtensionState)

        End Set
    End Property

    Public ReadOnly Property ID() As UID Implements _
    IPersistVariant.ID
        Get
            ' The persistence ID is built from ClassId.
            Return New UID With {.Value = ClassId}
        End Get
    End Property

    Public Sub Load(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements _
    IPersistVariant.Load

    End Sub

    Public Sub Save(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements _
    IPersistVariant.Save

    End Sub

    Public Sub RemoveEvents()
        ' RemoveHandler only detaches the exact delegate instance stored in dCreateFeature, so
        ' that field must hold the delegate that was added.
        RemoveHandler m_editEvents.OnCreateFeature, dCreateFeature
        dCreateFeature = Nothing

    End Sub

    ''' <summary>
    ''' Errors anywhere in this handler are swallowed, so feature creation never fails because of ID
    ''' assignment; a field that could not be filled is simply left as it was.
    ''' </summary>
    Private Sub OnCreateFeature(ByVal obj As ESRI.ArcGIS.Geodatabase.IObject)
        Try
            If Me.bEventDisabled Then Exit Sub
            Dim row = DirectCast(obj, IRow)
            Dim ucHash As UniqueIDs
            Dim nFldIdx As Integer, nNewRowID As Integer
            Dim oTbl As IObjectClass = row.Table
            Dim dst As IDataset = CType(oTbl, IDataset)
            Dim ws As IWorkspace = dst.Workspace
            Dim IDgen As IApUIDGen = UniqueIDServer()
            ' Each entry describes one ID: the field it fills (FieldName), its default key name
            ' (IDName) and, optionally, its own database connection and factory.
            ucHash = IDgen.GetSupportedUIDs("")
            Dim bChkLayerTable As Boolean = False
            Dim bLayerKeyExist As Boolean = False
            Dim pFeatureWS As IFeatureWorkspace
            Dim ltbl As ITable
            Dim s As String, s1 As String
            Dim sFldName As String, sKeyName As String = ""
            sFldName = ""
            Dim LayerName As String = dst.Name
            Dim BaseName As String = ApConfigBasic.GetBaseName(LayerName, ".")
            Dim uc As UniqueID
            If Not IsNothing(ucHash) And (ucHash.Count > 0) Then
                s = IDgen.DBConnString
                s1 = IDgen.DBFactory
                ' If either the generator's connection string or its factory is empty, every ID is
                ' drawn from the geodatabase that holds the feature.
                If s = "" Or s1 = "" Then

                    'use gdb only 
                    'for all classes
                    pFeatureWS = DirectCast(ws, IFeatureWorkspace)
                    ' The layer key table is consulted only if it exists and has rows. When it has
                    ' the FD_IDFLDName column, the field name narrows the lookup; otherwise an
                    ' empty field name is passed.
                    ltbl = ApConfigIDMgr.Try2OpenTable(pFeatureWS, IDgen.TB_LayerKey)
                    If IsNothing(ltbl) Then
                        bChkLayerTable = False
                    Else
                        If ltbl.RowCount(Nothing) = 0 Then
                            bChkLayerTable = False
                        Else
                            bChkLayerTable = True
                            If ltbl.Fields.FindField(IDgen.FD_IDFLDName) < 0 Then
                                bLayerKeyExist = False
                            Else
                                bLayerKeyExist = True
                            End If
                        End If
                    End If
                    LayerName = dst.Name
                    BaseName = ApConfigBasic.GetBaseName(LayerName, ".")
                    For Each uc In ucHash.Values
                        ' A separate Try for each definition means one failing field does not stop
                        ' the remaining fields from being filled. Definitions whose field is
                        ' absent from this feature are skipped.
                        Try
                            nFldIdx = row.Fields.FindField(uc.FieldName)
                            If nFldIdx >= 0 Then
                                If bChkLayerTable Then
                                    If bLayerKeyExist Then
                                        sFldName = uc.FieldName
                                    Else
                                        sFldName = ""
                                    End If
                                    ' The layer key table may map this layer's base name and field
                                    ' to its own key name; an empty result falls back to the
                                    ' definition's IDName.
                                    sKeyName = IDgen.GetIDName(ltbl, BaseName, sFldName)
                                    If sKeyName = "" Then sKeyName = uc.IDName
                                Else
                                    sKeyName = uc.IDName
                                End If
                                ' Draws the next value with increment 1 from the key's counter in
                                ' the feature's workspace.
                                nNewRowID = IDgen.GetNextID(ws, sKeyName, 1)

                                row.Value(nFldIdx) = nNewRowID
                            End If
                        Catch ex As Exception

                        End Try
                    Next


                Else
                    For Each uc In ucHash.Values
                        Try
                            nFldIdx = row.Fields.FindField(uc.FieldName)
                            sKeyName = uc.IDName
                            Dim sDBConn As String, sDBFact As String
                            Dim bHasExt As Boolean = False
                            If nFldIdx >= 0 Then
                                sDBConn = uc.DBConn
                                sDBFact = uc.DBFactory
                                ' A definition's own connection and factory override the
                                ' generator's defaults; for example, a definition with DBConn ""
                                ' uses the generator's connection string s.
                                sDBConn = IIf(sDBConn = "", s, sDBConn)
                                sDBFact = IIf(sDBFact = "", s1, sDBFact)
                                ' The external layer key table is checked again for every
                                ' definition, because each definition may point to a different
                                ' database.
                                bChkLayerTable = IDgen.CheckLayerKeyTable(sDBConn, sDBFact, bHasExt, bLayerKeyExist)
                                If bChkLayerTable Then
                                    sKeyName = IDgen.GetIDName(sDBConn, sDBFact, BaseName, uc.FieldName)
                                End If
                                If sKeyName = "" Then sKeyName = uc.IDName
                                nNewRowID = IDgen.GetNextID(sKeyName, 1, sDBConn, sDBFact)
                                'Now set the value back to this field
                                row.Value(nFldIdx) = nNewRowID
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                End If
            End If
            Exit Sub
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Writes a sample configuration of three definitions (NAME0..NAME2 filling
    ''' UniqueID0..UniqueID2) keyed by each definition's Name, saves it to the root of drive C:, and
    ''' returns the entry count, 3.
    ''' </summary>
    Private Function SaveConfig2File(ByVal FileName As String) As Integer
        Dim uH As UniqueIDs = New UniqueIDs
        Dim i As Integer
        Dim uc As UniqueID
        Dim xmlDoc As XmlDocument
        For i = 0 To 2
            uc = New UniqueID
            With uc
                .IDName = "NAME" & CStr(i)
                .FieldName = "UniqueID" & CStr(i)
                .IDMgr = "UniqueIDMgr" & CStr(i)
            End With
            uH.Add(uc.Name, uc)
        Next i
        xmlDoc = uH.ToXMLDoc(Nothing)
        xmlDoc.Save("c:\" & FileName)
        Return uH.Count
    End Function
    ''' <summary>
    ''' Creates the generator on first use, so OnCreateFeature still gets a generator if Startup did
    ''' not set one.
    ''' </summary>
    Public ReadOnly Property UniqueIDServer As IApUIDGen
        Get
            If mUniqueIDGen Is Nothing Then mUniqueIDGen = New ApUIDGen()
            Return mUniqueIDGen
        End Get
    End Property
End Class
