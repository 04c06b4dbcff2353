' Stand-in for the desktop host's application additions the drainage parts use: the display,
' the status bar's progressor and shortcut command bars built from command items.
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.ArcMapUI

    Partial Public Interface IMxApplication
        ReadOnly Property Display As IAppDisplay
    End Interface

    Partial Public Class MxApplicationClass
        ''' <summary>The display of the focus map's view.</summary>
        Public ReadOnly Property Display As IAppDisplay Implements IMxApplication.Display
            Get
                Return TryCast(m_document.ActiveView.ScreenDisplay, IAppDisplay)
            End Get
        End Property
    End Class

    Partial Public Class StatusBarClass
        Private ReadOnly m_progressBar As New StepProgressorClass()

        Public ReadOnly Property ProgressBar As IStepProgressor Implements IStatusBar.ProgressBar
            Get
                Return m_progressBar
            End Get
        End Property
    End Class

    Partial Public Class CommandBarsClass
        Private ReadOnly m_bars As New Dictionary(Of String, CommandBarClass)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>A new (or the same named) command bar whose items are found through these
        ''' command bars.</summary>
        Public Function Create(ByVal Name As String, ByVal barType As esriCmdBarType) As ICommandBar Implements ICommandBars.Create
            Dim bar As CommandBarClass = Nothing
            If Not m_bars.TryGetValue(Name, bar) Then
                bar = New CommandBarClass(Me, Name, barType)
                m_bars(Name) = bar
            End If
            Return bar
        End Function
    End Class

    ''' <summary>A command bar lists its command items; a shortcut menu's popup takes the item the
    ''' host was told to choose.</summary>
    Partial Public Class CommandBarClass
        Implements ICommandBar

        Private ReadOnly m_bars As ICommandBars
        Public ReadOnly Name As String
        Public ReadOnly BarType As esriCmdBarType
        Public ReadOnly Items As New List(Of ICommandItem)
        Public PopupCount As Integer

        Public Sub New(ByVal bars As ICommandBars, ByVal name As String, ByVal barType As esriCmdBarType)
            m_bars = bars
            Me.Name = name
            Me.BarType = barType
        End Sub

        Public Function Add(ByVal uid As IUID, Optional ByRef index As Object = Nothing) As ICommandItem Implements ICommandBar.Add
            Dim item As ICommandItem = m_bars.Find(CStr(uid.Value))
            If item Is Nothing Then Return Nothing
            Dim pos As Integer = Items.Count
            If index IsNot Nothing AndAlso Not TypeOf index Is Reflection.Missing Then pos = Math.Min(CInt(index), Items.Count)
            Items.Insert(pos, item)
            Return item
        End Function

        ''' <summary>The captions of the items chosen in the popup menus to come, in order (the
        ''' host fills it); a popup with none left is dismissed.</summary>
        Public Shared ReadOnly PopupChoices As New Queue(Of String)

        ''' <summary>Shows the menu: the next chosen caption picks its item, which is clicked and
        ''' returned; Nothing when the menu is dismissed.</summary>
        Public Function Popup(Optional ByVal X As Integer = 0, Optional ByVal Y As Integer = 0) As ICommandItem Implements ICommandBar.Popup
            PopupCount += 1
            If PopupChoices.Count = 0 Then Return Nothing
            Dim caption As String = PopupChoices.Dequeue()
            Dim item As ICommandItem = Items.FirstOrDefault(Function(i) String.Equals(i.Caption.Replace("&", ""), caption, StringComparison.OrdinalIgnoreCase))
            If item Is Nothing Then
                Console.Error.WriteLine("popup menu " & Name & " has no item '" & caption & "': dismissed")
                Return Nothing
            End If
            item.Execute()
            Return item
        End Function
    End Class

End Namespace
