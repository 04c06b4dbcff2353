' Stand-in for the host's class registry: the host program adds each class of the loaded parts,
' and a ProgID or a CLSID in braces resolves to its class as the registry would resolve it
' (ProgIDs without regard to case).
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace ESRI.ArcGIS.ADF

    Public NotInheritable Class ComClasses
        Private Shared ReadOnly ByProgId As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly ByClsid As New Dictionary(Of Guid, Type)

        Private Sub New()
        End Sub

        ''' <summary>The ProgID of a class: its ProgId attribute, else its full name.</summary>
        Public Shared Function ProgIdOf(ByVal t As Type) As String
            Dim attr As ProgIdAttribute = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
            If attr IsNot Nothing Then Return attr.Value
            Return t.FullName
        End Function

        Public Shared Sub Add(ByVal t As Type)
            SyncLock ByProgId
                ByProgId(ProgIdOf(t)) = t
                If Attribute.IsDefined(t, GetType(GuidAttribute)) OrElse Attribute.IsDefined(t, GetType(Microsoft.VisualBasic.ComClassAttribute)) Then
                    ByClsid(t.GUID) = t
                End If
            End SyncLock
        End Sub

        ''' <summary>The class for a ProgID or a "{CLSID}", or Nothing.</summary>
        Public Shared Function Resolve(ByVal identifier As String) As Type
            If String.IsNullOrEmpty(identifier) Then Return Nothing
            SyncLock ByProgId
                Dim t As Type = Nothing
                If ByProgId.TryGetValue(identifier, t) Then Return t
                Dim id As Guid
                If Guid.TryParse(identifier, id) AndAlso ByClsid.TryGetValue(id, t) Then Return t
            End SyncLock
            Return Nothing
        End Function

        Public Shared Function Resolve(ByVal clsid As Guid) As Type
            SyncLock ByProgId
                Dim t As Type = Nothing
                If ByClsid.TryGetValue(clsid, t) Then Return t
            End SyncLock
            Return Nothing
        End Function

        Public Shared Function Create(ByVal identifier As String) As Object
            Dim t As Type = Resolve(identifier)
            If t Is Nothing Then Return Nothing
            Return Activator.CreateInstance(t)
        End Function
    End Class

End Namespace
