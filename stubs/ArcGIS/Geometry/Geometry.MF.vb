' Stand-in for the host's geometry library (ESRI.ArcGIS.Geometry) as the MODFLOW tools call it
' besides the common members: closing a polygon's ring and the spatial reference environment
' that reads a projection file.
Namespace ESRI.ArcGIS.Geometry

    Partial Public Interface IPolygon
        Sub Close()
    End Interface

    Partial Public Class Polygon
        ''' <summary>Closes the ring: its last point becomes its first when they differ.</summary>
        Public Sub Close() Implements IPolygon.Close
            If Points.Count = 0 Then Return
            Dim first As IPoint = Points(0)
            Dim last As IPoint = Points(Points.Count - 1)
            If first.X <> last.X OrElse first.Y <> last.Y Then AddPoint(first)
        End Sub
    End Class

    Partial Public Interface ISpatialReferenceFactory3
        Function CreateESRISpatialReferenceFromPRJFile(ByVal prjFile As String) As ISpatialReference
    End Interface

    Partial Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory3

        Public Function CreateESRISpatialReferenceFromPRJFile(ByVal prjFile As String) As ISpatialReference Implements ISpatialReferenceFactory3.CreateESRISpatialReferenceFromPRJFile
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class SpatialReferenceEnvironmentClass
        Inherits SpatialReferenceEnvironment
    End Class

End Namespace
