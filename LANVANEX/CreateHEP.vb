Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs

''' <summary>
''' Tool for the HEP types other than the bridge types: each left click adds a hydraulic element
''' point of the type chosen in the HEP list, as Create HEP Bridge Type does for bridges. PIPE and
''' BARREL take an upstream and a downstream invert point, finished from the right-click menu;
''' every other type is one point, finished on its own click.
''' </summary>
<Guid(CreateHEP.ClassId), ClassInterface(ClassInterfaceType.None)> _
Public Class CreateHEP
    Inherits CreateHEPBridge

    Public Const ClassId As String = "503d613e-8fe2-4b8a-a494-c20cf1e28b4b"

    Public Sub New()
        MyBase.New()
        m_caption = "Create HEP"
        m_message = "Create HEP"
        m_toolTip = "Create HEP"
        m_name = "CreateHEP"
    End Sub

    <ComRegisterFunction()> _
    Public Shared Shadows Sub Reg(ByVal regKey As [String])
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Shadows Sub Unreg(ByVal regKey As [String])
        MxCommands.Unregister(regKey)
    End Sub

    Protected Overrides Function IsToolHEPType(ByVal hepType As String) As Boolean
        Return Not hepType.StartsWith("BRIDGE")
    End Function

    Protected Overrides ReadOnly Property OtherHEPToolProgID() As String
        Get
            Return "LANVANEX.CreateHEPBridge"
        End Get
    End Property

    Protected Overrides Function IsSinglePointHEPType(ByVal hepType As String) As Boolean
        Return StrComp(hepType, "PIPE", CompareMethod.Text) <> 0 AndAlso StrComp(hepType, "BARREL", CompareMethod.Text) <> 0
    End Function

    Public Overrides ReadOnly Property Tooltip() As String
        Get
            Dim hepType As String = ApConfigLANVANEX.FRM_HELPLIST.cboHEP.Text
            If IsSinglePointHEPType(hepType) Then Return "Click on a point to create " & hepType
            Return "For " & hepType & ", click the upstream and the downstream invert, then right click to finish the SubElement"
        End Get
    End Property

    Public Overrides ReadOnly Property Message() As String
        Get
            Return Tooltip
        End Get
    End Property

End Class
