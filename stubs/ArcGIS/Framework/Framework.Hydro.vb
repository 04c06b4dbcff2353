' Stand-in for the host's ESRI.ArcGIS.Framework additions the drainage parts use: the status
' bar's progressor and shortcut command bars.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.Framework

    Partial Public Interface IStatusBar
        ReadOnly Property ProgressBar As IStepProgressor
    End Interface

    Partial Public Interface ICommandBar
        Function Add(ByVal uid As IUID, Optional ByRef index As Object = Nothing) As ICommandItem
        Function Popup(Optional ByVal X As Integer = 0, Optional ByVal Y As Integer = 0) As ICommandItem
    End Interface

    Partial Public Interface ICommandBars
        Function Create(ByVal Name As String, ByVal barType As esriCmdBarType) As ICommandBar
    End Interface

End Namespace
