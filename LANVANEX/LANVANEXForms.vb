''' <summary>
''' Dialogs that ApConfigLANVANEX keeps a shared reference to (FRM_HEID, FRM_SNAP); no command
''' of this assembly opens them.
''' </summary>
Public Class frmHydraulicElementID
    Inherits System.Windows.Forms.Form
End Class

Public Class frmSnap
    Inherits System.Windows.Forms.Form
End Class
