''' <summary>
''' Dialogs of the sink burning, main flow path and DSS import commands. Their commands are not
''' part of this assembly; ApConfigHydro keeps one shared reference to each.
''' </summary>
Public Class frmSinkBurn
    Inherits System.Windows.Forms.Form
End Class

Public Class frmMainFlowPath
    Inherits System.Windows.Forms.Form
End Class

Public Class frmDSSImport
    Inherits System.Windows.Forms.Form
End Class
