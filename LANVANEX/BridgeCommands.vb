Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

''' <summary>
''' Shortcut menu item of Create HEP Bridge Type: finishes the pending bridge sub-element.
''' CreateHEPBridge reads the flag right after the menu closes.
''' </summary>
<ComClass(BridgeFinish.ClassId, BridgeFinish.InterfaceId, BridgeFinish.EventsId)> _
Public Class BridgeFinish
    Inherits BaseCommand

    ''' <summary>
    ''' The ComClass attribute registers the class under these identifiers; changing them makes it a
    ''' different COM class from the one already registered.
    ''' </summary>
    Public Const ClassId As String = "69f11d9e-e821-4868-9b53-2f9f5ff27f63"
    Public Const InterfaceId As String = "747ebe7e-9380-47b0-987e-e818373ca816"
    Public Const EventsId As String = "1207e6b0-aa6c-478e-b361-54f8ecf8c1a0"

    Public Sub New()
        m_caption = "Finish"
        m_category = "LANVANEX"
        m_message = "Finish adding points for this SubElement"
        m_toolTip = "Finish SubElement"
        m_name = "BridgeFinish"
    End Sub

    ''' <summary>
    ''' Runs at COM registration and adds the class to the ArcMap command category, so it can be
    ''' placed on a menu.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As [String])
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As [String])
        MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' The command needs nothing from the hook.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
    End Sub

    Public Overrides Sub OnClick()
        ' Clearing the other flag keeps finish and cancel from being set together, so the reader
        ' sees only the last menu choice.
        ApConfigLANVANEX.BOOL_BRIDGE_FINISH = True
        ApConfigLANVANEX.BOOL_BRIDGE_CANCEL = False
    End Sub
End Class

''' <summary>
''' Shortcut menu item of Create HEP Bridge Type: drops the points of the pending bridge
''' sub-element.
''' </summary>
<ComClass(BridgeCancel.ClassId, BridgeCancel.InterfaceId, BridgeCancel.EventsId)> _
Public Class BridgeCancel
    Inherits BaseCommand

    Public Const ClassId As String = "3d1e8587-ae82-4a33-a982-b76d4b0cee7f"
    Public Const InterfaceId As String = "7bb84d87-e0d6-4344-b037-adffd91d47cf"
    Public Const EventsId As String = "154dc2ab-39b8-49d8-b7b3-197a0fe0936e"

    ''' <summary>
    ''' The category matches BridgeFinish, so both items are listed together.
    ''' </summary>
    Public Sub New()
        m_caption = "Cancel"
        m_category = "LANVANEX"
        m_message = "Delete the points added since the last Finish"
        m_toolTip = "Cancel SubElement"
        m_name = "BridgeCancel"
    End Sub

    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As [String])
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As [String])
        MxCommands.Unregister(regKey)
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
    End Sub

    Public Overrides Sub OnClick()
        ' The mirror of BridgeFinish: this flag is set and the finish flag is cleared.
        ApConfigLANVANEX.BOOL_BRIDGE_CANCEL = True
        ApConfigLANVANEX.BOOL_BRIDGE_FINISH = False
    End Sub
End Class
