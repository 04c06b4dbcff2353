' Stand-in for the host's command and tool base classes (ESRI.ArcGIS.ADF.BaseClasses and the
' older ESRI.ArcGIS.Utility.BaseClasses): they hold a command's texts and state in the
' protected fields that the derived classes set.
Imports System.Drawing
Imports System.Windows.Forms
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.ADF.BaseClasses

    Public MustInherit Class BaseCommand
        Implements ICommand

        Protected m_bitmap As Bitmap
        Protected m_caption As String = ""
        Protected m_category As String = ""
        Protected m_checked As Boolean
        Protected m_enabled As Boolean = True
        Protected m_helpFile As String = ""
        Protected m_helpID As Integer
        Protected m_message As String = ""
        Protected m_name As String = ""
        Protected m_toolTip As String = ""

        Protected Sub New()
        End Sub

        Public Overridable ReadOnly Property Bitmap As Integer Implements ICommand.Bitmap
            Get
                If m_bitmap Is Nothing Then Return 0
                ' The value is the Bitmap object's hash code, not a bitmap handle as the host's
                ' BaseCommand gives, so nothing can draw the icon from it.
                Return m_bitmap.GetHashCode()
            End Get
        End Property

        Public Overridable ReadOnly Property Caption As String Implements ICommand.Caption
            Get
                Return m_caption
            End Get
        End Property

        Public Overridable ReadOnly Property Category As String Implements ICommand.Category
            Get
                Return m_category
            End Get
        End Property

        Public Overridable ReadOnly Property Checked As Boolean Implements ICommand.Checked
            Get
                Return m_checked
            End Get
        End Property

        Public Overridable ReadOnly Property Enabled As Boolean Implements ICommand.Enabled
            Get
                Return m_enabled
            End Get
        End Property

        Public Overridable ReadOnly Property HelpContextID As Integer Implements ICommand.HelpContextID
            Get
                Return m_helpID
            End Get
        End Property

        Public Overridable ReadOnly Property HelpFile As String Implements ICommand.HelpFile
            Get
                Return m_helpFile
            End Get
        End Property

        Public Overridable ReadOnly Property Message As String Implements ICommand.Message
            Get
                Return m_message
            End Get
        End Property

        Public Overridable ReadOnly Property Name As String Implements ICommand.Name
            Get
                Return m_name
            End Get
        End Property

        Public Overridable ReadOnly Property Tooltip As String Implements ICommand.Tooltip
            Get
                Return m_toolTip
            End Get
        End Property

        Public MustOverride Sub OnClick() Implements ICommand.OnClick
        Public MustOverride Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
    End Class

    Public MustInherit Class BaseTool
        Inherits BaseCommand
        Implements ITool

        Protected m_cursor As Cursor

        Public Overridable ReadOnly Property Cursor As Integer Implements ITool.Cursor
            Get
                If m_cursor Is Nothing Then Return 0
                Return m_cursor.Handle.ToInt32()
            End Get
        End Property

        Public Overrides Sub OnClick()
        End Sub

        Public Overridable Function Deactivate() As Boolean Implements ITool.Deactivate
            Return True
        End Function

        Public Overridable Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean Implements ITool.OnContextMenu
            Return False
        End Function

        Public Overridable Sub OnDblClick() Implements ITool.OnDblClick
        End Sub

        Public Overridable Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ITool.OnKeyDown
        End Sub

        Public Overridable Sub OnKeyUp(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ITool.OnKeyUp
        End Sub

        Public Overridable Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseDown
        End Sub

        Public Overridable Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseMove
        End Sub

        Public Overridable Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseUp
        End Sub

        Public Overridable Sub Refresh(ByVal hdc As Integer) Implements ITool.Refresh
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Utility.BaseClasses

    Public MustInherit Class BaseCommand
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    End Class

    Public MustInherit Class BaseTool
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool
    End Class

End Namespace
