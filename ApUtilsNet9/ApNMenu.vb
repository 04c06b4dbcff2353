''' <summary>
''' Defines an ArcMap menu captioned "Additional Utilities" whose five entries are commands named by
''' ProgID, and registers it as a command bar. On COM registration, Reg adds the class to the
''' MxCommandBars component category. It also creates a per-user subkey, named after the last
''' segment of the registration key path, under the ArcCatalog PremierToolbars settings key; Unreg
''' reverses both steps. The host reads ItemCount and then calls GetItemInfo for each position from
''' zero, so the count and the Select cases must stay in step.
''' </summary>
<System.Runtime.InteropServices.Guid("4A28EB28-D906-4DDC-BEA7-87B13FCF43DE")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class ApNMenu
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

#Region "Component Category Registration"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

        'Register to PremierTools tab in ArcCatalog ribbon
        Dim name As String = regKey.Substring(regKey.LastIndexOf("\"c) + 1)
        Dim keyName As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' OpenSubKey returns Nothing when the PremierToolbars key does not already exist, so the
        ' subkey is added only if it does; it is opened writable so CreateSubKey can succeed.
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
            ' DeleteSubKey throws if no subkey with this name exists under the key.
            regKey2.DeleteSubKey(name)
            regKey2.Close()
        End If
    End Sub
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Additional Utilities"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo

        ' Positions outside 0 to 4 leave itemDef unchanged. Group set to True starts a new group,
        ' so separators come before the last two entries.
        Select Case pos
            Case 0
                itemDef.ID = "ApUtilsNet9.ApNFunctionConfig"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ApUtilsNet9.ApNExportToExcel"
                itemDef.Group = False
            Case 2
                ' This ProgID lies outside the ApUtilsNet9 prefix used by the other entries.
                itemDef.ID = "ArcMapExportXMLGUI9.ClsArcMapExchange"
                itemDef.Group = False
            Case 3
                itemDef.ID = "ApUtilsNet9.ApNResetTargets"
                itemDef.Group = True
            Case 4
                itemDef.ID = "ApUtilsNet9.ApCreateIDTable"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Must equal the number of positions handled in GetItemInfo.
            Return 5
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            'Name must be unique
            Return "ApNMenu"
        End Get
    End Property

End Class
