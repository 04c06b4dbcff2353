' Stand-in plumbing, not part of the host's libraries: rasters as ESRI ASCII grid files (.asc),
' opened and written for every workspace that holds them.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.StandIn

    Public Module RasterFiles

        ''' <summary>The raster dataset of an ASCII grid file (full path, with or without .asc).</summary>
        Public Function Open(ByVal path As String) As IRasterDataset
            Throw New NotImplementedException()
        End Function

        ''' <summary>The names of the rasters (without .asc) in a workspace folder.</summary>
        Public Function Names(ByVal folder As String) As IList(Of String)
            Throw New NotImplementedException()
        End Function

    End Module

End Namespace
