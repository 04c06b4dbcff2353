' Stand-in for the ApFramework9 library (outside library of the same family): the members that
' the drainage parts (LANVANEX, MiviBex, ArcHydroNet) call beside those of ApUtilsNet9.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ApFramework9

    ''' <summary>Return codes of the library's operations.</summary>
    Public NotInheritable Class ApConstants
        Private Sub New()
        End Sub

        Public Const S_ok As Integer = 0
        ''' <summary>Nothing was created because the user cancelled.</summary>
        Public Const W_NOTCREATEDSUCESS As Integer = 20000
    End Class

    Partial Public Class ApProgWorkMgr

        ''' <summary>An application constant: a program parameter of the default configuration
        ''' node (UniqueIdTemplatePath, UniqueIdGdbPath); "" when not configured.</summary>
        Public Function GetAppConst(ByVal key As ApProgConstants) As String
            Dim sParam As String = If(key = ApProgConstants.ApPCUnqIdTblPath, "UniqueIdTemplatePath", "UniqueIdGdbPath")
            Return GetProgramParam(GetResString(ApKeyConstants.DEFAULTNODE), sParam)
        End Function
    End Class

    Partial Public Class ApFields

        ''' <summary>Sets each field's index to its position in the class's fields (-1 when
        ''' missing).</summary>
        Public Sub UpdateFieldsIndex(ByVal pClass As IClass)
            For Each f As ApField In Me
                f.index = pClass.Fields.FindField(f.Name)
            Next
        End Sub

        ''' <summary>The same for a table or a feature class.</summary>
        Public Sub UpdateFieldsIndex2(ByVal pClass As IClass)
            UpdateFieldsIndex(pClass)
        End Sub
    End Class

    Partial Public Class ApLayer
        ''' <summary>Where the layer is written when it is created: a workspace path.</summary>
        Public Property TargetLocation As String = ""
        ''' <summary>The dataset inside the target location (a feature dataset or folder).</summary>
        Public Property TargetDatasets As String = ""
    End Class

    Partial Public Class ApUtilsGen

        ''' <summary>True when the application's document has been saved; otherwise tells the user
        ''' (unless silent) and returns False.</summary>
        Public Function IsDocumentSaved(ByVal app As IApplication, ByVal sMsg As String, ByVal sTitle As String, Optional ByVal bSilent As Boolean = False) As Boolean
            Dim info As IDocumentInfo2 = TryCast(If(app Is Nothing, Nothing, app.Document), IDocumentInfo2)
            If info IsNot Nothing AndAlso Not String.IsNullOrEmpty(info.Path) Then Return True
            If Not bSilent Then MsgBox(sMsg, MsgBoxStyle.Information, sTitle)
            Return False
        End Function

        ''' <summary>Opens the help file (at the topic where its viewer takes one); tells the user
        ''' when the file is missing.</summary>
        Public Function OpenHelpFile(ByVal hWnd As Integer, ByVal sHelpFile As String, ByVal sTopic As String) As Boolean
            Dim sPath As String = sHelpFile.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If Not IO.File.Exists(sPath) Then
                MsgBox("Help file " & sHelpFile & " not found.", MsgBoxStyle.Information, sTopic)
                Return False
            End If
            Process.Start(sPath)
            Return True
        End Function

        ''' <summary>Checks out the Spatial Analyst licence, failing when it cannot. The host holds
        ''' no Spatial Analyst licence: it always fails, so the caller goes no further.</summary>
        Public Function CheckSpatialAnalystLicense() As Boolean
            Throw New COMException("Spatial Analyst extension is not licensed.")
        End Function

        ''' <summary>The centre of the raster cell that holds the point.</summary>
        Public Function SnapToCellCenter(ByVal pPoint As IPoint, ByVal pRaster As IGeoDataset) As IPoint
            Dim ext As IEnvelope = pRaster.Extent
            Dim size As IPnt = CType(pRaster, IRasterProps).MeanCellSize
            Dim col As Double = Math.Floor((pPoint.X - ext.XMin) / size.X)
            Dim row As Double = Math.Floor((ext.YMax - pPoint.Y) / size.Y)
            Dim pOut As New PointClass()
            pOut.PutCoords(ext.XMin + (col + 0.5) * size.X, ext.YMax - (row + 0.5) * size.Y)
            pOut.SpatialReference = pPoint.SpatialReference
            Return pOut
        End Function

        ''' <summary>The named table of the workspace, or Nothing when it cannot be opened.</summary>
        Public Function OpenTable(ByVal pWorkspace As IWorkspace, ByVal sName As String, Optional ByVal unused As Object = Nothing) As ITable
            Try
                Return CType(pWorkspace, IFeatureWorkspace).OpenTable(sName)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>Adds a raster to the focus map as a layer of the given name.</summary>
        Public Sub AddRasterLayer(ByVal app As IApplication, ByVal pRaster As IRaster, ByVal sName As String, ByVal bVisible As Boolean, ByVal bRefresh As Boolean)
            Dim layer As IRasterLayer = New RasterLayerClass()
            layer.CreateFromRaster(pRaster)
            layer.Name = sName
            layer.Visible = bVisible
            AddLayer(app, layer)
        End Sub

        Public Function MakePermanentGrid(ByVal pRaster As IRaster, ByVal sPath As String, ByVal sName As String, ByVal a As Object, ByVal b As String, ByVal c As Object, ByVal d As Object) As IRasterDataset
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
