' Stand-in for the Arc Hydro library ESRI.APWR.ApHydro: the geodatabase and raster helpers and
' the hydrologic operations that the drainage parts call.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.APWR.ApHydro

    Partial Public Class GDBHelper

        ''' <summary>The code of the subtype whose name is subtypeName (case ignored), or -1 with
        ''' errMsg set when none has that name.</summary>
        Public Shared Function ReturnSubTypeCode(ByVal subtypes As ISubtypes, ByVal subtypeName As String, ByRef errMsg As String) As Long
            errMsg = ""
            Dim enumSub As IEnumSubtype = subtypes.Subtypes
            enumSub.Reset()
            Dim code As Integer
            Dim name As String = enumSub.Next(code)
            While name IsNot Nothing
                If String.Equals(name, subtypeName, StringComparison.OrdinalIgnoreCase) Then Return code
                name = enumSub.Next(code)
            End While
            errMsg = "No subtype named " & subtypeName & "."
            Return -1
        End Function

        ''' <summary>The code of the coded value whose description is the given value. A value that
        ''' is no description comes back unchanged, with errMsg set.</summary>
        Public Shared Function ReturnCodedValueDomainCode(ByVal domain As ICodedValueDomain, ByVal value As Object, ByRef errMsg As String) As Object
            errMsg = ""
            For i As Integer = 0 To domain.CodeCount - 1
                If String.Equals(domain.Name(i), CStr(value), StringComparison.OrdinalIgnoreCase) Then Return domain.Value(i)
            Next
            errMsg = "'" & CStr(value) & "' is no description in domain " & CType(domain, IDomain).Name & "."
            Return value
        End Function
    End Class

    Partial Public Class RasterHelper

        ''' <summary>The map tip of the raster layer's cell under the point ("NoData" where the
        ''' raster has no value there).</summary>
        Public Shared Function GetCellValue(ByVal point As IPoint, ByVal rasterLayer As IRasterLayer, ByRef errMsg As String) As String
            errMsg = ""
            Try
                Dim found As ESRI.ArcGIS.esriSystem.IArray = CType(rasterLayer, IIdentify).Identify(point)
                If found Is Nothing OrElse found.Count = 0 Then Return "NoData"
                Return CType(found.Element(0), IRasterIdentifyObj).MapTip
            Catch ex As Exception
                errMsg = ex.Message
                Return ""
            End Try
        End Function

        ''' <summary>A raster analysis environment on the dataset's extent and cell size. It needs
        ''' the Spatial Analyst extension: unlicensed, it returns Nothing with errMsg set.</summary>
        Public Shared Function SetNewDefaultEnvironment(ByVal geoDataset As IGeoDataset, ByRef errMsg As String) As IRasterAnalysisEnvironment
            errMsg = Licensing.Unlicensed().Message
            Return Nothing
        End Function

        Public Shared Function GetRasterStatistics(ByVal geoDataset As IGeoDataset, ByRef errMsg As String) As IRasterStatistics
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class ArcHydroOp

        ''' <summary>Delineates one watershed from inlet and outlet points on a flow direction grid.
        ''' It runs on the Spatial Analyst extension, which the stand-in host has no licence for.</summary>
        Public Shared Function WatershedDelineateForPoints(ByVal workspace As IWorkspace, ByVal points As IGeoDataset, ByVal flowDir As IGeoDataset, ByRef status As String) As IGeometry
            Throw Licensing.Unlicensed()
        End Function
    End Class

End Namespace
