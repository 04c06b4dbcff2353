' Stand-in for the host's field as a geoprocessing value (ESRI.ArcGIS.Geodatabase): its text is
' the field's name.
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.Geodatabase

    Partial Public Class Field
        Implements IGPValue

        Public ReadOnly Property DataType As IGPDataType Implements IGPValue.DataType
            Get
                Return New FieldTypeClass()
            End Get
        End Property

        Public Function GetAsText() As String Implements IGPValue.GetAsText
            Return Name
        End Function

        Public Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            Name = If(text, "")
            Return New GPMessageClass()
        End Function

        Public Function IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Return Name = ""
        End Function

        Public Sub Empty() Implements IGPValue.Empty
            Name = ""
        End Sub
    End Class

End Namespace
