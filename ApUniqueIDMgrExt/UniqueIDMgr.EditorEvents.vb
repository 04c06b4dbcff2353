Imports ESRI.ArcGIS.Editor
Imports ApUniqueIDMgr

''' <summary>
''' The editor-side state of the extension: the editor it was started with, its events and the ID
''' generator.
''' </summary>
Partial Public Class UniqueIDMgr
    ''' <summary>The CLSID in the {...} form a UID takes.</summary>
    Public Const ClassId As String = "{782b3683-0025-4450-bdd8-fee9250996c8}"

    Private bEventDisabled As Boolean
    Private m_editor As IEditor
    Private m_editEvents As IEditEvents_Event
    Private mUniqueIDGen As IApUIDGen
    Private dCreateFeature As IEditEvents_OnCreateFeatureEventHandler

    ''' <summary>Subscribes OnCreateFeature to the editor's OnCreateFeature event.</summary>
    Public Sub WireEvents()
        dCreateFeature = New IEditEvents_OnCreateFeatureEventHandler(AddressOf OnCreateFeature)
        AddHandler m_editEvents.OnCreateFeature, dCreateFeature
    End Sub
End Class
