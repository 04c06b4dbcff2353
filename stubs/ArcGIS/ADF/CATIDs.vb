' Stand-in for the host's component categories (ESRI.ArcGIS.ADF.CATIDs and the older
' ESRI.ArcGIS.Utility.CATIDs): registering a class records its CLSID under the category, where
' the host program looks for toolbars, menus, commands, extensions and factories.
Namespace ESRI.ArcGIS.ADF.CATIDs

    Public NotInheritable Class ComponentCategories
        ''' <summary>
        ''' Registrations live only in this dictionary for the life of the process; the host's
        ''' category classes write the class under Implemented Categories in the Windows registry
        ''' instead, so nothing here persists between runs.
        ''' </summary>
        Private Shared ReadOnly Registered As New Dictionary(Of String, List(Of Guid))(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        ''' <summary>The CLSID that ends a key such as HKEY_CLASSES_ROOT\CLSID\{guid}.</summary>
        Public Shared Function ClsidOf(ByVal regKey As String) As Guid
            ' This throws a FormatException unless the key ends in a GUID after its last
            ' backslash; the host's Register only writes under the key and does not parse it.
            Return New Guid(regKey.Substring(regKey.LastIndexOf("\"c) + 1))
        End Function

        Public Shared Sub Register(ByVal category As String, ByVal regKey As String)
            SyncLock Registered
                If Not Registered.ContainsKey(category) Then Registered(category) = New List(Of Guid)
                Dim id As Guid = ClsidOf(regKey)
                If Not Registered(category).Contains(id) Then Registered(category).Add(id)
            End SyncLock
        End Sub

        Public Shared Sub Unregister(ByVal category As String, ByVal regKey As String)
            SyncLock Registered
                If Registered.ContainsKey(category) Then Registered(category).Remove(ClsidOf(regKey))
            End SyncLock
        End Sub

        ''' <summary>The CLSIDs registered in a category, in the order they registered.</summary>
        Public Shared Function Members(ByVal category As String) As Guid()
            SyncLock Registered
                If Not Registered.ContainsKey(category) Then Return New Guid() {}
                Return Registered(category).ToArray()
            End SyncLock
        End Function
    End Class

    Public NotInheritable Class MxCommands
        Public Shared Sub Register(ByVal regKey As String)
            ComponentCategories.Register("MxCommands", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ComponentCategories.Unregister("MxCommands", regKey)
        End Sub
    End Class

    Public NotInheritable Class MxCommandBars
        Public Shared Sub Register(ByVal regKey As String)
            ComponentCategories.Register("MxCommandBars", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ComponentCategories.Unregister("MxCommandBars", regKey)
        End Sub
    End Class

    Public NotInheritable Class SxCommands
        Public Shared Sub Register(ByVal regKey As String)
            ComponentCategories.Register("SxCommands", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ComponentCategories.Unregister("SxCommands", regKey)
        End Sub
    End Class

    Public NotInheritable Class SxCommandBars
        Public Shared Sub Register(ByVal regKey As String)
            ComponentCategories.Register("SxCommandBars", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ComponentCategories.Unregister("SxCommandBars", regKey)
        End Sub
    End Class

    Public NotInheritable Class EditorExtensions
        Public Shared Sub Register(ByVal regKey As String)
            ComponentCategories.Register("EditorExtensions", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ComponentCategories.Unregister("EditorExtensions", regKey)
        End Sub
    End Class

    Public NotInheritable Class GPFunctionFactories
        Public Shared Sub Register(ByVal regKey As String)
            ComponentCategories.Register("GPFunctionFactories", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ComponentCategories.Unregister("GPFunctionFactories", regKey)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Utility.CATIDs

    Public NotInheritable Class MxCommandBars
        Public Shared Sub Register(ByVal regKey As String)
            ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
        End Sub
    End Class

    Public NotInheritable Class MxCommands
        Public Shared Sub Register(ByVal regKey As String)
            ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
        End Sub
    End Class

End Namespace
