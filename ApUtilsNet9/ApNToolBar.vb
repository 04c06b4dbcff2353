''' <summary>
''' Defines the ApUtilsNet9 toolbar, whose only item is the ApNMenu menu named by its ProgID, so the
''' menu's commands appear through this toolbar. Registration works as in ApNMenu. Reg adds the
''' class to the MxCommandBars category and, when the per-user ArcCatalog PremierToolbars key
''' exists, creates a subkey named after the last path segment of the registration key. Unreg
''' removes both.
''' </summary>
<System.Runtime.InteropServices.Guid("17EC5BA0-3FBE-4713-ADA8-4E31844590FF")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class ApNToolBar
    Implements ESRI.ArcGIS.SystemUI.IToolBarDef

#Region "Component Category Registration"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

        'Register to PremierTools tab in ArcCatalog ribbon
        Dim name As String = regKey.Substring(regKey.LastIndexOf("\"c) + 1)
        Dim keyName As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' If that key is missing, OpenSubKey returns Nothing and the toolbar is registered only in
        ' the component category.
        Dim regKey2 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyName, True)
        If regKey2 IsNot Nothing Then
            regKey2.CreateSubKey(name)
            regKey2.Close()
        End If
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)

        ' Unregister to PremierTools tab in ArcCatalog ribbon
        Dim name As String = regKey.Substring(regKey.LastIndexOf("\"c) + 1)
        Dim keyName As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regKey2 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(keyName, True)
        If regKey2 IsNot Nothing Then
            ' Throws if no subkey with this name exists under the key.
            regKey2.DeleteSubKey(name)
            regKey2.Close()
        End If
    End Sub
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Return "ApUtilsNet9"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo
        ' Only position 0 is filled, matching ItemCount of 1; any other position leaves itemDef
        ' unchanged.
        Select Case pos
            Case 0
                itemDef.ID = "ApUtilsNet9.ApNMenu" 'command or tool
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            ' Matches the Caption text, but this value is the toolbar's identifying name, not its
            ' displayed title.
            Return "ApUtilsNet9"
        End Get
    End Property

End Class
