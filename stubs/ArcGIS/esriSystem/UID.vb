' Stand-in for the host's ESRI.ArcGIS.esriSystem UID coclass: a class identifier given as a
' GUID in braces or as a ProgID.
Namespace ESRI.ArcGIS.esriSystem

    Partial Public Interface IUID
        Property Value As Object
        Property SubType As Integer
        Sub Generate()
        Function Compare(ByVal otherID As IUID) As Boolean
    End Interface

    Partial Public Class UIDClass
        Implements IUID

        Public Property Value As Object Implements IUID.Value
        Public Property SubType As Integer Implements IUID.SubType

        Public Sub Generate() Implements IUID.Generate
            Value = "{" & Guid.NewGuid().ToString().ToUpperInvariant() & "}"
        End Sub

        Public Function Compare(ByVal otherID As IUID) As Boolean Implements IUID.Compare
            If otherID Is Nothing Then Return False
            Return String.Equals(CStr(Value), CStr(otherID.Value), StringComparison.OrdinalIgnoreCase) AndAlso SubType = otherID.SubType
        End Function

        Public Overrides Function ToString() As String
            Return CStr(Value)
        End Function
    End Class

    Partial Public Class UID
        Inherits UIDClass
    End Class

End Namespace
