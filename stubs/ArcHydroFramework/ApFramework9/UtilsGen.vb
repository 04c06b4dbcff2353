' Stand-in for the ApFramework9 library's general utilities ApUtilsGen and ApUtilsSup (outside
' library of the same family): map, layer, workspace and document helpers over the host's
' interfaces.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

Namespace ApFramework9

    Partial Public Class ApUtilsGen

        ''' <summary>The program manager this belongs to.</summary>
        Friend ProgMgr As ApProgWorkMgr

        ''' <summary>The folder of the application's document (with a trailing backslash); the current folder for an unsaved document.</summary>
        Public Function GetMxdPath(ByVal app As IApplication) As String
            Dim sPath As String = ""
            Dim info As IDocumentInfo2 = TryCast(If(app Is Nothing, Nothing, app.Document), IDocumentInfo2)
            If info IsNot Nothing AndAlso Not String.IsNullOrEmpty(info.Path) Then sPath = IO.Path.GetDirectoryName(info.Path)
            If sPath = "" Then sPath = IO.Directory.GetCurrentDirectory()
            If Not sPath.EndsWith("\") Then sPath &= "\"
            Return sPath
        End Function

        ''' <summary>The map's layers, group layers opened up, in table-of-contents order.</summary>
        Friend Shared Function AllLayers(ByVal map As IMap) As List(Of ILayer)
            Dim list As New List(Of ILayer)
            If map Is Nothing Then Return list
            For i As Integer = 0 To map.LayerCount - 1
                AddLayers(map.Layer(i), list)
            Next
            Return list
        End Function

        Private Shared Sub AddLayers(ByVal layer As ILayer, ByVal list As List(Of ILayer))
            If TypeOf layer Is ICompositeLayer Then
                Dim group As ICompositeLayer = CType(layer, ICompositeLayer)
                For i As Integer = 0 To group.Count - 1
                    AddLayers(group.Layer(i), list)
                Next
            Else
                list.Add(layer)
            End If
        End Sub

        Private Shared Function SameName(ByVal sDatasetName As String, ByVal sName As String) As Boolean
            If String.Equals(sDatasetName, sName, StringComparison.OrdinalIgnoreCase) Then Return True
            ' a qualified name (owner.name) matches its last part
            Return sDatasetName IsNot Nothing AndAlso sDatasetName.EndsWith("." & sName, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The first layer whose dataset is named sName, or Nothing.</summary>
        Public Function GetpLayerByDatasetName(ByVal map As IMap, ByVal sName As String, Optional ByVal sWorkspacePath As String = "") As ILayer
            For Each layer As ILayer In AllLayers(map)
                Dim ds As IDataset = Nothing
                If TypeOf layer Is IFeatureLayer Then ds = TryCast(CType(layer, IFeatureLayer).FeatureClass, IDataset)
                If ds Is Nothing Then ds = TryCast(layer, IDataset)
                If ds IsNot Nothing AndAlso SameName(ds.Name, sName) Then Return layer
            Next
            Return Nothing
        End Function

        ''' <summary>The first layer named sName (case-insensitive unless bCaseSensitive), or Nothing.</summary>
        Public Function GetpLayerByName(ByVal map As IMap, ByVal sName As String, Optional ByVal bCaseSensitive As Boolean = False) As ILayer
            Dim cmp As StringComparison = If(bCaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For Each layer As ILayer In AllLayers(map)
                If String.Equals(layer.Name, sName, cmp) Then Return layer
            Next
            Return Nothing
        End Function

        ''' <summary>The map's standalone table whose dataset is named sName, or Nothing.</summary>
        Public Function GetStandaloneTable(ByVal map As IMap, ByVal sName As String) As ITable
            Dim tables As IStandaloneTableCollection = TryCast(map, IStandaloneTableCollection)
            If tables Is Nothing Then Return Nothing
            For i As Integer = 0 To tables.StandaloneTableCount - 1
                Dim t As IStandaloneTable = tables.StandaloneTable(i)
                Dim ds As IDataset = TryCast(t.Table, IDataset)
                If String.Equals(t.Name, sName, StringComparison.OrdinalIgnoreCase) OrElse (ds IsNot Nothing AndAlso SameName(ds.Name, sName)) Then Return t.Table
            Next
            Return Nothing
        End Function

        ''' <summary>The XML element name of the document's map named sMapName.</summary>
        Public Function GetMapElementName(ByVal doc As IMxDocument, ByVal sMapName As String, Optional ByVal unused As Object = Nothing) As String
            Return ApProgWorkMgrClass.ElementName(sMapName)
        End Function

        Public Sub AddLayer(ByVal app As IApplication, ByVal layer As ILayer)
            CType(app.Document, IMxDocument).FocusMap.AddLayer(layer)
        End Sub

        Public Function GetRGBColor(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As IRgbColor
            Dim c As New RgbColor
            c.Red = red
            c.Green = green
            c.Blue = blue
            Return c
        End Function

        Public Function OpenFeatureClass(ByVal pWorkspace As Object, ByVal sName As String) As IFeatureClass
            Try
                Return CType(pWorkspace, IFeatureWorkspace).OpenFeatureClass(sName)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function OpenRasterDataset(ByVal sName As String, ByVal sPath As String, ByVal pWorkspace As IRasterWorkspace) As IRasterDataset
            Try
                Return pWorkspace.OpenRasterDataset(sName)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Lets the user name a workspace folder (a .gdb / .mdb or any folder) in a plain form: the
        ''' title above the text box "txtWorkspace" that holds the path (starting at sStartPath),
        ''' OK and Cancel. Opens the named workspace; Nothing when cancelled or left empty.
        ''' </summary>
        Public Function BrowseForWorkSpace(ByVal hWnd As Integer, Optional ByVal sStartPath As String = "", Optional ByVal sTitle As String = "", _
                                           Optional ByVal bAllowNew As Boolean = False, Optional ByVal sCaption As String = "") As IWorkspace
            Using dlg As New Form, lbl As New Label, box As New TextBox, ok As New Button, cancel As New Button
                dlg.Text = If(sCaption <> "", sCaption, sTitle)
                dlg.ClientSize = New Drawing.Size(420, 90)
                dlg.FormBorderStyle = FormBorderStyle.FixedDialog
                lbl.Text = sTitle
                lbl.SetBounds(8, 8, 404, 18)
                box.Name = "txtWorkspace"
                box.Text = sStartPath
                box.SetBounds(8, 28, 404, 20)
                ok.Text = "OK"
                ok.DialogResult = DialogResult.OK
                ok.SetBounds(256, 58, 75, 24)
                cancel.Text = "Cancel"
                cancel.DialogResult = DialogResult.Cancel
                cancel.SetBounds(337, 58, 75, 24)
                dlg.Controls.AddRange(New Control() {lbl, box, ok, cancel})
                dlg.AcceptButton = ok
                dlg.CancelButton = cancel
                If dlg.ShowDialog() <> DialogResult.OK OrElse box.Text.Trim() = "" Then Return Nothing
                Return OpenWorkspace(box.Text.Trim())
            End Using
        End Function

        ''' <summary>Opens a workspace folder with the factory its name calls for.</summary>
        Public Function OpenWorkspace(ByVal sPath As String) As IWorkspace
            Dim factory As IWorkspaceFactory
            If sPath.TrimEnd("\"c, "/"c).EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) Then
                factory = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass
            ElseIf sPath.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then
                factory = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass
            Else
                factory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass
            End If
            Return factory.OpenFromFile(sPath, 0)
        End Function

        Public Function OpenRasterWorkspace(ByVal sFolder As String) As IRasterWorkspace
            Throw New NotImplementedException()
        End Function

        Public Function OpenVectorWorkSpace(ByVal sFolder As String, Optional ByVal hWnd As Integer = 0) As IWorkspace
            Throw New NotImplementedException()
        End Function

        Public Function OpenAccessWorkSpace(ByVal sFile As String, Optional ByVal hWnd As Integer = 0) As IWorkspace
            Throw New NotImplementedException()
        End Function

        Public Function Try2RegisterAsVersioned(ByVal pDataset As Object, Optional ByVal bVersioned As Boolean = True) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function GetDatasetByName(ByVal nType As Integer, ByVal sPath As String, ByVal sFile As String, ByVal sName As String, _
                                         ByVal datasetType As esriDatasetType, ByVal pWorkspace As IWorkspace) As IDataset
            Throw New NotImplementedException()
        End Function

        Public Function getWorkspacePath(ByVal pWorkspace As IWorkspace, Optional ByVal a As Object = Nothing, Optional ByVal b As Object = Nothing) As String
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class ApUtilsGenClass
        Inherits ApUtilsGen
    End Class

    Partial Public Class ApUtilsSup
        ''' <summary>Splits sText at sDelimiter into aParts; returns the number of parts.</summary>
        Public Function StringParser(ByVal sText As String, ByVal sDelimiter As String, ByRef aParts() As String) As Integer
            aParts = If(sText, "").Split(New String() {sDelimiter}, StringSplitOptions.None)
            Return aParts.Length
        End Function
    End Class

End Namespace
