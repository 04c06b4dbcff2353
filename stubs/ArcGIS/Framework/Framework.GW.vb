' Stand-in for the desktop host's framework contracts (ESRI.ArcGIS.Framework) that the groundwater
' part calls: command bars it creates, progress in the status bar, data windows.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.Framework

    Partial Public Interface IApplicationWindows
        ReadOnly Property DataWindows As ISet
    End Interface

End Namespace
