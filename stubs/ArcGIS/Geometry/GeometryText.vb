' Stand-in plumbing, not part of the host's libraries: geometries as well-known text, for the
' stand-in's plain data files, and as NetTopologySuite geometries for the operators.
Namespace ESRI.ArcGIS.Geometry

    Public Module GeometryText

        ''' <summary>The geometry as WKT (POINT, MULTIPOINT, LINESTRING / MULTILINESTRING,
        ''' POLYGON / MULTIPOLYGON, with Z where the geometry is Z aware); empty text for Nothing.</summary>
        Public Function ToWkt(ByVal geometry As IGeometry) As String
            Throw New NotImplementedException()
        End Function

        ''' <summary>The stand-in geometry of a WKT text; Nothing for empty text.</summary>
        Public Function FromWkt(ByVal text As String) As IGeometry
            Throw New NotImplementedException()
        End Function

    End Module

End Namespace
