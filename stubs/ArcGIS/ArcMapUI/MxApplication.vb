' Stand-in for the desktop host's application and document objects (ESRI.ArcGIS.ArcMapUI). The
' host program creates one application; its document holds the focus map.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.ArcMapUI

    Partial Public Interface IMxApplication
    End Interface

    Partial Public Interface IMxDocument
        Property FocusMap As IMap
        ReadOnly Property Maps As IMaps
        ReadOnly Property ActiveView As IActiveView
        Sub UpdateContents()
    End Interface

    Partial Public Class MxApplicationClass
        Implements IApplication, IMxApplication

        Private ReadOnly m_document As MxDocumentClass
        Private ReadOnly m_extensions As New Dictionary(Of Type, IExtension)

        Public Sub New()
            m_document = New MxDocumentClass(Me)
        End Sub

        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return m_document
            End Get
        End Property

        Public ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return m_document.StatusBar
            End Get
        End Property

        Public ReadOnly Property hWnd As Integer Implements IApplication.hWnd
            Get
                ' This is always 0 here, where the host returns the handle of its main window.
                Return 0
            End Get
        End Property

        Public ReadOnly Property Caption As String Implements IApplication.Caption
            Get
                Return Name & " - " & m_document.Title
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IApplication.Name
            Get
                Return "ArcMap"
            End Get
        End Property

        ''' <summary>The running extension of the class that the UID names, started on first use.</summary>
        Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
            If extensionCLSID Is Nothing Then Return Nothing
            Dim t As Type = ESRI.ArcGIS.ADF.ComClasses.Resolve(CStr(extensionCLSID.Value))
            If t Is Nothing OrElse Not GetType(IExtension).IsAssignableFrom(t) Then Return Nothing
            Return StartExtension(t, Me)
        End Function

        ''' <summary>Starts an extension of the given class with the given data, once.</summary>
        Public Function StartExtension(ByVal t As Type, ByVal initializationData As Object) As IExtension
            Dim ext As IExtension = Nothing
            If Not m_extensions.TryGetValue(t, ext) Then
                ext = CType(Activator.CreateInstance(t), IExtension)
                m_extensions(t) = ext
                ext.Startup(initializationData)
            End If
            Return ext
        End Function

        ''' <summary>Shuts down every started extension.</summary>
        Public Sub Shutdown()
            For Each ext As IExtension In m_extensions.Values
                ext.Shutdown()
            Next
            m_extensions.Clear()
        End Sub
    End Class

    Partial Public Class MxDocumentClass
        Implements IDocument, IMxDocument, IDocumentInfo2, IBasicDocument

        Private ReadOnly m_app As IApplication
        Friend ReadOnly StatusBar As New StatusBarClass()
        Private ReadOnly m_commandBars As CommandBarsClass

        Public Sub New(ByVal app As IApplication)
            m_app = app
            m_commandBars = New CommandBarsClass(app)
            FocusMap = New MapClass()
        End Sub

        Public ReadOnly Property Parent As IApplication Implements IDocument.Parent
            Get
                Return m_app
            End Get
        End Property

        Public Property Title As String = "Untitled" Implements IDocument.Title

        Public ReadOnly Property CommandBars As ICommandBars Implements IDocument.CommandBars
            Get
                Return m_commandBars
            End Get
        End Property

        Public Property FocusMap As IMap Implements IMxDocument.FocusMap

        ''' <summary>The document's file; "" while unsaved.</summary>
        Public Property Path As String = "" Implements IDocumentInfo2.Path

        ''' <summary>The document's maps: the focus map.</summary>
        Public ReadOnly Property Maps As IMaps Implements IMxDocument.Maps
            Get
                Return New MapsClass(New IMap() {FocusMap})
            End Get
        End Property

        Public ReadOnly Property ActiveView As IActiveView Implements IMxDocument.ActiveView
            Get
                Return TryCast(FocusMap, IActiveView)
            End Get
        End Property

        ''' <summary>Redraws the table of contents; the stand-in has nothing to draw.</summary>
        Public Sub UpdateContents() Implements IMxDocument.UpdateContents
        End Sub
    End Class

    ''' <summary>Status bar panes hold their last message.</summary>
    Partial Public Class StatusBarClass
        Implements IStatusBar

        Private ReadOnly m_messages As New Dictionary(Of Integer, String)

        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Dim s As String = Nothing
                If m_messages.TryGetValue(pane, s) Then Return s
                Return ""
            End Get
            Set(ByVal value As String)
                m_messages(pane) = value
            End Set
        End Property
    End Class

    ''' <summary>The host's command bars: a command found by ProgID or CLSID is created once and
    ''' OnCreate is called with the application.</summary>
    Partial Public Class CommandBarsClass
        Implements ICommandBars

        Private ReadOnly m_app As IApplication
        Private ReadOnly m_items As New Dictionary(Of Type, CommandItemClass)

        Public Sub New(ByVal app As IApplication)
            m_app = app
        End Sub

        ''' <summary>
        ''' The noRecurse argument is ignored and no bar is searched: the identifier resolves
        ''' through the class registry, and the command is built on first request unless noCreate is
        ''' set, while the host searches its command bars and, when noRecurse is False, their
        ''' submenus.
        ''' </summary>
        Public Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
            Dim key As String = If(TypeOf identifier Is IUID, CStr(CType(identifier, IUID).Value), CStr(identifier))
            Dim t As Type = ESRI.ArcGIS.ADF.ComClasses.Resolve(key)
            If t Is Nothing OrElse Not GetType(ICommand).IsAssignableFrom(t) Then Return Nothing
            Dim item As CommandItemClass = Nothing
            If Not m_items.TryGetValue(t, item) Then
                If noCreate Then Return Nothing
                Dim cmd As ICommand = CType(Activator.CreateInstance(t), ICommand)
                cmd.OnCreate(m_app)
                item = New CommandItemClass(cmd, key)
                m_items(t) = item
            End If
            Return item
        End Function
    End Class

    Partial Public Class CommandItemClass
        Implements ICommandItem

        Public ReadOnly Command As ICommand
        Private ReadOnly m_id As New UIDClass()

        Public Sub New(ByVal command As ICommand, ByVal id As String)
            Me.Command = command
            m_id.Value = id
        End Sub

        Public ReadOnly Property ID As UID Implements ICommandItem.ID
            Get
                Dim u As New UID()
                u.Value = m_id.Value
                Return u
            End Get
        End Property

        Public ReadOnly Property Caption As String Implements ICommandItem.Caption
            Get
                Return Command.Caption
            End Get
        End Property

        Public Sub Execute() Implements ICommandItem.Execute
            If Command.Enabled Then Command.OnClick()
        End Sub
    End Class

End Namespace
