' Stand-in for the desktop host's application (ESRI.ArcGIS.ArcMapUI): its current tool. A tool
' made the current one is activated as its button would activate it (its OnClick), once the tool
' it replaces agrees to be deactivated.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.ArcMapUI

    Partial Public Class MxApplicationClass
        Private m_currentTool As ICommandItem

        Public Property CurrentTool As ICommandItem Implements IApplication.CurrentTool
            Get
                Return m_currentTool
            End Get
            Set(ByVal value As ICommandItem)
                If value Is m_currentTool Then Return
                Dim old As ITool = TryCast(TryCast(m_currentTool, CommandItemClass)?.Command, ITool)
                If old IsNot Nothing AndAlso Not old.Deactivate() Then Return
                m_currentTool = value
                Dim cmd As ICommand = TryCast(value, CommandItemClass)?.Command
                If TypeOf cmd Is ITool AndAlso cmd.Enabled Then cmd.OnClick()
            End Set
        End Property
    End Class

End Namespace
