' Stand-in for the host's esriSystem helpers: cloning, property sets, variant streams.
Namespace ESRI.ArcGIS.esriSystem

    Partial Public Interface IClone
        Function Clone() As IClone
    End Interface

    Partial Public Interface IPropertySet
        ReadOnly Property Count As Integer
        Sub SetProperty(ByVal name As String, ByVal value As Object)
        Function GetProperty(ByVal name As String) As Object
    End Interface

    ''' <summary>Named values (names without regard to case).</summary>
    Partial Public Class PropertySet
        Implements IPropertySet

        Private ReadOnly m_values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Count As Integer Implements IPropertySet.Count
            Get
                Return m_values.Count
            End Get
        End Property

        Public Sub SetProperty(ByVal name As String, ByVal value As Object) Implements IPropertySet.SetProperty
            m_values(name) = value
        End Sub

        Public Function GetProperty(ByVal name As String) As Object Implements IPropertySet.GetProperty
            Dim v As Object = Nothing
            ' A name that was never set gives Nothing in this stub, unlike the ArcObjects
            ' PropertySet, whose GetProperty raises an error.
            m_values.TryGetValue(name, v)
            Return v
        End Function
    End Class

    Partial Public Interface IVariantStream
        Function Read() As Object
        Sub Write(ByVal value As Object)
    End Interface

    Partial Public Interface IPersistVariant
        ReadOnly Property ID As UID
        Sub Load(ByVal Stream As IVariantStream)
        Sub Save(ByVal Stream As IVariantStream)
    End Interface

End Namespace
