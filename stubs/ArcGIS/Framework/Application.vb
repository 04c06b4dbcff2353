' Stand-in for the desktop host's application object (ESRI.ArcGIS.Framework): the document, the
' status bar, the command bars and the extensions that the host program starts.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.Framework

    Partial Public Interface IDocument
        ReadOnly Property Parent As IApplication
        Property Title As String
        ReadOnly Property CommandBars As ICommandBars
    End Interface

    Partial Public Interface ICommandItem
        ReadOnly Property ID As UID
        ReadOnly Property Caption As String
        Sub Execute()
    End Interface

    Partial Public Interface ICommandBars
        Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem
    End Interface

    Partial Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
    End Interface

    Partial Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property StatusBar As IStatusBar
        ReadOnly Property hWnd As Integer
        ReadOnly Property Caption As String
        ReadOnly Property Name As String
        Property CurrentTool As ICommandItem
        Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension
    End Interface

    Partial Public Interface IRootLevelMenu
    End Interface

End Namespace
