' Stand-in for the host's geoprocessor (ESRI.ArcGIS.Geoprocessor.Geoprocessor and the
' IGeoProcessor coclass of ESRI.ArcGIS.Geoprocessing): environment values shared by every
' geoprocessor of the session, settings saved to and loaded from XML, and system tools run by
' name. A tool that no one has registered ends in a geoprocessing error.
Imports System.Xml
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.Geoprocessor

    Partial Public Class Geoprocessor

        ''' <summary>Environment values of the session, by name.</summary>
        Friend Shared ReadOnly Environments As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>System tools by name ("Tool_toolbox"); each does its work on the given values and
        ''' returns its result. Stand-ins of the tools add themselves here.</summary>
        Public Shared ReadOnly SystemTools As New Dictionary(Of String, Func(Of IVariantArray, Object))(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly m_messages As New GPMessagesClass()
        Private ReadOnly m_toolboxes As New List(Of String)

        Public Property OverwriteOutput As Boolean

        Public Sub SetEnvironmentValue(ByVal environmentName As String, ByVal value As Object)
            SyncLock Environments
                Environments(environmentName) = value
            End SyncLock
        End Sub

        ''' <summary>The session's value of an environment, else the default that its factory
        ''' gives it (as text), else Nothing.</summary>
        Public Function GetEnvironmentValue(ByVal environmentName As String) As Object
            Dim v As Object = SessionValue(environmentName)
            If v IsNot Nothing Then Return v
            Return GPToolRunner.DefaultEnvironmentValue(environmentName)
        End Function

        ''' <summary>The value set in the session for an environment, or Nothing.</summary>
        Public Shared Function SessionValue(ByVal environmentName As String) As Object
            SyncLock Environments
                Dim v As Object = Nothing
                If Environments.TryGetValue(environmentName, v) Then Return v
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>Writes the environment values as GPEnvironment elements: Name, and a Value
        ''' that holds the value's CatalogPath and Name for paths, else its Value text.</summary>
        Public Sub SaveSettings(ByVal fileName As String)
            Dim doc As New XmlDocument()
            Dim root As XmlElement = doc.CreateElement("GPEnvironments")
            doc.AppendChild(root)
            SyncLock Environments
                For Each kv As KeyValuePair(Of String, Object) In Environments
                    Dim env As XmlElement = doc.CreateElement("GPEnvironment")
                    env.AppendChild(doc.CreateElement("Name")).InnerText = kv.Key
                    Dim value As XmlElement = doc.CreateElement("Value")
                    Dim text As String = If(TypeOf kv.Value Is IGPValue, CType(kv.Value, IGPValue).GetAsText(), Convert.ToString(kv.Value))
                    If text.Contains("\") OrElse text.Contains("/") Then
                        value.AppendChild(doc.CreateElement("CatalogPath")).InnerText = text
                        value.AppendChild(doc.CreateElement("Name")).InnerText = IO.Path.GetFileName(text.Replace("\"c, "/"c))
                    Else
                        value.AppendChild(doc.CreateElement("Value")).InnerText = text
                    End If
                    env.AppendChild(value)
                    root.AppendChild(env)
                Next
            End SyncLock
            doc.Save(fileName)
        End Sub

        ''' <summary>Reads back the values written by SaveSettings.</summary>
        Public Sub LoadSettings(ByVal fileName As String)
            Dim doc As New XmlDocument()
            doc.Load(fileName)
            For Each env As XmlNode In doc.SelectNodes("//GPEnvironment")
                Dim name As XmlNode = env.SelectSingleNode("Name")
                Dim value As XmlNode = env.SelectSingleNode("Value")
                If name Is Nothing OrElse value Is Nothing Then Continue For
                Dim text As XmlNode = If(value.SelectSingleNode("CatalogPath"), value.SelectSingleNode("Value"))
                SetEnvironmentValue(name.InnerText, If(text Is Nothing, value.InnerText, text.InnerText))
            Next
        End Sub

        Public Sub AddToolbox(ByVal toolbox As String)
            m_toolboxes.Add(toolbox)
        End Sub

        Public Function Exists(ByVal inputValue As Object, ByRef dataType As Object) As Boolean
            Dim path As String = If(TypeOf inputValue Is IGPValue, CType(inputValue, IGPValue).GetAsText(), Convert.ToString(inputValue))
            If String.IsNullOrEmpty(path) Then Return False
            Return GPData.Resolve(path) IsNot Nothing OrElse IO.File.Exists(path) OrElse IO.Directory.Exists(path)
        End Function

        ''' <summary>Runs a tool by name ("Tool_toolbox") with its values (objects or text): a
        ''' system tool of the registry, else a tool of the registered function factories. The
        ''' result (IGeoProcessorResult) holds the output and the messages; an unknown tool, or a
        ''' tool that fails, is a geoprocessing error (an error message and a COMException).</summary>
        Public Function Execute(ByVal name As String, ByVal parameters As IVariantArray, ByVal trackCancel As ITrackCancel) As Object
            m_messages.Clear()
            Dim tool As Func(Of IVariantArray, Object) = Nothing
            SyncLock SystemTools
                SystemTools.TryGetValue(name, tool)
            End SyncLock
            Dim fn As IGPFunction = Nothing
            If tool Is Nothing Then fn = GPToolRunner.Find(name)
            If tool Is Nothing AndAlso fn Is Nothing Then
                m_messages.AddError(816, "ERROR 000816: The tool is not valid: " & name)
                Throw New System.Runtime.InteropServices.COMException("ERROR 000816: The tool is not valid: " & name)
            End If
            m_messages.AddMessage("Executing: " & name)
            Dim result As Object
            Try
                If tool IsNot Nothing Then
                    result = tool(parameters)
                Else
                    result = RunFunction(fn, parameters, trackCancel)
                End If
            Catch e As Exception
                If Not TypeOf e Is ToolFailedException Then m_messages.AddError(1, e.Message)
                m_messages.AddError(1, "Failed to execute (" & name & ").")
                Throw New System.Runtime.InteropServices.COMException(e.Message, e)
            End Try
            m_messages.AddMessage("Succeeded: " & name)
            Dim texts As New List(Of String)
            For i As Integer = 0 To m_messages.Count - 1
                texts.Add(m_messages.GetMessage(i).Description)
            Next
            Return New GeoProcessorResultClass(result, texts)
        End Function

        ''' <summary>A tool of the factories that ended with an error message (already among
        ''' the geoprocessor's messages).</summary>
        Private Class ToolFailedException
            Inherits Exception
            Public Sub New(ByVal message As String)
                MyBase.New(message)
            End Sub
        End Class

        ''' <summary>Runs a tool of the factories as the tool dialog does, with the values given
        ''' as objects (datasets and workspaces by their path) or text; its messages join the
        ''' geoprocessor's; the first output parameter's value is the result.</summary>
        Private Function RunFunction(ByVal fn As IGPFunction, ByVal parameters As IVariantArray, ByVal trackCancel As ITrackCancel) As Object
            Dim texts As New List(Of String)
            If parameters IsNot Nothing Then
                For i As Integer = 0 To parameters.Count - 1
                    Dim o As Object = parameters.Element(i)
                    texts.Add(If(o Is Nothing, "#", GPSystemTools.TextOf(o)))
                Next
            End If
            Dim messages As New GPMessagesClass()
            Dim params As IArray = Nothing
            Dim ok As Boolean = GPToolRunner.RunFunction(fn, texts, messages, params)
            For i As Integer = 0 To messages.Count - 1
                m_messages.Add(messages.GetMessage(i))
            Next
            If Not ok Then
                Dim firstError As String = ""
                For i As Integer = 0 To messages.Count - 1
                    If messages.GetMessage(i).IsError() Then firstError = messages.GetMessage(i).Description : Exit For
                Next
                Throw New ToolFailedException(firstError)
            End If
            For i As Integer = 0 To params.Count - 1
                Dim p As IGPParameter = CType(params.Element(i), IGPParameter)
                If p.Direction = esriGPParameterDirection.esriGPParameterDirectionOutput Then Return p.Value
            Next
            Return Nothing
        End Function

        Public Function GetMessage(ByVal index As Integer) As String
            Return m_messages.GetMessage(index).Description
        End Function

        ''' <summary>The severity of a message: 0 informative, 1 warning, 2 error.</summary>
        Public Function GetSeverity(ByVal index As Integer) As Integer
            If index >= m_messages.Count Then Return 0
            Dim m As IGPMessage = m_messages.GetMessage(index)
            Return If(m.IsError(), 2, If(m.IsWarning(), 1, 0))
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    Partial Public Interface IGeoProcessor
        Function Execute(ByVal name As String, ByVal values As IVariantArray, ByVal trackCancel As ITrackCancel) As IGeoProcessorResult
        Sub SetEnvironmentValue(ByVal environmentName As String, ByVal value As Object)
        Function GetEnvironmentValue(ByVal environmentName As String) As Object
    End Interface

    Partial Public Interface IGeoProcessorResult
        ReadOnly Property ReturnValue As Object
        Function GetMessage(ByVal index As Integer) As String
    End Interface

    ''' <summary>The geoprocessor coclass: the same session environments and system tools.</summary>
    Partial Public Class GeoProcessorClass
        Implements IGeoProcessor

        Private ReadOnly m_gp As New ESRI.ArcGIS.Geoprocessor.Geoprocessor()

        Public Function Execute(ByVal name As String, ByVal values As IVariantArray, ByVal trackCancel As ITrackCancel) As IGeoProcessorResult Implements IGeoProcessor.Execute
            Return CType(m_gp.Execute(name, values, trackCancel), IGeoProcessorResult)
        End Function

        Public Sub SetEnvironmentValue(ByVal environmentName As String, ByVal value As Object) Implements IGeoProcessor.SetEnvironmentValue
            m_gp.SetEnvironmentValue(environmentName, value)
        End Sub

        Public Function GetEnvironmentValue(ByVal environmentName As String) As Object Implements IGeoProcessor.GetEnvironmentValue
            Return m_gp.GetEnvironmentValue(environmentName)
        End Function
    End Class

    Partial Public Class GeoProcessorResultClass
        Implements IGeoProcessorResult

        Private ReadOnly m_value As Object
        Private ReadOnly m_messages As List(Of String)

        Public Sub New(ByVal value As Object, ByVal messages As List(Of String))
            m_value = value
            m_messages = messages
        End Sub

        Public ReadOnly Property ReturnValue As Object Implements IGeoProcessorResult.ReturnValue
            Get
                Return m_value
            End Get
        End Property

        Public Function GetMessage(ByVal index As Integer) As String Implements IGeoProcessorResult.GetMessage
            Return m_messages(index)
        End Function
    End Class

End Namespace
